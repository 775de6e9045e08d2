' Drives a turnstile over a serial port. IniciarOnline opens the port, sends the reader setup and
' the clock, then starts a thread that polls every 200 ms until PararOnline is set, after which it
' closes the port. Every outgoing frame is STX, two length bytes (low first), a payload
' "33+command+version[+data]", an XOR checksum and ETX. On each pass the polling thread first
' sends any release reply that LiberarAcesso left in _online_resposta, then reads incoming frames.
' It splits each frame's data on ']' and raises GravarGiro for turn events or RegistroOnline for
' card reads. The caller's thread and the polling thread share _online_resposta, _conectado,
' PararOnline and the port.
Imports System.IO.Ports
Imports System.Threading


Public Class HenryCatmec3

    Public Event GerouException(ex As Exception)

    ''' <summary>
    ''' Raised with 'E' or 'S' from VerificarGiro for each turn frame ("081") the device reports.
    ''' </summary>
    Public Event GravarGiro(equipamentoID As Integer, sentido As Char)
    ''' <summary>
    ''' Raised on the polling thread for each read frame ("000"), so a handler that calls
    ''' LiberarAcesso has its reply sent on a later pass of the loop.
    ''' </summary>
    Public Event RegistroOnline(equipamentoId As Integer, dadosAcesso As stuDADOSOFFLINE)

    ''' <summary>
    ''' Per-reader direction; EnviarConfiguracoes maps each value to the LEITOR_n setting ("N" for
    ''' blocked, a letter code plus A/E/S otherwise).
    ''' </summary>
    Public Enum SentidoLeitora As Byte
        Bloqueado = 0
        Ambos = 1
        Entrada = 2
        Saida = 3
    End Enum

    ''' <summary>
    ''' Default arm state; AlterarPadraoBracoCatraca sends it as one letter B, E, S or A.
    ''' </summary>
    Public Enum TipoEstadoBraco As Integer
        Bloqueado = 0
        Entrada = 1
        Saida = 2
        Ambos = 3
    End Enum

    ''' <summary>
    ''' Leading field of the release reply built by LiberarAcesso.
    ''' </summary>
    Public Enum CodigoEventoOnline As Integer
        LiberadoSimples = 1
        LiberaEntrada = 5
        LiberaSaida = 6
        Negado = 30
    End Enum

    Public Structure sConfigLeitoras
        Dim Leitora1 As SentidoLeitora
        Dim Leitora2 As SentidoLeitora
    End Structure

    Public Structure sDadosDataHora
        Dim DataHora As Date
        Dim VeraoInicio As Date
        Dim VeraoFim As Date
    End Structure

    ''' <summary>
    ''' Result of ReadData; BufferComu holds everything after the three header bytes (payload,
    ''' checksum and ETX), or stays Nothing when the header read fails.
    ''' </summary>
    Private Structure sDadosLeitura
        Dim Erro As Boolean
        Dim BufferComu As Byte()
    End Structure

#Region " Atributos "

    ' SERIAL
    Dim WithEvents _comunicacaoSerial As SerialPort

    Private _sessao As Sessao
    Private _conectado As Boolean

    ''' <summary>
    ''' Pending release reply in "code]time]message]" form. FazerPoolingOnline sends it and clears
    ''' it after a successful write; an empty value means nothing is pending.
    ''' </summary>
    Private _online_resposta As String
    Private _mensagem_online As String
    Private _online_thread As Threading.Thread
    Private _online_equip As Equipamentos.stuEQUIPAMENTO
    Private _online_equip_config As BiometriaGalnelia.Configuracoes

#End Region

#Region " Constantes "

    ''' <summary>
    ''' The first two payload bytes of every frame, written by MontarInicioBuffer.
    ''' </summary>
    Private Const PC_INDICE_MSG_GALNELIA As String = "33"

    Const PC_SEPARADOR_BYTE As Byte = 43 '+
    Const PC_STARTER_BYTE As Byte = 2 '<STX>
    Const PC_ENDER_BYTE As Byte = 3 '<ETX>

    Const PC_CMD_ENVIAR_DATA_HORA As String = "EH"
    Const PC_CMD_LIBERAR_ACESSO As String = "REON"

    ''' <summary>
    ''' Sent as the two-character version field of every command.
    ''' </summary>
    Const PC_ERRO_VAZIO As String = "00"

    Const PC_CMD_ENVIAR_CONFIGURACOES As String = "EC"
    Const PC_CMD_MSG_DISPLAY As String = "MSG_DISPLAY"
    Const PC_CMD_LEITOR_VER_DIG As String = "LEITOR_VER_DIG"
    Const PC_CMD_MODO As String = "MODO"
    Const PC_CMD_CATRACA As String = "CATRACA"
    Const PC_CMD_DSP_SENSIBILIDADE As String = "DSP_SENSIBILIDADE"
    Const PC_CMD_DSP_SEGURANCA As String = "DSP_SEGURANCA"
    Const PC_CMD_DSP_QLDE_IMG As String = "DSP_QLDE_IMG"
    Const PC_CMD_DSP_MODO_RAPIDO As String = "DSP_MODO_RAPIDO"
    Const PC_CMD_MIN_BIO_QUALITY As String = "MIN_BIO_QUALITY"
    Const PC_CMD_AUTO_ON As String = "AUTO_ON"
    Const PC_CMD_1_N As String = "1:N"
    Const PC_CMD_LUMINOSIDADE As String = "LUMINOSIDADE"
    Const PC_CMD_LEITOR_1 As String = "LEITOR_1"
    Const PC_CMD_LEITOR_2 As String = "LEITOR_2"
    Const PC_CMD_LEITOR_3 As String = "LEITOR_3"
    Const PC_CMD_ENTRADA_DIGITAL1 As String = "ENTRADA_DIGITAL1"
    Const PC_CMD_ENTRADA_DIGITAL2 As String = "ENTRADA_DIGITAL2"
    Const PC_CMD_GPIO1 As String = "GPIO1"
    Const PC_CMD_GPIO2 As String = "GPIO2"
    Const PC_CMD_GPIO3 As String = "GPIO3"
    Const PC_CMD_GPIO4 As String = "GPIO4"
    Const PC_CMD_GPIO5 As String = "GPIO5"
    Const PC_CMD_GPIO6 As String = "GPIO6"
    Const PC_CMD_GPIO7 As String = "GPIO7"
    Const PC_CMD_DESATIVADO As String = "D"

#End Region

    Public Sub New(ByRef SessaoAtual As Sessao)
        _sessao = SessaoAtual
    End Sub

    ''' <summary>
    ''' Does nothing while a polling thread is still alive. The setup and clock commands run here,
    ''' on the caller's thread, before the polling thread starts, so their blocking replies are not
    ''' read by the polling loop. If the port fails to open, no thread starts and _conectado stays
    ''' False.
    ''' </summary>
    Public Sub IniciarOnline(DadosEquip As Equipamentos.stuEQUIPAMENTO)
        If _online_thread IsNot Nothing AndAlso _online_thread.IsAlive Then
            Exit Sub
        Else
            _online_equip = DadosEquip
            _online_equip_config = BiometriaGalnelia.RetornaConfigs(DadosEquip.Config)
            PararOnline = False
            _online_resposta = ""
            _conectado = AbrirPortaComunicacao(_online_equip_config)

            If _conectado Then
                'Enviamos as configurações do equipamento para a catraca
                EnviarConfiguracoes(_online_equip_config.ConfiguracoesLeitoras)
                'Sincronizamos a hora
                Dim config As New sDadosDataHora
                ' The dates in config are left at their default, so EnviarDataHora sends
                ' "00/01/01" for both daylight-saving fields and fills DataHora with the current
                ' time.
                EnviarDataHora(config)
                _online_thread = New Thread(AddressOf FazerPoolingOnline)
                _online_thread.Start()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only queues the reply; the polling thread frames and sends it. For example, an entry release
    ''' with a 5 s time and message "OLA" gives the code for LiberaEntrada (5), then "]5]OLA]". A
    ''' Liberacao value with no matching case leaves the code empty, so the string starts with "]".
    ''' </summary>
    Public Sub LiberarAcesso(resposta As stuRESPOSTA_ONLINE)
        Dim strResposta As New System.Text.StringBuilder

        If resposta.TempoMensagem <= 0 Then resposta.TempoMensagem = 3

        Try
            ' Keeps the first 32 characters when the message is longer. A message shorter than 32
            ' makes Substring throw, and it is then sent unchanged.
            resposta.Mensagem = resposta.Mensagem.Substring(0, 16) + resposta.Mensagem.Substring(16, 16)
        Catch ex As Exception
        End Try

        If resposta.Liberacao = TiposRespostaOnline.Negado Then
            strResposta.Append(CodigoEventoOnline.Negado)
        Else
            Select Case resposta.Liberacao
                Case TiposRespostaOnline.AmbosOsLados
                    strResposta.Append(CodigoEventoOnline.LiberadoSimples)
                Case TiposRespostaOnline.Entrada
                    strResposta.Append(CodigoEventoOnline.LiberaEntrada)
                Case TiposRespostaOnline.Saida
                    strResposta.Append(CodigoEventoOnline.LiberaSaida)
            End Select
        End If
        strResposta.Append("]")

        strResposta.Append(resposta.TempoMensagem)
        strResposta.Append("]")

        ' '+' is the frame separator and ']' the field delimiter, so they must not appear inside
        ' the text.
        Dim msg = RemoverCaracteresReservados(Tira_Acentos(resposta.Mensagem))

        strResposta.Append(msg)
        strResposta.Append("]")

        _online_resposta = strResposta.ToString
        _mensagem_online = resposta.Mensagem
    End Sub

    ''' <summary>
    ''' Sends "CATRACA[" plus the letter as an EC command and waits for the reply. The returned flag
    ''' only shows whether the write or read failed.
    ''' </summary>
    Public Function AlterarPadraoBracoCatraca(estado As TipoEstadoBraco) As stuRESPOSTA_OFFLINE
        Dim resultado As New stuRESPOSTA_OFFLINE

        Dim dadosResposta As New sDadosLeitura

        Dim strComando As New System.Text.StringBuilder
        strComando.Append(PC_CMD_CATRACA)
        strComando.Append("[")

        Select Case estado
            Case TipoEstadoBraco.Bloqueado : strComando.Append("B")
            Case TipoEstadoBraco.Entrada : strComando.Append("E")
            Case TipoEstadoBraco.Saida : strComando.Append("S")
            Case TipoEstadoBraco.Ambos : strComando.Append("A")
        End Select

        resultado = EnviarComandoPadrao(strComando.ToString, PC_CMD_ENVIAR_CONFIGURACOES, dadosResposta, PC_ERRO_VAZIO)

        Return resultado
    End Function

#Region "Metodos Privados"

    ''' <summary>
    ''' The length covers only the payload already in the list. The checksum is taken after the two
    ''' length bytes are added and before STX, so it covers length plus payload. For example, a
    ''' 300-byte payload gets low byte 44 and high byte 1.
    ''' </summary>
    Private Sub MontarFimBuffer(ByRef listaBytes As List(Of Byte))
        'Verificar CheckSum
        'Montagem da instrução pra enviar os dados

        'Inserimos o tamanho da mensagem no buffer.
        Dim _tamanho As Integer = listaBytes.Count
        ' Inserted first and then pushed right by the next insert, so the low byte ends up ahead
        ' of the high byte.
        listaBytes.Insert(0, _tamanho \ 256) 'Converte pro número inteiro maior
        listaBytes.Insert(0, _tamanho Mod 256)

        'Calculamos e verificamos o checkSum.
        Dim valorCheckSum = CheckSum(listaBytes.ToArray)
        listaBytes.Add(valorCheckSum)

        'Inserimos o ender e starters.
        listaBytes.Insert(0, PC_STARTER_BYTE)
        listaBytes.Add(PC_ENDER_BYTE)
    End Sub

    Private Sub FecharComunicacao()
        Try
            _comunicacaoSerial.Close()
        Catch ex As Exception
            GravaErro(_sessao, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each pass sleeps 200 ms and checks PararOnline before and after its work, so a stop takes
    ''' effect within about one sleep plus any read still running. Any exception is logged and the
    ''' loop goes on.
    ''' </summary>
    Private Sub FazerPoolingOnline()
        'Fica verificando se tem alguma solicitação de acesso. 
        'Por exemplo: Quando a pessoa da ficha e tenta acessar a solicitação chega até aqui e deve ser registrada.

        Dim resp As New Text.StringBuilder
        Dim cards As sDadosLeitura

        Do While True
            Threading.Thread.Sleep(200)
            If PararOnline Then Exit Do
            Try
                If Not _conectado Then AbrirPortaComunicacao(_online_equip_config)

                'Verificamos se tem algum dado pra enviar
                If _conectado AndAlso Not String.IsNullOrEmpty(_online_resposta) Then
                    Dim bufer As New List(Of Byte)

                    'Monta o início do buffer padrão
                    MontarInicioBuffer(bufer, PC_CMD_LIBERAR_ACESSO, PC_ERRO_VAZIO)

                    bufer.Add(PC_SEPARADOR_BYTE)

                    'Mensagem a enviar
                    For i = 0 To _online_resposta.Length - 1
                        bufer.Add(Asc(_online_resposta(i)))
                    Next

                    MontarFimBuffer(bufer)

                    ' A failed write leaves the reply pending, so the next pass tries again.
                    If SendData(bufer.ToArray) Then _online_resposta = String.Empty
                End If

                'Verificando se tem alguma coisa pra ler
                If _conectado AndAlso _comunicacaoSerial.BytesToRead > 0 Then
                    cards = ReadData()
                    If Not cards.Erro Then
                        ' Strips "33+cmd+ver+" from the front. The loop below then stops two bytes
                        ' early to drop the checksum and ETX. A frame with fewer than three
                        ' separators becomes empty, splits into one empty field and matches no
                        ' case.
                        cards.BufferComu = LimparBufferResposta(cards.BufferComu)
                        resp.Clear()
                        For i = 0 To cards.BufferComu.Length - 3
                            resp.Append(Chr(cards.BufferComu(i)))
                        Next
                        TratarRespostaComunicacao(resp.ToString.Split("]"c))
                    End If
                End If

            Catch ex As Exception
                GravaErro(_sessao, ex)
            End Try
            If PararOnline Then Exit Do
        Loop
        FecharComunicacao()
    End Sub

    'Monta o inicio do buffer padrão para a comunicação com as Leitoras
    '[Localizador]+[PC_CMD]+[Versao_Comando]
    Private Sub MontarInicioBuffer(ByRef listaBytes As List(Of Byte), comando As String, Optional versaoComando As String = "00")
        listaBytes.Add(Asc(PC_INDICE_MSG_GALNELIA(0)))
        listaBytes.Add(Asc(PC_INDICE_MSG_GALNELIA(1)))
        listaBytes.Add(PC_SEPARADOR_BYTE)
        For i = 0 To comando.Length - 1
            listaBytes.Add(Asc(comando(i)))
        Next

        listaBytes.Add(PC_SEPARADOR_BYTE)
        listaBytes.Add(Asc(versaoComando(0)))
        listaBytes.Add(Asc(versaoComando(1)))
    End Sub

    ''' <summary>
    ''' Fields come from the ']'-split reply data. For a turn, field 3 is the direction. For a read,
    ''' field 1 is the registration, field 3 the record type (it must parse as a Byte) and field 5
    ''' the reader number.
    ''' </summary>
    Private Sub TratarRespostaComunicacao(dados As String())
        Select Case dados(0)
            Case "081" 'Giro
                Dim g As Char = VerificarGiro(dados(3))

                ' GravarGiro runs on its own thread, so its handlers cannot hold up polling. The
                ' direction g is captured before the thread starts.
                Dim t As New Thread(Sub()
                                        RaiseEvent GravarGiro(_online_equip.ID, g)
                                    End Sub)
                t.Start()
            Case "000" 'Leitura
                'Enviar a solicitação de acesso pra cá.
                EnviarSolicitacaoAcesso(dados(1), Byte.Parse(dados(3)), CInt(dados(5)))
        End Select
    End Sub

    ''' <summary>
    ''' Reader 1 is treated as a barcode reader; any other number counts as proximity.
    ''' </summary>
    Private Sub EnviarSolicitacaoAcesso(matricula As String, tipoRegistro As TiposRegistroAcesso, leitora As Integer)
        Dim rA As New stuDADOSOFFLINE
        rA.Matricula = matricula
        rA.TipoRegistro = tipoRegistro

        If leitora = 1 Then
            rA.TipoPeriferico = TiposPerifericos.Barras
        Else
            rA.TipoPeriferico = TiposPerifericos.Proximidade
        End If

        RaiseEvent RegistroOnline(_online_equip.ID, rA)
    End Sub

    Private Function VerificarGiro(direcao As String) As Char
        ' Only "2" means exit; every other value, including an empty one, counts as entry.
        If direcao = "2" Then Return "S"c Else Return "E"c
    End Function

    Private Function RemoverCaracteresReservados(texto As String) As String
        For Each c As Char In {"+"c, "["c, "]"c, "/"c}
            If texto.Contains(c) Then
                texto = texto.Replace(c, " "c)
            End If
        Next
        Return texto
    End Function

#Region " Enviar para catraca "

    '+---------------------------------------+
    '|                 EH                    |
    '|   Enviar Data / Hora e Horário de     |
    '|                 Verão                 |
    '+---------------------------------------+

    '<02>[TAM] [TAM] <SEP> "EH" <SEP> "00" <SEP> [DD/MM/AA] [HH:mm:SS] <SEP> [Verao1] <SEP> [Verao2] <03> 

    'Exemplos: (Os índices com o separador final não precisa)
    '<02>[0068] <SEP> "EH" <SEP> "00" <SEP> [10/04/14] [08:15:45] <SEP> [00/00/00] <SEP> [00/00/00]<03> 
    Private Function EnviarDataHora(dadosDataHora As sDadosDataHora) As stuRESPOSTA_OFFLINE
        Dim resultado As New stuRESPOSTA_OFFLINE

        Dim dadosResposta As New sDadosLeitura

        Dim strComando As New System.Text.StringBuilder
        dadosDataHora.DataHora = Now
        strComando.Append(dadosDataHora.DataHora.ToString("dd/MM/yy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
        strComando.Append("]")
        ' An unset Date equals Nothing (its default value), so the fixed "00/01/01" placeholder is
        ' sent in its place.
        If dadosDataHora.VeraoInicio = Nothing Then
            strComando.Append("00/01/01")
        Else
            strComando.Append(dadosDataHora.VeraoInicio.ToString("dd/MM/yy", System.Globalization.CultureInfo.InvariantCulture))
        End If
        strComando.Append("]")
        If dadosDataHora.VeraoFim = Nothing Then
            strComando.Append("00/01/01")
        Else
            strComando.Append(dadosDataHora.VeraoFim.ToString("dd/MM/yy", System.Globalization.CultureInfo.InvariantCulture))
        End If

        resultado = EnviarComandoPadrao(strComando.ToString, PC_CMD_ENVIAR_DATA_HORA, dadosResposta, PC_ERRO_VAZIO)

        Return resultado
    End Function


    '*************************************************
    ' EC
    ' Enviar Configuraçãos
    '*************************************************

    '<02>[TAM]+[TAM]+"EC"+"00[MODO]+ "0"+D_"570"_Q_ "+1[DSP_MODO_RAPIDO]+"5"[MIN_BIO_QUALITY]+ "0" [AUTO_ON]+ "1" [1:N]+N_085_ "+ (+[LUMINOSIDADE]+ "1"[LEITOR_1]+ "1"[LEITOR_2]+ "0"[LEITOR_3]+ "2"[ENTRADA_DIGITAL1]+ "1"[ENTRADA_DIGITAL2]+ "4"[GPIO1]+ "9"[GPIO2]+ "9"[GPIO3]+ "D"[GPIO4]+ "D"[GPIO5]+ "D"[GPIO6]+ "D"[GPIO7]+ "D"+ [CHECKSUM]+<03>
    'Exemplos: (Os indices com o separador final não precisa)
    '"<02>[0068]+EC+00+MODO[C]+MSG_DISPLAY[MSG_AMS]+LEITOR_VER_DIG[0]+DSP_SENSIBILIDADE[5]+DSP_SEGURANCA[5]+DSP_QLDE_IMG[0]+DSP_MODO_RAPIDO[1]+MIN_BIO_QUALITY[5]+AUTO_ON[0]+1:N[1]+LUMINOSIDADE[08]+LEITOR_1[1]+LEITOR_2[1]+LEITOR_3[0]+ENTRADA_DIGITAL1[30]+ENTRADA_DIGITAL2[31]+GPIO1[8]+GPIO2[9]+GPIO3[39]+GPIO4[10]+GPIO5[11]+GPIO6[12]+GPIO7[17]+CATRACA[B]+[CHECKSUM]+<03>"
    Private Function EnviarConfiguracoes(config As sConfigLeitoras) As stuRESPOSTA_OFFLINE

        Dim resultado As New stuRESPOSTA_OFFLINE

        Dim dadosResposta As New sDadosLeitura

        Dim strComando As New System.Text.StringBuilder

        strComando.Append(PC_CMD_MODO)
        strComando.Append("[")
        strComando.Append("C")

        resultado = EnviarComandoPadrao(strComando.ToString, PC_CMD_ENVIAR_CONFIGURACOES, dadosResposta, PC_ERRO_VAZIO)
        strComando.Clear()

        AlterarPadraoBracoCatraca(TipoEstadoBraco.Bloqueado)

        strComando.Append(PC_CMD_LEITOR_1)
        strComando.Append("[")
        Select Case config.Leitora1
            Case SentidoLeitora.Ambos
                strComando.Append("B}A")
            Case SentidoLeitora.Bloqueado
                strComando.Append("N")
            Case SentidoLeitora.Entrada
                strComando.Append("B}E")
            Case SentidoLeitora.Saida
                strComando.Append("B}S")
        End Select
        resultado = EnviarComandoPadrao(strComando.ToString, PC_CMD_ENVIAR_CONFIGURACOES, dadosResposta, PC_ERRO_VAZIO)
        strComando.Clear()
        strComando.Append(PC_CMD_LEITOR_2)
        strComando.Append("[")
        Select Case config.Leitora2
            Case SentidoLeitora.Ambos
                strComando.Append("W}A")
            Case SentidoLeitora.Bloqueado
                strComando.Append("N")
            Case SentidoLeitora.Entrada
                strComando.Append("W}E")
            Case SentidoLeitora.Saida
                strComando.Append("W}S")
        End Select
        resultado = EnviarComandoPadrao(strComando.ToString, PC_CMD_ENVIAR_CONFIGURACOES, dadosResposta, PC_ERRO_VAZIO)
        strComando.Clear()

        Return resultado
    End Function

#End Region

#Region " Comunicar "

    ''' <summary>
    ''' The port number from the configuration gets the "COM" prefix; settings other than the baud
    ''' rate keep SerialPort's defaults. Any failure to create or open the port returns False.
    ''' </summary>
    Private Function AbrirPortaComunicacao(configuracaoEquipamento As BiometriaGalnelia.Configuracoes) As Boolean
        Try
            _comunicacaoSerial = New SerialPort()
            _comunicacaoSerial.PortName = "COM" & configuracaoEquipamento.PortaComunicacaoCatraca.ToString
            _comunicacaoSerial.BaudRate = 115200
            _comunicacaoSerial.Open()

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Scans up to the third '+' (the one after the version field) and returns every byte after it,
    ''' trailing checksum and ETX included. The scan leaves out the last two bytes, so separators
    ''' there are not counted.
    ''' </summary>
    Private Function LimparBufferResposta(bufferComu As Byte()) As Byte()
        Dim separador As Integer = 0
        Dim listaResposta(0) As Byte
        Dim i As Integer
        For i = 0 To bufferComu.Length - 3
            If bufferComu(i) = PC_SEPARADOR_BYTE Then
                separador += 1
                If separador = 3 Then Exit For
            End If
        Next
        If separador <> 3 Then
            Array.Resize(listaResposta, 0)
        Else
            ' i still points at the third separator when Exit For leaves the loop, so the
            ' increment starts the copy at the first data byte.
            i += 1
            Array.Resize(listaResposta, bufferComu.Length - i)
            Array.Copy(bufferComu, i, listaResposta, 0, bufferComu.Length - i)
        End If

        Return listaResposta
    End Function

    ''' <summary>
    ''' The command string becomes the data field after one more separator. For example, "MODO[C"
    ''' with "EC" gives the 15-byte payload "33+EC+00+MODO[C", so the length bytes are 15 and 0. The
    ''' reply is returned only through dadosResposta; the result only reports whether the write or
    ''' read failed.
    ''' </summary>
    Private Function EnviarComandoPadrao(buffer As String, comando As String, ByRef dadosResposta As sDadosLeitura, Optional versaoComando As String = "00") As stuRESPOSTA_OFFLINE

        'Guarda o resultado do comando que foi executado.
        Dim resultado As New stuRESPOSTA_OFFLINE

        Dim bufer As New List(Of Byte)

        'Monta o início do buffer padrão
        MontarInicioBuffer(bufer, comando, versaoComando)

        If buffer.Length <> 0 Then

            bufer.Add(PC_SEPARADOR_BYTE)

            'Mensagem a enviar
            For i = 0 To buffer.Length - 1
                bufer.Add(Asc(buffer(i)))
            Next

        End If

        MontarFimBuffer(bufer)

        If Not SendData(bufer.ToArray) Then
            resultado.ErroComunicacao = True
            Return resultado
        End If

        dadosResposta = ReadData()

        If dadosResposta.Erro Then
            resultado.ErroComunicacao = True
            Return resultado
        Else
            Return resultado
        End If

    End Function

    ''' <summary>
    ''' Blocks on the port. Any read that gets no bytes within 3 s throws TimeoutException, which
    ''' sets Erro without logging; other exceptions are logged and also set Erro.
    ''' </summary>
    Private Function ReadData() As sDadosLeitura
        Dim dadosLidos As sDadosLeitura
        Dim tamanhoDados As Integer
        Dim quantidadeBytesLidos As Integer
        'Primeiro lemos os dois primeiros bytes que definem o tamanho da resposta
        Dim arrayResposta(2) As Byte

        Try
            _comunicacaoSerial.ReadTimeout = 3000

            Dim lidosCabecalho As Integer = 0
            ' Read can return fewer bytes than asked, so the loop goes on until STX and both
            ' length bytes are in.
            Do While lidosCabecalho < arrayResposta.Length
                lidosCabecalho += _comunicacaoSerial.Read(arrayResposta, lidosCabecalho, arrayResposta.Length - lidosCabecalho)
            Loop

            'Pegamos os dois bytes e descobrimos quantos bytes virão, multiplicando primeiro o segundo camapo pelo máximo existente lá e depois somando com o primeiro(esse cara pode ir só até 255.
            'Depois somamos mais 1 pelo checkSum que vem na resposta.
            tamanhoDados = arrayResposta(1) + (arrayResposta(2) * 256) + 1

            If tamanhoDados <> 0 Then
                Dim arrayDados(1024 - 1) As Byte
                Dim posicaoResposta As Integer = 0
                Dim quantidadeLida As Integer = 0
                Dim arrayResposta1(tamanhoDados) As Byte

                ' Reads until the whole frame has arrived. Each read waits up to the 3 s
                ' timeout.
                Do While posicaoResposta <= tamanhoDados

                    ' Never asks for more than the bytes still missing, so bytes of the next frame
                    ' stay in the port's buffer.
                    quantidadeBytesLidos = _comunicacaoSerial.Read(arrayDados, 0, Math.Min(arrayDados.Length, tamanhoDados + 1 - posicaoResposta))

                    For i = 0 To quantidadeBytesLidos - 1
                        If posicaoResposta <= tamanhoDados Then
                            arrayResposta1(posicaoResposta) = arrayDados(i)
                            posicaoResposta += 1
                        End If
                    Next

                    If _comunicacaoSerial.BytesToRead > 0 Then
                        Threading.Thread.Sleep(100)
                    End If
                Loop

                dadosLidos.BufferComu = arrayResposta1
            End If

        Catch ex As TimeoutException
            dadosLidos.Erro = True
        Catch ex As Exception
            GravaErro(_sessao, ex)
            dadosLidos.Erro = True
        End Try

        Return dadosLidos

    End Function

    ''' <summary>
    ''' Write errors are logged and reported as False instead of being thrown.
    ''' </summary>
    Private Function SendData(dados As Byte()) As Boolean
        Try
            _comunicacaoSerial.Write(dados, 0, dados.Length)
            Return True
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Return False
        End Try
    End Function

    ' Calcula o checkSum.
    Private Function CheckSum(arrayBytes As Byte()) As Byte
        ' XOR of every byte, starting from the first. For example, bytes 3, 0 and 65 give 66. The
        ' array must not be empty; MontarFimBuffer always passes at least the two length bytes.
        Dim checkRet As Integer = arrayBytes(0)
        For i = 1 To arrayBytes.Length - 1
            checkRet = checkRet Xor CInt(arrayBytes(i))
        Next
        Return checkRet
    End Function

#End Region

#End Region

#Region " Eventos Internos "


    ''' <summary>
    ''' Set by the caller to stop polling, and reset to False by IniciarOnline. The loop reads it
    ''' without locking.
    ''' </summary>
    Public Property PararOnline As Boolean

#End Region

End Class
