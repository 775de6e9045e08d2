' Drives an access-control terminal over TCP and implements the IEquipamentoOffline contract. The
' constants give the protocol's framing bytes, command codes, configuration keys and status
' letters. An online mode runs FazPoolingOnline on a background thread, started by IniciaOnline
' and stopped by FinalizaOnline through the shared _online_parar flag. RespostaOnline formats a
' reply in _online_resposta from _online_equip and _online_equip_config, so those two fields must
' be set first, either by IniciaOnline or by the DadosEquipamentoOnline setter. The hardware
' commands exchange packets through EnviaComandoPadrao, and AbortaOperacaoCorrente can stop the
' fingerprint listing loop between packets.
Imports System.ServiceModel
Imports System.Text
Imports System.Net.Sockets
Imports System.Net
Imports Suprema

Partial Public Class HenryPrimmeAcesso
    Implements IEquipamentoOffline

    ''' <summary>
    ''' Framing values and command codes for the wire protocol. Command codes are passed as the
    ''' command argument of EnviaComandoPadrao, as the biometric pair is in RecebeListaDigitais and
    ''' ApagarDigitaisTodas.
    ''' </summary>
    Private Const PC_STARTER_BYTE As Byte = 2
    Private Const PC_ENDER_BYTE As Byte = 3
    Private Const PC_INDICE_MSG_GALNELIA As String = "66"
    Private Const PC_SEPARADOR_BYTE As Byte = 43
    Private Const PC_CMD_ENVIAR_CONFIG As String = "EC"
    Private Const PC_CMD_ENVIAR_EMPREGADOR As String = "EE"
    Private Const PC_CMD_ENVIAR_USUARIO As String = "EU"
    Private Const PC_CMD_ENVIAR_CARTAO As String = "ECAR"
    Private Const PC_CMD_ENVIAR_HORARIO As String = "EHOR"
    Private Const PC_CMD_ENVIAR_PERIODO As String = "EPER"
    Private Const PC_CMD_ENVIAR_MENSAGEM As String = "EMSG"
    Private Const PC_CMD_ENVIAR_DATA_HORA As String = "EH"
    Private Const PC_CMD_ENVIAR_REGISTROS_COLETADOS As String = "ER"
    Private Const PC_CMD_ENVIAR_BIOMETRIA As String = "ED"
    Private Const PC_CMD_RECEBER_CONFIG As String = "RC"
    Private Const PC_CMD_RECEBER_EMPREGADOR As String = "RE"
    Private Const PC_CMD_RECEBER_CARTAO As String = "RCAR"
    Private Const PC_CMD_RECEBER_USUARIO As String = "RU"
    Private Const PC_CMD_RECEBER_STATUS As String = "RQ"
    Private Const PC_CMD_RECEBER_DATA_HORA As String = "RH"
    Private Const PC_CMD_RECEBER_REGISTROS As String = "RR"
    Private Const PC_CMD_RECEBER_MENSAGEM As String = "RMSG"
    Private Const PC_CMD_RECEBER_BIOMETRIA As String = "RD"
    Private Const PC_CMD_EVENTO_ONLINE As String = "REON"
    ''' <summary>
    ''' Configuration keys exactly as the terminal spells them. Some values differ from the constant
    ''' name, such as PC_CONFIG_LATENCIA_OFF holding ESPERA_OFF and PC_CONFIG_MODO_TCP holding MODE,
    ''' so match device text by value, not by constant name.
    ''' </summary>
    Private Const PC_CONFIG_NR_EQUIP As String = "NR_EQUIP"
    Private Const PC_CONFIG_MSG_DISPLAY As String = "MSG_DISPLAY"
    Private Const PC_CONFIG_BEEP_TECLADO As String = "BEEP_TECLADO"
    Private Const PC_CONFIG_VOLUME As String = "VOLUME"
    Private Const PC_CONFIG_GER_INTELIGENTE As String = "GER_INTELIGENTE"
    Private Const PC_CONFIG_SENHA_MENU As String = "SENHA_MENU"
    Private Const PC_CONFIG_LAYOUT_TECLADO_USB As String = "LAYOUT_TECLADO_USB"
    Private Const PC_CONFIG_LEITOR_VER_DIG As String = "LEITOR_VER_DIG"
    Private Const PC_CONFIG_MODELO As String = "MODELO"
    Private Const PC_CONFIG_LEITOR_CARTAO As String = "LEITOR_CARTAO"
    Private Const PC_CONFIG_VERSAO_PRODUTO As String = "VERSAO_PRODUTO"
    Private Const PC_CONFIG_VERSAO_PROTOCOLO As String = "VERSAO_PROTOCOLO"
    Private Const PC_CONFIG_MODO_CADASTRO As String = "MODO_CADASTRO"
    Private Const PC_CONFIG_TIPO_VALIDA As String = "TIPO_VALIDA"
    Private Const PC_CONFIG_ARMAZENA_REGISTRO As String = "ARMAZENA_REGISTRO"
    Private Const PC_CONFIG_VALIDACAO_OFF As String = "VALIDACAO_OFF"
    Private Const PC_CONFIG_TIMEOUT_ON As String = "TIMEOUT_ON"
    Private Const PC_CONFIG_LATENCIA_OFF As String = "ESPERA_OFF"
    Private Const PC_CONFIG_TEMPO_PASSBACK As String = "TEMPO_PASSBACK"
    Private Const PC_CONFIG_DIRECAO_PASSBACK As String = "DIRECAO_PASSBACK"
    Private Const PC_CONFIG_VERIF_VALIDADE As String = "VERIF_VALIDADE"
    Private Const PC_CONFIG_VERIF_HORARIO As String = "VERIF_HORARIO"
    Private Const PC_CONFIG_GRAVACAO_CICLICA As String = "GRAVACAO_CICLICA"
    Private Const PC_CONFIG_ACESSO_USUARIO As String = "ACESSO_USUARIO"
    Private Const PC_CONFIG_ATIVA_MASTER As String = "ATIVA_MASTER"
    Private Const PC_CONFIG_BIOMETRIA_ONLINE As String = "BIOMETRIA_ONLINE"
    Private Const PC_CONFIG_IP As String = "IP"
    Private Const PC_CONFIG_MASC_SUBREDE As String = "MASC_SUBREDE"
    Private Const PC_CONFIG_DNS As String = "DNS"
    Private Const PC_CONFIG_GATEWAY As String = "GATEWAY"
    Private Const PC_CONFIG_MAC As String = "MAC"
    Private Const PC_CONFIG_PORTA_TCP As String = "PORTA_TCP"
    Private Const PC_CONFIG_VEL_SERIAL As String = "VEL_SERIAL"
    Private Const PC_CONFIG_TIPO_COM As String = "TIPO_COM"
    Private Const PC_CONFIG_CON_SEGURA As String = "CON_SEGURA"
    Private Const PC_CONFIG_IP_CON_SEGURA As String = "IP_CON_SEGURA"
    Private Const PC_CONFIG_CRIPTO_EN As String = "CRIPTO_EN"
    Private Const PC_CONFIG_CRIPTO_KEY As String = "CRIPTO_KEY"
    Private Const PC_CONFIG_DHCP As String = "DHCP"
    Private Const PC_CONFIG_MODO_TCP As String = "MODE"
    Private Const PC_CONFIG_IP_SERVIDOR As String = "IP_SERVER"
    Private Const PC_CONFIG_DSP_SENSIBILIDADE As String = "DSP_SENSIBILIDADE"
    Private Const PC_CONFIG_DSP_SEGURANCA As String = "DSP_SEGURANCA"
    Private Const PC_CONFIG_DSP_QLDE_IMG As String = "DSP_QLDE_IMG"
    Private Const PC_CONFIG_DSP_MODO_RAPIDO As String = "MODO_RAPIDO"
    Private Const PC_CONFIG_MIN_BIO_QUALITY As String = "MIN_BIO_QUALITY"
    Private Const PC_CONFIG_AUTO_ON As String = "AUTO_ON"
    Private Const PC_CONFIG_1N As String = "1:N"
    Private Const PC_CONFIG_LUMINOSIDADE As String = "LUMINOSIDADE"
    Private Const PC_CONFIG_LEITOR_1 As String = "LEITOR_1"
    Private Const PC_CONFIG_LEITOR_2 As String = "LEITOR_2"
    Private Const PC_CONFIG_LEITOR_3 As String = "LEITOR_3"
    Private Const PC_CONFIG_LEITOR_4 As String = "LEITOR_4"
    Private Const PC_CONFIG_TECLADO As String = "TECLADO"
    Private Const PC_CONFIG_ENTRADA_DIGITAL1 As String = "ENTRADA_DIGITAL1"
    Private Const PC_CONFIG_ENTRADA_DIGITAL2 As String = "ENTRADA_DIGITAL2"
    Private Const PC_CONFIG_RELE1 As String = "RELE1"
    Private Const PC_CONFIG_RELE2 As String = "RELE2"
    Private Const PC_CONFIG_RELE3 As String = "RELE3"
    Private Const PC_CONFIG_TAMPER_EXTERNO As String = "TAMPER_EXTERNO"
    Private Const PC_CONFIG_EXPANSAO_HABILITADO As String = "EXP_HABILITADO"
    Private Const PC_CONFIG_EXPANSAO_TEMPO_LIBERACAO As String = "EXP_TEMPO_LIBERACAO"
    Private Const PC_CONFIG_EXPANSAO_CATRACA_INVERTIDA As String = "EXP_CATRACA_INVERTIDA"
    Private Const PC_CONFIG_EXPANSAO_TIPO_LIBERACAO As String = "EXP_TIPO_LIBERACAO"
    Private Const PC_STATUS_DIGITAIS As String = "D"
    Private Const PC_STATUS_USUARIOS As String = "U"
    Private Const PC_STATUS_REGISTROS As String = "R"
    Private Const PC_STATUS_CARTOES As String = "C"
    Private Const PC_STATUS_BLOQUEADO As String = "TP"
    ''' <summary>
    ''' Passed as the last argument of EnviaComandoPadrao by both hardware commands at the end of
    ''' the class.
    ''' </summary>
    Private Const PC_ERRO_VAZIO As String = "00"

    ''' <summary>
    ''' QTDE_REGISTROS_PACOTE is a Byte, so it cannot exceed 255. TAMANHO_TEMPLATE has the same
    ''' value as UF_TEMPLATE_SIZE in the Suprema region.
    ''' </summary>
    Private Const QTDE_REGISTROS_PACOTE As Byte = 50
    Private Const TAMANHO_TEMPLATE As Integer = 384
    ''' <summary>
    ''' RecebeListaDigitais gives the PRIMMESF model the ARGOS packet count rather than this
    ''' constant.
    ''' </summary>
    Private Const DIVISAO_PACOTE_ENVIO_PRIMMESF As Integer = 5

    Private Const PING_N_VEZES As Integer = 3
    Private Const PING_TIMEOUT As Integer = 1000
    Private Const PING_INTERVALO_ONLINE As Integer = 3
    Private Const QUANTIDADE_REFERENCIA As Integer = 1
    Private Const N_TENTATIVAS As Integer = 3

    ''' <summary>
    ''' Connection defaults are port 3000 and a timeout of 20.0, unless the PortaRemota and
    ''' TimeoutConexao properties change them. RecebeListaDigitais reads myUltimoCodigoErro after a
    ''' failed exchange to tell the end of a listing from a real error.
    ''' </summary>
    Private myREMOTE_IP As String
    Private myREMOTE_PORT As UShort = 3000
    Private myTIMEOUT As Double = 20.0
    Private myUltimoCodigoErro As String

    ''' <summary>
    ''' Socket state for one connection. RecebeListaDigitais requires IsConnected to be True even
    ''' after Conectar reports OK.
    ''' </summary>
    Private myLISTENER As System.Net.Sockets.TcpListener
    Private myCLIENT As System.Net.Sockets.TcpClient
    Private mySTREAM As System.Net.Sockets.NetworkStream
    Private IsConnected As Boolean

    Private _sessao As Sessao

    ''' <summary>
    ''' _op_cancelada is set by AbortaOperacaoCorrente and checked once per packet in
    ''' RecebeListaDigitais. The flag is never cleared in this class.
    ''' </summary>
    Private _registrosOffline As New List(Of stuDADOSOFFLINE)
    Private _op_cancelada As Boolean

    ''' <summary>
    ''' State shared between the caller and the online thread. _online_parar is the stop request
    ''' that FinalizaOnline waits on, and _online_resposta holds the reply text RespostaOnline
    ''' builds.
    ''' </summary>
    Private _online_thread As System.Threading.Thread
    Private _online_equip As Equipamentos.stuEQUIPAMENTO
    Private _online_equip_config As sDadosConfigs
    Private _online_parar As Boolean
    Private _online_resposta As String

    ''' <summary>
    ''' Built once in the constructor as 16-character centred lines. RespostaOnline compares
    ''' incoming messages against them to detect a leading verdict line.
    ''' </summary>
    Private MSG_LIBERADO As String
    Private MSG_NEGADO As String

    ''' <summary>
    ''' Exposed read-only through ColetaOffEmEspera.
    ''' </summary>
    Private _iniciarColetaOff As Boolean
    Private _listaPessoasNoEquipamento As List(Of sDadosUsuario)



#Region "Suprema"
    ''' <summary>
    ''' Suprema scanner, manager and matcher handles. UF_TEMPLATE_SIZE is public so other code can
    ''' size template buffers.
    ''' </summary>
    Private mHamSuprema As Suprema.UFScanner
    Private manSuprema As Suprema.UFScannerManager = Nothing
    Private mMatcher As Suprema.UFMatcher
    Public Const UF_TEMPLATE_SIZE As Integer = 384
#End Region

#Region "Eventos"
    '***********************************************************************************
    ' Eventos
    '***********************************************************************************
    Public Event Mensagem As IEquipamentoOffline.MensagemEventHandler Implements IEquipamentoOffline.Mensagem
    Public Event RegistroOnline As RegistroOnlineEventHandler
    Public Event EventoOnline As EventoOnlineEventHandler
    Public Event MudouEstadoOnline As MudouEstadoOnlineEventHandler
    Public Event ExistemRegistrosOffline As ExistemRegistrosOfflineEventHandler
    Public Event GerouException As GerouExceptionEventHandler
#End Region

#Region "Propriedades"
    ''' <summary>
    ''' Shared fields hold one value for every instance of this class. Two terminals handled by
    ''' separate instances therefore see the same model, turnstile flag and TCP mode.
    ''' </summary>
    Private Shared ModeloEquipamento As TiposModelo
    Private Shared Catraca As Boolean

    Private Shared ModoConexao As ModoTCP

    Public Property PortaRemota() As UShort
        Get
            Return myREMOTE_PORT
        End Get
        Set(ByVal Value As UShort)
            myREMOTE_PORT = Value
        End Set
    End Property

    Public Property TimeoutConexao() As Double
        Get
            Return myTIMEOUT
        End Get
        Set(ByVal Value As Double)
            myTIMEOUT = Value
        End Set
    End Property

    Public Property IPRemoto() As String
        Set(ByVal value As String)
            myREMOTE_IP = value
        End Set
        Get
            Return myREMOTE_IP
        End Get
    End Property

    ''' <summary>
    ''' Setting this property also re-derives _online_equip_config from the equipment's Config. This
    ''' keeps RespostaOnline's two inputs consistent without restarting the online thread.
    ''' </summary>
    Public Property DadosEquipamentoOnline() As Equipamentos.stuEQUIPAMENTO
        Get
            Return _online_equip
        End Get
        Set(ByVal value As Equipamentos.stuEQUIPAMENTO)
            _online_equip = value
            _online_equip_config = RetornaConfig(_online_equip.Config)
        End Set
    End Property

    Public ReadOnly Property ColetaOffEmEspera() As Boolean
        Get
            Return _iniciarColetaOff
        End Get
    End Property

    Private _comunicandoServidor As Boolean
    Private _onlineParado As Boolean
#End Region

#Region "Inicialização"
    ''' <summary>
    ''' Translates the verdict words through the session and centres them in 16 columns. For
    ''' example, if the translations were ACESSO and NEGADO, MSG_NEGADO would be "ACESSO  NEGADO",
    ''' 14 characters padded to 16. The session is only stored, although it is passed ByRef.
    ''' </summary>
    Public Sub New(ByRef SessaoAtual As Sessao)
        _sessao = SessaoAtual
        MSG_NEGADO = CentralizaTexto(_sessao.TraduzPalavra("ACESSO", False, False).ToUpper & "  " & _sessao.TraduzPalavra("NEGADO", False, False).ToUpper, 16)
        MSG_LIBERADO = CentralizaTexto("** " & _sessao.TraduzPalavra("LIBERADO", False, False).ToUpper & " **", 16)
    End Sub
#End Region

#Region "Métodos Privados"

    ''' <summary>
    ''' Builds the reply for an online access event in the form code]time]message] and stores it in
    ''' _online_resposta instead of returning it. The direction comes from the model, the turnstile
    ''' flag, visitor handling and RetornarPerifericoAmbosLados.
    ''' </summary>
    Public Sub RespostaOnline(ByVal resposta As stuRESPOSTA_ONLINE, ByVal periferico As TiposPerifericos)
        Dim strResposta As New StringBuilder
        Dim TempoMensagem As Integer

        ' A zero display time defaults to 3.
        If resposta.TempoMensagem = 0 Then
            resposta.TempoMensagem = 3
        End If

        ' On a turnstile the 32-character message is split into two 16-character lines joined by
        ' "}". Otherwise a leading MSG_NEGADO or MSG_LIBERADO line is dropped, or the text is cut
        ' to 24 characters. If the text is too short, Substring throws and the message is left as
        ' it arrived.
        Try
            If _online_equip.Catraca Then
                resposta.Mensagem = resposta.Mensagem.Substring(0, 16) & "}" & resposta.Mensagem.Substring(16, 16)
            Else
                If resposta.Mensagem.StartsWith(MSG_NEGADO) Or resposta.Mensagem.StartsWith(MSG_LIBERADO) Then
                    resposta.Mensagem = resposta.Mensagem.Substring(16, 16)
                Else
                    resposta.Mensagem = resposta.Mensagem.Substring(0, 24)
                End If
            End If
        Catch ex As Exception

        End Try

        ' The ARGOS model opens both sides for any non-denial and sends no text.
        If _online_equip_config.Modelo = TiposModelo.ARGOS Then
            If resposta.Liberacao <> TiposRespostaOnline.Negado Then
                resposta.Liberacao = TiposRespostaOnline.AmbosOsLados
            End If

            resposta.Mensagem = ""
        Else
            ' Any non-turnstile release becomes both sides. On a turnstile, direction is widened
            ' only when the reading peripheral is configured for both directions.
            If resposta.Liberacao <> TiposRespostaOnline.Negado Then
                If _online_equip.Catraca = False Then
                    resposta.Liberacao = TiposRespostaOnline.AmbosOsLados
                Else
                    ' Visitors keep the direction they asked for when the configuration says to
                    ' ignore both-sides release for them.
                    If (resposta.EhVisitante = True) AndAlso (_online_equip_config.IgnorarAmbosLadosVisitantes = True) Then
                        resposta.Liberacao = resposta.Liberacao
                    Else
                        If RetornarPerifericoAmbosLados(periferico) Then
                            resposta.Liberacao = TiposRespostaOnline.AmbosOsLados
                        End If
                    End If
                End If
            End If
        End If

        ' Maps the verdict to its numeric code: Negado 30, AmbosOsLados 1, Entrada 5, Saida 6. Any
        ' other value appends no code, and the reply starts with "]". For example, a non-turnstile
        ' release with time 0 and message "OLA" becomes AmbosOsLados with time 3, and the
        ' Substring(0, 24) throws and leaves "OLA". If the cleanup calls leave "OLA" unchanged,
        ' the reply is "1]3]OLA]".
        If resposta.Liberacao = TiposRespostaOnline.Negado Then
            strResposta.Append(30)
        ElseIf resposta.Liberacao = TiposRespostaOnline.AmbosOsLados Then
            strResposta.Append(1)
        ElseIf resposta.Liberacao = TiposRespostaOnline.Entrada Then
            strResposta.Append(5)
        ElseIf resposta.Liberacao = TiposRespostaOnline.Saida Then
            strResposta.Append(6)
        End If
        strResposta.Append("]")

        TempoMensagem = 0
        ' A turnstile always uses the configured actuation time and ignores
        ' resposta.TempoMensagem.
        If _online_equip.Catraca Then
            TempoMensagem = _online_equip_config.CatracaTempoAcionamento
        Else
            TempoMensagem = resposta.TempoMensagem
        End If

        strResposta.Append(TempoMensagem)

        strResposta.Append("]")
        strResposta.Append(RemoveCaracteresReservados(Tira_Acentos(resposta.Mensagem)))
        strResposta.Append("]")

        _online_resposta = strResposta.ToString
    End Sub

    ''' <summary>
    ''' Reports whether the reader behind the given peripheral type is set for both directions.
    ''' Barcode, Mifare and proximity events check Leitor1, then Leitor2, then LeitorExterno, and
    ''' the first reader of the matching kind set to Ambos wins. Biometric and keypad events check
    ''' their own direction setting, and any other peripheral gives False.
    ''' </summary>
    Public Function RetornarPerifericoAmbosLados(ByVal Periferico As TiposPerifericos) As Boolean
        Select Case Periferico
            Case TiposPerifericos.Barras
                If (_online_equip_config.Leitor1.Configuracao = ConfiguracoesLeitores.CodigoDeBarras) AndAlso (_online_equip_config.Leitor1.Direcao = TiposDirecoes.Ambos) Then
                    Return True
                ElseIf _online_equip_config.Leitor2.Configuracao = ConfiguracoesLeitores.CodigoDeBarras AndAlso (_online_equip_config.Leitor2.Direcao = TiposDirecoes.Ambos) Then
                    Return True
                ElseIf _online_equip_config.LeitorExterno.Configuracao = ConfiguracoesLeitores.CodigoDeBarras AndAlso (_online_equip_config.LeitorExterno.Direcao = TiposDirecoes.Ambos) Then
                    Return True
                Else
                    Return False
                End If
            Case TiposPerifericos.Biometria
                If (_online_equip_config.LeitorBiometria.Direcao = TiposDirecoes.Ambos) Then
                    Return True
                Else
                    Return False
                End If
            Case TiposPerifericos.Mifare
                If (_online_equip_config.Leitor1.Configuracao = ConfiguracoesLeitores.Mifare) AndAlso (_online_equip_config.Leitor1.Direcao = TiposDirecoes.Ambos) Then
                    Return True
                ElseIf _online_equip_config.Leitor2.Configuracao = ConfiguracoesLeitores.Mifare AndAlso (_online_equip_config.Leitor2.Direcao = TiposDirecoes.Ambos) Then
                    Return True
                ElseIf _online_equip_config.LeitorExterno.Configuracao = ConfiguracoesLeitores.Mifare AndAlso (_online_equip_config.LeitorExterno.Direcao = TiposDirecoes.Ambos) Then
                    Return True
                Else
                    Return False
                End If
            Case TiposPerifericos.Proximidade
                ' Proximity counts both AbatrackII and Wiegand readers.
                If (_online_equip_config.Leitor1.Configuracao = ConfiguracoesLeitores.AbatrackII Or _online_equip_config.Leitor1.Configuracao = ConfiguracoesLeitores.Wiegand) AndAlso (_online_equip_config.Leitor1.Direcao = TiposDirecoes.Ambos) Then
                    Return True
                ElseIf (_online_equip_config.Leitor2.Configuracao = ConfiguracoesLeitores.AbatrackII Or _online_equip_config.Leitor2.Configuracao = ConfiguracoesLeitores.Wiegand) AndAlso (_online_equip_config.Leitor2.Direcao = TiposDirecoes.Ambos) Then
                    Return True
                ElseIf (_online_equip_config.LeitorExterno.Configuracao = ConfiguracoesLeitores.AbatrackII Or _online_equip_config.LeitorExterno.Configuracao = ConfiguracoesLeitores.Wiegand) AndAlso (_online_equip_config.LeitorExterno.Direcao = TiposDirecoes.Ambos) Then
                    Return True
                Else
                    Return False
                End If
            Case TiposPerifericos.Teclado
                If _online_equip_config.DirecaoTeclado.Direcao = TiposDirecoes.Ambos Then
                    Return True
                Else
                    Return False
                End If
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Only raises the flag. The running loop notices it after finishing its current packet.
    ''' </summary>
    Public Sub AbortaOperacaoCorrente()
        _op_cancelada = True
    End Sub

#Region "MÉTODOS PARA O MODO ONLINE"
    ''' <summary>
    ''' Returns without doing anything if a thread is still alive, so DadosEquip is ignored until
    ''' FinalizaOnline has run. Otherwise it sets the config and clears the stop flag and reply
    ''' before the thread starts, so the thread never sees stale values.
    ''' </summary>
    Public Sub IniciaOnline(ByVal DadosEquip As Equipamentos.stuEQUIPAMENTO)
        If _online_thread IsNot Nothing AndAlso _online_thread.IsAlive Then Exit Sub
        _online_equip = DadosEquip
        _online_equip_config = RetornaConfig(DadosEquip.Config)

        _online_parar = False
        _online_resposta = ""
        _online_thread = New System.Threading.Thread(AddressOf FazPoolingOnline)
        _online_thread.Start()
    End Sub

    ''' <summary>
    ''' Requests a stop and blocks in Join until FazPoolingOnline exits, so it returns only once
    ''' that routine has ended. Exceptions are swallowed.
    ''' </summary>
    Public Sub FinalizaOnline()
        Try
            If _online_thread IsNot Nothing AndAlso _online_thread.IsAlive Then
                _online_parar = True
                _online_thread.Join()
                _online_thread = Nothing
            End If

        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "COMANDOS DE HARDWARE"
    ''' <summary>
    ''' Downloads the terminal's fingerprint templates packet by packet into Lista. It connects
    ''' once, asks for a batch starting at index id, decodes and adds the templates, and repeats.
    ''' The loop ends when a packet is empty, when the terminal returns error code 26, or on
    ''' cancellation, and it disconnects on every exit.
    ''' </summary>
    Public Function RecebeListaDigitais(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO, ByRef Lista As DataTableListaDigitais) As stuRESPOSTA_OFFLINE
        Dim resposta As New stuRESPOSTA_OFFLINE
        Dim pacote As sDadosLeitura
        Dim digitais As New StringBuilder
        Dim id As Integer = 0

        Dim _config = RetornaConfig(DadosEquip.Config)

        Dim RespostaConexao As ResultadoConectar
        Dim QuantidadePacote As Integer

        ' The batch size in the request depends on the model.
        If _config.Modelo = TiposModelo.ARGOS OrElse _config.Modelo = TiposModelo.PRIMMESF Then
            QuantidadePacote = DIVISAO_PACOTE_ENVIO_ARGOS
        Else
            QuantidadePacote = DIVISAO_PACOTE_ENVIO_PRIMME
        End If

        RespostaConexao = Conectar(DadosEquip)

        If RespostaConexao <> ResultadoConectar.OK Then
            resposta.ErroComunicacao = True
            resposta.MensagemErro = RetornaMensagemErro(RespostaConexao)
        ElseIf Not IsConnected Then
            resposta.ErroComunicacao = True
            resposta.MensagemErro = RetornaMensagemErro(ResultadosComunicacao.NaoConectado)
        Else
            Do
                pacote = Nothing

                Try
                    ' The request reads "L]" & batch size & "}" & start index; the first request
                    ' starts at 0.
                    resposta = Me.EnviaComandoPadrao(DadosEquip, "L]" & QuantidadePacote & "}" & id, PC_CMD_RECEBER_BIOMETRIA, pacote, False, PC_ERRO_VAZIO)

                    If resposta.ErroComunicacao Then
                        ' Error code 26 is treated as the normal end of the list, so the result is
                        ' reported as success.
                        If Me.myUltimoCodigoErro = "26" Then
                            resposta.ErroComunicacao = False
                            resposta.MensagemErro = ""
                        End If
                        Exit Do
                    End If

                Catch ex As Exception
                    GravaErro(_sessao, ex)
                    resposta.ErroComunicacao = True
                    resposta.MensagemErro = RetornaMensagemErro(ResultadosComunicacao.FalhaAoReceberDados) & " " & ex.Message
                End Try

                Dim RetornaItens As Boolean = True

                Try
                    digitais.Length = 0

                    ' Keeps the bytes from index 2 to Length-3, dropping the first two and the
                    ' last two. For a 10-byte buffer, indices 2 to 7 are kept.
                    For i = 2 To pacote.BufferComu.Length - 3
                        digitais.Append(Chr(pacote.BufferComu(i)))
                    Next

                    ' A lone "0" means the packet carries no templates.
                    If digitais.ToString = "0" Then
                        digitais.Clear()
                    End If

                    ' Everything up to and including the first "+" is dropped, leaving only the
                    ' template list.
                    Dim posicaoMais As Integer = digitais.ToString.IndexOf("+")
                    If posicaoMais <> (-1) Then
                        digitais.Remove(0, (posicaoMais + 1))
                    End If

                    If digitais.Length <> 0 Then
                        ' Templates are separated by "]", and the identifier is the digits left in
                        ' each piece after Somente_Numeros.
                        Dim templatesRecebidos As String() = digitais.ToString.Split("]"c)
                        Dim n_identificador As String

                        For idx As Integer = 0 To templatesRecebidos.Length - 1
                            n_identificador = Somente_Numeros(templatesRecebidos(idx))
                            ' For ARGOS, an identifier already in Lista is blanked so it is not
                            ' added twice. The row filter is then reset so the table view stays
                            ' unfiltered.
                            If _config.Modelo = TiposModelo.ARGOS Then
                                Lista.DefaultView.RowFilter = "n_identificador = '" & n_identificador & "'"
                                If Lista.DefaultView.Count <> 0 Then
                                    n_identificador = ""
                                End If
                                Lista.DefaultView.RowFilter = ""
                            End If

                            ' Blank or "0" identifiers are skipped, but they still count toward id
                            ' on non-ARGOS models.
                            If Not (String.IsNullOrEmpty(n_identificador) Or n_identificador = "0") Then
                                Lista.IncluirLinha(n_identificador, "A", False, False, templatesRecebidos(idx), ScannersDigitais.TiposBiometrias.Online)
                            End If

                            ' Non-ARGOS models advance the index once per template: three
                            ' templates from id 0 move it to 3. ARGOS advances once per packet,
                            ' below.
                            If _config.Modelo <> TiposModelo.ARGOS Then
                                id += 1
                            End If

                            ' RetornaItens stays True only when the packet had no content, and
                            ' that is what ends the loop.
                            RetornaItens = False

                        Next

                        If _config.Modelo = TiposModelo.ARGOS Then
                            id += 1
                        End If
                    End If

                Catch ex As Exception
                    ' A decoding failure disconnects and returns at once, discarding the normal
                    ' exit path.
                    resposta.ErroComunicacao = True
                    resposta.MensagemErro = RetornaMensagemErro(ResultadosComunicacao.HouveErroDecodificar)
                    Desconectar()
                    Return resposta
                End Try

                If RetornaItens Then
                    Exit Do
                End If

                If _op_cancelada Then
                    Exit Do
                End If
            Loop
        End If

        Desconectar()
        Return resposta
    End Function

    ''' <summary>
    ''' Sends "C" with the biometric command to clear all templates in one exchange. There is no
    ''' explicit Conectar or Desconectar here, and it passes True where RecebeListaDigitais passes
    ''' False.
    ''' </summary>
    Public Function ApagarDigitaisTodas(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE
        Dim resposta As New stuRESPOSTA_OFFLINE
        Dim pacote As New sDadosLeitura

        resposta = EnviaComandoPadrao(DadosEquip, "C", PC_CMD_ENVIAR_BIOMETRIA, pacote, True, PC_ERRO_VAZIO)

        Return resposta
    End Function
#End Region

#End Region

End Class
