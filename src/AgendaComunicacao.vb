' Stores and reads scheduled communication tasks in the agenda_comunicacao table, and the
' equipment links for each task in agenda_comunicacao_equips, for the session passed to the
' constructor. Insert and alter first ask RestricoesCadastros about the user's restriction for
' that action, then validate with Checa_Dados, and then build the statement field by field and run
' it with Atualiza, logging through GeraLog. Reads go through RetornaTabela, and LoadData maps the
' first row into stuAGENDACOM. AtualizarTarefasNaoExecutadas scans unread tasks and writes a
' lateness message on those past their tolerance. Each public data method gets its own connection
' from Cria_Database, so the session is the only state they share.
Imports System.Text
Imports SDataBase = Galnelia.DBA

Public Class AgendaComunicacao
  ''' <summary>
  ''' The session supplies the user ID for audit columns and validation, the connection for every
  ''' query, log entries and translated message text.
  ''' </summary>
  Private minhaSESSAO As Sessao
  Public Sub New(ByRef SessaoAtual As Sessao)
    minhaSESSAO = SessaoAtual
  End Sub
  ''' <summary>
  ''' Inserts one task row. When VerificaRestricaoCadastro returns True for the Incluir action, the
  ''' method returns OK without writing anything. A validation result other than OK from Checa_Dados
  ''' is returned unchanged and nothing is written. The new ID is not returned; RetornarUltimoId
  ''' reads the largest ID in the table.
  ''' </summary>
  Public Function IncluirAgendaCom(ByVal DadosAgendaCom As stuAGENDACOM) As ResultadoGravacaoAgendaCom
    Dim RetornoGravacao As ResultadoGravacaoAgendaCom
    Try

      'VERIFICA RESTRIÇAO PARA INCLUIR
      Dim tRestricao As New RestricoesCadastros(minhaSESSAO)
      If tRestricao.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.AgendamentoDeComunicacao,
                                              RestricoesCadastros.TiposAcao.Incluir) = True Then
        Return ResultadoGravacaoAgendaCom.OK
      End If

      Dim fdbCon As Galnelia.DBA.IDBConnection
      fdbCon = Cria_Database(minhaSESSAO)

      RetornoGravacao = Checa_Dados(DadosAgendaCom, fdbCon)
      If RetornoGravacao <> ResultadoGravacaoAgendaCom.OK Then
        Return RetornoGravacao
      End If

      With fdbCon
        .Inicia_Insert("agenda_comunicacao")

        ' The enum is stored as a one-byte field, so a Tarefa value outside 0 to 255 makes CByte
        ' throw an OverflowException before anything is written.
        .Insere_Campo("tarefa", CByte(DadosAgendaCom.Tarefa), SDataBase.TiposCampos.Int1)
        .Insere_Campo("data", DadosAgendaCom.Data, SDataBase.TiposCampos.Data)
        .Insere_Campo("hora", DadosAgendaCom.Hora, SDataBase.TiposCampos.Txt)
        .Insere_Campo("enviar_data", DadosAgendaCom.EnviarData, SDataBase.TiposCampos.Bool)
        .Insere_Campo("enviar_pessoas", DadosAgendaCom.EnviarPessoas, SDataBase.TiposCampos.Bool)
        .Insere_Campo("enviar_horarios", DadosAgendaCom.EnviarHorarios, SDataBase.TiposCampos.Bool)
        .Insere_Campo("enviar_acionamentos", DadosAgendaCom.EnviarAcionamentos, SDataBase.TiposCampos.Bool)
        .Insere_Campo("receber_registros", DadosAgendaCom.ReceberRegistros, SDataBase.TiposCampos.Bool)
        .Insere_Campo("enviar_digitais", DadosAgendaCom.EnviarDigitais, SDataBase.TiposCampos.Bool)
        .Insere_Campo("digitais_tipo_acao", DadosAgendaCom.TipoEnvioDigital, SDataBase.TiposCampos.Int1)
        .Insere_Campo("digitais_liberados", DadosAgendaCom.EnviarDigitaisLiberados, SDataBase.TiposCampos.Bool)
        .Insere_Campo("receber_digitais", DadosAgendaCom.ReceberDigitais, SDataBase.TiposCampos.Bool)
        .Insere_Campo("somente_digitais_novas", DadosAgendaCom.ReceberSomenteDigitaisNovas, SDataBase.TiposCampos.Bool)

        ' The creation audit columns come from the session user and the local clock, not from
        ' DadosAgendaCom.ControleReg, which is only filled when reading.
        .Insere_Campo("criacao_usu_id", minhaSESSAO.DadosUsuario.ID, SDataBase.TiposCampos.Int1)
        .Insere_Campo("criacao_data", Now, SDataBase.TiposCampos.Data)

        .Insere_Campo("lido", DadosAgendaCom.Lido, SDataBase.TiposCampos.Bool)
        .Insere_Campo("resultado_execucao", DadosAgendaCom.Resultado, SDataBase.TiposCampos.Txt)

        ' For a DateTime, Nothing is DateTime.MinValue, so a structure whose UltimaExecucao was
        ' never set leaves that column out of the insert entirely.
        If DadosAgendaCom.UltimaExecucao <> Nothing Then
          .Insere_Campo("ultima_execucao", DadosAgendaCom.UltimaExecucao, SDataBase.TiposCampos.Data)
        End If

        ' Atualiza runs the statement built since Inicia_Insert. Any database error propagates
        ' through the Catch below.
        .Atualiza()

      End With

      ' Retorno OK se não tem erro de contrato / validação
      RetornoGravacao = ResultadoGravacaoAgendaCom.OK

      ' The event code passed to GeraLog differs by operation: 61 here, 62 on alter and 63 on
      ' delete.
      modPUBLICO.GeraLog(minhaSESSAO, 61, "Tarefa: " & CByte(DadosAgendaCom.Tarefa))

      Return RetornoGravacao

    Catch ex As Exception
      ' Throw with no operand rethrows the original exception with its stack trace, so callers see
      ' database failures unchanged.
      Throw
    End Try
  End Function
  ''' <summary>
  ''' Follows the same restriction and validation order as the insert, then confirms that the ID
  ''' exists before updating. A missing ID returns RegistroNaoEncontrado and writes nothing. This
  ''' update does not set resultado_execucao or the creation columns, so an edit keeps the stored
  ''' execution result.
  ''' </summary>
  Public Function AlterarAgendaCom(ByVal AgendaComID As Integer, ByVal DadosAgendaCom As stuAGENDACOM) As ResultadoGravacaoAgendaCom
    Dim RetornoGravacao As ResultadoGravacaoAgendaCom
    Try

      'VERIFICA RESTRIÇAO PARA ALTERAR
      Dim tRestricao As New RestricoesCadastros(minhaSESSAO)
      If tRestricao.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.AgendamentoDeComunicacao,
                                              RestricoesCadastros.TiposAcao.Alterar) = True Then
        Return ResultadoGravacaoAgendaCom.OK
      End If

      Dim fdbCon As Galnelia.DBA.IDBConnection
      fdbCon = Cria_Database(minhaSESSAO)

      RetornoGravacao = Checa_Dados(DadosAgendaCom, fdbCon)
      If RetornoGravacao <> ResultadoGravacaoAgendaCom.OK Then
        Return RetornoGravacao
      End If

      ' CHECA REGISTRO
      If fdbCon.TemRegistros("SELECT ID FROM agenda_comunicacao WHERE ID = " & CStr(AgendaComID), 0) = False Then
        RetornoGravacao = ResultadoGravacaoAgendaCom.RegistroNaoEncontrado
      End If

      If RetornoGravacao = ResultadoGravacaoAgendaCom.OK Then
        With fdbCon
          .Inicia_Update("agenda_comunicacao")

          .Insere_Campo("tarefa", CByte(DadosAgendaCom.Tarefa), SDataBase.TiposCampos.Int1)
          .Insere_Campo("data", DadosAgendaCom.Data, SDataBase.TiposCampos.Data)
          .Insere_Campo("hora", DadosAgendaCom.Hora, SDataBase.TiposCampos.Txt)
          .Insere_Campo("enviar_data", DadosAgendaCom.EnviarData, SDataBase.TiposCampos.Bool)
          .Insere_Campo("enviar_pessoas", DadosAgendaCom.EnviarPessoas, SDataBase.TiposCampos.Bool)
          .Insere_Campo("enviar_horarios", DadosAgendaCom.EnviarHorarios, SDataBase.TiposCampos.Bool)
          .Insere_Campo("enviar_acionamentos", DadosAgendaCom.EnviarAcionamentos, SDataBase.TiposCampos.Bool)
          .Insere_Campo("receber_registros", DadosAgendaCom.ReceberRegistros, SDataBase.TiposCampos.Bool)
          .Insere_Campo("enviar_digitais", DadosAgendaCom.EnviarDigitais, SDataBase.TiposCampos.Bool)
          .Insere_Campo("digitais_tipo_acao", DadosAgendaCom.TipoEnvioDigital, SDataBase.TiposCampos.Int1)
          .Insere_Campo("digitais_liberados", DadosAgendaCom.EnviarDigitaisLiberados, SDataBase.TiposCampos.Bool)
          .Insere_Campo("receber_digitais", DadosAgendaCom.ReceberDigitais, SDataBase.TiposCampos.Bool)
          .Insere_Campo("somente_digitais_novas", DadosAgendaCom.ReceberSomenteDigitaisNovas, SDataBase.TiposCampos.Bool)

          .Insere_Campo("alteracao_usu_id", minhaSESSAO.DadosUsuario.ID, SDataBase.TiposCampos.Int1)
          .Insere_Campo("alteracao_data", Now, SDataBase.TiposCampos.Data)

          .Insere_Campo("lido", DadosAgendaCom.Lido, SDataBase.TiposCampos.Bool)

          .Insere_Where("id", AgendaComID, SDataBase.TiposCampos.Int1, "=")

          If DadosAgendaCom.UltimaExecucao <> Nothing Then
            .Insere_Campo("ultima_execucao", DadosAgendaCom.UltimaExecucao, SDataBase.TiposCampos.Data)
          End If

          .Atualiza()
        End With

        modPUBLICO.GeraLog(minhaSESSAO, 62, "ID " & AgendaComID)
        ' Retorno OK se não tem erro de contrato / validação
        RetornoGravacao = ResultadoGravacaoAgendaCom.OK
      End If

      Return RetornoGravacao

    Catch ex As Exception
      Throw
    End Try
  End Function
  ''' <summary>
  ''' Deletes only the task row. Its rows in agenda_comunicacao_equips are removed separately by the
  ''' one-argument ApagaEquipamentoAgenda. As with insert and alter, an active restriction returns
  ''' OK without deleting.
  ''' </summary>
  Public Function ExcluirAgendaCom(ByVal AgendaComID As Integer) As ResultadoExclusaoAgendaCom
    Try

      'VERIFICA RESTRIÇAO PARA EXCLUIR
      Dim tRestricao As New RestricoesCadastros(minhaSESSAO)
      If tRestricao.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.AgendamentoDeComunicacao,
                                              RestricoesCadastros.TiposAcao.Excluir) = True Then
        Return ResultadoExclusaoAgendaCom.OK
      End If

      Dim fdbCon As Galnelia.DBA.IDBConnection
      fdbCon = Cria_Database(minhaSESSAO)

      ' This check runs after the connection is created but before any statement is built, so a
      ' zero user ID deletes nothing.
      If minhaSESSAO.DadosUsuario.ID = 0 Then
        Return ResultadoExclusaoAgendaCom.UsuarioNaoEncontrado
      End If

      Dim RegsAfetados As Integer

      With fdbCon
        .Inicia_Delete("agenda_comunicacao")
        .Insere_Where("id", AgendaComID, SDataBase.TiposCampos.Int1, "=")
        RegsAfetados = .Atualiza()
      End With

      ' The affected-row count from Atualiza stands in for an existence query: zero rows means the
      ' ID was not in the table.
      If RegsAfetados = 0 Then
        Return ResultadoExclusaoAgendaCom.RegistroNaoEncontrado
      End If

      modPUBLICO.GeraLog(minhaSESSAO, 63, "ID " & AgendaComID)

      ' Retorno OK
      Return ResultadoExclusaoAgendaCom.OK
    Catch ex As Exception
      Throw
    End Try
  End Function
  ''' <summary>
  ''' Returns True and fills DadosAgendaCom from the matching row. When no row matches it returns
  ''' False and leaves the structure exactly as the caller passed it.
  ''' </summary>
  Public Function LocalizarAgendaCom(ByVal AgendaComID As Integer, ByRef DadosAgendaCom As stuAGENDACOM) As Boolean
    Try
      Dim fdbCon As Galnelia.DBA.IDBConnection = modPUBLICO.Cria_Database(minhaSESSAO)

      Dim fdtTAB As DataTable

      fdtTAB = fdbCon.RetornaTabela("SELECT * FROM agenda_comunicacao WHERE ID = " & AgendaComID, 0)

      If fdtTAB.Rows.Count <> 0 Then
        LoadData(fdtTAB, DadosAgendaCom)
        LocalizarAgendaCom = True

        fdtTAB.Dispose()
      Else
        LocalizarAgendaCom = False
      End If

    Catch ex As Exception
      Throw
    End Try
  End Function
  ''' <summary>
  ''' Links one piece of equipment to a task. There is no restriction check, validation or log entry
  ''' here. The result is True when the insert reports at least one affected row.
  ''' </summary>
  Public Function IncluiEquipamentoAgenda(ByVal AgendamentoID As Integer, ByVal EquipamentoID As Integer) As Boolean

    Dim fdbCon As Galnelia.DBA.IDBConnection
    fdbCon = Cria_Database(minhaSESSAO)

    Dim afetados As Integer

    With fdbCon
      .Inicia_Insert("agenda_comunicacao_equips")
      .Insere_Campo("agenda_id", AgendamentoID, SDataBase.TiposCampos.Int1)
      .Insere_Campo("equipamento_id", EquipamentoID, SDataBase.TiposCampos.Int1)

      afetados = .Atualiza

    End With

    If afetados > 0 Then
      Return True
    Else
      Return False
    End If

  End Function
  ''' <summary>
  ''' Removes a single link matched on both IDs. Returns False when that pair was not stored.
  ''' </summary>
  Public Function ApagaEquipamentoAgenda(ByVal AgendamentoID As Integer, ByVal EquipamentoID As Integer) As Boolean
    Dim fdbCon As Galnelia.DBA.IDBConnection = modPUBLICO.Cria_Database(minhaSESSAO)

    Dim afetados As Integer

    With fdbCon
      .Inicia_Delete("agenda_comunicacao_equips")
      .Insere_Where("agenda_id", AgendamentoID, SDataBase.TiposCampos.Int1, "=")
      .Insere_Where("equipamento_id", EquipamentoID, SDataBase.TiposCampos.Int1, "=")

      afetados = .Atualiza
    End With

    If afetados > 0 Then
      Return True
    Else
      Return False
    End If
  End Function
  ''' <summary>
  ''' Removes every equipment link of one task. False here also means the task simply had no links,
  ''' so it does not by itself signal an error.
  ''' </summary>
  Public Function ApagaEquipamentoAgenda(ByVal AgendamentoID As Integer) As Boolean

    Dim fdbCon As Galnelia.DBA.IDBConnection = modPUBLICO.Cria_Database(minhaSESSAO)

    Dim afetados As Integer

    With fdbCon
      .Inicia_Delete("agenda_comunicacao_equips")
      .Insere_Where("agenda_id", AgendamentoID, SDataBase.TiposCampos.Int1, "=")

      afetados = .Atualiza
    End With

    If afetados > 0 Then
      Return True
    Else
      Return False
    End If
  End Function
  ''' <summary>
  ''' Records the outcome of a run: lido and resultado_execucao are always written, and
  ''' ultima_execucao only when UltimaAtualizacao was set. retornoGravacao starts at its default of
  ''' 0, which is OK. There is no restriction check, validation or log entry.
  ''' </summary>
  Public Function AtualizaUltimaExecucao(avisoTarefa As stuAVISOTAREFA) As ResultadoGravacaoAgendaCom
    Dim retornoGravacao As ResultadoGravacaoAgendaCom
    Try

      Dim fdbCon As Galnelia.DBA.IDBConnection = modPUBLICO.Cria_Database(minhaSESSAO)

      If retornoGravacao <> ResultadoGravacaoAgendaCom.OK Then
        Return retornoGravacao
      End If

      ' CHECA REGISTRO
      If (fdbCon.TemRegistros("SELECT ID FROM agenda_comunicacao WHERE ID = " & avisoTarefa.ID, 0)) = False Then
        retornoGravacao = ResultadoGravacaoAgendaCom.RegistroNaoEncontrado
      End If

      If retornoGravacao = ResultadoGravacaoAgendaCom.OK Then
        With fdbCon
          .Inicia_Update("agenda_comunicacao")
          If avisoTarefa.UltimaAtualizacao <> Nothing Then
            .Insere_Campo("ultima_execucao", avisoTarefa.UltimaAtualizacao, SDataBase.TiposCampos.Data)
          End If
          .Insere_Campo("lido", avisoTarefa.Lido, SDataBase.TiposCampos.Bool)
          .Insere_Campo("resultado_execucao", avisoTarefa.ResultadoExecucao, SDataBase.TiposCampos.Txt)

          .Insere_Where("id", avisoTarefa.ID, SDataBase.TiposCampos.Int1, "=")

          .Atualiza()
        End With

        ' Retorno OK se não tem erro de contrato / validação
        retornoGravacao = ResultadoGravacaoAgendaCom.OK
      End If

      Return retornoGravacao

    Catch ex As Exception
      Throw
    End Try
  End Function
  ''' <summary>
  ''' Returns every column of all tasks whose data is on or before DataAgenda, whether or not they
  ''' have been read. The date goes in as a parameter rather than in the text, and time of day takes
  ''' part in the comparison.
  ''' </summary>
  Public Function RetornaComunicacoesAgendadas(ByVal DataAgenda As DateTime) As DataTable
    Try
      Dim fdbCon As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)
      fdbCon.PreparaSelectComando("SELECT * FROM agenda_comunicacao WHERE data <= @data", 0)
      fdbCon.Insere_Parametro("@data", DataAgenda, SDataBase.TiposCampos.Data)

      Return fdbCon.RetornaSelectComando()
    Catch ex As Exception
      Throw
    End Try
  End Function
  'Essa rotina atualiza com um texto padrão as tarefas que não foram executadas
  Public Function AtualizarTarefasNaoExecutadas() As Boolean
    ' Each task still marked unread is compared against a tolerance for its schedule type. When
    ' the lateness exceeds that tolerance, a translated message with the day count is written into
    ' resultado_execucao. lido stays False, so later calls revisit the same rows and rewrite the
    ' message with the new count.
    Try
      Dim fdbCon As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)

      Dim sql As New StringBuilder
      sql.Append("SELECT id, data, tarefa, ultima_execucao, lido, resultado_execucao ")
      sql.Append("FROM agenda_comunicacao ")
      sql.Append("WHERE lido = ")
      ' BooleanSQL renders False in the connection's own SQL form, so the filter does not depend
      ' on how the database spells booleans.
      sql.Append(fdbCon.BooleanSQL(False))

      Dim diasToleranciaTarefa As Integer
      Dim dataUltimaExecucao As DateTime
      Dim diasAtrasadoExecucao As Integer

      ' RetornaTabela returns a loaded DataTable, so the rows are already in memory when the
      ' updates inside the loop reuse the same connection.
      For Each drTarefa As DataRow In fdbCon.RetornaTabela(sql.ToString(), 0).Rows
        ' A task that has never run is measured from its scheduled date; otherwise it is measured
        ' from its last run.
        If IsDBNull(drTarefa("ultima_execucao")) Then
          dataUltimaExecucao = CDate(drTarefa("data"))
        Else
          dataUltimaExecucao = CDate(drTarefa("ultima_execucao"))
        End If

        Select Case CType(drTarefa("tarefa"), TipoAgendamentoCom)
          Case TipoAgendamentoCom.Diariamente
            diasToleranciaTarefa = 1
          Case TipoAgendamentoCom.Semanalmente
            diasToleranciaTarefa = 7
          Case TipoAgendamentoCom.Mensalmente
            ' The monthly tolerance is the length of the month that follows. Last run 31 Jan at
            ' 10:00 gives AddMonths(1) = 28 Feb at 10:00 in a non-leap year, minus 31 Jan at
            ' 00:00, which is 28 days and 10 hours, so Days is 28. Last run 15 Mar gives 31.
            diasToleranciaTarefa = (dataUltimaExecucao.AddMonths(1).Subtract(dataUltimaExecucao.Date)).Days
        End Select

        ' Whole calendar days, with time of day dropped. A reference date of 10 Jun checked on 13
        ' Jun gives 3.
        diasAtrasadoExecucao = (DateTime.Now.Date.Subtract(dataUltimaExecucao.Date)).Days

        'Considera uma tarefa até o dia anterior se não tiver sido executada, se não seria contabilizado 
        'um dia atrasado a menos no resultado da execução
        If IsDBNull(drTarefa("ultima_execucao")) Then
          ' A daily task scheduled for 10 Jun and never run gets tolerance 0, so it is flagged on
          ' 11 Jun with 1 day late. A daily task last run on 10 Jun keeps tolerance 1 and is first
          ' flagged on 12 Jun with 2 days.
          diasToleranciaTarefa -= 1
        End If

        If diasAtrasadoExecucao > diasToleranciaTarefa Then
          ' The same StringBuilder that held the SELECT is cleared and reused to build the message
          ' text, not SQL.
          sql.Clear()
          sql.Append(minhaSESSAO.TraduzPalavra("Tarefa não executada", False, False))
          sql.Append(". ")
          sql.Append(minhaSESSAO.TraduzPalavra("Está atrasada", False, False))
          sql.Append(" ")
          sql.Append(diasAtrasadoExecucao)
          sql.Append(" ")
          sql.Append(minhaSESSAO.TraduzPalavra("dias", False, False))
          sql.Append(".")

          fdbCon.Inicia_Update("agenda_comunicacao")
          fdbCon.Insere_Campo("resultado_execucao", sql.ToString(), SDataBase.TiposCampos.Txt)
          fdbCon.Insere_Where("id", CInt(drTarefa("id")), SDataBase.TiposCampos.Int1, "=")
          fdbCon.Atualiza()
        End If

      Next
    Catch ex As Exception
      Throw
    End Try

    ' Reached after every row is processed. Any failure leaves through the rethrow instead, so the
    ' result is True whenever the method returns.
    Return True
  End Function
  ''' <summary>
  ''' Returns the largest ID in the table, or 0 when the table is empty. The result is not tied to
  ''' any particular insert.
  ''' </summary>
  Public Function RetornarUltimoId() As Integer
    Dim fdbCon As Galnelia.DBA.IDBConnection = modPUBLICO.Cria_Database(minhaSESSAO)
    Dim retorno As Integer

    Dim fdtTAB As DataTable
    fdtTAB = fdbCon.RetornaTabela("select id from agenda_comunicacao order by id desc", 1)
    Try
      If Not fdtTAB.Rows.Count = 0 Then
        retorno = CInt(fdtTAB.Rows(0)("id"))
      End If
    Finally
      ' The Finally block disposes the table even when CInt fails on the first row.
      If fdtTAB IsNot Nothing Then fdtTAB.Dispose()
    End Try

    Return retorno
  End Function
  'Irá carregar o Data a partir de um DataTable
  Private Sub LoadData(ByRef xDT As DataTable, ByRef Data As stuAGENDACOM)

    ' Only the first row is read. Columns guarded by IsDBNull keep the structure's prior value
    ' when null, except hora, which becomes an empty string. tarefa and the boolean columns are
    ' assigned directly, so those columns must hold values or the implicit conversion throws.
    With xDT

      Data.ID = CInt(.Rows(0).Item("id"))

      Data.Tarefa = .Rows(0).Item("tarefa")

      If Not IsDBNull(.Rows(0).Item("data")) Then Data.Data = .Rows(0).Item("data")

      If IsDBNull(.Rows(0).Item("hora")) Then
        Data.Hora = ""
      Else
        Data.Hora = .Rows(0).Item("hora")
      End If

      Data.EnviarData = .Rows(0).Item("enviar_data")
      Data.EnviarPessoas = .Rows(0).Item("enviar_pessoas")
      Data.EnviarHorarios = .Rows(0).Item("enviar_horarios")
      Data.EnviarAcionamentos = .Rows(0).Item("enviar_acionamentos")
      Data.ReceberRegistros = .Rows(0).Item("receber_registros")
      Data.EnviarDigitais = .Rows(0).Item("enviar_digitais")

      If .Rows(0).Item("digitais_tipo_acao") IsNot DBNull.Value Then Data.TipoEnvioDigital = .Rows(0).Item("digitais_tipo_acao")

      Data.EnviarDigitaisLiberados = .Rows(0).Item("digitais_liberados")
      Data.ReceberDigitais = .Rows(0).Item("receber_digitais")
      Data.ReceberSomenteDigitaisNovas = .Rows(0).Item("somente_digitais_novas")
      Data.Lido = .Rows(0).Item("lido")

      If Not IsDBNull(.Rows(0).Item("ultima_execucao")) Then
        Data.UltimaExecucao = .Rows(0).Item("ultima_execucao")
      End If

      If Not IsDBNull(.Rows(0).Item("criacao_usu_id")) Then Data.ControleReg.CriacaoIDUsuario = .Rows(0).Item("criacao_usu_id")

      If Not IsDBNull(.Rows(0).Item("criacao_data")) Then Data.ControleReg.CriacaoData = .Rows(0).Item("criacao_data")

      If Not IsDBNull(.Rows(0).Item("alteracao_usu_id")) Then Data.ControleReg.AlteracaoIDUsuario = .Rows(0).Item("alteracao_usu_id")

      If Not IsDBNull(.Rows(0).Item("alteracao_data")) Then Data.ControleReg.AlteracaoData = .Rows(0).Item("alteracao_data")

      ' ToString turns the stored text into a String before it is assigned to Resultado.
      If Not IsDBNull(.Rows(0).Item("resultado_execucao")) Then Data.Resultado = .Rows(0).Item("resultado_execucao").ToString
    End With
  End Sub
  ''' <summary>
  ''' The checks run in a fixed order and the first failure is returned: invalid characters in Hora,
  ''' then a session user ID of 0, then no communication selected.
  ''' </summary>
  Private Function Checa_Dados(ByVal DadosAgendaCom As stuAGENDACOM, ByRef xDB As Galnelia.DBA.IDBConnection) As ResultadoGravacaoAgendaCom

    If xDB.AntiSQLIn(DadosAgendaCom.Hora) = True Then
      Return ResultadoGravacaoAgendaCom.HoraCaracsInvalidos
    End If

    If minhaSESSAO.DadosUsuario.ID = 0 Then
      Return ResultadoGravacaoAgendaCom.UsuarioNaoEncontrado
    End If

    ' A task with none of these flags set is rejected as having no communication selected.
    If DadosAgendaCom.EnviarData = False And DadosAgendaCom.EnviarDigitais = False And DadosAgendaCom.EnviarHorarios = False And DadosAgendaCom.EnviarPessoas = False And DadosAgendaCom.EnviarAcionamentos = False And DadosAgendaCom.ReceberDigitais = False And DadosAgendaCom.ReceberRegistros = False Then
      Return ResultadoGravacaoAgendaCom.NenhumaComunicacaoSelecionada
    End If

    Return ResultadoGravacaoAgendaCom.OK
  End Function
  ''' <summary>
  ''' Values are numbered from 0 in declaration order, so HoraCaracsInvalidos is 1,
  ''' RegistroNaoEncontrado 2, UsuarioNaoEncontrado 3 and NenhumaComunicacaoSelecionada 4.
  ''' </summary>
  Public Enum ResultadoGravacaoAgendaCom As Byte
    OK = 0
    HoraCaracsInvalidos
    RegistroNaoEncontrado
    UsuarioNaoEncontrado
    NenhumaComunicacaoSelecionada
  End Enum
  ''' <summary>
  ''' OK is 0, RegistroNaoEncontrado 1 and UsuarioNaoEncontrado 2. The delete method returns this
  ''' type, not ResultadoGravacaoAgendaCom.
  ''' </summary>
  Public Enum ResultadoExclusaoAgendaCom As Byte
    OK = 0
    RegistroNaoEncontrado
    UsuarioNaoEncontrado
  End Enum
  ''' <summary>
  ''' One task row in memory. ID and ControleReg are filled only by LoadData; the write methods take
  ''' the ID as a separate argument and the audit values from the session.
  ''' </summary>
  Public Structure stuAGENDACOM
    Dim ID As Integer
    Dim Tarefa As TipoAgendamentoCom
    Dim Data As DateTime
    Dim Hora As String
    Dim EnviarData As Boolean
    Dim EnviarPessoas As Boolean
    Dim EnviarHorarios As Boolean
    Dim EnviarAcionamentos As Boolean
    Dim ReceberRegistros As Boolean
    Dim EnviarDigitais As Boolean

    Dim TipoEnvioDigital As Byte
    Dim EnviarDigitaisLiberados As Boolean
    ''' <summary>
    ''' Left at its default, DateTime.MinValue, it means "not set": insert and alter then omit the
    ''' ultima_execucao column.
    ''' </summary>
    Dim UltimaExecucao As DateTime
    Dim ControleReg As ControleDeRegistro
    Dim ReceberDigitais As Boolean
    Dim ReceberSomenteDigitaisNovas As Boolean

    Dim Lido As Boolean
    Dim Resultado As String
  End Structure
  ''' <summary>
  ''' Input to AtualizaUltimaExecucao. An unset UltimaAtualizacao, which equals DateTime.MinValue,
  ''' leaves ultima_execucao unchanged while lido and ResultadoExecucao are still written.
  ''' </summary>
  Public Structure stuAVISOTAREFA
    Dim ID As Integer
    Dim Lido As Boolean
    Dim ResultadoExecucao As String
    Dim UltimaAtualizacao As DateTime
  End Structure
End Class
