' STAND-IN for the fingerprint SDK GriauleFingerprintLibrary and its scanners (vendor library and
' devices), which can't be had here: only the members the library calls. The scanners are those a
' test plugs in (ConectarScanner, by sensor id); a library whose capture is started reports each
' with a SENSOR_PLUG status event (SENSOR_UNPLUG when a test pulls it out). A finger a test places
' on a scanner (ColocarDedo; its bytes are the finger's features) reaches, as an image event, each
' such library capturing on that scanner. Extract and Enroll take the features as the template;
' Enroll's state grows with the samples since StartEnroll. Verify scores the share (per cent) of
' equal bytes over the shorter template and matches (1) at or above the threshold set. A library
' not started refuses with FingerprintException -2.
Namespace Global.GriauleFingerprintLibrary

    Public Class FingerprintCore
        Private Shared ReadOnly mScanners As New List(Of String)
        Private Shared ReadOnly mIniciados As New List(Of FingerprintCore)
        Private ReadOnly mCapturando As New List(Of String)
        Private mIniciado As Boolean
        Private mLimiar As Integer = 45
        Private mAmostras As Integer

        Public Event onImage(ByVal source As Object, ByVal ie As Events.ImageEventArgs)
        Public Event onStatus(ByVal source As Object, ByVal se As Events.StatusEventArgs)

        Public Shared Sub ConectarScanner(ByVal Sensor As String)
            mScanners.Add(Sensor)
            For Each mCore In Iniciados()
                mCore.AvisarStatus(Sensor, Events.StatusEventType.SENSOR_PLUG)
            Next
        End Sub

        Public Shared Sub DesconectarScanner(ByVal Sensor As String)
            mScanners.Remove(Sensor)
            For Each mCore In Iniciados()
                mCore.AvisarStatus(Sensor, Events.StatusEventType.SENSOR_UNPLUG)
            Next
        End Sub

        Public Shared Sub ColocarDedo(ByVal Sensor As String, ByVal Digital As Byte())
            For Each mCore In Iniciados().Where(Function(c) c.mCapturando.Contains(Sensor))
                mCore.AvisarImagem(Sensor, New DataTypes.FingerprintRawImage(Digital))
            Next
        End Sub

        Private Shared Function Iniciados() As FingerprintCore()
            SyncLock mIniciados
                Return mIniciados.ToArray()
            End SyncLock
        End Function

        Private Sub AvisarStatus(ByVal Sensor As String, ByVal Tipo As Events.StatusEventType)
            RaiseEvent onStatus(Sensor, New Events.StatusEventArgs With {.StatusEventType = Tipo})
        End Sub

        Private Sub AvisarImagem(ByVal Sensor As String, ByVal Imagem As DataTypes.FingerprintRawImage)
            RaiseEvent onImage(Sensor, New Events.ImageEventArgs With {.RawImage = Imagem})
        End Sub

        Public Sub Initialize()
            mIniciado = True
        End Sub

        Public Sub Finalizer()
            CaptureFinalize()
            mIniciado = False
        End Sub

        Public Sub CaptureInitialize()
            Iniciada()
            SyncLock mIniciados
                mIniciados.Add(Me)
            End SyncLock
            For Each mSensor In mScanners.ToArray()
                AvisarStatus(mSensor, Events.StatusEventType.SENSOR_PLUG)
            Next
        End Sub

        Public Sub CaptureFinalize()
            SyncLock mIniciados
                mIniciados.Remove(Me)
            End SyncLock
            mCapturando.Clear()
        End Sub

        Public Sub SetIdentifyParameters(ByVal Limiar As Integer, ByVal RotacaoMaxima As Integer)
            mLimiar = Limiar
        End Sub

        Public Sub SetVerifyParameters(ByVal Limiar As Integer, ByVal RotacaoMaxima As Integer)
            mLimiar = Limiar
        End Sub

        Public Sub StartCapture(ByVal Sensor As Object)
            mCapturando.Add(Sensor.ToString())
        End Sub

        Public Sub StopCapture(ByVal Sensor As Object)
            mCapturando.Remove(Sensor.ToString())
        End Sub

        Public Sub StartEnroll()
            mAmostras = 0
        End Sub

        Public Function Enroll(ByVal Imagem As DataTypes.FingerprintRawImage, ByRef Template As DataTypes.FingerprintTemplate, ByVal Formato As DataTypes.GrTemplateFormat) As DataTypes.GrEnrollState
            Extract(Imagem, Template)
            mAmostras += 1
            Return CType(Math.Min(mAmostras, 4), DataTypes.GrEnrollState)
        End Function

        Public Sub Extract(ByVal Imagem As DataTypes.FingerprintRawImage, ByRef Template As DataTypes.FingerprintTemplate)
            Iniciada()
            Template.Buffer = Imagem.Digital
            Template.Size = Imagem.Digital.Length
        End Sub

        Public Function Verify(ByVal Template1 As DataTypes.FingerprintTemplate, ByVal Template2 As DataTypes.FingerprintTemplate, ByRef Pontos As Integer) As Integer
            Iniciada()
            Dim mTamanho As Integer = Math.Min(Template1.Size, Template2.Size)
            Pontos = If(mTamanho = 0, 0, Enumerable.Range(0, mTamanho).Count(Function(i) Template1.Buffer(i) = Template2.Buffer(i)) * 100 \ mTamanho)
            Return If(Pontos >= mLimiar, 1, 0)
        End Function

        Private Sub Iniciada()
            If Not mIniciado Then Throw New Exceptions.FingerprintException(-2)
        End Sub
    End Class

    Namespace DataTypes
        Public Class FingerprintTemplate
            Public Buffer As Byte()
            Public Size As Integer
            Public Quality As Integer
        End Class

        ''' <summary>
        ''' The scanner's image: 16 x 16 grey pixels drawn from the features.
        ''' </summary>
        Public Class FingerprintRawImage
            Friend ReadOnly Digital As Byte()
            Public ReadOnly Image As System.Drawing.Image

            Friend Sub New(ByVal Features As Byte())
                Digital = Features
                Dim mImagem As New System.Drawing.Bitmap(16, 16)
                For i As Integer = 0 To 255
                    Dim mTom As Byte = Features(i Mod Features.Length)
                    mImagem.SetPixel(i Mod 16, i \ 16, System.Drawing.Color.FromArgb(mTom, mTom, mTom))
                Next
                Image = mImagem
            End Sub
        End Class

        Public Enum GrEnrollState
            GR_ENROLL_NOT_READY = 0
            GR_ENROLL_SUFFICIENT = 1
            GR_ENROLL_GOOD = 2
            GR_ENROLL_VERY_GOOD = 3
            GR_ENROLL_MAX_LIMIT_REACHED = 4
        End Enum

        Public Enum GrTemplateFormat
            GR_FORMAT_DEFAULT = 0
        End Enum
    End Namespace

    Namespace Events
        Public Enum StatusEventType
            SENSOR_PLUG = 21
            SENSOR_UNPLUG = 20
        End Enum

        Public Class ImageEventArgs
            Inherits EventArgs
            Public RawImage As DataTypes.FingerprintRawImage
        End Class

        Public Class StatusEventArgs
            Inherits EventArgs
            Public StatusEventType As StatusEventType
        End Class
    End Namespace

    Namespace Exceptions
        Public Class FingerprintException
            Inherits Exception
            Public ReadOnly ErrorCode As Integer

            Public Sub New(ByVal Codigo As Integer)
                MyBase.New("Fingerprint SDK error " & Codigo)
                ErrorCode = Codigo
            End Sub
        End Class
    End Namespace

End Namespace
