Imports System.Text
Imports System.Collections.Generic
Imports System.Net
Imports System.IO
Imports System.Drawing
Imports System.Threading
Imports Galnelia.DBA

Public Class Seventh
    Implements IntegracaoDVR

    Private minhaSESSAO As Sessao

    ''' <summary>
    ''' Raised from the worker thread that ThreadMonitoramento runs on, so handlers run on that
    ''' thread and not on the caller's.
    ''' </summary>
    Public Event RecebeuImagem As IntegracaoDVR.RecebeuImagemEventHandler Implements IntegracaoDVR.RecebeuImagem

    Public Property IP As String Implements IntegracaoDVR.IP
    Public Property Porta As Integer Implements IntegracaoDVR.Porta
    Public Property Usuario As String Implements IntegracaoDVR.Usuario
    Public Property Senha As String Implements IntegracaoDVR.Senha
    Public Property Camera As String Implements IntegracaoDVR.Camera
    ''' <summary>
    ''' Pause in milliseconds between polls in ThreadMonitoramento, since it is passed straight to
    ''' Thread.Sleep; the default is 100.
    ''' </summary>
    Public Property TimeOut As Integer = 100 Implements IntegracaoDVR.TimeOut

    ''' <summary>
    ''' Holds the last "SessaoId" cookie that FazRequest received. CriaRequest adds it to every
    ''' later request because each request gets a fresh CookieContainer. The monitoring thread and
    ''' callers on other threads share this field.
    ''' </summary>
    Private cokSESSAO As Cookie = Nothing
    ''' <summary>
    ''' Holds the single polling thread; Nothing means no thread has been started, or it was
    ''' cancelled.
    ''' </summary>
    Private thrMONITORAMENTO As Thread

    Public Enum ResultadoGravacaoConfigs
        OK
        ServidorVazio
        ServidorCaracteresInvalidos
        PortaVazia
        UsuarioCaracteresInvalidos
        SenhaCaracteresInvalidos
        CameraVazia
        CameraCaracteresInvalidos
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum

    Public Structure stuCONFIGS
        Public Servidor As String
        Public Porta As Integer
        Public Usuario As String
        Public Senha As String
        Public Camera As String
    End Structure

    Sub New(ByVal SessaoAtual As Sessao)
        minhaSESSAO = SessaoAtual
    End Sub

    Public Sub IniciaMonitoramento() Implements IntegracaoDVR.IniciaMonitoramento
        ' A second call while a thread is stored does nothing, so each instance runs at most one
        ' poller.
        If thrMONITORAMENTO Is Nothing Then
            thrMONITORAMENTO = New Thread(AddressOf ThreadMonitoramento)
            thrMONITORAMENTO.Start()
        End If
    End Sub

    Public Sub CancelarMonitoramento() Implements IntegracaoDVR.CancelarMonitoramento
        If thrMONITORAMENTO IsNot Nothing Then
            thrMONITORAMENTO.Abort()
            ' Cleared so that a later IniciaMonitoramento call can start a new thread.
            thrMONITORAMENTO = Nothing
        End If
    End Sub

    Public Function RetornaCamerasDisponiveis() As String()
        Dim strCAMERAS As String = Encoding.UTF8.GetString(FazRequest("camerasnomes.cgi"))
        ' Splits the UTF-8 text on '&'. An empty response gives a one-element array holding an
        ' empty string.
        Dim arrCAMERAS As String() = strCAMERAS.Split(New Char() {"&"c})

        Return arrCAMERAS
    End Function

    Public Function RetornaUnicaImagem() As Image Implements IntegracaoDVR.RetornaUnicaImagem
        Dim imgCAMERA As Image = Nothing
        Dim strCAMERA As String = Camera

        Try
            ' Everything from the first '=' onward is dropped, so a Camera value of "2=Portaria"
            ' requests camera "2".
            Dim intFOO As Integer = strCAMERA.IndexOf("="c)

            If intFOO > -1 Then
                strCAMERA = strCAMERA.Substring(0, intFOO)
            End If

            ' Makes up to three attempts. If Image.FromStream can't decode a response, imgCAMERA
            ' stays Nothing and the loop tries again. A failed request leaves the loop for the
            ' outer handler, which logs it and returns Nothing.
            For i As Integer = 1 To 3
                Dim msMEMORIA As New MemoryStream(FazRequest("camera.cgi?camera=" & strCAMERA))

                Try
                    imgCAMERA = Image.FromStream(msMEMORIA)
                Catch ex As Exception
                    'Fazer nada
                End Try

                If imgCAMERA IsNot Nothing Then
                    Exit For
                End If
            Next
        Catch ex As ThreadAbortException
            ' Rethrown so that an abort from CancelarMonitoramento reaches ThreadMonitoramento
            ' instead of being logged as an error and swallowed here.
            Throw
        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
        End Try

        Return imgCAMERA
    End Function

    Public Function RetornaNomeServidor() As String
        Return Encoding.UTF8.GetString(FazRequest("servidor.cgi"))
    End Function

    Public Function RetornaVersaoProtocolo() As String
        Return Encoding.UTF8.GetString(FazRequest("protocolo.cgi"))
    End Function

    Public Function SalvarConfigs(CameraID As Integer, Configs As stuCONFIGS) As ResultadoGravacaoConfigs
        Dim usuSESSAO As Usuarios.stuUSUARIOS = minhaSESSAO.DadosUsuario

        ' Checks run in this order, and the first failure is returned. Usuario and Senha may be
        ' empty, but Servidor, Porta and Camera may not.
        If usuSESSAO.ID = 0 Then
            Return ResultadoGravacaoConfigs.UsuarioNaoEncontrado
        End If

        If String.IsNullOrEmpty(Configs.Servidor) Then
            Return ResultadoGravacaoConfigs.ServidorVazio
        End If

        ' For an Integer, Nothing compares as 0, so this rejects port 0.
        If Configs.Porta = Nothing Then
            Return ResultadoGravacaoConfigs.PortaVazia
        End If

        If String.IsNullOrEmpty(Configs.Camera) Then
            Return ResultadoGravacaoConfigs.CameraVazia
        End If

        Dim bd As IDBConnection = Cria_Database(minhaSESSAO)

        ' A field is rejected when bd.AntiSQLIn returns True for it or it contains '|'. The pipe
        ' matters because ConfigToString joins the fields with it and StringToConfig splits on it,
        ' so an embedded '|' would shift the fields read back.
        If bd.AntiSQLIn(Configs.Servidor) OrElse Configs.Servidor.Contains("|") Then
            Return ResultadoGravacaoConfigs.ServidorCaracteresInvalidos
        ElseIf bd.AntiSQLIn(Configs.Usuario) OrElse (Configs.Usuario IsNot Nothing AndAlso Configs.Usuario.Contains("|")) Then
            Return ResultadoGravacaoConfigs.UsuarioCaracteresInvalidos
        ElseIf bd.AntiSQLIn(Configs.Senha) OrElse (Configs.Senha IsNot Nothing AndAlso Configs.Senha.Contains("|")) Then
            Return ResultadoGravacaoConfigs.SenhaCaracteresInvalidos
        ElseIf bd.AntiSQLIn(Configs.Camera) OrElse Configs.Camera.Contains("|") Then
            Return ResultadoGravacaoConfigs.CameraCaracteresInvalidos
        End If

        bd.Inicia_Update("cameras")
        bd.Insere_Campo("configs", ConfigToString(Configs), TiposCampos.Text)
        bd.Insere_Where("id", CameraID, TiposCampos.Numero, "=")

        ' If Atualiza reports no affected rows, no camera row has that id.
        If bd.Atualiza > 0 Then
            Return ResultadoGravacaoConfigs.OK
        Else
            Return ResultadoGravacaoConfigs.RegistroNaoEncontrado
        End If
    End Function

    Public Function RetornaConfigs(CameraID As Integer) As stuCONFIGS
        ' Returned unchanged, with Nothing strings and Porta 0, when no row matches or its configs
        ' column is null.
        Dim configs As New stuCONFIGS

        Dim bd As IDBConnection = Cria_Database(minhaSESSAO)
        Using dtbTABELA As DataTable = bd.RetornaTabela("select configs from cameras where id = " & CameraID.ToString, 0)
            If dtbTABELA.Rows.Count > 0 Then
                If Not dtbTABELA.Rows(0)("configs") Is DBNull.Value Then
                    configs = StringToConfig(dtbTABELA.Rows(0)("configs").ToString)
                End If
            End If
        End Using

        Return configs
    End Function

    Private Sub ThreadMonitoramento()
        Try
            While True
                ' RetornaUnicaImagem logs its own errors and returns Nothing, so a failed frame is
                ' skipped and polling continues. An exception thrown by a RecebeuImagem handler is
                ' logged below and ends the loop.
                Dim imgCAMERA As Image = RetornaUnicaImagem()

                If imgCAMERA IsNot Nothing Then
                    RaiseEvent RecebeuImagem(Me.Camera, imgCAMERA)
                End If
                Thread.Sleep(TimeOut)
            End While
        Catch ex As ThreadAbortException
            'Fazer nada
        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
        End Try
    End Sub

    Private Function CriaRequest(url As String) As HttpWebRequest
        Dim requisicao As HttpWebRequest = HttpWebRequest.Create(url)
        Dim strCREDENCIAL As String = Usuario & ":" & Senha
        Dim strBASE64 As String = Convert.ToBase64String(Encoding.UTF8.GetBytes(strCREDENCIAL))

        requisicao.Method = "GET"
        requisicao.KeepAlive = True
        ' The Basic header goes out up front on every request, and the Credentials set below can
        ' still answer a server challenge.
        requisicao.Headers.Add("Authorization", "Basic " & strBASE64)
        ' A new container is created for each request, so the session survives between requests
        ' only through cokSESSAO.
        requisicao.CookieContainer = New CookieContainer

        If Not cokSESSAO Is Nothing Then
            requisicao.CookieContainer.Add(cokSESSAO) 'Quando ocorrer o login, adicionar o cookie no request
        End If

        requisicao.Credentials = New NetworkCredential(Usuario, Senha)

        Return requisicao
    End Function

    Private Function FazRequest(cgi As String) As Byte()
        ' GetResponse throws on connection failure or a non-success HTTP status, and that
        ' exception propagates to the caller.
        Dim requisicao As HttpWebRequest = CriaRequest("http://" & IP & ":" & Porta.ToString & "/" & cgi)
        Dim response As HttpWebResponse = requisicao.GetResponse

        ' The stored cookie is replaced only when the response carries one; otherwise the previous
        ' session cookie is kept.
        Dim cokRESPOSTA As Cookie = response.Cookies("SessaoId") 'Quando ocorrer o login, pegar o cookie do response.
        If cokRESPOSTA IsNot Nothing Then cokSESSAO = cokRESPOSTA
        Dim stream_RECEBIDO As Stream = response.GetResponseStream
        Dim stream_RETORNO As MemoryStream = New MemoryStream
        Dim bytBUFFER(4095) As Byte
        Dim int_RECEBIDO As Integer

        ' Copies the whole body in 4096-byte chunks until Read returns 0, which marks the end of
        ' the stream.
        Do
            int_RECEBIDO = stream_RECEBIDO.Read(bytBUFFER, 0, 4096)

            If int_RECEBIDO > 0 Then
                stream_RETORNO.Write(bytBUFFER, 0, int_RECEBIDO)
            End If
        Loop While int_RECEBIDO > 0

        Dim bytRETORNO() As Byte
        ' For an empty body the Length is 0, so the upper bound is -1 and the result is an empty
        ' array.
        ReDim bytRETORNO(CInt(stream_RETORNO.Length - 1))

        stream_RETORNO.Seek(0, SeekOrigin.Begin)
        stream_RETORNO.Read(bytRETORNO, 0, CInt(stream_RETORNO.Length))
        stream_RETORNO.Close()
        stream_RETORNO.Dispose()

        stream_RECEBIDO.Close()
        stream_RECEBIDO.Dispose()

        response.Close()

        Return bytRETORNO
    End Function

    Private Function ConfigToString(configs As stuCONFIGS) As String
        Dim list_AUX As New List(Of String)

        list_AUX.Add(configs.Servidor)
        list_AUX.Add(configs.Porta.ToString)
        list_AUX.Add(configs.Usuario)
        list_AUX.Add(configs.Senha)
        list_AUX.Add(configs.Camera)

        ' Example: Servidor "dvr.local", Porta 8080, Usuario "op", Senha "s" and Camera "1" give
        ' "dvr.local|8080|op|s|1". A Nothing field becomes an empty segment, so it reads back as
        ' "".
        Return String.Join("|", list_AUX.ToArray)
    End Function

    Private Function StringToConfig(configs As String) As stuCONFIGS
        ' Expects exactly the five fields in the order ConfigToString writes them. Fewer parts, or
        ' a non-numeric port, make the indexing or CInt throw.
        Dim saux As String() = configs.Split(New Char() {"|"c})
        Dim configsConvertido As New stuCONFIGS

        configsConvertido.Servidor = saux(0)
        configsConvertido.Porta = CInt(saux(1))
        configsConvertido.Usuario = saux(2)
        configsConvertido.Senha = saux(3)
        configsConvertido.Camera = saux(4)

        Return configsConvertido
    End Function

End Class
