''' <summary>
''' Tests the system registration checks against a fresh session from NovaSessao, asserting on
''' database rows through Valor and on stored settings through LerConfig. TestaRegistroSistema
''' counts accesses and stamps the check date in TDR_Config on each call. Once that date is seven
''' days old, it clears the stored keys. RegistroSistema holds the rest: refused keys, pending
''' products, plan settings, the people limit and the HD exemption. Each check depends on the rows
''' and settings written earlier in the same test, so the order of calls matters.
''' </summary>
Public Class RegistroSistemaTestes

    <Fact>
    Public Sub Sistema_sem_chave_nao_registrado_e_contador_de_acessos_gravado()
        Dim s = NovaSessao()

        Assert.False(s.TestaRegistroSistema())
        Assert.False(s.EhSistemaRegistrado())
        ' The first call stores the counter with a trailing space and today's date as ddMMyy, and
        ' a second call raises the counter to 2.
        Assert.Equal("1 ", Valor(s, "SELECT acessos FROM registro_sistema_config"))
        Assert.Equal(Now.ToString("ddMMyy"), s.LerConfig("TDR_Config"))
        Assert.False(s.TestaRegistroSistema())
        Assert.Equal("2 ", Valor(s, "SELECT acessos FROM registro_sistema_config"))
    End Sub

    <Fact>
    Public Sub Verificacao_online_a_cada_sete_dias_apaga_chaves_e_contador_sem_espaco_vira_100()
        Dim s = NovaSessao()
        Executa(s, "INSERT INTO empresas (id, cnpj, nome) VALUES (1, '11222333000181', 'Empresa')")
        Executa(s, "INSERT INTO registro_sistema (codigo_produto, chave, empresa_id) VALUES (1891, 'ABC', 1)")
        ' The counter is stored as '7' with no trailing space. After the check it reads back as
        ' "100 ".
        Executa(s, "UPDATE registro_sistema_config SET acessos = '7'")
        ' A date six days old keeps the registration row. The same setup with seven days deletes
        ' it, so the cut-off falls between six and seven days.
        s.SalvarConfig("TDR_Config", Today.AddDays(-6).ToString("ddMMyy"))

        Assert.False(s.TestaRegistroSistema())
        Assert.Equal(1L, CLng(Valor(s, "SELECT count(*) FROM registro_sistema")))
        Assert.Equal("100 ", Valor(s, "SELECT acessos FROM registro_sistema_config"))
        s.SalvarConfig("TDR_Config", Today.AddDays(-7).ToString("ddMMyy"))
        Assert.False(s.TestaRegistroSistema())
        Assert.Equal(0L, CLng(Valor(s, "SELECT count(*) FROM registro_sistema")))
    End Sub

    <Fact>
    Public Sub Registro_recusa_chave_e_lista_pendentes()
        Dim s = NovaSessao()
        ' A product row with a NULL key gives RetornaRegistrosPendentes something to list.
        Executa(s, "INSERT INTO registro_sistema (codigo_produto, chave, empresa_id) VALUES (1891, NULL, 1)")
        Dim r As New RegistroSistema(s)
        Dim pendentes As New DataTable

        ' The refused key adds no row, and the NULL-key row is reported as not configured, with
        ' its product code in IDProduto.
        Assert.False(r.RegistraSistema(2082, "QUALQUER-CHAVE"))
        Assert.Equal(1L, CLng(Valor(s, "SELECT count(*) FROM registro_sistema")))
        Assert.Equal(RegistroSistema.SituacoesRegistro.RegistroNaoConfigurado, r.RetornaRegistrosPendentes(pendentes))
        Assert.Equal(1891, pendentes.Rows(0)("IDProduto"))
        Assert.Equal("", s.LerConfig("SisConfig"))
        Assert.False(r.PermiteRodarEmRede())
        r.LimparRegistro()
        Assert.Equal(0L, CLng(Valor(s, "SELECT count(*) FROM registro_sistema")))
    End Sub

    <Fact>
    Public Sub Configuracao_do_registro_gravada_e_lida()
        Dim s = NovaSessao()
        Dim r As New RegistroSistema(s)
        Dim qp As RegistroSistema.TiposQuantidadesPessoas, nEquip As Integer, web, mini, mensal As Boolean, validade As Date
        Dim vencimento As String = Nothing

        Assert.False(r.MostrarAvisoRegistroMensalidade(vencimento))
        ' After saving, the equipment count reads back as 1 for these arguments. Only day and
        ' month of the validity date are compared.
        Assert.True(r.SalvarConfigRegistro(RegistroSistema.TiposQuantidadesPessoas.Ate1000, 0, 5, True, Today.AddDays(5), True, True))
        Assert.True(r.RetornaConfigRegistro(qp, nEquip, 0, web, validade, mini, mensal))
        Assert.Equal(RegistroSistema.TiposQuantidadesPessoas.Ate1000, qp)
        Assert.Equal(1, nEquip)
        Assert.True(web And mini And mensal)
        Assert.Equal(Today.AddDays(5).ToString("dd/MM"), validade.ToString("dd/MM"))
        ' With a monthly plan saved, the warning fills vencimento with the validity date as
        ' dd/MM/yyyy. Saving writes exactly one log row.
        r.MostrarAvisoRegistroMensalidade(vencimento)
        Assert.Equal(validade.ToString("dd/MM/yyyy"), vencimento)
        Assert.Equal(1L, CLng(Valor(s, "SELECT count(*) FROM logs WHERE acao_id = " & CInt(LOG_SISTEMA.ConfiguracaoRegistroSistema))))
    End Sub

    <Fact>
    Public Sub Limite_de_pessoas_com_margem_e_limite_SQLCE()
        Dim s = NovaSessao()
        Dim r As New RegistroSistema(s)
        Dim qtd, limite As Integer
        r.SalvarConfigRegistro(RegistroSistema.TiposQuantidadesPessoas.Ate200, 1, 0, False)
        ' Inserts 601 people: ids 1 to 191 in classification 2, the rest in 1, and id 1 in state
        ' 3. Classification 2 without id 1 gives the 190 counted at the 200 limit, and all rows
        ' except id 1 give the 600 counted against the SQLCE limit.
        Executa(s, "WITH RECURSIVE n(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM n WHERE i < 601) " &
                   "INSERT INTO pessoas (id, classificacao_id, estado, n_identificador) SELECT i, CASE WHEN i <= 191 THEN 2 ELSE 1 END, CASE WHEN i = 1 THEN 3 ELSE 0 END, i FROM n")

        Assert.False(r.ConsultaLimitePessoas(qtd, limite, False))
        Assert.Equal(190, qtd)
        Assert.Equal(200, limite)
        Assert.False(r.ConsultaLimitePessoas(qtd, limite, True))
        Assert.Equal(600, limite)
        Assert.False(UltrapassaLimitePessoasSQLCE(s, qtd))
        Assert.Equal(600, qtd)
        ' Putting id 1 back in state 0 gives 191 and 601. Both checks now report the limit as
        ' passed, while 190 stayed under it.
        Executa(s, "UPDATE pessoas SET estado = 0 WHERE id = 1")
        Assert.True(r.ConsultaLimitePessoas(qtd, limite, False))
        Assert.True(UltrapassaLimitePessoasSQLCE(s, qtd))
    End Sub

    <Fact>
    Public Sub Sem_HD_so_com_codigo_do_nome_da_empresa()
        Dim s = NovaSessao()
        Executa(s, "INSERT INTO empresas (id, nome) VALUES (1, 'AB')")
        Dim r As New RegistroSistema(s)
        ' With the company named 'AB', the value ending 1704 is refused and the one ending 1703 is
        ' accepted.
        s.SalvarConfig("Config_Especial", "HDX=001704")
        Assert.False(r.PermiteSemHD())
        s.SalvarConfig("Config_Especial", "HDX=001703")
        Assert.True(r.PermiteSemHD())
    End Sub

End Class
