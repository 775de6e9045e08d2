' STAND-IN for the SMS gateway (HTTP, form posts with dispatch=send / listReceived), which can't be
' reached here. It checks the account and code it was given, keeps each message sent, and lists
' the received messages a test put in Recebidas. Answers start with the gateway's 3-digit code:
' 000 sent, 990 authentication error, 300/301 received messages found / none.
Public Class GatewaySMS
    Inherits ServidorHttpLocal

    Private ReadOnly mConta, mSenha As String
    Public ReadOnly Enviadas As New List(Of Dictionary(Of String, String))
    Public ReadOnly Recebidas As New List(Of String)

    Public Sub New(ByVal Conta As String, ByVal Senha As String)
        mConta = Conta
        mSenha = Senha
    End Sub

    Protected Overrides Function Responder(ByVal Metodo As String, ByVal Caminho As String, ByVal Campos As Dictionary(Of String, String)) As String
        If Not Campos.ContainsKey("account") OrElse Campos("account") <> mConta OrElse Campos("code") <> mSenha Then
            Return "990 - Authentication Error"
        End If
        Select Case Campos("dispatch")
            Case "send"
                Enviadas.Add(Campos)
                Return "000 - Message Sent"
            Case "listReceived"
                If Recebidas.Count = 0 Then Return "301 - No received message found"
                Return "300 - Received messages found" & vbLf & String.Join(vbLf, Recebidas)
        End Select
        Return "900 - Unknown dispatch"
    End Function

End Class
