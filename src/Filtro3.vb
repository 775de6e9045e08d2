Imports Galnelia.DBA

Public Class Filtro3

    ''' <summary>
    ''' Session given to the constructor. Every method reads the current user ID from it or passes
    ''' it on to Cria_Database, RestricoesCadastros and GeraLog.
    ''' </summary>
    Private minhaSESSAO As Sessao

    ''' <summary>
    ''' One row of table filtro3. ProcessoLiberadoID and ProcessoNegadoID use 0 for a NULL column in
    ''' both directions: writes store NULL for any value of 0 or less, and LoadData turns NULL back
    ''' into 0. Codigo is read and written only while ESPECIAL_SMARTPOINT_BRITANITE is True.
    ''' </summary>
    Public Structure stuFILTRO3
        Dim ID As Integer
        Dim Descricao As String
        Dim ProcessoLiberadoID As Integer
        Dim ProcessoNegadoID As Integer
        Dim Codigo As String
    End Structure

    ''' <summary>
    ''' Returned by ExcluirFiltro3. OK is the first member, so its underlying Byte value is 0.
    ''' </summary>
    Public Enum ResultadoExclusaoFiltro3 As Byte
        OK
        RegistrosEmPessoas
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum

    ''' <summary>
    ''' Returned by IncluirFiltro3 and AlterarFiltro3. Checa_Dados produces DescricaoVazia,
    ''' DescricaoCaracsInvalidos, UsuarioNaoEncontrado and CodigoCaracsInvalidos, and the write
    ''' methods produce the rest.
    ''' </summary>
    Public Enum ResultadoGravacaoFiltro3 As Byte
        OK
        DescricaoVazia
        DescricaoJaExistente
        DescricaoCaracsInvalidos
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
        CodigoJaExistente
        CodigoCaracsInvalidos
    End Enum

    Public Sub New(ByRef SessaoAtual As Sessao)
        minhaSESSAO = SessaoAtual
    End Sub

    ''' <summary>
    ''' Steps run in this order: restriction check, Checa_Dados, duplicate descricao, duplicate
    ''' codigo, insert, log. The structure arrives ByVal, so the trim that Checa_Dados does through
    ''' ByRef changes only this local copy, and the duplicate query and the insert both use that
    ''' copy. Example: " Portaria " is checked and stored as "Portaria".
    ''' </summary>
    Function IncluirFiltro3(ByVal DadosFiltro3 As stuFILTRO3) As ResultadoGravacaoFiltro3
        Try
            Dim xCADRESTRICOES As New RestricoesCadastros(minhaSESSAO)
            ' A True result from VerificaRestricaoCadastro returns OK at once, before validation
            ' and before any connection is made, so no row is inserted and no log is written.
            If xCADRESTRICOES.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Filtro3, RestricoesCadastros.TiposAcao.Incluir) = True Then Return ResultadoGravacaoFiltro3.OK

            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)
            Dim lrDadosOk As ResultadoGravacaoFiltro3
            lrDadosOk = Checa_Dados(DadosFiltro3, xDB)
            If Not lrDadosOk = ResultadoGravacaoFiltro3.OK Then Return lrDadosOk
            ' Uniqueness of descricao is enforced here, not in Checa_Dados. A match sets
            ' DescricaoJaExistente and skips the whole insert branch.
            If xDB.TemRegistros("SELECT ID FROM filtro3 WHERE descricao = '" & DadosFiltro3.Descricao & "'") Then
                lrDadosOk = ResultadoGravacaoFiltro3.DescricaoJaExistente
            Else
                If ESPECIAL_SMARTPOINT_BRITANITE = True Then
                    ' An empty or Nothing codigo skips the duplicate check, so any number of rows
                    ' can hold a NULL codigo.
                    If Not String.IsNullOrEmpty(DadosFiltro3.Codigo) Then
                        If xDB.TemRegistros("SELECT codigo FROM filtro3 WHERE codigo = '" & DadosFiltro3.Codigo & "'") Then
                            lrDadosOk = ResultadoGravacaoFiltro3.CodigoJaExistente
                            Return lrDadosOk
                        End If
                    End If
                End If

                ' Inicia_Insert opens a statement that the following Insere_Campo calls fill in
                ' and Atualiza executes, so every field must be added between those two calls.
                xDB.Inicia_Insert("filtro3")
                xDB.Insere_Campo("descricao", DadosFiltro3.Descricao, TiposCampos.Texto)
                ' IDs of 0 or below are stored as NULL. Example: ProcessoLiberadoID = 0 writes
                ' NULL, and LoadData later reads it back as 0.
                If DadosFiltro3.ProcessoLiberadoID > 0 Then
                    xDB.Insere_Campo("processo_id_liberado", DadosFiltro3.ProcessoLiberadoID, TiposCampos.Numero)
                Else
                    xDB.Insere_Campo("processo_id_liberado", Nothing, TiposCampos.Numero)
                End If
                If DadosFiltro3.ProcessoNegadoID > 0 Then
                    xDB.Insere_Campo("processo_id_negado", DadosFiltro3.ProcessoNegadoID, TiposCampos.Numero)
                Else
                    xDB.Insere_Campo("processo_id_negado", Nothing, TiposCampos.Numero)
                End If

                ' An empty Codigo is written as NULL, which matches the duplicate check above that
                ' ignores empty codes.
                If ESPECIAL_SMARTPOINT_BRITANITE = True Then
                    If String.IsNullOrEmpty(DadosFiltro3.Codigo) Then
                        xDB.Insere_Campo("codigo", Nothing, TiposCampos.Texto)
                    Else
                        xDB.Insere_Campo("codigo", DadosFiltro3.Codigo, TiposCampos.Texto)
                    End If
                End If

                xDB.Atualiza()
                lrDadosOk = ResultadoGravacaoFiltro3.OK
                ' The new ID is not taken from the insert. RetornaID looks it up again by the
                ' trimmed descricao, which the duplicate check has just shown to be unique.
                GeraLog(minhaSESSAO, 95, "ID " & RetornaID(DadosFiltro3.Descricao))
            End If
            Return lrDadosOk
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Each later check runs only while lrDadosOk is still OK, so the first failure decides the
    ''' result. The order is: the row with Filtro3ID must exist, then descricao must be unused by
    ''' other rows, then codigo must be unused by other rows.
    ''' </summary>
    Function AlterarFiltro3(ByVal Filtro3ID As Integer, ByVal DadosFiltro3 As stuFILTRO3) As ResultadoGravacaoFiltro3
        Try
            Dim xCADRESTRICOES As New RestricoesCadastros(minhaSESSAO)
            If xCADRESTRICOES.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Filtro3, RestricoesCadastros.TiposAcao.Alterar) = True Then Return ResultadoGravacaoFiltro3.OK

            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)
            Dim lrDadosOk As ResultadoGravacaoFiltro3
            lrDadosOk = Checa_Dados(DadosFiltro3, xDB)
            If Not lrDadosOk = ResultadoGravacaoFiltro3.OK Then Return lrDadosOk
            If Not xDB.TemRegistros("SELECT ID FROM filtro3 WHERE ID = " & Filtro3ID) Then lrDadosOk = ResultadoGravacaoFiltro3.RegistroNaoEncontrado
            If lrDadosOk = ResultadoGravacaoFiltro3.OK Then
                ' ID <> Filtro3ID leaves out the row being edited, so saving a record with its own
                ' unchanged descricao is not reported as a duplicate.
                If xDB.TemRegistros("SELECT ID FROM filtro3 WHERE ID <> " & Filtro3ID & " AND descricao = '" & DadosFiltro3.Descricao & "'") Then lrDadosOk = ResultadoGravacaoFiltro3.DescricaoJaExistente
            End If
            If ESPECIAL_SMARTPOINT_BRITANITE And lrDadosOk = ResultadoGravacaoFiltro3.OK Then
                ' The edited row is left out here the same way as in the descricao check.
                If xDB.TemRegistros("SELECT ID FROM filtro3 WHERE ID <> " & Filtro3ID & " AND codigo = '" & DadosFiltro3.Codigo & "'") Then lrDadosOk = ResultadoGravacaoFiltro3.CodigoJaExistente
            End If
            If lrDadosOk = ResultadoGravacaoFiltro3.OK Then
                ' Every column is rewritten, not only the changed ones. A caller that leaves
                ' ProcessoNegadoID at 0 clears the stored value to NULL.
                xDB.Inicia_Update("filtro3")
                xDB.Insere_Campo("descricao", DadosFiltro3.Descricao, TiposCampos.Texto)
                If DadosFiltro3.ProcessoLiberadoID > 0 Then
                    xDB.Insere_Campo("processo_id_liberado", DadosFiltro3.ProcessoLiberadoID, TiposCampos.Numero)
                Else
                    xDB.Insere_Campo("processo_id_liberado", Nothing, TiposCampos.Numero)
                End If
                If DadosFiltro3.ProcessoNegadoID > 0 Then
                    xDB.Insere_Campo("processo_id_negado", DadosFiltro3.ProcessoNegadoID, TiposCampos.Numero)
                Else
                    xDB.Insere_Campo("processo_id_negado", Nothing, TiposCampos.Numero)
                End If

                If ESPECIAL_SMARTPOINT_BRITANITE = True Then
                    If String.IsNullOrEmpty(DadosFiltro3.Codigo) Then
                        xDB.Insere_Campo("codigo", Nothing, TiposCampos.Texto)
                    Else
                        xDB.Insere_Campo("codigo", DadosFiltro3.Codigo, TiposCampos.Texto)
                    End If
                End If

                ' The WHERE on id limits the update to the single row whose existence was
                ' confirmed above.
                xDB.Insere_Where("id", Filtro3ID, TiposCampos.Numero)
                xDB.Atualiza()
                GeraLog(minhaSESSAO, 96, "ID " & Filtro3ID)
                lrDadosOk = ResultadoGravacaoFiltro3.OK
            End If
            Return lrDadosOk
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The session user is checked before the Try, so UsuarioNaoEncontrado comes back without
    ''' building RestricoesCadastros or opening a connection.
    ''' </summary>
    Function ExcluirFiltro3(ByVal Filtro3ID As Integer) As ResultadoExclusaoFiltro3
        If minhaSESSAO.DadosUsuario.ID = 0 Then Return ResultadoExclusaoFiltro3.UsuarioNaoEncontrado

        Try
            Dim xCADRESTRICOES As New RestricoesCadastros(minhaSESSAO)
            If xCADRESTRICOES.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Filtro3, RestricoesCadastros.TiposAcao.Excluir) = True Then Return ResultadoExclusaoFiltro3.OK

            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)
            ' Any row in pessoas that refers to this id through filtro3_id blocks the deletion.
            ' Nothing is deleted and RegistrosEmPessoas is returned.
            If xDB.TemRegistros("select id from pessoas where filtro3_id = " & Filtro3ID) Then Return ResultadoExclusaoFiltro3.RegistrosEmPessoas
            xDB.Inicia_Delete("filtro3")
            xDB.Insere_Where("id", Filtro3ID, TiposCampos.Numero)
            ' Atualiza returns the number of affected rows. 0 means no row had this id, which is
            ' reported as RegistroNaoEncontrado, and no log is written.
            Dim xQuantosRegs As Integer = xDB.Atualiza()
            If xQuantosRegs = 0 Then Return ResultadoExclusaoFiltro3.RegistroNaoEncontrado
            GeraLog(minhaSESSAO, 97, "ID " & Filtro3ID)
            Return ResultadoExclusaoFiltro3.OK
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Text that AntiSQLIn flags returns False without running a query. On a match, LoadData fills
    ''' the ByRef structure from the first row. On False, the structure is left as the caller passed
    ''' it.
    ''' </summary>
    Function LocalizarFiltro3(ByVal Descricao As String, ByRef DadosFiltro3 As stuFILTRO3) As Boolean
        Try
            Dim xTabela As DataTable
            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)
            If xDB.AntiSQLIn(Descricao) = True Then Return False
            xTabela = xDB.RetornaTabela("SELECT * FROM filtro3 WHERE descricao = '" & Descricao & "'")
            If Not xTabela.Rows.Count = 0 Then
                LoadData(xTabela, DadosFiltro3)
                LocalizarFiltro3 = True
                xTabela.Dispose()
            Else
                LocalizarFiltro3 = False
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 both for flagged text and for no match, so callers cannot tell those two cases
    ''' apart.
    ''' </summary>
    Function RetornaID(ByVal Descricao As String) As Integer
        Try
            Dim xID As Integer = 0
            Dim xTabela As DataTable
            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)
            If xDB.AntiSQLIn(Descricao) = True Then Return 0
            xTabela = xDB.RetornaTabela("SELECT ID FROM filtro3 WHERE descricao = '" & Descricao & "'")
            If Not xTabela.Rows.Count = 0 Then xID = CInt(xTabela.Rows(0)(0))
            xTabela.Dispose()
            Return xID
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty string when no row has this id.
    ''' </summary>
    Function RetornaDescricao(ByVal Filtro3ID As Integer) As String
        Try
            Dim xDescricao As String = ""
            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)
            Dim xTabela As DataTable = xDB.RetornaTabela("SELECT Descricao FROM filtro3 WHERE id = " & Filtro3ID)
            If Not xTabela.Rows.Count = 0 Then
                ' The cell is an Object assigned straight to a String. That implicit conversion
                ' compiles only with Option Strict Off.
                xDescricao = xTabela.Rows(0)(0)
            End If
            xTabela.Dispose()
            Return xDescricao
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same contract as the descricao overload, but it searches by primary key.
    ''' </summary>
    Function LocalizarFiltro3(ByVal Filtro3ID As Integer, ByRef DadosFiltro3 As stuFILTRO3) As Boolean
        Try
            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)
            Dim xTabela As DataTable = xDB.RetornaTabela("SELECT * FROM filtro3 WHERE ID = " & Filtro3ID)
            If Not xTabela.Rows.Count = 0 Then
                LoadData(xTabela, DadosFiltro3)
                LocalizarFiltro3 = True
                xTabela.Dispose()
            Else
                LocalizarFiltro3 = False
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads only row 0, and both callers check Rows.Count before calling. NULL process columns
    ''' become 0. With the flag on, a NULL codigo becomes String.Empty, so callers see "" rather
    ''' than Nothing. With the flag off, Codigo keeps whatever the caller's structure already held.
    ''' </summary>
    Private Sub LoadData(ByRef xDT As DataTable, ByRef Data As stuFILTRO3)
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

            If ESPECIAL_SMARTPOINT_BRITANITE = True Then
                If (.Rows(0)("codigo") Is DBNull.Value) Then
                    Data.Codigo = String.Empty
                Else
                    Data.Codigo = CType(.Rows(0)("codigo"), String)
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Trims Descricao in the caller's structure through ByRef before testing it, so "   " becomes
    ''' "" and yields DescricaoVazia. The checks run in this order: empty descricao, descricao
    ''' characters, user ID 0, then codigo characters when the flag is on. The first failure is
    ''' returned.
    ''' </summary>
    Private Function Checa_Dados(ByRef DadosFiltro3 As stuFILTRO3, ByRef xDB As IDBConnection) As ResultadoGravacaoFiltro3
        If Not String.IsNullOrEmpty(DadosFiltro3.Descricao) Then DadosFiltro3.Descricao = DadosFiltro3.Descricao.Trim()
        If String.IsNullOrEmpty(DadosFiltro3.Descricao) Then Return ResultadoGravacaoFiltro3.DescricaoVazia
        If xDB.AntiSQLIn(DadosFiltro3.Descricao) Then Return ResultadoGravacaoFiltro3.DescricaoCaracsInvalidos
        If minhaSESSAO.DadosUsuario.ID = 0 Then Return ResultadoGravacaoFiltro3.UsuarioNaoEncontrado
        If ESPECIAL_SMARTPOINT_BRITANITE = True Then
            If xDB.AntiSQLIn(DadosFiltro3.Codigo) Then Return ResultadoGravacaoFiltro3.CodigoCaracsInvalidos
        End If
        Return ResultadoGravacaoFiltro3.OK
    End Function

End Class
