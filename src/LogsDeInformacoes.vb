''' <summary>
''' Trata ações do banco de logs
''' </summary>
Public Class LogsDeInformacoes

    Private minhaSESSAO As Comum.Sessao

    Public Sub New(ByRef SessaoAtual As Comum.Sessao)
        minhaSESSAO = SessaoAtual
    End Sub




    ''' <summary>
    ''' Apaga logs de forma irreversivel; somente administradores podem apagar.
    ''' </summary>
    ''' <param name="DataLimite">Excluir a partir da Data informanda para a trás</param>
    Public Function ExcluirLogs(ByVal DataLimite As Date, Optional ByVal UsuarioID As Integer = 0) As Boolean
        Try
            Dim SQLOBJ As DBA.IDBConnection = modPUBLICO.Cria_Database(minhaSESSAO)
            Dim LINHAS As Integer
            ' The method returns False without deleting anything when no user is identified (ID 0)
            ' or the user is not an administrator.
            If minhaSESSAO.DadosUsuario.ID = 0 Then Return False
            If minhaSESSAO.DadosUsuario.Administrador = False Then Return False
            SQLOBJ.Inicia_Delete("logs")
            ' Deletes rows with data_hora at or before DataLimite. UsuarioID 0 covers all users;
            ' any other value restricts the delete to that user.
            SQLOBJ.Insere_Where("data_hora", DataLimite, DBA.TiposCampos.Data, "<=")
            If UsuarioID <> 0 Then
                SQLOBJ.Insere_Where("usuario_id", UsuarioID, DBA.TiposCampos.Inteiro, "=")
            End If
            LINHAS = SQLOBJ.Atualiza
            ' False is also returned when no rows matched, so a caller cannot tell a refusal from
            ' an empty result.
            If LINHAS = 0 Then Return False
            Return True
        Catch ex As Exception

            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns log rows joined with user names and action descriptions. Rows are optionally
    ''' filtered by user and date range, ordered by Ordenacao, limited to MaximoRegistros, and have
    ''' their descriptions translated.
    ''' </summary>
    Public Function RetornaTabelaLogs(Optional ByVal UsuarioID As Integer = 0, _
                                      Optional ByVal Ordenacao As String = "Nome, Data_Hora DESC", _
                                      Optional ByVal MaximoRegistros As Integer = 100, _
                                      Optional ByVal DataHoraInicio As Date = #12:00:00 AM#, _
                                      Optional ByVal DataHoraFim As Date = #12:00:00 AM#) As DataTable
        Try
            Dim query As New System.Text.StringBuilder
            Dim SQLOBJ As DBA.IDBConnection = modPUBLICO.Cria_Database(minhaSESSAO)
            Dim DataTable As DataTable

            ' Ordenacao is concatenated straight into the SQL. Any value with characters other
            ' than letters, digits, underscore, comma, period or space is replaced by the default
            ' ordering.
            If Ordenacao IsNot Nothing AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(Ordenacao, "^[A-Za-z0-9_., ]*$") Then
                Ordenacao = "Nome, Data_Hora DESC"
            End If

            query.Append("select nome, descricao, obs, data_hora ")
            query.Append("from usuarios, logs, logs_acoes ")
            query.Append("where acao_id = logs_acoes.id and usuario_id = usuarios.id ")
            If UsuarioID <> 0 Then
                query.Append("AND usuario_id = ")
                query.Append(UsuarioID)
            End If
            ' The date range applies only when both bounds differ from the midnight default. If
            ' either bound is left at the default, the range is dropped, and between includes both
            ' ends.
            If DataHoraInicio <> #12:00:00 AM# And DataHoraFim <> #12:00:00 AM# Then
                query.Append(" AND (data_hora between ")
                query.Append(SQLOBJ.DataSQL(DataHoraInicio))
                query.Append(" AND ")
                query.Append(SQLOBJ.DataSQL(DataHoraFim))
                query.Append(")")
            End If
            query.Append(" ORDER BY ")
            query.Append(Ordenacao)

            DataTable = SQLOBJ.RetornaTabela(query.ToString(), MaximoRegistros)

            TraduzirDescricaoLogs(DataTable)

            Return DataTable
        Catch ex As Exception

            Throw
        End Try
    End Function

    ''' <summary>
    ''' The description column is made writable, and each value is then replaced by the session's
    ''' translation of it.
    ''' </summary>
    Private Sub TraduzirDescricaoLogs(ByRef dataTable As DataTable)
        dataTable.Columns("descricao").ReadOnly = False
        For Each row As DataRow In dataTable.Rows
            row("descricao") = minhaSESSAO.TraduzPalavra(row("descricao").ToString, False, False)
        Next
    End Sub

End Class
