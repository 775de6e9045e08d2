' STAND-IN for a Vetronic access device: a TCP server on 127.0.0.1 that a test starts. It speaks the
' online ASCII frames Vetronic builds ("pc;equip;0;command;...;" ended by CR), answering the
' reader-type reads and keeping the access answers, and the command lines of the vendor tools
' stand-in (stubs/Vetronic): it keeps the clock, schedules, people and set-up it was sent and hands
' over the punches a test stored. Frames and commands for other pc/equipment codes are refused.
' SolicitarAcesso, GirarBraco and AvisarRegistros send what the device sends to the online host.
Imports System.IO
Imports System.Net.Sockets

Public Class EquipamentoVetronic
    Inherits ServidorTcpLocal

    Public CodigoComputador As String = "1"
    Public CodigoEquipamento As String = "2"
    Public Modelo As String = "3"
    ''' <summary>
    ''' Reader type by parameter number (36, 46, 56: readers 1 to 3); a read of one not listed gets no answer.
    ''' </summary>
    Public TiposLeitores As New Dictionary(Of String, String) From {{"36", "2"}, {"46", "7"}, {"56", "3"}}
    Public DataHora As String
    Public Horarios As New List(Of String)
    Public Pessoas As New List(Of String)
    Public Configuracao As String
    Public Registros As New List(Of String)
    Public Respostas As New Concurrent.ConcurrentQueue(Of String)
    Public LeiturasParametros As Integer
    ''' <summary>
    ''' The device goes off the network right after handing over its punches.
    ''' </summary>
    Public DesligarAposColeta As Boolean

    Private _online As New List(Of NetworkStream)

    Public Sub SolicitarAcesso(nIdentificador As String, sentido As String, canal As Integer)
        EnviarOnline("1;" & nIdentificador & ";" & sentido & ";" & canal & ";")
    End Sub

    Public Sub GirarBraco(sentido As String, nIdentificador As String)
        EnviarOnline("6;" & sentido & ";" & nIdentificador & ";")
    End Sub

    Public Sub AvisarRegistros()
        EnviarOnline("2;")
    End Sub

    ''' <summary>
    ''' To the last host connected online, waiting up to 5 s for one.
    ''' </summary>
    Private Sub EnviarOnline(dados As String)
        Dim limite = Now.AddSeconds(5)
        Do While _online.Count = 0 AndAlso Now < limite
            Threading.Thread.Sleep(20)
        Loop
        Dim bytes = Text.Encoding.ASCII.GetBytes(CodigoComputador & ";" & CodigoEquipamento & ";0;" & dados & vbCr)
        SyncLock _online
            _online.Last().Write(bytes, 0, bytes.Length)
        End SyncLock
    End Sub

    Protected Overrides Sub Conversar(cliente As TcpClient)
        Dim fluxo = cliente.GetStream()
        SyncLock _online
            _online.Add(fluxo)
        End SyncLock
        Try
            Dim linha = LerLinha(fluxo)
            Do While linha IsNot Nothing
                If linha.StartsWith("/") Then
                    SyncLock _online
                        _online.Remove(fluxo)
                    End SyncLock
                    Ferramenta(linha.Split(" "c), fluxo)
                ElseIf linha <> "" Then
                    Online(linha.Split(";"c), fluxo)
                End If
                linha = LerLinha(fluxo)
            Loop
        Catch ex As IOException
        Finally
            SyncLock _online
                _online.Remove(fluxo)
            End SyncLock
            cliente.Close()
        End Try
    End Sub

    ''' <summary>
    ''' A line ends at CR (online frames) or LF (tool commands); Nothing when the peer closed.
    ''' </summary>
    Private Shared Function LerLinha(fluxo As NetworkStream) As String
        Dim bytes As New List(Of Byte)
        Dim lido = fluxo.ReadByte()
        Do While lido <> 13 AndAlso lido <> 10
            If lido < 0 Then Return Nothing
            bytes.Add(CByte(lido))
            lido = fluxo.ReadByte()
        Loop
        Return Text.Encoding.ASCII.GetString(bytes.ToArray())
    End Function

    Private Shared Sub Escrever(fluxo As NetworkStream, texto As String)
        Dim bytes = Text.Encoding.ASCII.GetBytes(texto)
        fluxo.Write(bytes, 0, bytes.Length)
    End Sub

    Private Sub Online(campos As String(), fluxo As NetworkStream)
        If campos(0) <> CodigoComputador OrElse campos(1) <> CodigoEquipamento Then Return
        If campos(3) = "7" AndAlso TiposLeitores.ContainsKey(campos(4)) Then
            Threading.Interlocked.Increment(LeiturasParametros)
            Escrever(fluxo, String.Join(";", campos.Take(5)) & ";" & TiposLeitores(campos(4)) & ";" & vbCr)
        ElseIf campos(3) = "51" Then
            Respostas.Enqueue(String.Join(";", campos.Skip(4)))
        End If
    End Sub

    ''' <summary>
    ''' "/command pc equip [args]", then lines up to "."; answered by lines, "." and OK/ERRO.
    ''' </summary>
    Private Sub Ferramenta(partes As String(), fluxo As NetworkStream)
        Dim linhas As New List(Of String), resposta As New List(Of String)
        Dim linha = LerLinha(fluxo)
        Do While linha IsNot Nothing AndAlso linha <> "."
            linhas.Add(linha)
            linha = LerLinha(fluxo)
        Loop

        Dim situacao = "OK"
        If partes(1) <> CodigoComputador OrElse partes(2) <> CodigoEquipamento Then
            situacao = "ERRO codigo"
        ElseIf partes(0) = "/edh" Then
            DataHora = partes(3) & " " & partes(4)
        ElseIf partes(0) = "/etj" Then
            Horarios = linhas
        ElseIf partes(0) = "/etc" Then
            Pessoas = linhas
        ElseIf partes(0) = "/cfg" Then
            Dim campos = linhas(0).Split(";"c)
            campos(2) = Modelo
            Configuracao = String.Join(";", campos)
            resposta.Add(Configuracao)
        ElseIf partes(0) = "/rdd" Then
            resposta.AddRange(Registros)
            Registros.Clear()
            If DesligarAposColeta Then Parar()
        End If

        resposta.Add(".")
        resposta.Add(situacao)
        Escrever(fluxo, String.Join(vbLf, resposta) & vbLf)
    End Sub

End Class
