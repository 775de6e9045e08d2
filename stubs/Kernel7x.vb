' STAND-IN for the terminal vendor's kernel (COM library Kernel7x.dll, ProgIds Kernel7x.Alternativo
' and Kernel7x.Hamster), which can't be had here. It talks to no hardware: each terminal is an
' in-memory Terminal7x at an address ("tcp:ip:port", "serial:COMn:code", "usb", "modem:COMn:phone",
' "gprs:port") that a test places with Terminal7x.Em. A card for an address where no terminal was
' placed is refused (-1); a terminal with Responde = False answers nothing (error 1, time-out).
' What the driver sends (clock, settings, access list, periods, schedules, messages, partition,
' templates) lands in the terminal; what it reads (records, settings, templates) comes from there.
' Only the members Henry7x calls.
Imports System.Runtime.InteropServices

Namespace Global.Kernel7x

    Public Enum SMsgVisor
        cmvPadrao
    End Enum

    ''' <summary>
    ''' One access record held by the terminal.
    ''' </summary>
    Public Class Registro7x
        Public Matricula As String
        Public Data As Date
        Public Flag As SFlagRegistro
        Public Saida As Boolean
        Public MaoDupla As Boolean
        Public Fonte As SFonteEntrada
        Public Dispositivo As Byte
        Public Negado As Boolean
        Public TipoNegado As STipoNegado = STipoNegado.ctnNenhum
        Public NumeroRelogio As Byte
    End Class

    ''' <summary>
    ''' One entry of the access list: Matricula (20 digits), Horario (index of the schedule),
    ''' Acesso, relays, Biometria (checks the finger), Master, SemDigital.
    ''' </summary>
    Public Class ItemAcesso7x
        Public Matricula As String
        Public Horario As Byte
        Public Acesso As SAcessoOffline
        Public Rele1, Rele2, Rele3, Biometria, Master, SemDigital As Boolean
    End Class

    ''' <summary>
    ''' One stored template. Codigo is the user id (see Alternativo.Bio_GeraUserID); Dedo is the
    ''' slot the terminal gave it, in arrival order per person.
    ''' </summary>
    Public Class Digital7x
        Public Codigo As String
        Public Matricula As String
        Public Dedo As Byte
        Public Master As Boolean
        Public Template As String
    End Class

    ''' <summary>
    ''' A terminal in memory: what the driver sent it and what a test put there.
    ''' </summary>
    Public Class Terminal7x
        Private Shared ReadOnly _terminais As New Dictionary(Of String, Terminal7x)(StringComparer.OrdinalIgnoreCase)

        Public Responde As Boolean = True
        Public Relogio As Date
        ''' <summary>Settings by group (the cfg_set* name without prefix, relays and sensors with their number).</summary>
        Public Config As New Dictionary(Of String, Object())
        Public StatusGiro As SStatusGiro
        Public ConfigDSP As Object() = {5, 5, 5, 0, False}
        ''' <summary>Start addresses: Funcoes, Feriados, Acionamentos, ListaAcesso, Periodos, Horarios, MsgEspecifica, Registros.</summary>
        Public Particionamento As Integer() = {512, 0, 0, 0, 0, 0, 0, 512}
        Public MsgPadrao As Object() = {SMsgEstilo.cmeDataHora, SMsgEstilo.cmeMatricula, SMsgEstilo.cmeMatricula, "", "", "", "", "", "", CByte(3), CByte(3)}
        Public MensagensEspecificas As New List(Of Object())
        Public ListaAcesso As New List(Of ItemAcesso7x)
        Public Periodos As New List(Of Object())
        Public Horarios As New List(Of String)
        Public Registros As New List(Of Registro7x)
        Public Digitais As New List(Of Digital7x)
        Public CapacidadeDigitais As Integer = 1000
        ''' <summary>Records the terminal hands over per packet.</summary>
        Public RegistrosPorPacote As Integer = 10

        ''' <summary>
        ''' The terminal at this address, placed there on first use.
        ''' </summary>
        Public Shared Function Em(ByVal Endereco As String) As Terminal7x
            SyncLock _terminais
                If Not _terminais.ContainsKey(Endereco) Then _terminais(Endereco) = New Terminal7x
                Return _terminais(Endereco)
            End SyncLock
        End Function

        Friend Shared Function Achar(ByVal Endereco As String) As Terminal7x
            SyncLock _terminais
                If _terminais.ContainsKey(Endereco) Then Return _terminais(Endereco)
                Return Nothing
            End SyncLock
        End Function
    End Class

    ''' <summary>
    ''' Builds the template upload command that Alternativo.Bio_EnvTemplate takes.
    ''' </summary>
    <ProgId("Kernel7x.Hamster")>
    Public Class Hamster
        Public Function EscreveComandoTemplate(ByVal Template As String, ByVal Matricula As String, ByVal Master As Boolean) As String
            Return "TPL]" & Matricula & "]" & If(Master, "1", "0") & "]" & Template
        End Function
    End Class

    <ProgId("Kernel7x.Alternativo")>
    Public Class Alternativo

        Public Event OnStatus(ByVal pThreadIndex As Integer, ByVal pDeviceID As Integer, ByVal pStatus As Integer)

        Private Class Card
            Public Terminal As Terminal7x
            Public Pacote As New List(Of Registro7x)
            Public Lido As Integer
            Public Lista As New List(Of Digital7x)
            Public Envio As New Dictionary(Of String, IList)
        End Class

        Private ReadOnly _cards As New List(Of Card)
        Private _erro As Integer
        Private _config As New Dictionary(Of String, Object())

        Public ReadOnly Property Versao As String
            Get
                Return "7.2.0.47"
            End Get
        End Property

        Public Function ThreadLastError(ByVal pThread As Integer) As Integer
            Return _erro
        End Function

#Region "Cards"
        Private Function Adiciona(ByVal Endereco As String) As Integer
            Dim t = Terminal7x.Achar(Endereco)
            If t Is Nothing Then
                _erro = 6
                Return -1
            End If
            _erro = 0
            _cards.Add(New Card With {.Terminal = t})
            Return _cards.Count - 1
        End Function

        Public Function AdicionaCardTcpIp(ByVal pIP As String, ByVal pMascara As String, ByVal pPorta As Integer, ByVal pCatraca As Boolean, ByVal pModo As SModoComunicacao) As Integer
            Return Adiciona("tcp:" & pIP & ":" & pPorta)
        End Function

        Public Function AdicionaCardSerial(ByVal pNumero As Byte, ByVal pPorta As String, ByVal pVelocidade As SVelocidade, ByVal pCatraca As Boolean, ByVal pModo As SModoComunicacao) As Integer
            Return Adiciona("serial:" & pPorta & ":" & pNumero)
        End Function

        Public Function AdicionaCardSerial485(ByVal pNumero As Byte, ByVal pPorta As String, ByVal pVelocidade As SVelocidade, ByVal pCatraca As Boolean, ByVal pModo As SModoComunicacao) As Integer
            Return Adiciona("serial:" & pPorta & ":" & pNumero)
        End Function

        Public Function AdicionaCardUsb(ByVal pCatraca As Boolean) As Integer
            Return Adiciona("usb")
        End Function

        Public Function AdicionaCardModem(ByVal pPorta As String, ByVal pTelefone As String, ByVal pCatraca As Boolean) As Integer
            Return Adiciona("modem:" & pPorta & ":" & pTelefone)
        End Function

        ''' <summary>
        ''' The terminal dials in: OnStatus reports 0 (synchronised) once it answers.
        ''' </summary>
        Public Function AdicionaCardGprs(ByVal pCatraca As Boolean, ByVal pPorta As Integer, ByVal pModo As SModoComunicacao) As Integer
            Dim h = Adiciona("gprs:" & pPorta)
            ' The status event fires synchronously inside this call, before the caller has the
            ' returned index, so a handler cannot yet have stored that card; the real kernel
            ' reports it only when a device actually connects over the network.
            If h > -1 AndAlso _cards(h).Terminal.Responde Then RaiseEvent OnStatus(h, 0, 0)
            Return h
        End Function

        Public Function RemoveCard(ByVal pThread As Integer) As Boolean
            If pThread < 0 OrElse pThread >= _cards.Count OrElse _cards(pThread) Is Nothing Then Return False
            _cards(pThread) = Nothing
            Return True
        End Function

        Public Function USB_Remove() As Boolean
            Return Terminal7x.Achar("usb") IsNot Nothing
        End Function

        ''' <summary>
        ''' SetICMPProtocol, SetSincronizar, SetConectado, SetConcentrador, setGPRSResetTimeout and
        ''' the Begin/EndLargeTransfer pair have empty bodies in this stub, so their flags and
        ''' timeouts change nothing here, unlike the real kernel, whose link to a physical device
        ''' these calls configure.
        ''' </summary>
        Public Sub SetICMPProtocol(ByVal pThread As Integer, ByVal pAtivo As Boolean)
        End Sub
        Public Sub SetSincronizar(ByVal pThread As Integer, ByVal pAtivo As Boolean)
        End Sub
        Public Sub SetConectado(ByVal pThread As Integer, ByVal pAtivo As Boolean)
        End Sub
        Public Sub SetConcentrador(ByVal pThread As Integer, ByVal pAtivo As Boolean)
        End Sub
        Public Function Set485OffNumber(ByVal pThread As Integer, ByVal pNumero As Byte) As Boolean
            Return Alvo(pThread) IsNot Nothing
        End Function
        Public Sub setGPRSResetTimeout(ByVal pThread As Integer, ByVal pTempo As SResetCon)
        End Sub
        Public Sub BeginLargeTransfer(ByVal pThread As Integer)
        End Sub
        Public Sub EndLargeTransfer(ByVal pThread As Integer)
        End Sub

        ''' <summary>
        ''' The terminal of this card, or Nothing with error 304 (no such card) or 1 (no answer).
        ''' </summary>
        Private Function Alvo(ByVal pThread As Integer) As Terminal7x
            _erro = 0
            If pThread < 0 OrElse pThread >= _cards.Count OrElse _cards(pThread) Is Nothing Then
                _erro = 304
                Return Nothing
            End If
            If Not _cards(pThread).Terminal.Responde Then
                _erro = 1
                Return Nothing
            End If
            Return _cards(pThread).Terminal
        End Function

        ''' <summary>
        ''' Items added for a later Envia* call on this card.
        ''' </summary>
        Private Function Envio(ByVal pThread As Integer, ByVal Tipo As String) As IList
            Dim c = _cards(pThread)
            If Not c.Envio.ContainsKey(Tipo) Then c.Envio(Tipo) = New List(Of Object)
            Return c.Envio(Tipo)
        End Function

        Private Function Envia(ByVal pThread As Integer, ByVal Tipo As String, ByVal Destino As IList) As Boolean
            Dim t = Alvo(pThread)
            If t Is Nothing Then Return False
            Dim itens = Envio(pThread, Tipo)
            Destino.Clear()
            For Each item In itens
                Destino.Add(item)
            Next
            itens.Clear()
            Return True
        End Function
#End Region

#Region "Relógio, catraca, configurações"
        Public Function EnviaDataHora(ByVal pThread As Integer, ByVal pData As Date) As Boolean
            Dim t = Alvo(pThread)
            If t Is Nothing Then Return False
            t.Relogio = pData
            Return True
        End Function

        Public Function EnviaTipoCatraca(ByVal pThread As Integer, ByVal pStatus As SStatusGiro, ByVal pCatraca As Byte) As Boolean
            Dim t = Alvo(pThread)
            If t Is Nothing Then Return False
            t.StatusGiro = pStatus
            Return True
        End Function

        Public Sub RecebeTipoCatraca(ByVal pThread As Integer, ByRef pStatus As SStatusGiro, ByRef pCatracas As Byte)
            Dim t = Alvo(pThread)
            If t Is Nothing Then Return
            pStatus = t.StatusGiro
            ' The turnstile count is fixed at 1 in this stub, whatever the terminal holds, and a
            ' terminal that doesn't answer leaves both ByRef arguments as the caller passed them.
            pCatracas = 1
        End Sub

        ''' <summary>
        ''' Loads the terminal's settings for the cfg_get* calls.
        ''' </summary>
        Public Function RecebeConfiguracao(ByVal pThread As Integer) As Boolean
            Dim t = Alvo(pThread)
            If t Is Nothing Then Return False
            _config = New Dictionary(Of String, Object())(t.Config)
            Return True
        End Function

        ''' <summary>
        ''' Writes the settings given by the cfg_set* calls to the terminal.
        ''' </summary>
        Public Function EnviaConfiguracao(ByVal pThread As Integer) As Boolean
            Dim t = Alvo(pThread)
            If t Is Nothing Then Return False
            For Each par In _config
                t.Config(par.Key) = par.Value
            Next
            Return True
        End Function

        Private Function Le(ByVal Grupo As String, ByVal Quantos As Integer) As Object()
            If _config.ContainsKey(Grupo) Then Return _config(Grupo)
            Dim zeros(Quantos - 1) As Object
            For i = 0 To Quantos - 1
                zeros(i) = 0
            Next
            Return zeros
        End Function

        Public Sub cfg_getInfo(ByRef pVersao As String, ByRef pPlaca As SPlacaCard, ByRef pOrion As Short, ByRef pExpansao As Short, ByRef pBiometria As SBiometria)
            ' This stub reports a fixed card type and biometrics kind, with the version string
            ' from Versao, and never assigns pOrion or pExpansao, so those keep the caller's
            ' values; it reads nothing from any terminal, and the card's own settings play no
            ' part.
            pVersao = Versao
            pPlaca = SPlacaCard.cpcCardV
            pBiometria = SBiometria.cb_S
        End Sub

        Public Sub cfg_setAntiPassBack(ByVal a As Short, ByVal b As Short, ByVal c As Byte)
            _config("AntiPassBack") = {a, b, c}
        End Sub
        Public Sub cfg_getAntiPassBack(ByRef a As Short, ByRef b As Short, ByRef c As Byte)
            Dim v = Le("AntiPassBack", 3) : a = v(0) : b = v(1) : c = v(2)
        End Sub

        Public Sub cfg_setCodigoBarras(ByVal a As Short, ByVal b As Short, ByVal c As Short, ByVal d As Short, ByVal e As Short, ByVal f As Short)
            _config("CodigoBarras") = {a, b, c, d, e, f}
        End Sub
        Public Sub cfg_getCodigoBarras(ByRef a As Short, ByRef b As Short, ByRef c As Short, ByRef d As Short, ByRef e As Short, ByRef f As Short)
            Dim v = Le("CodigoBarras", 6) : a = v(0) : b = v(1) : c = v(2) : d = v(3) : e = v(4) : f = v(5)
        End Sub

        Public Sub cfg_setConfig(ByVal pModo As SModoComunicacao, ByVal pTeclado As STeclado, ByVal pDigitos As Byte, ByVal pNivel As Byte, ByVal pToques As Byte,
                                 ByVal pSelecionados As String, ByVal pSenhaMenu As Short, ByVal pSenha As String, ByVal pCtrl As SCtrlAcesso)
            _config("Config") = {pModo, pTeclado, pDigitos, pNivel, pToques, pSelecionados, pSenhaMenu, pSenha, pCtrl}
        End Sub
        Public Sub cfg_getConfig(ByRef pModo As SModoComunicacao, ByRef pTeclado As STeclado, ByRef pDigitos As Byte, ByRef pNivel As Byte, ByRef pToques As Byte,
                                 ByRef pSelecionados As SDigitos, ByRef pSenhaMenu As Short, ByRef pSenha As String, ByRef pCtrl As SCtrlAcesso)
            Dim v = Le("Config", 9)
            pModo = v(0) : pTeclado = v(1) : pDigitos = v(2) : pNivel = v(3) : pToques = v(4)
            pSelecionados.Selecionados = CStr(v(5)) : pSenhaMenu = v(6) : pSenha = CStr(v(7)) : pCtrl = v(8)
        End Sub

        Public Sub cfg_setControles(ByVal a As Short, ByVal b As Short, ByVal c As Short, ByVal d As Short, ByVal e As Short, ByVal f As Short, ByVal g As Boolean, ByVal pAutoOn As SAutoOn)
            _config("Controles") = {a, b, c, d, e, f, g, pAutoOn}
        End Sub
        Public Sub cfg_getControles(ByRef a As Short, ByRef b As Short, ByRef c As Short, ByRef d As Short, ByRef e As Short, ByRef f As Short, ByRef g As Boolean, ByRef pAutoOn As SAutoOn)
            Dim v = Le("Controles", 8)
            a = v(0) : b = v(1) : c = v(2) : d = v(3) : e = v(4) : f = v(5) : g = v(6) : pAutoOn = v(7)
        End Sub

        Public Sub cfg_setControleLeitoras(ByVal a As Boolean, ByVal b As Boolean)
            _config("ControleLeitoras") = {a, b}
        End Sub
        Public Sub cfg_getControleLeitoras(ByRef a As Boolean, ByRef b As Boolean)
            Dim v = Le("ControleLeitoras", 2) : a = v(0) : b = v(1)
        End Sub

        Public Sub cfg_setCtrlAcessoEx(ByVal pGravacao As SGravacao, ByVal a As Short, ByVal b As Short, ByVal c As Short, ByVal d As Short, ByVal e As Short, ByVal f As Short)
            _config("CtrlAcessoEx") = {pGravacao, a, b, c, d, e, f}
        End Sub
        Public Sub cfg_getCtrlAcessoEx(ByRef pGravacao As SGravacao, ByRef a As Short, ByRef b As Short, ByRef c As Short, ByRef d As Short, ByRef e As Short, ByRef f As Short)
            Dim v = Le("CtrlAcessoEx", 7)
            pGravacao = v(0) : a = v(1) : b = v(2) : c = v(3) : d = v(4) : e = v(5) : f = v(6)
        End Sub

        Public Sub cfg_setEmpresas(ByVal a As String, ByVal b As String, ByVal c As String, ByVal d As String, ByVal e As String)
            _config("Empresas") = {a, b, c, d, e}
        End Sub
        Public Sub cfg_getEmpresas(ByRef a As String, ByRef b As String, ByRef c As String, ByRef d As String, ByRef e As String)
            Dim v = Le("Empresas", 5) : a = CStr(v(0)) : b = CStr(v(1)) : c = CStr(v(2)) : d = CStr(v(3)) : e = CStr(v(4))
        End Sub

        Public Sub cfg_setLeitores(ByVal a As SLeitor, ByVal b As SLeitor, ByVal c As SLeitor)
            _config("Leitores") = {a, b, c}
        End Sub
        Public Sub cfg_getLeitores(ByRef a As SLeitor, ByRef b As SLeitor, ByRef c As SLeitor)
            Dim v = Le("Leitores", 3) : a = v(0) : b = v(1) : c = v(2)
        End Sub

        Public Sub cfg_setReles(ByVal pRele As Integer, ByVal pStatus As SReleStatus, ByVal pNANF As SReleNANF, ByVal pTempo As Byte)
            _config("Reles" & pRele) = {pStatus, pNANF, pTempo}
        End Sub
        Public Sub cfg_getReles(ByVal pRele As Integer, ByRef pStatus As SReleStatus, ByRef pNANF As SReleNANF, ByRef pTempo As Byte)
            Dim v = Le("Reles" & pRele, 3) : pStatus = v(0) : pNANF = v(1) : pTempo = v(2)
        End Sub

        Public Sub cfg_setRevista(ByVal pTipo As STipoRevista, ByVal pPercentual As Byte)
            _config("Revista") = {pTipo, pPercentual}
        End Sub
        Public Sub cfg_getRevista(ByRef pTipo As STipoRevista, ByRef pPercentual As Byte)
            Dim v = Le("Revista", 2) : pTipo = v(0) : pPercentual = v(1)
        End Sub

        Public Sub cfg_setSensores(ByVal pSensor As Integer, ByVal a As Short, ByVal b As Short, ByVal c As Short, ByVal d As Short, ByVal e As Short, ByVal f As Short, ByVal g As Short, ByVal h As Short)
            _config("Sensores" & pSensor) = {a, b, c, d, e, f, g, h}
        End Sub
        Public Sub cfg_getSensores(ByVal pSensor As Integer, ByRef a As Short, ByRef b As Short, ByRef c As Short, ByRef d As Short, ByRef e As Short, ByRef f As Short, ByRef g As Short, ByRef h As Short)
            Dim v = Le("Sensores" & pSensor, 8)
            a = v(0) : b = v(1) : c = v(2) : d = v(3) : e = v(4) : f = v(5) : g = v(6) : h = v(7)
        End Sub

        Public Sub cfg_setControleTempos(ByVal pProcessamento As Integer, ByVal pLatencia As Integer)
            _config("ControleTempos") = {pProcessamento, pLatencia}
        End Sub
        Public Sub cfg_getControleTempos(ByRef pProcessamento As Integer, ByRef pLatencia As Integer)
            Dim v = Le("ControleTempos", 2) : pProcessamento = v(0) : pLatencia = v(1)
        End Sub

        Public Function EnviaConfigDSP(ByVal pThread As Integer, ByVal pNivel As Integer, ByVal pVelocidade As Integer, ByVal pSensibilidade As Integer, ByVal pQualidade As Integer, ByVal pIluminacao As Boolean) As Boolean
            Dim t = Alvo(pThread)
            If t Is Nothing Then Return False
            t.ConfigDSP = {pNivel, pVelocidade, pSensibilidade, pQualidade, pIluminacao}
            Return True
        End Function

        Public Sub RecebeConfigDSP(ByVal pThread As Integer, ByRef pNivel As Integer, ByRef pVelocidade As Integer, ByRef pSensibilidade As Integer, ByRef pQualidade As Integer, ByRef pIluminacao As Boolean, ByRef pOK As Boolean)
            Dim t = Alvo(pThread)
            pOK = t IsNot Nothing
            If Not pOK Then Return
            Dim v = t.ConfigDSP
            pNivel = v(0) : pVelocidade = v(1) : pSensibilidade = v(2) : pQualidade = v(3) : pIluminacao = v(4)
        End Sub
#End Region

#Region "Particionamento"
        ' Bytes an area takes for the given number of items.
        Public Function SRFuncoes(ByVal n As Integer) As Integer
            Return n * 20
        End Function
        Public Function SRFeriados(ByVal n As Integer) As Integer
            Return n * 3
        End Function
        Public Function SRAcionamentos(ByVal n As Integer) As Integer
            Return n * 6
        End Function
        Public Function SRListaAcesso(ByVal n As Integer) As Integer
            Return n * 12
        End Function
        Public Function SRPeriodos(ByVal n As Integer) As Integer
            Return n * 5
        End Function
        Public Function SRHorariosEscalas(ByVal n As Integer, ByVal pPerHorario As Integer, ByVal pEscalas As Integer, ByVal pHorEscalas As Integer) As Integer
            Return n * (1 + pPerHorario) + pEscalas * (1 + pHorEscalas)
        End Function
        Public Function SRMsgEspecifica(ByVal n As Integer, ByVal pMatPorMsg As Integer) As Integer
            Return n * (40 + pMatPorMsg * 10)
        End Function

        ''' <summary>
        ''' Refuses (error 303) areas out of order or a record area that leaves no room.
        ''' </summary>
        Public Function EnviaParticionamento(ByVal pThread As Integer, ByVal a As Integer, ByVal b As Integer, ByVal c As Integer, ByVal d As Integer, ByVal e As Integer, ByVal f As Integer, ByVal g As Integer, ByVal h As Integer) As Boolean
            Dim t = Alvo(pThread)
            If t Is Nothing Then Return False
            Dim areas = {a, b, c, d, e, f, g, h}
            Dim anterior As Integer = 512
            For Each inicio In areas
                If inicio <> 0 AndAlso inicio < anterior Then _erro = 303 : Return False
                If inicio <> 0 Then anterior = inicio
            Next
            If h >= 65535 Then _erro = 303 : Return False
            t.Particionamento = areas
            Return True
        End Function

        Public Sub RecebeParticionamento(ByVal pThread As Integer, ByRef a As Integer, ByRef b As Integer, ByRef c As Integer, ByRef d As Integer, ByRef e As Integer, ByRef f As Integer, ByRef g As Integer, ByRef h As Integer)
            Dim t = Alvo(pThread)
            If t Is Nothing Then Return
            Dim p = t.Particionamento
            a = p(0) : b = p(1) : c = p(2) : d = p(3) : e = p(4) : f = p(5) : g = p(6) : h = p(7)
        End Sub
#End Region

#Region "Mensagens"
        Public Function EnviaMsgPadrao(ByVal pThread As Integer, ByVal pEstiloP As SMsgEstilo, ByVal pEstiloE As SMsgEstilo, ByVal pEstiloS As SMsgEstilo,
                                       ByVal pP1 As String, ByVal pP2 As String, ByVal pE1 As String, ByVal pE2 As String, ByVal pS1 As String, ByVal pS2 As String,
                                       ByVal pVisor As SMsgVisor, ByVal pTempoE As Byte, ByVal pTempoS As Byte) As Boolean
            Dim t = Alvo(pThread)
            If t Is Nothing Then Return False
            t.MsgPadrao = {pEstiloP, pEstiloE, pEstiloS, pP1, pP2, pE1, pE2, pS1, pS2, pTempoE, pTempoS}
            Return True
        End Function

        Public Sub RecebeMsgPadrao(ByVal pThread As Integer, ByRef pEstiloP As SMsgEstilo, ByRef pEstiloE As SMsgEstilo, ByRef pEstiloS As SMsgEstilo,
                                   ByRef pP1 As String, ByRef pP2 As String, ByRef pE1 As String, ByRef pE2 As String, ByRef pS1 As String, ByRef pS2 As String,
                                   ByRef pOleds As Byte, ByRef pTempoE As Byte, ByRef pTempoS As Byte, ByRef pOK As Boolean)
            Dim t = Alvo(pThread)
            pOK = t IsNot Nothing
            If Not pOK Then Return
            Dim v = t.MsgPadrao
            pEstiloP = v(0) : pEstiloE = v(1) : pEstiloS = v(2)
            pP1 = v(3) : pP2 = v(4) : pE1 = v(5) : pE2 = v(6) : pS1 = v(7) : pS2 = v(8)
            pTempoE = v(9) : pTempoS = v(10) : pOleds = 0
        End Sub

        Public Sub Add_MsgEspec(ByVal pThread As Integer, ByVal pEstilo As SMsgEstilo, ByVal pTempo As Byte, ByVal pLinha1 As String, ByVal pLinha2 As String,
                                ByVal pMatricula As String, ByVal pData As Date, ByVal pExclusiva As Boolean)
            Envio(pThread, "MsgEspec").Add(New Object() {pMatricula, pLinha1, pLinha2, pData, pExclusiva, pEstilo, pTempo})
        End Sub

        Public Function EnviaMsgsEspecificas(ByVal pThread As Integer) As Boolean
            Dim t = Alvo(pThread)
            Return t IsNot Nothing AndAlso Envia(pThread, "MsgEspec", t.MensagensEspecificas)
        End Function
#End Region

#Region "Lista de acesso, períodos e horários"
        Public Sub Add_ItemAcesso(ByVal pThread As Integer, ByVal pMatricula As String, ByVal pHorario As Byte, ByVal pAcesso As SAcessoOffline, ByVal pValidadeInicio As Date,
                                  ByVal pValidadeFim As Date, ByVal pValidade As Boolean, ByVal pRele1 As Boolean, ByVal pRele2 As Boolean, ByVal pRele3 As Boolean,
                                  ByVal pBiometria As Boolean, ByVal pMaster As Boolean, ByVal pSemDigital As Boolean)
            Envio(pThread, "ListaAcesso").Add(New ItemAcesso7x With {.Matricula = pMatricula, .Horario = pHorario, .Acesso = pAcesso, .Rele1 = pRele1, .Rele2 = pRele2,
                                              .Rele3 = pRele3, .Biometria = pBiometria, .Master = pMaster, .SemDigital = pSemDigital})
        End Sub

        Public Function EnviaListaAcesso(ByVal pThread As Integer) As Boolean
            Dim t = Alvo(pThread)
            Return t IsNot Nothing AndAlso Envia(pThread, "ListaAcesso", t.ListaAcesso)
        End Function

        Public Sub Add_Periodo(ByVal pThread As Integer, ByVal pInicio As Date, ByVal pTolerancia As Byte, ByVal pDom As Boolean, ByVal pSeg As Boolean, ByVal pTer As Boolean,
                               ByVal pQua As Boolean, ByVal pQui As Boolean, ByVal pSex As Boolean, ByVal pSab As Boolean, ByVal pFer As Boolean)
            Envio(pThread, "Periodos").Add(New Object() {pInicio.ToString("HH:mm"), pTolerancia, pDom, pSeg, pTer, pQua, pQui, pSex, pSab, pFer})
        End Sub

        Public Function EnviaPeriodos(ByVal pThread As Integer) As Boolean
            Dim t = Alvo(pThread)
            Return t IsNot Nothing AndAlso Envia(pThread, "Periodos", t.Periodos)
        End Function

        ''' <summary>
        ''' pPeriodos holds the 1-based period numbers in three digits each; the schedule's number
        ''' comes back in pID.
        ''' </summary>
        Public Sub Add_Horario(ByVal pThread As Integer, ByVal pPeriodos As String, ByRef pID As Integer)
            Dim itens = Envio(pThread, "Horarios")
            itens.Add(pPeriodos)
            pID = itens.Count
        End Sub

        Public Function EnviaHorarios(ByVal pThread As Integer) As Boolean
            Dim t = Alvo(pThread)
            If t Is Nothing Then Return False
            For Each horario As String In Envio(pThread, "Horarios")
                For i = 0 To horario.Length - 3 Step 3
                    If CInt(horario.Substring(i, 3)) > t.Periodos.Count Then _erro = 15 : Return False
                Next
            Next
            Return Envia(pThread, "Horarios", t.Horarios)
        End Function
#End Region

#Region "Registros"
        Public Function ExistemRegistros(ByVal pThread As Integer) As Boolean
            Dim t = Alvo(pThread)
            Return t IsNot Nothing AndAlso t.Registros.Count > 0
        End Function

        ''' <summary>
        ''' Records held, or -1 when the terminal doesn't answer.
        ''' </summary>
        Public Function RecebeQtRegistros(ByVal pThread As Integer) As Integer
            Dim t = Alvo(pThread)
            If t Is Nothing Then Return -1
            Return t.Registros.Count
        End Function

        ''' <summary>
        ''' Takes the next packet of records; False with error 12 when none is left.
        ''' </summary>
        Public Function RecebePacote(ByVal pThread As Integer) As Boolean
            Dim t = Alvo(pThread)
            If t Is Nothing Then Return False
            Dim c = _cards(pThread)
            c.Pacote = t.Registros.Take(t.RegistrosPorPacote).ToList
            c.Lido = 0
            If c.Pacote.Count = 0 Then _erro = 12 : Return False
            Return True
        End Function

        Public Function QuantRegsColetados(ByVal pThread As Integer) As Integer
            If Alvo(pThread) Is Nothing Then Return 0
            Return _cards(pThread).Pacote.Count
        End Function

        Private Function Proximo(ByVal pThread As Integer) As Registro7x
            If Alvo(pThread) Is Nothing Then Return Nothing
            Dim c = _cards(pThread)
            If c.Lido >= c.Pacote.Count Then _erro = 12 : Return Nothing
            c.Lido += 1
            Return c.Pacote(c.Lido - 1)
        End Function

        Public Sub RegistroOff(ByVal pThread As Integer, ByRef pMVS As Byte, ByRef pDispositivo As Byte, ByRef pMatricula As String, ByRef pData As Date, ByRef pFlag As SFlagRegistro,
                               ByRef pSaida As Boolean, ByRef pMaoDupla As Boolean, ByRef pFlagDispositivo As Boolean, ByRef pNegado As Boolean, ByRef pFonte As SFonteEntrada,
                               ByRef pTipoNegado As STipoNegado)
            Dim r = Proximo(pThread)
            If r Is Nothing Then Return
            RegistroOffDe(r, pMVS, pDispositivo, pMatricula, pData, pFlag, pSaida, pMaoDupla, pFlagDispositivo, pNegado, pFonte, pTipoNegado)
        End Sub

        Public Sub RegistroOffExt(ByVal pThread As Integer, ByRef pMVS As Byte, ByRef pDispositivo As Byte, ByRef pMatricula As String, ByRef pData As Date, ByRef pFlag As SFlagRegistro,
                                  ByRef pSaida As Boolean, ByRef pMaoDupla As Boolean, ByRef pFonte As SFonteEntrada, ByRef pFlagDispositivo As Boolean, ByRef pNegado As Boolean,
                                  ByRef pTipoNegado As STipoNegado, ByRef pRelogio As Byte, ByRef pEventoMRP As Byte)
            Dim r = Proximo(pThread)
            If r Is Nothing Then Return
            RegistroOffDe(r, pMVS, pDispositivo, pMatricula, pData, pFlag, pSaida, pMaoDupla, pFlagDispositivo, pNegado, pFonte, pTipoNegado)
            pRelogio = r.NumeroRelogio : pEventoMRP = 0
        End Sub

        Private Sub RegistroOffDe(ByVal r As Registro7x, ByRef pMVS As Byte, ByRef pDispositivo As Byte, ByRef pMatricula As String, ByRef pData As Date, ByRef pFlag As SFlagRegistro,
                                  ByRef pSaida As Boolean, ByRef pMaoDupla As Boolean, ByRef pFlagDispositivo As Boolean, ByRef pNegado As Boolean, ByRef pFonte As SFonteEntrada,
                                  ByRef pTipoNegado As STipoNegado)
            pMVS = 0 : pDispositivo = r.Dispositivo : pMatricula = r.Matricula : pData = r.Data : pFlag = r.Flag : pSaida = r.Saida
            pMaoDupla = r.MaoDupla : pFlagDispositivo = r.Dispositivo <> 0 : pNegado = r.Negado : pFonte = r.Fonte : pTipoNegado = r.TipoNegado
        End Sub

        ''' <summary>
        ''' Deletes the packet last taken from the terminal.
        ''' </summary>
        Public Function ApagaUltimoPacote(ByVal pThread As Integer) As Boolean
            Dim t = Alvo(pThread)
            If t Is Nothing Then Return False
            For Each r In _cards(pThread).Pacote
                t.Registros.Remove(r)
            Next
            _cards(pThread).Pacote.Clear()
            Return True
        End Function
#End Region

#Region "Biometria"
        ''' <summary>
        ''' User id of a template: "7X", the template kind in two digits, M(aster) or N, six zeros,
        ''' the finger at index 11, then the person's number.
        ''' </summary>
        Public Function Bio_GeraUserID(ByVal pTipo As SBiometria, ByVal pMatricula As String, ByVal pDedo As Byte, ByVal pMaster As Boolean) As String
            Return "7X" & CInt(pTipo).ToString("00") & If(pMaster, "M", "N") & "000000" & (pDedo Mod 10).ToString & pMatricula
        End Function

        ' The person a user id belongs to: the id without the finger.
        Private Shared Function Pessoa(ByVal Codigo As String) As String
            If Codigo.Length < 12 Then Return Codigo
            Return Codigo.Remove(11, 1)
        End Function

        Public Function Bio_UsuariosQuant(ByVal pThread As Integer) As Integer
            Dim t = Alvo(pThread)
            If t Is Nothing Then Return -1
            Return t.Digitais.Count
        End Function

        Public Function Bio_UsuariosQuantLivre(ByVal pThread As Integer) As Integer
            Dim t = Alvo(pThread)
            If t Is Nothing Then Return 0
            Return t.CapacidadeDigitais - t.Digitais.Count
        End Function

        Public Function Bio_RecListaUsuarios(ByVal pThread As Integer) As Boolean
            Dim t = Alvo(pThread)
            If t Is Nothing Then Return False
            _cards(pThread).Lista = New List(Of Digital7x)(t.Digitais)
            Return True
        End Function

        ''' <summary>
        ''' Next template of the list taken by Bio_RecListaUsuarios; an empty number when done.
        ''' </summary>
        Public Sub Bio_GetUsuario(ByVal pThread As Integer, ByRef pMatricula As String, ByRef pCodigo As String, ByRef pDedo As Byte, ByRef pMaster As Boolean)
            Dim lista = _cards(pThread).Lista
            pMatricula = ""
            If lista.Count = 0 Then Return
            pMatricula = lista(0).Matricula : pCodigo = lista(0).Codigo : pDedo = lista(0).Dedo : pMaster = lista(0).Master
            lista.RemoveAt(0)
        End Sub

        Public Function Bio_UsuarioExiste(ByVal pThread As Integer, ByVal pCodigo As String) As Boolean
            Dim t = Alvo(pThread)
            Return t IsNot Nothing AndAlso t.Digitais.Exists(Function(d) Pessoa(d.Codigo) = Pessoa(pCodigo))
        End Function

        ''' <summary>
        ''' The template as the terminal sends it: its length in four digits, then one character a byte.
        ''' Nothing with error 15 when the terminal doesn't hold it.
        ''' </summary>
        Public Function Bio_RecTemplate(ByVal pThread As Integer, ByVal pCodigo As String) As String
            Dim t = Alvo(pThread)
            If t Is Nothing Then Return Nothing
            Dim d = t.Digitais.Find(Function(x) x.Codigo = pCodigo)
            If d Is Nothing Then _erro = 15 : Return Nothing
            Return d.Template.Length.ToString("0000") & d.Template
        End Function

        ''' <summary>
        ''' Stores a command built by Hamster.EscreveComandoTemplate in the person's next finger slot.
        ''' </summary>
        Public Function Bio_EnvTemplate(ByVal pThread As Integer, ByVal pComando As String) As Boolean
            Dim t = Alvo(pThread)
            If t Is Nothing Then Return False
            Dim partes = pComando.Split({"]"c}, 4)
            If partes.Length < 4 OrElse partes(0) <> "TPL" OrElse partes(3).Length = 0 Then _erro = 602 : Return False
            If t.Digitais.Count >= t.CapacidadeDigitais Then _erro = 203 : Return False
            Dim dedo = CByte(t.Digitais.FindAll(Function(x) x.Matricula = partes(1)).Count)
            Dim master = partes(2) = "1"
            t.Digitais.Add(New Digital7x With {.Matricula = partes(1), .Dedo = dedo, .Master = master, .Template = partes(3),
                                               .Codigo = Bio_GeraUserID(SBiometria.cb_S, partes(1), dedo, master)})
            Return True
        End Function

        ''' <summary>
        ''' Deletes the template with this id (pSomenteEsta) or every template of its person.
        ''' False with error 15 when nothing was deleted.
        ''' </summary>
        Public Function Bio_DelTemplate(ByVal pThread As Integer, ByVal pCodigo As String, ByVal pSomenteEsta As Boolean) As Boolean
            Dim t = Alvo(pThread)
            If t Is Nothing Then Return False
            Dim apagados As Integer
            If pSomenteEsta Then
                apagados = t.Digitais.RemoveAll(Function(d) d.Codigo = pCodigo)
            Else
                apagados = t.Digitais.RemoveAll(Function(d) Pessoa(d.Codigo) = Pessoa(pCodigo))
            End If
            If apagados = 0 Then _erro = 15 : Return False
            Return True
        End Function

        Public Function Bio_DelTemplateTodas(ByVal pThread As Integer) As Boolean
            Dim t = Alvo(pThread)
            If t Is Nothing Then Return False
            t.Digitais.Clear()
            Return True
        End Function
#End Region

    End Class

End Namespace
