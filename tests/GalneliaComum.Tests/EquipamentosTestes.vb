''' <summary>
''' The equipment register (Equipamentos) and the model catalogue (ListaEquipamentosDisponiveis).
''' </summary>
Public Class EquipamentosTestes

    ''' <summary>
    ''' Builds a record that passes validation, with code "001" and model 3 by default. Every field
    ''' gets a value so that the assertions can read each one back.
    ''' </summary>
    Private Shared Function Equip(Descricao As String, Optional IP As String = "127.0.0.1", Optional Tipo As Byte = 3) As Equipamentos.stuEQUIPAMENTO
        Return New Equipamentos.stuEQUIPAMENTO With {.Codigo = "001", .Descricao = Descricao, .Tipo = Tipo, .TipoComunicacao = TipoComunicacao.TcpIP,
                                                     .IP = IP, .Config = "cfg", .Catraca = True, .AmbienteID = 4, .AcessoAEmpresa = True,
                                                     .TabelaEspecificaRefeicao = 5, .VersaoEpron = 7}
    End Function

    <Fact>
    Public Sub Equipamento_incluido_alterado_e_localizado()
        Dim s = NovaSessao()
        Dim eq As New Equipamentos(s)

        ' The description is trimmed, so RetornaID("Portaria") finds it. The code "001" is read
        ' back as "1", so it is stored as a number.
        Assert.Equal(Equipamentos.ResultadoGravacaoEquipamento.OK, eq.IncluirEquipamento(Equip(" Portaria ")))
        Dim id = eq.RetornaID("Portaria")
        Assert.True(id > 0)
        Assert.Equal("Portaria", eq.RetornaDescricao(id))
        ' Written directly to the table so that RetornarTipoVeiculoID has a value, 2, to return.
        Executa(s, "update equipamentos set tipo_veiculo_id = 2 where id = " & id)

        Dim d As Equipamentos.stuEQUIPAMENTO
        Assert.True(eq.LocalizarEquipamento("Portaria", d))
        Assert.Equal("1", d.Codigo)
        Assert.Equal(TipoComunicacao.TcpIP, d.TipoComunicacao)
        Assert.Equal("cfg", d.Config)
        ' Each insert leaves one log row with acao_id 52 and obs "ID <id>".
        Assert.Equal(1L, CLng(Valor(s, "select count(*) from logs where acao_id = 52 and obs = 'ID " & id & "'")))
        Assert.True(eq.ECatraca(id))
        Assert.True(Equipamentos.ECatraca(s, id))
        Assert.Equal(4, eq.RetornaAmbienteId(id))
        Assert.Equal(2, eq.RetornarTipoVeiculoID(id))
        ' True because the record was saved with AcessoAEmpresa set.
        Assert.True(eq.TemEquipamentoControlaEmpresa())
        Dim refeicao As Byte, grupo As Integer
        Assert.True(eq.RetornaTabelaEspecificaRefeicao(id, refeicao, grupo))
        ' With TabelaEspecificaRefeicao 5 saved, refeicao comes back as 3 and grupo as 5.
        Assert.Equal({3, 5}, {CInt(refeicao), grupo})

        ' A new model clears the old model's settings.
        Dim novo = Equip("Garagem", "127.0.0.2", 26)
        novo.Catraca = False
        ' The ID stays the same, but the model changes from 3 to 26 and the Config value "cfg"
        ' comes back empty. The old description no longer finds the record.
        Assert.Equal(Equipamentos.ResultadoGravacaoEquipamento.OK, eq.AlterarEquipamento(id, novo))
        Dim d2 As Equipamentos.stuEQUIPAMENTO
        Assert.True(eq.LocalizarEquipamento(id, d2))
        Assert.Equal({"Garagem", "127.0.0.2", ""}, {d2.Descricao, d2.IP, d2.Config})
        Assert.Equal(26, CInt(d2.Tipo))
        Assert.False(eq.ECatraca(id))
        Assert.False(eq.LocalizarEquipamento("Portaria", d))
    End Sub

    <Fact>
    Public Sub Dados_invalidos_e_usuario_sem_direito_recusados()
        Dim s = NovaSessao()
        Dim eq As New Equipamentos(s)
        Dim r = Equipamentos.ResultadoGravacaoEquipamento.OK

        ' Each case breaks exactly one rule on an otherwise valid record, so the result shows
        ' which check fired.
        Assert.Equal(r.DescricaoVazia, eq.IncluirEquipamento(Equip("  ")))
        Dim e = Equip("A") : e.Codigo = "  "
        Assert.Equal(r.CodigoVazio, eq.IncluirEquipamento(e))
        Assert.Equal(r.IPVazio, eq.IncluirEquipamento(Equip("A", "")))
        ' Model 5 is saved with an empty IP, while model 3 is refused.
        Assert.Equal(r.OK, eq.IncluirEquipamento(Equip("Inner sem IP", "", 5)))
        e = Equip("A") : e.TipoComunicacao = TipoComunicacao.Serial
        ' A serial record needs a COM port first and then a speed. Setting only PortaCOM moves the
        ' failure to VelocidadeVazia.
        Assert.Equal(r.PortaComVazia, eq.IncluirEquipamento(e))
        e.PortaCOM = 1
        Assert.Equal(r.VelocidadeVazia, eq.IncluirEquipamento(e))
        e = Equip("A") : e.Codigo = "A1"
        Assert.Equal(r.CodigoDeveSerNumerico, eq.IncluirEquipamento(e))
        e.Tipo = 101
        ' The code "A1" is refused for model 3 but accepted once the model is 101.
        Assert.Equal(r.OK, eq.IncluirEquipamento(e))
        e = Equip("B", "127.0.0.9") : e.AcessoSomenteEmGrupo = True
        Assert.Equal(r.AcessoGrupoPessoasInvalido, eq.IncluirEquipamento(e))

        ' A session built with user 0 cannot save anything.
        Assert.Equal(r.UsuarioNaoEncontrado, New Equipamentos(NovaSessao(0)).IncluirEquipamento(Equip("C")))
        Dim restricoes As New RestricoesCadastros(s)
        restricoes.IncluirRestricao(1, RestricoesCadastros.TiposTelasCadastro.Equipamentos, RestricoesCadastros.TiposAcao.Incluir)
        ' Once user 1 has an Incluir restriction on the equipment screen, the insert saves no row.
        ' The table still holds only the two earlier successes, "Inner sem IP" and "A".
        eq.IncluirEquipamento(Equip("Restrito", "127.0.0.8"))
        Assert.Equal(0, eq.RetornaID("Restrito"))
        Assert.Equal(2L, CLng(Valor(s, "select count(*) from equipamentos")))
    End Sub

    <Fact>
    Public Sub Descricao_e_IP_repetidos_recusados()
        Dim s = NovaSessao()
        Dim eq As New Equipamentos(s)
        Dim r = Equipamentos.ResultadoGravacaoEquipamento.OK
        eq.IncluirEquipamento(Equip("Um", "127.0.0.1"))
        eq.IncluirEquipamento(Equip("Dois", "127.0.0.2"))
        Dim um = eq.RetornaID("Um")

        ' The description check ignores case: "UM" clashes with "Um".
        Assert.Equal(r.DescricaoJaExistente, eq.IncluirEquipamento(Equip("UM", "127.0.0.3")))
        Assert.Equal(r.IPJaExistente, eq.IncluirEquipamento(Equip("Tres", "127.0.0.2")))
        ' When both the description and the IP are taken, the IP result is the one returned.
        Assert.Equal(r.IPJaExistente, eq.IncluirEquipamento(Equip("Um", "127.0.0.2")))
        ' Saving a record with its own description and IP succeeds, because its own row is left
        ' out of the duplicate checks.
        Assert.Equal(r.OK, eq.AlterarEquipamento(um, Equip("Um", "127.0.0.1")))
        Assert.Equal(r.DescricaoJaExistente, eq.AlterarEquipamento(um, Equip("Dois", "127.0.0.1")))
        Assert.Equal(r.IPJaExistente, eq.AlterarEquipamento(um, Equip("Um", "127.0.0.2")))
        Assert.Equal(r.RegistroNaoEncontrado, eq.AlterarEquipamento(999, Equip("Nove", "127.0.0.9")))
    End Sub

    <Fact>
    Public Sub Exclusao_bloqueada_por_registros_ligados()
        Dim s = NovaSessao()
        Dim eq As New Equipamentos(s)
        Dim x = Equipamentos.ResultadoExclusaoEquipamento.OK
        eq.IncluirEquipamento(Equip("Um", "127.0.0.1"))
        eq.IncluirEquipamento(Equip("Dois", "127.0.0.2"))
        Dim um = eq.RetornaID("Um"), dois = eq.RetornaID("Dois")

        ' Each statement links equipment "Um" from a different table, and each link has its own
        ' refusal code. The tempo_entre_acessos row has "Um" as the related equipment (second
        ' column), with "Dois" as the owner.
        Dim bloqueios As New List(Of Tuple(Of String, Equipamentos.ResultadoExclusaoEquipamento)) From {
            Tuple.Create("insert into eventos_acessos (id, equipamento_id) values (1, {0})", x.RegistrosEmAcessos),
            Tuple.Create("update equipamentos set controlador_id = {0} where id = " & dois, x.RegistrosEmControladorID),
            Tuple.Create("insert into equipamentos_consistencia values (" & dois & ", {0})", x.RegistrosEmEquipamentosConsistencia),
            Tuple.Create("insert into niveis_itens (equipamento_id) values ({0})", x.RegistrosEmNiveis),
            Tuple.Create("insert into usuarios_restricoes_equips (equipamento_id) values ({0})", x.RegistrosEmRestricoesUsuarios),
            Tuple.Create("insert into tempo_entre_acessos values (" & dois & ", {0}, 5)", x.RegistrosEmTempoEntreAcessos)}
        For Each b In bloqueios
            Executa(s, String.Format(b.Item1, um))
            ' Every linking table is emptied before the next case, so exactly one link is active
            ' when each result is checked.
            Assert.Equal(b.Item2, eq.ExcluirEquipamento(um))
            For Each limpa In {"delete from eventos_acessos", "update equipamentos set controlador_id = null", "delete from equipamentos_consistencia",
                               "delete from niveis_itens", "delete from usuarios_restricoes_equips", "delete from tempo_entre_acessos"}
                Executa(s, limpa)
            Next
        Next
        Assert.Equal(um, eq.RetornaID("Um"))

        ' Here "Um" is the owner of the timing row. Owner rows, digital-send rows and event
        ' records do not block the delete and are removed along with the equipment.
        eq.IncluirTempoEntreAcessos(um, dois, 30)
        Executa(s, "insert into pessoas_digitais_envios values (" & um & ")")
        Executa(s, "insert into eventos_registros (equipamento_id) values (" & um & ")")
        Assert.Equal(x.OK, eq.ExcluirEquipamento(um))
        Assert.Equal(0L, CLng(Valor(s, "select (select count(*) from tempo_entre_acessos) + (select count(*) from pessoas_digitais_envios) + (select count(*) from eventos_registros) + (select count(*) from equipamentos where id = " & um & ")")))
        ' A second delete of the same ID finds nothing.
        Assert.Equal(x.RegistroNaoEncontrado, eq.ExcluirEquipamento(um))
    End Sub

    <Fact>
    Public Sub Configuracao_ligacoes_e_comunicacao_do_equipamento()
        Dim s = NovaSessao()
        Dim eq As New Equipamentos(s)
        eq.IncluirEquipamento(Equip("Henry", "127.0.0.1", 3))
        eq.IncluirEquipamento(Equip("iDFace", "127.0.0.2", 22))
        Dim henry = eq.RetornaID("Henry"), face = eq.RetornaID("iDFace")

        Assert.True(eq.SalvaConfig(henry, "a\b"))
        Assert.True(eq.SalvaConfig(face, "x\y"))
        Assert.Equal({"a\b", "x\y"}, {eq.RetornaConfig(henry), eq.RetornaConfig(face)})
        ' The config for the iDFace record (model 22) is read back through RetornaConfig, but its
        ' config column stays NULL.
        Assert.True(IsDBNull(Valor(s, "select config from equipamentos where id = " & face)))

        eq.IncluiConsistencia(henry, face)
        eq.IncluiConsistencia(henry, 9)
        ' Consistencies come back as a bracketed, comma-separated list of the linked IDs. The ID 9
        ' is accepted even though no equipment has it.
        Assert.Equal("(" & face & ", 9)", eq.RetornaConsistencias(henry))
        eq.ApagaConsistencia(henry, 9)
        Assert.Equal("(" & face & ")", eq.RetornaConsistencias(henry))
        ' Without a second ID, every consistency of the equipment is removed, and the list becomes
        ' the empty string.
        eq.ApagaConsistencia(henry)
        Assert.Equal("", eq.RetornaConsistencias(henry))

        eq.IncluirTempoEntreAcessos(henry, face, 60)
        Dim t = eq.RetornaTabelaTempoEntreAcesso(henry)
        ' The related equipment is shown as "code - description", with code "001" shown as 1.
        Assert.Equal("1 - iDFace", t.Rows(0)("equip_relacionado"))
        Assert.Equal(60L, CLng(t.Rows(0)("tempo")))
        eq.ApagarTempoEntreAcessos(henry)
        Assert.Equal(0, eq.RetornaTabelaTempoEntreAcesso(henry).Rows.Count)

        ' Henry with Epron 7 over USB must disconnect; a NULL Epron version reads as 0.
        Executa(s, "update equipamentos set tipo_com = " & CInt(TipoComunicacao.USB) & " where id = " & henry)
        Assert.True(eq.RequerDesconectar(henry))
        Executa(s, "update equipamentos set versao_epron = null where id = " & henry)
        Assert.False(eq.RequerDesconectar(henry))
        Assert.False(eq.RequerDesconectar(8, 7, 3))

        Assert.True(eq.MarcaComunicando(henry, True))
        ' A second mark with the same value returns False, and switching to False makes True
        ' succeed again.
        Assert.False(eq.MarcaComunicando(henry, True))
        Assert.True(eq.MarcaComunicando(henry, False))
        Assert.True(eq.MarcaComunicando(henry, True))

        Assert.True(eq.AlteraEstacao(henry, "PC1"))
        Assert.True(eq.AlteraEstacao(face, "PC1"))
        ' After the same station is given to both records, only one row keeps it.
        Assert.Equal(1L, CLng(Valor(s, "select count(*) from equipamentos where estacao = 'PC1'")))

        Assert.Equal(ScannersDigitais.TiposBiometrias.Henry7x, eq.RetornaTipoBiometria(henry))
        Assert.Equal(ScannersDigitais.TiposBiometrias.DigiconSagem, eq.RetornaTipoBiometria(face))
        ' An ID with no record gives NaoInformado.
        Assert.Equal(ScannersDigitais.TiposBiometrias.NaoInformado, eq.RetornaTipoBiometria(999))
    End Sub

    <Fact>
    Public Sub Catalogo_de_modelos_filtrado_pelas_licencas()
        Dim s = NovaSessao()
        ' Adds model 101 to the catalogue next to the models that come with it.
        Executa(s, "insert into equipamentos_modelos values (101, 'Acme', 'Leitor X', 'prg.exe', null, 1)")
        ' These licence settings decide which brands RetornaLista includes. Henry and ZK appear in
        ' the list of brands.
        s.SalvarConfig("EQUIP_HENRY", "True")
        s.SalvarConfig("EQUIP_ZK", "True")
        Dim lista As New ListaEquipamentosDisponiveis(s)

        Dim marcas = lista.RetornaLista().Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Marca"))).Distinct().ToList()
        ' Brands are listed in first-seen order with duplicates removed, and the inserted model's
        ' brand "Acme" comes last.
        Assert.Equal({"Henry", "Genérico", "Galnelia", "ZK", "Acme"}, marcas)
        Assert.Equal(29, lista.RetornaLista(True).Rows.Count)
        ' Model 102 gives "Modelo" and model 29 gives an empty string.
        Assert.Equal({"Henry", "Acme", "Modelo", ""}, {lista.RetornaMarca(17), lista.RetornaMarca(101), lista.RetornaMarca(102), lista.RetornaMarca(29)})
        Assert.Equal("Commbox", New ListaEquipamentosDisponiveis(s, True).RetornaMarca(2, True))

        Assert.True(lista.UsaDigital(101))
        Assert.True(lista.PermiteEnviarDigitais(22))
        Assert.False(lista.PermiteReceberDigitais(22))
        Assert.False(lista.PermiteEnviarDigitais(18))
        Assert.True(lista.PermiteEnvioListaAcesso(101))
        Assert.False(lista.PermiteEnvioDataHora(101))
        Assert.True(lista.PermiteRecebimentoRegistros(3))
        Assert.True(lista.UsaCodigoEquipamentoComLetras(101))

        Dim serial, tcp, usb, modem, lpt, gprs As Boolean, velocidades As String = ""
        lista.RetornaDadosPorVersaoEpron(1, "6x", serial, tcp, usb, modem, lpt, gprs, velocidades)
        ' For Epron version 1 and "6x", serial, TCP and GPRS are enabled, with speeds 9600 and
        ' 19200.
        Assert.Equal({True, True, False, False, False, True}, {serial, tcp, usb, modem, lpt, gprs})
        Assert.Equal("9600;19200", velocidades)
    End Sub

End Class
