' Connects fingerprint scanners and turnstiles. It stores general and per-equipment settings as
' pipe-joined strings. It captures single templates for enrollment by polling a flag that the
' Griaule onImage handler clears. It runs an online loop that turns scanner images into
' AcessoOnline events and caller answers into pin pulses. Callers add equipment with
' AdicionarEquipamentoOnline, then call IniciarOnline, which starts a thread that keeps the
' library open, reloads templates and polls rotation sensors until PararOnline joins it. Every
' per-equipment array is indexed by the position at which the equipment was added. Scanner events,
' the online thread, the reload timer and release threads all share this class's fields.
Imports System.Threading
Imports System.Windows.Forms
Imports Galnelia.DBA
Imports GriauleFingerprintLibrary
Imports GriauleFingerprintLibrary.DataTypes
Imports GriauleFingerprintLibrary.Events
Imports System.Runtime.InteropServices
Imports System.IO.Ports
Imports System.Security.Permissions

Public Class BiometriaGalnelia

    ''' <summary>
    ''' Raised by ProcessaAcessoOnline with the person id returned by Match, and by the controller
    ''' handler with 0. The handler is expected to answer through ResponderOnline, which reads the
    ''' scanner recorded just before the event was raised.
    ''' </summary>
    Public Event AcessoOnline(ByVal pessoaId As Integer, ByVal matricula As String, ByVal equipamentoId As Integer, ByVal sentido As Sentido, ByVal semDigital As Boolean, ByVal periferico As TiposPerifericos)
    ''' <summary>
    ''' The direction is 'E' or 'S' only when both serial sensors are configured. With one sensor,
    ''' or on LPT, it is Nothing. The controller's own rotations pass through unchanged.
    ''' </summary>
    Public Event GirouBraco(ByVal equipamentoID As Integer, ByVal sentido As Char?)
    ''' <summary>
    ''' Raised on a new thread when a scanner registered as Leitor1 of some equipment plugs (True)
    ''' or reports any other status (False). This only happens while scanners are not being listed.
    ''' </summary>
    Public Event EstadoComunicacao(ByVal equipamentoId As Integer, ByVal conectado As Boolean)
    'Constantes GERAL
    Private _sessao As Sessao
    ''' <summary>
    ''' Key under which SalvarConfiguracaoGeral stores, and RetornaConfiguracaoGeral reads, the
    ''' pipe-joined general settings.
    ''' </summary>
    Private Const CONFIG_GERAL_BIO_GALNELIA As String = "GERAL_BIO_GALNELIA"

    'Constantes GRIAULE
    Private WithEvents _griauleCore As FingerprintCore
    ''' <summary>
    ''' Loaded by the constructor and reloaded by ConferirDigital. Its Tolerancia and RotacaoMaxima
    ''' are passed to identify and verify each time FazerAlgoGriaule starts capture.
    ''' </summary>
    Private _configsGriaule As ConfiguracaoGeral
    ''' <summary>
    ''' Scanner ids added on SENSOR_PLUG and removed on other statuses. FazerAlgoGriaule empties it
    ''' at each start. CapturarUmaDigital refuses to capture while it is empty.
    ''' </summary>
    Private _listaScanners As New List(Of String)
    ''' <summary>
    ''' While True, onStatus only records scanners. It neither starts capture nor raises
    ''' EstadoComunicacao, so a listing does not begin reading fingers.
    ''' </summary>
    Private _listandoScanners As Boolean
    ''' <summary>
    ''' Result of the current enrollment capture, written by onImage and returned by
    ''' CapturarUmaDigital.
    ''' </summary>
    Private _dadosTemplate As ScannersDigitais.TemplateScanner
    ''' <summary>
    ''' Routes images: while True, onImage fills _dadosTemplate; while False, images go to online
    ''' access. onImage clears it after any image, which ends the wait in CapturarUmaDigital.
    ''' </summary>
    Private _capturandoTemplate As Boolean
    ''' <summary>
    ''' Set by CancelaCapturaUmaDigital and checked on each 50 ms turn of the capture wait.
    ''' </summary>
    Private _cancelaCapturaTemplate As Boolean

    'Constantes ONLINE
    Private _listaEquipsOnline As New List(Of Equipamentos.stuEQUIPAMENTO)
    ''' <summary>
    ''' Parsed settings, one per equipment, filled by IniciarOnline from each equipment's Config
    ''' string.
    ''' </summary>
    Private _listaEquipsConfigs() As Configuracoes
    ''' <summary>
    ''' Scanner id that produced the last access on each equipment. AdicionarEquipamentoOnline adds
    ''' an entry alongside each equipment, and ResponderOnline uses it to choose a reader's
    ''' direction.
    ''' </summary>
    Private _ultimoScannerAcesso As New List(Of String)
    ''' <summary>
    ''' One serial port per equipment; it stays Nothing for equipment that does not use serial
    ''' communication.
    ''' </summary>
    Private _portaSerial As SerialPort()
    ''' <summary>
    ''' LPT status byte read when the port was opened. MonitoraGiroLpt treats it as the resting
    ''' state.
    ''' </summary>
    Private _listaEstadoLPT() As Byte
    ''' <summary>
    ''' Last LPT status byte read per equipment, so a rotation is reported only on the reading that
    ''' first leaves the resting state.
    ''' </summary>
    Private _listaLeituraLPT() As Byte
    ''' <summary>
    ''' In-memory templates searched by Match. Reloads build a new list and then swap the reference,
    ''' so a running Match keeps the list it started with.
    ''' </summary>
    Private _listaTemplates As New List(Of DadosTemplateOnline)
    ''' <summary>
    ''' Pairs a stored template with its row id and owner. Match compares the row id against the id
    ''' to skip and returns the owner.
    ''' </summary>
    Private Structure DadosTemplateOnline
        Public DigitalId As Integer
        Public PessoaId As Integer
        Public Template As FingerprintTemplate

        Public Sub New(digitalId As Integer, pessoaId As Integer, template As FingerprintTemplate)
            Me.DigitalId = digitalId
            Me.PessoaId = pessoaId
            Me.Template = template
        End Sub
    End Structure

    ''' <summary>
    ''' Online worker thread. A non-Nothing value makes IniciarOnline return without starting a
    ''' second one.
    ''' </summary>
    Private _threadOnline As Thread
    ''' <summary>
    ''' Polled by the AbrirOnline loop every 50 ms; setting it makes the loop clean up and return.
    ''' </summary>
    Private _pararOnline As Boolean
    ''' <summary>
    ''' Fires every 10 seconds on a thread-pool thread, in parallel with the online loop and any
    ''' Match in progress.
    ''' </summary>
    Private _timerRecarregarDigitais As System.Threading.Timer
    ''' <summary>
    ''' Row count and highest id seen at the last load. The timer uses them to decide between
    ''' appending new rows and a full reload.
    ''' </summary>
    Private _ultQuantidadeDigitais As Integer
    Private _ultIdDigitais As Integer
    ''' <summary>
    ''' Last DSR and CTS levels per equipment. LeEstadoPinoSerial needs them to report only the
    ''' change to asserted.
    ''' </summary>
    Private _ultimosEstadosDsr() As Boolean
    Private _ultimosEstadosCts() As Boolean
    ''' <summary>
    ''' Set for each equipment by the serial rotation monitor and read by the release routines to
    ''' end their wait early.
    ''' </summary>
    Private _listaGirou() As Boolean

    ''' <summary>
    ''' Created by AbrirOnline for equipment of type TipoCatraca.HenryCatmec3. Its RegistroOnline
    ''' and GravarGiro events are handled below, and release requests for that type go to it.
    ''' </summary>
    Private WithEvents _henryCatmec3 As HenryCatmec3

    ''' <summary>
    ''' Chooses Enroll (True) or Extract (False) when onImage handles a capture image.
    ''' </summary>
    Private fazerCadastramentoDigital As Boolean


    ''' <summary>
    ''' Signature used for the actions given to FazerAlgoGriaule and for the lambdas run on
    ''' background threads.
    ''' </summary>
    Private Delegate Sub AcaoGriaule()
    ''' <summary>
    ''' True after the controller itself requested access. ResponderOnline then keeps the caller's
    ''' Liberacao instead of deriving it from the reader direction, and clears the flag.
    ''' </summary>
    Private _solicitou_acesso_via_catmec As Boolean

#Region "Liberação de Paralela"

    ''' <summary>
    ''' Status register address of each parallel port; each value is one above the matching data
    ''' port in PortaLpt.
    ''' </summary>
    Private Enum RegistradorStatusLpt As Integer
        Lpt1 = 889
        Lpt2 = 633
    End Enum

    ''' <summary>
    ''' Data port addresses written through Out32 to drive the release pins.
    ''' </summary>
    Private Enum PortaLpt As Integer
        Lpt1 = 888
        Lpt2 = 632
    End Enum

    <Flags()>
    Private Enum PinoAcionar As Byte
        PINO_0 = 0
        PINO_2 = 1
        PINO_3 = 2
        PINO_4 = 4
        PINO_5 = 8
        PINO_6 = 16
        PINO_7 = 32
        PINO_8 = 64
        PINO_9 = 128
        TODOS = 255
    End Enum

    ''' <summary>
    ''' Writes a whole byte to the data port. Driving one pin therefore turns off any other pin not
    ''' in the mask, and writing PINO_0 clears the port.
    ''' </summary>
    Private Declare Sub LigaPinosLpt Lib "inpout32.dll" Alias "Out32" (ByVal portaLpt As PortaLpt, ByVal pino As PinoAcionar)

    ''' <summary>
    ''' Returns the raw status register byte. MonitoraGiroLpt compares it as a whole, not pin by
    ''' pin.
    ''' </summary>
    Private Declare Function LeEstadoLPT Lib "inpout32.dll" Alias "Inp32" (ByVal enderecoLpt As RegistradorStatusLpt) As Byte

#End Region

#Region "Enums e Classes"

    ''' <summary>
    ''' Stored as its byte value in configuration strings and cast from controller record types, so
    ''' the numeric values must stay as they are.
    ''' </summary>
    Public Enum Sentido As Byte
        Ambos = 0
        Entrada = 1
        Saida = 2
    End Enum

    ''' <summary>
    ''' Its byte value is field 4 of the configuration string. Desativado (0) is also what an empty
    ''' string parses to. ConfiguracaoManual keeps the stored pins and uses TempoAcionamentoPino as
    ''' its release time.
    ''' </summary>
    Public Enum TipoCatraca As Byte
        Desativado = 0
        HenryCatracaSemiEletronica
        TrixXPLite
        TecnibraTcaBio
        HenryCatmec3
        ConfiguracaoManual = 255
    End Enum

    Public Enum TipoComunicacao As Byte
        Serial = 0
        Lpt
    End Enum

    ''' <summary>
    ''' LiberarUm energizes, waits and releases. LiberarContinuo only energizes, and
    ''' LiberarContinuoCancela only waits and releases, so the two are used as a pair to hold a
    ''' turnstile open.
    ''' </summary>
    Public Enum TipoLiberacao As Byte
        LiberarUm = 0
        LiberarContinuo
        LiberarContinuoCancela
    End Enum

    Public Enum QualidadeBiometria As Byte
        Insuficiente = 0
        Baixa
        Media
        Alta
        LimiteMaximoAtingido
    End Enum

    ''' <summary>
    ''' General biometric settings. RetornaConfiguracaoGeral supplies defaults for every field when
    ''' nothing is stored.
    ''' </summary>
    Public Structure ConfiguracaoGeral
        Public QualidadeMinima As QualidadeBiometria
        Public MinimoCapturaDigitais As Byte
        Public DesativarConferencia As Boolean
        Public Tolerancia As Byte
        Public RotacaoMaxima As Byte
        Public ChaveLicenca As String
    End Structure

    ''' <summary>
    ''' Per-equipment settings. On serial, output pin 4 maps to DTR and 7 to RTS, and sensor pin 6
    ''' reads DSR and 8 reads CTS. On LPT, output pins 2 to 9 map to data bits. A sensor pin of 0
    ''' means no sensor.
    ''' </summary>
    Public Structure Configuracoes
        Public Leitor1 As String
        Public Leitor2 As String
        Public SentidoLeitor1 As Sentido
        Public SentidoLeitor2 As Sentido
        Public TipoCatraca As TipoCatraca
        Public PinoAcionaEntrada As Byte
        Public PinoAcionaSaida As Byte
        Public PinoSensorEntrada As Byte
        Public PinoSensorSaida As Byte
        Public TipoComunicacaoCatraca As TipoComunicacao
        Public PortaComunicacaoCatraca As Integer
        Public TempoAcionamentoPino As Integer
        ''' <summary>
        ''' Reader directions for the controller type. They are written to, and read from, the
        ''' string only when there are extra fields.
        ''' </summary>
        Public ConfiguracoesLeitoras As HenryCatmec3.sConfigLeitoras
    End Structure

#End Region

#Region "Construtor e Métodos Genericos"

    ''' <summary>
    ''' Serializes settings in a fixed field order that RetornaConfigs reads back. For the three
    ''' preset turnstile types, pin numbers are replaced by fixed values for the chosen
    ''' communication, and changing the parameter does not affect the caller's copy. A reader id
    ''' containing '|' would shift every later field on reading.
    ''' </summary>
    Public Shared Function RetornaStringConfigs(ByVal config As Configuracoes) As String
        Dim campos As New List(Of String)
        campos.Add(config.Leitor1)
        campos.Add(config.Leitor2)
        campos.Add(CType(config.SentidoLeitor1, Byte).ToString)
        campos.Add(CType(config.SentidoLeitor2, Byte).ToString)
        campos.Add(CType(config.TipoCatraca, Byte).ToString)

        ' Preset pins: serial presets use 4 (DTR) and 7 (RTS) to release and 6/8 to sense, and LPT
        ' presets use data pins 2 and 3. ConfiguracaoManual and other types keep the values given.
        Select Case config.TipoCatraca
            Case TipoCatraca.HenryCatracaSemiEletronica
                If config.TipoComunicacaoCatraca = TipoComunicacao.Lpt Then
                    config.PinoAcionaEntrada = 2
                    config.PinoAcionaSaida = 3
                    config.PinoSensorEntrada = 9
                    ' A sensor of 0 leaves a single active sensor, so MonitoraGiroSerial reports
                    ' rotations on this type without direction.
                    config.PinoSensorSaida = 0
                Else
                    config.PinoAcionaEntrada = 4
                    config.PinoAcionaSaida = 7
                    config.PinoSensorEntrada = 8
                    config.PinoSensorSaida = 0
                End If
            Case TipoCatraca.TrixXPLite
                If config.TipoComunicacaoCatraca = TipoComunicacao.Lpt Then
                    config.PinoAcionaEntrada = 2
                    config.PinoAcionaSaida = 3
                    config.PinoSensorEntrada = 9
                    config.PinoSensorSaida = 10
                Else
                    config.PinoAcionaEntrada = 4
                    config.PinoAcionaSaida = 7
                    config.PinoSensorEntrada = 6
                    config.PinoSensorSaida = 8
                End If
            Case TipoCatraca.TecnibraTcaBio
                If config.TipoComunicacaoCatraca = TipoComunicacao.Lpt Then
                    config.PinoAcionaEntrada = 2
                    config.PinoAcionaSaida = 3
                    config.PinoSensorEntrada = 0
                    config.PinoSensorSaida = 0
                Else
                    config.PinoAcionaEntrada = 4
                    config.PinoAcionaSaida = 7
                    config.PinoSensorEntrada = 0
                    config.PinoSensorSaida = 0
                End If
        End Select

        campos.Add(config.PinoAcionaEntrada.ToString)
        campos.Add(config.PinoAcionaSaida.ToString)
        campos.Add(config.PinoSensorEntrada.ToString)
        campos.Add(config.PinoSensorSaida.ToString)
        campos.Add(CType(config.TipoComunicacaoCatraca, Byte).ToString)
        campos.Add(config.PortaComunicacaoCatraca.ToString)
        campos.Add(config.TempoAcionamentoPino.ToString)
        ' Fields 12 and 13 are written only for this type, which makes its string longer than the
        ' others.
        If config.TipoCatraca = TipoCatraca.HenryCatmec3 Then
            campos.Add(CType(config.ConfiguracoesLeitoras.Leitora1, Byte).ToString)
            campos.Add(CType(config.ConfiguracoesLeitoras.Leitora2, Byte).ToString)
        End If

        ' Example: readers "A" and "B", directions 1 and 2, preset type 2 on serial port 3 with
        ' time 3 gives "A|B|1|2|2|4|7|6|8|0|3|3".
        Return String.Join("|", campos.ToArray)
    End Function

    ''' <summary>
    ''' Parses the string written by RetornaStringConfigs. Readers start as empty strings so the
    ''' Equals comparisons in ProcessaAcessoOnline never meet Nothing. A string with fewer than 11
    ''' fields, or with a non-numeric field, throws.
    ''' </summary>
    Public Shared Function RetornaConfigs(ByVal configs As String) As Configuracoes
        Dim retorno As New Configuracoes
        retorno.Leitor1 = String.Empty
        retorno.Leitor2 = String.Empty

        ' Empty or Nothing yields TipoCatraca 0 (Desativado), so online mode leaves that equipment
        ' untouched.
        If String.IsNullOrEmpty(configs) Then
            Return retorno
        End If

        Dim config() = configs.Split("|"c)
        retorno.Leitor1 = config(0)
        retorno.Leitor2 = config(1)
        retorno.SentidoLeitor1 = CType(CByte(config(2)), Sentido)
        retorno.SentidoLeitor2 = CType(CByte(config(3)), Sentido)
        retorno.TipoCatraca = CType(CByte(config(4)), TipoCatraca)
        retorno.PinoAcionaEntrada = CByte(config(5))
        retorno.PinoAcionaSaida = CByte(config(6))
        retorno.PinoSensorEntrada = CByte(config(7))
        retorno.PinoSensorSaida = CByte(config(8))
        retorno.TipoComunicacaoCatraca = CType(CByte(config(9)), TipoComunicacao)
        retorno.PortaComunicacaoCatraca = CInt(config(10))
        ' Strings without field 11 get a release time of 3, which AcionaLpt and AcionaSerial turn
        ' into 30 steps of 100 ms.
        If config.Length > 11 Then
            retorno.TempoAcionamentoPino = CInt(config(11))
        Else
            retorno.TempoAcionamentoPino = 3
        End If
        ' Once field 12 is present, field 13 is read too, so both must be there.
        If (config.Length > 12) Then
            retorno.ConfiguracoesLeitoras.Leitora1 = CType(CByte(config(12)), HenryCatmec3.SentidoLeitora)
            retorno.ConfiguracoesLeitoras.Leitora2 = CType(CByte(config(13)), HenryCatmec3.SentidoLeitora)
        End If
        Return retorno
    End Function

    ''' <summary>
    ''' Maps a quality level to fixed Portuguese text that is not passed through TraduzPalavra.
    ''' Values outside the enum return an empty string.
    ''' </summary>
    Public Shared Function TextoQualidadeBiometria(ByVal qualidade As QualidadeBiometria) As String
        Select Case qualidade
            Case QualidadeBiometria.Insuficiente
                Return "Insuficiente"

            Case QualidadeBiometria.Baixa
                Return "Baixa"

            Case QualidadeBiometria.Media
                Return "Média"

            Case QualidadeBiometria.Alta
                Return "Alta"

            Case QualidadeBiometria.LimiteMaximoAtingido
                Return "Limite Máximo Atingido"

            Case Else
                Return String.Empty

        End Select
    End Function

    ''' <summary>
    ''' Turns a pin number from the settings into its data bit as 2^(numero-2). Example: pin 5 gives
    ''' 2^3 = 8 = PINO_5, and pin 9 gives 128. Numbers outside 2 to 9, including 0, give PINO_0,
    ''' which adds nothing when combined with Or.
    ''' </summary>
    Private Function NumeroParaPino(ByVal numero As Byte) As PinoAcionar
        If (numero >= 2 AndAlso numero <= 9) Then
            Dim valor As Byte = CByte(2 ^ (numero - 2))
            Return CType(valor, PinoAcionar)
        Else
            Return PinoAcionar.PINO_0
        End If
    End Function

    ''' <summary>
    ''' Sets DTR when pin 4 is in the list and RTS when pin 7 is; other pin numbers are ignored. A
    ''' port that is not open is left alone, and a slot still holding Nothing throws, which the
    ''' callers catch.
    ''' </summary>
    Private Sub LigaPinosSerial(ByVal indiceEquipamento As Integer, ByVal ligar As Boolean, ByVal ParamArray pinos() As Byte)

        If Not _portaSerial(indiceEquipamento).IsOpen Then
            Return
        End If

        If Array.IndexOf(pinos, CByte(4)) > -1 Then
            _portaSerial(indiceEquipamento).DtrEnable = ligar
        End If

        If Array.IndexOf(pinos, CByte(7)) > -1 Then
            _portaSerial(indiceEquipamento).RtsEnable = ligar
        End If


    End Sub

    ''' <summary>
    ''' Edge detector for the serial sensor lines, shared by both sensors of an equipment through
    ''' the per-equipment arrays.
    ''' </summary>
    Private Function LeEstadoPinoSerial(ByVal indiceEquipamento As Integer, ByVal pino As Byte) As Boolean

        If Not _portaSerial(indiceEquipamento).IsOpen Then
            Return False
        End If

        ' Pin numbers other than 6 and 8 always read False, so such a sensor never reports a
        ' rotation.
        Select Case pino
            Case 6
                ' Reports True only on a change to asserted; a held line or a release reads False.
                ' The last state is kept per equipment for each signal.
                If _ultimosEstadosDsr(indiceEquipamento) <> _portaSerial(indiceEquipamento).DsrHolding Then
                    _ultimosEstadosDsr(indiceEquipamento) = _portaSerial(indiceEquipamento).DsrHolding
                    Return _portaSerial(indiceEquipamento).DsrHolding
                End If
            Case 8
                If _ultimosEstadosCts(indiceEquipamento) <> _portaSerial(indiceEquipamento).CtsHolding Then
                    _ultimosEstadosCts(indiceEquipamento) = _portaSerial(indiceEquipamento).CtsHolding
                    Return _portaSerial(indiceEquipamento).CtsHolding
                End If
        End Select


        Return False

    End Function

#End Region

    ''' <summary>
    ''' The session must be usable here, because the general settings are read immediately.
    ''' </summary>
    Public Sub New(ByVal DLLSessao As Sessao)
        _sessao = DLLSessao
        _configsGriaule = RetornaConfiguracaoGeral()
    End Sub

    ''' <summary>
    ''' Field order must match what RetornaConfiguracaoGeral reads. The Boolean is written as its
    ''' ToString text so CBool can read it back. The copy in _configsGriaule is not refreshed here,
    ''' only by a later ConferirDigital or a new instance.
    ''' </summary>
    Public Sub SalvarConfiguracaoGeral(ByVal config As ConfiguracaoGeral)
        Dim campos As New List(Of String)
        campos.Add(CType(config.QualidadeMinima, Byte).ToString)
        campos.Add(config.MinimoCapturaDigitais.ToString)
        campos.Add(config.DesativarConferencia.ToString)
        campos.Add(config.Tolerancia.ToString)
        campos.Add(config.RotacaoMaxima.ToString)
        campos.Add(config.ChaveLicenca)

        Dim strConfig As String = String.Join("|", campos.ToArray)

        _sessao.SalvarConfig(CONFIG_GERAL_BIO_GALNELIA, strConfig)
    End Sub

    ''' <summary>
    ''' Starts from defaults, which a stored string overrides. Example: "3|5|True|60|45" sets
    ''' quality Alta, 5 captures, checking off, tolerance 60 and rotation 45, and keeps an empty
    ''' license key. Fewer than five fields, or non-numeric ones, throw.
    ''' </summary>
    Public Function RetornaConfiguracaoGeral() As ConfiguracaoGeral
        Dim Config As New ConfiguracaoGeral

        Config.QualidadeMinima = QualidadeBiometria.Media
        Config.MinimoCapturaDigitais = 3
        Config.DesativarConferencia = False
        Config.Tolerancia = 70
        Config.RotacaoMaxima = 90
        Config.ChaveLicenca = String.Empty

        Dim str As String = _sessao.LerConfig(CONFIG_GERAL_BIO_GALNELIA)

        If Not String.IsNullOrEmpty(str) Then
            Dim configs() As String = str.Split("|"c)

            Config.QualidadeMinima = CType(CByte(configs(0)), QualidadeBiometria)
            Config.MinimoCapturaDigitais = CByte(configs(1))
            Config.DesativarConferencia = CBool(configs(2))
            Config.Tolerancia = CByte(configs(3))
            Config.RotacaoMaxima = CByte(configs(4))

            ' The license key is optional, so older five-field strings still load.
            If configs.Length > 5 Then
                Config.ChaveLicenca = configs(5)
            End If
        End If

        Return Config
    End Function

    ''' <summary>
    ''' Starts the license installer from the application path with the key as its command line and
    ''' does not wait for it. CaminhoApp is concatenated directly, so it must end with a path
    ''' separator. A failure to start is ignored.
    ''' </summary>
    Public Sub InstalarLicenca(ByVal chave As String)
        Try
            Process.Start(_sessao.CaminhoApp & "InstalaLicencaBioGalnelia.exe", chave)
        Catch ex As Exception

        End Try
    End Sub

#Region "Métodos GRIAULE"

    ''' <summary>
    ''' Created once and reused. Because the field is WithEvents, onImage and onStatus are attached
    ''' as soon as it is assigned.
    ''' </summary>
    Private Sub CriaGriauleCore()
        If _griauleCore Is Nothing Then
            _griauleCore = New GriauleFingerprintLibrary.FingerprintCore()
        End If
    End Sub

    ''' <summary>
    ''' Translates the library's negative error codes into session-translated text. Unknown codes
    ''' fall back to a generic message that includes the number.
    ''' </summary>
    Private Function MensagemErro(ByVal codigo_erro As Integer) As String

        Select Case codigo_erro

            Case -1
                Return _sessao.TraduzPalavra("Falha na inicialização")

            Case -2
                Return _sessao.TraduzPalavra("Biblioteca não foi inicializada")

            Case -3
                Return _sessao.TraduzPalavra("Licença não foi encontrada")

            Case -4
                Return _sessao.TraduzPalavra("Licença inválida")

            Case -5
                Return _sessao.TraduzPalavra("Parâmetro não foi informado")

            Case -6
                Return _sessao.TraduzPalavra("Falha inesperada na biblioteca")

            Case -7
                Return _sessao.TraduzPalavra("Falha ao alocar memória")

            Case -8
                Return _sessao.TraduzPalavra("Parâmetros incorretos foram informados")

            Case -9
                Return _sessao.TraduzPalavra("Licença de demonstração da biometria está vencida")

            Case Else
                Return _sessao.TraduzPalavra("Houve um erro inesperado") & " - " & _
                       _sessao.TraduzPalavra("Código") & ": " & codigo_erro.ToString

        End Select
    End Function

    ''' <summary>
    ''' Brackets any library work: Initialize, optional capture initialization with the tolerance
    ''' and rotation settings, the action on the calling thread, then the matching finalization. The
    ''' scanner list is emptied first so that plug events raised during startup rebuild it. If the
    ''' action throws, the finalization calls are skipped and the exception reaches the caller. In
    ''' online mode the action is the whole AbrirOnline loop, so the library stays initialized until
    ''' it ends.
    ''' </summary>
    Private Sub FazerAlgoGriaule(ByVal acao As AcaoGriaule, ByVal iniciarCaptura As Boolean)

        CriaGriauleCore()
        _listaScanners.Clear()

        _griauleCore.Initialize()

        If iniciarCaptura Then
            _griauleCore.CaptureInitialize()
            _griauleCore.SetIdentifyParameters(_configsGriaule.Tolerancia, _configsGriaule.RotacaoMaxima)
            _griauleCore.SetVerifyParameters(_configsGriaule.Tolerancia, _configsGriaule.RotacaoMaxima)
        End If

        If Not acao Is Nothing Then
            acao.Invoke()
        End If

        If iniciarCaptura Then
            _griauleCore.CaptureFinalize()
        End If

        _griauleCore.Finalizer()
    End Sub

#Region "Métodos para captura de template em Cadastro"

    ''' <summary>
    ''' Lists connected scanners by keeping the library open for about three seconds while plug
    ''' events fill _listaScanners. Library failures are reported in the response instead of being
    ''' thrown. The ids returned also become the gate that CapturarUmaDigital checks, since the list
    ''' survives the finalization.
    ''' </summary>
    Public Function RetornaListaScanners(ByRef lista() As String) As stuRESPOSTA_OFFLINE
        Dim retorno As stuRESPOSTA_OFFLINE
        retorno = New stuRESPOSTA_OFFLINE
        ' Keeps onStatus from starting capture or raising state events while scanners are only
        ' being counted.
        _listandoScanners = True

        Dim fgProcurar As AcaoGriaule = AddressOf ProcurarScanners

        Try

            FazerAlgoGriaule(fgProcurar, True)

        Catch fpEx As Exceptions.FingerprintException
            retorno.ErroComunicacao = True
            retorno.MensagemErro = MensagemErro(fpEx.ErrorCode)
            GravaErro(_sessao, fpEx)

        Catch ex As Exception
            retorno.ErroComunicacao = True
            retorno.MensagemErro = _
                _sessao.TraduzPalavra("Houve um erro inesperado") & vbCrLf & vbCrLf & _
                _sessao.TraduzPalavra("Mensagem") & ": " & ex.Message
            GravaErro(_sessao, ex)

        End Try

        ' Reached after either Catch as well, so the listing flag never stays set.
        _listandoScanners = False

        lista = _listaScanners.ToArray

        Return retorno

    End Function

    ''' <summary>
    ''' Pumps the message loop for three seconds in 50 ms steps so the library's plug events can be
    ''' delivered while the caller waits.
    ''' </summary>
    Private Shared Sub ProcurarScanners()
        'Esperar máximo de 3 segundos para encontrar os scanners
        Dim inicio As DateTime = Now
        While (Now - inicio).TotalSeconds < 3
            Thread.Sleep(50)
            Application.DoEvents()
        End While
    End Sub

    ''' <summary>
    ''' Waits for one image from a scanner. onImage fills _dadosTemplate and clears
    ''' _capturandoTemplate, which ends the loop. Enrollment starts only when no comparison template
    ''' is given and fazerCadastramento is True; templateComparar has no other use here. The
    ''' returned structure is the shared field, so a later capture overwrites it.
    ''' </summary>
    Public Function CapturarUmaDigital(ByVal templateComparar() As Byte, ByVal fazerCadastramento As Boolean) As ScannersDigitais.TemplateScanner

        Try
            CriaGriauleCore()
            fazerCadastramentoDigital = fazerCadastramento
            _dadosTemplate = New ScannersDigitais.TemplateScanner

            ' Relies on a previous RetornaListaScanners or on online plug events; with no known
            ' scanner the capture fails at once.
            If _listaScanners.Count = 0 Then
                _dadosTemplate.Falha = True
                _dadosTemplate.MensagemFalha =
                    _sessao.TraduzPalavra("Não foi possível inicializar comunicação com o scanner")

                Return _dadosTemplate
            End If

            If templateComparar Is Nothing And fazerCadastramentoDigital Then
                _griauleCore.StartEnroll()
            End If

            _capturandoTemplate = True
            _cancelaCapturaTemplate = False
            ' Times out after 30 seconds of 50 ms waits, and cancellation is checked on the same
            ' turns.
            Dim tickInicio As DateTime = Now

            While _capturandoTemplate
                Thread.Sleep(50)
                Application.DoEvents()
                If (Now - tickInicio).TotalSeconds >= 30 Then
                    _dadosTemplate.Falha = True
                    _dadosTemplate.MensagemFalha = _sessao.TraduzPalavra("Tempo limite excedido")
                    Exit While
                ElseIf _cancelaCapturaTemplate Then
                    _dadosTemplate.Falha = True
                    _dadosTemplate.MensagemFalha = _sessao.TraduzPalavra("Processo cancelado")
                    Exit While
                End If
            End While

            ' Clears the flag on timeout or cancel so a late image is treated as an online access
            ' instead of overwriting this result.
            If _dadosTemplate.Falha Then
                _capturandoTemplate = False
                Return _dadosTemplate
            End If

        Catch ex As Exception
            GravaErro(_sessao, ex)
            _dadosTemplate.Falha = True
            _dadosTemplate.MensagemFalha = _
            _sessao.TraduzPalavra("Houve um erro inesperado") & " " & _
            _sessao.TraduzPalavra("ao comunicar com o scanner")
        End Try

        Return _dadosTemplate
    End Function

    Public Sub CancelaCapturaUmaDigital()
        _cancelaCapturaTemplate = True
    End Sub

#End Region

#Region "Métodos para conferência de template (Rotinas)"

    ''' <summary>
    ''' Reloads the settings each call and returns False when checking is disabled. Otherwise it
    ''' returns True when the template matches any stored template except the one with row id
    ''' digitalId, because Match returns the owner's id and 0 means no match. A Nothing template
    ''' throws on Length.
    ''' </summary>
    Public Function ConferirDigital(ByVal template() As Byte, ByVal digitalId As Integer) As Boolean
        _configsGriaule = RetornaConfiguracaoGeral()

        If _configsGriaule.DesativarConferencia Then
            Return False
        End If

        Dim f As FingerprintTemplate = New FingerprintTemplate()
        f.Buffer = template
        f.Size = template.Length
        Return (Match(f, digitalId) <> 0)
    End Function

#End Region

#Region "Métodos para conferência de template (Online)"

    ''' <summary>
    ''' Must be called before IniciarOnline. Each equipment also gets a scanner slot, so the two
    ''' lists stay the same length.
    ''' </summary>
    Public Sub AdicionarEquipamentoOnline(ByVal equip As Equipamentos.stuEQUIPAMENTO)
        _listaEquipsOnline.Add(equip)
        _ultimoScannerAcesso.Add(String.Empty)
    End Sub

    ''' <summary>
    ''' Sizes the per-equipment arrays to the registered count, refreshes each equipment and parses
    ''' its settings, then runs AbrirOnline inside FazerAlgoGriaule on a new thread. With no
    ''' equipment the arrays are empty and the loop only idles.
    ''' </summary>
    Public Sub IniciarOnline()
        Dim objEquipamentos As New Equipamentos(_sessao)

        ' The returning call still keeps the arrays and settings of the running session unchanged.
        If Not _threadOnline Is Nothing Then
            Return
        End If

        _pararOnline = False

        ' Ports are cleared after resizing, so no port from a previous session is reused. The
        ' DSR/CTS arrays are resized but not cleared, so their last levels carry over.
        ReDim Preserve _portaSerial(0 To _listaEquipsOnline.Count - 1)
        Array.Clear(_portaSerial, 0, _portaSerial.Length)

        ReDim Preserve _listaEstadoLPT(0 To _listaEquipsOnline.Count - 1)
        Array.Clear(_listaEstadoLPT, 0, _listaEstadoLPT.Length)
        ' Plain ReDim gives fresh zeroed arrays: no previous reading and no pending rotation.
        ReDim _listaLeituraLPT(0 To _listaEquipsOnline.Count - 1)
        ReDim _listaGirou(0 To _listaEquipsOnline.Count - 1)
        ReDim Preserve _ultimosEstadosDsr(0 To _listaEquipsOnline.Count - 1)
        ReDim Preserve _ultimosEstadosCts(0 To _listaEquipsOnline.Count - 1)

        ReDim Preserve _listaEquipsConfigs(0 To _listaEquipsOnline.Count - 1)
        Array.Clear(_listaEquipsConfigs, 0, _listaEquipsConfigs.Length)

        For index As Integer = 0 To _listaEquipsOnline.Count - 1
            objEquipamentos.LocalizarEquipamento(_listaEquipsOnline(index).ID, _listaEquipsOnline(index))
            _listaEquipsConfigs(index) = RetornaConfigs(_listaEquipsOnline(index).Config)
        Next

        Dim fgOnline As AcaoGriaule

        ' Wraps the whole online session so any exception from the library or the loop is logged
        ' rather than ending the process.
        fgOnline = Sub()
                       Try
                           FazerAlgoGriaule(AddressOf AbrirOnline, True)
                       Catch ex As Exception
                           GravaErro(_sessao, ex)
                       End Try
                   End Sub

        _threadOnline = New Thread(AddressOf fgOnline.Invoke)

        _threadOnline.Start()

    End Sub

    ''' <summary>
    ''' Sets the stop flag and blocks until the online thread has closed ports and finalized the
    ''' library. The controller is told to stop only after that.
    ''' </summary>
    Public Sub PararOnline()
        _pararOnline = True
        If Not _threadOnline Is Nothing Then
            _threadOnline.Join()
            _threadOnline = Nothing
        End If
        If (Not _henryCatmec3 Is Nothing) Then
            _henryCatmec3.PararOnline = True
        End If

    End Sub

    ''' <summary>
    ''' Applies the caller's decision to the equipment with this id. Unknown ids and disabled
    ''' equipment are ignored, and denials are ignored except for the controller type, which still
    ''' receives the answer. The chosen direction then drives an LPT pulse, the controller, or a
    ''' serial pulse on a separate thread, so the caller does not block for the release time.
    ''' </summary>
    Public Sub ResponderOnline(ByVal equipamentoId As Integer, ByVal resposta As stuRESPOSTA_ONLINE)
        Dim indiceEquipamento As Integer = -1

        For index As Integer = 0 To _listaEquipsOnline.Count - 1
            If _listaEquipsOnline(index).ID = equipamentoId Then
                indiceEquipamento = index
                Exit For
            End If
        Next

        If indiceEquipamento = -1 Then Return

        If _listaEquipsConfigs(indiceEquipamento).TipoCatraca = TipoCatraca.Desativado Then
            Return
        End If

        If resposta.Liberacao = TiposRespostaOnline.Negado AndAlso _listaEquipsConfigs(indiceEquipamento).TipoCatraca <> TipoCatraca.HenryCatmec3 Then
            Return
        End If

        Dim sentidoAcesso As Sentido

        ' With automatic side, the direction comes from the answer. A Liberacao outside the three
        ' cases leaves the default 0, which is Sentido.Ambos.
        If _listaEquipsOnline(indiceEquipamento).LadoAutomatico Then
            Select Case resposta.Liberacao
                Case TiposRespostaOnline.Entrada
                    sentidoAcesso = Sentido.Entrada
                Case TiposRespostaOnline.Saida
                    sentidoAcesso = Sentido.Saida
                Case TiposRespostaOnline.AmbosOsLados
                    sentidoAcesso = Sentido.Ambos
            End Select
        Else
            ' Otherwise the reader that produced the access sets the direction. Example: with
            ' Leitor2 "B" set to Saida, a finger on "B" releases the exit pin, and any other
            ' scanner uses SentidoLeitor1.
            If _ultimoScannerAcesso(indiceEquipamento) = _listaEquipsConfigs(indiceEquipamento).Leitor2 Then
                sentidoAcesso = _listaEquipsConfigs(indiceEquipamento).SentidoLeitor2
            Else
                sentidoAcesso = _listaEquipsConfigs(indiceEquipamento).SentidoLeitor1
            End If
        End If

        ' LPT communication is checked before the controller type, so the controller branch is
        ' reached only for serial settings.
        If _listaEquipsConfigs(indiceEquipamento).TipoComunicacaoCatraca = TipoComunicacao.Lpt Then

            Dim fgLiberarAcesso As AcaoGriaule

            fgLiberarAcesso = Sub() AcionaLpt(indiceEquipamento, sentidoAcesso, TipoLiberacao.LiberarUm)


            Dim threadLiberar As New Thread(AddressOf fgLiberarAcesso.Invoke)
            threadLiberar.Start()

        ElseIf _listaEquipsConfigs(indiceEquipamento).TipoCatraca = TipoCatraca.HenryCatmec3 Then
            ' A scanner-initiated access sends the reader direction. A controller-initiated one
            ' keeps the caller's Liberacao and consumes the flag.
            If Not _solicitou_acesso_via_catmec Then
                Select Case sentidoAcesso
                    Case Sentido.Entrada
                        resposta.Liberacao = TiposRespostaOnline.Entrada
                    Case Sentido.Saida
                        resposta.Liberacao = TiposRespostaOnline.Saida
                    Case Sentido.Ambos
                        resposta.Liberacao = TiposRespostaOnline.AmbosOsLados
                End Select
            Else
                _solicitou_acesso_via_catmec = False
            End If
            Dim Thread_henry_catmec_liberar As New Thread(Sub() _henryCatmec3.LiberarAcesso(resposta))
            Thread_henry_catmec_liberar.Start()
        Else

            Dim fgLiberarAcesso As AcaoGriaule

            fgLiberarAcesso = Sub() AcionaSerial(indiceEquipamento, sentidoAcesso, TipoLiberacao.LiberarUm)

            Dim threadLiberar As New Thread(AddressOf fgLiberarAcesso.Invoke)
            threadLiberar.Start()

        End If
    End Sub

    ''' <summary>
    ''' True when the id is registered and its turnstile type is not Desativado. An unknown id gives
    ''' False.
    ''' </summary>
    Public Function AcionamentoAtivado(ByVal equipamentoId As Integer) As Boolean
        Dim indiceEquipamento As Integer = -1

        For index As Integer = 0 To _listaEquipsOnline.Count - 1
            If _listaEquipsOnline(index).ID = equipamentoId Then
                indiceEquipamento = index
                Exit For
            End If
        Next

        If indiceEquipamento = -1 Then Return False

        Return _listaEquipsConfigs(indiceEquipamento).TipoCatraca <> TipoCatraca.Desativado
    End Function
    ''' <summary>
    ''' Releases on the calling thread, blocking for the whole wait of AcionaLpt or AcionaSerial.
    ''' Both entry and exit outputs are driven because the direction is Ambos. The controller type
    ''' instead gets the request through LiberarAcessoHenryCatmec, even when denied.
    ''' </summary>
    Public Sub LiberarAcesso(ByVal equipamentoId As Integer, ByVal tipoLiberacao As BiometriaGalnelia.TipoLiberacao, ByVal respostaOnline As stuRESPOSTA_ONLINE)
        Dim indiceEquipamento As Integer = -1

        For index As Integer = 0 To _listaEquipsOnline.Count - 1
            If _listaEquipsOnline(index).ID = equipamentoId Then
                indiceEquipamento = index
                Exit For
            End If
        Next

        If indiceEquipamento = -1 Then Return
        If _listaEquipsConfigs(indiceEquipamento).TipoCatraca = TipoCatraca.HenryCatmec3 Then
            LiberarAcessoHenryCatmec(indiceEquipamento, tipoLiberacao, respostaOnline)
        ElseIf _listaEquipsConfigs(indiceEquipamento).TipoCatraca <> TipoCatraca.Desativado Then

            If respostaOnline.Liberacao = TiposRespostaOnline.Negado Then Return
            If _listaEquipsConfigs(indiceEquipamento).TipoComunicacaoCatraca = TipoComunicacao.Serial Then

                AcionaSerial(indiceEquipamento, Sentido.Ambos, tipoLiberacao)

            Else

                AcionaLpt(indiceEquipamento, Sentido.Ambos, tipoLiberacao)

            End If
        End If
    End Sub

#Region "Métodos Privados para conferência de template ONLINE"

    ''' <summary>
    ''' The controller's own read is passed on as an access with person id 0. Its record type is
    ''' cast to Sentido, and the flag makes the next ResponderOnline keep the caller's Liberacao.
    ''' </summary>
    Public Sub SolicitarAcessoOnlineHenryCatmec3(ByVal equipamentoId As Integer, ByVal dadosAcesso As stuDADOSOFFLINE) Handles _henryCatmec3.RegistroOnline
        _solicitou_acesso_via_catmec = True
        RaiseEvent AcessoOnline(0, dadosAcesso.Matricula, equipamentoId, CType(dadosAcesso.TipoRegistro, Sentido), False, dadosAcesso.TipoPeriferico)
    End Sub
    Private Sub HenryCatmec3_GirouBraco(ByVal equipamentoID As Integer, ByVal sentidoGiro As Char?) Handles _henryCatmec3.GravarGiro
        RaiseEvent GirouBraco(equipamentoID, sentidoGiro)
    End Sub

    ''' <summary>
    ''' Body of the online session, run inside FazerAlgoGriaule on the online thread. It opens each
    ''' active equipment, loads templates and starts the reload timer, then polls rotation sensors
    ''' every 50 ms until _pararOnline is set. Finally it disposes the timer and the serial ports.
    ''' </summary>
    Private Sub AbrirOnline()

        For index As Integer = 0 To _listaEquipsOnline.Count - 1
            If _listaEquipsConfigs(index).TipoCatraca <> TipoCatraca.Desativado Then
                Try
                    If _listaEquipsConfigs(index).TipoCatraca = TipoCatraca.HenryCatmec3 Then
                        _henryCatmec3 = New HenryCatmec3(_sessao)
                        _henryCatmec3.IniciarOnline(_listaEquipsOnline(index))
                    Else
                        If _listaEquipsConfigs(index).TipoComunicacaoCatraca = TipoComunicacao.Serial Then
                            ' The port number from the settings becomes the port name, for example
                            ' 3 gives "COM3", and the port opens with SerialPort defaults.
                            _portaSerial(index) = New SerialPort("COM" & _listaEquipsConfigs(index).PortaComunicacaoCatraca.ToString())
                            _portaSerial(index).Open()
                        Else
                            ' LPT 1 and 2 clear all data pins and record the resting status byte.
                            ' Any other port number leaves the baseline at 0, and MonitoraGiroLpt
                            ' then returns without reading.
                            Select Case _listaEquipsConfigs(index).PortaComunicacaoCatraca
                                Case 1
                                    LigaPinosLpt(PortaLpt.Lpt1, PinoAcionar.PINO_0)
                                    _listaEstadoLPT(index) = LeEstadoLPT(RegistradorStatusLpt.Lpt1)

                                Case 2
                                    LigaPinosLpt(PortaLpt.Lpt2, PinoAcionar.PINO_0)
                                    _listaEstadoLPT(index) = LeEstadoLPT(RegistradorStatusLpt.Lpt2)

                            End Select
                            ' Starting the last reading at the baseline makes the first differing
                            ' read count as a rotation.
                            _listaLeituraLPT(index) = _listaEstadoLPT(index)
                        End If
                    End If


                Catch ex As Exception
                    GravaErro(_sessao, ex)
                End Try

            End If
        Next

        ' Loading first sets the count and last id that the first timer tick compares against.
        CarregarTemplates()
        ' First tick after 10 seconds, then every 10 seconds, until disposed after the loop.
        _timerRecarregarDigitais = New System.Threading.Timer(New TimerCallback(AddressOf _timerRecarregarDigitais_Tick), Nothing, 10000, 10000)

        ' Gives the opened ports and scanners a second before polling begins.
        Thread.Sleep(1000)


        While Not _pararOnline

            For index As Integer = 0 To _listaEquipsOnline.Count - 1
                ' The controller type monitors its own rotations through GravarGiro, so only
                ' pin-driven turnstiles are polled here.
                If _listaEquipsConfigs(index).TipoCatraca <> TipoCatraca.Desativado AndAlso _listaEquipsConfigs(index).TipoCatraca <> TipoCatraca.HenryCatmec3 Then
                    If _listaEquipsConfigs(index).TipoComunicacaoCatraca = TipoComunicacao.Serial Then

                        MonitoraGiroSerial(index)

                    Else

                        MonitoraGiroLpt(index)

                    End If
                End If
            Next

            Thread.Sleep(50)
            Application.DoEvents()
        End While

        ' The timer is stopped before the ports are released so no reload runs after the session
        ' ends.
        _timerRecarregarDigitais.Dispose()

        For index As Integer = 0 To _listaEquipsOnline.Count - 1
            If _listaEquipsConfigs(index).TipoCatraca <> TipoCatraca.Desativado Then
                If _listaEquipsConfigs(index).TipoComunicacaoCatraca = TipoComunicacao.Serial AndAlso _listaEquipsConfigs(index).TipoCatraca <> TipoCatraca.HenryCatmec3 Then
                    _portaSerial(index).Dispose()
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Full reload of online templates ordered by id, so the last row holds the highest id that the
    ''' timer uses for incremental loads. Rows without a template or with quality 0 are left out. A
    ''' database error is logged and the previous counters and list are kept.
    ''' </summary>
    Private Sub CarregarTemplates()
        Try
            Dim con As Consultas = New Consultas(_sessao)
            _listaTemplates = New List(Of DadosTemplateOnline)
            Dim novaLista As New List(Of DadosTemplateOnline)
            Using dt As DataTable = con.RetornaTabela("select id, pessoa_id, template, template_qualidade from pessoas_digitais " _
                                                          & "where template is not null and template_qualidade > 0 and tipo_biometria = " & CByte(ScannersDigitais.TiposBiometrias.Online) & " order by id", 0, False)
                ' Example: 120 rows whose last id is 450 set the count to 120 and the last id to
                ' 450. An empty table resets the last id to 0.
                _ultQuantidadeDigitais = dt.Rows.Count
                If _ultQuantidadeDigitais > 0 Then
                    _ultIdDigitais = CInt(dt.Rows(dt.Rows.Count - 1)("id"))
                Else
                    _ultIdDigitais = 0
                End If
                For Each dr As DataRow In dt.Rows
                    Dim template As FingerprintTemplate = New FingerprintTemplate()
                    template.Buffer = CType(dr("template"), Byte())
                    template.Size = template.Buffer.Length
                    template.Quality = dr("template_qualidade")
                    novaLista.Add(New DadosTemplateOnline(CInt(dr("id")), CInt(dr("pessoa_id")), template))
                Next
                _listaTemplates = novaLista
            End Using

        Catch ex As Exception
            GravaErro(_sessao, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Every 10 seconds, a count lower than the last one triggers a full reload, since rows were
    ''' removed. Otherwise only rows with an id above the last one are appended. Example: last count
    ''' 120 and last id 450; a count of 118 reloads everything; rows 451 to 453 bring the count to
    ''' 123 and the last id to 453.
    ''' </summary>
    Private Sub _timerRecarregarDigitais_Tick(ByVal state As Object)
        Dim con As Consultas = New Consultas(_sessao)
        Try
            Using dt As DataTable = con.RetornaTabela("select count(id) as c from pessoas_digitais " _
                                                          & "where template is not null and template_qualidade > 0 and tipo_biometria = " & CByte(ScannersDigitais.TiposBiometrias.Online), 0, False)
                If CInt(dt.Rows(0)("c")) < _ultQuantidadeDigitais Then
                    CarregarTemplates()
                    Return
                End If
            End Using

            Using dt As DataTable = con.RetornaTabela("select id, pessoa_id, template, template_qualidade from pessoas_digitais " _
                                                          & "where template is not null and template_qualidade > 0 and tipo_biometria = " & CByte(ScannersDigitais.TiposBiometrias.Online) & " and id > " & _ultIdDigitais & " order by id", 0, False)
                If dt.Rows.Count > 0 Then
                    _ultQuantidadeDigitais += dt.Rows.Count
                    _ultIdDigitais = CInt(dt.Rows(dt.Rows.Count - 1)("id"))
                    ' Appends to a copy and swaps it in, so a Match in progress keeps iterating
                    ' the list it captured.
                    Dim novaLista As New List(Of DadosTemplateOnline)(_listaTemplates)
                    For Each dr As DataRow In dt.Rows
                        Dim template As FingerprintTemplate = New FingerprintTemplate()
                        template.Buffer = CType(dr("template"), Byte())
                        template.Size = template.Buffer.Length
                        template.Quality = dr("template_qualidade")
                        novaLista.Add(New DadosTemplateOnline(CInt(dr("id")), CInt(dr("pessoa_id")), template))
                    Next
                    _listaTemplates = novaLista
                End If
            End Using

        Catch ex As Exception
            GravaErro(_sessao, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Pulses the release pins of an LPT turnstile. It picks the port (1 or 2, otherwise nothing is
    ''' done), builds the pin mask for the direction, energizes, waits according to the type, then
    ''' clears the port, depending on TipoLiberacao. Errors are logged, never thrown.
    ''' </summary>
    Private Sub AcionaLpt(ByVal indiceEquipamento As Integer, ByVal sentidoAcesso As Sentido, ByVal liberacao As TipoLiberacao)
        Try
            Dim pinoLpt As PinoAcionar = BiometriaGalnelia.PinoAcionar.PINO_0
            Dim porta As PortaLpt

            Select Case _listaEquipsConfigs(indiceEquipamento).PortaComunicacaoCatraca
                Case 1
                    porta = PortaLpt.Lpt1
                Case 2
                    porta = PortaLpt.Lpt2
                Case Else
                    Return
            End Select

            Select Case sentidoAcesso
                Case Sentido.Entrada
                    pinoLpt = NumeroParaPino(_listaEquipsConfigs(indiceEquipamento).PinoAcionaEntrada)
                Case Sentido.Saida
                    pinoLpt = NumeroParaPino(_listaEquipsConfigs(indiceEquipamento).PinoAcionaSaida)
                Case Sentido.Ambos
                    ' Both directions combine the two bits. Example: pins 2 and 3 give 1 Or 2 = 3,
                    ' so both data lines go high at once.
                    pinoLpt = NumeroParaPino(_listaEquipsConfigs(indiceEquipamento).PinoAcionaEntrada) Or NumeroParaPino(_listaEquipsConfigs(indiceEquipamento).PinoAcionaSaida)
            End Select

            ' Cleared before energizing so a rotation from an earlier release cannot end this
            ' wait.
            _listaGirou(indiceEquipamento) = False

            If liberacao = TipoLiberacao.LiberarUm Or liberacao = TipoLiberacao.LiberarContinuo Then
                LigaPinosLpt(porta, pinoLpt)
            End If

            ' Waits up to 60 steps of 100 ms (6 seconds) and stops early when _listaGirou is set.
            ' Only MonitoraGiroSerial sets that flag, so on LPT the wait runs its full length.
            If _listaEquipsConfigs(indiceEquipamento).TipoCatraca = TipoCatraca.HenryCatracaSemiEletronica Then
                Dim contador As Integer
                For contador = 1 To 60
                    Thread.Sleep(100)
                    If _listaGirou(indiceEquipamento) Then
                        Exit For
                    End If
                Next
            ElseIf _listaEquipsConfigs(indiceEquipamento).TipoCatraca = TipoCatraca.ConfiguracaoManual Then
                ' Manual setup waits TempoAcionamentoPino seconds in 100 ms steps. Example: 3
                ' gives 30 steps, about 3 seconds. Zero or negative gives a single 100 ms pulse.
                If _listaEquipsConfigs(indiceEquipamento).TempoAcionamentoPino <= 0 Then
                    Thread.Sleep(100)
                Else
                    For index As Integer = 1 To _listaEquipsConfigs(indiceEquipamento).TempoAcionamentoPino * 10
                        Thread.Sleep(100)
                        If _listaGirou(indiceEquipamento) Then
                            Exit For
                        End If
                    Next
                End If
            Else
                ' Other types get a fixed 100 ms pulse.
                Thread.Sleep(100)
            End If

            ' Release writes PINO_0, which drops every data pin on that port, not only the ones
            ' this call raised.
            If liberacao = TipoLiberacao.LiberarUm Or liberacao = TipoLiberacao.LiberarContinuoCancela Then
                LigaPinosLpt(porta, PinoAcionar.PINO_0)
            End If

        Catch ex As Exception
            GravaErro(_sessao, ex)
        End Try
    End Sub

    Private Sub MonitoraGiroLpt(ByVal indiceEquipamento As Integer)
        Try
            Dim pino As RegistradorStatusLpt

            Select Case _listaEquipsConfigs(indiceEquipamento).PortaComunicacaoCatraca
                Case 1
                    pino = RegistradorStatusLpt.Lpt1
                Case 2
                    pino = RegistradorStatusLpt.Lpt2
                Case Else
                    Return
            End Select

            ' A change away from the status byte read when the port was opened counts as a
            ' rotation, reported once and without a direction.
            Dim estado As Byte = LeEstadoLPT(pino)
            Dim anterior As Byte = _listaLeituraLPT(indiceEquipamento)
            _listaLeituraLPT(indiceEquipamento) = estado

            ' Example: resting 120 and readings 120, 56, 56, 120, 56 raise events at the first 56
            ' and at the 56 after the return to 120. Events go out on a new thread so handlers do
            ' not delay polling, and _listaGirou is not set here.
            If estado <> _listaEstadoLPT(indiceEquipamento) AndAlso anterior = _listaEstadoLPT(indiceEquipamento) Then

                Dim fgAvisarGiro As AcaoGriaule

                fgAvisarGiro = Sub()
                                   RaiseEvent GirouBraco(_listaEquipsOnline(indiceEquipamento).ID, Nothing)
                               End Sub

                Dim threadAviso As New Thread(AddressOf fgAvisarGiro.Invoke)
                threadAviso.Start()

            End If


        Catch ex As Exception
            GravaErro(_sessao, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Serial counterpart of AcionaLpt. It drives DTR/RTS through LigaPinosSerial with the same
    ''' clearing of the rotation flag, the same waits per type and the same TipoLiberacao rules, but
    ''' it releases only the pins it raised.
    ''' </summary>
    Private Sub AcionaSerial(ByVal indiceEquipamento As Integer, ByVal sentidoAcesso As Sentido, ByVal liberacao As TipoLiberacao)
        Try

            Dim pinos As New List(Of Byte)

            Select Case sentidoAcesso
                Case Sentido.Entrada
                    pinos.Add(_listaEquipsConfigs(indiceEquipamento).PinoAcionaEntrada)
                Case Sentido.Saida
                    pinos.Add(_listaEquipsConfigs(indiceEquipamento).PinoAcionaSaida)
                Case Sentido.Ambos
                    pinos.Add(_listaEquipsConfigs(indiceEquipamento).PinoAcionaEntrada)
                    pinos.Add(_listaEquipsConfigs(indiceEquipamento).PinoAcionaSaida)
            End Select

            ' Cleared before energizing so only a rotation detected during this wait shortens it.
            _listaGirou(indiceEquipamento) = False

            If liberacao = TipoLiberacao.LiberarUm Or liberacao = TipoLiberacao.LiberarContinuo Then
                LigaPinosSerial(indiceEquipamento, True, pinos.ToArray)
            End If

            If _listaEquipsConfigs(indiceEquipamento).TipoCatraca = TipoCatraca.HenryCatracaSemiEletronica Then
                Dim contador As Integer
                For contador = 1 To 60
                    Thread.Sleep(100)
                    If _listaGirou(indiceEquipamento) Then
                        Exit For
                    End If
                Next

            ElseIf _listaEquipsConfigs(indiceEquipamento).TipoCatraca = TipoCatraca.ConfiguracaoManual Then
                If _listaEquipsConfigs(indiceEquipamento).TempoAcionamentoPino <= 0 Then
                    Thread.Sleep(100)
                Else
                    For index As Integer = 1 To _listaEquipsConfigs(indiceEquipamento).TempoAcionamentoPino * 10
                        Thread.Sleep(100)
                        If _listaGirou(indiceEquipamento) Then
                            Exit For
                        End If
                    Next
                End If

            Else
                Thread.Sleep(100)
            End If

            If liberacao = TipoLiberacao.LiberarUm Or liberacao = TipoLiberacao.LiberarContinuoCancela Then
                LigaPinosSerial(indiceEquipamento, False, pinos.ToArray)
            End If

        Catch ex As Exception
            GravaErro(_sessao, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Turns sensor edges into rotations. Each edge sets _listaGirou, which ends a pending release
    ''' wait, and raises GirouBraco on a new thread. Example: sensors 6 and 8 report 'E' on a new
    ''' DSR assertion and 'S' on a new CTS assertion. With both sensors 0, the chosen sensor is 0,
    ''' which reads False, so nothing is raised.
    ''' </summary>
    Private Sub MonitoraGiroSerial(ByVal indiceEquipamento As Integer)
        Try
            Dim pinoEntrada, pinoSaida As Byte
            pinoEntrada = _listaEquipsConfigs(indiceEquipamento).PinoSensorEntrada
            pinoSaida = _listaEquipsConfigs(indiceEquipamento).PinoSensorSaida

            ' Or evaluates both sides; the result is the same as with OrElse here, since both
            ' operands are plain comparisons.
            If pinoEntrada = 0 Or pinoSaida = 0 Then 'Se só um sensor foi ativado
                Dim sensor As Byte = If(pinoEntrada = 0, pinoSaida, pinoEntrada)
                If LeEstadoPinoSerial(indiceEquipamento, sensor) Then
                    _listaGirou(indiceEquipamento) = True
                    Dim fgAvisarGiro1 As AcaoGriaule = Sub()
                                                           RaiseEvent GirouBraco(_listaEquipsOnline(indiceEquipamento).ID, Nothing)
                                                       End Sub

                    Dim threadAviso As New Thread(AddressOf fgAvisarGiro1.Invoke)
                    threadAviso.Start()
                End If
            Else ' Se os dois sensores foram ativados
                If LeEstadoPinoSerial(indiceEquipamento, pinoEntrada) Then
                    _listaGirou(indiceEquipamento) = True
                    Dim fgAvisarGiro As AcaoGriaule = Sub()
                                                          RaiseEvent GirouBraco(_listaEquipsOnline(indiceEquipamento).ID, "E"c)
                                                      End Sub

                    Dim threadAviso As New Thread(AddressOf fgAvisarGiro.Invoke)
                    threadAviso.Start()
                End If

                If LeEstadoPinoSerial(indiceEquipamento, pinoSaida) Then
                    _listaGirou(indiceEquipamento) = True

                    Dim fgAvisarGiro As AcaoGriaule = Sub()

                                                          RaiseEvent GirouBraco(_listaEquipsOnline(indiceEquipamento).ID, "S"c)
                                                      End Sub

                    Dim threadAviso As New Thread(AddressOf fgAvisarGiro.Invoke)
                    threadAviso.Start()
                End If
            End If

        Catch ex As Exception
            GravaErro(_sessao, ex)
        End Try

    End Sub
    ''' <summary>
    ''' The controller type handles releases itself. A single release fills in a missing message
    ''' time from the equipment's TempoMsg and a missing message with the translated default. Only
    ''' in that default case does the direction become both sides. Continuous modes change the arm's
    ''' resting state instead of pulsing.
    ''' </summary>
    Private Sub LiberarAcessoHenryCatmec(ByVal indiceEquipamento As Integer, ByVal liberacao As BiometriaGalnelia.TipoLiberacao, ByVal respostaOn As stuRESPOSTA_ONLINE)

        Select Case liberacao
            Case BiometriaGalnelia.TipoLiberacao.LiberarUm
                If (respostaOn.TempoMensagem = 0) Then
                    respostaOn.TempoMensagem = CByte(_listaEquipsOnline(indiceEquipamento).TempoMsg)
                End If
                If (String.IsNullOrEmpty(respostaOn.Mensagem)) Then
                    respostaOn.Mensagem = _sessao.TraduzPalavra("Acesso Liberado") & " "
                    respostaOn.Liberacao = TiposRespostaOnline.AmbosOsLados
                End If
                _henryCatmec3.LiberarAcesso(respostaOn)

            Case BiometriaGalnelia.TipoLiberacao.LiberarContinuo
                _henryCatmec3.AlterarPadraoBracoCatraca(HenryCatmec3.TipoEstadoBraco.Ambos)

            Case BiometriaGalnelia.TipoLiberacao.LiberarContinuoCancela
                _henryCatmec3.AlterarPadraoBracoCatraca(HenryCatmec3.TipoEstadoBraco.Bloqueado)
        End Select
    End Sub

    ''' <summary>
    ''' During a capture the image goes to enrollment or extraction and fills _dadosTemplate.
    ''' Otherwise the extracted template is matched on a new thread, with the event source's text as
    ''' the scanner id. qualidade is assigned only by Enroll, so an extraction reports the enum's
    ''' zero value as quality.
    ''' </summary>
    Private Sub _griauleCore_onImage(source As Object, ie As ImageEventArgs) Handles _griauleCore.onImage
        Try

            Dim template As New FingerprintTemplate
            Dim qualidade As GrEnrollState

            If _capturandoTemplate Then
                If fazerCadastramentoDigital Then
                    qualidade = _griauleCore.Enroll(ie.RawImage, template, GrTemplateFormat.GR_FORMAT_DEFAULT)
                Else
                    _griauleCore.Extract(ie.RawImage, template)
                End If

                _dadosTemplate.Imagem = ie.RawImage.Image
                _dadosTemplate.Qualidade = CInt(qualidade)
                _dadosTemplate.Template = template.Buffer

            Else
                _griauleCore.Extract(ie.RawImage, template)
                Dim fgProcessaAcesso As AcaoGriaule
                fgProcessaAcesso = Sub() ProcessaAcessoOnline(source.ToString, template)

                Dim threadAcesso As New Thread(AddressOf fgProcessaAcesso.Invoke)
                threadAcesso.Start()
            End If


        Catch ex As Exception
            GravaErro(_sessao, ex)
        End Try

        ' Cleared even after an error, which ends the capture wait. _dadosTemplate may then lack a
        ' template while Falha stays False.
        _capturandoTemplate = False

    End Sub

    ''' <summary>
    ''' The "File" source is ignored. Plug events add the scanner and any other status removes it.
    ''' Outside a listing, the equipment whose Leitor1 matches gets a state event, and capture
    ''' starts on plug and stops on other statuses. A scanner that is only some equipment's Leitor2
    ''' raises no state event but still has its capture started.
    ''' </summary>
    Private Sub _griauleCore_onStatus(source As Object, se As StatusEventArgs) Handles _griauleCore.onStatus
        If source.Equals("File") Then
            Return
        End If

        If se.StatusEventType = StatusEventType.SENSOR_PLUG Then
            _listaScanners.Add(source.ToString)
        ElseIf _listaScanners.Contains(source.ToString) Then
            _listaScanners.Remove(source.ToString)
        End If

        If Not _listandoScanners Then
            If _listaEquipsOnline.Count > 0 Then
                For index As Integer = 0 To _listaEquipsOnline.Count - 1
                    If (_listaEquipsConfigs(index).Leitor1 = source.ToString) Then
                        Dim threadEstado As New Thread(Sub()
                                                           RaiseEvent EstadoComunicacao(_listaEquipsOnline(index).ID, se.StatusEventType = StatusEventType.SENSOR_PLUG)
                                                       End Sub)
                        threadEstado.Start()
                        Exit For
                    End If
                Next
            End If

            If se.StatusEventType = StatusEventType.SENSOR_PLUG Then
                _griauleCore.StartCapture(source)
            Else
                _griauleCore.StopCapture(source)
            End If
        End If

    End Sub

#End Region

#Region "Métodos Públicos para conferência de template ONLINE"
    ''' <summary>
    ''' Processa a conferencia de digitais. 
    ''' </summary>
    ''' <param name="scanner">Id do scanner a qual a digital foi capturada</param>
    ''' <param name="template">Template a ser processado</param>
    ''' <remarks>O evento que será disparado após processar a conferência possui os seguintes parametros.
    ''' > DigitalId
    ''' > EquipamentosId
    ''' > Sentido
    ''' > SemDigital
    ''' </remarks>
    Private Sub ProcessaAcessoOnline(ByVal scanner As String, ByVal template As FingerprintTemplate)
        ' The equipment is found by Leitor1 first, then Leitor2, with the first match in
        ' registration order winning and the direction taken from that reader. Scanners not
        ' registered to any equipment are ignored.
        Dim indiceEquipamento As Integer = -1
        Dim sentidoAcesso As Galnelia.Comum.BiometriaGalnelia.Sentido
        Dim CON As New Consultas(_sessao)

        For index As Integer = 0 To _listaEquipsOnline.Count - 1
            If _listaEquipsConfigs(index).Leitor1.Equals(scanner) Then
                indiceEquipamento = index
                sentidoAcesso = _listaEquipsConfigs(index).SentidoLeitor1
                Exit For
            ElseIf _listaEquipsConfigs(index).Leitor2.Equals(scanner) Then
                indiceEquipamento = index
                sentidoAcesso = _listaEquipsConfigs(index).SentidoLeitor2
                Exit For
            End If
        Next

        If (indiceEquipamento = -1) Then
            Return
        End If

        ' Match returns the owning person's id, which is then looked up in pessoas.id; 0 means no
        ' template matched.
        Dim digitalId As Integer = Match(template, 0)

        ' Pin-driven turnstiles log unknown fingers and stop here. The controller type continues
        ' with id 0 so it can still answer the person.
        If (_listaEquipsConfigs(indiceEquipamento).TipoCatraca <> TipoCatraca.HenryCatmec3 AndAlso digitalId = 0) Then
            SalvaRegistroEvento(_sessao.TraduzPalavra("Digital não encontrada"))
            Return
        End If

        Dim matricula As String = ""
        Dim semDigital As Boolean = False

        CON.PreparaSelectComando("select n_identificador, sem_digital from pessoas where id = @id", 0)
        CON.Insere_Parametro("@id", digitalId, TiposCampos.Inteiro)
        Using dt As DataTable = CON.RetornaSelectComando()
            If (dt.Rows.Count > 0) Then
                If Not dt.Rows(0)("n_identificador") Is DBNull.Value Then
                    matricula = dt.Rows(0)("n_identificador").ToString
                End If
                ' A missing person leaves matricula empty and semDigital False.
                semDigital = CBool(dt.Rows(0)("sem_digital"))
            End If
        End Using

        ' Without an identifier, pin-driven turnstiles log the event using the configured field
        ' name and raise nothing.
        If (_listaEquipsConfigs(indiceEquipamento).TipoCatraca <> TipoCatraca.HenryCatmec3 AndAlso String.IsNullOrEmpty(matricula)) Then
            SalvaRegistroEvento(_sessao.RetornaNomeCampo("CONFIG_Nome_Pessoas_NIdentificador", "Nº Provisório") & " " & _sessao.TraduzPalavra("não encontrado").ToLower)
            Return
        End If

        ' Recorded before raising so a ResponderOnline called from the handler already sees which
        ' reader was used.
        _ultimoScannerAcesso(indiceEquipamento) = scanner

        RaiseEvent AcessoOnline(digitalId, matricula, _listaEquipsOnline(indiceEquipamento).ID, sentidoAcesso, semDigital, TiposPerifericos.Biometria)

    End Sub

    ''' <summary>
    ''' Event not tied to a person, logged with person id 0.
    ''' </summary>
    Private Sub SalvaRegistroEvento(ByVal descricao As String)
        SalvaRegistroEvento(descricao, 0)
    End Sub

    ''' <summary>
    ''' Writes an urgent event with today's date and the current time converted by Segundos from
    ''' "HH:mm:ss". Process id is 0.
    ''' </summary>
    Private Sub SalvaRegistroEvento(ByVal descricao As String, ByVal pessoaId As Integer)
        Dim Eventos As New EventosRegistros(_sessao, False)

        Dim reg As New EventosRegistros.stuREGISTRO()
        reg.Descricao = descricao
        reg.Data = Now.Date
        reg.Hora = Segundos(Now.ToString("HH:mm:ss"))
        reg.ProcessoID = 0
        reg.PessoaID = pessoaId
        reg.Tipo = EventosRegistros.TipoEventoRegistro.Urgente

        Eventos.IncluirRegistro(reg)
    End Sub

    ''' <summary>
    ''' Returns the owner of the first stored template found to verify against the given one, or 0.
    ''' It works on the list captured at entry, split into equal slices per thread. Example: 1000
    ''' templates and 4 processors give slices of 250, and the last thread checks 750 to 999. At
    ''' most 200 templates use one thread. An empty list runs no comparisons, and the template with
    ''' row id digitalIdIgnorar is skipped.
    ''' </summary>
    Public Function Match(ByVal template As FingerprintTemplate, ByVal digitalIdIgnorar As Integer) As Integer

        Dim threads As New List(Of Thread)
        Dim lista As List(Of DadosTemplateOnline) = _listaTemplates
        ' Each call keeps its own result, which is also the stop signal for its threads.
        Dim pessoaEncontrada As Integer
        Dim numero_de_threads As Integer = 1
        ' Example: 201 templates and 64 processors give slices of 4. A thread whose start passes
        ' the end gets an empty range, such as 252 to 200, so no index goes out of range.
        If (lista.Count > 200) Then
            numero_de_threads = Environment.ProcessorCount
        End If

        For i As Integer = 1 To numero_de_threads
            Dim indiceThread As Integer = i - 1
            Dim t As New Thread(Sub()
                                    Dim quantidadePorThread As Integer = CInt(Math.Ceiling(lista.Count / numero_de_threads))
                                    Dim inicio As Integer = quantidadePorThread * indiceThread
                                    Dim fim As Integer = If(inicio + quantidadePorThread >= lista.Count, lista.Count - 1, inicio + quantidadePorThread - 1)
                                    For j As Integer = inicio To fim
                                        Dim matchScore As Integer
                                        ' Once any thread stores an owner, the others stop at
                                        ' their next template. When several templates match,
                                        ' whichever thread stores last wins.
                                        If pessoaEncontrada > 0 Then
                                            Exit For
                                        ElseIf lista(j).DigitalId = digitalIdIgnorar Then
                                            Continue For
                                        End If
                                        Try
                                            ' A Verify result of 1 counts as a match, and the
                                            ' score is not used. A failing comparison is logged
                                            ' and the search goes on.
                                            If (_griauleCore.Verify(lista(j).Template, template, matchScore) = 1) Then
                                                pessoaEncontrada = lista(j).PessoaId
                                            End If
                                        Catch ex As Exception
                                            GravaErro(_sessao, ex)
                                        End Try
                                    Next
                                End Sub)
            threads.Add(t)
        Next
        For Each t In threads
            t.Start()
        Next
        For Each t In threads
            If t IsNot Nothing Then
                t.Join()
            End If
        Next

        Return pessoaEncontrada
    End Function
    ''' <summary>
    ''' Returns the identifier of the person whose template matches, or "0" when the lookup finds no
    ''' row. A Nothing template throws on Length.
    ''' </summary>
    Public Function Match(ByVal DadosTemplate As ScannersDigitais.TemplateScanner) As String

        Dim template As FingerprintTemplate = New FingerprintTemplate
        template.Buffer = DadosTemplate.Template
        template.Size = DadosTemplate.Template.Length

        Dim digitalId As Integer = Match(template, 0)

        Dim CON As Consultas = New Consultas(_sessao)
        Dim dt As DataTable = CON.RetornaTabela("select n_identificador from pessoas where ID = " & digitalId, 0, False)

        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)("n_identificador").ToString
        Else
            Return "0"
        End If

    End Function

#End Region

#End Region

#End Region

End Class
