' STAND-IN for the Tecnibra TCA IHM terminal (a device), which can't be had here: a TCP server on
' 127.0.0.1 at the terminal's fixed port 2051, started by a test. It speaks the ASCII protocol as
' TecnibraIHMSocket uses it: lines end in CR and start "NN;CC;" (terminal number, command). It keeps
' each line received and answers a command with its first 6 characters; "NN;13;" (stored records)
' is answered with the records a test put in Registros, joined by "|". SolicitarAcesso sends an
' access request: its "NN;15;" head line and, once the host acknowledges it with that prefix, the
' rest, padded to the 415 characters the host reads. Avisar sends raw text (a reset is "$"; the host
' echoes it back, which is not kept).
Imports System.Net
Imports System.Net.Sockets

Public Class TerminalTecnibraIHM
    Implements IDisposable

    Public ReadOnly Recebidos As New List(Of String)
    Public ReadOnly Registros As New List(Of String)
    Private ReadOnly mOuvinte As New TcpListener(IPAddress.Loopback, 2051)
    Private mCliente As TcpClient
    Private mResto As String

    Public Sub New()
        mOuvinte.Start()
        Dim mThread As New Threading.Thread(AddressOf Atender) With {.IsBackground = True}
        mThread.Start()
    End Sub

    Public Sub SolicitarAcesso(ByVal Cabecalho As String, ByVal Resto As String)
        mResto = Resto.PadRight(415 - Cabecalho.Length - 1)
        Avisar(Cabecalho & vbCr)
    End Sub

    Public Sub Avisar(ByVal Texto As String)
        Dim mBytes = Text.Encoding.ASCII.GetBytes(Texto)
        mCliente.GetStream().Write(mBytes, 0, mBytes.Length)
    End Sub

    Private Sub Atender()
        Dim mLinha As New Text.StringBuilder
        Try
            mCliente = mOuvinte.AcceptTcpClient()
            Do
                Dim mByte As Integer = mCliente.GetStream().ReadByte()
                If mByte = -1 Then Exit Do
                If mByte = 36 Then Continue Do
                If mByte <> 13 Then
                    mLinha.Append(Chr(mByte))
                    Continue Do
                End If
                Dim mComando As String = mLinha.ToString()
                mLinha.Length = 0
                SyncLock Recebidos
                    Recebidos.Add(mComando)
                End SyncLock
                If mComando.Length < 6 Then Continue Do
                If mComando.Substring(2, 4) = ";15;" Then
                    If mResto IsNot Nothing Then Avisar(mResto)
                    mResto = Nothing
                ElseIf mComando.Substring(2, 4) = ";13;" Then
                    Avisar(mComando.Substring(0, 6) & String.Join("|", Registros) & vbCr)
                Else
                    Avisar(mComando.Substring(0, 6) & vbCr)
                End If
            Loop
        Catch ex As Exception
            ' The connection was closed.
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mOuvinte.Stop()
        If mCliente IsNot Nothing Then mCliente.Close()
    End Sub

End Class
