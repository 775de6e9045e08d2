' STAND-IN for the access terminal the HenryPrimmeAcesso driver talks to (a device, not had here).
' A TCP server on 127.0.0.1 speaking the terminal's framed protocol: STX, body length low and high,
' body "index+COMMAND+code[+data]", XOR checksum of length and body, ETX. It holds settings,
' display messages, clock, users, cards, periods, schedules, fingerprints and punch records, and
' answers each command from what it holds: code 00 done, 26 not found / end of list, 27 template
' limit reached, 29 busy (for the next VezesOcupado frames of ComandoOcupado).
Imports System.Net.Sockets

Public Class SimuladorPrimmeAcesso
    Inherits ServidorTcpLocal

    Private mFluxo As NetworkStream
    Private ReadOnly mTrava As New Object

    ''' <summary>Every command received, as "COMMAND+data".</summary>
    Public ReadOnly Comandos As New List(Of String)
    Public ReadOnly Configuracoes As New Dictionary(Of String, String)
    Public Mensagens As String = ""
    Public DataHora As String = ""
    ''' <summary>Stored as sent, without the action letter: "index[name[validity[count[references".</summary>
    Public ReadOnly Usuarios As New List(Of String)
    ''' <summary>Stored as sent, without the action letter: "index[number[...".</summary>
    Public ReadOnly Cartoes As New List(Of String)
    Public ReadOnly Periodos As New List(Of String)
    Public ReadOnly Horarios As New List(Of String)
    ''' <summary>Templates (384 characters each, code page 1252) by identifier, in position order.</summary>
    Public ReadOnly Digitais As New Dictionary(Of String, List(Of String))
    Public LimiteDigitais As Integer = Integer.MaxValue
    ''' <summary>"index[event[number[dd/MM/yyyy HH:mm:ss[direction[...[peripheral"; Coletados holds the confirmed indexes.</summary>
    Public ReadOnly Registros As New List(Of String)
    Public ReadOnly Coletados As New HashSet(Of String)
    ''' <summary>The online replies (REON) received.</summary>
    Public ReadOnly RespostasOnline As New List(Of String)
    Public ComandoOcupado As String
    Public VezesOcupado As Integer

    ''' <summary>
    ''' Sends an online event (an access when it starts with "0]") on the open connection.
    ''' </summary>
    Public Sub EnviarEvento(ByVal Texto As String)
        Envia(mFluxo, "01+REON+00+" & Texto)
    End Sub

    Protected Overrides Sub Conversar(ByVal Cliente As TcpClient)
        Try
            Using Cliente
                Dim fluxo = Cliente.GetStream()
                mFluxo = fluxo
                Do
                    Dim cabecalho = Le(fluxo, 3)
                    If cabecalho Is Nothing Then Exit Do
                    Dim tamanho As Integer = cabecalho(1) + cabecalho(2) * 256
                    Dim resto = Le(fluxo, tamanho + 2)
                    If resto Is Nothing Then Exit Do
                    Dim soma As Byte = cabecalho(1) Xor cabecalho(2)
                    For i = 0 To tamanho - 1
                        soma = soma Xor resto(i)
                    Next
                    ' A frame that is not well formed gets no answer.
                    If cabecalho(0) <> 2 OrElse resto(tamanho) <> soma OrElse resto(tamanho + 1) <> 3 Then Continue Do

                    Dim partes = ENCODING_WINDOWS_1252.GetString(resto, 0, tamanho).Split({"+"c}, 4)
                    Dim dados As String = If(partes.Length > 3, partes(3), "")
                    Dim resposta As String
                    SyncLock Comandos
                        Comandos.Add(partes(1) & "+" & dados)
                        resposta = Responde(partes(1), dados)
                    End SyncLock
                    Envia(fluxo, partes(0) & "+" & partes(1) & "+" & resposta)
                Loop
            End Using
        Catch ex As Exception
            ' Connection dropped.
        End Try
    End Sub

    ''' <summary>
    ''' The code, followed by "+" and the data when there are any.
    ''' </summary>
    Private Function Responde(ByVal Comando As String, ByVal Dados As String) As String
        If Comando = ComandoOcupado AndAlso VezesOcupado > 0 Then
            VezesOcupado -= 1
            Return "29"
        End If

        Dim p As String() = Dados.Split("]"c)
        Select Case Comando
            Case "EC"
                For Each item In p
                    Dim chaveValor = item.Split("["c)
                    If chaveValor.Length > 1 Then Configuracoes(chaveValor(0)) = chaveValor(1)
                Next
            Case "RC"
                Return "00+" & String.Concat(p.Where(Function(k) Configuracoes.ContainsKey(k)).Select(Function(k) k & "[" & Configuracoes(k) & "]"))
            Case "EH"
                DataHora = Dados
            Case "EMSG"
                Mensagens = Dados
            Case "RMSG"
                Return "00+" & Mensagens
            Case "RQ"
                Dim valor As Integer
                Select Case Dados
                    Case "D" : valor = Digitais.Values.Sum(Function(l) l.Count)
                    Case "U" : valor = Usuarios.Count
                    Case "C" : valor = Cartoes.Count
                    Case "R" : valor = Registros.Count
                    Case "RNC" : valor = Registros.Where(Function(r) Not Coletados.Contains(Campo(r, 0))).Count
                End Select
                Return "00+" & Dados & "]" & valor
            Case "EPER" : Grava(Periodos, Dados, 1)
            Case "EHOR" : Grava(Horarios, Dados, 1)
            Case "EU" : Grava(Usuarios, Dados, 1)
            Case "ECAR" : Grava(Cartoes, Dados, 2)
            Case "RU"
                Return Lista(Usuarios.Skip(CInt(p(1))).Take(CInt(p(0))))
            Case "RCAR"
                If p.Length > 2 Then
                    Dim achados = Cartoes.Where(Function(c) Campo(c, 1) = p(2)).ToList()
                    If achados.Count = 0 Then Return "26"
                    Return Lista(achados)
                End If
                Return Lista(Cartoes.Skip(CInt(p(1))).Take(CInt(p(0))))
            Case "RD"
                If p(0) = "L" Then
                    Dim pagina = p(1).Split("}"c)
                    Dim ids = Digitais.Keys.Skip(CInt(pagina(1))).Take(CInt(pagina(0))).ToList()
                    If ids.Count = 0 Then Return "26"
                    Return "00+L]" & ids.Count & "+" & String.Join("]", ids)
                End If
                If Not Digitais.ContainsKey(p(1)) Then Return "26"
                Dim modelos = Digitais(p(1))
                Return "00+" & p(1) & "}" & modelos.Count & "}" & String.Concat(modelos.Select(Function(m, i) i & "{" & m))
            Case "ED"
                If Dados = "C" Then
                    Digitais.Clear()
                ElseIf p(0) = "E" Then
                    If Not Digitais.Remove(p(1)) Then Return "26"
                Else
                    ' "D]identifier}count}0{template1{template..."
                    Dim envio = Dados.Substring(2).Split({"}"c}, 3)
                    Dim novos As New List(Of String)
                    Dim resto = envio(2)
                    For i = 1 To CInt(envio(1))
                        resto = resto.Substring(resto.IndexOf("{"c) + 1)
                        novos.Add(resto.Substring(0, 384))
                        resto = resto.Substring(384)
                    Next
                    Dim outros = Digitais.Where(Function(d) d.Key <> envio(0)).Sum(Function(d) d.Value.Count)
                    If outros + novos.Count > LimiteDigitais Then Return "27"
                    Digitais(envio(0)) = novos
                End If
            Case "RR"
                ' "C]count]0" gives the records not yet confirmed, "T]count]start" those from an index on.
                Dim pendentes = Registros.Where(Function(r) If(p(0) = "T", CLng(Campo(r, 0)) >= CLng(p(2)), Not Coletados.Contains(Campo(r, 0))))
                Return Lista(pendentes.Take(CInt(p(1))))
            Case "ER"
                For Each indice In Dados.Substring(Dados.IndexOf("+"c) + 1).Split("]"c)
                    Coletados.Add(indice)
                Next
            Case "REON"
                RespostasOnline.Add(Dados)
        End Select
        Return "00"
    End Function

    ''' <summary>
    ''' Applies a list command "count+A[fields]A[fields...": I and A store the record (replacing the one
    ''' with the same key field), E removes it, L empties the list.
    ''' </summary>
    Private Sub Grava(ByVal Destino As List(Of String), ByVal Dados As String, ByVal CampoChave As Integer)
        For Each registro In Dados.Substring(Dados.IndexOf("+"c) + 1).Split("]"c)
            Dim campos = registro.Split("["c)
            If campos(0) = "L" Then
                Destino.Clear()
                Continue For
            End If
            Destino.RemoveAll(Function(r) Campo(r, CampoChave - 1) = campos(CampoChave))
            If campos(0) <> "E" Then Destino.Add(String.Join("[", campos.Skip(1)))
        Next
    End Sub

    Private Shared Function Lista(ByVal Itens As IEnumerable(Of String)) As String
        Return "00+" & Itens.Count & "+" & String.Join("]", Itens)
    End Function

    Private Shared Function Campo(ByVal Registro As String, ByVal Indice As Integer) As String
        Dim campos = Registro.Split("["c)
        Return If(Indice < campos.Length, campos(Indice), "")
    End Function

    Private Shared Function Le(ByVal Fluxo As NetworkStream, ByVal Quantidade As Integer) As Byte()
        Dim dados(Quantidade - 1) As Byte
        Dim lidos As Integer = 0
        While lidos < Quantidade
            Dim n = Fluxo.Read(dados, lidos, Quantidade - lidos)
            If n = 0 Then Return Nothing
            lidos += n
        End While
        Return dados
    End Function

    Private Sub Envia(ByVal Fluxo As NetworkStream, ByVal Corpo As String)
        Dim bytes = ENCODING_WINDOWS_1252.GetBytes(Corpo)
        Dim quadro As New List(Of Byte) From {2, CByte(bytes.Length Mod 256), CByte(bytes.Length \ 256)}
        quadro.AddRange(bytes)
        Dim soma As Byte = 0
        For i = 1 To quadro.Count - 1
            soma = soma Xor quadro(i)
        Next
        quadro.Add(soma)
        quadro.Add(3)
        Dim b = quadro.ToArray()
        SyncLock mTrava
            Fluxo.Write(b, 0, b.Length)
        End SyncLock
    End Sub

End Class
