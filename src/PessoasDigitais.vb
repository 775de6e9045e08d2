Imports Galnelia.DBA

''' <summary>
''' The fingerprint templates kept for people (table pessoas_digitais), as the drivers store what
''' they received from a device.
''' </summary>
Public Class PessoasDigitais

    Private minhaSESSAO As Sessao

    ''' <summary>
    ''' One stored template. PessoaID 0 means no person is linked (stored as NULL).
    ''' </summary>
    Public Structure stuDIGITAL
        Public PessoaID As Integer
        Public MatriculaDigital As String
        Public TemplateCodigo As String
        Public Master As Boolean
        Public Panico As Boolean
        Public Dedo As TiposDeDedos
        Public Template As Byte()
        Public TipoBiometria As ScannersDigitais.TiposBiometrias
    End Structure

    Sub New(ByVal SessaoAtual As Sessao)
        minhaSESSAO = SessaoAtual
    End Sub

    ''' <summary>
    ''' Deletes the template with this id.
    ''' </summary>
    Public Sub ExcluirDigital(ByVal DigitalID As Integer)
        Dim DBA As IDBConnection = Cria_Database(minhaSESSAO)
        DBA.Inicia_Delete("pessoas_digitais")
        DBA.Insere_Where("id", DigitalID, TiposCampos.Int)
        DBA.Atualiza()
    End Sub

    ''' <summary>
    ''' Deletes the templates stored under this template code.
    ''' </summary>
    Public Sub ExcluirDigital(ByVal TemplateCodigo As String)
        Dim DBA As IDBConnection = Cria_Database(minhaSESSAO)
        DBA.Inicia_Delete("pessoas_digitais")
        DBA.Insere_Where("template_codigo", TemplateCodigo, TiposCampos.String)
        DBA.Atualiza()
    End Sub

    Public Sub IncluirDigital(ByVal Digital As stuDIGITAL)
        Dim DBA As IDBConnection = Cria_Database(minhaSESSAO)
        DBA.Inicia_Insert("pessoas_digitais")
        DBA.Insere_Campo("pessoa_id", If(Digital.PessoaID = 0, DBNull.Value, CObj(Digital.PessoaID)), TiposCampos.Int)
        DBA.Insere_Campo("matricula_digital", Digital.MatriculaDigital, TiposCampos.String)
        DBA.Insere_Campo("template_codigo", Digital.TemplateCodigo, TiposCampos.String)
        DBA.Insere_Campo("master", Digital.Master, TiposCampos.Boolean)
        DBA.Insere_Campo("panico", Digital.Panico, TiposCampos.Boolean)
        DBA.Insere_Campo("dedo", CInt(Digital.Dedo), TiposCampos.Int)
        DBA.Insere_Campo("template", Digital.Template, TiposCampos.Binario)
        DBA.Insere_Campo("tipo_biometria", CInt(Digital.TipoBiometria), TiposCampos.Int)
        DBA.Atualiza()
    End Sub

End Class
