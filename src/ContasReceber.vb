' Records receivable charges in contas_receber and decides whether a person may enter, based on
' their unpaid charges. GerarContas drives batch generation: for each person it selects, it asks
' RetornaContasGerar for the monthly charges their services still lack. When a charge calls for a
' boleto it creates that first, then inserts the charge through IncluirContaReceber, raising
' Progresso once per person and stopping early once CancelaGeracaoContas sets the shared Cancelou
' flag. IncluirContaReceber and AlterarContaReceber follow one path: ChecaDados validation, then
' GerarBoletoAutomatico, then a stored procedure on SQL Server and Oracle types or a built insert
' or update otherwise. ExcluirContaReceber removes payments, cheques, the charge and an unshared
' boleto, and can record the due date in contas_excluidas so that generation skips it later. A
' completed full run saves its date in session config, which ChecaDataGeracaoContasReceber
' compares with the reminder settings.
Imports System.Text
Imports Galnelia.DBA

Public Class ContasReceber

#Region "Declarações"

    ''' <summary>
    ''' Session handed to every query object, database connection, config read or write and log call
    ''' in this class; its DadosUsuario supplies the user stamped on writes and is checked before
    ''' writes and deletes.
    ''' </summary>
    Private minhaSESSAO As Sessao
    ''' <summary>
    ''' Reset to False by the constructor and at the start of every GerarContas run, and set only by
    ''' CancelaGeracaoContas. GerarContas tests it before each person, so the person in progress is
    ''' finished, and a cancelled run does not save the last generation date.
    ''' </summary>
    Private Cancelou As Boolean
    ''' <summary>
    ''' Handlers receive the total number of selected persons and the 1-based position of the person
    ''' about to be processed, once per person in GerarContas.
    ''' </summary>
    Public Delegate Sub ProgressoEventHandler(ByVal Total As Integer, ByVal Passo As Integer)
    Public Event Progresso As ProgressoEventHandler

    ''' <summary>
    ''' In-memory form of one contas_receber row. The insert and update paths write a zero
    ''' ServicoID, ProdutoID, BoletoID, ValorUnitario or Quantidade, and an empty Observacao, as
    ''' NULL. LoadData turns those NULLs back into zero and an empty string.
    ''' </summary>
    Structure stuCONTA_RECEBER

#Region "Campos"

        Dim ID As Integer
        Dim ServicoID As Integer ' ID do servico
        Dim ProdutoID As Integer
        Dim PessoaID As Integer
        Dim Vencimento As DateTime
        Dim Valor As Double ' valor_unitario*quantidade 
        Dim Observacao As String
        Dim Quitado As Boolean
        Dim BoletoID As Integer
        ''' <summary>
        ''' Filled only by LoadData from alteracao_usu_id and alteracao_data; writes ignore it and
        ''' stamp the session user and the current time instead.
        ''' </summary>
        Dim ControleReg As ControleDeRegistro
        Dim ValorUnitario As Double
        Dim Quantidade As Double

#End Region

    End Structure

    ''' <summary>
    ''' One charge proposed by RetornaContasGerar together with the decision on issuing its boleto;
    ''' GerarContas consumes it. ContaBoletoID stays 0 whenever GerarBoleto is False.
    ''' </summary>
    Structure stuCONTA_GERAR
        Public ContaReceber As stuCONTA_RECEBER
        Public GerarBoleto As Boolean
        Public ContaBoletoID As Integer

        ''' <summary>
        ''' GerarContas compares this with Periodica: for any other generation type the inserted
        ''' charge is logged, and the same comparison is passed to IncluirBoleto as its second
        ''' argument.
        ''' </summary>
        Public Geracao As Servicos.TipoGeracao
        Public BloquearAcesso As Boolean
        Public BloquearTolerancia As Byte
    End Structure

    ''' <summary>
    ''' Reminder settings read by CarregaConfigsAvisoGerar and saved by SalvarConfigsAvisoGerar.
    ''' Meses is how many months after the last full generation run the reminder becomes due;
    ''' NaoAvisar turns the reminder off.
    ''' </summary>
    Public Structure stuCONFIG_AVISO_GERAR_CONTAS
        Public Meses As Byte
        Public NaoAvisar As Boolean
    End Structure

#End Region

    ''' <summary>
    ''' The write methods return OK or the first failing check of ChecaDados, which tests in this
    ''' order: person, due date, value, observation text, session user.
    ''' </summary>
    Public Enum ResultadoGravacaoContaReceber
        OK
        PessoaIDVazio
        VencimentoVazio
        ValorDeveSerPositivo
        ObservacoesCaracteresInvalidos
        RegistroNaoEncontrado 'TRIGGER
        UsuarioNaoEncontrado
    End Enum

    ''' <summary>
    ''' ExcluirContaReceber returns UsuarioNaoEncontrado when the session user ID is 0,
    ''' UsuarioSemPermissaoParaContaCorrente when a payment sits on another current account,
    ''' RegistroNaoEncontrado when no charge row was deleted, and OK otherwise.
    ''' </summary>
    Public Enum ResultadoExclusaoContaReceber
        OK
        RegistroNaoEncontrado
        UsuarioSemPermissaoParaContaCorrente
        UsuarioNaoEncontrado
    End Enum

    Public Sub New(ByVal DLLSessao As Sessao)
        Cancelou = False
        minhaSESSAO = DLLSessao
    End Sub

    ''' <summary>
    ''' Only raises the flag; a running GerarContas sees it at its next person, so it can be called
    ''' from a Progresso handler.
    ''' </summary>
    Public Sub CancelaGeracaoContas()
        Cancelou = True
    End Sub

#Region "Métodos Públicos"

    Private Const CONFIG_Gerar_Contas_Aviso_Meses As String = "Gerar_Contas_Aviso_Meses"
    Private Const CONFIG_Nao_Avisar_Gerar_Contas As String = "Nao_Avisar_Gerar_Contas"

    ''' <summary>
    ''' Returns False as soon as one unpaid charge, whose service or product blocks access, has a
    ''' due date plus tolerance days earlier than today. Returns True otherwise, including when the
    ''' person owes nothing. Example: due on the 10th with tolerance 3 gives a block date of the
    ''' 13th, so access is denied from the 14th on. Service charges are checked before product
    ''' charges.
    ''' </summary>
    Public Function ConsultarAcesso(ByVal PessoaID As Integer) As Boolean
        Dim c As New Consultas(minhaSESSAO)
        Dim SQL As New System.Text.StringBuilder
        Dim Row As DataRow


        ' When EhAcademiaOuEstacionamentoNet is False, a dependent is judged by the charges of the
        ' person found in pessoas_dependentes. With several rows only the first is used; with
        ' none, the person's own ID stays.
        If Not EhAcademiaOuEstacionamentoNet(minhaSESSAO) Then
            SQL.Append("select pessoa_id from pessoas_dependentes where dependente_id = @dependente_id")

            c.PreparaSelectComando(SQL.ToString, 0)
            c.Insere_Parametro("@dependente_id", PessoaID, TiposCampos.Int)
            Using dtDependente As DataTable = c.RetornaSelectComando
                If dtDependente.Rows.Count > 0 Then PessoaID = CInt(dtDependente.Rows(0).Item("pessoa_id"))
            End Using
        End If

        ' Clearing the builder lets the same StringBuilder hold the next query; without it the new
        ' SQL would be appended to the old.
        SQL.Length = 0

        ' The left join keeps charges whose person has no pessoas_servicos row, leaving the
        ' override columns NULL. The inner join on servicos drops charges with no service, which
        ' the product query below covers.
        SQL.Append("select cr.vencimento, ps.usa_valores_especiais, ps.bloquear_acesso, ps.bloquear_tolerancia, ")
        SQL.Append("s.bloquear_acesso as sbloquear_acesso, s.bloquear_tolerancia as sbloquear_tolerancia ")
        SQL.Append("from contas_receber cr ")
        SQL.Append("left join pessoas_servicos ps on cr.pessoa_id = ps.pessoa_id and cr.servico_id = ps.servico_id ")
        SQL.Append("inner join servicos s on cr.servico_id = s.id ")
        SQL.Append("where cr.pessoa_id = @pessoa_id and cr.quitado = @quitado")

        c.PreparaSelectComando(SQL.ToString, 0)
        c.Insere_Parametro("@pessoa_id", PessoaID, TiposCampos.Int)
        c.Insere_Parametro("@quitado", False, TiposCampos.Boolean)

        Using dtServicos As DataTable = c.RetornaSelectComando
            For Each Row In dtServicos.Rows
                Dim BloquearAcesso As Boolean
                Dim BloquearTolerancia As Byte
                Dim DataBloqueio As Date

                ' Per-person values apply only when usa_valores_especiais is present and True;
                ' otherwise the service's own flag and tolerance decide. A NULL tolerance counts
                ' as zero days.
                If Row("usa_valores_especiais") IsNot DBNull.Value AndAlso CBool(Row("usa_valores_especiais")) Then
                    BloquearAcesso = CBool(Row("bloquear_acesso"))
                    BloquearTolerancia = CByte(IIf(Row("bloquear_tolerancia") Is DBNull.Value, 0, Row("bloquear_tolerancia")))

                Else
                    BloquearAcesso = CBool(Row("sbloquear_acesso"))
                    BloquearTolerancia = CByte(IIf(Row("sbloquear_tolerancia") Is DBNull.Value, 0, Row("sbloquear_tolerancia")))
                End If

                If BloquearAcesso Then
                    DataBloqueio = CDate(Row("vencimento"))
                    DataBloqueio = DataBloqueio.AddDays(BloquearTolerancia)
                    If Now.Date > DataBloqueio Then Return False
                End If
            Next
        End Using

        SQL.Length = 0


        ' The inner join on produtos limits this pass to product charges, and only the product's
        ' own blocking settings apply, with no per-person override.
        SQL.Append("select cr.vencimento, ")
        SQL.Append("pr.bloquear_acesso as bloquear_acesso, pr.bloquear_tolerancia as bloquear_tolerancia ")
        SQL.Append("from contas_receber cr ")
        SQL.Append("inner join produtos pr on cr.produto_id = pr.id ")
        SQL.Append("where cr.pessoa_id = @pessoa_id and cr.quitado = @quitado")


        c.PreparaSelectComando(SQL.ToString, 0)
        c.Insere_Parametro("@pessoa_id", PessoaID, TiposCampos.Int)
        c.Insere_Parametro("@quitado", False, TiposCampos.Boolean)

        Using DTProdutos As DataTable = c.RetornaSelectComando
            For Each Row In DTProdutos.Rows
                Dim BloquearAcesso As Boolean
                Dim BloquearTolerancia As Byte
                Dim DataBloqueio As Date

                BloquearAcesso = CBool(Row("bloquear_acesso"))
                BloquearTolerancia = CByte(IIf(Row("bloquear_tolerancia") Is DBNull.Value, 0, Row("bloquear_tolerancia")))

                If BloquearAcesso Then
                    DataBloqueio = CDate(Row("vencimento"))
                    DataBloqueio = DataBloqueio.AddDays(BloquearTolerancia)
                    If Now.Date > DataBloqueio Then Return False
                End If
            Next
        End Using

        Return True
    End Function

    ''' <summary>
    ''' Integer.MinValue stands for every selected person: it is not above zero, so no ID filter is
    ''' added and a completed run saves the generation date.
    ''' </summary>
    Public Function GerarContas() As Boolean
        Return GerarContas(Integer.MinValue)
    End Function

    ''' <summary>
    ''' A PessoaID above zero limits the run to that person and also lets RetornaContasGerar include
    ''' services generated on inclusion; any other value runs over all selected persons. Returns
    ''' True in every case, including after cancellation.
    ''' </summary>
    Public Function GerarContas(ByVal PessoaID As Integer) As Boolean
        Dim cSIS As New Consultas(minhaSESSAO)
        Dim NumeroDeRegistros As Integer
        Dim SQL As New System.Text.StringBuilder
        Dim NovoBoleto As New Boletos(minhaSESSAO)
        Dim DadosBoleto As New Boletos.stuBoleto
        Dim ConfigMesesContasReceber As String

        NumeroDeRegistros = 0
        Cancelou = False

        ' Persons in the Bloqueado state are left out of the run. Outside EhEstacionamentoNet
        ' systems, classificacao_id 1 is also excluded, matching the filter RetornaContasGerar
        ' applies.
        SQL.Append("select id from pessoas")
        If Not EhEstacionamentoNet(minhaSESSAO) Then
            SQL.Append(" where classificacao_id <> 1 and")
        Else
            SQL.Append(" where")
        End If
        SQL.Append(" estado <> ")
        SQL.Append(CByte(TipoEstadoPessoa.Bloqueado))
        If PessoaID > 0 Then
            SQL.Append(" and id = ")
            SQL.Append(PessoaID)
        End If

        ' The GerarContasReceberMeses setting controls how far ahead charges are created. Empty
        ' means only the current month (window today to today). A value N spans today to today
        ' plus N-1 months, so 3 gives iMES 0 to 2 in RetornaContasGerar, three months in all. The
        ' setting must hold an integer for CInt.
        ConfigMesesContasReceber = minhaSESSAO.LerConfig("GerarContasReceberMeses")

        Using DTPessoas As DataTable = cSIS.RetornaTabela(SQL.ToString, 0, False)
            For Each Row As DataRow In DTPessoas.Rows
                If Cancelou Then Exit For

                NumeroDeRegistros += 1
                ' The total is the row count of the person query, so a cancelled run stops short
                ' of it.
                RaiseEvent Progresso(DTPessoas.Rows.Count, NumeroDeRegistros)

                Dim iContaReceber() As stuCONTA_GERAR
                If String.IsNullOrEmpty(ConfigMesesContasReceber) Then
                    iContaReceber = RetornaContasGerar(CInt(Row("id")), PessoaID > 0, Now.Date, Now.Date) 'ate hoje
                Else
                    iContaReceber = RetornaContasGerar(CInt(Row("id")), PessoaID > 0, Now.Date, Now.Date.AddMonths(CInt(ConfigMesesContasReceber) - 1)) 'ate daqui X meses
                End If

                ' When a boleto is called for, it is created first and its new ID is written into
                ' the charge. GerarBoletoAutomatico inside IncluirContaReceber then sees a nonzero
                ' BoletoID and does not create a second one. DadosBoleto is reused, but all four
                ' fields set here are overwritten on each pass.
                For Each ContaReceber As stuCONTA_GERAR In iContaReceber
                    If ContaReceber.GerarBoleto Then
                        DadosBoleto.Data = ContaReceber.ContaReceber.Vencimento
                        DadosBoleto.Valor = ContaReceber.ContaReceber.Valor
                        DadosBoleto.ContaCorrenteID = ContaReceber.ContaBoletoID
                        DadosBoleto.Status = Boletos.TipoStatus.AEnviar

                        NovoBoleto.IncluirBoleto(DadosBoleto, ContaReceber.Geracao <> Servicos.TipoGeracao.Periodica)
                        ContaReceber.ContaReceber.BoletoID = NovoBoleto.RetornaUltimoID
                    End If
                    ' The loop variable is a structure copy that carries the BoletoID set just
                    ' above into the insert; a non-periodic charge is inserted with logging on.
                    IncluirContaReceber(ContaReceber.ContaReceber, ContaReceber.Geracao <> Servicos.TipoGeracao.Periodica)
                Next
            Next
        End Using

        ' Only a full run (PessoaID not above zero) that was not cancelled records today's date,
        ' in dd/MM/yyyy form; ChecaDataGeracaoContasReceber reads it back to time the reminder.
        If Not Cancelou And PessoaID <= 0 Then minhaSESSAO.SalvarConfig("Data_Ult_Geracao_Contas_Receber", Now.Date.ToString("dd/MM/yyyy"))
        Return True
    End Function

    ''' <summary>
    ''' Collects the non-NULL cheque_id of each payment of the charge, in query order and keeping
    ''' repeats. ExcluirContaReceber calls it before deleting those payments, since the IDs exist
    ''' only on the payment rows.
    ''' </summary>
    Public Function RetornaIDsDosChequesDaConta(xCONTA_RECEBER_ID As Integer) As List(Of Integer)
        Dim listaChequeID As New List(Of Integer)

        Dim DB As IDBConnection = Cria_Database(minhaSESSAO)

        Dim DTIDs As DataTable = DB.RetornaTabela("SELECT cheque_id FROM contas_receber_pagtos WHERE conta_receber_id = " & xCONTA_RECEBER_ID, 0)

        For Each dr As DataRow In DTIDs.Rows
            If Not IsDBNull(dr("cheque_id")) Then
                listaChequeID.Add(CInt(dr("cheque_id")))
            End If
        Next

        DTIDs.Dispose()

        Return listaChequeID
    End Function

    ''' <summary>
    ''' Builds, without writing anything, the charges a person's services still lack between
    ''' DataInicial and DataFinal. Each pessoas_servicos row yields one candidate per month: the due
    ''' day is clamped to the month and moved off ignored weekdays and holidays. A candidate is
    ''' dropped when it falls before the service start date, already exists in contas_receber, was
    ''' recorded in contas_excluidas, or misses the service's month interval. Candidates that
    ''' survive carry the service value and the boleto decision.
    ''' </summary>
    Public Function RetornaContasGerar(ByVal PessoaID As Integer, ByVal GerarAoIncluirNaPessoa As Boolean, ByVal DataInicial As Date, ByVal DataFinal As Date) As stuCONTA_GERAR()
        Dim c As New Consultas(minhaSESSAO)
        Dim Item As stuCONTA_GERAR
        Dim Vencimento As DateTime
        Dim SQL As New System.Text.StringBuilder
        Dim S As New Servicos(minhaSESSAO)
        Dim ListaCG As New List(Of stuCONTA_GERAR)
        Dim DiasIgnorados As Integer
        Dim DadosServico As New Servicos.stuSERVICO
        Dim dadosPessoaServico As New PessoasServicos.stuPESSOAS_SERVICOS

        ' gera_boletos comes from the current account set as the person's boleto account; the left
        ' join leaves it NULL when no account matches, which later means no boleto.
        SQL.Append("select ps.pessoa_id, ps.servico_id, ps.data_inicio, ps.valor, ps.dia_vencimento, " &
                   "ps.usa_valores_especiais, p.empresa_id, p.gerar_boleto_auto, " &
                   "cr.gera_boletos, p.conta_boleto_id, " &
                   "ps.bloquear_acesso, ps.bloquear_tolerancia " &
                   "from pessoas_servicos ps " &
                   "inner join pessoas p on p.id = ps.pessoa_id ")

        ' Appended to the ON clause of the inner join, so persons with classificacao_id 1 are
        ' still excluded outside EhEstacionamentoNet systems.
        If Not EhEstacionamentoNet(minhaSESSAO) Then SQL.Append("and p.classificacao_id <> 1 ")

        SQL.Append("inner join servicos s on s.id = ps.servico_id " &
                   "left join contas_correntes cr on cr.id = p.conta_boleto_id " &
                   "where ")

        ' GerarAoIncluirNaPessoa True selects both Periodica and AoIncluirNaPessoa services; False
        ' selects only Periodica.
        If GerarAoIncluirNaPessoa Then
            SQL.Append("s.geracao in (")
            SQL.Append(CByte(Servicos.TipoGeracao.Periodica).ToString)
            SQL.Append(", ")
            SQL.Append(CByte(Servicos.TipoGeracao.AoIncluirNaPessoa).ToString)
            SQL.Append(")")
        Else
            SQL.Append("s.geracao = ")
            SQL.Append(CByte(Servicos.TipoGeracao.Periodica).ToString)
        End If

        SQL.Append(" and ps.pessoa_id = ")
        SQL.Append(PessoaID.ToString)

        Using DTServicos As DataTable = c.RetornaTabela(SQL.ToString, 0, False)
            For Each Row As DataRow In DTServicos.Rows
                dadosPessoaServico.PessoaID = CInt(Row("pessoa_id"))
                dadosPessoaServico.ServicoID = CInt(Row("servico_id"))
                dadosPessoaServico.UsaValoresEspeciais = CBool(Row("usa_valores_especiais"))
                If Row("data_inicio") IsNot DBNull.Value Then
                    dadosPessoaServico.DataInicio = CDate(Row("data_inicio"))
                Else
                    dadosPessoaServico.DataInicio = Nothing
                End If
                If Row("valor") IsNot DBNull.Value Then
                    dadosPessoaServico.Valor = CDbl(Row("valor"))
                Else
                    dadosPessoaServico.Valor = 0
                End If
                ' A missing due day falls back to today's day of the month.
                If Row("dia_vencimento") IsNot DBNull.Value Then
                    dadosPessoaServico.DiaVencimento = CByte(Row("dia_vencimento"))
                Else
                    dadosPessoaServico.DiaVencimento = CByte(Now.Day)
                End If
                ' Missing blocking values become no blocking and zero tolerance; they matter only
                ' when usa_valores_especiais is True.
                If Row("bloquear_acesso") IsNot DBNull.Value Then
                    dadosPessoaServico.BloquearAcesso = CBool(Row("bloquear_acesso"))
                Else
                    dadosPessoaServico.BloquearAcesso = False
                End If
                If Row("bloquear_tolerancia") IsNot DBNull.Value Then
                    dadosPessoaServico.BloquearTolerancia = CByte(Row("bloquear_tolerancia"))
                Else
                    dadosPessoaServico.BloquearTolerancia = 0
                End If

                ' The service's own settings are loaded first. When the person uses special
                ' values, the value, due day and blocking settings are replaced by the person's;
                ' interval, generation type and ignore rules always stay the service's.
                S.LocalizarServico(dadosPessoaServico.ServicoID, DadosServico)

                If dadosPessoaServico.UsaValoresEspeciais Then
                    DadosServico.Valor = dadosPessoaServico.Valor
                    DadosServico.DiaVencimento = dadosPessoaServico.DiaVencimento
                    DadosServico.BloquearAcesso = dadosPessoaServico.BloquearAcesso
                    DadosServico.BloquearTolerancia = dadosPessoaServico.BloquearTolerancia
                End If

                ' One pass per calendar month from DataInicial to DataFinal inclusive. NumeroMeses
                ' returns -1 when DataFinal is earlier, so the body never runs. Example: both
                ' dates today gives 0, so one pass.
                For iMES As Integer = 0 To NumeroMeses(DataInicial, DataFinal)
                    Dim DiaVencimentoMes As Byte = DadosServico.DiaVencimento

                    ' AddMonths keeps the day of DataInicial, clamping it to the length of the
                    ' target month.
                    Vencimento = DataInicial.AddMonths(iMES)

                    ' A due day beyond the month's end moves to its last day: day 31 in a 30-day
                    ' month becomes 30, and in a 28-day February becomes 28.
                    If DiaVencimentoMes > DateTime.DaysInMonth(Vencimento.Year, Vencimento.Month) Then
                        DiaVencimentoMes = CByte(DateTime.DaysInMonth(Vencimento.Year, Vencimento.Month))
                    End If

                    ' The day taken from DataInicial.AddMonths is kept when the due day is 0, or
                    ' when the service is generated on inclusion and PessoaID is above
                    ' Integer.MinValue. Otherwise the service or person due day is used.
                    If DiaVencimentoMes = 0 Or (PessoaID > Integer.MinValue And DadosServico.Geracao = Servicos.TipoGeracao.AoIncluirNaPessoa) Then
                        ' aqui é gerado multiplos contas receber para um servico caso a geracao tenha sido definida como ao incluir na pessoa
                        Vencimento = New Date(Vencimento.Year, Vencimento.Month, Vencimento.Day)
                    Else
                        Vencimento = New Date(Vencimento.Year, Vencimento.Month, DiaVencimentoMes)
                    End If

                    ' Returns how many single-day steps it took to reach a day that is neither an
                    ' ignored weekday nor, when IgnorarFer is set, a holiday of the person's
                    ' company. The direction of the move is applied here.
                    DiasIgnorados = RetornaQtdDiasIgnorado( _
                                                        DadosServico.IgnorarAntes, _
                                                        DadosServico.IgnorarSeg, _
                                                        DadosServico.IgnorarTer, _
                                                        DadosServico.IgnorarQua, _
                                                        DadosServico.IgnorarQui, _
                                                        DadosServico.IgnorarSex, _
                                                        DadosServico.IgnorarSab, _
                                                        DadosServico.IgnorarDom, _
                                                        DadosServico.IgnorarFer, _
                                                        CInt(Row("empresa_id")), _
                                                        Vencimento)

                    ' IgnorarAntes moves the due date earlier by that many days, otherwise later.
                    ' Example: a due date on a Sunday, with IgnorarDom on and IgnorarAntes off,
                    ' gives 1 day, so the charge falls on Monday.
                    If DiasIgnorados <> 0 Then
                        If DadosServico.IgnorarAntes Then
                            Vencimento = Vencimento.AddDays(DiasIgnorados * -1)
                        Else
                            Vencimento = Vencimento.AddDays(DiasIgnorados)
                        End If
                    End If

                    ' A NULL start date was stored as Nothing, the minimum date, so such services
                    ' are never skipped here. The comparison uses the shifted due date.
                    If dadosPessoaServico.DataInicio.Date > Vencimento Then
                        Continue For
                    End If

                    ' Skipping dates already stored for the same person and service means repeated
                    ' runs over the same window add nothing twice. The match is on the exact
                    ' shifted date.
                    If c.TemRegistros("select id from contas_receber where vencimento = " & c.DataSQL(Vencimento) & " and servico_id = " & CInt(Row("servico_id")) & " and pessoa_id = " & CInt(Row("pessoa_id")), 0) Then
                        Continue For
                    End If

                    ' A date removed through ExcluirContaReceber with SalvarEmContasExcluidas is
                    ' not generated again.
                    If c.TemRegistros("select pessoa_id from contas_excluidas where data = " & c.DataSQL(Vencimento) & " and servico_id = " & CInt(Row("servico_id")) & " and pessoa_id = " & CInt(Row("pessoa_id")), 0) Then
                        Continue For
                    End If

                    ' For services billed every Intervalo months, counts whole months from the
                    ' start date to this month's due day, one fewer when the due day is earlier in
                    ' the month than the start day. The charge is kept only when that count is 0
                    ' or a multiple of Intervalo. Example: Intervalo 3, start on day 20, due day
                    ' 10. One month later gives 1-1=0, kept; four months later gives 4-1=3, kept;
                    ' the two months in between give 1 and 2 and are skipped.
                    If DadosServico.Intervalo > 1 Then
                        ' A due day of 0 takes this month's day from DataInicial, as the due date
                        ' above did.
                        If DiaVencimentoMes = 0 Then DiaVencimentoMes = CByte(DataInicial.AddMonths(iMES).Day)
                        Dim meses As Integer = NumeroMeses(dadosPessoaServico.DataInicio.Date, New Date(DataInicial.AddMonths(iMES).Year, DataInicial.AddMonths(iMES).Month, DiaVencimentoMes))
                        If DiaVencimentoMes < dadosPessoaServico.DataInicio.Date.Day Then
                            'Faz a verificação se já gerou o boleto de acordo com o intervalo
                            meses = meses - 1
                        End If

                        If (meses Mod DadosServico.Intervalo <> 0 Or meses = -1) And meses <> 0 Then
                            Continue For
                        End If
                    End If

                    Item = New stuCONTA_GERAR
                    Item.Geracao = DadosServico.Geracao
                    Item.BloquearAcesso = DadosServico.BloquearAcesso
                    Item.BloquearTolerancia = DadosServico.BloquearTolerancia
                    Item.ContaBoletoID = 0
                    Item.GerarBoleto = False

                    ' A boleto is planned only when the person's boleto account has gera_boletos
                    ' set and either the person has gerar_boleto_auto or PessoaID is above zero;
                    ' the account ID then becomes ContaBoletoID.
                    If Row("gera_boletos") IsNot DBNull.Value AndAlso CBool(Row("gera_boletos")) Then
                        If CBool(Row("gerar_boleto_auto")) Or PessoaID > 0 Then
                            Item.ContaBoletoID = CInt(Row("conta_boleto_id"))
                            Item.GerarBoleto = True
                        End If
                    End If

                    ' ProdutoID, Quitado and Observacao keep their defaults of 0, False and
                    ' Nothing. BoletoID 0 lets GerarContas fill it after creating the boleto.
                    Item.ContaReceber = New stuCONTA_RECEBER
                    Item.ContaReceber.Vencimento = Vencimento
                    Item.ContaReceber.Valor = DadosServico.Valor
                    Item.ContaReceber.ServicoID = DadosServico.ID
                    Item.ContaReceber.PessoaID = CInt(Row("pessoa_id"))
                    Item.ContaReceber.BoletoID = 0

                    ListaCG.Add(Item)
                Next

            Next
        End Using

        Return ListaCG.ToArray
    End Function

    ''' <summary>
    ''' True when the payments recorded for the charge add up to at least its value. Example: value
    ''' 100 with payments of 60 and 40 gives True. With no payments the sum is taken as 0, so only a
    ''' charge of value 0 or less counts as settled. The charge row must exist, since its first row
    ''' is read without a count check.
    ''' </summary>
    Public Function VerificaEstadoConta(ByVal xID_CONTA_RECEBER As Integer) As Boolean
        Dim DB As IDBConnection = Cria_Database(minhaSESSAO)
        Dim PagamentosRealizados As Double = 0.0
        'todos os registros da tabela contas_receber_pagtos com pagto_valor > 0 e conta_receber_id correspondente

        Dim DT As DataTable = DB.RetornaTabela("select sum(pagto_valor) from contas_receber_pagtos where conta_receber_id = " & xID_CONTA_RECEBER.ToString, 0)
        If DT.Rows(0)(0) IsNot DBNull.Value Then
            PagamentosRealizados = CDbl(DT.Rows(0)(0))
        End If

        DT = DB.RetornaTabela("select valor from contas_receber where id =" & xID_CONTA_RECEBER.ToString, 0)
        If PagamentosRealizados < CDbl(DT.Rows(0)(0)) Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Marks the charge paid and returns True only when the update touched a row, so an unknown ID
    ''' gives False. No log entry is written.
    ''' </summary>
    Public Function QuitarConta(ByVal xCONTA_ID As Integer) As Boolean
        Dim DB As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)

        DB.Inicia_Update("contas_receber")
        DB.Insere_Campo("quitado", True, Galnelia.DBA.TiposCampos.Boolean)
        DB.Insere_Where("id", xCONTA_ID, Galnelia.DBA.TiposCampos.Int, "=")
        If DB.Atualiza > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Clears the paid flag and logs under the same code AlterarContaReceber uses.
    ''' </summary>
    Public Sub DesquitarConta(ContaReceberID As Integer)

        Dim DB As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)

        DB.Inicia_Update("contas_receber")
        DB.Insere_Campo("quitado", False, Galnelia.DBA.TiposCampos.Boolean)
        DB.Insere_Where("id", ContaReceberID, Galnelia.DBA.TiposCampos.Int, "=")
        DB.Atualiza()

        GeraLog(minhaSESSAO, 154, "ID " + ContaReceberID.ToString)
    End Sub


    ''' <summary>
    ''' An unknown ID returns False, the same as an unpaid charge.
    ''' </summary>
    Public Function ContaReceberQuitada(ByVal contaReceberId As Integer) As Boolean
        Dim c As New Consultas(minhaSESSAO)

        Using dt As DataTable = c.RetornaTabela("select quitado from contas_receber where id = " & contaReceberId, 0, False)
            If dt.Rows.Count > 0 Then
                If CBool(dt.Rows(0).Item("quitado")) Then Return True
            End If
        End Using

        Return False
    End Function

    ''' <summary>
    ''' Validates with ChecaDados, lets GerarBoletoAutomatico attach a boleto, then writes one row
    ''' by stored procedure or plain insert depending on the database type. Returns the first
    ''' failing check, or OK once the write command has run. With ComLog, the new ID taken from
    ''' RetornaUltimoID is logged.
    ''' </summary>
    Public Function IncluirContaReceber(ByVal Dados As stuCONTA_RECEBER, Optional ComLog As Boolean = False) As ResultadoGravacaoContaReceber
        Dim DB As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)
        Dim Resultado As ResultadoGravacaoContaReceber


        Resultado = ChecaDados(Dados, DB)
        If Resultado <> ResultadoGravacaoContaReceber.OK Then Return Resultado


        ' Dados is passed ByVal, so the boleto ID and the trimmed observation reach the written
        ' row but not the caller's structure.
        GerarBoletoAutomatico(Dados)

        ' SQL Server and the two Oracle types go through spo_incluir_conta; every other type
        ' builds an insert. Both branches send the same values under the same zero-to-NULL rules,
        ' so a change to one has to be made in the other.
        If minhaSESSAO.TipoBancoDeDados = TiposBancoDeDados.SQLServer Or minhaSESSAO.TipoBancoDeDados = TiposBancoDeDados.NativeOracle10 Or minhaSESSAO.TipoBancoDeDados = TiposBancoDeDados.OracleMS Then


            DB.Inicia_StoredProcedure("spo_incluir_conta")
            ' IDs not above zero are written as NULL, as are a quantity or unit value not above
            ' zero and an empty observation.
            If Dados.ServicoID > 0 Then
                DB.Insere_Parametro("@Vservico_id", Dados.ServicoID, TiposCampos.Int)
            Else
                DB.Insere_Parametro("@Vservico_id", DBNull.Value, TiposCampos.Int)
            End If


            If Dados.ProdutoID > 0 Then
                DB.Insere_Parametro("@Vproduto_id", Dados.ProdutoID, TiposCampos.Int)
            Else
                DB.Insere_Parametro("@Vproduto_id", DBNull.Value, TiposCampos.Int)
            End If


            DB.Insere_Parametro("@Vpessoa_id", Dados.PessoaID, TiposCampos.Int)
            DB.Insere_Parametro("@Vvencimento", Dados.Vencimento, TiposCampos.Data)
            DB.Insere_Parametro("@Vvalor", Dados.Valor, TiposCampos.Flutuante)

            If Dados.ValorUnitario > 0 Then
                DB.Insere_Parametro("@Vvalor_unitario", Dados.ValorUnitario, TiposCampos.Flutuante)
            Else
                DB.Insere_Parametro("@Vvalor_unitario", DBNull.Value, TiposCampos.Flutuante)
            End If

            If Dados.Quantidade > 0 Then
                DB.Insere_Parametro("@Vquantidade", Dados.Quantidade, TiposCampos.Flutuante)
            Else
                DB.Insere_Parametro("@Vquantidade", DBNull.Value, TiposCampos.Flutuante)
            End If


            If Not String.IsNullOrEmpty(Dados.Observacao) Then
                DB.Insere_Parametro("@Vobservacao", Dados.Observacao, TiposCampos.Texto)
            Else
                DB.Insere_Parametro("@Vobservacao", DBNull.Value, TiposCampos.Texto)
            End If

            DB.Insere_Parametro("@Vquitado", Dados.Quitado, TiposCampos.Boolean)

            If Dados.BoletoID > 0 Then
                DB.Insere_Parametro("@Vboleto_id", Dados.BoletoID, TiposCampos.Int)
            Else
                DB.Insere_Parametro("@Vboleto_id", DBNull.Value, TiposCampos.Int)
            End If

            ' The audit fields always come from the session user and the clock, never from
            ' Dados.ControleReg.
            DB.Insere_Parametro("@Valteracao_usu_id", minhaSESSAO.DadosUsuario.ID, TiposCampos.Int)
            DB.Insere_Parametro("@Valteracao_data", Date.Now, TiposCampos.Data)


        Else
            DB.Inicia_Insert("contas_receber")
            If Dados.ServicoID > 0 Then
                DB.Insere_Campo("servico_id", Dados.ServicoID, TiposCampos.Int)
            Else
                DB.Insere_Campo("servico_id", DBNull.Value, TiposCampos.Int)
            End If


            If Dados.ProdutoID > 0 Then
                DB.Insere_Campo("produto_id", Dados.ProdutoID, TiposCampos.Int)
            Else
                DB.Insere_Campo("produto_id", DBNull.Value, TiposCampos.Int)
            End If


            DB.Insere_Campo("pessoa_id", Dados.PessoaID, TiposCampos.Int)
            DB.Insere_Campo("vencimento", Dados.Vencimento, TiposCampos.Data)
            DB.Insere_Campo("valor", Dados.Valor, TiposCampos.Flutuante)

            If Dados.ValorUnitario > 0 Then
                DB.Insere_Campo("valor_unitario", Dados.ValorUnitario, TiposCampos.Flutuante)
            Else
                DB.Insere_Campo("valor_unitario", DBNull.Value, TiposCampos.Flutuante)
            End If

            If Dados.Quantidade > 0 Then
                DB.Insere_Campo("quantidade", Dados.Quantidade, TiposCampos.Flutuante)
            Else
                DB.Insere_Campo("quantidade", DBNull.Value, TiposCampos.Flutuante)
            End If

            If Not String.IsNullOrEmpty(Dados.Observacao) Then
                DB.Insere_Campo("observacao", Dados.Observacao, TiposCampos.Texto)
            Else
                DB.Insere_Campo("observacao", DBNull.Value, TiposCampos.Texto)
            End If

            DB.Insere_Campo("quitado", Dados.Quitado, TiposCampos.Boolean)

            If Dados.BoletoID > 0 Then
                DB.Insere_Campo("boleto_id", Dados.BoletoID, TiposCampos.Int)
            Else
                DB.Insere_Campo("boleto_id", DBNull.Value, TiposCampos.Int)
            End If

            DB.Insere_Campo("alteracao_usu_id", minhaSESSAO.DadosUsuario.ID, TiposCampos.Int)
            DB.Insere_Campo("alteracao_data", Date.Now, TiposCampos.Data)

        End If

        ' Runs whichever command was prepared above.
        DB.Atualiza()

        If ComLog Then GeraLog(minhaSESSAO, 153, "ID " + DB.RetornaUltimoID("contas_receber", "").ToString)

        Return ResultadoGravacaoContaReceber.OK
    End Function

    ''' <summary>
    ''' Uses the same validation, boleto step and two write paths as IncluirContaReceber, keyed by
    ''' xID. GerarBoletoAutomatico may attach a new boleto here to an existing unpaid charge that
    ''' has none. The change is always logged, and OK is returned once the command runs.
    ''' </summary>
    Public Function AlterarContaReceber(ByVal xID As Integer, ByVal Dados As stuCONTA_RECEBER) As ResultadoGravacaoContaReceber
        Dim DB As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)
        Dim Resultado As ResultadoGravacaoContaReceber

        Resultado = ChecaDados(Dados, DB)
        If Resultado <> ResultadoGravacaoContaReceber.OK Then Return Resultado


        GerarBoletoAutomatico(Dados)

        ' This branch and the update below set the same columns and have to be kept in step.
        If minhaSESSAO.TipoBancoDeDados = TiposBancoDeDados.SQLServer Or minhaSESSAO.TipoBancoDeDados = TiposBancoDeDados.NativeOracle10 Or minhaSESSAO.TipoBancoDeDados = TiposBancoDeDados.OracleMS Then


            DB.Inicia_StoredProcedure("spo_atualizar_conta")
            If Dados.ServicoID > 0 Then
                DB.Insere_Parametro("@Vservico_id", Dados.ServicoID, TiposCampos.Int)
            Else
                DB.Insere_Parametro("@Vservico_id", DBNull.Value, TiposCampos.Int)
            End If


            If Dados.ProdutoID > 0 Then
                DB.Insere_Parametro("@Vproduto_id", Dados.ProdutoID, TiposCampos.Int)
            Else
                DB.Insere_Parametro("@Vproduto_id", DBNull.Value, TiposCampos.Int)
            End If


            DB.Insere_Parametro("@Vpessoa_id", Dados.PessoaID, TiposCampos.Int)
            DB.Insere_Parametro("@Vvencimento", Dados.Vencimento, TiposCampos.Data)
            DB.Insere_Parametro("@Vvalor", Dados.Valor, TiposCampos.Flutuante)

            If Dados.ValorUnitario > 0 Then
                DB.Insere_Parametro("@Vvalor_unitario", Dados.ValorUnitario, TiposCampos.Flutuante)
            Else
                DB.Insere_Parametro("@Vvalor_unitario", DBNull.Value, TiposCampos.Flutuante)
            End If

            If Dados.Quantidade > 0 Then
                DB.Insere_Parametro("@Vquantidade", Dados.Quantidade, TiposCampos.Flutuante)
            Else
                DB.Insere_Parametro("@Vquantidade", DBNull.Value, TiposCampos.Flutuante)
            End If


            If Not String.IsNullOrEmpty(Dados.Observacao) Then
                DB.Insere_Parametro("@Vobservacao", Dados.Observacao, TiposCampos.Texto)
            Else
                DB.Insere_Parametro("@Vobservacao", DBNull.Value, TiposCampos.Texto)
            End If

            DB.Insere_Parametro("@Vquitado", Dados.Quitado, TiposCampos.Boolean)

            If Dados.BoletoID > 0 Then
                DB.Insere_Parametro("@Vboleto_id", Dados.BoletoID, TiposCampos.Int)
            Else
                DB.Insere_Parametro("@Vboleto_id", DBNull.Value, TiposCampos.Int)
            End If

            DB.Insere_Parametro("@Valteracao_usu_id", minhaSESSAO.DadosUsuario.ID, TiposCampos.Int)
            DB.Insere_Parametro("@Valteracao_data", Date.Now, TiposCampos.Data)
            DB.Insere_Parametro("@Vid", xID, TiposCampos.Int)


        Else
            DB.Inicia_Update("contas_receber")
            If Dados.ServicoID > 0 Then
                DB.Insere_Campo("servico_id", Dados.ServicoID, TiposCampos.Int)
            Else
                DB.Insere_Campo("servico_id", DBNull.Value, TiposCampos.Int)
            End If


            If Dados.ProdutoID > 0 Then
                DB.Insere_Campo("produto_id", Dados.ProdutoID, TiposCampos.Int)
            Else
                DB.Insere_Campo("produto_id", DBNull.Value, TiposCampos.Int)
            End If


            DB.Insere_Campo("pessoa_id", Dados.PessoaID, TiposCampos.Int)
            DB.Insere_Campo("vencimento", Dados.Vencimento, TiposCampos.Data)
            DB.Insere_Campo("valor", Dados.Valor, TiposCampos.Flutuante)

            If Dados.ValorUnitario > 0 Then
                DB.Insere_Campo("valor_unitario", Dados.ValorUnitario, TiposCampos.Flutuante)
            Else
                DB.Insere_Campo("valor_unitario", DBNull.Value, TiposCampos.Flutuante)
            End If

            If Dados.Quantidade > 0 Then
                DB.Insere_Campo("quantidade", Dados.Quantidade, TiposCampos.Flutuante)
            Else
                DB.Insere_Campo("quantidade", DBNull.Value, TiposCampos.Flutuante)
            End If

            If Not String.IsNullOrEmpty(Dados.Observacao) Then
                DB.Insere_Campo("observacao", Dados.Observacao, TiposCampos.Texto)
            Else
                DB.Insere_Campo("observacao", DBNull.Value, TiposCampos.Texto)
            End If

            DB.Insere_Campo("quitado", Dados.Quitado, TiposCampos.Boolean)

            If Dados.BoletoID > 0 Then
                DB.Insere_Campo("boleto_id", Dados.BoletoID, TiposCampos.Int)
            Else
                DB.Insere_Campo("boleto_id", DBNull.Value, TiposCampos.Int)
            End If

            DB.Insere_Campo("alteracao_usu_id", minhaSESSAO.DadosUsuario.ID, TiposCampos.Int)
            DB.Insere_Campo("alteracao_data", Now, TiposCampos.Data)

            DB.Insere_Where("id", xID, TiposCampos.Int, "=")

        End If

        DB.Atualiza()
        GeraLog(minhaSESSAO, 154, "ID " + xID.ToString)
        Return ResultadoGravacaoContaReceber.OK
    End Function

    ''' <summary>
    ''' Order matters. The charge row is read first because its boleto, service and due date are
    ''' needed after it is gone. Cheque IDs are collected before the payments that hold them are
    ''' deleted, and payments and cheques go before the charge itself. With SalvarEmContasExcluidas,
    ''' the due date is recorded so RetornaContasGerar will not recreate it.
    ''' </summary>
    Public Function ExcluirContaReceber(ByVal xID As Integer, ByVal SalvarEmContasExcluidas As Boolean) As ResultadoExclusaoContaReceber
        Dim DB As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)
        Dim DTBoletos As DataTable
        Dim Cheques As Cheques
        Dim nros As List(Of Integer)

        ' A session without a user, or a user whose current account differs from one used by a
        ' payment of this charge, stops the deletion before anything is removed.
        If minhaSESSAO.DadosUsuario.ID = 0 Then Return ResultadoExclusaoContaReceber.UsuarioNaoEncontrado
        If TemPagamentoContaCorrente(xID) Then Return ResultadoExclusaoContaReceber.UsuarioSemPermissaoParaContaCorrente

        DTBoletos = DB.RetornaTabela("select boleto_id, pessoa_id, servico_id, vencimento from contas_receber where id = " + xID.ToString, 0)

        'exclusao dos pagtos contapagar no caixa e cheques
        nros = RetornaIDsDosChequesDaConta(xID)


        DB.Inicia_Delete("contas_receber_pagtos")
        DB.Insere_Where("conta_receber_id", xID, Galnelia.DBA.TiposCampos.Int, "=")
        DB.Atualiza()

        Cheques = New Cheques(minhaSESSAO)
        ' Each collected cheque is removed through Cheques.ExcluirCheque.
        For nro As Integer = 0 To nros.Count - 1
            Cheques.ExcluirCheque(nros(nro))
        Next

        DB.Inicia_Delete("contas_receber")
        DB.Insere_Where("id", xID, Galnelia.DBA.TiposCampos.Int, "=")


        ' When no charge row was deleted, RegistroNaoEncontrado is returned and the boleto and
        ' contas_excluidas steps are skipped.
        If DB.Atualiza > 0 Then
            GeraLog(minhaSESSAO, 155, "ID " + xID.ToString())

            If DTBoletos.Rows.Count > 0 Then
                If Not DTBoletos.Rows(0)("boleto_id") Is DBNull.Value Then
                    If Not DB.TemRegistros("select id from contas_receber where boleto_id = " & CInt(DTBoletos.Rows(0)("boleto_id")).ToString & " and id <> " & xID.ToString, 0) Then 'se nao tem outra conta com boleto recebimento exclui o boleto
                        DB.Inicia_Delete("boletos")
                        DB.Insere_Where("id", CInt(DTBoletos.Rows(0)("boleto_id")), TiposCampos.Int, "=")
                        DB.Atualiza()
                    End If
                End If
            End If

            'salva no contas_excluidas
            If SalvarEmContasExcluidas AndAlso DTBoletos.Rows(0)("servico_id") IsNot DBNull.Value Then
                ' The record stops RetornaContasGerar from recreating this due date; an existing
                ' record with the same key is not duplicated. A charge without a service has none.
                If Not DB.TemRegistros("select pessoa_id from contas_excluidas where pessoa_id = " & CInt(DTBoletos.Rows(0)("pessoa_id").ToString) & " and servico_id = " & CInt(DTBoletos.Rows(0)("servico_id")).ToString & " and data = " & DB.DataSQL(CDate(DTBoletos.Rows(0)("vencimento"))), 0) Then

                    DB.Inicia_Insert("contas_excluidas")
                    DB.Insere_Campo("pessoa_id", CInt(DTBoletos.Rows(0)("pessoa_id")), Galnelia.DBA.TiposCampos.Int)
                    DB.Insere_Campo("servico_id", CInt(DTBoletos.Rows(0)("servico_id")), Galnelia.DBA.TiposCampos.Int)
                    DB.Insere_Campo("data", CDate(DTBoletos.Rows(0)("vencimento")), Galnelia.DBA.TiposCampos.Data)

                    DB.Atualiza()
                End If
            End If
            Return ResultadoExclusaoContaReceber.OK
        Else
            Return ResultadoExclusaoContaReceber.RegistroNaoEncontrado
        End If
    End Function

    ''' <summary>
    ''' Deletes without writing to contas_excluidas, so a generated charge removed this way may be
    ''' generated again by a later run.
    ''' </summary>
    Public Function ExcluirContaReceber(ByVal xID As Integer) As ResultadoExclusaoContaReceber
        Return ExcluirContaReceber(xID, False)
    End Function

    ''' <summary>
    ''' Fills Dados through LoadData and returns True when the row exists; with no row, Dados is
    ''' left untouched and False is returned.
    ''' </summary>
    Public Function LocalizarContaReceber(ByVal xID As Integer, ByRef Dados As stuCONTA_RECEBER) As Boolean
        Dim DB As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)
        Using dt As DataTable = DB.RetornaTabela("select * from contas_receber where id = " + xID.ToString, 0)
            If dt.Rows.Count = 0 Then Return False

            LoadData(dt.Rows(0), Dados)

            Return True
        End Using
    End Function

    ''' <summary>
    ''' Returns an empty string on success, or a translated message. Meses 0 is rejected only while
    ''' reminders are on. When reminders are turned off, the saved month count is left as it was.
    ''' </summary>
    Public Function SalvarConfigsAvisoGerar(Dados As stuCONFIG_AVISO_GERAR_CONTAS) As String
        If Dados.NaoAvisar = False Then
            If Dados.Meses = 0 Then
                Return minhaSESSAO.TraduzPalavra("Preencha a quantidade de meses corretamente", False, False)
            End If
        End If

        minhaSESSAO.SalvarConfig(CONFIG_Nao_Avisar_Gerar_Contas, Dados.NaoAvisar.ToString)
        If Not Dados.NaoAvisar Then minhaSESSAO.SalvarConfig(CONFIG_Gerar_Contas_Aviso_Meses, Dados.Meses.ToString)

        Return String.Empty
    End Function

    ''' <summary>
    ''' A missing or unparsable month count defaults to 1 and a missing flag to False, so reminders
    ''' are on, monthly, until configured otherwise.
    ''' </summary>
    Public Function CarregaConfigsAvisoGerar() As stuCONFIG_AVISO_GERAR_CONTAS
        Dim Config As New stuCONFIG_AVISO_GERAR_CONTAS

        If Not Byte.TryParse(minhaSESSAO.LerConfig(CONFIG_Gerar_Contas_Aviso_Meses), Config.Meses) Then Config.Meses = 1
        If Not Boolean.TryParse(minhaSESSAO.LerConfig(CONFIG_Nao_Avisar_Gerar_Contas), Config.NaoAvisar) Then Config.NaoAvisar = False


        Return Config
    End Function

    ''' <summary>
    ''' False when there are no persons or reminders are off. Otherwise True when no full run has
    ''' been recorded, or when the last run plus Meses months is today or earlier. Example: a last
    ''' run on the 10th with Meses 1 gives True from the 10th of the next month.
    ''' </summary>
    Public Function ChecaDataGeracaoContasReceber() As Boolean
        Dim db As IDBConnection = Cria_Database(minhaSESSAO)
        Using dt As DataTable = db.RetornaTabela("select count(id) as c from pessoas", 0)
            If CInt(dt.Rows(0).Item("c")) = 0 Then Return False
        End Using


        Dim Dadosconfig As stuCONFIG_AVISO_GERAR_CONTAS = CarregaConfigsAvisoGerar()
        Dim aux As String = minhaSESSAO.LerConfig("Data_Ult_Geracao_Contas_Receber")

        If Not Dadosconfig.NaoAvisar Then
            If String.IsNullOrEmpty(aux) Then Return True

            If Now.Date >= CDate(aux).AddMonths(Dadosconfig.Meses) Then
                Return True
            End If
        End If

        Return False
    End Function
    ''' <summary>
    ''' Keeps only the rows whose person's ConsultarAcesso result equals liberado: True leaves
    ''' persons with access, False leaves blocked ones. Distinct IDs are gathered first so each
    ''' person is checked once. The checks run in parallel, with results added under a lock because
    ''' List(Of T) does not support concurrent writes. Rows are then removed from the last index
    ''' down, so removals do not shift rows still to be visited.
    ''' </summary>
    Public Sub RemoverPessoasDataTableSituacaoFinanceira(ByRef dataTable As DataTable, ByVal liberado As Boolean, campoPessoaID As String)
        Dim idsPessoaExisteNoDt As New List(Of Integer)
        Dim cImds As New List(Of Integer)
        Dim lockObject = New Object()

        For Each dr As DataRow In dataTable.Rows
            Dim pessoaId As Integer = dr(campoPessoaID)
            If Not(idsPessoaExisteNoDt.Contains(pessoaId)) Then
                idsPessoaExisteNoDt.Add(pessoaId)
            End If
        Next

        Parallel.ForEach(idsPessoaExisteNoDt, Sub(pessoaId)
                                                  If ConsultarAcesso(pessoaId) <> liberado Then
                                                      SyncLock lockObject
                                                          cImds.Add(pessoaId)
                                                      End SyncLock
                                                  End If
                                              End Sub)

        For i As Integer = (dataTable.Rows.Count - 1) To 0 Step -1
            Dim PessoaId As Integer = dataTable.Rows(i)(campoPessoaID)
            If cImds.Contains(PessoaId) Then
                dataTable.Rows.RemoveAt(i)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the charge's stored receipt number, or assigns the highest number in contas_receber
    ''' plus one (1 when none exists) and saves it through AtualizarNumeroRecibo. Example: a maximum
    ''' of 41 gives 42. The Catch only rethrows, so exceptions reach the caller unchanged.
    ''' </summary>
    Public Function RetornarNumeroSequencialRecibo(idConta As Integer) As Integer
        Try
            Dim DB As IDBConnection = Cria_Database(minhaSESSAO)

            Dim DT As DataTable = DB.RetornaTabela("SELECT numero_recibo FROM contas_receber where id = " & idConta, 0)

            If DT.Rows.Count > 0 AndAlso Not DT.Rows(0)(0) Is DBNull.Value Then
                Return DT.Rows(0)("numero_recibo")
            Else
                DT = DB.RetornaTabela("SELECT MAX(numero_recibo) FROM contas_receber ", 0)
                Dim numero As Integer

                If Not DT.Rows(0)(0) Is DBNull.Value AndAlso Integer.TryParse(DT.Rows(0)(0), numero) Then
                    numero += 1
                Else
                    numero = 1
                End If
                DT.Dispose()

                AtualizarNumeroRecibo(idConta, numero)

                Return numero
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes the receipt number on the charge; the Catch rethrows unchanged.
    ''' </summary>
    Public Sub AtualizarNumeroRecibo(idConta As Integer, numero As Integer)
        Try
            Dim DB As IDBConnection = Cria_Database(minhaSESSAO)
            DB.Inicia_Update("contas_receber")
            DB.Insere_Campo("numero_recibo", numero, TiposCampos.Int)
            DB.Insere_Where("id", idConta, TiposCampos.Int, "=")
            DB.Atualiza()
        Catch ex As Exception
            Throw
        End Try
    End Sub

#End Region

#Region "Métodos Privados"

    ''' <summary>
    ''' Required columns are cast directly; optional ones map NULL to 0 or an empty string,
    ''' mirroring the zero-to-NULL rule used when writing.
    ''' </summary>
    Private Sub LoadData(ByVal dr As DataRow, ByRef Data As stuCONTA_RECEBER)
        Data.ID = CInt(dr("id"))
        If dr("servico_id") IsNot DBNull.Value Then
            Data.ServicoID = CInt(dr("servico_id"))
        Else
            Data.ServicoID = 0
        End If

        If dr("produto_id") IsNot DBNull.Value Then
            Data.ProdutoID = CInt(dr("produto_id"))
        Else
            Data.ProdutoID = 0
        End If
        Data.PessoaID = CInt(dr("pessoa_id"))
        Data.Vencimento = CDate(dr("vencimento"))
        Data.Valor = CDbl(dr("valor"))
        If dr("valor_unitario") IsNot DBNull.Value Then
            Data.ValorUnitario = CDbl(dr("valor_unitario"))
        Else
            Data.ValorUnitario = 0
        End If
        If dr("quantidade") IsNot DBNull.Value Then
            Data.Quantidade = CDbl(dr("quantidade"))
        Else
            Data.Quantidade = 0
        End If
        If dr("observacao") IsNot DBNull.Value Then
            Data.Observacao = dr("observacao").ToString()
        Else
            Data.Observacao = ""
        End If
        Data.Quitado = CBool(dr("quitado"))
        Data.BoletoID = 0
        If dr("boleto_id") IsNot DBNull.Value Then
            Data.BoletoID = CInt(dr("boleto_id"))
        End If
        Data.ControleReg.AlteracaoIDUsuario = CInt(dr("alteracao_usu_id"))
        Data.ControleReg.AlteracaoData = CDate(dr("alteracao_data"))
    End Sub

    ''' <summary>
    ''' Dados is ByRef, so the trimmed observation replaces the caller's copy. Nothing (the minimum
    ''' date) and any date TestaPeriodoSmallDate rejects both report VencimentoVazio. A value of
    ''' zero passes; only negative values fail.
    ''' </summary>
    Private Function ChecaDados(ByRef Dados As stuCONTA_RECEBER, ByVal xDB As Galnelia.DBA.IDBConnection) As ResultadoGravacaoContaReceber
        If Not String.IsNullOrEmpty(Dados.Observacao) Then Dados.Observacao = Dados.Observacao.Trim()

        If Dados.PessoaID = 0 Then Return ResultadoGravacaoContaReceber.PessoaIDVazio
        If Dados.Vencimento = Nothing Then Return ResultadoGravacaoContaReceber.VencimentoVazio
        If Not TestaPeriodoSmallDate(Dados.Vencimento) Then Return ResultadoGravacaoContaReceber.VencimentoVazio

        If Dados.Valor < 0 Then Return ResultadoGravacaoContaReceber.ValorDeveSerPositivo
        If xDB.AntiSQLIn(Dados.Observacao) Then Return ResultadoGravacaoContaReceber.ObservacoesCaracteresInvalidos

        If minhaSESSAO.DadosUsuario.ID = 0 Then Return ResultadoGravacaoContaReceber.UsuarioNaoEncontrado

        Return ResultadoGravacaoContaReceber.OK
    End Function

    ''' <summary>
    ''' Counts calendar-month boundaries and ignores days: from the 31st of one month to the 1st of
    ''' the next gives 1, and two dates within one month give 0. An end before the start returns -1.
    ''' </summary>
    Private Function NumeroMeses(ByVal DataInicial As Date, ByVal DataFinal As Date) As Integer
        Dim Meses As Integer = 0

        If DataFinal < DataInicial Then Return -1

        Meses = Meses + ((DataFinal.Year - DataInicial.Year) * 12)
        Meses = Meses + (DataFinal.Month - DataInicial.Month)
        Return Meses
    End Function

    ''' <summary>
    ''' Steps the due date one day at a time, backwards when i_antes is set, until it lands on a day
    ''' whose weekday is not ignored and, when i_fer is set, that is not a holiday of the company.
    ''' Returns the number of steps and leaves the direction to the caller.
    ''' </summary>
    Private Function RetornaQtdDiasIgnorado( _
                                        ByVal i_antes As Boolean,
                                        ByVal i_seg As Boolean,
                                        ByVal i_ter As Boolean,
                                        ByVal i_qua As Boolean,
                                        ByVal i_qui As Boolean,
                                        ByVal i_sex As Boolean,
                                        ByVal i_sab As Boolean,
                                        ByVal i_dom As Boolean,
                                        ByVal i_fer As Boolean,
                                        ByVal id_empresa As Integer,
                                        ByVal data_vencimento As DateTime) As Integer

        Dim voltar As Integer = 1
        Dim ContadorDiasIgnorados As Integer = 0

        If i_antes Then voltar = -1

        ' With all seven weekdays ignored no day could qualify, so 0 is returned and the date is
        ' not moved.
        If Not (i_dom And i_seg And i_ter And i_qua And i_qui And i_sex And i_sab) Then
            Dim mudou = True, passouFERIADO = True
            ' mudou records whether the last weekday check moved the date, and passouFERIADO
            ' whether this pass's holiday check did. The loop ends only after a pass where the
            ' date is a non-holiday on an allowed weekday. Example, moving forward with Saturday
            ' and Sunday ignored and the Monday a holiday: Saturday to Sunday, Sunday to Monday,
            ' Monday to Tuesday; Tuesday passes both checks, and 3 is returned.
            Do While mudou Or passouFERIADO
                passouFERIADO = True
                If i_fer Then
                    Dim feriados As New Feriados(minhaSESSAO)
                    If feriados.EFeriado(data_vencimento, id_empresa) Then

                        'Se for um feriado, só vai permitir que a próxima data seja verificada se essa data for diferente de domingo
                        data_vencimento = data_vencimento.AddDays(voltar)
                        mudou = True
                        ContadorDiasIgnorados += 1
                    Else
                        passouFERIADO = False
                        ' The date is not a holiday and the previous weekday check left it in
                        ' place, so it has passed both checks and the loop stops.
                        If Not mudou Then Exit Do
                    End If
                Else
                    passouFERIADO = False
                End If

                ' Each case either steps past an ignored weekday, counting one day, or marks the
                ' weekday as allowed by clearing mudou.
                Select Case data_vencimento.DayOfWeek
                    Case DayOfWeek.Sunday
                        'Só permite que valide dia útil caso seja feriado
                        If i_dom Then
                            data_vencimento = data_vencimento.AddDays(voltar)
                            ContadorDiasIgnorados += 1
                        Else
                            mudou = False
                        End If
                    Case DayOfWeek.Monday
                        'Só permite que valide dia útil caso seja feriado
                        If i_seg Then
                            data_vencimento = data_vencimento.AddDays(voltar)
                            ContadorDiasIgnorados += 1
                        Else
                            mudou = False
                        End If
                    Case DayOfWeek.Tuesday
                        'Só permite que valide dia útil caso seja feriado
                        If i_ter Then
                            data_vencimento = data_vencimento.AddDays(voltar)
                            ContadorDiasIgnorados += 1
                        Else
                            mudou = False
                        End If
                    Case DayOfWeek.Wednesday
                        'Só permite que valide dia útil caso seja feriado
                        If i_qua Then
                            data_vencimento = data_vencimento.AddDays(voltar)
                            ContadorDiasIgnorados += 1
                        Else
                            mudou = False
                        End If
                    Case DayOfWeek.Thursday
                        'Só permite que valide dia útil caso seja feriado
                        If i_qui Then
                            data_vencimento = data_vencimento.AddDays(voltar)
                            ContadorDiasIgnorados += 1
                        Else
                            mudou = False
                        End If
                    Case DayOfWeek.Friday
                        'Só permite que valide dia útil caso seja feriado
                        If i_sex Then
                            data_vencimento = data_vencimento.AddDays(voltar)
                            ContadorDiasIgnorados += 1
                        Else
                            mudou = False
                        End If
                    Case DayOfWeek.Saturday
                        'Só permite que valide dia útil caso seja feriado
                        If i_sab Then
                            data_vencimento = data_vencimento.AddDays(voltar)
                            ContadorDiasIgnorados += 1
                        Else
                            mudou = False
                        End If
                End Select
            Loop
        End If

        Return ContadorDiasIgnorados
    End Function

    ''' <summary>
    ''' Returns False when the session user has no current account (0). Otherwise returns True when
    ''' any payment of the charge was recorded on an account other than the user's, which stops
    ''' ExcluirContaReceber.
    ''' </summary>
    Private Function TemPagamentoContaCorrente(idContaReceber As Integer) As Boolean
        Dim sql As New StringBuilder

        If minhaSESSAO.DadosUsuario.ContaCorrente = 0 Then Return False

        Dim DB As IDBConnection = Cria_Database(minhaSESSAO)
        sql.Append("SELECT id from contas_receber_pagtos ")
        sql.Append("where conta_corrente_id <> ")
        sql.Append(minhaSESSAO.DadosUsuario.ContaCorrente)
        sql.Append(" and conta_receber_id = ")
        sql.Append(idContaReceber.ToString)

        If DB.TemRegistros(sql.ToString, 0) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Skips charges that already have a boleto or are paid, and creates one only when the person
    ''' has gerar_boleto_auto, using the person's boleto account. It does not consult gera_boletos
    ''' on that account, so a charge RetornaContasGerar left without a boleto can still get one
    ''' here. BoletoID is set, ByRef, only when IncluirBoleto returns OK.
    ''' </summary>
    Private Sub GerarBoletoAutomatico(ByRef DadosConta As stuCONTA_RECEBER)
        Dim DB As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)

        If DadosConta.BoletoID <> 0 Then Exit Sub ' já associado, nao gera novamente
        If DadosConta.Quitado Then Return 'Conta quitada não gera boleto
        Dim DTPessoa As DataTable = DB.RetornaTabela("select id, gerar_boleto_auto, conta_boleto_id from pessoas where id = " & DadosConta.PessoaID.ToString, 0)
        If DTPessoa.Rows.Count > 0 AndAlso CBool(DTPessoa.Rows(0)("gerar_boleto_auto")) Then
            Dim Boletos As Boletos = New Boletos(minhaSESSAO)
            Dim NovoBoleto As New Boletos.stuBoleto

            NovoBoleto.Data = DadosConta.Vencimento
            NovoBoleto.Valor = DadosConta.Valor
            NovoBoleto.ContaCorrenteID = CInt(DTPessoa.Rows(0)("conta_boleto_id"))

            NovoBoleto.Status = Boletos.TipoStatus.AEnviar

            If Boletos.IncluirBoleto(NovoBoleto, True) = Boletos.ResultadoGravacaoBoleto.OK Then
                DadosConta.BoletoID = Boletos.RetornaUltimoID()
            End If

        End If
    End Sub

#End Region

End Class
