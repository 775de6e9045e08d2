' STAND-IN for the MCA terminal SecMCANet drives (a device on the network), which can't be had here:
' a small TCP server on 127.0.0.1, started by a test, that speaks the terminal's framed protocol.
' Each frame is 9,8,2,1, the terminal number (2 bytes), the command, the data length (2 bytes), the
' sum of all those bytes and the data mod 256, then the data. The terminal checks the constant, the
' checksum and its number, keeps what it is sent (settings, clock, templates, schedules, people,
' firmware, online answers) and answers commands below 170 with an acknowledgement (9,8,2,2, number,
' command, status) and the others with a data frame. Its stored records go out packet by packet;
' a deleted packet can be recovered. A test makes it push online records (171), turns (172) and
' polling requests (175).
Imports System.Net.Sockets

Public Class TerminalMcaNetSimulado
    Inherits ServidorTcpLocal

    Public Codigo As Integer
    Public Configuracao As Byte() = New Byte(30) {}
    Public Relogio As Date
    Public VersaoFirmware As String = ""
    Public Firmware As Byte()
    Public RegistrosPorPacote As Integer = 10
    ''' <summary>
    ''' Number → template and the time it was stored.
    ''' </summary>
    Public ReadOnly Digitais As New SortedDictionary(Of Integer, Tuple(Of Byte(), Date))
    Public ReadOnly Horarios As New List(Of Byte())
    Public ReadOnly Pessoas As New List(Of Byte())
    Public ReadOnly RespostasOnline As New List(Of Byte())
    Public Pollings As Integer
    ''' <summary>
    ''' False: takes commands but sends no reply. ChecksumErrado: data frames carry a wrong sum.
    ''' </summary>
    Public Responde As Boolean = True
    Public ChecksumErrado As Boolean

    Private ReadOnly _registros As New List(Of Byte())
    Private ReadOnly _apagados As New List(Of Byte())
    Private _ultimoPacote As Integer
    Private _firmware As Byte()
    Private _fluxo As NetworkStream

    ''' <summary>
    ''' Listens on the first free port from 23100 (the settings keep the port as a Short).
    ''' </summary>
    Public Sub New(numero As Integer)
        MyBase.New(23100)
        Codigo = numero
    End Sub

    Public ReadOnly Property RegistrosGuardados As Integer
        Get
            SyncLock _registros
                Return _registros.Count
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' A pass the terminal recorded: kept in the 171 layout.
    ''' </summary>
    Public Sub GuardarRegistro(identificador As String, dataHora As Date, saida As Boolean, periferico As Byte)
        SyncLock _registros
            _registros.Add(Registro(identificador, dataHora, saida, periferico))
        End SyncLock
    End Sub

    Public Sub ApresentarCartao(identificador As String, dataHora As Date, saida As Boolean, periferico As Byte)
        Enviar(171, Registro(identificador, dataHora, saida, periferico))
    End Sub

    Public Sub GirarBraco(saida As Boolean)
        Enviar(172, {CByte(If(saida, 1, 0))})
    End Sub

    Public Sub PedirPolling()
        Enviar(175, {})
    End Sub

    Private Shared Function Registro(identificador As String, dataHora As Date, saida As Boolean, periferico As Byte) As Byte()
        Dim dados As New List(Of Byte)(Text.Encoding.ASCII.GetBytes(identificador))
        dados.AddRange({CByte(0), CByte(dataHora.Day), CByte(dataHora.Month), CByte(dataHora.Year - 2000), CByte(dataHora.Hour), CByte(dataHora.Minute),
                        CByte(dataHora.Second), CByte(If(saida, 1, 0)), periferico})
        Return dados.ToArray()
    End Function

    Protected Overrides Sub Conversar(cliente As TcpClient)
        Using cliente
            Dim fluxo = cliente.GetStream()
            _fluxo = fluxo
            Dim cabecalho(9) As Byte
            Try
                While Ler(fluxo, cabecalho)
                    Dim dados(cabecalho(7) * 256 + cabecalho(8) - 1) As Byte
                    If Not Ler(fluxo, dados) Then Exit While
                    Processar(cabecalho, dados)
                End While
            Catch ex As Exception
            End Try
        End Using
    End Sub

    Private Shared Function Ler(fluxo As NetworkStream, buffer As Byte()) As Boolean
        Dim lidos As Integer
        While lidos < buffer.Length
            Dim n = fluxo.Read(buffer, lidos, buffer.Length - lidos)
            If n <= 0 Then Return False
            lidos += n
        End While
        Return True
    End Function

    Private Shared Function Numero(dados As Byte(), inicio As Integer) As Integer
        Return ((dados(inicio) * 256 + dados(inicio + 1)) * 256 + dados(inicio + 2)) * 256 + dados(inicio + 3)
    End Function

    Private Sub Processar(cabecalho As Byte(), dados As Byte())
        Dim comando = cabecalho(6)
        Dim resposta As Byte() = Nothing
        Dim status As Byte = 0

        If Not (cabecalho(0) = 9 AndAlso cabecalho(1) = 8 AndAlso cabecalho(2) = 2 AndAlso cabecalho(3) = 1) Then
            status = 2
        ElseIf (cabecalho.Take(9).Sum(Function(b) CInt(b)) + dados.Sum(Function(b) CInt(b))) Mod 256 <> cabecalho(9) Then
            status = 6
        ElseIf cabecalho(4) * 256 + cabecalho(5) <> Codigo Then
            status = 7
        Else
            SyncLock _registros
                Select Case comando
                    Case 0
                        If dados.Length <> 31 Then status = 4 Else Configuracao = dados
                    Case 1
                        RespostasOnline.Add(dados)
                        Return
                    Case 2
                        Relogio = New Date(2000 + dados(2), dados(1), dados(0), dados(3), dados(4), dados(5))
                    Case 3
                        _apagados.AddRange(_registros.Take(_ultimoPacote))
                        _registros.RemoveRange(0, _ultimoPacote)
                        _ultimoPacote = 0
                    Case 4
                        _registros.InsertRange(0, _apagados)
                        _apagados.Clear()
                    Case 5
                        Pollings += 1
                        Return
                    Case 6
                        If Digitais.ContainsKey(Numero(dados, 0)) Then
                            status = 9
                        Else
                            Digitais(Numero(dados, 0)) = Tuple.Create(dados.Skip(6).Take(dados(4) * 256 + dados(5)).ToArray(), Now)
                        End If
                    Case 7
                        Digitais.Remove(Numero(dados, 0))
                    Case 8
                        Digitais.Clear()
                    Case 9
                        Dim total = Numero(dados, 0), inicio = Numero(dados, 4), tamanho = dados(8) * 256 + dados(9)
                        If inicio = 0 Then _firmware = New Byte(total - 1) {}
                        If _firmware Is Nothing OrElse inicio + tamanho > _firmware.Length Then
                            status = 10
                        Else
                            Array.Copy(dados, 10, _firmware, inicio, tamanho)
                            If inicio + tamanho = total Then Firmware = _firmware
                        End If
                    Case 10
                        If (dados(0) And 1) = 1 Then Pessoas.Clear()
                        For i = 0 To dados(1) - 1
                            Pessoas.Add(dados.Skip(6 + i * 74).Take(74).ToArray())
                        Next
                    Case 11
                        If (dados(0) And 1) = 1 Then Horarios.Clear()
                        For i = 0 To dados(1) - 1
                            Horarios.Add(dados.Skip(6 + i * 7).Take(7).ToArray())
                        Next
                    Case 170
                        resposta = Configuracao
                    Case 173
                        resposta = BitConverter.GetBytes(_registros.Count).Reverse().ToArray()
                    Case 174
                        _ultimoPacote = Math.Min(RegistrosPorPacote, _registros.Count)
                        resposta = {CByte(_ultimoPacote)}.Concat(_registros.Take(_ultimoPacote).SelectMany(Function(r) r)).ToArray()
                    Case 176
                        Dim pagina = Digitais.Skip(dados(0) * 256 + dados(1)).Take(40).ToList()
                        resposta = {CByte(pagina.Count)}.Concat(pagina.SelectMany(
                            Function(d) BitConverter.GetBytes(d.Key).Reverse().Concat({CByte(d.Value.Item2.Day), CByte(d.Value.Item2.Month),
                                        CByte(d.Value.Item2.Year - 2000), CByte(d.Value.Item2.Hour), CByte(d.Value.Item2.Minute), CByte(d.Value.Item2.Second)}))).ToArray()
                    Case 177
                        Dim template = If(Digitais.ContainsKey(Numero(dados, 0)), Digitais(Numero(dados, 0)).Item1, New Byte() {})
                        resposta = dados.Concat({CByte(0), CByte(0), CByte(template.Length \ 256), CByte(template.Length Mod 256)}).Concat(template).ToArray()
                    Case 178
                        resposta = Text.Encoding.ASCII.GetBytes(VersaoFirmware)
                    Case 179
                        resposta = {Configuracao(17), CByte(Digitais.Count \ 256), CByte(Digitais.Count Mod 256)}
                    Case Else
                        status = 5
                End Select
            End SyncLock
        End If

        If Not Responde Then Return
        If comando >= 170 AndAlso status = 0 Then
            Enviar(comando, resposta)
        Else
            Dim ack As Byte() = {9, 8, 2, 2, CByte(Codigo \ 256), CByte(Codigo Mod 256), comando, status, 0, 0}
            ack(9) = CByte(ack.Sum(Function(b) CInt(b)) Mod 256)
            Escrever(ack)
        End If
    End Sub

    Private Sub Enviar(comando As Byte, dados As Byte())
        Dim frame As New List(Of Byte) From {9, 8, 2, 1, CByte(Codigo \ 256), CByte(Codigo Mod 256), comando, CByte(dados.Length \ 256), CByte(dados.Length Mod 256)}
        frame.Add(CByte((frame.Sum(Function(b) CInt(b)) + dados.Sum(Function(b) CInt(b)) + If(ChecksumErrado, 1, 0)) Mod 256))
        frame.AddRange(dados)
        Escrever(frame.ToArray())
    End Sub

    Private Sub Escrever(bytes As Byte())
        SyncLock Me
            _fluxo.Write(bytes, 0, bytes.Length)
        End SyncLock
    End Sub

End Class
