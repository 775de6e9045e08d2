' STAND-IN for the turnstile controller at the other end of the TCA line (see stubs/TCA/tca.c): a
' TCP server on 127.0.0.1 that a test starts. It hands out the packets a test queued, one a poll
' until confirmed, keeps the clock it was sent and lists the releases and denials it got. While
' Desligada it refuses every command, as a controller that stopped answering. The line number
' CqsTca opens is Porta - 30000 (PortaCOM one more).
Imports System.Net.Sockets

Public Class ControladoraTCA
    Inherits ServidorTcpLocal

    Public ReadOnly Pacotes As New Concurrent.ConcurrentQueue(Of Byte())
    Public ReadOnly Comandos As New Concurrent.ConcurrentQueue(Of String)
    Public DataHora As String
    Public Desligada As Boolean

    Protected Overrides Sub Conversar(cliente As TcpClient)
        Dim pacote As Byte() = Nothing
        Using leitor As New IO.StreamReader(cliente.GetStream(), Text.Encoding.ASCII),
              escritor As New IO.StreamWriter(cliente.GetStream(), Text.Encoding.ASCII) With {.AutoFlush = True, .NewLine = vbLf}
            Dim linha = leitor.ReadLine()
            Do While linha IsNot Nothing
                Dim partes = linha.Split(" "c)
                If Desligada Then
                    escritor.WriteLine("0")
                ElseIf partes(0) = "P" Then
                    escritor.WriteLine("1 " & If(Pacotes.IsEmpty, 48, 49))
                ElseIf partes(0) = "S" Then
                    escritor.WriteLine(If(Pacotes.TryPeek(pacote), "1 " & BitConverter.ToString(pacote).Replace("-", ""), "0"))
                Else
                    If partes(0) = "C" Then Pacotes.TryDequeue(pacote)
                    If partes(0) = "H" Then DataHora = partes(2) & " " & partes(3)
                    If partes(0) = "A" OrElse partes(0) = "N" Then Comandos.Enqueue(linha)
                    escritor.WriteLine("1")
                End If
                linha = leitor.ReadLine()
            Loop
        End Using
    End Sub

End Class
