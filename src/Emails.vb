' Sends email over SMTP using the sender address, server, port, SSL flag and credentials read from
' the session's configuration. The single-address Enviar logs an error and returns for a blank
' address, otherwise it delegates to the list overload. That overload builds the message, adds
' file or stream attachments, and sends it through an SMTP client created for that call.
Option Explicit On
Option Strict On

Imports System.Net.Mail
Imports System.IO

Public Class Emails

    Private minhaSESSAO As Sessao

    Public Sub New(ByRef SessaoAtual As Sessao)

        minhaSESSAO = SessaoAtual

    End Sub

    Public Sub Enviar(endereco As String,
                      assunto As String,
                      texto As String,
                      arquivosAnexos() As Object)

        ' A blank or whitespace-only address is recorded through GravaErro instead of being sent,
        ' and no exception reaches the caller.
        If endereco.ToString.Trim = "" Then
            Dim vError As New Exception(String.Concat(minhaSESSAO.TraduzPalavra("Não foi possível enviar e-mail para a pessoa", False, False), "."))
            GravaErro(minhaSESSAO, vError)
            Exit Sub
        End If

        ' The single address is wrapped in a one-item list and always sent as plain text, since
        ' html is passed as False.
        Enviar(New List(Of String) From {endereco}, assunto, texto, arquivosAnexos, False)
    End Sub

    Public Sub Enviar(listaDeEnderecos As List(Of String), assunto As String, texto As String, arquivosAnexos() As Object, html As Boolean)

        Dim enderecoOrigem As String = minhaSESSAO.LerConfig("Email_Endereco_Origem")

        ' The first list entry becomes the message's initial recipient, so an empty list makes
        ' listaDeEnderecos(0) throw.
        Using email As New MailMessage(enderecoOrigem, listaDeEnderecos(0))

            Dim smtp As SmtpClient = CriarClienteSmtp()

            Using smtp

                ' Entries from index 1 onward are added as further To recipients.
                For i As Integer = 1 To listaDeEnderecos.Count - 1
                    email.[To].Add(listaDeEnderecos(i))
                Next

                If html Then email.IsBodyHtml = True

                email.Subject = assunto
                email.Body = texto

                ' Add any attachments specified by the caller, if any.
                ' These can be either paths to files, or open streams that contain binary data.
                AdicionarAnexos(email, arquivosAnexos)

                ' Do the send.
                smtp.Send(email)

            End Using

        End Using

    End Sub

    Private Sub AdicionarAnexos(email As MailMessage, arquivosAnexos() As Object)
        If arquivosAnexos Is Nothing Then Return
        For v = 0 To arquivosAnexos.Length - 1
            ' A String is treated as a file path and skipped silently when the file does not
            ' exist; any other element is cast to MemoryStream, so another type throws
            ' InvalidCastException.
            If TypeOf arquivosAnexos(v) Is String Then
                Dim caminhoArquivo As String = CType(arquivosAnexos(v), String)
                If File.Exists(caminhoArquivo) Then
                    email.Attachments.Add(New Attachment(caminhoArquivo))
                End If
            Else
                Dim arquivo As MemoryStream = CType(arquivosAnexos(v), MemoryStream)
                email.Attachments.Add(New Attachment(arquivo, String.Empty))
            End If
        Next
    End Sub

    Private Function CriarClienteSmtp() As SmtpClient
        Dim srvSMTP As String = minhaSESSAO.LerConfig("Email_Servidor_SMTP")
        Dim srvUser As String = minhaSESSAO.LerConfig("Email_Credencial_Usuario")
        Dim srvPass As String = minhaSESSAO.LerConfig("Email_Credencial_Senha")

        Dim smtp As New System.Net.Mail.SmtpClient(srvSMTP)
        ' The comparison is case-sensitive, so "True" enables SSL but "true" leaves it off.
        smtp.EnableSsl = minhaSESSAO.LerConfig("Email_Usar_SSL").Equals("True")

        Dim porta As String = minhaSESSAO.LerConfig("Email_Porta_SMTP")
        Dim outPorta As Integer = 0
        ' The port is set only when the setting parses as an integer, e.g. "587" gives 587;
        ' otherwise the client keeps its default port.
        If Not porta = "" AndAlso Integer.TryParse(porta, outPorta) Then
            smtp.Port = outPorta
        End If

        smtp.Credentials = New System.Net.NetworkCredential(srvUser, srvPass)
        Return smtp
    End Function

End Class
