' Builds and exchanges framed messages with a turnstile/access controller over a TCP stream, and
' implements the commands that use them. Each outgoing frame is built in order: MontaInicioBuffer
' writes the index, command and version fields, the caller appends its own fields, and
' MontaFimBuffer adds the length, XOR checksum and start/end bytes. SendData writes the frame,
' ReadData reads the reply frame, and the results are parsed or mapped to translated messages. The
' methods share the connection state (mySTREAM, IsConnected), the last error code and the
' _op_cancelada flag, which stops retries and waits early. The online-mode members only set flags
' or a pending reply for a polling loop on another thread.
Imports Galnelia.Comum.modPUBLICO
Imports System.Text
Imports System.Net.Sockets
Imports System.Threading
Imports System.IO
Imports System.Runtime.InteropServices

Partial Public Class HenryPrimmeAcesso
    Implements IEquipamentoOffline

#Region "Constantes e Enumerações"

    'ÍNDICES MENSAGENS PRIMEACESSO

    ''Indice de recebimento do Status (RQ)

    ''Indices de Configuraçes (EC , RC)

    'Indices Difentes de Enviar (e Receber Com Automatico Inverete On E Off)

    'Erro Vazio em caso POSITIVO

    ''Pacotes de envio

    'Coleta Automatica

    'Eventos

#End Region

#Region " PharosPrimmeAcesso Métodos Privados"

    ''' <summary>
    ''' XORs every byte together, starting from the first, so the result does not depend on byte
    ''' order. For example, bytes 0x01, 0x02, 0x04 give 0x07. An empty array throws at index 0.
    ''' </summary>
    Private Function CheckSum(ByVal ar_bytes As Byte()) As Byte
        Dim sum As Integer
        sum = ar_bytes(0)
        For r As Integer = 1 To ar_bytes.Length - 1
            sum = sum Xor ar_bytes(r)
        Next
        Return CByte(sum)
    End Function

    ''' <summary>
    ''' Makes up to three write attempts, 300 ms apart, and returns True on the first write and
    ''' flush that succeed. It returns False if all attempts fail, or if the operation was cancelled
    ''' after a failed attempt.
    ''' </summary>
    Private Function SendData(ByVal xDATA As Byte()) As Boolean
        For tentativa As Integer = 1 To 3
            Try
                mySTREAM.Write(xDATA, 0, xDATA.Length)
                mySTREAM.Flush()
                Return True
            Catch ex As Exception
                SendData = False
            End Try
            If _op_cancelada Then Exit For
            Thread.Sleep(300)
        Next
    End Function

    ''' <summary>
    ''' Reads the error field of a reply, which sits between the first '+' at or after offset 3 and
    ''' the next '+'. The last two bytes are never read. Replies shorter than 9 bytes are rejected
    ''' before any parsing.
    ''' </summary>
    Private Function ConfereRetornoComunicacao(buf As Byte()) As ResultadosComunicacao
        If buf.Length < 9 Then Return ResultadosComunicacao.DadosRecebidosForamInsuficientes
        Dim INi As Integer
        For p As Integer = 3 To buf.Length - 1
            If buf(p) = Asc("+"c) Then
                INi = p + 1
                Exit For
            End If
        Next
        ' Keeps the parsed code in a shared field, so callers can report the device's own error
        ' code after this returns.
        myUltimoCodigoErro = ""
        For r As Integer = INi To buf.Length - 3
            If buf(r) = Asc("+") Then
                Exit For
            End If
            myUltimoCodigoErro &= Chr(buf(r))
        Next
        ' Whatever text is left after TiraZerosEsquerda counts as a device error. Only an empty
        ' result means success.
        myUltimoCodigoErro = TiraZerosEsquerda(myUltimoCodigoErro)
        If myUltimoCodigoErro = "" = False Then
            Return ResultadosComunicacao.HouveErroComunicacao
        End If
        Return ResultadosComunicacao.OK
    End Function

    ''' <summary>
    ''' Reads one reply frame in two steps: a 3-byte header, then the body whose length the header
    ''' declares. Errors and cancellation are reported through Dados.Erro rather than thrown.
    ''' BufferComu is left unset when nothing is read.
    ''' </summary>
    Private Function ReadData() As sDadosLeitura
        Dim VarBuffer(2) As Byte
        Dim Contador As Integer
        Dim count As Integer
        Dim Dados As sDadosLeitura = Nothing
        Dim LenComu As Integer
        Dim qtde_ciclos As Integer
        Dim tamanhoBuffer As Integer = 1024
        Dim Buffer(tamanhoBuffer - 1) As Byte
        Contador = 0 : count = 0
        Try
            ' The array above is already allocated with 1024 bytes. This smaller value only caps
            ' how much each Read call may request for these models.
            If ModeloEquipamento = TiposModelo.ARGOS OrElse ModeloEquipamento = TiposModelo.PRIMMESF Then tamanhoBuffer = 256
            ' Waits for data at 500 ms per cycle: up to 30 s (60 cycles) when no online thread
            ' exists, otherwise up to 3 s (6 cycles). If the time runs out, the code falls through
            ' to the header read anyway.
            If _online_thread Is Nothing Then qtde_ciclos = 60 Else qtde_ciclos = 6

            While Me.mySTREAM.DataAvailable = False
                Thread.Sleep(500)
                count += 1
                If count >= qtde_ciclos Then
                    Exit While
                End If
            End While

            Me.mySTREAM.Read(VarBuffer, 0, VarBuffer.Length)

            ' Header bytes 1 and 2 hold the body length, low byte first, matching MontaFimBuffer.
            ' One is added to cover the trailing byte after the payload and checksum. For example,
            ' bytes 10 and 0 give LenComu 11, so RxBuf has 12 slots (indices 0 to 11).
            LenComu = VarBuffer(1) + VarBuffer(2) * 256 + 1

            If LenComu Then
                Dim RxBuf(LenComu) As Byte
                Do While Contador <= LenComu
                    ' Asks for no more than the bytes still missing, so the next frame is never
                    ' read into this buffer.
                    Dim RecCount As Integer = Me.mySTREAM.Read(Buffer, 0, Math.Min(tamanhoBuffer, LenComu + 1 - Contador))
                    If RecCount = 0 Then Exit Do
                    For r As Integer = 0 To RecCount - 1
                        If Contador <= LenComu Then
                            RxBuf(Contador) = Buffer(r)
                        Else
                            Exit Do
                        End If
                        Contador += 1
                    Next
                    If Me.mySTREAM.DataAvailable Then
                        Thread.Sleep(200)
                    End If
                    If _op_cancelada Then Exit Do
                Loop
                ' Contador still at or below LenComu means the stream ended or the read was
                ' cancelled before the full body arrived. The partial buffer is still returned,
                ' with Erro set.
                If Contador <= LenComu Then Dados.Erro = True
                Dados.BufferComu = RxBuf 'Manda o Buffer lido
            End If
        Catch e1 As System.Net.Sockets.SocketException
            Dados.Erro = True
        Catch e2 As System.IO.IOException
            Dados.Erro = True
        Catch ex As Exception
            modPUBLICO.GravaErro(_sessao, ex)
            Dados.Erro = True
        End Try
        ' Cancellation marks even a complete read as failed, so callers stop at the next check.
        If _op_cancelada Then Dados.Erro = True
        Return Dados
    End Function

    ''' <summary>
    ''' Writes the common frame head: the two-character index (PC_INDICE_MSG_GALNELIA unless
    ''' MensagemFixa is given), '+', the command text, '+', and a two-character version field. For
    ''' example, MensagemFixa "AB" with Comando "XY" gives the 8 bytes of "AB+XY+00". Both
    ''' MensagemFixa and VersaoComando need at least two characters. The previous error code is also
    ''' cleared here.
    ''' </summary>
    Private Sub MontaInicioBuffer(ByRef arr As List(Of Byte), Comando As String, Optional ByVal MensagemFixa As String = "", Optional ByVal VersaoComando As String = "00")
        myUltimoCodigoErro = ""
        If MensagemFixa = "" Then
            arr.Add(Asc(PC_INDICE_MSG_GALNELIA(0)))
            arr.Add(Asc(PC_INDICE_MSG_GALNELIA(1)))
        Else
            arr.Add(Asc(MensagemFixa(0)))
            arr.Add(Asc(MensagemFixa(1)))
        End If

        arr.Add(Asc("+"))
        For c = 0 To Comando.Length - 1
            arr.Add(Asc(Comando(c)))
        Next

        arr.Add(Asc("+"))
        arr.Add(Asc(VersaoComando(0)))
        arr.Add(Asc(VersaoComando(1)))
    End Sub

    ''' <summary>
    ''' Must run after all payload bytes are added, because the length counts only what is in arr at
    ''' this point.
    ''' </summary>
    Private Sub MontaFimBuffer(ByRef arr As List(Of Byte))
        Dim tamanho As Integer = arr.Count
        ' Both inserts go at position 0, so the low byte ends up first. For a 300-byte payload,
        ' 300 \ 256 = 1 and 300 Mod 256 = 44, giving 44, 1, payload.
        arr.Insert(0, CByte(tamanho \ 256)) 'Opa! É Div não barra DIV
        arr.Insert(0, CByte(tamanho Mod 256))
        ' The checksum covers the two length bytes and the payload, but not the start and end
        ' bytes, which are added afterwards.
        Dim valor_checksum As Byte = CheckSum(arr.ToArray)
        arr.Add(valor_checksum)
        arr.Insert(0, PC_STARTER_BYTE)
        arr.Add(PC_ENDER_BYTE)
    End Sub

#End Region

    ''' <summary>
    ''' Encodes a flag as the protocol letters "H" for True and "D" for False.
    ''' </summary>
    Private Function BoolParaProtocolo(ByVal bool As Boolean) As String
        If bool Then Return "H" Else Return "D"
    End Function

    ''' <summary>
    ''' Cancellation takes precedence over the result code, so a cancelled run always reports
    ''' cancellation. OK and unknown codes give an empty string.
    ''' </summary>
    Private Function RetornaMensagemErro(Erro As ResultadosComunicacao) As String
        If _op_cancelada Then Return _sessao.TraduzPalavra("Operação cancelada pelo usuário")
        Select Case Erro
            Case ResultadosComunicacao.DadosRecebidosForamInsuficientes
                Return _sessao.TraduzPalavra("Dados Recebidos foram insuficientes")
            Case ResultadosComunicacao.FalhaAoEnviarDados
                Return _sessao.TraduzPalavra("Falha ao enviar dados")
            Case ResultadosComunicacao.FalhaAoReceberDados
                Return _sessao.TraduzPalavra("Falha ao receber dados")
            Case ResultadosComunicacao.HouveErroComunicacao
                Return _sessao.TraduzPalavra("Houve um erro na comunicação com o equipamento")
            Case ResultadosComunicacao.HouveErroDecodificar
                Return _sessao.TraduzPalavra("Falha na decodificação dos dados recebidos")
            Case ResultadosComunicacao.NaoConectado
                Return _sessao.TraduzPalavra("Não foi possível conectar com o equipamento")
            Case ResultadosComunicacao.NumeroMaximoDeEnvioDeUsuarios
                Return _sessao.TraduzPalavra("Limite de cadastro de usuários atingido")
            Case ResultadosComunicacao.RespostaNaComunicacaoInvalida
                Return _sessao.TraduzPalavra("Resposta de comunicação inválida")
            Case ResultadosComunicacao.UsuarioNaoEncontrandoNoEquipamento
                Return _sessao.TraduzPalavra("Pessoa não encontrada no equipamento")
            Case ResultadosComunicacao.BiometriaNaoEncotradaNoEquipamento
                Return _sessao.TraduzPalavra("Biometria não encontrada no equipamento")
            Case ResultadosComunicacao.OK
                Return String.Empty
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Same mapping as the overload above, for connection results. Cancellation again comes first.
    ''' </summary>
    Private Function RetornaMensagemErro(Erro As ResultadoConectar) As String
        If _op_cancelada Then Return _sessao.TraduzPalavra("Operação cancelada pelo usuário")
        Select Case Erro
            Case ResultadoConectar.FalhaAoConectar
                Return _sessao.TraduzPalavra("Falha ao conectar com o equipamento")
            Case ResultadoConectar.IPNaoInformado
                Return _sessao.TraduzPalavra("IP não informado")
            Case ResultadoConectar.PortaNaoInformada
                Return _sessao.TraduzPalavra("Porta não informada")
            Case ResultadoConectar.OK
                Return String.Empty
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Maps the requested status to its query index, sends the status command through
    ''' EnviaComandoPadrao and returns the answer text in valor. A status with no mapping sends an
    ''' empty index.
    ''' </summary>
    Private Function RecebeStatusInterno(ByRef PrecisaConectar As Boolean, ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO, status As TiposStatus, ByRef valor As String) As stuRESPOSTA_OFFLINE
        Dim indice As String = ""
        Dim dados As sDadosLeitura = Nothing
        Dim resp As New stuRESPOSTA_OFFLINE
        Dim texto As New StringBuilder
        valor = ""

        If status = TiposStatus.QtdeDigitais Then
            indice = "D"
        ElseIf status = TiposStatus.QtdeUsuarios Then
            indice = "U"
        ElseIf status = TiposStatus.QtdeRegistrosTotais Then
            indice = "R"
        ElseIf status = TiposStatus.QtdeRegistrosNaoColetados Then
            indice = "RNC"
        ElseIf status = TiposStatus.QtdeCartoesCadastrados Then
            indice = "C"
        ElseIf status = TiposStatus.EquipamentoBloqueado Then
            indice = PC_STATUS_BLOQUEADO
        End If

        resp = EnviaComandoPadrao(DadosEquip, indice, PC_CMD_RECEBER_STATUS, dados, PrecisaConectar, PC_ERRO_VAZIO)
        If Not resp.ErroComunicacao Then
            Try
                texto.Length = 0
                ' Drops the last two bytes of the read buffer (checksum and end byte) before
                ' turning the rest into text.
                For r As Integer = 0 To dados.BufferComu.Length - 3
                    texto.Append(Chr(dados.BufferComu(r)))
                Next
                If texto.Length <> 0 Then
                    ' The value is the second ']'-separated field. For example, the text "X]42]"
                    ' gives "42". A reply with no ']' throws here and is reported as a decoding
                    ' failure.
                    valor = texto.ToString.Split("]"c)(1)
                End If
            Catch ex As Exception
                resp.ErroComunicacao = True
                resp.MensagemErro = RetornaMensagemErro(ResultadosComunicacao.HouveErroDecodificar)
                Return resp
            End Try
        End If
        Return resp
    End Function

#Region " Comandos "

    ''' <summary>
    ''' Synchronises the device's user or card list with the database in one connection. On
    ''' non-ARGOS models it first replaces periods and schedules. It then downloads everything the
    ''' device holds, matches it to database people by card number, deletes device entries not in
    ''' the database, and uploads all database people. Every failure jumps to SAIR so the connection
    ''' is always closed.
    ''' </summary>
    Public Function EnviarPessoasHorarios(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO,
                                          SomenteSemDigital As Boolean,
                                          IgnorarBloqueados As Boolean,
                                          Optional SomenteMasters As Boolean = False) As stuRESPOSTA_OFFLINE

        Dim resp As New stuRESPOSTA_OFFLINE

        Dim qntd_envio_gravar As Integer
        Dim qntd_envio As Integer
        Dim contador As Integer
        Dim gravacoes() As sDadosUsuario = New sDadosUsuario(0) {}
        Dim slot_primme As Integer
        Dim valorReceber As String = ""

        Dim pessoas_equip As New List(Of sDadosUsuario)

        Dim dadosConfig = RetornaConfig(DadosEquip.Config)

        Dim Conectou As ResultadoConectar
        Dim somente_pessoas As Integer

        ''Ver se é o Protocolo
        If dadosConfig.Modelo <> TiposModelo.ARGOS AndAlso dadosConfig.ModoTcp <> ModoTCP.Cliente Then
            ' Batch size: the ARGOS size applies whenever the model is ARGOS or the TCP mode is
            ' Cliente. PRIMMESF uses 5 only outside client mode. All other cases use the PRIMME
            ' size.
            somente_pessoas = 0
        Else
            somente_pessoas = 1
        End If

        Select Case True
            Case somente_pessoas <> 0
                qntd_envio_gravar = DIVISAO_PACOTE_ENVIO_ARGOS
            Case dadosConfig.Modelo = TiposModelo.PRIMMESF
                qntd_envio_gravar = 5
            Case Else
                qntd_envio_gravar = DIVISAO_PACOTE_ENVIO_PRIMME
        End Select

        Conectou = Conectar(DadosEquip)
        If Conectou <> ResultadoConectar.OK Then
            resp.ErroComunicacao = True
            resp.MensagemErro = RetornaMensagemErro(Conectou)
        Else

            Try

                Dim buf2 As New List(Of Byte)

                Dim horarios = RetornaListaHorariosPeriodos()

                Dim pessoas_banco As List(Of sDadosUsuario) = RetornaListaDePessoas(DadosEquip.ID, SomenteSemDigital, IgnorarBloqueados, horarios, dadosConfig.Modelo = TiposModelo.ARGOS, SomenteMasters, "")

                If dadosConfig.Modelo <> TiposModelo.ARGOS Then

                    ' Periods and schedules are cleared before anything is sent. Periods are sent
                    ' before schedules, so the schedules can refer to periods already on the
                    ' device.
                    resp = LimparLista(PC_CMD_ENVIAR_PERIODO)
                    If resp.ErroComunicacao Then GoTo SAIR

                    resp = LimparLista(PC_CMD_ENVIAR_HORARIO)
                    If resp.ErroComunicacao Then GoTo SAIR

                    'Enviando Horários
                    If horarios.Count > 0 Then
                        RaiseEvent Mensagem(_sessao.TraduzPalavra("Enviando") & " " &
                                   horarios.Count.ToString & " " &
                                   _sessao.TraduzPalavra("horarios").ToLower & "...")
                        resp = EnviaPeriodos(horarios)
                        If resp.ErroComunicacao Then GoTo SAIR

                        resp = EnviaHorarios(horarios)
                        If resp.ErroComunicacao Then GoTo SAIR
                    End If

                End If

                If (dadosConfig.Modelo = TiposModelo.ARGOS) OrElse (dadosConfig.Modelo = TiposModelo.PRIMMESF) Then
                    ' ARGOS and PRIMMESF are asked for their card count, other models for their
                    ' user count. A reply that does not parse leaves slot_primme at 0, which skips
                    ' both the download and the deletion.
                    resp = RecebeStatusInterno(False, DadosEquip, TiposStatus.QtdeCartoesCadastrados, valorReceber)
                Else
                    resp = RecebeStatusInterno(False, DadosEquip, TiposStatus.QtdeUsuarios, valorReceber)
                End If

                If resp.ErroComunicacao Then GoTo SAIR
                int32.TryParse(valorReceber, slot_primme)

                ''Termiando a validação, começa a envviar e receber pessoas
                If slot_primme Then

                    RaiseEvent Mensagem(_sessao.TraduzPalavra("Conferindo lista de pessoas") & " (" & slot_primme & ") ...")

                    ' Downloads in batches, using the number already received as the start offset,
                    ' with up to three tries per batch. For example, 23 entries with a batch size
                    ' of 10 are requested as 10, 10 and 3 from offsets 0, 10 and 20.
                    While slot_primme > pessoas_equip.Count

                        valorReceber = (If(pessoas_equip.Count = 0, "0", pessoas_equip.Count.ToString))

                        If (pessoas_equip.Count + qntd_envio_gravar) > slot_primme Then
                            qntd_envio = (slot_primme - pessoas_equip.Count)
                        Else
                            qntd_envio = qntd_envio_gravar
                        End If

                        For INT_TENTATIVA = 1 To 3
                            If dadosConfig.Modelo = TiposModelo.ARGOS Then
                                resp = RecebeCartoes(pessoas_equip, qntd_envio, valorReceber)
                            Else
                                resp = RecebePessoas(pessoas_equip, qntd_envio, valorReceber)
                            End If
                            If resp.ErroComunicacao = False Then Exit For
                        Next
                        If resp.ErroComunicacao Then GoTo SAIR
                    End While

                    ''Vê se no que recebeu contém algum usuário que não esta no banco
                    ''se for um usuário que não esta no banco começa a apagar até já
                    ''for menor que o banco de dados

                    Dim novo_indice As String = "1"

                    ' A database person whose card matches a device entry becomes an alteration
                    ' that reuses the device's index. The matched entry is removed, so
                    ' pessoas_equip ends up holding only entries unknown to the database.
                    For r As Integer = 0 To pessoas_banco.Count - 1
                        Dim pessoa_banco = pessoas_banco(r)
                        For c As Integer = 0 To pessoas_equip.Count - 1
                            Dim pessoa_pharos = pessoas_equip(c)
                            If pessoa_pharos.Cartao.NumeroCartao = pessoa_banco.Cartao.NumeroCartao Then
                                pessoa_banco.Acao = TiposAcaoUsuario.Alteracao
                                pessoa_banco.Indice = pessoa_pharos.Indice
                                pessoa_banco.Cartao.Indice = pessoa_pharos.Indice
                                pessoas_banco(r) = pessoa_banco
                                pessoas_equip.RemoveAt(c)
                                Exit For
                            End If
                        Next
                    Next

                    ' Gives a new index to each included person whose index clashes with another
                    ' person's. novo_indice starts at "1" and only grows across people. The inner
                    ' scan restarts after each bump until a full pass finds no clash: if "1" and
                    ' "2" are taken, the new index is "3".
                    For r As Integer = 0 To pessoas_banco.Count - 1
                        Dim pessoa = pessoas_banco(r)
                        If pessoa.Acao = TiposAcaoUsuario.Inclusao Then
                            For c As Integer = 0 To pessoas_banco.Count - 1
                                If c <> r Then
                                    If pessoa.Indice = pessoas_banco(c).Indice Then
                                        Dim n As Integer
                                        While True
                                            For n = 0 To pessoas_banco.Count - 1
                                                If novo_indice = pessoas_banco(n).Indice Then
                                                    novo_indice = CStr(CLng(novo_indice) + 1)
                                                    Exit For
                                                End If
                                            Next
                                            ' n equals Count only when the For loop ran to the end
                                            ' without Exit For, which means novo_indice is free.
                                            If n = pessoas_banco.Count Then
                                                Exit While
                                            End If
                                        End While
                                        Dim pessoa_altera_indice As sDadosUsuario = pessoas_banco(r)
                                        pessoa_altera_indice.Indice = novo_indice
                                        pessoa_altera_indice.Cartao.Indice = novo_indice
                                        pessoas_banco(r) = pessoa_altera_indice
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    Next

                    If pessoas_equip.Count <> 0 Then

                        RaiseEvent Mensagem(_sessao.TraduzPalavra("Apagando") & " " &
                                   pessoas_equip.Count.ToString & " " &
                                   _sessao.TraduzPalavra("pessoas").ToLower & "...")

                        contador = 0
                        ' Sends the leftover device entries back in batches through the same send
                        ' path used for uploads. The action each record carries is whatever the
                        ' receive methods set on it.
                        While contador < pessoas_equip.Count
                            Dim quantidade_enviar_deletar = pessoas_equip.Count - contador
                            If quantidade_enviar_deletar > qntd_envio_gravar Then quantidade_enviar_deletar = qntd_envio_gravar
                            ' Resizing to the batch size keeps stale entries from an earlier,
                            ' larger batch from being sent again.
                            Array.Resize(gravacoes, quantidade_enviar_deletar)
                            pessoas_equip.CopyTo(contador, gravacoes, 0, quantidade_enviar_deletar)

                            ''Envia os dados para o equipamento
                            'Tentativas de Envio até 3x
                            For tentativa As Integer = 1 To 3
                                If dadosConfig.Modelo = TiposModelo.ARGOS Then
                                    resp = EnviaCartoes(gravacoes, dadosConfig.Modelo)
                                Else
                                    resp = EnviaPessoas(gravacoes)
                                End If
                                If resp.ErroComunicacao = False Then Exit For
                            Next
                            If resp.ErroComunicacao Then GoTo SAIR

                            contador += quantidade_enviar_deletar

                            RaiseEvent Mensagem(contador.ToString & " " &
                                       _sessao.TraduzPalavra("pessoas").ToLower & " " &
                                       _sessao.TraduzPalavra("apagadas").ToLower & ".")

                        End While
                    End If

                End If

                RaiseEvent Mensagem(_sessao.TraduzPalavra("Enviando") & " " &
                                    pessoas_banco.Count.ToString & " " &
                                    _sessao.TraduzPalavra("pessoas").ToLower & "...")

                contador = 0
                ' Uploads every database person in batches of qntd_envio_gravar, with up to three
                ' tries per batch. This includes those just marked as alterations.
                While contador < pessoas_banco.Count
                    Dim quantidade_enviar = pessoas_banco.Count - contador
                    If quantidade_enviar > qntd_envio_gravar Then quantidade_enviar = qntd_envio_gravar
                    Array.Resize(gravacoes, quantidade_enviar)
                    pessoas_banco.CopyTo(contador, gravacoes, 0, quantidade_enviar)

                    ''Envia os dados para o equipamento
                    'Tentativas de Envio até 3x
                    For tentativa As Integer = 1 To 3
                        If dadosConfig.Modelo = TiposModelo.ARGOS Then
                            resp = EnviaCartoes(gravacoes, dadosConfig.Modelo)
                        Else
                            resp = EnviaPessoas(gravacoes)
                        End If
                        If resp.ErroComunicacao = False Then Exit For
                    Next
                    If resp.ErroComunicacao Then GoTo SAIR

                    contador += quantidade_enviar

                    RaiseEvent Mensagem(contador.ToString & " " &
                               _sessao.TraduzPalavra("pessoas").ToLower & " " &
                               _sessao.TraduzPalavra("enviadas").ToLower & ".")
                End While

            Catch ex As Exception
                resp.ErroComunicacao = True
                resp.MensagemErro = _sessao.TraduzPalavra("Houve um erro inesperado") & " " & ex.Message
                modPUBLICO.GravaErro(_sessao, ex)
            End Try

' Reached on success, on any error jump and after a caught exception, so the connection is closed
' whenever Conectar succeeded.
SAIR:
            Desconectar()
        End If

        Return resp
    End Function

    ''' <summary>
    ''' Envia o comando para o equipamento liberar a catraca em qualquer
    ''' sentido enquanto não mandar o cancelar
    ''' </summary>
    ''' <param name="liberacao"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EnviarLiberacaoCatracaContinuo(liberacao As TipoLiberacaoCatraca) As Boolean
        Dim BytesMensagem As New StringBuilder
        Dim arr As New List(Of Byte)

        ' The payload is the expansion config key followed by the direction value in brackets. The
        ' direction depends on the requested mode and on whether the turnstile is configured as
        ' inverted.
        BytesMensagem.Append(PC_CONFIG_EXPANSAO_TIPO_LIBERACAO)
        With BytesMensagem
            .Append("[")
            .Append(RetornarLiberacaoSentidoCatraca(liberacao, _online_equip_config.CatracaInvertida))
            .Append("]")
        End With

        ''Caso não tenha socket criado / conectado ao controlador, envia falso
        If IsConnected = False Then Return False

        ' The frame is built only when a connection exists. PC_ERRO_VAZIO goes in the
        ' two-character version field, and byte 43 ('+') separates it from the config text.
        MontaInicioBuffer(arr, PC_CMD_ENVIAR_CONFIG, "", PC_ERRO_VAZIO)
        If BytesMensagem.Length Then
            arr.Add(43)
            For r As Integer = 0 To BytesMensagem.Length - 1
                arr.Add(Asc(BytesMensagem(r)))
            Next
        End If
        MontaFimBuffer(arr)

        If SendData(arr.ToArray) = False Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Envia comando para o equipamento parar de liberar a catraca
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CancelarLiberacaoCatracaContinuo() As Boolean
        ' Cancelling resends the configured default release mode instead of using a separate stop
        ' command.
        Return EnviarLiberacaoCatracaContinuo(_online_equip_config.CatracaLiberacao)
    End Function

    ''' <summary>
    ''' Sends nothing itself. It stores a reply in _online_resposta, in the form event 4, release
    ''' time and a 16-character message separated by ']', for the online loop to deliver. "Acesso
    ''' Liberado" is 15 characters, so PadLeft adds one leading space.
    ''' </summary>
    Public Sub EnviarLiberacaoCatracaUnica()
        Dim Mensagem As New StringBuilder

        Mensagem.Append(4) ''Indicando qual tipo de Evento

        ''Indicando o tempo de liberação
        Mensagem.Append("]")
        Mensagem.Append(_online_equip_config.CatracaTempoAcionamento)

        ''Mensagem de Acesso Autorizado (Para uso interno)
        Mensagem.Append("]")
        Mensagem.Append(modPUBLICO.Tira_Acentos("Acesso Liberado".PadLeft(16)))

        ''Separando campos por ]
        Mensagem.Append("]")

        _online_resposta = Mensagem.ToString
    End Sub

    Public Sub SolicitarInicioColetaOff()
        ' Only raises a flag, which the online loop checks to start an offline collection.
        _iniciarColetaOff = True
    End Sub

    ''' <summary>
    ''' Blocks, checking every 100 ms, until another thread sets _onlineParado. Callers must follow
    ''' with ContinuarComunicacaoOnline, which clears both flags so the online loop resumes.
    ''' </summary>
    Public Sub PausarComunicacaoOnline()
        _comunicandoServidor = True
        While _onlineParado = False
            Threading.Thread.Sleep(100)
        End While
    End Sub

    Public Sub ContinuarComunicacaoOnline()
        _comunicandoServidor = False
        _onlineParado = False
    End Sub

#End Region

    ''' <summary>
    ''' Função que aceita o socket criado em LISTENER
    ''' </summary>
    ''' <param name="ar"></param>
    ''' <remarks></remarks>
    Private Sub SocketAccepted(ByVal ar As IAsyncResult)
        ' Nothing to complete once both the client and the listener are gone.
        If myCLIENT Is Nothing And myLISTENER Is Nothing Then
            Exit Sub
        End If

        If (ar.IsCompleted = True) Then
            Try
                ' In Cliente mode the device connects to this program, so the accepted TcpClient
                ' replaces myCLIENT. In other modes the callback ends this program's own outgoing
                ' connect.
                If ModoConexao = ModoTCP.Cliente Then
                    myCLIENT = myLISTENER.EndAcceptTcpClient(ar)
                Else
                    If (myCLIENT Is Nothing = True) Then Exit Sub
                    myCLIENT.EndConnect(ar)
                End If
                ' Set only when EndAcceptTcpClient or EndConnect returns normally. Any exception
                ' is swallowed and leaves IsConnected unchanged.
                IsConnected = True
            Catch ex As Exception
            End Try
        End If
    End Sub

End Class
