' STAND-IN for the fingerprint SDK UNIONCOMM.SDK.UCBioBSP and its scanners (vendor library and
' devices), which can't be had here: only the members the library calls. The scanners are those a
' test plugs into Scanners; a capture reads the finger a test put in DigitalNoSensor (its bytes are
' the finger's features; no finger times the capture out). A FIR's text form is the Base64 of the
' features; a device template is the features themselves, zero-padded to 400 bytes for SIZE400.
' Two fingers match when at least 50 + 5 x security level per cent of the bytes of the shorter one
' are equal; FastSearch.Identify gives the best match among the FIRs it was given. The settings
' (INIT_INFO_0) are kept for the machine, as the SDK keeps them.
Namespace Global.UNIONCOMM.SDK.UCBioBSP

    Public Class UCBioAPI
        Public Const SHOW_TRACE_MESSAGE As UInteger = 1
        Private Const ERRO As UInteger = 1

        Public Shared ReadOnly Scanners As New List(Of Type.DEVICE_INFO_EX)
        Public Shared DigitalNoSensor As Byte()
        Private Shared mConfig As New Type.INIT_INFO_0 With {.MaxFingersForEnroll = 10, .NecessaryEnrollNum = 2, .SamplesPerFinger = 2,
            .DefaultTimeout = 10000, .SecurityLevelForEnroll = 5, .SecurityLevelForVerify = 5, .SecurityLevelForIdentify = 5}
        Private mAberto As Short = -1

        Public Function GetInitInfo(ByRef Info As Type.INIT_INFO_0) As UInteger
            Info = mConfig
            Return 0
        End Function

        Public Function SetInitInfo(ByVal Info As Type.INIT_INFO_0) As UInteger
            mConfig = Info
            Return 0
        End Function

        Public Function EnumerateDevice(ByRef Quantidade As UInteger, ByRef IDs As Short(), ByRef Lista As Type.DEVICE_INFO_EX()) As UInteger
            Lista = Scanners.ToArray()
            IDs = Lista.Select(Function(d) CShort(d.NameID + (CInt(d.Instance) << 8))).ToArray()
            Quantidade = CUInt(Lista.Length)
            Return 0
        End Function

        Public Function OpenDevice(ByVal ID As Short) As UInteger
            If Not Scanners.Any(Function(d) d.NameID + (CInt(d.Instance) << 8) = ID) Then Return ERRO
            mAberto = ID
            Return 0
        End Function

        Public Function CloseDevice(ByVal ID As Short) As UInteger
            If mAberto = ID Then mAberto = -1
            Return 0
        End Function

        ''' <summary>
        ''' Timeout, purpose and window option are ignored in this stub, which returns at once with
        ''' the finger held in DigitalNoSensor and puts the same bytes in the audit handle; the SDK
        ''' waits at its capture window for a finger on the opened scanner until the timeout runs
        ''' out.
        ''' </summary>
        Public Function Capture(ByVal Proposito As Type.FIR_PURPOSE, ByRef Capturada As Type.HFIR, ByVal Timeout As Integer,
                                ByRef Auditoria As Type.HFIR, ByVal Opcao As Type.WINDOW_OPTION) As UInteger
            If mAberto = -1 OrElse DigitalNoSensor Is Nothing Then Return ERRO
            Capturada = New Type.HFIR With {.Digital = DigitalNoSensor}
            Auditoria = New Type.HFIR With {.Digital = DigitalNoSensor}
            Return 0
        End Function

        Public Function GetTextFIRFromHandle(ByVal Digital As Type.HFIR, ByRef Texto As Type.FIR_TEXTENCODE, ByVal Largo As Boolean) As UInteger
            Texto.TextFIR = Convert.ToBase64String(Digital.Digital)
            Texto.IsWideChar = Largo
            Return 0
        End Function

        ''' <summary>
        ''' Only the header's quality is filled here, from the byte count capped at 100, whereas the
        ''' SDK fills in the whole FIR record.
        ''' </summary>
        Public Function GetFIRFromHandle(ByVal Digital As Type.HFIR, ByRef Fir As Type.FIR) As UInteger
            Fir.Header.Quality = CByte(Math.Min(100, Digital.Digital.Length))
            Return 0
        End Function

        Public Function VerifyMatch(ByVal Texto1 As Type.FIR_TEXTENCODE, ByVal Texto2 As Type.FIR_TEXTENCODE, ByRef Resultado As Boolean, ByVal Carga As Type.FIR_PAYLOAD) As UInteger
            Resultado = Semelhantes(Convert.FromBase64String(Texto1.TextFIR), Convert.FromBase64String(Texto2.TextFIR), mConfig.SecurityLevelForVerify)
            Return 0
        End Function

        Friend Shared Function Semelhantes(ByVal A As Byte(), ByVal B As Byte(), ByVal Nivel As UInteger) As Boolean
            Dim mTamanho As Integer = Math.Min(A.Length, B.Length)
            If mTamanho = 0 Then Return False
            Dim mIguais As Integer = Enumerable.Range(0, mTamanho).Count(Function(i) A(i) = B(i))
            Return mIguais * 100 >= mTamanho * (50 + 5 * CInt(Nivel))
        End Function

        Public Class Export
            Public Sub New(ByVal Api As UCBioAPI)
            End Sub

            Public Function FIRToTemplate(ByVal Texto As Type.FIR_TEXTENCODE, ByRef Dados As EXPORT_DATA, ByVal Tipo As Type.TEMPLATE_TYPE) As UInteger
                Dim mBytes = Convert.FromBase64String(Texto.TextFIR)
                If Tipo = Type.TEMPLATE_TYPE.SIZE400 Then ReDim Preserve mBytes(399)
                Dados.FingerInfo = {New FINGER_INFO With {.Template = {New TEMPLATE_DATA With {.Data = mBytes}}}}
                Return 0
            End Function

            ''' <summary>
            ''' The bytes become the FIR as they are, with type and purpose ignored, so a SIZE400
            ''' template keeps its zero padding; the SDK converts the template into its own FIR
            ''' form.
            ''' </summary>
            Public Function TemplateToFIR(ByVal Template As Byte(), ByVal Tipo As Type.TEMPLATE_TYPE, ByVal Proposito As Type.FIR_PURPOSE, ByRef Digital As Type.HFIR) As UInteger
                Digital = New Type.HFIR With {.Digital = Template}
                Return 0
            End Function

            ''' <summary>
            ''' The scanner's image is 32 x 32 grey pixels drawn from the features.
            ''' </summary>
            Public Function AuditFIRToImage(ByVal Entrada As Type.INPUT_FIR, ByRef Dados As EXPORT_AUDIT_DATA) As UInteger
                Dim mDigital = Entrada.InputFIR.FIRinBSP.Digital
                Dados.ImageWidth = 32
                Dados.ImageHeight = 32
                Dados.AuditData = {New AUDIT_DATA With {.Image = {New IMAGE_DATA With {.Data = Enumerable.Range(0, 1024).Select(Function(i) mDigital(i Mod mDigital.Length)).ToArray()}}}}
                Return 0
            End Function

            Public Class EXPORT_DATA
                Public FingerInfo As FINGER_INFO()
            End Class
            Public Class FINGER_INFO
                Public Template As TEMPLATE_DATA()
            End Class
            Public Class TEMPLATE_DATA
                Public Data As Byte()
            End Class
            Public Class EXPORT_AUDIT_DATA
                Public ImageWidth, ImageHeight As UInteger
                Public AuditData As AUDIT_DATA()
            End Class
            Public Class AUDIT_DATA
                Public Image As IMAGE_DATA()
            End Class
            Public Class IMAGE_DATA
                Public Data As Byte()
            End Class
        End Class

        Public Class FastSearch
            Private mIniciado As Boolean
            Private ReadOnly mBase As New Dictionary(Of UInteger, Byte())

            Public Sub New(ByVal Api As UCBioAPI)
            End Sub

            Public Function InitEngine() As UInteger
                mIniciado = True
                Return 0
            End Function

            Public Function ClearDB() As UInteger
                mBase.Clear()
                Return 0
            End Function

            Public Function AddFIR(ByVal Texto As Type.FIR_TEXTENCODE, ByVal ID As UInteger, ByRef Incluidas As FP_INFO()) As UInteger
                If Not mIniciado Then Return ERRO
                mBase(ID) = Convert.FromBase64String(Texto.TextFIR)
                Incluidas = {New FP_INFO With {.ID = ID}}
                Return 0
            End Function

            ''' <summary>
            ''' The best match at or above the security level; the callback is told the progress and
            ''' stops the search by returning non-zero.
            ''' </summary>
            Public Function Identify(ByVal Digital As Type.HFIR, ByVal Nivel As UInteger, ByRef Achada As FP_INFO, ByVal Retorno As CALLBACK_INFO_0) As UInteger
                If Not mIniciado Then Return ERRO
                Dim mMelhor As Integer = -1
                Dim mContador As Integer = 0
                For Each mItem In mBase
                    mContador += 1
                    Dim mParam As New CALLBACK_PARAM_0 With {.ProgressPercent = CUInt(mContador * 100 \ mBase.Count)}
                    If Retorno IsNot Nothing AndAlso Retorno.CallBackFunction(mParam, IntPtr.Zero) <> 0 Then Exit For
                    If Not Semelhantes(mItem.Value, Digital.Digital, Nivel) Then Continue For
                    Dim mIguais = Enumerable.Range(0, Math.Min(mItem.Value.Length, Digital.Digital.Length)).Count(Function(i) mItem.Value(i) = Digital.Digital(i))
                    If mIguais > mMelhor Then
                        mMelhor = mIguais
                        Achada.ID = mItem.Key
                    End If
                Next
                Return If(mMelhor = -1, ERRO, 0UI)
            End Function

            Public Delegate Function UCBioAPI_CALLBACK_0(ByRef Param As CALLBACK_PARAM_0, ByVal ParamUsuario As IntPtr) As UInteger

            Public Class FP_INFO
                Public ID As UInteger
            End Class
            Public Class CALLBACK_INFO_0
                Public CallBackFunction As UCBioAPI_CALLBACK_0
            End Class
            Public Class CALLBACK_PARAM_0
                Public ProgressPercent As UInteger
            End Class
        End Class

        Public Class Type
            Public Enum FIR_PURPOSE As UInteger
                VERIFY = 1
                IDENTIFY = 2
            End Enum
            Public Enum TEMPLATE_TYPE As UInteger
                SIZE400 = 400
                TEMPLATE_TYPE_VIRDI = 1
            End Enum
            Public Enum INPUT_FIR_FORM As Byte
                HANDLE = 2
            End Enum

            Public Structure INIT_INFO_0
                Public StructureType, MaxFingersForEnroll, NecessaryEnrollNum, SamplesPerFinger, DefaultTimeout As UInteger
                Public SecurityLevelForEnroll, SecurityLevelForVerify, SecurityLevelForIdentify, TemplateFormat As UInteger
            End Structure
            Public Structure DEVICE_INFO_EX
                Public NameID As Byte
                Public Instance As UShort
                Public Name, Description As String
            End Structure
            Public Class HFIR
                Friend Digital As Byte()
            End Class
            Public Class FIR_TEXTENCODE
                Public IsWideChar As Boolean
                Public TextFIR As String
            End Class
            Public Class FIR
                Public Header As FIR_HEADER
            End Class
            Public Structure FIR_HEADER
                Public Quality As Byte
            End Structure
            Public Class FIR_PAYLOAD
            End Class
            Public Class WINDOW_OPTION
                Public WindowStyle As UInteger
            End Class
            Public Class INPUT_FIR
                Public Form As INPUT_FIR_FORM
                Public InputFIR As INPUT_FIR_DADOS
            End Class
            Public Structure INPUT_FIR_DADOS
                Public FIRinBSP As HFIR
            End Structure
        End Class
    End Class

End Namespace
