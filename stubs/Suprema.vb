' STAND-IN for the USB fingerprint scanner SDK (Suprema.UFScanner.dll: UFScannerManager, UFScanner,
' UFMatcher, UFS_STATUS), which can't be had here. There is no scanner hardware: a test attaches a
' UFScanner to UFScannerManager.Conectados and places fingers on it (ColocarDedo, a template and its
' quality); a capture waits for the next finger until its timeout or AbortCapturing. UFMatcher
' compares two templates byte by byte. Only the members Henry7x calls.
Namespace Global.Suprema

    Public Enum UFS_STATUS
        UFS_OK = 0
        UFS_ERROR = -1
        UFS_ERR_TIMEOUT = -211
        UFS_ERR_CAPTURE_ABORTED = -212
    End Enum

    Public Class UFScannerManager
        ''' <summary>
        ''' The scanners plugged in; a test adds them.
        ''' </summary>
        Public Shared ReadOnly Conectados As New List(Of UFScanner)

        Private _scanners As New List(Of UFScanner)

        Public Sub New(ByVal Sincronizador As ComponentModel.ISynchronizeInvoke)
        End Sub

        Public Function Init() As UFS_STATUS
            SyncLock Conectados
                _scanners = New List(Of UFScanner)(Conectados)
            End SyncLock
            Return UFS_STATUS.UFS_OK
        End Function

        Public Function Uninit() As UFS_STATUS
            _scanners = New List(Of UFScanner)
            Return UFS_STATUS.UFS_OK
        End Function

        Public ReadOnly Property Scanners As List(Of UFScanner)
            Get
                Return _scanners
            End Get
        End Property
    End Class

    Public Class UFScanner
        Private ReadOnly _dedos As New Concurrent.BlockingCollection(Of Object())
        Private _abortar As New Threading.CancellationTokenSource
        Private _captura As Object()

        ''' <summary>
        ''' Milliseconds a capture waits for a finger.
        ''' </summary>
        Public Property Timeout As Integer = 5000

        ''' <summary>
        ''' A finger laid on the scanner; the next capture takes it.
        ''' </summary>
        Public Sub ColocarDedo(ByVal Template As Byte(), ByVal Qualidade As Integer)
            _dedos.Add({Template, Qualidade})
        End Sub

        Public Function CaptureSingleImage() As UFS_STATUS
            Try
                If _dedos.TryTake(_captura, Timeout, _abortar.Token) Then Return UFS_STATUS.UFS_OK
                Return UFS_STATUS.UFS_ERR_TIMEOUT
            Catch ex As OperationCanceledException
                _abortar = New Threading.CancellationTokenSource
                Return UFS_STATUS.UFS_ERR_CAPTURE_ABORTED
            End Try
        End Function

        Public Function AbortCapturing() As UFS_STATUS
            _abortar.Cancel()
            Return UFS_STATUS.UFS_OK
        End Function

        ''' <summary>
        ''' The template of the last capture, copied into Template.
        ''' </summary>
        Public Function Extract(ByVal Template As Byte(), ByRef TemplateSize As Integer, ByRef EnrollQuality As Integer) As UFS_STATUS
            If _captura Is Nothing Then Return UFS_STATUS.UFS_ERROR
            Dim origem = DirectCast(_captura(0), Byte())
            TemplateSize = Math.Min(origem.Length, Template.Length)
            Array.Copy(origem, Template, TemplateSize)
            EnrollQuality = CInt(_captura(1))
            Return UFS_STATUS.UFS_OK
        End Function
    End Class

    Public Class UFMatcher
        ''' <summary>
        ''' Succeeds when at least 90% of the positions of the longer template hold the same byte.
        ''' </summary>
        Public Function Verify(ByVal Template1 As Byte(), ByVal Template1Size As Integer, ByVal Template2 As Byte(), ByVal Template2Size As Integer, ByRef VerifySucceed As Boolean) As UFS_STATUS
            Dim iguais As Integer
            For i = 0 To Math.Min(Template1Size, Template2Size) - 1
                If Template1(i) = Template2(i) Then iguais += 1
            Next
            VerifySucceed = iguais * 10 >= Math.Max(Template1Size, Template2Size) * 9 AndAlso iguais > 0
            Return UFS_STATUS.UFS_OK
        End Function
    End Class

End Namespace
