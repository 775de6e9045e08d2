' STAND-IN base for the devices and servers reached over TCP (controllers, terminals, SMTP), which
' can't be had here: a TCP server on 127.0.0.1, started by a test, that talks with each connection
' on a thread of its own.
Imports System.Net
Imports System.Net.Sockets

Public MustInherit Class ServidorTcpLocal
    Implements IDisposable

    Public ReadOnly Porta As Integer
    ''' <summary>The connections being talked with now.</summary>
    Public Abertas As Integer
    Private _servidor As TcpListener

    ''' <summary>
    ''' Listens on the first free port from PrimeiraPorta on (0: any port the system gives).
    ''' </summary>
    Public Sub New(Optional PrimeiraPorta As Integer = 0)
        For livre = PrimeiraPorta To PrimeiraPorta + 900
            Try
                _servidor = New TcpListener(IPAddress.Loopback, livre)
                _servidor.Start()
                Exit For
            Catch ex As SocketException
            End Try
        Next
        Porta = CType(_servidor.LocalEndpoint, IPEndPoint).Port
        Dim atendimento As New Threading.Thread(AddressOf Atender) With {.IsBackground = True}
        atendimento.Start()
    End Sub

    ''' <summary>
    ''' Talks with one connection.
    ''' </summary>
    Protected MustOverride Sub Conversar(cliente As TcpClient)

    ''' <summary>
    ''' Stops listening (Dispose too).
    ''' </summary>
    Public Sub Parar() Implements IDisposable.Dispose
        _servidor.Stop()
    End Sub

    Private Sub Atender()
        Try
            Do
                Dim cliente = _servidor.AcceptTcpClient()
                Threading.Interlocked.Increment(Abertas)
                Dim conversa As New Threading.Thread(Sub()
                                                         Try
                                                             Conversar(cliente)
                                                         Finally
                                                             Threading.Interlocked.Decrement(Abertas)
                                                         End Try
                                                     End Sub) With {.IsBackground = True}
                conversa.Start()
            Loop
        Catch ex As Exception
            ' Stopped.
        End Try
    End Sub

End Class
