' Manages user groups: creating, renaming and deleting group rows, finding groups by name or ID,
' and keeping each group's five restriction lists (companies, classifications, equipment,
' schedules, levels) in their own grupos_restricoes_* tables. Each method opens its own connection
' through Cria_Database with the stored session, so no connection or transaction is shared between
' calls. Insert, update and delete first ask RestricoesCadastros about the current user, then
' validate through Checa_Dados, check for duplicates or related users, write, and log through
' GeraLog. AlterarUsuarios pushes a group's flags onto every user in it and then calls
' AtualizarRestricoesUsuarios. That method turns each restriction list built by the
' RetornaRestricoes* methods back into single IDs for the Usuarios class.
Imports System.Text
Imports Galnelia.DBA

Public Class Grupos
    ''' <summary>
    ''' Session from the constructor; it supplies the database for Cria_Database, the user ID used
    ''' for the permission check and audit columns, and the context passed to GeraLog.
    ''' </summary>
    Private minhaSESSAO As Sessao

    Sub New(ByRef SessaoAtual As Sessao)
        minhaSESSAO = SessaoAtual
    End Sub

    ''' <summary>
    ''' Row of the grupos table; ID and ControleReg are filled only by LoadData, while insert and
    ''' update ignore them and write the session user and Now instead.
    ''' </summary>
    Public Structure stuGRUPOS
        Public ID As Integer
        Public Nome As String
        Public Administrador As Boolean
        Public ControleReg As ControleDeRegistro
        Public BloquearEstadoPessoas As Boolean
        Public BloquearPrincipal As Boolean
    End Structure

    ''' <summary>
    ''' Restriction categories, in the same five kinds as the grupos_restricoes_* tables handled
    ''' below.
    ''' </summary>
    Public Enum TipoRestricao As Byte
        Empresas = 1
        Classificacoes = 2
        Equipamentos = 3
        Horarios = 4
        Niveis = 5
    End Enum

    ''' <summary>
    ''' Outcome of IncluirGrupo and AlterarGrupo; the first three values come from validation and
    ''' the duplicate check, and RegistroNaoEncontrado only from AlterarGrupo.
    ''' </summary>
    Public Enum ResultadoGravacaoGrupo As Byte
        OK = 0
        NomeVazio = 1
        NomeJaExistente = 2
        NomeCaracsInvalidos = 3
        RegistroNaoEncontrado = 4
    End Enum

    ''' <summary>
    ''' Outcome of ExcluirGrupo, which returns OK, GrupoNaoEncontrado for ID 0, UsuariosRelacionados
    ''' when a user still points at the group, or RegistroNaoEncontrado when the delete touches no
    ''' row.
    ''' </summary>
    Public Enum ResultadoExclusaoGrupo As Byte
        OK = 0
        RegistrosRelacionados = 1
        RegistrosEmConfigAutoAtendimento = 2
        RegistroNaoEncontrado = 3
        GrupoNaoEncontrado = 4
        UsuariosRelacionados = 5
    End Enum

    ''' <summary>
    ''' Validates the name, rejects case-insensitive duplicates, inserts the row with creation audit
    ''' fields and logs event 155 with the new ID.
    ''' </summary>
    Public Function IncluirGrupo(ByVal DadosGrupo As stuGRUPOS) As ResultadoGravacaoGrupo
        Try
            Dim VerifRestricoes As New RestricoesCadastros(minhaSESSAO)
            ' When VerificaRestricaoCadastro returns True, the method returns OK at once, without
            ' validating, writing or logging anything.
            If VerifRestricoes.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Grupos, RestricoesCadastros.TiposAcao.Incluir) = True Then
                Return ResultadoGravacaoGrupo.OK
            End If

            Dim dbComando As IDBConnection = Cria_Database(minhaSESSAO)

            ' Checa_Dados trims the name in this local copy of the structure (it was passed
            ' ByVal), so the trimmed name is what is checked for duplicates and inserted, while
            ' the caller's copy is unchanged.
            Dim RetornoFuncao As ResultadoGravacaoGrupo = Checa_Dados(DadosGrupo, dbComando)
            If RetornoFuncao <> ResultadoGravacaoGrupo.OK Then Return RetornoFuncao

            ' Both sides are upper-cased, so "Caixa" clashes with an existing "CAIXA"; single
            ' quotes are doubled so a name such as O'Brien stays inside the SQL literal.
            If dbComando.TemRegistros("SELECT ID FROM grupos WHERE ucase(nome) = '" + DadosGrupo.Nome.ToUpper.Replace("'", "''") + "'", 0) = True Then
                RetornoFuncao = ResultadoGravacaoGrupo.NomeJaExistente
            Else
                dbComando.Inicia_Insert("grupos")
                dbComando.Insere_Campo("nome", DadosGrupo.Nome, TiposCampos.dbtexto)
                dbComando.Insere_Campo("administrador", DadosGrupo.Administrador, TiposCampos.dbbooleano)
                dbComando.Insere_Campo("bloquear_estado_pessoas", DadosGrupo.BloquearEstadoPessoas, TiposCampos.dbbooleano)
                dbComando.Insere_Campo("bloquear_principal", DadosGrupo.BloquearPrincipal, TiposCampos.dbbooleano)
                dbComando.Insere_Campo("criacao_usu_id", minhaSESSAO.DadosUsuario.ID, TiposCampos.dbinteiro)
                dbComando.Insere_Campo("criacao_data", Now, TiposCampos.dbdata)
                dbComando.Atualiza()

                RetornoFuncao = ResultadoGravacaoGrupo.OK

                ' The insert does not return the new key, so the ID for the log is looked up again
                ' by the trimmed name just written.
                GeraLog(minhaSESSAO, 155, "ID " & RetornaID(DadosGrupo.Nome))
            End If

            Return RetornoFuncao
        Catch f As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same flow as IncluirGrupo, plus an existence check on GrupoID; the update writes the
    ''' alteration audit fields and logs event 156.
    ''' </summary>
    Public Function AlterarGrupo(ByVal GrupoID As Integer, ByVal DadosGrupo As stuGRUPOS) As ResultadoGravacaoGrupo
        Try
            Dim VerifRestricoes As New RestricoesCadastros(minhaSESSAO)
            If VerifRestricoes.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Grupos, RestricoesCadastros.TiposAcao.Alterar) = True Then
                Return ResultadoGravacaoGrupo.OK
            End If

            Dim dbComando As IDBConnection = Cria_Database(minhaSESSAO)

            ' Validation runs before the existence check, so an empty name on a missing ID reports
            ' NomeVazio rather than RegistroNaoEncontrado.
            Dim RetornoFuncao As ResultadoGravacaoGrupo = Checa_Dados(DadosGrupo, dbComando)
            If RetornoFuncao <> ResultadoGravacaoGrupo.OK Then Return RetornoFuncao

            If dbComando.TemRegistros("SELECT ID FROM grupos WHERE ID = " & GrupoID, 0) = False Then
                RetornoFuncao = ResultadoGravacaoGrupo.RegistroNaoEncontrado
            End If

            If RetornoFuncao = ResultadoGravacaoGrupo.OK Then
                ' The group itself is excluded by ID, so renaming group 4 from "Caixa" to "CAIXA"
                ' passes, while taking a name held by any other group returns NomeJaExistente.
                If dbComando.TemRegistros("SELECT ID FROM grupos WHERE ID <> " & GrupoID & " AND ucase(nome) = '" & DadosGrupo.Nome.ToUpper.Replace("'", "''") & "'", 0) = True Then
                    RetornoFuncao = ResultadoGravacaoGrupo.NomeJaExistente
                End If
            End If

            If RetornoFuncao = ResultadoGravacaoGrupo.OK Then
                dbComando.Inicia_Update("grupos")
                dbComando.Insere_Campo("nome", DadosGrupo.Nome, TiposCampos.dbtexto)
                dbComando.Insere_Campo("administrador", DadosGrupo.Administrador, TiposCampos.dbbooleano)
                dbComando.Insere_Campo("bloquear_estado_pessoas", DadosGrupo.BloquearEstadoPessoas, TiposCampos.dbbooleano)
                dbComando.Insere_Campo("bloquear_principal", DadosGrupo.BloquearPrincipal, TiposCampos.dbbooleano)
                dbComando.Insere_Campo("alteracao_usu_id", minhaSESSAO.DadosUsuario.ID, TiposCampos.dbinteiro)
                dbComando.Insere_Campo("alteracao_data", Now, TiposCampos.dbdata)
                ' The WHERE on id limits the update to this single group.
                dbComando.Insere_Where("id", GrupoID, TiposCampos.dbinteiro, "=")
                dbComando.Atualiza()

                GeraLog(minhaSESSAO, 156, "ID " & GrupoID)

                RetornoFuncao = ResultadoGravacaoGrupo.OK
            End If

            Return RetornoFuncao
        Catch f As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Deletes one group after the permission check, refusing while any user row still has this
    ''' grupo_id; logs event 157 on success.
    ''' </summary>
    Public Function ExcluirGrupo(ByVal GrupoID As Integer) As ResultadoExclusaoGrupo
        Try
            Dim VerifRestricoes As New RestricoesCadastros(minhaSESSAO)
            If VerifRestricoes.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Grupos, RestricoesCadastros.TiposAcao.Excluir) = True Then
                Return ResultadoExclusaoGrupo.OK
            End If

            Dim dbComando As IDBConnection = Cria_Database(minhaSESSAO)

            ' ID 0 is rejected before any query; for other IDs the users table is checked first,
            ' so a group with users is never deleted and returns UsuariosRelacionados.
            If GrupoID = 0 Then Return ResultadoExclusaoGrupo.GrupoNaoEncontrado

            '' verificar se existe um usuário cadastrado para o grupo
            If dbComando.TemRegistros("select grupo_id from usuarios where grupo_id = " & GrupoID, 0) = True Then Return ResultadoExclusaoGrupo.UsuariosRelacionados

            dbComando.Inicia_Delete("grupos")
            dbComando.Insere_Where("id", GrupoID, TiposCampos.dbinteiro, "=")
            ' Atualiza's return is the affected-row count, so 0 means no group had this ID.
            Dim RetornoFuncao As Integer = dbComando.Atualiza()

            If RetornoFuncao = 0 Then Return ResultadoExclusaoGrupo.RegistroNaoEncontrado

            GeraLog(minhaSESSAO, 157, "ID " & GrupoID)

            Return ResultadoExclusaoGrupo.OK
        Catch f As Exception
            ' Any exception from the checks or the delete is rethrown to the caller.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Replaces all five restriction lists of one user with the current lists of the group: the
    ''' user's rows are deleted first, then each group entry is inserted again, so a category empty
    ''' in the group leaves the user with none. It always returns True; exceptions from the calls
    ''' propagate.
    ''' </summary>
    Public Function AtualizarRestricoesUsuarios(ByVal GrupoID As Integer, ByVal UsuarioID As Integer) As Boolean
        Dim RestricoesAdicionadas As String
        Dim vEmpresa As String
        Dim vClassificacao As String
        Dim vEquipamento As String
        Dim vHorario As String
        Dim vNivel As String

        Dim objUsuarios As New Usuarios(minhaSESSAO)

        ' deleta as restrições associadas ao usuário
        objUsuarios.ApagaUsuariosEmpresas(UsuarioID)
        ' Deleting before inserting keeps the user from holding entries the group has since lost,
        ' and the copy below does not add duplicates.
        objUsuarios.ApagaUsuariosClassificacoes(UsuarioID)
        objUsuarios.ApagaUsuariosEquipamentos(UsuarioID)
        objUsuarios.ApagaUsuariosHorarios(UsuarioID)
        objUsuarios.ApagaUsuariosNiveis(UsuarioID)

        '' ======= EMPRESAS =======
        '' relaciona as empresas do Grupo
        RestricoesAdicionadas = RetornaRestricoesEmpresas(GrupoID)
        ' An empty string means the group has no companies, and the Substring call below would
        ' fail on it, so this check must stay.
        If String.IsNullOrEmpty(RestricoesAdicionadas) = False Then
            'remove os caracteres ( ) e efetua o Split com a vírgula
            Dim VetorString() As String = RestricoesAdicionadas.Substring(1, RestricoesAdicionadas.Length - 2).Split(",")
            ' The list "(3, 7)" becomes "3, 7" after trimming the parentheses and splits into "3"
            ' and " 7"; each piece after the first keeps the space from the ", " separator and is
            ' passed on as a string.
            For Each vEmpresa In VetorString
                objUsuarios.IncluiUsuariosEmpresas(UsuarioID, vEmpresa)
            Next
        End If

        '' ======= CLASSIFICAÇÔES =======
        RestricoesAdicionadas = RetornaRestricoesClassif(GrupoID)
        If String.IsNullOrEmpty(RestricoesAdicionadas) = False Then
            'remove os caracteres ( ) e efetua o Split com a vírgula
            Dim VetorString() As String = RestricoesAdicionadas.Substring(1, RestricoesAdicionadas.Length - 2).Split(",")
            For Each vClassificacao In VetorString
                objUsuarios.IncluiUsuariosClassificacoes(UsuarioID, vClassificacao)
            Next
        End If

        '' ======= EQUIPAMENTOS =======
        RestricoesAdicionadas = RetornaRestricoesEquipamentos(GrupoID)
        If String.IsNullOrEmpty(RestricoesAdicionadas) = False Then
            'remove os caracteres ( ) e efetua o Split com a vírgula
            Dim VetorString() As String = RestricoesAdicionadas.Substring(1, RestricoesAdicionadas.Length - 2).Split(",")
            For Each vEquipamento In VetorString
                objUsuarios.IncluiUsuariosEquipamentos(UsuarioID, vEquipamento)
            Next
        End If

        '' ======= HORÁRIOS =======
        RestricoesAdicionadas = RetornaRestricoesHorarios(GrupoID)
        If String.IsNullOrEmpty(RestricoesAdicionadas) = False Then
            'remove os caracteres ( ) e efetua o Split com a vírgula
            Dim VetorString() As String = RestricoesAdicionadas.Substring(1, RestricoesAdicionadas.Length - 2).Split(",")
            For Each vHorario In VetorString
                objUsuarios.IncluiUsuariosHorarios(UsuarioID, vHorario)
            Next
        End If

        '' ======= NIVEIS =======
        RestricoesAdicionadas = RetornaRestricoesNiveis(GrupoID)
        If String.IsNullOrEmpty(RestricoesAdicionadas) = False Then
            'remove os caracteres ( ) e efetua o Split com a vírgula
            Dim VetorString() As String = RestricoesAdicionadas.Substring(1, RestricoesAdicionadas.Length - 2).Split(",")
            For Each vNivel In VetorString
                objUsuarios.IncluiUsuariosNiveis(UsuarioID, vNivel)
            Next
        End If

        ' Reached after all five categories, whether or not any of them had entries.
        Return True
    End Function

    ''' <summary>
    ''' Loads the group whose name matches exactly into DadosGrupo and returns True; returns False
    ''' when none matches or AntiSQLIn flags the name, leaving DadosGrupo as it was.
    ''' </summary>
    Public Function LocalizarGrupo(ByVal NomeGrupo As String, ByRef DadosGrupo As stuGRUPOS) As Boolean
        Try
            Dim dbComando As IDBConnection = Cria_Database(minhaSESSAO)
            If dbComando.AntiSQLIn(NomeGrupo) = True Then Return False

            ' The name is compared as given, without the ucase used by the duplicate checks, so
            ' the match depends on the database's own collation.
            Dim xDT As DataTable = dbComando.RetornaTabela("SELECT * FROM grupos WHERE nome = '" & NomeGrupo.Replace("'", "''") & "'", 0)

            If xDT.Rows.Count <> 0 Then
                LoadData(xDT, DadosGrupo)
                xDT.Dispose()
                Return True
            End If

            Return False
        Catch f As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the ID of the group with this exact name, or 0 both when none exists and when
    ''' AntiSQLIn flags the name, so callers cannot tell those cases apart.
    ''' </summary>
    Public Function RetornaID(ByVal NomeGrupo As String) As Integer
        Try
            Dim RetornoFuncao As Integer = 0
            Dim dbComando As IDBConnection = Cria_Database(minhaSESSAO)

            If dbComando.AntiSQLIn(NomeGrupo) = True Then Return 0

            Dim xDT As DataTable = dbComando.RetornaTabela("SELECT ID FROM grupos WHERE nome = '" & NomeGrupo.Replace("'", "''") & "'", 0)
            ' Only the first row is read; the duplicate checks on insert and update keep names
            ' unique ignoring case.
            If xDT.Rows.Count <> 0 Then RetornoFuncao = xDT.Rows(0).Item(0)
            xDT.Dispose()

            Return RetornoFuncao
        Catch f As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the group's name, or an empty string when no row has this ID.
    ''' </summary>
    Public Function RetornaNome(ByVal GrupoID As Integer) As String
        Try
            Dim RetornoFuncao As String = ""
            Dim dbComando As IDBConnection = Cria_Database(minhaSESSAO)

            Dim xDT As DataTable = dbComando.RetornaTabela("SELECT nome FROM grupos WHERE id = " & GrupoID, 0)
            If xDT.Rows.Count <> 0 Then RetornoFuncao = xDT.Rows(0).Item(0)
            xDT.Dispose()

            Return RetornoFuncao
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same as the name overload but looks up by ID, with no AntiSQLIn check because the ID is an
    ''' integer.
    ''' </summary>
    Public Function LocalizarGrupo(ByVal GrupoID As Integer, ByRef DadosGrupo As stuGRUPOS) As Boolean
        Try
            Dim dbComando As IDBConnection = Cria_Database(minhaSESSAO)
            Dim xDT As DataTable = dbComando.RetornaTabela("SELECT * FROM GRUPOS WHERE ID = " & GrupoID, 0)

            If xDT.Rows.Count <> 0 Then
                LoadData(xDT, DadosGrupo)
                xDT.Dispose()
                Return True
            End If

            Return False
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds one classification to the group's restrictions.
    ''' </summary>
    Public Function IncluiGruposClassificacoes(ByVal GrupoID As Integer, ByVal ClassifID As Integer) As Boolean
        'objetivo: incluir nas restrições de Classificações para o Grupo "Grupo ID" a 
        '          classificação "ClassifID"
        Dim intQtdeRegs As Integer
        Dim dbComando As IDBConnection = Cria_Database(minhaSESSAO)

        dbComando.Inicia_Insert("grupos_restricoes_classif")
        dbComando.Insere_Campo("grupo_id", GrupoID, TiposCampos.dbinteiro)
        dbComando.Insere_Campo("classificacao_id", ClassifID, TiposCampos.dbinteiro)
        intQtdeRegs = dbComando.Atualiza

        ' Returns True only when Atualiza reports zero affected rows, and False when a row was
        ' inserted.
        If intQtdeRegs = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' An omitted ClassifID is Integer Nothing, which is 0.
    ''' </summary>
    Public Function ApagaGruposClassificacoes(ByVal GrupoID As Integer, Optional ByVal ClassifID As Integer = Nothing) As Boolean
        'objetivo: apagar a(s) classificação(ões) do Grupo "Grupo ID" das restrições de Classificações
        '          Se "ClassifID" for informado apaga somente esta classificação, caso contrário apaga
        '          todas as classificações relacionadas a este Grupo
        Dim intQtdeRegs As Integer
        Dim dbComando As IDBConnection = Cria_Database(minhaSESSAO)

        dbComando.Inicia_Delete("grupos_restricoes_classif")
        dbComando.Insere_Where("grupo_id", GrupoID, TiposCampos.dbinteiro, "=")
        ' For an Integer, Nothing equals 0, so ApagaGruposClassificacoes(5) and
        ' ApagaGruposClassificacoes(5, 0) both delete every classification of group 5; only a
        ' non-zero ID narrows the delete.
        If ClassifID <> Nothing Then
            dbComando.Insere_Where("classificacao_id", ClassifID, TiposCampos.dbinteiro, "=")
        End If
        intQtdeRegs = dbComando.Atualiza

        ' True only when nothing was deleted; removing existing rows gives False.
        If intQtdeRegs = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the group's classification IDs as a parenthesised list, e.g. rows 3, 7 and 12 give
    ''' "(3, 7, 12)", or an empty string when there are none; AtualizarRestricoesUsuarios depends on
    ''' this exact form.
    ''' </summary>
    Public Function RetornaRestricoesClassif(ByVal GrupoID As Integer) As String
        'objetivo: relacionar as classificações associadas às Restrições do Grupo "Grupo ID"
        Dim intCtd As Integer
        Dim strRestricao As New StringBuilder

        Dim dbComando As IDBConnection = Cria_Database(minhaSESSAO)
        Dim xDT As DataTable = dbComando.RetornaTabela("SELECT classificacao_id FROM grupos_restricoes_classif WHERE grupo_id = " & GrupoID, 0)

        ' The parentheses are added only when rows exist, so no rows gives "" and not "()".
        If xDT.Rows.Count <> 0 Then
            strRestricao.Append("(")
            For intCtd = 0 To xDT.Rows.Count - 1
                strRestricao.Append(xDT.Rows(intCtd).Item(0))
                ' The separator is skipped after the last index, so a single row 9 gives "(9)".
                If intCtd <> xDT.Rows.Count - 1 Then strRestricao.Append(", ")
            Next
            strRestricao.Append(")")
        End If

        Return strRestricao.ToString

    End Function

    ''' <summary>
    ''' Adds one company to the group's restrictions; like the other Inclui methods it returns True
    ''' only when Atualiza reports zero rows.
    ''' </summary>
    Public Function IncluiGruposEmpresas(ByVal GrupoID As Integer, ByVal EmpresaID As Integer) As Boolean
        'objetivo: incluir nas restrições de Empresas para o Grupo "Grupo ID" a empresa "EmpresaID"
        Dim intQtdeRegs As Integer
        Dim dbComando As IDBConnection = Cria_Database(minhaSESSAO)

        dbComando.Inicia_Insert("grupos_restricoes_empresa")
        dbComando.Insere_Campo("grupo_id", GrupoID, TiposCampos.dbinteiro)
        dbComando.Insere_Campo("empresa_id", EmpresaID, TiposCampos.dbinteiro)
        intQtdeRegs = dbComando.Atualiza

        If intQtdeRegs = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' As with classifications, an EmpresaID of 0 or omitted deletes every company of the group;
    ''' the result is True only when nothing was deleted.
    ''' </summary>
    Public Function ApagaGruposEmpresas(ByVal GrupoID As Integer, Optional ByVal EmpresaID As Integer = Nothing) As Boolean
        'objetivo: apagar a(s) empresa(s) do Grupo "Grupo ID" das restrições de Empresas
        '          Se "EmpresaID" for informado apaga somente esta empresa, caso contrário apaga
        '          todas as empresas relacionadas a este Grupo
        Dim intQtdeRegs As Integer
        Dim dbComando As IDBConnection = Cria_Database(minhaSESSAO)

        dbComando.Inicia_Delete("grupos_restricoes_empresa")
        dbComando.Insere_Where("grupo_id", GrupoID, TiposCampos.dbinteiro, "=")
        If EmpresaID <> Nothing Then
            dbComando.Insere_Where("empresa_id", EmpresaID, TiposCampos.dbinteiro, "=")
        End If
        intQtdeRegs = dbComando.Atualiza

        If intQtdeRegs = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds "(id, id, ...)" from the group's company rows, or "" when there are none, in the
    ''' format that AtualizarRestricoesUsuarios parses.
    ''' </summary>
    Public Function RetornaRestricoesEmpresas(ByVal GrupoID As Integer) As String
        'objetivo: relacionar as empresas associadas às Restrições do Grupo "Grupo ID"
        Dim intCtd As Integer
        Dim strRestricao As New StringBuilder

        Dim dbComando As IDBConnection = Cria_Database(minhaSESSAO)
        Dim xDT As DataTable = dbComando.RetornaTabela("SELECT empresa_id FROM grupos_restricoes_empresa WHERE grupo_id = " & GrupoID, 0)

        If xDT.Rows.Count <> 0 Then
            strRestricao.Append("(")
            For intCtd = 0 To xDT.Rows.Count - 1
                strRestricao.Append(xDT.Rows(intCtd).Item(0))
                If intCtd <> xDT.Rows.Count - 1 Then strRestricao.Append(", ")
            Next
            strRestricao.Append(")")
        End If

        Return strRestricao.ToString

    End Function

    ''' <summary>
    ''' Adds one piece of equipment to the group's restrictions; returns True only when Atualiza
    ''' reports zero rows.
    ''' </summary>
    Public Function IncluiGruposEquipamentos(ByVal GrupoID As Integer, ByVal EquipamentoID As Integer) As Boolean
        'objetivo: incluir nas restrições de Equipamentos para o Grupo "Grupo ID" o equipamento "EquipamentoID"
        Dim intQtdeRegs As Integer
        Dim dbComando As IDBConnection = Cria_Database(minhaSESSAO)

        dbComando.Inicia_Insert("grupos_restricoes_equips")
        dbComando.Insere_Campo("grupo_id", GrupoID, TiposCampos.dbinteiro)
        dbComando.Insere_Campo("equipamento_id", EquipamentoID, TiposCampos.dbinteiro)
        intQtdeRegs = dbComando.Atualiza

        If intQtdeRegs = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' An EquipID of 0 or omitted deletes all equipment rows of the group; True only when nothing
    ''' was deleted.
    ''' </summary>
    Public Function ApagaGruposEquipamentos(ByVal GrupoID As Integer, Optional ByVal EquipID As Integer = Nothing) As Boolean
        'objetivo: apagar o(s) equipamento(s) do Grupo "Grupo ID" das restrições de equipamentos
        '          Se "EquipID" for informado apaga somente este equipamento, caso contrário apaga
        '          todos os equipamentos relacionadas a este Grupo
        Dim intQtdeRegs As Integer
        Dim dbComando As IDBConnection = Cria_Database(minhaSESSAO)

        dbComando.Inicia_Delete("grupos_restricoes_equips")
        dbComando.Insere_Where("grupo_id", GrupoID, TiposCampos.dbinteiro, "=")
        If EquipID <> Nothing Then
            dbComando.Insere_Where("equipamento_id", EquipID, TiposCampos.dbinteiro, "=")
        End If
        intQtdeRegs = dbComando.Atualiza

        If intQtdeRegs = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds "(id, id, ...)" from the group's equipment rows, or "" when there are none.
    ''' </summary>
    Public Function RetornaRestricoesEquipamentos(ByVal GrupoID As Integer) As String
        'objetivo: relacionar os Equipamentos associadas às Restrições do Grupo "Grupo ID"
        Dim intCtd As Integer
        Dim strRestricao As New StringBuilder

        Dim dbComando As IDBConnection = Cria_Database(minhaSESSAO)
        Dim xDT As DataTable = dbComando.RetornaTabela("SELECT equipamento_id FROM grupos_restricoes_equips WHERE grupo_id = " & GrupoID, 0)

        If xDT.Rows.Count <> 0 Then
            strRestricao.Append("(")
            For intCtd = 0 To xDT.Rows.Count - 1
                strRestricao.Append(xDT.Rows(intCtd).Item(0))
                If intCtd <> xDT.Rows.Count - 1 Then strRestricao.Append(", ")
            Next
            strRestricao.Append(")")
        End If

        Return strRestricao.ToString

    End Function

    ''' <summary>
    ''' Pushes the group's Administrador and two blocking flags onto every user of the group, saves
    ''' each through Usuarios.AlterarUsuario and then rebuilds that user's restrictions from the
    ''' group. The return is the result for the last user processed, or UsuarioNaoEncontrado when
    ''' the group has no users.
    ''' </summary>
    Public Function AlterarUsuarios(ByVal GrupoID As Integer, ByVal DadosGrupo As stuGRUPOS) As Usuarios.ResultadoGravacaoUsuario
        Try

            Dim objUsuarios As New Usuarios(minhaSESSAO, False, True)
            Dim DadosUsuario As New Usuarios.stuUSUARIOS
            Dim RetornoFuncao As New Usuarios.ResultadoGravacaoUsuario

            Dim dbComando As IDBConnection = Cria_Database(minhaSESSAO)
            Dim xDT As DataTable = dbComando.RetornaTabela("SELECT id FROM USUARIOS WHERE grupo_id = " & GrupoID, 0)
            ' Each user goes through LocalizarUsuario, AlterarUsuario and
            ' AtualizarRestricoesUsuarios; a result other than OK for one user does not stop the
            ' loop.
            If xDT.Rows.Count <> 0 Then
                For RegistroAtual As Integer = 0 To xDT.Rows.Count - 1
                    ' Resetting the structure before each lookup keeps fields of the previous user
                    ' from carrying over into the next one.
                    DadosUsuario = Nothing
                    objUsuarios.LocalizarUsuario(xDT.Rows(RegistroAtual).Item("id"), DadosUsuario)
                    DadosUsuario.Administrador = DadosGrupo.Administrador
                    DadosUsuario.BloquearEstadoPessoas = DadosGrupo.BloquearEstadoPessoas
                    DadosUsuario.BloquearPrincipal = DadosGrupo.BloquearPrincipal
                    ' Only the three flags are taken from the group; all other user fields are
                    ' written back as LocalizarUsuario returned them.
                    RetornoFuncao = objUsuarios.AlterarUsuario(DadosUsuario.ID, DadosUsuario)

                    ' The restriction copy runs for every user whatever AlterarUsuario returned.
                    AtualizarRestricoesUsuarios(GrupoID, DadosUsuario.ID)

                Next
            Else
                RetornoFuncao = Usuarios.ResultadoGravacaoUsuario.UsuarioNaoEncontrado
            End If

            Return RetornoFuncao
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds one schedule to the group's restrictions; returns True only when Atualiza reports zero
    ''' rows.
    ''' </summary>
    Public Function IncluiGruposHorarios(ByVal GrupoID As Integer, ByVal HorarioID As Integer) As Boolean
        'objetivo: incluir nas restrições de Horários para o Grupo "Grupo ID" o horário "HorarioID"
        Dim intQtdeRegs As Integer
        Dim dbComando As IDBConnection = Cria_Database(minhaSESSAO)

        dbComando.Inicia_Insert("grupos_restricoes_hor")
        dbComando.Insere_Campo("grupo_id", GrupoID, TiposCampos.dbinteiro)
        dbComando.Insere_Campo("horario_id", HorarioID, TiposCampos.dbinteiro)
        intQtdeRegs = dbComando.Atualiza

        If intQtdeRegs = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' A HorarioID of 0 or omitted deletes every schedule of the group; True only when nothing was
    ''' deleted.
    ''' </summary>
    Public Function ApagaGruposHorarios(ByVal GrupoID As Integer, Optional ByVal HorarioID As Integer = Nothing) As Boolean
        'objetivo: apagar o(s) horario(s) do Grupo "Grupo ID" das restrições de Horários
        '          Se "HorarioID" for informado apaga somente esta horario, caso contrário apaga
        '          todos os horários relacionadas a este Grupo
        Dim intQtdeRegs As Integer
        Dim dbComando As IDBConnection = Cria_Database(minhaSESSAO)

        dbComando.Inicia_Delete("grupos_restricoes_hor")
        dbComando.Insere_Where("grupo_id", GrupoID, TiposCampos.dbinteiro, "=")
        If HorarioID <> Nothing Then
            dbComando.Insere_Where("horario_id", HorarioID, TiposCampos.dbinteiro, "=")
        End If
        intQtdeRegs = dbComando.Atualiza

        If intQtdeRegs = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds "(id, id, ...)" from the group's schedule rows, or "" when there are none.
    ''' </summary>
    Public Function RetornaRestricoesHorarios(ByVal GrupoID As Integer) As String
        'objetivo: relacionar os Horários associadas às Restrições do Grupo "Grupo ID"
        Dim intCtd As Integer
        Dim strRestricao As New StringBuilder

        Dim dbComando As IDBConnection = Cria_Database(minhaSESSAO)
        Dim xDT As DataTable = dbComando.RetornaTabela("SELECT horario_id FROM grupos_restricoes_hor WHERE grupo_id = " & GrupoID, 0)

        If xDT.Rows.Count <> 0 Then
            strRestricao.Append("(")
            For intCtd = 0 To xDT.Rows.Count - 1
                strRestricao.Append(xDT.Rows(intCtd).Item(0))
                If intCtd <> xDT.Rows.Count - 1 Then strRestricao.Append(", ")
            Next
            strRestricao.Append(")")
        End If

        Return strRestricao.ToString

    End Function

    ''' <summary>
    ''' Adds one level to the group's restrictions; returns True only when Atualiza reports zero
    ''' rows.
    ''' </summary>
    Public Function IncluiGruposNiveis(ByVal GrupoID As Integer, ByVal NivelID As Integer) As Boolean
        'objetivo: incluir nas restrições de Níveis para o Grupo "Grupo ID" o nível "NivelID"
        Dim intQtdeRegs As Integer
        Dim dbComando As IDBConnection = Cria_Database(minhaSESSAO)

        dbComando.Inicia_Insert("grupos_restricoes_niveis")
        dbComando.Insere_Campo("grupo_id", GrupoID, TiposCampos.dbinteiro)
        dbComando.Insere_Campo("nivel_id", NivelID, TiposCampos.dbinteiro)
        intQtdeRegs = dbComando.Atualiza

        If intQtdeRegs = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' A NivelID of 0 or omitted deletes every level of the group; True only when nothing was
    ''' deleted.
    ''' </summary>
    Public Function ApagaGruposNiveis(ByVal GrupoID As Integer, Optional ByVal NivelID As Integer = Nothing) As Boolean
        'objetivo: apagar o(s) Níveis do Grupo "Grupo ID" das restrições de Níveis
        '          Se "NivelID" for informado apaga somente este Nível, caso contrário apaga
        '          todos os Níveis relacionadas a este Grupo
        Dim intQtdeRegs As Integer
        Dim dbComando As IDBConnection = Cria_Database(minhaSESSAO)

        dbComando.Inicia_Delete("grupos_restricoes_niveis")
        dbComando.Insere_Where("grupo_id", GrupoID, TiposCampos.dbinteiro, "=")
        If NivelID <> Nothing Then
            dbComando.Insere_Where("nivel_id", NivelID, TiposCampos.dbinteiro, "=")
        End If
        intQtdeRegs = dbComando.Atualiza

        If intQtdeRegs = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds "(id, id, ...)" from the group's level rows, or "" when there are none.
    ''' </summary>
    Public Function RetornaRestricoesNiveis(ByVal GrupoID As Integer) As String
        'objetivo: relacionar os Níveis associadas às Restrições do Grupo "Grupo ID"
        Dim intCtd As Integer
        Dim strRestricao As New StringBuilder

        Dim dbComando As IDBConnection = Cria_Database(minhaSESSAO)
        Dim xDT As DataTable = dbComando.RetornaTabela("SELECT nivel_id FROM grupos_restricoes_niveis WHERE grupo_id = " & GrupoID, 0)

        If xDT.Rows.Count <> 0 Then
            strRestricao.Append("(")
            For intCtd = 0 To xDT.Rows.Count - 1
                strRestricao.Append(xDT.Rows(intCtd).Item(0))
                If intCtd <> xDT.Rows.Count - 1 Then strRestricao.Append(", ")
            Next
            strRestricao.Append(")")
        End If

        Return strRestricao.ToString
    End Function

    ''' <summary>
    ''' Copies the first row of a grupos query into the caller's structure; callers check that a row
    ''' exists before calling it.
    ''' </summary>
    Private Sub LoadData(ByRef xDT As DataTable, ByRef Data As stuGRUPOS)
        With xDT
            Data.ID = .Rows(0).Item("id")
            Data.Nome = .Rows(0).Item("nome")
            Data.Administrador = .Rows(0).Item("administrador")
            ' Only the four audit columns are guarded against DBNull, since a row inserted by
            ' IncluirGrupo has no alteration data yet; a DBNull in any other column read here
            ' raises a conversion error.
            If IsDBNull(.Rows(0).Item("criacao_usu_id")) = False Then Data.ControleReg.CriacaoIDUsuario = .Rows(0).Item("criacao_usu_id")
            If IsDBNull(.Rows(0).Item("criacao_data")) = False Then Data.ControleReg.CriacaoData = .Rows(0).Item("criacao_data")
            If IsDBNull(.Rows(0).Item("alteracao_usu_id")) = False Then Data.ControleReg.AlteracaoIDUsuario = .Rows(0).Item("alteracao_usu_id")
            If IsDBNull(.Rows(0).Item("alteracao_data")) = False Then Data.ControleReg.AlteracaoData = .Rows(0).Item("alteracao_data")
            Data.BloquearEstadoPessoas = .Rows(0).Item("bloquear_estado_pessoas")
            Data.BloquearPrincipal = .Rows(0).Item("bloquear_principal")
        End With
    End Sub

    ''' <summary>
    ''' Shared validation for insert and update; DadosGrupo is ByRef so the trimmed name reaches the
    ''' caller's copy.
    ''' </summary>
    Private Function Checa_Dados(ByRef DadosGrupo As stuGRUPOS, ByRef xDB As IDBConnection) As ResultadoGravacaoGrupo
        ' Trimming comes before the empty test, so a name of only spaces such as "   " gives
        ' NomeVazio, and Nothing gives NomeVazio without calling Trim.
        If String.IsNullOrEmpty(DadosGrupo.Nome) = False Then DadosGrupo.Nome = DadosGrupo.Nome.Trim()
        If String.IsNullOrEmpty(DadosGrupo.Nome) = True Then Return ResultadoGravacaoGrupo.NomeVazio

        ' Content flagged by AntiSQLIn rejects the name with NomeCaracsInvalidos before any query
        ' uses it.
        If xDB.AntiSQLIn(DadosGrupo.Nome) = True Then Return ResultadoGravacaoGrupo.NomeCaracsInvalidos

        Return ResultadoGravacaoGrupo.OK
    End Function

End Class
