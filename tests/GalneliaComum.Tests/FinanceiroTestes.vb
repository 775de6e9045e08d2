''' <summary>
''' Finance: receivables, charge generation, bank-slip layouts, return files and due-date warnings.
''' </summary>
Public Class FinanceiroTestes

    ''' <summary>
    ''' Builds a quoted SQL date literal at midnight: 5 March 2024 becomes '2024-03-05 00:00:00'.
    ''' The backslashes make the apostrophes literal in the format string.
    ''' </summary>
    Private Shared Function D(ByVal Data As Date) As String
        Return Data.ToString("\'yyyy-MM-dd 00:00:00\'")
    End Function

    ''' <summary>
    ''' Person 10 with service 1 (value 50, due day DiaVenc, blocking with tolerance Tol).
    ''' </summary>
    Private Shared Function SessaoComServico(Optional ByVal DiaVenc As Integer = 10, Optional ByVal Tol As Integer = 5, Optional ByVal Geracao As Integer = 0) As Sessao
        ' Person 10 has gerar_boleto_auto off, and usa_valores_especiais 0 means the service's own
        ' blocking rule applies to her.
        Dim s = NovaSessao()
        Executa(s, "insert into pessoas (id, nome, estado, classificacao_id, empresa_id, gerar_boleto_auto) values (10, 'Ana', 0, 2, 1, 0)")
        Executa(s, "insert into servicos (id, valor, dia_vencimento, bloquear_acesso, bloquear_tolerancia, geracao, intervalo) values (1, 50, " & DiaVenc & ", 1, " & Tol & ", " & Geracao & ", 1)")
        Executa(s, "insert into pessoas_servicos (pessoa_id, servico_id, usa_valores_especiais) values (10, 1, 0)")
        Return s
    End Function

    ''' <summary>
    ''' Inserts a receivable of 50 through ContasReceber, so its validation runs, and returns the
    ''' highest ID, which is the row just added.
    ''' </summary>
    Private Shared Function Conta(ByVal s As Sessao, ByVal Vencimento As Date, Optional ByVal ServicoID As Integer = 1) As Integer
        Dim cr As New ContasReceber(s)
        Assert.Equal(ContasReceber.ResultadoGravacaoContaReceber.OK, cr.IncluirContaReceber(New ContasReceber.stuCONTA_RECEBER With {.PessoaID = 10, .ServicoID = ServicoID, .Vencimento = Vencimento, .Valor = 50}))
        Return CInt(Valor(s, "select max(id) from contas_receber"))
    End Function

    ' ---------- Receivables ----------

    <Fact>
    Public Sub Conta_a_receber_incluida_quitada_paga_com_recibo_e_excluida()
        Dim s = SessaoComServico()
        Dim cr As New ContasReceber(s)
        Dim id = Conta(s, Today)
        Dim dados As New ContasReceber.stuCONTA_RECEBER

        Assert.True(cr.LocalizarContaReceber(id, dados))
        dados.Observacao = "  mensalidade "
        Assert.Equal(ContasReceber.ResultadoGravacaoContaReceber.OK, cr.AlterarContaReceber(id, dados))
        cr.LocalizarContaReceber(id, dados)
        ' The changed observation is saved trimmed.
        Assert.Equal("mensalidade", dados.Observacao)

        Assert.True(cr.QuitarConta(id))
        Assert.True(cr.ContaReceberQuitada(id))
        cr.DesquitarConta(id)
        Assert.False(cr.ContaReceberQuitada(id))

        Executa(s, "insert into cheques (id) values (7)")
        Executa(s, "insert into contas_receber_pagtos (conta_receber_id, cheque_id, pagto_valor) values (" & id & ", 7, 30)")
        ' A cheque payment of 30 against a due value of 50 leaves the account open. A further
        ' payment of 20 brings the total to 50, and the check then returns True.
        Assert.False(cr.VerificaEstadoConta(id))
        Executa(s, "insert into contas_receber_pagtos (conta_receber_id, pagto_valor) values (" & id & ", 20)")
        Assert.True(cr.VerificaEstadoConta(id))
        ' Only payments that carry a cheque contribute IDs.
        Assert.Equal({7}, cr.RetornaIDsDosChequesDaConta(id).ToArray())

        Assert.Equal(1, cr.RetornarNumeroSequencialRecibo(id))
        ' Asking again for the same receivable returns its existing number. A new receivable gets
        ' the next one, 2.
        Assert.Equal(1, cr.RetornarNumeroSequencialRecibo(id))
        Assert.Equal(2, cr.RetornarNumeroSequencialRecibo(Conta(s, Today)))

        ' Deleting with True also removes the payments and the cheque, and it writes one
        ' contas_excluidas row with the person and service.
        Assert.Equal(ContasReceber.ResultadoExclusaoContaReceber.OK, cr.ExcluirContaReceber(id, True))
        Assert.False(cr.LocalizarContaReceber(id, dados))
        Assert.Equal(0L, CLng(Valor(s, "select count(*) from contas_receber_pagtos")))
        Assert.Equal(0L, CLng(Valor(s, "select count(*) from cheques")))
        Assert.Equal(1L, CLng(Valor(s, "select count(*) from contas_excluidas where pessoa_id = 10 and servico_id = 1")))
        Assert.Equal(ContasReceber.ResultadoExclusaoContaReceber.OK, cr.ExcluirContaReceber(Conta(s, Today, 0), True))
        ' The receivable with service 0 is deleted without a new contas_excluidas row, so the
        ' count stays 1.
        Assert.Equal(1L, CLng(Valor(s, "select count(*) from contas_excluidas")))
    End Sub

    <Fact>
    Public Sub Conta_a_receber_rejeita_dados_invalidos()
        Dim s = SessaoComServico()
        Dim cr As New ContasReceber(s)
        Dim c As New ContasReceber.stuCONTA_RECEBER With {.PessoaID = 10, .Vencimento = Today, .Valor = -1}

        ' Each case fixes the previous fault and breaks the next field: the value is checked, then
        ' the person, then the due date. A year-1800 date counts as empty.
        Assert.Equal(ContasReceber.ResultadoGravacaoContaReceber.ValorDeveSerPositivo, cr.IncluirContaReceber(c))
        c.Valor = 1 : c.PessoaID = 0
        Assert.Equal(ContasReceber.ResultadoGravacaoContaReceber.PessoaIDVazio, cr.IncluirContaReceber(c))
        c.PessoaID = 10 : c.Vencimento = New Date(1800, 1, 1)
        Assert.Equal(ContasReceber.ResultadoGravacaoContaReceber.VencimentoVazio, cr.IncluirContaReceber(c))
        Assert.Equal(0L, CLng(Valor(s, "select count(*) from contas_receber")))
        Assert.Equal(ContasReceber.ResultadoExclusaoContaReceber.RegistroNaoEncontrado, cr.ExcluirContaReceber(99))
    End Sub

    ' ---------- Financial access check ----------

    <Fact>
    Public Sub Acesso_bloqueado_so_por_conta_aberta_vencida_alem_da_tolerancia()
        Dim s = SessaoComServico(Tol:=5)
        Dim cr As New ContasReceber(s)

        Dim id = Conta(s, Today.AddDays(-5))
        Assert.True(cr.ConsultarAcesso(10))               ' last day of tolerance
        ' Moves the due date straight to six days ago, one day past the five-day tolerance.
        Executa(s, "update contas_receber set vencimento = " & D(Today.AddDays(-6)) & " where id = " & id)
        Assert.False(cr.ConsultarAcesso(10))
        cr.QuitarConta(id)
        Assert.True(cr.ConsultarAcesso(10))               ' settled charges never block

        cr.DesquitarConta(id)
        Executa(s, "update pessoas_servicos set usa_valores_especiais = 1, bloquear_acesso = 0")
        Assert.True(cr.ConsultarAcesso(10))               ' the person's own rule replaces the service's
    End Sub

    <Fact>
    Public Sub Dependente_segue_o_titular_e_tabela_filtrada_por_situacao()
        Dim s = SessaoComServico(Tol:=0)
        Executa(s, "insert into pessoas (id, nome, estado, classificacao_id) values (11, 'Bia', 0, 2)")
        Executa(s, "insert into pessoas_dependentes (pessoa_id, dependente_id) values (10, 11)")
        Conta(s, Today.AddDays(-1))
        Dim cr As New ContasReceber(s)

        ' With tolerance 0, yesterday's open charge on holder 10 blocks dependent 11 as well.
        Assert.False(cr.ConsultarAcesso(11))
        Dim dt As New DataTable
        dt.Columns.Add("pid", GetType(Integer))
        For Each p In {10, 12, 11, 10} : dt.Rows.Add(p) : Next
        cr.RemoverPessoasDataTableSituacaoFinanceira(dt, True, "pid")
        ' Rows for blocked people are dropped, including both copies of 10 and the row for 11.
        ' Only 12 is left, since 12 has no record at all.
        Assert.Equal({12}, dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))).ToArray())
    End Sub

    ' ---------- Charge generation ----------

    <Fact>
    Public Sub Geracao_em_massa_cria_cobrancas_periodicas_sem_duplicar()
        Dim s = SessaoComServico(DiaVenc:=1)
        Executa(s, "insert into contas_correntes (id, descricao, gera_boletos) values (3, 'Banco', 1)")
        Executa(s, "update pessoas set gerar_boleto_auto = 1, conta_boleto_id = 3")
        Dim cr As New ContasReceber(s)
        Dim passos As New List(Of Integer)
        AddHandler cr.Progresso, Sub(t, p) passos.Add(p)
        ' Three months ahead with intervalo 1 makes three monthly charges.
        s.SalvarConfig("GerarContasReceberMeses", "3")

        Assert.True(cr.GerarContas())
        ' The second run finds the charges already there and adds none, so the counts stay at
        ' three.
        Assert.True(cr.GerarContas())

        Assert.Equal(3L, CLng(Valor(s, "select count(*) from contas_receber where servico_id = 1 and pessoa_id = 10 and valor = 50 and boleto_id is not null")))
        Assert.Equal(3L, CLng(Valor(s, "select count(*) from boletos where conta_corrente_id = 3")))
        ' Progresso reports 1 on each run, which matches the single person to process.
        Assert.Equal({1, 1}, passos.ToArray())
        ' A full run records today's date in dd/MM/yyyy format.
        Assert.Equal(Today.ToString("dd/MM/yyyy"), s.LerConfig("Data_Ult_Geracao_Contas_Receber"))
    End Sub

    <Fact>
    Public Sub Geracao_de_uma_pessoa_e_cancelamento()
        Dim s = SessaoComServico(DiaVenc:=0, Geracao:=1)
        Executa(s, "update servicos set intervalo = 2")
        Executa(s, "update pessoas_servicos set data_inicio = " & D(New Date(2023, 11, 15)))
        Dim cr As New ContasReceber(s)

        Dim contas = cr.RetornaContasGerar(10, True, New Date(2024, 1, 15), New Date(2024, 4, 15))
        ' With dia_vencimento 0, the day comes from the start date (15th). With intervalo 2 the
        ' dates are 15 Nov, 15 Jan and 15 Mar; only January and March fall inside the 15 Jan–15
        ' Apr window.
        Assert.Equal({New Date(2024, 1, 15), New Date(2024, 3, 15)}, contas.Select(Function(c) c.ContaReceber.Vencimento).ToArray())
        Executa(s, "update pessoas_servicos set data_inicio = " & D(Today.AddMonths(-2)))
        Assert.True(cr.GerarContas(10))
        Assert.Equal(1L, CLng(Valor(s, "select count(*) from contas_receber")))
        ' Generating for one person does not touch the last-generation date.
        Assert.Equal("", s.LerConfig("Data_Ult_Geracao_Contas_Receber"))

        ' Cancelling from the first progress report stops the full run before it records a date.
        AddHandler cr.Progresso, Sub(t, p) cr.CancelaGeracaoContas()
        Executa(s, "insert into pessoas (id, nome, estado, classificacao_id) values (11, 'Bia', 0, 2)")
        cr.GerarContas()
        Assert.Equal("", s.LerConfig("Data_Ult_Geracao_Contas_Receber"))
    End Sub

    <Fact>
    Public Sub Vencimento_desviado_de_fim_de_semana_e_feriado()
        Dim s = SessaoComServico()
        ' Saturday of next week: on a Wednesday, 6 - 3 = 3 days plus 7 makes it 10 days ahead, and
        ' on a Sunday 6 + 7 = 13.
        Dim sabado = Today.AddDays(DayOfWeek.Saturday - Today.DayOfWeek).AddDays(7)
        Executa(s, "update servicos set dia_vencimento = " & sabado.Day & ", ignorar_sab = 1, ignorar_dom = 1, ignorar_fer = 1")
        Executa(s, "insert into feriados (data, empresa_id) values (" & D(sabado.AddDays(2)) & ", 0)")
        Dim cr As New ContasReceber(s)

        ' The due date is pushed forward past Saturday, Sunday and the Monday holiday (sabado +
        ' 2), landing on Tuesday, sabado + 3.
        Assert.Equal(sabado.AddDays(3), cr.RetornaContasGerar(10, False, sabado, sabado).Single().ContaReceber.Vencimento)
        Executa(s, "update servicos set ignorar_antes = 1")
        ' With ignorar_antes the date moves back instead, to the Friday before.
        Assert.Equal(sabado.AddDays(-1), cr.RetornaContasGerar(10, False, sabado, sabado).Single().ContaReceber.Vencimento)
    End Sub

    <Fact>
    Public Sub Aviso_de_geracao_de_contas()
        Dim s = SessaoComServico()
        Dim cr As New ContasReceber(s)

        ' A zero month count is refused with a message, and an empty string means the settings
        ' were saved.
        Assert.NotEqual("", cr.SalvarConfigsAvisoGerar(New ContasReceber.stuCONFIG_AVISO_GERAR_CONTAS With {.Meses = 0}))
        Assert.Equal("", cr.SalvarConfigsAvisoGerar(New ContasReceber.stuCONFIG_AVISO_GERAR_CONTAS With {.Meses = 2}))
        Assert.Equal(2, CInt(cr.CarregaConfigsAvisoGerar().Meses))
        Assert.True(cr.ChecaDataGeracaoContasReceber())   ' never generated
        s.SalvarConfig("Data_Ult_Geracao_Contas_Receber", Today.AddMonths(-1).ToString("dd/MM/yyyy"))
        ' With Meses 2, a run one month ago gives no warning, and a run two months ago gives one.
        Assert.False(cr.ChecaDataGeracaoContasReceber())
        s.SalvarConfig("Data_Ult_Geracao_Contas_Receber", Today.AddMonths(-2).ToString("dd/MM/yyyy"))
        Assert.True(cr.ChecaDataGeracaoContasReceber())
        cr.SalvarConfigsAvisoGerar(New ContasReceber.stuCONFIG_AVISO_GERAR_CONTAS With {.NaoAvisar = True})
        Assert.False(cr.ChecaDataGeracaoContasReceber())
    End Sub

    ' ---------- Bank-slip layouts ----------

    <Fact>
    Public Sub Layout_de_boleto_campos_ordem_exemplo_nome_e_exclusao()
        Dim s = NovaSessao()
        Dim bl As New BoletosLayouts(s)
        Dim campo As New BoletosLayouts.stuLAYOUT With {.Nome = "Banco X", .Campo = BoletosLayouts.TCampoLayout.GeralTextoFixo, .Valor = "REM", .Ordem = 1, .Secao = BoletosLayouts.TSecaoLayout.Cabecalho}

        Assert.Equal(BoletosLayouts.ResultadoGravacaoLayout.Ok, bl.IncluirLayout(campo))
        ' Adding the same name and order twice is refused. NovaOrdem then returns the next free
        ' order, 2.
        Assert.Equal(BoletosLayouts.ResultadoGravacaoLayout.OrdemJaExiste, bl.IncluirLayout(campo))
        Assert.Equal(2, bl.NovaOrdem("Banco X"))
        campo.Campo = BoletosLayouts.TCampoLayout.GeralEspacos : campo.Valor = "3" : campo.Ordem = 2
        bl.IncluirLayout(campo)
        campo.Campo = BoletosLayouts.TCampoLayout.ContaCorrenteAgencia : campo.Valor = "0001" : campo.Ordem = 3
        bl.IncluirLayout(campo)
        Dim idEspacos = CInt(Valor(s, "select id from boletos_layouts where ordem = 2"))
        campo.Campo = BoletosLayouts.TCampoLayout.GeralEspacos : campo.Valor = "2" : campo.Ordem = 2
        ' The spaces field in order 2 is changed from 3 spaces to 2.
        Assert.Equal(BoletosLayouts.ResultadoGravacaoLayout.Ok, bl.AlterarLayout(idEspacos, campo))

        Dim textos As New List(Of String), cores As New List(Of Drawing.Color)
        bl.ExemploLayout("Banco X", BoletosLayouts.TSecaoLayout.Cabecalho, textos, cores)
        ' The header sample is the fixed text "REM", then two spaces, then the agency shown as
        ' four "a" characters.
        Assert.Equal("REM  aaaa", String.Concat(textos))
        Assert.Equal("Conta Corrente - Agência", bl.CampoEnumToString(BoletosLayouts.TCampoLayout.ContaCorrenteAgencia))

        Assert.Equal("", bl.TestaNomeLayout("", "Banco Y"))
        ' Name clashes ignore case, and keeping a layout's current name is allowed.
        Assert.NotEqual("", bl.TestaNomeLayout("", "banco x"))
        Assert.Equal("", bl.TestaNomeLayout("Banco X", "Banco X"))
        Executa(s, "insert into contas_correntes (descricao, layout_boleto) values ('Conta', 'Banco X')")
        ' Renaming updates every field row of the layout and the contas_correntes rows that point
        ' to it.
        bl.AlteraNome("Banco X", "Banco Y")
        Assert.Equal("Banco Y", Valor(s, "select layout_boleto from contas_correntes"))
        Assert.Equal(3L, CLng(Valor(s, "select count(*) from boletos_layouts where nome = 'Banco Y'")))

        Assert.Equal(BoletosLayouts.ResultadoExclusaoLayout.RegistrosEmContasCorrentes, bl.ExcluirLayout("Banco Y"))
        ' A single field can be deleted by ID while an account still uses the layout. Deleting by
        ' name is blocked until that account is gone, and it then removes the two remaining rows.
        Assert.Equal(BoletosLayouts.ResultadoExclusaoLayout.Ok, bl.ExcluirLayout(idEspacos))
        Executa(s, "delete from contas_correntes")
        Assert.Equal(BoletosLayouts.ResultadoExclusaoLayout.Ok, bl.ExcluirLayout("Banco Y"))
        Assert.Equal(0L, CLng(Valor(s, "select count(*) from boletos_layouts")))
    End Sub

    <Fact>
    Public Sub Layout_de_boleto_rejeita_campos_invalidos()
        Dim bl As New BoletosLayouts(NovaSessao())
        Dim campo As New BoletosLayouts.stuLAYOUT With {.Nome = "  ", .Valor = "1"}

        Assert.Equal(BoletosLayouts.ResultadoGravacaoLayout.NomeVazio, bl.IncluirLayout(campo))
        campo.Nome = "x" : campo.Valor = " "
        Assert.Equal(BoletosLayouts.ResultadoGravacaoLayout.ValorVazio, bl.IncluirLayout(campo))
        campo.Valor = "1; drop table pessoas"
        ' A value containing a semicolon is refused for its characters.
        Assert.Equal(BoletosLayouts.ResultadoGravacaoLayout.ValorCaracteresInvalidos, bl.IncluirLayout(campo))
        Assert.Equal(BoletosLayouts.ResultadoGravacaoLayout.RegistroNaoEncontrado, bl.AlterarLayout(99, New BoletosLayouts.stuLAYOUT With {.Nome = "x", .Valor = "1"}))
    End Sub

    <Fact>
    Public Sub Layout_de_boleto_importado_de_arquivo_windows_1252()
        Dim s = NovaSessao()
        Dim bl As New BoletosLayouts(s)
        Dim arquivo = IO.Path.Combine(s.CaminhoApp, "layout.txt")
        ' File format: the layout name, the uppercase flag, then one "<section><field
        ' description>=<value>" line per field. The blank line yields no field. The file is
        ' written as Windows-1252 so that "Agência" matches the field's description.
        IO.File.WriteAllText(arquivo, "Banco Z" & vbCrLf & "True" & vbCrLf & "0Conta Corrente - Agência=0001" & vbCrLf & vbCrLf & "1Pessoa - Nome=40" & vbCrLf & "2Qualquer=FIM" & vbCrLf, Text.Encoding.GetEncoding(1252))
        Dim nome As String = "", maiusculo As Boolean

        Assert.True(bl.ImportarArquivoLayout(arquivo, nome, maiusculo))
        Assert.Equal("Banco Z", nome)
        Assert.True(maiusculo)
        Dim dt = Cria_Database(s).RetornaTabela("select secao, comando, valor, ordem from boletos_layouts where nome = 'Banco Z' order by ordem", 0)
        ' Rows come out as section:command:value:order. "Agência" maps to command 3, "Pessoa -
        ' Nome" to 21 and "Qualquer" to 2, and orders 1 to 3 follow the file's line order.
        Assert.Equal({"0:3:0001:1", "1:21:40:2", "2:2:FIM:3"}, dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join(":", r.ItemArray)).ToArray())
    End Sub

    ' ---------- Return-file layouts ----------

    Private Shared Function LayoutRetorno() As BoletosRetornosLayouts.stuBoletoRetornoLayout
        ' Positions are 1-based: "D" in column 1, the receivable number in columns 2–7, the DDMMAA
        ' date in 8–13, the whole value in 14–18 and the cents in 19–20.
        Return New BoletosRetornosLayouts.stuBoletoRetornoLayout With {
            .Nome = "Retorno", .IdentificacaoDetalhe = "D", .IdentificacaoDetalheInicio = 1, .IdentificacaoDetalheTamanho = 1,
            .ContaReceberNumeroInicio = 2, .ContaReceberNumeroTamanho = 6,
            .ContaReceberDataInicio = 8, .ContaReceberDataTamanho = 6, .ContaReceberDataFormato = "DDMMAA",
            .ContaReceberValorInteiroInicio = 14, .ContaReceberValorInteiroTamanho = 5,
            .ContaReceberValorDecimalInicio = 19, .ContaReceberValorDecimalTamanho = 2}
    End Function

    <Fact>
    Public Sub Layout_de_retorno_salvo_localizado_renomeado_importado_e_excluido()
        Dim s = NovaSessao()
        Dim rl As New BoletosRetornosLayouts(s)
        Dim lido As New BoletosRetornosLayouts.stuBoletoRetornoLayout

        Assert.Equal(BoletosRetornosLayouts.ResultadoGravacaoLayout.OK, rl.SalvarLayout(LayoutRetorno()))
        Dim l = LayoutRetorno() : l.ContaReceberNumeroTamanho = 8
        ' Saving under an existing name overwrites that layout, so the count stays 1 and the size
        ' reads back as 8.
        Assert.Equal(BoletosRetornosLayouts.ResultadoGravacaoLayout.OK, rl.SalvarLayout(l))
        Assert.True(rl.Localizar("Retorno", lido))
        Assert.Equal(8, lido.ContaReceberNumeroTamanho)
        Assert.Equal(1L, CLng(Valor(s, "select count(*) from boletos_retornos_layouts")))

        rl.AlterarNome("Retorno", "Banco A")
        Assert.False(rl.Localizar("Retorno", lido))
        Assert.Equal(BoletosRetornosLayouts.ResultadoExclusaoLayout.OK, rl.ExcluirLayout("Banco A"))
        Assert.Equal(BoletosRetornosLayouts.ResultadoExclusaoLayout.RegistroNaoEncontrado, rl.ExcluirLayout("Banco A"))

        Dim arquivo = IO.Path.Combine(s.CaminhoApp, "retorno.cfg")
        ' An import file holds KEY=value lines, and the "comentario" line without "=" adds no
        ' setting. The decimal size is left out on purpose, so the first import fails.
        IO.File.WriteAllLines(arquivo, {"nome=Importado", "PALAVRAIDENTIFICACAO=D", "IDENTIFICACAODETALHEINICIO=1", "IDENTIFICACAODETALHETAMANHO=1",
                                        "CONTANUMEROINICIO=2", "CONTANUMEROTAMANHO=6", "CONTADATAINICIO=8", "CONTADATATAMANHO=6", "CONTADATAFORMATO=DDMMAA",
                                        "CONTAVALORINTEIROINICIO=14", "CONTAVALORINTEIROTAMANHO=5", "CONTAVALORDECIMALINICIO=19", "comentario"})
        Assert.Equal(BoletosRetornosLayouts.ResultadoGravacaoLayout.ContaReceberValorDecimalTamanhoInvalido, rl.ImportarArquivo(arquivo))
        IO.File.AppendAllText(arquivo, "CONTAVALORDECIMALTAMANHO=2" & vbCrLf)
        ' Appending the missing key makes the same file import under its "nome" value.
        Assert.Equal(BoletosRetornosLayouts.ResultadoGravacaoLayout.OK, rl.ImportarArquivo(arquivo))
        Assert.True(rl.Localizar("Importado", lido))
        Assert.Equal("DDMMAA", lido.ContaReceberDataFormato)
    End Sub

    <Fact>
    Public Sub Layout_de_retorno_validado()
        Dim rl As New BoletosRetornosLayouts(NovaSessao())
        Dim l = LayoutRetorno()

        l.IdentificacaoDetalhe = "" : Assert.Equal(BoletosRetornosLayouts.ResultadoGravacaoLayout.IdentificacaoDetalheVazio, rl.SalvarLayout(l))
        l = LayoutRetorno() : l.ContaReceberDataInicio = 0 : Assert.Equal(BoletosRetornosLayouts.ResultadoGravacaoLayout.ContaReceberDataInicioInvalido, rl.SalvarLayout(l))
        ' A name with a quote and a semicolon is refused for its characters.
        l = LayoutRetorno() : l.Nome = "a'; drop table x --" : Assert.Equal(BoletosRetornosLayouts.ResultadoGravacaoLayout.NomeCaracteresInvalidos, rl.SalvarLayout(l))
        Dim sem = New BoletosRetornosLayouts(NovaSessao(0))
        Assert.Equal(BoletosRetornosLayouts.ResultadoGravacaoLayout.UsuarioNaoEncontrado, sem.SalvarLayout(LayoutRetorno()))
    End Sub

    ' ---------- Bank return files ----------

    <Fact>
    Public Sub Arquivo_de_retorno_processado_e_importado_quita_as_contas()
        Dim s = SessaoComServico()
        Dim id1 = Conta(s, Today), id2 = Conta(s, Today.AddMonths(1))
        Dim br As New BoletosRetornos(s)
        Dim pago = New Date(2024, 3, 5)
        Call New BoletosRetornosLayouts(s).SalvarLayout(LayoutRetorno())
        Dim arquivo = IO.Path.Combine(s.CaminhoApp, "ret.txt")
        ' The header, trailer and non-"D" lines are not detail lines. id1 was paid on 05/03/24
        ' with 00050+00 = 50.00, and id2 on 01/04/24 with 00012+34 = 12.34. Receivable 999 does
        ' not exist.
        IO.File.WriteAllLines(arquivo, {"HEADER",
                                        "D" & id1.ToString("000000") & "050324" & "00050" & "00",
                                        "D" & id2.ToString("000000") & "010424" & "00012" & "34",
                                        "D000999" & "050324" & "00001" & "00",
                                        "T"})

        ' Importing before any file has been processed is refused.
        Assert.Equal(BoletosRetornos.ResultadoImportacaoRetornos.ArquivoNaoProcessado, br.ImportarRetornos(3))
        Assert.Equal(BoletosRetornos.ResultadoProcessamentoArquivo.LayoutNaoEncontrado, br.ProcessarArquivo("Outro", arquivo))
        Assert.Equal(BoletosRetornos.ResultadoProcessamentoArquivo.OK, br.ProcessarArquivo("Retorno", arquivo))
        Dim dt = br.RetornaTabelaDadosArquivo()
        ' Columns: receivable number, payment date, paid value, person, due date, due value,
        ' validity. Values use a comma as the decimal mark.
        Assert.Equal({id1.ToString, "05/03/2024", "50,00", "Ana", Today.ToString("dd/MM/yyyy"), "50,00", "True"}, dt.Rows(0).ItemArray.Select(Function(v) v.ToString).ToArray())
        ' The line for receivable 999 is marked invalid.
        Assert.Equal({True, True, False}, dt.Rows.Cast(Of DataRow).Select(Function(r) CBool(r("linha_valida"))).ToArray())

        Assert.Equal(BoletosRetornos.ResultadoImportacaoRetornos.OK, br.ImportarRetornos(3))
        Dim cr As New ContasReceber(s)
        ' Both receivables are settled, including id2 with 12.34 paid against 50. Payments land in
        ' account 3, the ID passed to ImportarRetornos, and total 50 + 12.34 = 62.34.
        Assert.True(cr.ContaReceberQuitada(id1) And cr.ContaReceberQuitada(id2))
        Assert.Equal(62.34, CDbl(Valor(s, "select sum(pagto_valor) from contas_receber_pagtos where conta_corrente_id = 3")), 6)
        Assert.Equal(pago, CDate(Valor(s, "select pagto_data from contas_receber_pagtos where conta_receber_id = " & id1)))
        ' The history row records three detail lines, two settlements and the file path.
        Assert.Equal(2L, CLng(Valor(s, "select quantidade_quitacoes from boletos_retornos_historico where quantidade_boletos = 3")))
        Assert.Equal(arquivo, CStr(Valor(s, "select local_arquivo from boletos_retornos_historico where quantidade_boletos = 3")))

        ' Importing the same data again is refused, and no payment rows are added.
        Assert.Equal(BoletosRetornos.ResultadoImportacaoRetornos.ExistemContasJaQuitadas, br.ImportarRetornos(3))
        Assert.Equal(2L, CLng(Valor(s, "select count(*) from contas_receber_pagtos")))
        br.SalvarHistorico(pago, 1, 9, 8, "manual.txt")
        ' The fourth argument of SalvarHistorico is what quantidade_quitacoes stores.
        Assert.Equal(8L, CLng(Valor(s, "select quantidade_quitacoes from boletos_retornos_historico where local_arquivo = 'manual.txt'")))
    End Sub

    ' ---------- Due-date warnings ----------

    <Fact>
    Public Sub Aviso_de_vencimento_dentro_da_tolerancia_e_antes_do_vencimento()
        Dim s = SessaoComServico(DiaVenc:=0, Tol:=5, Geracao:=1)
        Dim av As New AvisosVencimento(s)
        ' The message template uses <data:format> and <dias> placeholders, which are filled with
        ' the due date and the days left.
        av.SalvarConfigAvisosVencimento(New AvisosVencimento.stuCONFIG_AVISOS With {.ExibirDiasAntesVencimento = 5, .MsgAntesVencimento = "Vence <data:dd/mm/yyyy> em <dias> dias", .ExibirDentroTolerancia = True})
        Dim cfg = av.RetornaConfigAvisosVencimento()
        Assert.Equal(5, cfg.ExibirDiasAntesVencimento)
        Assert.True(cfg.ExibirDentroTolerancia)

        ' With no open charge there is no message.
        Assert.Equal("", av.VerificaMensagemVencimento(10))
        Dim id = Conta(s, Today.AddDays(3))
        Assert.Equal("Vence " & Today.AddDays(3).ToString("dd/MM/yyyy") & " em 3 dias", av.VerificaMensagemVencimento(10))
        Conta(s, Today.AddDays(-2))
        Dim verde As Boolean = True
        ' A charge two days overdue, still inside the five-day tolerance, takes the message over
        ' from the upcoming one.
        Assert.Equal("Vencido em " & Today.AddDays(-2).ToString("dd/MM"), av.VerificaMensagemVencimento(10, False, verde))
        Executa(s, "update contas_receber set vencimento = " & D(Today.AddDays(-6)) & " where id <> " & id)
        verde = False
        ' With the overdue charge pushed past the tolerance and True passed, the message speaks of
        ' the next charge in three days, and verde comes back True.
        Assert.StartsWith("Próximo vencimento em 3 dias", av.VerificaMensagemVencimento(10, True, verde))
        Assert.True(verde)

        ' A periodic service's bill not yet generated, overdue but still inside the tolerance.
        s = SessaoComServico(DiaVenc:=0, Tol:=5, Geracao:=0)
        av = New AvisosVencimento(s)
        av.SalvarConfigAvisosVencimento(New AvisosVencimento.stuCONFIG_AVISOS With {.ExibirDentroTolerancia = True})
        ' For a periodic service with no charge generated, the message gives the last day of the
        ' five-day tolerance, today minus five, as the due date.
        Assert.Equal("Vencido em " & Today.AddDays(-5).ToString("dd/MM"), av.VerificaMensagemVencimento(10))
    End Sub

End Class
