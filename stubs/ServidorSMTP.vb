' STAND-IN for the SMTP server the e-mail settings point at, which can't be had here: a small SMTP
' receiver on 127.0.0.1, started by a test. It takes AUTH LOGIN, MAIL FROM, RCPT TO and DATA, and
' keeps each message received (user, sender, recipients and the raw message text).
Imports System.Net.Sockets

Public Class ServidorSMTP
    Inherits ServidorTcpLocal

    Public Class Mensagem
        Public Usuario As String
        Public Remetente As String
        Public ReadOnly Destinatarios As New List(Of String)
        Public Texto As String
    End Class

    Public ReadOnly Mensagens As New List(Of Mensagem)

    Protected Overrides Sub Conversar(ByVal Cliente As TcpClient)
        Using mCliente = Cliente, mFluxo = mCliente.GetStream()
            Dim mLeitor As New IO.StreamReader(mFluxo, Text.Encoding.UTF8)
            Dim mEscritor As New IO.StreamWriter(mFluxo, Text.Encoding.ASCII) With {.AutoFlush = True, .NewLine = vbCrLf}
            Dim mAtual As New Mensagem
            mEscritor.WriteLine("220 127.0.0.1 SMTP")
            Do
                Dim mLinha As String = mLeitor.ReadLine()
                If mLinha Is Nothing Then Exit Do
                Dim mComando As String = mLinha.ToUpperInvariant()
                If mComando.StartsWith("EHLO") Then
                    mEscritor.WriteLine("250-127.0.0.1" & vbCrLf & "250 AUTH LOGIN")
                ElseIf mComando.StartsWith("AUTH LOGIN") Then
                    mEscritor.WriteLine("334 VXNlcm5hbWU6")
                    mAtual.Usuario = Text.Encoding.UTF8.GetString(Convert.FromBase64String(mLeitor.ReadLine()))
                    mEscritor.WriteLine("334 UGFzc3dvcmQ6")
                    ' The password is discarded and 235 always follows, so any credentials pass
                    ' here, unlike a real SMTP server, which answers 535 to wrong ones.
                    mLeitor.ReadLine()
                    mEscritor.WriteLine("235 Authenticated")
                ElseIf mComando.StartsWith("MAIL FROM:") Then
                    mAtual.Remetente = mLinha.Substring(10).Trim(" "c, "<"c, ">"c)
                    mEscritor.WriteLine("250 OK")
                ElseIf mComando.StartsWith("RCPT TO:") Then
                    mAtual.Destinatarios.Add(mLinha.Substring(8).Trim(" "c, "<"c, ">"c))
                    mEscritor.WriteLine("250 OK")
                ElseIf mComando = "DATA" Then
                    mEscritor.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                    Dim mTexto As New Text.StringBuilder
                    mLinha = mLeitor.ReadLine()
                    While mLinha IsNot Nothing AndAlso mLinha <> "."
                        mTexto.AppendLine(If(mLinha.StartsWith(".."), mLinha.Substring(1), mLinha))
                        mLinha = mLeitor.ReadLine()
                    End While
                    mAtual.Texto = mTexto.ToString()
                    SyncLock Mensagens
                        Mensagens.Add(mAtual)
                    End SyncLock
                    mAtual = New Mensagem With {.Usuario = mAtual.Usuario}
                    mEscritor.WriteLine("250 Queued")
                ElseIf mComando = "QUIT" Then
                    mEscritor.WriteLine("221 Bye")
                    Exit Do
                Else
                    ' Unknown commands also get 250 here, where a real SMTP server answers 500 or
                    ' 502.
                    mEscritor.WriteLine("250 OK")
                End If
            Loop
        End Using
    End Sub

End Class
