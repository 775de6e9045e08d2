' STAND-IN for the DVR servers the Seventh and Digifort classes talk to over HTTP, which can't be
' had here. It listens on 127.0.0.1 (a free port) and answers their requests for the cameras a
' test put in Cameras: Seventh's /camerasnomes.cgi, /camera.cgi?camera=N, /servidor.cgi and
' /protocolo.cgi behind Basic authentication, handing out a SessaoId cookie and counting the
' requests that send it back; Digifort's /Interface/Cameras/GetCameras, /Interface/GetAPIVersion
' and /Interface/Cameras/GetSnapshot with ResponseFormat=Text, AuthUser and AuthPass. A snapshot
' is a JPEG it draws, filled with the camera's colour (CorDaCamera).
Imports System.Drawing
Imports System.Net
Imports System.Text

Namespace Global.Substitutos

    Public Class ServidorDVR
        Implements IDisposable

        Public ReadOnly Cameras As New List(Of String)
        Public Property NomeServidor As String = "Servidor DVR"
        Public Property VersaoProtocolo As String = "1.0"
        Public ReadOnly Property Porta As Integer
        ''' <summary>Requests that came back with the session cookie handed out earlier.</summary>
        Public Property RequisicoesComSessao As Integer

        Private ReadOnly mUsuario, mSenha As String
        Private ReadOnly mOuvinte As New HttpListener
        Private mSessao As String

        Public Sub New(Usuario As String, Senha As String)
            mUsuario = Usuario
            mSenha = Senha
            Dim livre As New Sockets.TcpListener(IPAddress.Loopback, 0)
            livre.Start()
            Porta = CType(livre.LocalEndpoint, IPEndPoint).Port
            livre.Stop()
            mOuvinte.Prefixes.Add("http://127.0.0.1:" & Porta & "/")
            mOuvinte.Start()
            Dim t As New Threading.Thread(AddressOf Atender) With {.IsBackground = True}
            t.Start()
        End Sub

        Public Shared Function CorDaCamera(Indice As Integer) As Color
            Return Color.FromArgb(255, (Indice * 80) Mod 256, 255 - (Indice * 50) Mod 256, 40)
        End Function

        Private Sub Atender()
            Do
                Dim contexto As HttpListenerContext
                Try
                    contexto = mOuvinte.GetContext()
                Catch
                    Exit Do
                End Try
                Try
                    Responder(contexto)
                Catch
                    contexto.Response.StatusCode = 500
                End Try
                contexto.Response.Close()
            Loop
        End Sub

        Private Sub Responder(c As HttpListenerContext)
            Dim q = c.Request.QueryString
            Dim caminho As String = c.Request.Url.AbsolutePath
            Dim corpo As Byte() = Nothing

            If caminho.StartsWith("/Interface/") Then
                If q("ResponseFormat") <> "Text" OrElse q("AuthUser") <> mUsuario OrElse q("AuthPass") <> mSenha Then
                    c.Response.StatusCode = 401 : Exit Sub
                End If
                Select Case caminho
                    Case "/Interface/Cameras/GetCameras"
                        Dim linhas As New StringBuilder("CAMERAS_COUNT=" & Cameras.Count & vbCrLf)
                        For i = 0 To Cameras.Count - 1
                            ' Every camera is listed as active, whatever a test does, unlike a
                            ' real server, which reports whether each camera is active.
                            linhas.Append("CAMERA" & (i + 1) & "_NAME=" & Cameras(i) & vbCrLf & "CAMERA" & (i + 1) & "_ACTIVE=TRUE" & vbCrLf)
                        Next
                        corpo = Encoding.UTF8.GetBytes(linhas.ToString)
                    Case "/Interface/GetAPIVersion"
                        corpo = Encoding.UTF8.GetBytes("API_NAME=" & NomeServidor & vbCrLf & "API_VERSION=" & VersaoProtocolo & vbCrLf)
                    Case "/Interface/Cameras/GetSnapshot"
                        corpo = Imagem(Cameras.IndexOf(q("Camera")))
                End Select
            Else
                Dim esperado = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(mUsuario & ":" & mSenha))
                If c.Request.Headers("Authorization") <> esperado Then
                    c.Response.StatusCode = 401 : Exit Sub
                End If
                Dim cookie = c.Request.Cookies("SessaoId")
                If cookie IsNot Nothing AndAlso cookie.Value = mSessao Then
                    RequisicoesComSessao += 1
                Else
                    mSessao = Guid.NewGuid().ToString("N")
                End If
                c.Response.AppendHeader("Set-Cookie", "SessaoId=" & mSessao & "; Path=/")
                Select Case caminho
                    Case "/camerasnomes.cgi"
                        corpo = Encoding.UTF8.GetBytes(String.Join("&", Cameras.Select(Function(n, i) (i + 1) & "=" & n)))
                    Case "/camera.cgi"
                        Dim n As Integer
                        If Integer.TryParse(q("camera"), n) Then corpo = Imagem(n - 1)
                    Case "/servidor.cgi"
                        corpo = Encoding.UTF8.GetBytes(NomeServidor)
                    Case "/protocolo.cgi"
                        corpo = Encoding.UTF8.GetBytes(VersaoProtocolo)
                End Select
            End If

            If corpo Is Nothing Then
                c.Response.StatusCode = 404
            Else
                c.Response.ContentLength64 = corpo.Length
                c.Response.OutputStream.Write(corpo, 0, corpo.Length)
            End If
        End Sub

        ''' <summary>
        ''' Each snapshot is a plain 64 x 48 JPEG filled with the camera's colour from CorDaCamera,
        ''' unlike a real DVR, whose snapshot is a frame taken from the camera; an index outside
        ''' Cameras gives Nothing, which Responder turns into a 404.
        ''' </summary>
        Private Function Imagem(Indice As Integer) As Byte()
            If Indice < 0 OrElse Indice >= Cameras.Count Then Return Nothing
            Using bmp As New Bitmap(64, 48), g = Graphics.FromImage(bmp), ms As New IO.MemoryStream
                g.Clear(CorDaCamera(Indice))
                bmp.Save(ms, Imaging.ImageFormat.Jpeg)
                Return ms.ToArray
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            mOuvinte.Close()
        End Sub

    End Class

End Namespace
