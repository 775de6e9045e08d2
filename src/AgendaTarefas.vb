' Keeps the scheduled-task records in the agenda_tarefas table for the current session: it
' creates, changes, deletes and loads them, and updates their execution status. Insert, change and
' delete first map the task type to a registration screen and ask RestricoesCadastros whether the
' action is restricted; e-mail notice tasks skip that step. Inserts and changes are then validated
' by Checa_Dados before statements are built on an IDBConnection from Cria_Database.
' RetornaTarefasAgendadas lists tasks due by a date, AtualizaUltimaExecucao stores the outcome of
' a run, and AtualizarTarefasNaoExecutadas writes a delay message into unread tasks whose daily,
' weekly or monthly interval has passed.
Imports Galnelia.DBA
Imports System.ComponentModel

Public Class AgendaTarefas
    ''' <summary>
    ''' Session that supplies the user ID checked before writes, the argument for every
    ''' Cria_Database call and the translation of the delay messages.
    ''' </summary>
    Private minhaSESSAO As Sessao

    ''' <summary>
    ''' In-memory copy of one agenda_tarefas row, mapped to columns by IncluirAgenda, AlterarAgenda
    ''' and LoadData. UltimaExecucao equal to Date.MinValue means no value: the writers then leave
    ''' ultima_execucao out of the statement.
    ''' </summary>
    Structure stuAGENDA
        Dim ID As Integer
        Dim TipoTarefa As TipoTarefa
        Dim TipoMomento As TipoMomento
        Dim Data As Date
        Dim Hora As String
        Dim Obs As String
        Dim UltimaExecucao As Date
        Dim BackupRemoto As Boolean
        Dim Lido As Boolean
        Dim Resultado As String
    End Structure

    ''' <summary>
    ''' Outcome of one task run as consumed by AtualizaUltimaExecucao, where ID selects the row to
    ''' update.
    ''' </summary>
    Structure stuAVISOTAREFA
        Dim ID As Integer
        Dim Lido As Boolean
        Dim ResultadoExecucao As String
        Dim UltimaAtualizacao As Date
    End Structure

    ''' <summary>
    ''' Codes returned by the insert and change methods; every value except OK and
    ''' RegistroNaoEncontrado comes from Checa_Dados.
    ''' </summary>
    Enum ResultadoGravacaoAgenda As Byte
        OK
        HoraCarcsInvalidos
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
        CaminhoArquivoVazio
        CaminhoBackUpVazio
        CaminhoCaracsInvalidos
    End Enum

    Enum ResultadoExclusaoAgenda As Byte
        OK
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum

    ''' <summary>
    ''' Stored as an integer in tipo_momento and compared numerically in
    ''' AtualizarTarefasNaoExecutadas, so member order is part of the stored data; reordering or
    ''' inserting members changes the meaning of existing rows. The Description text is the display
    ''' label.
    ''' </summary>
    Public Enum TipoMomento As Byte
        <Description("Diariamente")>
        Diariamente
        <Description("Semanalmente")>
        Semanalmente
        <Description("Mensalmente")>
        Mensalmente
    End Enum

    ''' <summary>
    ''' Stored as an integer in tipo_tarefa and cast back in ExcluirAgenda, so member order must
    ''' stay fixed for existing rows to keep their meaning.
    ''' </summary>
    Public Enum TipoTarefa As Byte
        <Description("Importar Pessoas")>
        ImportarPessoas
        <Description("Gerar Backup")>
        GerarBackup
        <Description("Limpeza de Banco")>
        LimpezaDeBanco
        <Description("Gerar Contas a Receber")>
        GerarContasReceber
        <Description("Atualização Automática")>
        AtualizacaoAutomatica
        <Description("Envio Avisos E-mail")>
        EnvioAvisosEmail
        <Description("Receber Batidas de Arquivo Texto")>
        ReceberBatidasArquivoTexto
    End Enum

    Sub New(ByRef SessaoAtual As Sessao)
        minhaSESSAO = SessaoAtual
    End Sub

    ''' <summary>
    ''' Returns OK or the first Checa_Dados failure code. When VerificaRestricaoCadastro returns
    ''' True for the Incluir action, OK is returned without any database work, so a refused insert
    ''' and a successful one look the same to the caller.
    ''' </summary>
    Public Function IncluirAgenda(ByVal DadosAgenda As stuAGENDA) As ResultadoGravacaoAgenda
        Try
            Dim Db As IDBConnection
            Dim vRes As ResultadoGravacaoAgenda
            Dim telaId As RestricoesCadastros.TiposTelasCadastro

            ' EnvioAvisosEmail has no screen in the mapping below, so its tasks skip the
            ' permission check entirely.
            If (DadosAgenda.TipoTarefa <> TipoTarefa.EnvioAvisosEmail) Then
                Select Case DadosAgenda.TipoTarefa
                    Case TipoTarefa.GerarBackup
                        telaId = RestricoesCadastros.TiposTelasCadastro.AgendamentoCopiaSeguranca
                    Case TipoTarefa.AtualizacaoAutomatica
                        telaId = RestricoesCadastros.TiposTelasCadastro.AgendamentoAtualizacaoAutomatica
                    Case TipoTarefa.GerarContasReceber
                        telaId = RestricoesCadastros.TiposTelasCadastro.AgendamentoGerarContasReceber
                    Case TipoTarefa.ImportarPessoas
                        telaId = RestricoesCadastros.TiposTelasCadastro.AgendamentoDeImportacaoDePessoas
                    Case TipoTarefa.LimpezaDeBanco
                        telaId = RestricoesCadastros.TiposTelasCadastro.AgendamentoLimpezaBancoDeDados
                    Case TipoTarefa.ReceberBatidasArquivoTexto
                        telaId = RestricoesCadastros.TiposTelasCadastro.AgendamentoReceberBatidasArquivoTexto
                End Select

                Dim restriCad As New RestricoesCadastros(minhaSESSAO)
                If restriCad.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, telaId, RestricoesCadastros.TiposAcao.Incluir) Then
                    Return ResultadoGravacaoAgenda.OK
                End If
            End If


            ' Validation runs only after the permission check has passed, and before any statement
            ' is started.
            Db = Cria_Database(minhaSESSAO)

            'Checa
            vRes = Checa_Dados(DadosAgenda, Db)
            If vRes <> ResultadoGravacaoAgenda.OK Then
                Return vRes
            End If

            Db.Inicia_Insert("agenda_tarefas")
            Db.Insere_Campo("tipo_tarefa", CInt(DadosAgenda.TipoTarefa), TiposCampos.db_int)
            Db.Insere_Campo("tipo_momento", CInt(DadosAgenda.TipoMomento), TiposCampos.db_int)
            Db.Insere_Campo("data", DadosAgenda.Data, TiposCampos.db_datetime)
            Db.Insere_Campo("hora", DadosAgenda.Hora, TiposCampos.db_text)
            Db.Insere_Campo("obs", DadosAgenda.Obs, TiposCampos.db_text)
            Db.Insere_Campo("backup_remoto", DadosAgenda.BackupRemoto, TiposCampos.db_bool)
            Db.Insere_Campo("lido", DadosAgenda.Lido, TiposCampos.db_bool)
            Db.Insere_Campo("resultado_execucao", DadosAgenda.Resultado, TiposCampos.db_text)
            ' A MinValue date leaves ultima_execucao out of the insert instead of writing the
            ' sentinel date.
            If (DadosAgenda.UltimaExecucao <> Date.MinValue) Then _
                Db.Insere_Campo("ultima_execucao", DadosAgenda.UltimaExecucao, TiposCampos.db_datetime)

            Db.Atualiza()

            Return ResultadoGravacaoAgenda.OK
        Catch eError As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Updates the row chosen by AgendaID; the ID inside DadosAgenda is ignored. Unlike
    ''' IncluirAgenda, resultado_execucao is not written, so an edit keeps the stored execution
    ''' result. Permission handling matches IncluirAgenda, including OK on refusal.
    ''' </summary>
    Public Function AlterarAgenda(ByVal AgendaID As Integer, ByVal DadosAgenda As stuAGENDA) As ResultadoGravacaoAgenda
        Try
            Dim Db As IDBConnection
            Dim vRes As ResultadoGravacaoAgenda
            Dim telaId As RestricoesCadastros.TiposTelasCadastro

            If (DadosAgenda.TipoTarefa <> TipoTarefa.EnvioAvisosEmail) Then
                Select Case DadosAgenda.TipoTarefa
                    Case TipoTarefa.GerarBackup
                        telaId = RestricoesCadastros.TiposTelasCadastro.AgendamentoCopiaSeguranca
                    Case TipoTarefa.AtualizacaoAutomatica
                        telaId = RestricoesCadastros.TiposTelasCadastro.AgendamentoAtualizacaoAutomatica
                    Case TipoTarefa.GerarContasReceber
                        telaId = RestricoesCadastros.TiposTelasCadastro.AgendamentoGerarContasReceber
                    Case TipoTarefa.ImportarPessoas
                        telaId = RestricoesCadastros.TiposTelasCadastro.AgendamentoDeImportacaoDePessoas
                    Case TipoTarefa.LimpezaDeBanco
                        telaId = RestricoesCadastros.TiposTelasCadastro.AgendamentoLimpezaBancoDeDados
                    Case TipoTarefa.ReceberBatidasArquivoTexto
                        telaId = RestricoesCadastros.TiposTelasCadastro.AgendamentoReceberBatidasArquivoTexto
                End Select

                Dim restriCad As New RestricoesCadastros(minhaSESSAO)
                If restriCad.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, telaId, RestricoesCadastros.TiposAcao.Alterar) Then
                    Return ResultadoGravacaoAgenda.OK
                End If
            End If

            Dim Data As New stuAGENDA

            Db = Cria_Database(minhaSESSAO)

            'Checa
            vRes = Checa_Dados(DadosAgenda, Db)
            If vRes <> ResultadoGravacaoAgenda.OK Then
                Return vRes
            End If

            ' Existence is checked only after validation passes, so invalid data for a missing ID
            ' reports the validation code, not RegistroNaoEncontrado.
            If Not Db.TemRegistros("SELECT ID FROM agenda_tarefas WHERE ID = " & AgendaID) Then
                vRes = ResultadoGravacaoAgenda.RegistroNaoEncontrado
            End If

            If vRes = ResultadoGravacaoAgenda.OK Then
                Db.Inicia_Update("agenda_tarefas")
                Db.Insere_Campo("tipo_tarefa", CInt(DadosAgenda.TipoTarefa), TiposCampos.db_int)
                Db.Insere_Campo("tipo_momento", CInt(DadosAgenda.TipoMomento), TiposCampos.db_int)
                Db.Insere_Campo("data", DadosAgenda.Data, TiposCampos.db_datetime)
                Db.Insere_Campo("hora", DadosAgenda.Hora, TiposCampos.db_text)
                Db.Insere_Campo("obs", DadosAgenda.Obs, TiposCampos.db_text)
                Db.Insere_Campo("backup_remoto", DadosAgenda.BackupRemoto, TiposCampos.db_bool)
                Db.Insere_Campo("lido", DadosAgenda.Lido, TiposCampos.db_bool)
                Db.Insere_Where("id", AgendaID, TiposCampos.db_int)
                If (DadosAgenda.UltimaExecucao <> Date.MinValue) Then _
                    Db.Insere_Campo("ultima_execucao", DadosAgenda.UltimaExecucao, TiposCampos.db_datetime)
                Db.Atualiza()

                vRes = ResultadoGravacaoAgenda.OK
            End If

            Return vRes

        Catch eError As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The stored tipo_tarefa is read first because the permission screen depends on the saved
    ''' type, not on caller input. If the row is missing, the permission check is skipped and the
    ''' delete reports RegistroNaoEncontrado through its zero affected rows.
    ''' </summary>
    Public Function ExcluirAgenda(ByVal AgendaID As Integer) As ResultadoExclusaoAgenda
        Try
            Dim Db As IDBConnection
            Dim Dt As DataTable
            Dim vRowsAffected As Integer
            Dim TarefaID As TipoTarefa
            Dim telaId As RestricoesCadastros.TiposTelasCadastro

            Db = Cria_Database(minhaSESSAO)

            Dt = Db.RetornaTabela("select tipo_tarefa from agenda_tarefas where id = " & AgendaID.ToString)
            Using Dt
                If (Dt.Rows.Count > 0) Then
                    TarefaID = CType(Dt.Rows(0).Item("tipo_tarefa"), TipoTarefa)
                    If (TarefaID <> TipoTarefa.EnvioAvisosEmail) Then
                        Select Case TarefaID
                            Case TipoTarefa.GerarBackup
                                telaId = RestricoesCadastros.TiposTelasCadastro.AgendamentoCopiaSeguranca
                            Case TipoTarefa.AtualizacaoAutomatica
                                telaId = RestricoesCadastros.TiposTelasCadastro.AgendamentoAtualizacaoAutomatica
                            Case TipoTarefa.GerarContasReceber
                                telaId = RestricoesCadastros.TiposTelasCadastro.AgendamentoGerarContasReceber
                            Case TipoTarefa.ImportarPessoas
                                telaId = RestricoesCadastros.TiposTelasCadastro.AgendamentoDeImportacaoDePessoas
                            Case TipoTarefa.LimpezaDeBanco
                                telaId = RestricoesCadastros.TiposTelasCadastro.AgendamentoLimpezaBancoDeDados
                            Case TipoTarefa.ReceberBatidasArquivoTexto
                                telaId = RestricoesCadastros.TiposTelasCadastro.AgendamentoReceberBatidasArquivoTexto
                        End Select
                        Dim restriCad As New RestricoesCadastros(minhaSESSAO)
                        If restriCad.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, telaId, RestricoesCadastros.TiposAcao.Excluir) Then
                            Return ResultadoExclusaoAgenda.OK
                        End If
                    End If
                End If
            End Using

            'Exclui o agendamento
            If (minhaSESSAO.DadosUsuario.ID = 0) Then
                ' A session user ID of 0 counts as no user; this is checked after the permission
                ' lookup but before the delete runs.
                Return ResultadoExclusaoAgenda.UsuarioNaoEncontrado
            End If

            Db.Inicia_Delete("agenda_tarefas")
            Db.Insere_Where("id", AgendaID, TiposCampos.db_int)
            vRowsAffected = Db.Atualiza()

            ' The affected-row count from Atualiza is the only existence test here; no separate
            ' SELECT is made for it.
            If (vRowsAffected = 0) Then
                Return ResultadoExclusaoAgenda.RegistroNaoEncontrado
            End If

            Return ResultadoExclusaoAgenda.OK

        Catch eError As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Result is set through the function name. On a match, LoadData fills the ByRef DadosAgenda
    ''' from the first row; with no match DadosAgenda is left as passed in and False is returned.
    ''' </summary>
    Public Function LocalizarAgenda(ByVal AgendaID As Integer, ByRef DadosAgenda As stuAGENDA) As Boolean
        Try
            Dim Db As IDBConnection
            Dim Dt As DataTable

            Db = Cria_Database(minhaSESSAO)

            Dt = Db.RetornaTabela("SELECT * FROM agenda_tarefas WHERE ID = " & AgendaID)

            If (Dt.Rows.Count = 0) Then
                LocalizarAgenda = False
            Else
                Call LoadData(Dt, DadosAgenda)
                LocalizarAgenda = True
                Dt.Dispose()
            End If

        Catch eError As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Stores a run outcome on the row with avisoTarefa.ID and returns True when at least one row
    ''' changed, so False means no such row. A MinValue UltimaAtualizacao keeps the stored
    ''' ultima_execucao.
    ''' </summary>
    Public Function AtualizaUltimaExecucao(ByVal avisoTarefa As stuAVISOTAREFA) As Boolean
        Try
            Dim dbControle As IDBConnection = Cria_Database(minhaSESSAO)

            dbControle.Inicia_Update("agenda_tarefas")
            If (avisoTarefa.UltimaAtualizacao <> Date.MinValue) Then _
                dbControle.Insere_Campo("ultima_execucao", avisoTarefa.UltimaAtualizacao, TiposCampos.db_datetime)
            dbControle.Insere_Campo("lido", avisoTarefa.Lido, TiposCampos.db_bool)
            dbControle.Insere_Campo("resultado_execucao", avisoTarefa.ResultadoExecucao, TiposCampos.db_text)
            dbControle.Insere_Where("id", avisoTarefa.ID, TiposCampos.db_int, "=")

            Return dbControle.Atualiza() <> 0
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns every column of all tasks whose data is on or before DataAgenda, whatever their lido
    ''' flag or last run; interval and time-of-day checks are left to the caller. The date goes in
    ''' as a parameter, not concatenated text.
    ''' </summary>
    Public Function RetornaTarefasAgendadas(ByVal DataAgenda As DateTime) As DataTable
        Try
            Dim dbControle As IDBConnection
            Dim Dt As DataTable

            dbControle = Cria_Database(minhaSESSAO)

            dbControle.PreparaSelectComando("SELECT * FROM agenda_tarefas WHERE data <= @data")
            dbControle.Insere_Parametro("@data", DataAgenda, TiposCampos.db_datetime)

            Dt = dbControle.RetornaSelectComando()

            Return Dt

        Catch eError As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' For each row with lido = 0, counts days since the last run and, when the interval is
    ''' exceeded, overwrites resultado_execucao with a translated delay message. lido is not
    ''' changed, so each call rewrites the message with the current day count. Returns True unless
    ''' an exception is rethrown.
    ''' </summary>
    Public Function AtualizarTarefasNaoExecutadas() As Boolean
        Try
            Dim db As IDBConnection = Cria_Database(minhaSESSAO)
            Dim sql As New Text.StringBuilder

            sql.Append("SELECT id, tipo_momento, data, ultima_execucao, lido, resultado_execucao ")
            sql.Append("FROM agenda_tarefas ")
            sql.Append("WHERE lido = 0")

            For Each linha As DataRow In db.RetornaTabela(sql.ToString).Rows
                Dim intervalo As Integer
                Dim dataUltimaExecucao As Date

                ' A task that never ran is measured from its scheduled data instead of a last
                ' execution.
                If IsDBNull(linha.Item("ultima_execucao")) Then
                    dataUltimaExecucao = linha.Item("data")
                Else
                    dataUltimaExecucao = linha.Item("ultima_execucao")
                End If

                Select Case CInt(linha.Item("tipo_momento"))
                    Case TipoMomento.Diariamente
                        intervalo = 1
                    Case TipoMomento.Semanalmente
                        intervalo = 7
                    Case TipoMomento.Mensalmente
                        ' The month length follows the reference date: last run 15 Mar 10:00 gives
                        ' 15 Apr 10:00 minus 15 Mar 00:00, whose Days part is 31; from 15 Feb in a
                        ' non-leap year it gives 28.
                        intervalo = dataUltimaExecucao.AddMonths(1).Subtract(dataUltimaExecucao.Date).Days
                End Select

                ' Both sides use whole calendar dates, so the time of day of the last run does not
                ' affect the count.
                Dim total As Integer = Date.Now.Date.Subtract(dataUltimaExecucao.Date).Days

                ' Never-run tasks get one day less of grace. Daily task with data on the 10th: on
                ' the 11th total is 1 and intervalo 0, so it is late. Once run on the 10th,
                ' intervalo is 1 and it is late only from the 12th, with total 2.
                If IsDBNull(linha.Item("ultima_execucao")) Then
                    intervalo = intervalo - 1
                End If

                ' Strictly greater: a weekly task last run 7 days ago is on time, and at 8 days it
                ' is late by 8.
                If (total > intervalo) Then
                    ' The StringBuilder used for the query text is reused for the message; the
                    ' query has already been run, so clearing it is harmless.
                    sql.Clear()
                    sql.Append(minhaSESSAO.TraduzPalavra("Tarefa não executada"))
                    sql.Append(". ")
                    sql.Append(minhaSESSAO.TraduzPalavra("Está atrasada"))
                    sql.Append(" ")
                    sql.Append(total)
                    sql.Append(" ")
                    sql.Append(minhaSESSAO.TraduzPalavra("dias"))
                    sql.Append(". ")

                    db.Inicia_Update("agenda_tarefas")
                    db.Insere_Campo("resultado_execucao", sql.ToString(), TiposCampos.db_text)
                    db.Insere_Where("id", CInt(linha.Item("id")), TiposCampos.db_int)
                    db.Atualiza()
                End If
            Next

        Catch eError As Exception
            Throw
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Copies the first row of xDT into Data. id, tipo_tarefa, tipo_momento, backup_remoto and lido
    ''' are converted without a null check, so a null in any of them raises an exception. Other
    ''' columns are assigned only when not null, so a reused ByRef structure keeps its earlier
    ''' values for them.
    ''' </summary>
    Private Sub LoadData(ByRef xDT As DataTable, ByRef Data As stuAGENDA)
        With xDT
            Data.ID = .Rows(0).Item("id")
            Data.TipoTarefa = .Rows(0).Item("tipo_tarefa")
            Data.TipoMomento = .Rows(0).Item("tipo_momento")
            If Not (IsDBNull(.Rows(0).Item("data"))) Then Data.Data = .Rows(0).Item("data")
            If Not (IsDBNull(.Rows(0).Item("hora"))) Then Data.Hora = .Rows(0).Item("hora")
            If Not (IsDBNull(.Rows(0).Item("obs"))) Then Data.Obs = .Rows(0).Item("obs")
            If Not (IsDBNull(.Rows(0).Item("ultima_execucao"))) Then Data.UltimaExecucao = .Rows(0).Item("ultima_execucao")
            Data.BackupRemoto = .Rows(0).Item("backup_remoto")
            Data.Lido = .Rows(0).Item("lido")
            If Not (IsDBNull(.Rows(0).Item("resultado_execucao"))) Then Data.Resultado = .Rows(0).Item("resultado_execucao").ToString
        End With
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order and the first failure is returned: Hora text, session user, Obs
    ''' text, then empty Obs. AntiSQLIn returning True rejects the value, with Obs reported as
    ''' CaminhoCaracsInvalidos.
    ''' </summary>
    Private Function Checa_Dados(ByRef DadosAgenda As stuAGENDA, ByRef xDB As IDBConnection) As ResultadoGravacaoAgenda

        If xDB.AntiSQLIn(DadosAgenda.Hora) = True Then
            Return ResultadoGravacaoAgenda.HoraCarcsInvalidos
        End If

        If (minhaSESSAO.DadosUsuario.ID = 0) Then
            Return ResultadoGravacaoAgenda.UsuarioNaoEncontrado
        End If

        If xDB.AntiSQLIn(DadosAgenda.Obs) = True Then
            Return ResultadoGravacaoAgenda.CaminhoCaracsInvalidos
        End If

        ' An Obs of Nothing passes; only a blank or whitespace Obs is rejected, and only for
        ' GerarBackup and ReceberBatidasArquivoTexto. Other task types accept an empty Obs.
        If (DadosAgenda.Obs IsNot Nothing) AndAlso (DadosAgenda.Obs.Trim() = String.Empty) Then
            If (DadosAgenda.TipoTarefa = TipoTarefa.GerarBackup) Then
                Return ResultadoGravacaoAgenda.CaminhoBackUpVazio
            ElseIf (DadosAgenda.TipoTarefa = TipoTarefa.ReceberBatidasArquivoTexto) Then
                Return ResultadoGravacaoAgenda.CaminhoArquivoVazio
            End If
        End If

        Return ResultadoGravacaoAgenda.OK
    End Function

End Class
