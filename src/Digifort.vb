''' <summary>
''' Pulls camera images and metadata from a video server over HTTP, and stores the connection
''' settings for each camera in a database. Every server call goes through FazRequest, which builds
''' a GET URL from IP, Porta, Usuario and Senha, asks for a text response and returns the whole body
''' as bytes. The camera list and the API version parse that body as key=value lines, while
''' RetornaUnicaImagem decodes it as a picture. IniciaMonitoramento starts a background thread that
''' fetches a snapshot for Camera, raises RecebeuImagem when one decodes, and sleeps TimeOut
''' milliseconds before the next round. Settings are stored as one pipe-joined string in the configs
''' column of the cameras table, and RetornaConfigs splits it back in the same field order.
''' </summary>
Public Class Digifort

    Implements IntegracaoDVR

    ''' <summary>
    ''' Outcome codes of SalvarConfigs. The checks run in a fixed order, so only the first failing
    ''' condition is reported.
    ''' </summary>
    Public Enum ResultadoGravacaoConfigs
        OK = 0
        ServidorVazio = 1
        ServidorCaracteresInvalidos = 2
        PortaVazia = 3
        UsuarioCaracteresInvalidos = 4
        SenhaCaracteresInvalidos = 5
        CameraVazia = 6
        CameraCaracteresInvalidos = 7
        RegistroNaoEncontrado = 8
        UsuarioNaoEncontrado = 9
    End Enum

    ''' <summary>
    ''' ConfigToString writes these fields in this order and StringToConfig reads them by position,
    ''' so changes here must be made in both.
    ''' </summary>
    Public Structure stuCONFIGS
        Public Servidor As String
        Public Porta As Integer
        Public Usuario As String
        Public Senha As String
        Public Camera As String
    End Structure

    ''' <summary>
    ''' Session passed to the constructor. It is used for error logging, for the current user check
    ''' and for creating database connections.
    ''' </summary>
    Private minhaSESSAO As Sessao

    Private _IP As String
    Public Property IP As String Implements IntegracaoDVR.IP
        Get
            Return _IP
        End Get
        Set(ByVal value As String)
            _IP = value
        End Set
    End Property

    Private _Porta As Integer
    Public Property Porta As Integer Implements IntegracaoDVR.Porta
        Get
            Return _Porta
        End Get
        Set(ByVal value As Integer)
            _Porta = value
        End Set
    End Property

    Private _Usuario As String
    Public Property Usuario As String Implements IntegracaoDVR.Usuario
        Get
            Return _Usuario
        End Get
        Set(ByVal value As String)
            _Usuario = value
        End Set
    End Property

    Private _Senha As String
    Public Property Senha As String Implements IntegracaoDVR.Senha
        Get
            Return _Senha
        End Get
        Set(ByVal value As String)
            _Senha = value
        End Set
    End Property

    Private _Camera As String
    Public Property Camera As String Implements IntegracaoDVR.Camera
        Get
            Return _Camera
        End Get
        Set(ByVal value As String)
            _Camera = value
        End Set
    End Property

    ''' <summary>
    ''' Milliseconds that ThreadMonitoramento sleeps between snapshot rounds. The default is 100.
    ''' </summary>
    Private _TimeOut As Integer = 100
    Public Property TimeOut As Integer Implements IntegracaoDVR.TimeOut
        Get
            Return _TimeOut
        End Get
        Set(ByVal value As Integer)
            _TimeOut = value
        End Set
    End Property

    ''' <summary>
    ''' Thread running ThreadMonitoramento. It is Nothing before monitoring starts and after
    ''' CancelarMonitoramento.
    ''' </summary>
    Private thrMONITORAMENTO As System.Threading.Thread
    Public Event RecebeuImagem(ByVal Camera As String, ByVal Imagem As Drawing.Image) Implements IntegracaoDVR.RecebeuImagem

    Sub New(ByRef SessaoAtual As Sessao)

        minhaSESSAO = SessaoAtual

    End Sub

    Public Sub IniciaMonitoramento() Implements IntegracaoDVR.IniciaMonitoramento

        ' A new thread is created only when none exists or the previous one has ended, so repeated
        ' calls do not start parallel loops.
        If thrMONITORAMENTO Is Nothing OrElse Not thrMONITORAMENTO.IsAlive Then
            thrMONITORAMENTO = New System.Threading.Thread(AddressOf ThreadMonitoramento)
            thrMONITORAMENTO.Start()
        End If

    End Sub

    Public Sub CancelarMonitoramento() Implements IntegracaoDVR.CancelarMonitoramento

        If Not thrMONITORAMENTO Is Nothing Then
            ' Abort raises ThreadAbortException inside the loop. RetornaUnicaImagem rethrows it
            ' and ThreadMonitoramento catches it, so the thread exits without logging.
            thrMONITORAMENTO.Abort()
            thrMONITORAMENTO = Nothing
        End If

    End Sub

    Private Sub ThreadMonitoramento()

        Try
            Dim Imagem As Drawing.Image
            ' RecebeuImagem handlers run on this background thread, not on the thread that called
            ' IniciaMonitoramento.
            While True


                ' Nothing comes back when all three snapshot attempts fail, and then no event is
                ' raised for this round.
                Imagem = RetornaUnicaImagem()
                If Not Imagem Is Nothing Then
                    RaiseEvent RecebeuImagem(Camera, Imagem)
                End If

                System.Threading.Thread.Sleep(TimeOut)

            End While
        Catch thrEX As Threading.ThreadAbortException
            ' Abort is the normal way out, so it is swallowed without logging. Any other exception
            ' is logged and also ends the loop.
            Exit Sub
        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Keeps the value of every response line whose key ends in _NAME. For example,
    ''' CAM1_NAME=Entrance adds Entrance. Lines without = are skipped.
    ''' </summary>
    Public Function RetornaCamerasDisponiveis() As String()

        Dim lista As New List(Of String)
        Dim Linha As String
        Dim PosSeparador As Integer
        Dim sr As New IO.StreamReader(New IO.MemoryStream(FazRequest("Cameras/GetCameras", "")))

        Do While Not sr.EndOfStream

            Linha = sr.ReadLine
            PosSeparador = Linha.IndexOf("="c)

            If PosSeparador > -1 Then

                ' Only the text before the first = is tested, so a value that itself contains = is
                ' kept whole.
                If Linha.Substring(0, PosSeparador).EndsWith("_NAME") Then
                    lista.Add(Linha.Substring(PosSeparador + 1))
                End If

            End If

        Loop

        Return lista.ToArray

    End Function

    ''' <summary>
    ''' Values of keys ending in NAME are appended as they are, and values of keys ending in VERSION
    ''' are appended after a space, in response line order. For example, API_NAME=X followed by
    ''' API_VERSION=2 gives "X 2".
    ''' </summary>
    Public Function RetornaVersaoAPI() As String

        Dim Valor As New Text.StringBuilder
        Dim Linha As String
        Dim PosSeparador As Integer
        Dim sr As New IO.StreamReader(New IO.MemoryStream(FazRequest("GetAPIVersion", "")))

        Do While Not sr.EndOfStream

            Linha = sr.ReadLine
            PosSeparador = Linha.IndexOf("="c)

            If PosSeparador > -1 Then

                If Linha.Substring(0, PosSeparador).EndsWith("NAME") Then
                    Valor.Append(Linha.Substring(PosSeparador + 1))
                End If

                If Linha.Substring(0, PosSeparador).EndsWith("VERSION") Then
                    Valor.Append(" ")
                    Valor.Append(Linha.Substring(PosSeparador + 1))
                End If

            End If

        Loop

        Return Valor.ToString

    End Function

    ''' <summary>
    ''' Makes up to three snapshot requests and stops at the first body that decodes as an image. A
    ''' body that fails to decode is ignored and the request is retried. A failing request ends all
    ''' attempts, is logged, and the result is Nothing.
    ''' </summary>
    Public Function RetornaUnicaImagem() As Drawing.Image Implements IntegracaoDVR.RetornaUnicaImagem

        Dim img As Drawing.Image = Nothing
        Dim ms As IO.MemoryStream

        Try
            For I As Integer = 1 To 3
                ' Camera is escaped here because FazRequest appends Parametros to the URL
                ' unchanged.
                ms = New IO.MemoryStream(FazRequest("Cameras/GetSnapshot", "&Camera=" & Uri.EscapeDataString(Camera)))
                Try
                    img = Drawing.Image.FromStream(ms)
                Catch ex As Exception

                End Try

                If Not img Is Nothing Then
                    Exit For
                End If
            Next
        Catch thrEx As Threading.ThreadAbortException
            ' Rethrown so that an abort from CancelarMonitoramento reaches ThreadMonitoramento and
            ' ends the loop instead of being logged as an error.
            Throw
        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
        End Try


        Return img

    End Function

    Private Function FazRequest(ByVal pagina As String, ByVal Parametros As String) As Byte()

        Dim streamIN As IO.Stream
        Dim retorno As Byte()
        Dim buffer As Byte()
        Dim ms As IO.MemoryStream
        Dim qtd As Integer
        Dim wreq As Net.HttpWebRequest
        Dim wres As Net.HttpWebResponse
        Dim URL As String

        ' Parametros is appended after the fixed query, so callers must begin it with & and escape
        ' their own values. Credentials are added only when they are non-empty.
        URL = "http://" & IP & ":" & Porta.ToString & "/Interface/" & pagina & "?ResponseFormat=Text"

        If Not String.IsNullOrEmpty(Usuario) Then
            URL &= "&AuthUser=" & Uri.EscapeDataString(Usuario)
        End If

        If Not String.IsNullOrEmpty(Senha) Then
            URL &= "&AuthPass=" & Uri.EscapeDataString(Senha)
        End If

        If Not String.IsNullOrEmpty(Parametros) Then
            URL &= Parametros
        End If

        wreq = CType(Net.WebRequest.Create(URL), Net.HttpWebRequest)
        wreq.Method = "GET"
        wreq.KeepAlive = True

        wres = CType(wreq.GetResponse, Net.HttpWebResponse)

        streamIN = wres.GetResponseStream

        ms = New IO.MemoryStream

        ReDim buffer(4095)

        ' Copies the response in chunks of up to 4096 bytes until Read returns 0, since its length
        ' is not known in advance.
        Do

            qtd = streamIN.Read(buffer, 0, 4096)
            If qtd > 0 Then
                ms.Write(buffer, 0, qtd)
            End If

        Loop While qtd > 0

        ' Sizes the result to exactly ms.Length. An empty body gives ReDim retorno(-1), which is
        ' an empty array.
        ReDim retorno(CInt(ms.Length - 1))
        ms.Seek(0, IO.SeekOrigin.Begin)
        ms.Read(retorno, 0, CInt(ms.Length))
        ms.Close()
        ms.Dispose()
        streamIN.Close()
        streamIN.Dispose()
        wres.Close()

        Return retorno

    End Function

    ''' <summary>
    ''' Joins the fields with | in the order Servidor, Porta, Usuario, Senha, Camera. For example,
    ''' server srv, port 80, empty user and password, and camera 1 give "srv|80|||1".
    ''' </summary>
    Private Function ConfigToString(ByVal configs As stuCONFIGS) As String

        Dim retorno As New List(Of String)

        With configs

            retorno.Add(.Servidor)
            retorno.Add(.Porta.ToString)
            retorno.Add(.Usuario)
            retorno.Add(.Senha)
            retorno.Add(.Camera)

        End With

        Return String.Join("|", retorno.ToArray)

    End Function

    ''' <summary>
    ''' Reads the parts back by position. The string needs at least five parts and a numeric second
    ''' part; otherwise the indexing or CInt throws.
    ''' </summary>
    Private Function StringToConfig(ByVal configs As String) As stuCONFIGS

        Dim retorno As New stuCONFIGS
        Dim partes() As String = configs.Split("|"c)

        With retorno
            .Servidor = partes(0)
            .Porta = CInt(partes(1))
            .Usuario = partes(2)
            .Senha = partes(3)
            .Camera = partes(4)
        End With

        Return retorno

    End Function

    ''' <summary>
    ''' Checks run in this order: a current user with a non-zero ID, a non-empty Servidor, a
    ''' non-zero Porta, a non-empty Camera, then AntiSQLIn on each text field. Usuario and Senha may
    ''' be empty. The result is OK only when the update changes at least one row with the given id.
    ''' </summary>
    Public Function SalvarConfigs(ByVal CameraID As Integer, ByVal Configs As stuCONFIGS) As ResultadoGravacaoConfigs

        ' This local Usuario hides the class property of the same name for the rest of the method.
        Dim Usuario As Usuarios.stuUSUARIOS = minhaSESSAO.DadosUsuario
        If Usuario.ID = 0 Then Return ResultadoGravacaoConfigs.UsuarioNaoEncontrado

        If String.IsNullOrEmpty(Configs.Servidor) Then Return ResultadoGravacaoConfigs.ServidorVazio
        If Configs.Porta = 0 Then Return ResultadoGravacaoConfigs.PortaVazia
        If String.IsNullOrEmpty(Configs.Camera) Then Return ResultadoGravacaoConfigs.CameraVazia

        Dim db As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)

        If db.AntiSQLIn(Configs.Servidor) Then Return ResultadoGravacaoConfigs.ServidorCaracteresInvalidos
        If db.AntiSQLIn(Configs.Usuario) Then Return ResultadoGravacaoConfigs.UsuarioCaracteresInvalidos
        If db.AntiSQLIn(Configs.Senha) Then Return ResultadoGravacaoConfigs.SenhaCaracteresInvalidos
        If db.AntiSQLIn(Configs.Camera) Then Return ResultadoGravacaoConfigs.CameraCaracteresInvalidos

        With db

            .Inicia_Update("cameras")
            .Insere_Campo("configs", ConfigToString(Configs), Galnelia.DBA.TiposCampos.Texto)
            .Insere_Where("id", CameraID, Galnelia.DBA.TiposCampos.Numerico, "=")

            If .Atualiza > 0 Then
                Return ResultadoGravacaoConfigs.OK
            End If

        End With

        Return ResultadoGravacaoConfigs.RegistroNaoEncontrado

    End Function

    ''' <summary>
    ''' When no row matches or configs is null, the result is a default stuCONFIGS with Nothing
    ''' strings and Porta 0.
    ''' </summary>
    Public Function RetornaConfigs(ByVal CameraID As Integer) As stuCONFIGS

        Dim configs As New stuCONFIGS
        Dim db As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)

        Using RS As Data.DataTable = db.RetornaTabela("select configs from cameras where id = " & CameraID.ToString, 0)
            If RS.Rows.Count > 0 Then
                If Not RS.Rows(0)("configs") Is DBNull.Value Then
                    configs = StringToConfig(RS.Rows(0)("configs").ToString)
                End If
            End If
        End Using

        Return configs

    End Function

End Class
