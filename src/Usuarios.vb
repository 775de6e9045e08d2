Imports Galnelia.DBA

''' <summary>
''' System users (table usuarios) and their restrictions (tables usuarios_restricoes_*, one per
''' kind, as the groups have). The session keeps the logged-in user in a stuUSUARIOS.
''' </summary>
Public Class Usuarios
    Private minhaSESSAO As Sessao
    Private mSEMGERALOG As Boolean
    Private mSEMRESTRICAO As Boolean

    ''' <summary>
    ''' ID 0 means no user is logged in, and GeraLog then writes nothing.
    ''' </summary>
    Public Structure stuUSUARIOS
        Dim ID As Integer
        Dim Administrador As Boolean
        Dim BloquearEstadoPessoas As Boolean
        Dim BloquearPrincipal As Boolean
        Dim ContaCorrente As Integer
    End Structure

    Public Enum ResultadoGravacaoUsuario As Byte
        OK = 0
        UsuarioNaoEncontrado = 1
    End Enum

    Public Sub New(ByRef SessaoAtual As Sessao)
        minhaSESSAO = SessaoAtual
    End Sub

    ''' <summary>
    ''' SemLog True writes no logs row; SemRestricao True skips the check of the Usuarios screen
    ''' restriction (as when a group pushes its flags to its users).
    ''' </summary>
    Public Sub New(ByRef SessaoAtual As Sessao, ByVal SemLog As Boolean, ByVal SemRestricao As Boolean)
        minhaSESSAO = SessaoAtual
        mSEMGERALOG = SemLog
        mSEMRESTRICAO = SemRestricao
    End Sub

    ''' <summary>
    ''' Fills DadosUsuario from the usuarios row of UsuarioID; False, and DadosUsuario untouched,
    ''' when there is none.
    ''' </summary>
    Public Function LocalizarUsuario(ByVal UsuarioID As Integer, ByRef DadosUsuario As stuUSUARIOS) As Boolean
        Dim dbComando As IDBConnection = Cria_Database(minhaSESSAO)
        dbComando.PreparaSelectComando("SELECT * FROM usuarios WHERE id = @id")
        dbComando.Insere_Parametro("@id", UsuarioID, TiposCampos.Int32)
        Using xDT As DataTable = dbComando.RetornaSelectComando()
            If xDT.Rows.Count = 0 Then Return False
            DadosUsuario.ID = CInt(xDT.Rows(0)("id"))
            DadosUsuario.Administrador = Not IsDBNull(xDT.Rows(0)("administrador")) AndAlso CBool(xDT.Rows(0)("administrador"))
            DadosUsuario.BloquearEstadoPessoas = Not IsDBNull(xDT.Rows(0)("bloquear_estado_pessoas")) AndAlso CBool(xDT.Rows(0)("bloquear_estado_pessoas"))
            DadosUsuario.BloquearPrincipal = Not IsDBNull(xDT.Rows(0)("bloquear_principal")) AndAlso CBool(xDT.Rows(0)("bloquear_principal"))
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Writes the user's flags. As in the other registers, a restricted user gets OK and nothing is
    ''' written.
    ''' </summary>
    Public Function AlterarUsuario(ByVal UsuarioID As Integer, ByVal DadosUsuario As stuUSUARIOS) As ResultadoGravacaoUsuario
        If Not mSEMRESTRICAO AndAlso New RestricoesCadastros(minhaSESSAO).VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Usuarios, RestricoesCadastros.TiposAcao.Alterar) Then
            Return ResultadoGravacaoUsuario.OK
        End If

        Dim dbComando As IDBConnection = Cria_Database(minhaSESSAO)
        dbComando.Inicia_Update("usuarios")
        dbComando.Insere_Campo("administrador", DadosUsuario.Administrador, TiposCampos.Boolean)
        dbComando.Insere_Campo("bloquear_estado_pessoas", DadosUsuario.BloquearEstadoPessoas, TiposCampos.Boolean)
        dbComando.Insere_Campo("bloquear_principal", DadosUsuario.BloquearPrincipal, TiposCampos.Boolean)
        dbComando.Insere_Where("id", UsuarioID, TiposCampos.Int32, "=")
        If dbComando.Atualiza() = 0 Then Return ResultadoGravacaoUsuario.UsuarioNaoEncontrado

        If Not mSEMGERALOG Then GeraLog(minhaSESSAO, Log.AlterarUsuario, "ID " & UsuarioID)
        Return ResultadoGravacaoUsuario.OK
    End Function

    Public Sub ApagaUsuariosEmpresas(ByVal UsuarioID As Integer)
        ApagaRestricoes("usuarios_restricoes_empresa", UsuarioID)
    End Sub

    Public Sub ApagaUsuariosClassificacoes(ByVal UsuarioID As Integer)
        ApagaRestricoes("usuarios_restricoes_classif", UsuarioID)
    End Sub

    Public Sub ApagaUsuariosEquipamentos(ByVal UsuarioID As Integer)
        ApagaRestricoes("usuarios_restricoes_equips", UsuarioID)
    End Sub

    Public Sub ApagaUsuariosHorarios(ByVal UsuarioID As Integer)
        ApagaRestricoes("usuarios_restricoes_hor", UsuarioID)
    End Sub

    Public Sub ApagaUsuariosNiveis(ByVal UsuarioID As Integer)
        ApagaRestricoes("usuarios_restricoes_niveis", UsuarioID)
    End Sub

    ''' <summary>
    ''' The Inclui* ids may come as text items of a "(a, b)" list, spaces included ("4", " 9").
    ''' </summary>
    Public Sub IncluiUsuariosEmpresas(ByVal UsuarioID As Integer, ByVal EmpresaID As Integer)
        IncluiRestricao("usuarios_restricoes_empresa", "empresa_id", UsuarioID, EmpresaID)
    End Sub

    Public Sub IncluiUsuariosClassificacoes(ByVal UsuarioID As Integer, ByVal ClassifID As Integer)
        IncluiRestricao("usuarios_restricoes_classif", "classificacao_id", UsuarioID, ClassifID)
    End Sub

    Public Sub IncluiUsuariosEquipamentos(ByVal UsuarioID As Integer, ByVal EquipamentoID As Integer)
        IncluiRestricao("usuarios_restricoes_equips", "equipamento_id", UsuarioID, EquipamentoID)
    End Sub

    Public Sub IncluiUsuariosHorarios(ByVal UsuarioID As Integer, ByVal HorarioID As Integer)
        IncluiRestricao("usuarios_restricoes_hor", "horario_id", UsuarioID, HorarioID)
    End Sub

    Public Sub IncluiUsuariosNiveis(ByVal UsuarioID As Integer, ByVal NivelID As Integer)
        IncluiRestricao("usuarios_restricoes_niveis", "nivel_id", UsuarioID, NivelID)
    End Sub

    Private Sub ApagaRestricoes(ByVal Tabela As String, ByVal UsuarioID As Integer)
        Dim dbComando As IDBConnection = Cria_Database(minhaSESSAO)
        dbComando.Inicia_Delete(Tabela)
        dbComando.Insere_Where("usuario_id", UsuarioID, TiposCampos.Int32, "=")
        dbComando.Atualiza()
    End Sub

    Private Sub IncluiRestricao(ByVal Tabela As String, ByVal Campo As String, ByVal UsuarioID As Integer, ByVal ID As Integer)
        Dim dbComando As IDBConnection = Cria_Database(minhaSESSAO)
        dbComando.Inicia_Insert(Tabela)
        dbComando.Insere_Campo("usuario_id", UsuarioID, TiposCampos.Int32)
        dbComando.Insere_Campo(Campo, ID, TiposCampos.Int32)
        dbComando.Atualiza()
    End Sub

End Class
