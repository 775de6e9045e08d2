' Builds a table of scheduled tasks and communications that are overdue and whose last run did not
' report "OK", for display as pending warnings. RetornarAvisosPendentes defines the six output
' columns and then fills them by querying the task schedule and the communication schedule in
' turn, each through the same row-filling routine. Both sources share the instance's DataTable, so
' their rows end up in one result with a type code telling them apart.
' RetornarDescricaoDataAgendada turns a moment enum plus date and time into the readable "moment,
' from date at time" text used in the "momento" column.
Imports System.Text
Imports Galnelia.DBA
Imports System

Public Class AvisoTarefa

    Dim _sessao As Sessao
    ''' <summary>
    ''' Receives the rows of both schedules. Its columns are defined on the first call to
    ''' RetornarAvisosPendentes.
    ''' </summary>
    Dim _dataTableAvisos As DataTable

    Public Enum TipoTarefa As Byte
        Tarefa = 1
        Comunicacao = 2
    End Enum

    Public Sub New(sessao As Sessao)
        _sessao = sessao
        _dataTableAvisos = New DataTable()
    End Sub

    ''' <summary>
    ''' The columns are added here rather than in the constructor, so an instance supports a single
    ''' call. A second call adds the same column names again and raises an exception.
    ''' </summary>
    Public Function RetornarAvisosPendentes() As System.Data.DataTable
        Try
            _dataTableAvisos.Columns.Add("id", GetType(System.Int32))
            _dataTableAvisos.Columns.Add("tarefa", GetType(System.String))
            _dataTableAvisos.Columns.Add("momento", GetType(System.String))
            _dataTableAvisos.Columns.Add("ultimaExecucao", GetType(System.String))
            _dataTableAvisos.Columns.Add("resultado", GetType(System.String))
            _dataTableAvisos.Columns.Add("tipoTarefa", GetType(System.String))

            PreencherAvisosTarefasAgendadas()

            Return _dataTableAvisos

        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Sub PreencherAvisosTarefasAgendadas()
        PreencherAvisosTarefasAgendadas(TipoTarefa.Tarefa)
        PreencherAvisosTarefasAgendadas(TipoTarefa.Comunicacao)
    End Sub

    ''' <summary>
    ''' The task query aliases tipo_tarefa as "tarefa" and tipo_momento as "momento". The
    ''' communication query has no "tarefa" column and aliases its tarefa field as "momento". Later
    ''' column reads depend on these aliases.
    ''' </summary>
    Private Sub PreencherAvisosTarefasAgendadas(tipoTarefaAviso As TipoTarefa)
        Try
            Dim database As IDBConnection = Cria_Database(_sessao)
            Dim sql As New StringBuilder
            sql.Append("SELECT id, data, hora, ultima_execucao, resultado_execucao, ")
            If tipoTarefaAviso = AvisoTarefa.TipoTarefa.Tarefa Then
                sql.Append("tipo_tarefa AS tarefa, tipo_momento AS momento FROM agenda_tarefas ")
            Else
                sql.Append("tarefa As momento FROM agenda_comunicacao ")
            End If
            sql.Append("WHERE lido = ")
            sql.Append(database.BooleanSQL(False))
            Dim data As Date
            Dim qtdDiasAtrasos As Integer

            For Each linha As DataRow In database.RetornaTabela(sql.ToString, 0).Rows

                ' A row that has never run is measured from its scheduled date instead of its last
                ' run.
                If IsDBNull(linha("ultima_execucao")) Then
                    data = linha("data")
                Else
                    data = linha("ultima_execucao")
                End If

                ' Whole calendar days between today and the reference date. For example, a last
                ' run yesterday gives 1, and one today gives 0, which is not reported.
                qtdDiasAtrasos = Date.Now.Date.Subtract(data.Date).Days

                ' A row is reported only when it is at least one day late and its result is
                ' non-empty and not "OK". Rows with no recorded result are skipped even when late.
                If qtdDiasAtrasos > 0 AndAlso Not String.IsNullOrEmpty(linha("resultado_execucao").ToString) AndAlso linha("resultado_execucao").ToString <> "OK" Then

                    Dim newRow As DataRow = _dataTableAvisos.NewRow()
                    newRow("id") = CInt(linha("id"))

                    ' The task enum is the default. For communications it is replaced just below
                    ' by TipoAgendamentoCom, because the same column holds a different code set
                    ' there.
                    Dim momento As [Enum] = CType(CByte(linha("momento")), AgendaTarefas.TipoMomento)
                    If tipoTarefaAviso = AvisoTarefa.TipoTarefa.Tarefa Then
                        newRow("tarefa") = _sessao.TraduzPalavra(modPUBLICO.RetornaDescricaoValorEnum(CType(CByte(linha("tarefa")), Galnelia.Comum.AgendaTarefas.TipoTarefa)), False, False)
                    Else
                        newRow("tarefa") = _sessao.TraduzPalavra("Comunicação", False, False)
                        momento = CType(CInt(linha("momento")), TipoAgendamentoCom)
                    End If
                    newRow("momento") = RetornarDescricaoDataAgendada(momento, linha("data").ToString, linha("hora").ToString)
                    newRow("ultimaExecucao") = linha("ultima_execucao")
                    newRow("resultado") = linha("resultado_execucao")
                    ' The column is typed String, so the byte is stored as the text "1" or "2".
                    newRow("tipoTarefa") = CByte(tipoTarefaAviso)

                    _dataTableAvisos.Rows.Add(newRow)
                End If

            Next
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The result is the translated moment description, followed by an optional date part and an
    ''' optional time part. With both present it reads "&lt;moment&gt;, a partir de dd/MM/yyyy às
    ''' &lt;hora&gt;", with the words translated through the session. The day and month are
    ''' zero-padded, but the year is appended as a plain number.
    ''' </summary>
    Public Function RetornarDescricaoDataAgendada(momento As [Enum], data As String, hora As String) As String

        Try
            Dim sql As New StringBuilder
            sql.Append(_sessao.TraduzPalavra(modPUBLICO.RetornaDescricaoValorEnum(momento), False, False))

            ' The comma appears whenever a date is present. With only a time, " às"
            ' follows the moment text directly.
            If Not String.IsNullOrEmpty(data) Then
                sql.Append(", ")
            End If

            If Not String.IsNullOrEmpty(data) Then
                sql.Append(_sessao.TraduzPalavra("a partir de", False, False))
                sql.Append(" ")
                sql.Append(CDate(data).Day.ToString("00"))
                sql.Append("/")
                sql.Append(CDate(data).Month.ToString("00"))
                sql.Append("/")
                sql.Append(CDate(data).Year)
            End If

            If Not String.IsNullOrEmpty(hora) Then
                sql.Append(" ")
                sql.Append(_sessao.TraduzPalavra("às", False, False))
                sql.Append(" ")
                sql.Append(hora)
            End If

            Return sql.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
End Class
