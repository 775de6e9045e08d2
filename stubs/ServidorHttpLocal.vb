' STAND-IN base for the HTTP servers the library talks to (SMS gateway, the vendor's web site),
' which can't be reached here: a small HTTP listener on 127.0.0.1, started by a test, that hands
' each request (method, path with query, form fields of the body) to the stand-in's answer.
Imports System.Net

Public MustInherit Class ServidorHttpLocal
    Implements IDisposable

    Private ReadOnly mOuvinte As New HttpListener
    Public ReadOnly Property Endereco As String

    Public Sub New()
        Dim mPorta As New Sockets.TcpListener(IPAddress.Loopback, 0)
        mPorta.Start()
        Endereco = "http://127.0.0.1:" & CType(mPorta.LocalEndpoint, IPEndPoint).Port & "/"
        mPorta.Stop()
        mOuvinte.Prefixes.Add(Endereco)
        mOuvinte.Start()
        mOuvinte.BeginGetContext(AddressOf Atender, Nothing)
    End Sub

    ''' <summary>
    ''' Answers one request; campos holds the query and form fields.
    ''' </summary>
    Protected MustOverride Function Responder(ByVal Metodo As String, ByVal Caminho As String, ByVal Campos As Dictionary(Of String, String)) As String

    Private Sub Atender(ByVal Resultado As IAsyncResult)
        If Not mOuvinte.IsListening Then Return
        Dim mContexto = mOuvinte.EndGetContext(Resultado)
        mOuvinte.BeginGetContext(AddressOf Atender, Nothing)
        Dim mCorpo As String = New IO.StreamReader(mContexto.Request.InputStream, Text.Encoding.UTF8).ReadToEnd()
        Dim mCampos As New Dictionary(Of String, String)
        For Each mPar In (mContexto.Request.Url.Query.TrimStart("?"c) & "&" & mCorpo).Split("&"c)
            Dim mPartes = mPar.Split({"="c}, 2)
            If mPartes.Length = 2 Then mCampos(mPartes(0)) = Uri.UnescapeDataString(mPartes(1).Replace("+", " "))
        Next
        Dim mResposta As Byte()
        SyncLock Me
            mResposta = Text.Encoding.UTF8.GetBytes(Responder(mContexto.Request.HttpMethod, mContexto.Request.Url.PathAndQuery, mCampos))
        End SyncLock
        mContexto.Response.OutputStream.Write(mResposta, 0, mResposta.Length)
        mContexto.Response.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mOuvinte.Close()
    End Sub

End Class
