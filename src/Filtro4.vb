Imports Galnelia.DBA

Public Class Filtro4

    ''' <summary>
    ''' Session given to the constructor. It supplies the user ID for the restriction and delete
    ''' checks and is passed to Cria_Database and GeraLog.
    ''' </summary>
    Private minhaSESSAO As Sessao

    ''' <summary>
    ''' One row of table filtro4. The two process IDs use 0 for NULL: any value of 0 or less is
    ''' written as NULL, and LoadData reads NULL back as 0.
    ''' </summary>
    Public Structure stuFILTRO4
        Dim ID As Integer
        Dim Descricao As String
        Dim ProcessoLiberadoID As Integer
        Dim ProcessoNegadoID As Integer
    End Structure

    ''' <summary>
    ''' Result of ExcluirFiltro4. OK has Byte value 0.
    ''' </summary>
    Public Enum ResultadoExclusaoFiltro4 As Byte
        OK
        RegistrosEmPessoas
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum

    ''' <summary>
    ''' Result of IncluirFiltro4 and AlterarFiltro4. Checa_Dados covers the empty, invalid-character
    ''' and missing-user cases, and the write methods report duplicates and missing rows.
    ''' </summary>
    Public Enum ResultadoGravacaoFiltro4 As Byte
        OK
        DescricaoVazia
        DescricaoJaExistente
        DescricaoCaracsInvalidos
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum

    Public Sub New(ByRef SessaoAtual As Sessao)
        minhaSESSAO = SessaoAtual
    End Sub

    ''' <summary>
    ''' Steps run in this order: restriction check, Checa_Dados, duplicate descricao, insert, log.
    ''' The ByVal copy is the one Checa_Dados trims, so the trimmed text is used for the duplicate
    ''' check and stored. Example: "  Visitantes" is saved as "Visitantes".
    ''' </summary>
    Function IncluirFiltro4(ByVal DadosFiltro4 As stuFILTRO4) As ResultadoGravacaoFiltro4
        Try
            Dim xCADRESTRICOES As New RestricoesCadastros(minhaSESSAO)
            ' When VerificaRestricaoCadastro returns True, the method returns OK without
            ' validating, inserting or logging.
            If xCADRESTRICOES.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Filtro4, RestricoesCadastros.TiposAcao.Incluir) = True Then Return ResultadoGravacaoFiltro4.OK

            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)
            Dim lrDadosOk As ResultadoGravacaoFiltro4
            lrDadosOk = Checa_Dados(DadosFiltro4, xDB)
            If Not lrDadosOk = ResultadoGravacaoFiltro4.OK Then Return lrDadosOk
            ' A row with the same trimmed descricao sets DescricaoJaExistente and skips the insert
            ' entirely.
            If xDB.TemRegistros("SELECT ID FROM filtro4 WHERE descricao = '" & DadosFiltro4.Descricao & "'") Then
                lrDadosOk = ResultadoGravacaoFiltro4.DescricaoJaExistente
            Else
                ' Insere_Campo calls must come between Inicia_Insert and Atualiza, which builds
                ' and runs the statement.
                xDB.Inicia_Insert("filtro4")
                xDB.Insere_Campo("descricao", DadosFiltro4.Descricao, TiposCampos.Texto)
                ' A value of 0 or below stores NULL. Example: ProcessoNegadoID = -1 writes NULL
                ' and later loads back as 0.
                If DadosFiltro4.ProcessoLiberadoID > 0 Then
                    xDB.Insere_Campo("processo_id_liberado", DadosFiltro4.ProcessoLiberadoID, TiposCampos.Numero)
                Else
                    xDB.Insere_Campo("processo_id_liberado", Nothing, TiposCampos.Numero)
                End If
                If DadosFiltro4.ProcessoNegadoID > 0 Then
                    xDB.Insere_Campo("processo_id_negado", DadosFiltro4.ProcessoNegadoID, TiposCampos.Numero)
                Else
                    xDB.Insere_Campo("processo_id_negado", Nothing, TiposCampos.Numero)
                End If
                xDB.Atualiza()
                lrDadosOk = ResultadoGravacaoFiltro4.OK
                ' The new row's ID is found again through RetornaID by descricao, which was
                ' confirmed unique just before the insert.
                GeraLog(minhaSESSAO, 98, "ID " & RetornaID(DadosFiltro4.Descricao))
            End If
            Return lrDadosOk
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Each check runs only while lrDadosOk is still OK, so the first failure wins: first
    ''' validation, then existence of Filtro4ID, then a descricao duplicate among the other rows.
    ''' </summary>
    Function AlterarFiltro4(ByVal Filtro4ID As Integer, ByVal DadosFiltro4 As stuFILTRO4) As ResultadoGravacaoFiltro4
        Try
            Dim xCADRESTRICOES As New RestricoesCadastros(minhaSESSAO)
            If xCADRESTRICOES.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Filtro4, RestricoesCadastros.TiposAcao.Alterar) = True Then Return ResultadoGravacaoFiltro4.OK

            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)
            Dim lrDadosOk As ResultadoGravacaoFiltro4
            lrDadosOk = Checa_Dados(DadosFiltro4, xDB)
            If Not lrDadosOk = ResultadoGravacaoFiltro4.OK Then Return lrDadosOk
            If Not xDB.TemRegistros("SELECT ID FROM filtro4 WHERE ID = " & Filtro4ID) Then lrDadosOk = ResultadoGravacaoFiltro4.RegistroNaoEncontrado
            If lrDadosOk = ResultadoGravacaoFiltro4.OK Then
                ' Leaving out ID = Filtro4ID lets a record be saved again with its own descricao
                ' without being reported as a duplicate.
                If xDB.TemRegistros("SELECT ID FROM filtro4 WHERE ID <> " & Filtro4ID & " AND descricao = '" & DadosFiltro4.Descricao & "'") Then lrDadosOk = ResultadoGravacaoFiltro4.DescricaoJaExistente
            End If
            If lrDadosOk = ResultadoGravacaoFiltro4.OK Then
                ' Both process columns are always rewritten. Passing 0 clears a stored process ID
                ' to NULL.
                xDB.Inicia_Update("filtro4")
                xDB.Insere_Campo("descricao", DadosFiltro4.Descricao, TiposCampos.Texto)
                If DadosFiltro4.ProcessoLiberadoID > 0 Then
                    xDB.Insere_Campo("processo_id_liberado", DadosFiltro4.ProcessoLiberadoID, TiposCampos.Numero)
                Else
                    xDB.Insere_Campo("processo_id_liberado", Nothing, TiposCampos.Numero)
                End If
                If DadosFiltro4.ProcessoNegadoID > 0 Then
                    xDB.Insere_Campo("processo_id_negado", DadosFiltro4.ProcessoNegadoID, TiposCampos.Numero)
                Else
                    xDB.Insere_Campo("processo_id_negado", Nothing, TiposCampos.Numero)
                End If
                ' Restricts the update to the row checked above.
                xDB.Insere_Where("id", Filtro4ID, TiposCampos.Numero)
                xDB.Atualiza()
                GeraLog(minhaSESSAO, 99, "ID " & Filtro4ID)
                lrDadosOk = ResultadoGravacaoFiltro4.OK
            End If
            Return lrDadosOk
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The user check comes before the Try, so a missing user returns UsuarioNaoEncontrado before
    ''' any restriction lookup or connection.
    ''' </summary>
    Function ExcluirFiltro4(ByVal Filtro4ID As Integer) As ResultadoExclusaoFiltro4
        If minhaSESSAO.DadosUsuario.ID = 0 Then Return ResultadoExclusaoFiltro4.UsuarioNaoEncontrado

        Try
            Dim xCADRESTRICOES As New RestricoesCadastros(minhaSESSAO)
            If xCADRESTRICOES.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Filtro4, RestricoesCadastros.TiposAcao.Excluir) = True Then Return ResultadoExclusaoFiltro4.OK

            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)
            ' A row in pessoas with filtro4_id equal to this id stops the deletion with
            ' RegistrosEmPessoas.
            If xDB.TemRegistros("select id from pessoas where filtro4_id = " & Filtro4ID) Then Return ResultadoExclusaoFiltro4.RegistrosEmPessoas
            xDB.Inicia_Delete("filtro4")
            xDB.Insere_Where("id", Filtro4ID, TiposCampos.Numero)
            ' The affected-row count from Atualiza tells whether the id existed. 0 gives
            ' RegistroNaoEncontrado and no log entry.
            Dim xQuantosRegs As Integer = xDB.Atualiza()
            If xQuantosRegs = 0 Then Return ResultadoExclusaoFiltro4.RegistroNaoEncontrado
            GeraLog(minhaSESSAO, 100, "ID " & Filtro4ID)
            Return ResultadoExclusaoFiltro4.OK
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns False without querying when AntiSQLIn flags the text. Otherwise it fills the ByRef
    ''' structure from the first matching row, and on no match the structure is left untouched.
    ''' </summary>
    Function LocalizarFiltro4(ByVal Descricao As String, ByRef DadosFiltro4 As stuFILTRO4) As Boolean
        Try
            Dim xTabela As DataTable
            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)
            If xDB.AntiSQLIn(Descricao) = True Then Return False
            xTabela = xDB.RetornaTabela("SELECT * FROM filtro4 WHERE descricao = '" & Descricao & "'")
            If Not xTabela.Rows.Count = 0 Then
                LoadData(xTabela, DadosFiltro4)
                LocalizarFiltro4 = True
                xTabela.Dispose()
            Else
                LocalizarFiltro4 = False
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' 0 stands for both flagged text and no matching row.
    ''' </summary>
    Function RetornaID(ByVal Descricao As String) As Integer
        Try
            Dim xID As Integer = 0
            Dim xTabela As DataTable
            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)
            If xDB.AntiSQLIn(Descricao) = True Then Return 0
            xTabela = xDB.RetornaTabela("SELECT ID FROM filtro4 WHERE descricao = '" & Descricao & "'")
            If Not xTabela.Rows.Count = 0 Then xID = CInt(xTabela.Rows(0)(0))
            xTabela.Dispose()
            Return xID
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' An empty string means no row has this id.
    ''' </summary>
    Function RetornaDescricao(ByVal Filtro4ID As Integer) As String
        Try
            Dim xDescricao As String = ""
            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)
            Dim xTabela As DataTable = xDB.RetornaTabela("SELECT Descricao FROM filtro4 WHERE id = " & Filtro4ID)
            If Not xTabela.Rows.Count = 0 Then
                ' Assigns the Object cell to a String by implicit conversion, which compiles only
                ' with Option Strict Off.
                xDescricao = xTabela.Rows(0)(0)
            End If
            xTabela.Dispose()
            Return xDescricao
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Looks up by primary key and otherwise behaves like the descricao overload.
    ''' </summary>
    Function LocalizarFiltro4(ByVal Filtro4ID As Integer, ByRef DadosFiltro4 As stuFILTRO4) As Boolean
        Try
            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)
            Dim xTabela As DataTable = xDB.RetornaTabela("SELECT * FROM filtro4 WHERE ID = " & Filtro4ID)
            If Not xTabela.Rows.Count = 0 Then
                LoadData(xTabela, DadosFiltro4)
                LocalizarFiltro4 = True
                xTabela.Dispose()
            Else
                LocalizarFiltro4 = False
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Uses row 0 only, and both callers ensure it exists. NULL process IDs are mapped to 0, the
    ''' same sentinel the write methods turn back into NULL.
    ''' </summary>
    Private Sub LoadData(ByRef xDT As DataTable, ByRef Data As stuFILTRO4)
        With xDT
            Data.ID = CType(.Rows(0)("id"), Integer)
            Data.Descricao = .Rows(0)("descricao")
            If .Rows(0)("processo_id_liberado") Is DBNull.Value Then
                Data.ProcessoLiberadoID = 0
            Else
                Data.ProcessoLiberadoID = CType(.Rows(0)("processo_id_liberado"), Integer)
            End If
            If .Rows(0)("processo_id_negado") Is DBNull.Value Then
                Data.ProcessoNegadoID = 0
            Else
                Data.ProcessoNegadoID = CType(.Rows(0)("processo_id_negado"), Integer)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Trims the caller's Descricao through ByRef before checking it, so whitespace-only text
    ''' counts as empty. The checks run in this order: empty, invalid characters, user ID 0. The
    ''' first failure is returned.
    ''' </summary>
    Private Function Checa_Dados(ByRef DadosFiltro4 As stuFILTRO4, ByRef xDB As IDBConnection) As ResultadoGravacaoFiltro4
        If Not String.IsNullOrEmpty(DadosFiltro4.Descricao) Then DadosFiltro4.Descricao = DadosFiltro4.Descricao.Trim()
        If String.IsNullOrEmpty(DadosFiltro4.Descricao) Then Return ResultadoGravacaoFiltro4.DescricaoVazia
        If xDB.AntiSQLIn(DadosFiltro4.Descricao) Then Return ResultadoGravacaoFiltro4.DescricaoCaracsInvalidos
        If minhaSESSAO.DadosUsuario.ID = 0 Then Return ResultadoGravacaoFiltro4.UsuarioNaoEncontrado
        Return ResultadoGravacaoFiltro4.OK
    End Function

End Class
