''' <summary>
''' Fingerprint scanners and the template formats of the devices.
''' </summary>
Public Class ScannersDigitais

    ''' <summary>
    ''' Stored in pessoas_digitais.tipo_biometria, so the numbers must not change. MCA_Sagem is the
    ''' same template kind as DigiconSagem, and FingerMatch (the label Henry7x gives the templates it
    ''' reads) the same as Henry7x.
    ''' </summary>
    Public Enum TiposBiometrias
        NaoInformado = 0
        HandKey = 1
        Henry7x = 2
        Henry = 4
        Topdata = 5
        DigiconSagem = 3
        MCA_Sagem = 3
        TecnibraIhm = 6
        TrixXTM = 8
        PrimmeArgos = 11
        WmdAcesso = 12
        Virdi = 10
        Anviz = 13
        ZK = 9
        FingerMatch = 2
        Online = 7
        UniON = 15
        Iso_19794_2_2005 = 16
    End Enum

    ''' <summary>
    ''' One capture from a scanner. Falha with MensagemFalha tells why nothing usable came back.
    ''' </summary>
    Public Class TemplateScanner
        Public Falha As Boolean
        Public MensagemFalha As String
        Public Qualidade As Integer
        Public Template As Byte()
        Public BytesImagem As Byte()
        Public Imagem As System.Drawing.Image
    End Class

    ''' <summary>
    ''' The fingerprints listed by or sent to a device, one row per finger. IncluirLinha fills
    ''' pessoa_id and nome from pessoas by the number when minhaSESSAO is set.
    ''' </summary>
    Public Class DataTableListaDigitais
        Inherits DataTable

        Public minhaSESSAO As Sessao

        Public Sub New()
            MyBase.New("ListaDigitais")
            Columns.Add("n_identificador", GetType(String))
            Columns.Add("dedo", GetType(String))
            Columns.Add("template_codigo", GetType(String))
            Columns.Add("pessoa_id", GetType(Integer))
            Columns.Add("master", GetType(Boolean))
            Columns.Add("panico", GetType(Boolean))
            Columns.Add("nome", GetType(String))
            Columns.Add("tipo_biometria", GetType(Short))
            Columns.Add("data", GetType(Date))
        End Sub

        Protected Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        Public Sub IncluirLinha(Matricula As String, Dedo As String, Master As Boolean, Panico As Boolean, TemplateCodigo As String,
                                TipoBiometria As TiposBiometrias, Optional Data As Date = Nothing)
            Dim linha As DataRow = NewRow()
            linha("n_identificador") = Matricula
            linha("dedo") = Dedo
            linha("template_codigo") = TemplateCodigo
            linha("master") = Master
            linha("panico") = Panico
            linha("tipo_biometria") = CShort(TipoBiometria)
            If Data <> Nothing Then linha("data") = Data

            If minhaSESSAO IsNot Nothing Then
                Dim DBA As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)
                DBA.PreparaSelectComando("select id, nome from pessoas where n_identificador = @matricula")
                DBA.Insere_Parametro("@matricula", Matricula, Galnelia.DBA.TiposCampos.String)
                Using dt As DataTable = DBA.RetornaSelectComando
                    If dt.Rows.Count > 0 Then
                        linha("pessoa_id") = CInt(dt.Rows(0)("id"))
                        linha("nome") = dt.Rows(0)("nome")
                    End If
                End Using
            End If

            Rows.Add(linha)
        End Sub
    End Class

    ''' <summary>
    ''' The records a device collection turned down, handed back to the caller of the online
    ''' service.
    ''' </summary>
    Public Class DataTableRejeitados
        Inherits DataTable

        Public Sub New()
            MyBase.New("Rejeitados")
        End Sub

        Protected Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub
    End Class

End Class
