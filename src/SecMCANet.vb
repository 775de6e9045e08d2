' Talks to a networked access-control device over TCP using framed binary packets. It also
' converts the device settings to and from a backslash-separated string and builds people and
' schedule batches from the database. Each one-shot public operation copies the equipment record
' into stuEQUIP and calls Conectar, which reloads stuMCANETCFG and opens myCLIENT and mySTREAM. It
' then exchanges frames through EnviaRecebePacote, calls Desconectar and returns a
' stuRESPOSTA_OFFLINE. LigaOnline instead starts FazPooling on a thread that keeps the connection
' open, raises events for unsolicited frames and collects offline records. Desconectar without
' arguments stops that thread, so any one-shot operation ends online mode.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text
Imports System.IO

Partial Public Class SecMCANet
    Implements IEquipamentoOffline

    ''' <summary>
    ''' Raised from a new thread for each valid 171 frame read in FazPooling, so handlers run
    ''' alongside the polling loop and alongside each other.
    ''' </summary>
    Public Event RegistroOnline(ByVal Registro As McaNetRegistro)
    ''' <summary>
    ''' Raised on a new thread for each 172 frame; EhSaida is True when the frame's first payload
    ''' byte is 1.
    ''' </summary>
    Public Event SensorGiroCatraca(ByVal EquipamentoID As Integer, ByVal EhSaida As Boolean)
    ''' <summary>
    ''' Raised by the polling thread whenever its online flag changes. The flag is set by each valid
    ''' frame and cleared when 60 seconds pass without one and the client is reconnected.
    ''' </summary>
    Public Event MudouEstadoOnline(ByVal Conectado As Boolean, ByVal EquipamentoID As Integer)
    ''' <summary>
    ''' Carries any exception caught inside one pass of the polling loop; the loop keeps running
    ''' afterwards.
    ''' </summary>
    Public Event GerouException(ByVal ex As Exception)
    ''' <summary>
    ''' Progress text for long operations, such as record counts in RecebeRegistrosOffline and "n de
    ''' m" counters in the biometry and people transfers; raised on the calling thread.
    ''' </summary>
    Public Event Mensagem(ByVal Texto As String) Implements IEquipamentoOffline.Mensagem
    ''' <summary>
    ''' Raised only by the polling thread, to report the start and outcome of the offline collection
    ''' it triggers.
    ''' </summary>
    Public Event LogComunicacao(ByVal Texto As String)
    ''' <summary>
    ''' Raised on a separate thread with the list of offline records gathered by the last
    ''' collection. The list is cleared as soon as the handlers return, so handlers must copy any
    ''' entries they keep.
    ''' </summary>
    Public Event ReceberRegistrosOff(ByVal RegistrosOff As List(Of stuDADOSOFFLINE))

    ''' <summary>
    ''' Values count up from 0 for the first group and from 170 for the second, so ResponderOnline
    ''' is 1, EnviarPooling 5, RegistroOnline 171, GiroCatraca 172 and RecebeuPooling 175.
    ''' EnviaRecebePacote relies on this split: a command below 170 gets a ten-byte status reply,
    ''' and one at 170 or above gets a data frame with payload and checksum.
    ''' </summary>
    Public Enum McaNetComandos As Byte
        'R
        EnviarConfiguracoes
        'R
        ResponderOnline
        ''' <summary>
        ''' Value 2; its payload is the seven date and time bytes built in EnviaDataHora.
        ''' </summary>
        EnviarDataHora
        'R
        ApagarUltimoPacote
        'R
        RecuperarRegistros
        'R
        EnviarPooling
        ''' <summary>
        ''' Value 6; EnviaDigitais sends it with a four-byte number, a two-byte length and the
        ''' template bytes.
        ''' </summary>
        EnviarDigital
        'R
        ApagarDigital
        'R
        ApagarTodasDigitais
        'R
        EnviarFirmware
        'R
        EnviarPessoas
        'R
        EnviarHorarios

        'E
        ReceberConfiguracoes = 170
        'E
        RegistroOnline
        'E
        GiroCatraca
        'E
        ReceberQuantidadeRegs
        'E
        ReceberPacoteRegs
        'E
        RecebeuPooling
        ''' <summary>
        ''' Value 176. Its request carries a two-byte start offset, and its reply holds a count byte
        ''' followed by that many ten-byte entries, parsed in RecebeListaDigitais.
        ''' </summary>
        ReceberListaMatriculasDigital
        'E
        ReceberDigital
        'E
        ReceberVersaoFirmware
        'E
        ReceberInformacoesBiometria
    End Enum
    ''' <summary>
    ''' Status codes read from byte 7 of the reply to a command below 170, numbered from 0 (OK) to
    ''' 11 (TamRegExcedido). EnviaRecebePacote handles 9 by setting FalhaBiometria instead of
    ''' reporting an error, and passes any other nonzero value to RetornaMSGErro.
    ''' </summary>
    Public Enum McaNetRespostas As Byte
        'Sucesso
        OK
        'Falha da leitura do cabeçalho dos dados recebidos pelo equipamento
        FalhaLeituraCabecalho
        'Falha da checagem da constante ( leitura dos três bytes <> 009.008.002 )
        FalhaChecagemConstante
        'Quebra na comunicação
        QuebraComunicacao
        TamanhoRecebidoDiferente
        ComandoInvalido
        ErroDeCheckSum
        'Enviado para o equipamento errado
        NumeroErrado
        BiometriaDesativada
        ErroBiometria
        ArquivoInvalido
        TamRegExcedido
    End Enum
    ''' <summary>
    ''' Sent as byte 7 of the configuration payload and stored as field 1 of the configuration
    ''' string; the default is Offline.
    ''' </summary>
    Public Enum McaNetTipoCom As Byte
        Offline
        Online
        OnOff
    End Enum
    ''' <summary>
    ''' Byte 9 of the configuration payload; TcpIPServer, value 0, is the default.
    ''' </summary>
    Public Enum McaNetTipoCanal As Byte
        TcpIPServer
        Usb
    End Enum
    ''' <summary>
    ''' Mode for each input source, sent in bytes 11 to 15 of the configuration payload. The
    ''' keyboard defaults to PerguntaES and every other source to Desativado.
    ''' </summary>
    Public Enum McaNetTipoEntradaDados As Byte
        Desativado
        PerguntaES
        Entrada
        Saida
    End Enum
    ''' <summary>
    ''' Last byte of each online and offline record. Online records keep this numbering from 0;
    ''' RecebePacoteRegistros shifts it by one when converting.
    ''' </summary>
    Public Enum McaNetTipoPeriferico As Byte
        Teclado
        CodBarras
        Proximidade
        Mifare
        Biometria
    End Enum
    ''' <summary>
    ''' Mode of the two outputs and the relay, sent in configuration bytes 18, 20 and 22, each
    ''' followed by its time byte.
    ''' </summary>
    Public Enum McaNetTipoAcionamentos As Byte
        Desativado
        Agenda
        Acionado
        Entrada
        Saida
        Ambos
    End Enum
    ''' <summary>
    ''' Sensor roles, sent in configuration bytes 24 and 25; both default to Desativado.
    ''' </summary>
    Public Enum McaNetTipoSensor As Byte
        Desativado
        CatracaEntrada
        CatracaSaida
        AcionaAcionamento1
        AcionaAcionamento2
        AcionaRele
    End Enum
    ''' <summary>
    ''' Resting state of the two outputs and the relay, in configuration bytes 26 to 28. A reply
    ''' that stops before byte 26 leaves these fields unchanged.
    ''' </summary>
    Public Enum McaNetEstadoRele As Byte
        NormalmenteAberto
        NormalmenteFechado
    End Enum
    ''' <summary>
    ''' Sensor event mode, in configuration bytes 29 and 30, defaulting to Acionado.
    ''' </summary>
    Public Enum McaNetEstadoGerarEventoSensor As Byte
        Acionado
        Desligado
    End Enum
    ''' <summary>
    ''' Decoded from byte 0 of the ReceberInformacoesBiometria reply.
    ''' </summary>
    Public Enum TipoBiometria As Byte
        Desativado
        Sagem
    End Enum

    ''' <summary>
    ''' One access read taken from a 171 frame. DataHora falls back to the local time of receipt
    ''' when the frame's date bytes cannot be turned into a date, and EhSaida is True when the
    ''' direction byte is 1.
    ''' </summary>
    Public Structure McaNetRegistro
        Public EquipamentoID As Integer
        Public NIdentificador As String
        Public DataHora As Date
        Public EhSaida As Boolean
        Public Periferico As McaNetTipoPeriferico
    End Structure
    ''' <summary>
    ''' Device settings that travel two ways: as a 28-field backslash-separated string kept in the
    ''' equipment record, and as the 31-byte payload of EnviaConfiguracoes and of the reply to
    ''' ReceberConfiguracoes. TcpIPUsaDHCP, TcpIPSubRede, TcpIPGateway and PortaCom appear only in
    ''' the string; PortaCom is the TCP port Conectar dials.
    ''' </summary>
    Public Structure McaNetConfig
        ''' <summary>
        ''' Five characters on the wire: EnviaConfiguracoes cuts longer text to five and pads
        ''' shorter text on the left with zeros.
        ''' </summary>
        Public SenhaTecnica As String
        Public TipoComunicacao As McaNetTipoCom
        Public TipoCanalComunicacao As McaNetTipoCanal
        Public UtilizaLista As Boolean
        Public CfgTeclado As McaNetTipoEntradaDados
        Public CfgBarras As McaNetTipoEntradaDados
        Public CfgProximidade As McaNetTipoEntradaDados
        Public CfgMifare As McaNetTipoEntradaDados
        Public CfgBiometria As McaNetTipoEntradaDados
        Public TipoProximidade As Byte
        Public TipoBiometria As Byte
        Public Acionamento1Config As McaNetTipoAcionamentos
        Public Acionamento2Config As McaNetTipoAcionamentos
        Public ReleConfig As McaNetTipoAcionamentos
        Public Acionamento1Tempo As Byte
        Public Acionamento2Tempo As Byte
        Public ReleTempo As Byte
        Public Sensor1Config As McaNetTipoSensor
        Public Sensor2Config As McaNetTipoSensor
        Public TcpIPUsaDHCP As Boolean
        Public TcpIPSubRede As String
        Public TcpIPGateway As String
        Public PortaCom As Short
        Public EstadoAcionamento1 As McaNetEstadoRele
        Public EstadoAcionamento2 As McaNetEstadoRele
        Public EstadoRele As McaNetEstadoRele
        Public EstadoSensor1 As McaNetEstadoGerarEventoSensor
        Public EstadoSensor2 As McaNetEstadoGerarEventoSensor
    End Structure

    ''' <summary>
    ''' Seconds. Conectar waits this long for the connect callback and sets the stream read and
    ''' write timeouts to this value times 1000, that is 5000 ms.
    ''' </summary>
    Private myTIMEOUT As Double = 5
    Private myPOOL_TIME As Double = 0.5

    ''' <summary>
    ''' Replaced on every Conectar and set to Nothing by Desconectar; the polling loop treats
    ''' Nothing here as its signal to reconnect.
    ''' </summary>
    Private myCLIENT As TcpClient
    Private mySTREAM As NetworkStream
    ''' <summary>
    ''' Written by SocketAccepted on a callback thread and polled by Conectar. Desconectar clears
    ''' it, so each connect attempt starts from False.
    ''' </summary>
    Private IsConnected As Boolean
    Private ultimo_estado_conectado As Boolean
    ''' <summary>
    ''' Offline records appended by RecebePacoteRegistros across calls, until ApagaListaDadosOffline
    ''' clears the list or RecebeColetaOffEmOn swaps in a new one.
    ''' </summary>
    Private lstDADOS_OFF As New List(Of stuDADOSOFFLINE)

    Private minhaSESSAO As Sessao
    ''' <summary>
    ''' Set by every public operation before it connects. It supplies the IP, the device code
    ''' written into each frame header, the configuration string and the ID placed in events and
    ''' records.
    ''' </summary>
    Private stuEQUIP As Equipamentos.stuEQUIPAMENTO
    ''' <summary>
    ''' Reloaded from stuEQUIP.Config on each Conectar, so values written by RecebeConfiguracoes
    ''' last only until the next connection.
    ''' </summary>
    Private stuMCANETCFG As McaNetConfig

    Private thrONLINE As Thread
    ''' <summary>
    ''' Stop request for FazPooling, which checks it at the start and end of each pass. LigaOnline
    ''' clears it, and Desconectar without arguments sets it.
    ''' </summary>
    Private fechar As Boolean
    ''' <summary>
    ''' Lock taken around each frame write, so a ResponderOnline sent from the caller's thread and a
    ''' pooling reply from the polling thread never interleave their bytes on the stream.
    ''' </summary>
    Private objESCRITA As New Object

    ''' <summary>
    ''' The session supplies translations, error logging, the application folder and the database
    ''' queries used throughout.
    ''' </summary>
    Public Sub New(ByRef SessaoAtual As Sessao)
        minhaSESSAO = SessaoAtual
    End Sub

    Public ReadOnly Property EquipamentoID As Integer
        Get
            Return stuEQUIP.ID
        End Get
    End Property

    ''' <summary>
    ''' Parses the string produced by RetornaString, starting from defaults. Fields 0 to 22 must be
    ''' present, or the array index throws. Fields 23 to 27 are read only when present, so a
    ''' 23-field string keeps the NormalmenteAberto and Acionado defaults for them. Numeric fields
    ''' go through CByte or CShort, so non-numeric text throws. Boolean fields accept the True and
    ''' False text that RetornaString writes.
    ''' </summary>
    Public Function RetornaConfigEquipamento(ByVal Config As String) As McaNetConfig
        Dim stuCONFIG As McaNetConfig
        Dim arrVALORES() As String

        'Seta valores padrão
        stuCONFIG.PortaCom = 3000
        stuCONFIG.SenhaTecnica = ""
        stuCONFIG.TipoCanalComunicacao = McaNetTipoCanal.TcpIPServer
        stuCONFIG.TipoComunicacao = McaNetTipoCom.Offline
        stuCONFIG.CfgTeclado = McaNetTipoEntradaDados.PerguntaES
        stuCONFIG.CfgBarras = McaNetTipoEntradaDados.Desativado
        stuCONFIG.CfgProximidade = McaNetTipoEntradaDados.Desativado
        stuCONFIG.CfgMifare = McaNetTipoEntradaDados.Desativado
        stuCONFIG.CfgBiometria = McaNetTipoEntradaDados.Desativado
        stuCONFIG.Acionamento1Config = McaNetTipoAcionamentos.Desativado
        stuCONFIG.Acionamento2Config = McaNetTipoAcionamentos.Desativado
        stuCONFIG.ReleConfig = McaNetTipoAcionamentos.Desativado
        stuCONFIG.Sensor1Config = McaNetTipoSensor.Desativado
        stuCONFIG.Sensor2Config = McaNetTipoSensor.Desativado
        stuCONFIG.EstadoAcionamento1 = McaNetEstadoRele.NormalmenteAberto
        stuCONFIG.EstadoAcionamento2 = McaNetEstadoRele.NormalmenteAberto
        stuCONFIG.EstadoRele = McaNetEstadoRele.NormalmenteAberto
        stuCONFIG.EstadoSensor1 = McaNetEstadoGerarEventoSensor.Acionado
        stuCONFIG.EstadoSensor2 = McaNetEstadoGerarEventoSensor.Acionado

        ' Nothing and empty text both return the defaults, so an equipment record with no
        ' configuration still connects on port 3000 with keyboard input only.
        If IsNothing(Config) = True Then
            Return stuCONFIG
        End If

        If Config.Length = 0 Then
            Return stuCONFIG
        End If

        ' A backslash inside SenhaTecnica would split it into two fields and shift every later
        ' value by one position.
        arrVALORES = Config.Split("\")

        stuCONFIG.SenhaTecnica = arrVALORES(0)
        stuCONFIG.TipoComunicacao = CByte(arrVALORES(1))
        stuCONFIG.TipoCanalComunicacao = CByte(arrVALORES(2))
        stuCONFIG.UtilizaLista = CBool(arrVALORES(3))
        stuCONFIG.CfgTeclado = CByte(arrVALORES(4))
        stuCONFIG.CfgBarras = CByte(arrVALORES(5))
        stuCONFIG.CfgProximidade = CByte(arrVALORES(6))
        stuCONFIG.CfgMifare = CByte(arrVALORES(7))
        stuCONFIG.CfgBiometria = CByte(arrVALORES(8))
        stuCONFIG.TipoProximidade = CByte(arrVALORES(9))
        stuCONFIG.TipoBiometria = CByte(arrVALORES(10))
        stuCONFIG.Acionamento1Config = CByte(arrVALORES(11))
        stuCONFIG.Acionamento2Config = CByte(arrVALORES(12))
        stuCONFIG.ReleConfig = CByte(arrVALORES(13))
        stuCONFIG.Acionamento1Tempo = CByte(arrVALORES(14))
        stuCONFIG.Acionamento2Tempo = CByte(arrVALORES(15))
        stuCONFIG.ReleTempo = CByte(arrVALORES(16))
        stuCONFIG.Sensor1Config = CByte(arrVALORES(17))
        stuCONFIG.Sensor2Config = CByte(arrVALORES(18))
        stuCONFIG.TcpIPUsaDHCP = CBool(arrVALORES(19))
        stuCONFIG.TcpIPSubRede = arrVALORES(20)
        stuCONFIG.TcpIPGateway = arrVALORES(21)
        stuCONFIG.PortaCom = CShort(arrVALORES(22))

        If arrVALORES.Length > 23 Then
            stuCONFIG.EstadoAcionamento1 = CByte(arrVALORES(23))
        End If

        If arrVALORES.Length > 24 Then
            stuCONFIG.EstadoAcionamento2 = CByte(arrVALORES(24))
        End If

        If arrVALORES.Length > 25 Then
            stuCONFIG.EstadoRele = CByte(arrVALORES(25))
        End If

        If arrVALORES.Length > 26 Then
            stuCONFIG.EstadoSensor1 = CByte(arrVALORES(26))
        End If

        If arrVALORES.Length > 27 Then
            stuCONFIG.EstadoSensor2 = CByte(arrVALORES(27))
        End If

        Return stuCONFIG
    End Function
    ''' <summary>
    ''' Writes the 28 fields in the same positions RetornaConfigEquipamento reads, with enum values
    ''' converted to numbers. The result is what RecebeConfiguracoes stores back in the equipment
    ''' record.
    ''' </summary>
    Public Function RetornaString(ByVal stuCONFIG As McaNetConfig) As String
        Dim arrRETORNO(27) As String

        arrRETORNO(0) = stuCONFIG.SenhaTecnica
        arrRETORNO(1) = CInt(stuCONFIG.TipoComunicacao)
        arrRETORNO(2) = CInt(stuCONFIG.TipoCanalComunicacao)
        arrRETORNO(3) = stuCONFIG.UtilizaLista
        arrRETORNO(4) = CInt(stuCONFIG.CfgTeclado)
        arrRETORNO(5) = CInt(stuCONFIG.CfgBarras)
        arrRETORNO(6) = CInt(stuCONFIG.CfgProximidade)
        arrRETORNO(7) = CInt(stuCONFIG.CfgMifare)
        arrRETORNO(8) = CInt(stuCONFIG.CfgBiometria)
        arrRETORNO(9) = stuCONFIG.TipoProximidade
        arrRETORNO(10) = stuCONFIG.TipoBiometria
        arrRETORNO(11) = CInt(stuCONFIG.Acionamento1Config)
        arrRETORNO(12) = CInt(stuCONFIG.Acionamento2Config)
        arrRETORNO(13) = CInt(stuCONFIG.ReleConfig)
        arrRETORNO(14) = stuCONFIG.Acionamento1Tempo
        arrRETORNO(15) = stuCONFIG.Acionamento2Tempo
        arrRETORNO(16) = stuCONFIG.ReleTempo
        arrRETORNO(17) = CInt(stuCONFIG.Sensor1Config)
        arrRETORNO(18) = CInt(stuCONFIG.Sensor2Config)
        arrRETORNO(19) = stuCONFIG.TcpIPUsaDHCP
        arrRETORNO(20) = stuCONFIG.TcpIPSubRede
        arrRETORNO(21) = stuCONFIG.TcpIPGateway
        arrRETORNO(22) = stuCONFIG.PortaCom
        arrRETORNO(23) = stuCONFIG.EstadoAcionamento1
        arrRETORNO(24) = stuCONFIG.EstadoAcionamento2
        arrRETORNO(25) = stuCONFIG.EstadoRele
        arrRETORNO(26) = stuCONFIG.EstadoSensor1
        arrRETORNO(27) = stuCONFIG.EstadoSensor2

        Return String.Join("\", arrRETORNO)
    End Function

    ''' <summary>
    ''' Builds the 31-byte configuration payload and sends it as command 0, expecting only a status
    ''' reply. Bytes 0 and 1 hold the device code, high byte first; bytes 2 to 6 hold the password
    ''' characters; bytes 7 onward hold the settings in the order below. Byte 8 comes from the
    ''' equipment's Catraca flag rather than from the configuration. Flag bytes that are not set
    ''' stay 0 from the array's initialisation.
    ''' </summary>
    Public Function EnviaConfiguracoes(ByVal DadosEquip As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE Implements IEquipamentoOffline.EnviaConfiguracoes
        Dim bytDADOS(30) As Byte
        Dim intPOS, bytCOD As Integer
        Dim stuRESP As New stuRESPOSTA_OFFLINE

        stuEQUIP = DadosEquip

        If Conectar() = False Then
            stuRESP.ErroComunicacao = True
            stuRESP.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível conectar com o equipamento")
            Return stuRESP
        End If

        ' Runs after Conectar because Conectar is what loads stuMCANETCFG from the equipment
        ' record. For example, "12" becomes "00012" and "1234567" becomes "12345".
        If stuMCANETCFG.SenhaTecnica.Length >= 5 Then
            stuMCANETCFG.SenhaTecnica = stuMCANETCFG.SenhaTecnica.Substring(0, 5)
        Else
            stuMCANETCFG.SenhaTecnica = stuMCANETCFG.SenhaTecnica.PadLeft(5, "0"c)
        End If

        Try
            bytCOD = CInt(stuEQUIP.Codigo)
            ' Code 300 gives 1 and 44. A code above 65535 pushes the high byte past 255; the
            ' conversion then throws and ends in the generic error message below.
            bytDADOS(0) = Int(bytCOD / 256)
            bytDADOS(1) = bytCOD Mod 256

            For intPOS = 0 To 4
                bytDADOS(2 + intPOS) = Asc(stuMCANETCFG.SenhaTecnica(intPOS))
            Next intPOS

            bytDADOS(7) = stuMCANETCFG.TipoComunicacao
            If stuEQUIP.Catraca = True Then bytDADOS(8) = 1
            bytDADOS(9) = stuMCANETCFG.TipoCanalComunicacao
            If stuMCANETCFG.UtilizaLista = True Then bytDADOS(10) = 1
            bytDADOS(11) = stuMCANETCFG.CfgTeclado
            bytDADOS(12) = stuMCANETCFG.CfgBarras
            bytDADOS(13) = stuMCANETCFG.CfgProximidade
            bytDADOS(14) = stuMCANETCFG.CfgMifare
            bytDADOS(15) = stuMCANETCFG.CfgBiometria
            bytDADOS(16) = stuMCANETCFG.TipoProximidade
            bytDADOS(17) = stuMCANETCFG.TipoBiometria
            bytDADOS(18) = stuMCANETCFG.Acionamento1Config
            bytDADOS(19) = stuMCANETCFG.Acionamento1Tempo
            bytDADOS(20) = stuMCANETCFG.Acionamento2Config
            bytDADOS(21) = stuMCANETCFG.Acionamento2Tempo
            bytDADOS(22) = stuMCANETCFG.ReleConfig
            bytDADOS(23) = stuMCANETCFG.ReleTempo
            bytDADOS(24) = stuMCANETCFG.Sensor1Config
            bytDADOS(25) = stuMCANETCFG.Sensor2Config
            bytDADOS(26) = stuMCANETCFG.EstadoAcionamento1
            bytDADOS(27) = stuMCANETCFG.EstadoAcionamento2
            bytDADOS(28) = stuMCANETCFG.EstadoRele
            bytDADOS(29) = stuMCANETCFG.EstadoSensor1
            bytDADOS(30) = stuMCANETCFG.EstadoSensor2

            EnviaRecebePacote(McaNetComandos.EnviarConfiguracoes, bytDADOS, stuRESP)

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            stuRESP.ErroComunicacao = True
            stuRESP.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " na comunicação: " & ex.Message
        End Try

        ' Runs on success and failure alike, and also stops any polling thread started by
        ' LigaOnline.
        Desconectar()

        Return stuRESP
    End Function
    ''' <summary>
    ''' Sends command 170 with no payload and maps the reply, laid out like the EnviaConfiguracoes
    ''' payload, back into stuMCANETCFG. Bytes 0, 1 and 8 (code and catraca) are ignored. On success
    ''' only DadosEquip.Config changes on the caller's record, rewritten through RetornaString.
    ''' </summary>
    Public Function RecebeConfiguracoes(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE Implements IEquipamentoOffline.RecebeConfiguracoes
        Dim intPOS As Integer
        Dim bytDADOS() As Byte
        Dim stuRESP As New stuRESPOSTA_OFFLINE

        stuEQUIP = DadosEquip

        If Conectar() = False Then
            stuRESP.ErroComunicacao = True
            stuRESP.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível conectar com o equipamento")
            Return stuRESP
        End If

        Try
            'Recebe pacote de configurações
            bytDADOS = EnviaRecebePacote(McaNetComandos.ReceberConfiguracoes, Nothing, stuRESP)
            ' The connection is closed before parsing, so the parse below works only on the
            ' returned array. On a communication error the function returns with Config untouched.
            Desconectar()

            If stuRESP.ErroComunicacao = True Then Return stuRESP

            ' Five password characters from bytes 2 to 6, one Chr per byte.
            stuMCANETCFG.SenhaTecnica = ""
            For intPOS = 0 To 4
                stuMCANETCFG.SenhaTecnica &= Chr(bytDADOS(2 + intPOS))
            Next intPOS

            stuMCANETCFG.TipoComunicacao = CType(bytDADOS(7), McaNetTipoCom)
            stuMCANETCFG.TipoCanalComunicacao = CType(bytDADOS(9), McaNetTipoCanal)
            stuMCANETCFG.UtilizaLista = bytDADOS(10) = 1
            stuMCANETCFG.CfgTeclado = CType(bytDADOS(11), McaNetTipoEntradaDados)
            stuMCANETCFG.CfgBarras = CType(bytDADOS(12), McaNetTipoEntradaDados)
            stuMCANETCFG.CfgProximidade = CType(bytDADOS(13), McaNetTipoEntradaDados)
            stuMCANETCFG.CfgMifare = CType(bytDADOS(14), McaNetTipoEntradaDados)
            stuMCANETCFG.CfgBiometria = CType(bytDADOS(15), McaNetTipoEntradaDados)
            stuMCANETCFG.TipoProximidade = bytDADOS(16)
            stuMCANETCFG.TipoBiometria = bytDADOS(17)
            stuMCANETCFG.Acionamento1Config = CType(bytDADOS(18), McaNetTipoAcionamentos)
            stuMCANETCFG.Acionamento1Tempo = bytDADOS(19)
            stuMCANETCFG.Acionamento2Config = CType(bytDADOS(20), McaNetTipoAcionamentos)
            stuMCANETCFG.Acionamento2Tempo = bytDADOS(21)
            stuMCANETCFG.ReleConfig = CType(bytDADOS(22), McaNetTipoAcionamentos)
            stuMCANETCFG.ReleTempo = bytDADOS(23)
            stuMCANETCFG.Sensor1Config = CType(bytDADOS(24), McaNetTipoSensor)
            stuMCANETCFG.Sensor2Config = CType(bytDADOS(25), McaNetTipoSensor)

            ' A reply of 26 bytes or fewer keeps the state fields that Conectar loaded from the
            ' existing configuration string, so those settings survive instead of resetting.
            If bytDADOS.Length > 26 Then
                stuMCANETCFG.EstadoAcionamento1 = bytDADOS(26)
                stuMCANETCFG.EstadoAcionamento2 = bytDADOS(27)
                stuMCANETCFG.EstadoRele = CType(bytDADOS(28), McaNetEstadoRele)
                stuMCANETCFG.EstadoSensor1 = CType(bytDADOS(29), McaNetEstadoGerarEventoSensor)
                stuMCANETCFG.EstadoSensor2 = CType(bytDADOS(30), McaNetEstadoGerarEventoSensor)
            End If

            DadosEquip.Config = RetornaString(stuMCANETCFG)

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            stuRESP.ErroComunicacao = True
            stuRESP.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " & minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try

        Return stuRESP
    End Function

    ''' <summary>
    ''' Sends command 2 with seven bytes: day, month, years since 2000, hour, minute, second and
    ''' weekday. Weekday follows DayOfWeek, where Sunday is 0. Each byte reads Now on its own.
    ''' </summary>
    Public Function EnviaDataHora(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE Implements IEquipamentoOffline.EnviaDataHora
        Dim bytDADOS(6) As Byte
        Dim stuRESP As New stuRESPOSTA_OFFLINE
        stuEQUIP = DadosEquip

        If Conectar() = False Then
            stuRESP.ErroComunicacao = True
            stuRESP.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível conectar com o equipamento")
            Return stuRESP
        End If

        Try
            bytDADOS(0) = Now.Day
            bytDADOS(1) = Now.Month
            ' The year byte holds an offset from 2000, so year 2000 + 31 sends 31. Years outside
            ' 2000 to 2100 send 0 instead of overflowing the byte.
            If Now.Year >= 2000 And Now.Year <= 2100 Then
                bytDADOS(2) = Now.Year - 2000
            Else
                bytDADOS(2) = 0
            End If
            bytDADOS(3) = Now.Hour
            bytDADOS(4) = Now.Minute
            bytDADOS(5) = Now.Second
            bytDADOS(6) = CInt(Now.DayOfWeek)

            EnviaRecebePacote(McaNetComandos.EnviarDataHora, bytDADOS, stuRESP)

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            stuRESP.ErroComunicacao = True
            stuRESP.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " & minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try

        Desconectar()

        Return stuRESP
    End Function

    ''' <summary>
    ''' Does not connect by itself: FazPooling calls Conectar on the new thread. EnviaRespostaOnline
    ''' depends on the connection this thread opens.
    ''' </summary>
    Public Sub LigaOnline(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO)
        stuEQUIP = DadosEquip
        fechar = False
        thrONLINE = New Thread(AddressOf FazPooling)
        thrONLINE.Start()
    End Sub
    ''' <summary>
    ''' Desconectar without arguments sets fechar and joins the polling thread. This call therefore
    ''' blocks until the current pass ends, including any offline collection in progress.
    ''' </summary>
    Public Sub FinalizaOnline()
        Desconectar()
    End Sub
    ''' <summary>
    ''' Answers an online access read on the connection opened by LigaOnline; it neither connects
    ''' nor disconnects. The 34-byte payload is direction, time, then the message fixed at 32
    ''' characters. EnviaRecebePacote returns right after writing command 1, so only a missing
    ''' stream or a write failure shows in the result.
    ''' </summary>
    Public Function EnviaRespostaOnline(ByVal Sentido As TiposRespostaOnline, ByVal Mensagem As String, ByVal Tempo As Byte) As stuRESPOSTA_OFFLINE
        Dim bytDADOS(33) As Byte
        Dim intPOS As Integer
        Dim stuRESP As New stuRESPOSTA_OFFLINE

        ' For example, "Acesso liberado" (15 characters) gets 17 spaces appended, and a
        ' 40-character text keeps its first 32.
        If Mensagem.Length < 32 Then
            Mensagem = Mensagem.PadRight(32)
        Else
            Mensagem = Mensagem.Substring(0, 32)
        End If

        bytDADOS(0) = Sentido
        bytDADOS(1) = Tempo

        For intPOS = 0 To 31
            ' Asc gives the character's ANSI code, so non-ASCII letters are sent in the system
            ' code page.
            bytDADOS(intPOS + 2) = Asc(Mensagem(intPOS))
        Next intPOS

        EnviaRecebePacote(McaNetComandos.ResponderOnline, bytDADOS, stuRESP)

        Return stuRESP
    End Function

    ''' <summary>
    ''' Drains the device's stored records packet by packet. It asks for the count (173), then while
    ''' the count is nonzero it reads one packet (174), tells the device to delete it (3) and asks
    ''' for the count again. A packet is deleted only after it was read, so a failed read does not
    ''' lose records. With NaoConectar True it reuses the open connection and leaves it open; this
    ''' is how FazPooling calls it from the polling thread.
    ''' </summary>
    Public Function RecebeRegistrosOffline(ByVal DadosEquip As Equipamentos.stuEQUIPAMENTO, Optional ByVal NaoConectar As Boolean = False) As stuRESPOSTA_OFFLINE Implements IEquipamentoOffline.RecebeRegistrosOffline
        Dim stuRESP As New stuRESPOSTA_OFFLINE
        Dim arqBATIDAS As New ArquivoDeBatidas(minhaSESSAO)
        Dim intTOTREGS, intREC, intREGS_ATUAL As Integer
        stuEQUIP = DadosEquip

        If NaoConectar = False Then
            If Conectar() = False Then
                stuRESP.ErroComunicacao = True
                stuRESP.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível conectar com o equipamento")
                Return stuRESP
            End If
        End If

        Try
            stuRESP = RecebeQuantidadeRegistrosOffline(intTOTREGS)
            If stuRESP.ErroComunicacao = True Then
                GoTo Fim
            End If

            ' Keeps the starting count so the progress line can show how many records have
            ' arrived: starting at 250 with 200 left reports 50.
            intREGS_ATUAL = intTOTREGS
            RaiseEvent Mensagem(intREGS_ATUAL.ToString & " " & minhaSESSAO.TraduzPalavra("registros").ToLower & " " & minhaSESSAO.TraduzPalavra("para receber"))

            While intTOTREGS <> 0

                'Recebe pacote de registros
                stuRESP = RecebePacoteRegistros(arqBATIDAS)
                If stuRESP.ErroComunicacao = True Then GoTo Fim

                'Apaga último pacote do equipamento
                EnviaRecebePacote(McaNetComandos.ApagarUltimoPacote, Nothing, stuRESP)
                ' EnviaRecebePacote sets or clears ErroComunicacao on the same stuRESP that
                ' RecebePacoteRegistros returned, so this check covers the delete alone.
                If stuRESP.ErroComunicacao = True Then GoTo Fim

                'Verifica se há mais registros
                stuRESP = RecebeQuantidadeRegistrosOffline(intTOTREGS)
                If stuRESP.ErroComunicacao = True Then GoTo Fim

                'Registros recebidos
                RaiseEvent Mensagem("    " & (intREGS_ATUAL - intTOTREGS).ToString & " " & minhaSESSAO.TraduzPalavra("registros").ToLower & " " & minhaSESSAO.TraduzPalavra("recebidos").ToLower)

            End While

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            stuRESP.ErroComunicacao = True
            stuRESP.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " & minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try

' Reached on success, through GoTo on a communication error, and after an exception, so records
' already added to the punch file are saved in every case.
Fim:    arqBATIDAS.SalvarArquivo()

        If NaoConectar = False Then
            Desconectar()
        End If

        Return stuRESP
    End Function
    Public Sub ApagaListaDadosOffline() Implements IEquipamentoOffline.ApagaListaDadosOffline
        lstDADOS_OFF.Clear()
    End Sub
    ''' <summary>
    ''' Returns the live list, not a copy. RecebeColetaOffEmOn clears any list it hands to its
    ''' event, so callers should copy the entries they keep.
    ''' </summary>
    Public Function RetornaListaDadosOffline() As List(Of stuDADOSOFFLINE) Implements IEquipamentoOffline.RetornaListaDadosOffline
        Return lstDADOS_OFF
    End Function
    ''' <summary>
    ''' Sends command 4 with no payload and reports only the device's status reply.
    ''' </summary>
    Public Function RecuperarRegistros(ByVal DadosEquip As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE
        Dim stuRESP As New stuRESPOSTA_OFFLINE
        stuEQUIP = DadosEquip

        If Conectar() = False Then
            stuRESP.ErroComunicacao = True
            stuRESP.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível conectar com o equipamento")
            Return stuRESP
        End If

        'Recuperar registros
        EnviaRecebePacote(McaNetComandos.RecuperarRegistros, Nothing, stuRESP)
        Desconectar()

        Return stuRESP
    End Function
    ''' <summary>
    ''' Pages through the numbers that have stored biometry. Each request sends a two-byte offset
    ''' starting at 0. The reply's byte 0 is the count n, followed by n ten-byte entries: a
    ''' four-byte number, then day, month, years since 2000, hour, minute and second. The offset
    ''' advances by n, and paging stops when n is 0 or a request fails.
    ''' </summary>
    Public Function RecebeListaDigitais(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO, ByRef Lista As DataTableListaDigitais) As stuRESPOSTA_OFFLINE
        Dim intQtd, intDIGITAL, intPOS_DIG As Integer
        Dim stuRESP As New stuRESPOSTA_OFFLINE
        Dim bytDADOS_RECEB(), bytDADOS(1) As Byte
        Dim bytQTD As Byte
        Dim shtREF As Short
        Dim dtDATA As Date
        stuEQUIP = DadosEquip

        If Conectar() = False Then
            stuRESP.ErroComunicacao = True
            stuRESP.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível conectar com o equipamento")
            Return stuRESP
        End If

        shtREF = 0

        Try
            Do While True
                ShortToBytes(shtREF, bytDADOS(0), bytDADOS(1))

                'Receber lista de pessoas
                bytDADOS_RECEB = EnviaRecebePacote(McaNetComandos.ReceberListaMatriculasDigital, bytDADOS, stuRESP)
                If stuRESP.ErroComunicacao = True Then Exit Do

                'Quantidade de pessoas recebidas
                bytQTD = bytDADOS_RECEB(0)
                ' For example, three entries in the first reply move the offset to 3 for the next
                ' request.
                If bytQTD = 0 Then Exit Do

                'Processar matrículas
                For intPOS_DIG = 0 To bytQTD - 1
                    intDIGITAL = 0
                    dtDATA = #1/1/2001#

                    Try
                        ' Entry i starts at byte 1 + 10 × i. Its number bytes are high first, so
                        ' 0, 0, 1, 44 reads as 300.
                        intDIGITAL = BytesToInt(bytDADOS_RECEB((intPOS_DIG * 10) + 1), bytDADOS_RECEB((intPOS_DIG * 10) + 2), _
                                                bytDADOS_RECEB((intPOS_DIG * 10) + 3), bytDADOS_RECEB((intPOS_DIG * 10) + 4))

                        ' A combination that is not a valid date throws here and is swallowed. The
                        ' placeholder date stays, and the number parsed just above is kept.
                        dtDATA = New Date(bytDADOS_RECEB((intPOS_DIG * 10) + 7) + 2000, _
                                      CInt(bytDADOS_RECEB((intPOS_DIG * 10) + 6)), CInt(bytDADOS_RECEB((intPOS_DIG * 10) + 5)), _
                                      CInt(bytDADOS_RECEB((intPOS_DIG * 10) + 8)), CInt(bytDADOS_RECEB((intPOS_DIG * 10) + 9)), _
                                      CInt(bytDADOS_RECEB((intPOS_DIG * 10) + 10)))

                    Catch ex As Exception
                    End Try

                    ' Every entry is added to Lista, with the number text passed for two of the
                    ' string arguments.
                    Lista.IncluirLinha(intDIGITAL.ToString, "", False, False, intDIGITAL.ToString, ScannersDigitais.TiposBiometrias.MCA_Sagem, dtDATA)

                Next intPOS_DIG

                shtREF += bytQTD

            Loop

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            stuRESP.ErroComunicacao = True
            stuRESP.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " & minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try

        Desconectar()

        Return stuRESP
    End Function

    ''' <summary>
    ''' Sends command 8 with no payload; the result holds only the device's status.
    ''' </summary>
    Public Function ApagarDigitaisTodas(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE
        Dim stuRESP As New stuRESPOSTA_OFFLINE
        stuEQUIP = DadosEquip

        If Conectar() = False Then
            stuRESP.ErroComunicacao = True
            stuRESP.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível conectar com o equipamento")
            Return stuRESP
        End If

        Try
            'apagar todas digitais
            EnviaRecebePacote(McaNetComandos.ApagarTodasDigitais, Nothing, stuRESP)

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            stuRESP.ErroComunicacao = True
            stuRESP.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " & minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try

        Desconectar()

        Return stuRESP
    End Function
    ''' <summary>
    ''' Deletes stored biometry numbers, one command per number. Each text must parse as an integer
    ''' up to 99999999 and is sent as four bytes, high first, so "12345" sends 0, 0, 48, 57.
    ''' Processing stops at the first unparseable text or communication error, and numbers before it
    ''' stay deleted.
    ''' </summary>
    Public Function ApagarDigitais(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO, ByRef ArrayDigitais() As String) As stuRESPOSTA_OFFLINE
        Dim stuRESP As New stuRESPOSTA_OFFLINE
        Dim bytDADOS(3) As Byte
        Dim strMATRICULA As String
        Dim intDIG As Integer
        stuEQUIP = DadosEquip

        If Conectar() = False Then
            stuRESP.ErroComunicacao = True
            stuRESP.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível conectar com o equipamento")
            Return stuRESP
        End If

        Try
            'apagar digital(is)
            For Each strMATRICULA In ArrayDigitais

                If Integer.TryParse(strMATRICULA, intDIG) = True AndAlso intDIG <= 99999999 Then

                    IntToBytes(intDIG, bytDADOS(0), bytDADOS(1), bytDADOS(2), bytDADOS(3))

                    EnviaRecebePacote(McaNetComandos.ApagarDigital, bytDADOS, stuRESP)
                    If stuRESP.ErroComunicacao = True Then GoTo Fim

                Else
                    stuRESP.ErroComunicacao = True
                    stuRESP.MensagemErro = minhaSESSAO.TraduzPalavra("O número") & " '" & strMATRICULA & "' " & minhaSESSAO.TraduzPalavra("é inválido").ToLower
                    GoTo Fim
                End If

            Next strMATRICULA

Fim:

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            stuRESP.ErroComunicacao = True
            stuRESP.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " & minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try

        Desconectar()

        Return stuRESP
    End Function
    ''' <summary>
    ''' For each Lista row it requests the template for that row's number (177). When a template
    ''' exists it replaces the stored database record: it deletes any row with the same number and
    ''' this device's biometry type, then inserts a new one built from the Lista row and the
    ''' received bytes. It stops at the first invalid number or communication error.
    ''' </summary>
    Public Function RecebeDigitais(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO, ByRef Lista As DataTableListaDigitais) As stuRESPOSTA_OFFLINE
        Dim intIDENT, intPPOS, intDIG As Integer
        Dim shtENTRADA, shtPOS As Short
        Dim stuRESP As New stuRESPOSTA_OFFLINE
        Dim bytDADOS(3) As Byte
        Dim bytDADOS_RECEB() As Byte
        Dim bytTEMPLATE() As Byte
        Dim dtIDENT As System.Data.DataTable
        Dim objCONS As Consultas
        Dim stuDIG As PessoasDigitais.stuDIGITAL
        Dim objDIGITAIS As New PessoasDigitais(minhaSESSAO)

        objCONS = New Consultas(minhaSESSAO)

        stuEQUIP = DadosEquip

        If Conectar() = False Then
            stuRESP.ErroComunicacao = True
            stuRESP.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível conectar com o equipamento")
            Return stuRESP
        End If

        shtENTRADA = 1

        Try
            For Each drIDENT As DataRow In Lista.Rows
                RaiseEvent Mensagem(minhaSESSAO.TraduzPalavra("Recebendo") & " " & _
                                    shtENTRADA.ToString & " " & _
                                    minhaSESSAO.TraduzPalavra("de") & " " & _
                                    Lista.Rows.Count.ToString)

                ' Incremented after the progress text is raised, so the count shown starts at 1.
                shtENTRADA += 1

                If Integer.TryParse(drIDENT("n_identificador").ToString, intDIG) = True AndAlso intDIG <= 99999999 Then
                    IntToBytes(intDIG, bytDADOS(0), bytDADOS(1), bytDADOS(2), bytDADOS(3))

                    bytDADOS_RECEB = EnviaRecebePacote(McaNetComandos.ReceberDigital, bytDADOS, stuRESP)
                    If stuRESP.ErroComunicacao = True Then GoTo Fim

                    ' Bytes 6 and 7 give the template length, high first, and the template starts
                    ' at byte 8. Length bytes 1 and 144 copy 400 bytes from positions 8 to 407. A
                    ' length of 0 means nothing is stored, and the row is skipped.
                    shtPOS = BytesToShort(bytDADOS_RECEB(6), bytDADOS_RECEB(7))

                    If shtPOS > 0 Then

                        ReDim bytTEMPLATE(shtPOS - 1)

                        For intPPOS = 0 To shtPOS - 1
                            bytTEMPLATE(intPPOS) = bytDADOS_RECEB(intPPOS + 8)
                        Next intPPOS

                        dtIDENT = objCONS.RetornaTabela("select id from pessoas_digitais where matricula_digital = '" & drIDENT("n_identificador").ToString & "' and tipo_biometria = " & CByte(ScannersDigitais.TiposBiometrias.MCA_Sagem).ToString)
                        Try
                            If dtIDENT.Rows.Count > 0 Then objDIGITAIS.ExcluirDigital(CInt(dtIDENT.Rows(0)("id")))
                        Finally
                            If Not dtIDENT Is Nothing Then dtIDENT.Dispose()
                        End Try

                        ' Every template received here is recorded with the same fixed finger and
                        ' this device's biometry type.
                        stuDIG = New PessoasDigitais.stuDIGITAL

                        If IsDBNull(drIDENT("pessoa_id")) = False Then stuDIG.PessoaID = CInt(drIDENT("pessoa_id"))
                        stuDIG.MatriculaDigital = drIDENT("n_identificador").ToString
                        stuDIG.TemplateCodigo = drIDENT("template_codigo").ToString
                        stuDIG.Master = CBool(drIDENT("master"))
                        stuDIG.Panico = CBool(drIDENT("panico"))
                        stuDIG.Dedo = TiposDeDedos.MinimoDireito
                        stuDIG.Template = bytTEMPLATE
                        stuDIG.TipoBiometria = ScannersDigitais.TiposBiometrias.MCA_Sagem
                        objDIGITAIS.IncluirDigital(stuDIG)

                    End If

                Else
                    stuRESP.ErroComunicacao = True
                    stuRESP.MensagemErro = minhaSESSAO.TraduzPalavra("O número") & " '" & drIDENT("n_identificador").ToString & "' " & minhaSESSAO.TraduzPalavra("é inválido").ToLower
                    GoTo Fim
                End If
            Next drIDENT

Fim:

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            stuRESP.ErroComunicacao = True
            stuRESP.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " & minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try

        Desconectar()

        Return stuRESP
    End Function
    ''' <summary>
    ''' Sends stored templates for the Lista rows of this device's biometry type. Each payload is
    ''' the four-byte number, the two-byte length and the template, so a 400-byte template makes a
    ''' 406-byte payload. Rows with no stored template are passed over silently. Rows with invalid
    ''' numbers, and templates the device rejects, are collected and reported together at the end.
    ''' </summary>
    Public Function EnviaDigitais(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO, ByRef Lista As DataTableListaDigitais) As stuRESPOSTA_OFFLINE
        Dim strMATRICULA As String
        Dim intIDENT, intENTRADA, intPPOS, intDIG As Integer
        Dim shtLEN As Short
        Dim stuRESP As New stuRESPOSTA_OFFLINE
        Dim bytDADOS() As Byte
        Dim bytTEMPLATE() As Byte
        Dim dtDIG As System.Data.DataTable
        Dim objCONS As New Consultas(minhaSESSAO)
        Dim bolFALHABIO As Boolean = False
        Dim lstDIGITAIS_ERRO As New List(Of String)
        stuEQUIP = DadosEquip

        If Conectar() = False Then
            stuRESP.ErroComunicacao = True
            stuRESP.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível conectar com o equipamento")
            Return stuRESP
        End If

        intENTRADA = 1

        Try
            For Each drIDENT As DataRow In Lista.Rows
                RaiseEvent Mensagem(minhaSESSAO.TraduzPalavra("Enviando") & " " & _
                                    intENTRADA.ToString & " " & _
                                    minhaSESSAO.TraduzPalavra("de") & " " & _
                                    Lista.Rows.Count.ToString)

                intENTRADA += 1

                'se não for biometria deste equipamento, seguir para o próximo
                If Not (drIDENT("tipo_biometria") IsNot DBNull.Value AndAlso CShort(drIDENT("tipo_biometria")) = ScannersDigitais.TiposBiometrias.MCA_Sagem) Then Continue For

                ' Rows with a null or different biometry type were skipped just above without
                ' counting as failures. Here the number must parse and stay within 99999999;
                ' otherwise it goes to the failure list.
                If Integer.TryParse(drIDENT("n_identificador").ToString, intDIG) = True AndAlso intDIG <= 99999999 Then

                    dtDIG = objCONS.RetornaTabela("select template from pessoas_digitais where matricula_digital = '" & drIDENT("n_identificador").ToString & "' and tipo_biometria = " & CByte(ScannersDigitais.TiposBiometrias.MCA_Sagem).ToString())

                    Try

                        If dtDIG.Rows.Count > 0 Then
                            bytTEMPLATE = CType(dtDIG.Rows(0)("template"), Byte())
                            shtLEN = bytTEMPLATE.Length
                            ReDim bytDADOS(5 + shtLEN)
                            IntToBytes(intDIG, bytDADOS(0), bytDADOS(1), bytDADOS(2), bytDADOS(3))
                            ShortToBytes(shtLEN, bytDADOS(4), bytDADOS(5))

                            For intPPOS = 0 To shtLEN - 1
                                bytDADOS(6 + intPPOS) = bytTEMPLATE(intPPOS)
                            Next intPPOS

                            ' Up to three attempts per template. After a communication error it
                            ' closes the connection, waits 2 s, reconnects and waits 1 s before
                            ' trying again.
                            For intIDENT = 1 To 3

                                Me.EnviaRecebePacote(McaNetComandos.EnviarDigital, bytDADOS, stuRESP, bolFALHABIO)

                                If stuRESP.ErroComunicacao = True Then
                                    Me.Desconectar()
                                    Thread.Sleep(2000)
                                    Me.Conectar()
                                    Thread.Sleep(1000)
                                Else

                                    ' Status 9 from the device sets bolFALHABIO without a
                                    ' communication error. The template is listed as failed and
                                    ' the loop moves on to the next row.
                                    If bolFALHABIO = True Then
                                        'erro ao processar digital
                                        lstDIGITAIS_ERRO.Add(intDIG.ToString)
                                    End If

                                    Exit For

                                End If

                            Next intIDENT

                            ' Three failed attempts leave ErroComunicacao set, which ends the
                            ' whole transfer.
                            If stuRESP.ErroComunicacao = True Then Exit For

                        End If

                    Finally
                        If Not dtDIG Is Nothing Then dtDIG.Dispose()
                    End Try
                Else
                    lstDIGITAIS_ERRO.Add(drIDENT("n_identificador").ToString)
                End If

            Next drIDENT

            ' Any listed failure turns the result into an error. At most ten numbers are printed:
            ' after appending the one at index 9 the loop adds "Entre outras" and stops, so 12
            ' failures show ten numbers and that note.
            If lstDIGITAIS_ERRO.Count > 0 Then
                Dim sbMENSAGEM As New StringBuilder
                sbMENSAGEM.Append(minhaSESSAO.TraduzPalavra("Houve um erro ao processar as seguintes biometrias"))
                sbMENSAGEM.AppendLine(": ")
                sbMENSAGEM.AppendLine()

                For intDIG = 0 To lstDIGITAIS_ERRO.Count - 1
                    sbMENSAGEM.AppendLine(lstDIGITAIS_ERRO(intDIG))
                    If intDIG >= 9 Then
                        sbMENSAGEM.AppendLine("Entre outras")
                        Exit For
                    End If
                Next

                sbMENSAGEM.AppendLine()
                sbMENSAGEM.AppendLine(minhaSESSAO.TraduzPalavra("Verifique se a biometria informada já está cadastrada no equipamento ou se seu número é inválido"))

                stuRESP.ErroComunicacao = True
                stuRESP.MensagemErro = sbMENSAGEM.ToString
            End If

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            stuRESP.ErroComunicacao = True
            stuRESP.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " & minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try

        Desconectar()

        Return stuRESP
    End Function

    ''' <summary>
    ''' Sends a firmware file as command 9 in chunks of up to 512 bytes. Each payload has a ten-byte
    ''' header: the file length and the chunk's start offset (four bytes each) and the chunk length
    ''' (two bytes), followed by the chunk itself. A 1300-byte file goes as offsets 0, 512 and 1024
    ''' with lengths 512, 512 and 276. The first failed chunk stops the transfer.
    ''' </summary>
    Public Function EnviaFirmware(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO, ByVal CaminhoFirmware As String) As stuRESPOSTA_OFFLINE
        Dim bytDADOS() As Byte
        Dim stuRESP As New stuRESPOSTA_OFFLINE
        Dim m_QtdBytesTotal, m_PosInicialBytes, m_QtdBytes, intPOS As Integer

        m_PosInicialBytes = 0

        ' Checked before connecting, so a missing file returns at once without opening a
        ' connection or stopping a running polling thread.
        If System.IO.File.Exists(CaminhoFirmware) = False Then
            stuRESP.ErroComunicacao = True
            stuRESP.MensagemErro = minhaSESSAO.TraduzPalavra("Arquivo não encontrado")
            Return stuRESP
        End If


        stuEQUIP = DadosEquip
        If Conectar() = False Then
            stuRESP.ErroComunicacao = True
            stuRESP.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível conectar com o equipamento")
            Return stuRESP
        End If

        Try
            Using arqLEITURA As New FileStream(CaminhoFirmware, FileMode.Open)
                While m_PosInicialBytes < arqLEITURA.Length

                    m_QtdBytes = arqLEITURA.Length - m_PosInicialBytes

                    If m_QtdBytes > 512 Then
                        m_QtdBytes = 512
                    End If

                    ' ReDim takes the upper bound, so 9 + n gives 10 header bytes plus n data
                    ' bytes.
                    ReDim bytDADOS(9 + m_QtdBytes)
                    IntToBytes(CInt(arqLEITURA.Length), bytDADOS(0), bytDADOS(1), bytDADOS(2), bytDADOS(3))
                    IntToBytes(m_PosInicialBytes, bytDADOS(4), bytDADOS(5), bytDADOS(6), bytDADOS(7))
                    ShortToBytes(CShort(m_QtdBytes), bytDADOS(8), bytDADOS(9))

                    For intPOS = 1 To m_QtdBytes
                        bytDADOS(9 + intPOS) = CByte(arqLEITURA.ReadByte())
                    Next intPOS

                    EnviaRecebePacote(McaNetComandos.EnviarFirmware, bytDADOS, stuRESP)
                    If stuRESP.ErroComunicacao = True Then GoTo Fim

                    m_PosInicialBytes += m_QtdBytes
                End While

Fim:            arqLEITURA.Close()

            End Using

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            stuRESP.ErroComunicacao = True
            stuRESP.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " & minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try

        Desconectar()

        Return stuRESP
    End Function
    ''' <summary>
    ''' Decodes the reply payload as ASCII into VersaoFirmware, which stays unchanged when the
    ''' exchange fails.
    ''' </summary>
    Public Function RecebeVersaoFirmware(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO, ByRef VersaoFirmware As String) As stuRESPOSTA_OFFLINE
        Dim bytDADOS() As Byte
        Dim stuRESP As New stuRESPOSTA_OFFLINE

        stuEQUIP = DadosEquip

        If Conectar() = False Then
            stuRESP.ErroComunicacao = True
            stuRESP.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível conectar com o equipamento")
            Return stuRESP
        End If

        Try
            bytDADOS = EnviaRecebePacote(McaNetComandos.ReceberVersaoFirmware, Nothing, stuRESP)

            If stuRESP.ErroComunicacao = False Then
                VersaoFirmware = Encoding.ASCII.GetString(bytDADOS)
            End If

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            stuRESP.ErroComunicacao = True
            stuRESP.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " & minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try

        Desconectar()

        Return stuRESP
    End Function
    ''' <summary>
    ''' Byte 0 of the reply is the biometry type, and bytes 1 and 2 are the number of stored
    ''' templates, high first. For example, 1, 1, 44 reports type 1 and 300 templates.
    ''' </summary>
    Public Function ReceberInformacoesBiometria(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO, ByRef Tipo As TipoBiometria, ByRef QuantidadeCadastrados As Short) As stuRESPOSTA_OFFLINE
        Dim bytDADOS() As Byte
        Dim stuRESP As New stuRESPOSTA_OFFLINE

        stuEQUIP = DadosEquip

        If Conectar() = False Then
            stuRESP.ErroComunicacao = True
            stuRESP.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível conectar com o equipamento")
            Return stuRESP
        End If

        Try
            bytDADOS = EnviaRecebePacote(McaNetComandos.ReceberInformacoesBiometria, Nothing, stuRESP)

            If stuRESP.ErroComunicacao = False Then
                Tipo = CType(bytDADOS(0), TipoBiometria)
                QuantidadeCadastrados = BytesToShort(bytDADOS(1), bytDADOS(2))
            End If

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            stuRESP.ErroComunicacao = True
            stuRESP.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " & minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try

        Desconectar()

        Return stuRESP
    End Function

    ''' <summary>
    ''' Loads all schedule items and the people to send. It sends schedules in batches of 50
    ''' (command 11) and, only if they all succeed, people in batches of 10 (command 10). Every
    ''' batch starts with a flags byte (1 for the first batch, 2 for the last, 3 for a single
    ''' batch), then the batch count and the four-byte grand total.
    ''' </summary>
    Public Function EnviarPessoasHorarios(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO, ByVal SomenteSemDigital As Boolean, ByVal IgnorarBloqueados As Boolean) As stuRESPOSTA_OFFLINE
        Dim stuRESP As New stuRESPOSTA_OFFLINE
        Dim bytDADOS(3), bytCONFIG As Byte
        Dim lstDADOS As New List(Of Byte)
        Dim dtHOR, dtPES As DataTable
        Dim intHOR, intPES As Integer
        Dim shtQTD As Short
        stuEQUIP = DadosEquip

        If Conectar() = False Then
            stuRESP.ErroComunicacao = True
            stuRESP.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível conectar com o equipamento")
            Return stuRESP
        End If

        Try
            dtHOR = RetornaDtHorarios()
            dtPES = RetornaDtPessoas(dtHOR, DadosEquip.ID, SomenteSemDigital, IgnorarBloqueados)

            intHOR = 0
            While intHOR < dtHOR.Rows.Count

                ' With 120 schedule rows, batches start at 0, 50 and 100, with flags 1, 0 and 2
                ' and counts 50, 50 and 20. With 30 rows, one batch carries flags 3 and count 30.
                ' With no rows nothing is sent, and the people phase still runs.
                If intHOR Mod 50 = 0 Then
                    lstDADOS.Clear()
                    bytCONFIG = 0

                    If intHOR = 0 Then bytCONFIG = bytCONFIG Or CByte(1)
                    If intHOR + 50 >= dtHOR.Rows.Count Then bytCONFIG = bytCONFIG Or CByte(2)

                    lstDADOS.Add(bytCONFIG)

                    shtQTD = dtHOR.Rows.Count - intHOR
                    If shtQTD > 50 Then shtQTD = 50
                    lstDADOS.Add(CByte(shtQTD))

                    IntToBytes(dtHOR.Rows.Count, bytDADOS(0), bytDADOS(1), bytDADOS(2), bytDADOS(3))

                    For intPES = 0 To 3
                        lstDADOS.Add(bytDADOS(intPES))
                    Next intPES
                End If

                ' Seven bytes per schedule row: number high and low, weekday, start hour, start
                ' minute, end hour and end minute.
                lstDADOS.Add(CByte(CShort(dtHOR.Rows(intHOR)("numero")) \ 256))
                lstDADOS.Add(CByte(CShort(dtHOR.Rows(intHOR)("numero")) Mod 256))
                lstDADOS.Add(CByte(dtHOR.Rows(intHOR)("dia_semana")))
                lstDADOS.Add(CByte(dtHOR.Rows(intHOR)("hora_ini")))
                lstDADOS.Add(CByte(dtHOR.Rows(intHOR)("min_ini")))
                lstDADOS.Add(CByte(dtHOR.Rows(intHOR)("hora_fim")))
                lstDADOS.Add(CByte(dtHOR.Rows(intHOR)("min_fim")))

                intHOR += 1

                ' intHOR has already been incremented, so the batch goes out after the row that
                ' fills it or after the last row.
                If intHOR >= dtHOR.Rows.Count Or intHOR Mod 50 = 0 Then

                    RaiseEvent Mensagem(minhaSESSAO.TraduzPalavra("Enviando") & " " & _
                                        intHOR.ToString & " " & _
                                        minhaSESSAO.TraduzPalavra("de").ToLower & " " & _
                                        dtHOR.Rows.Count & " " & _
                                        minhaSESSAO.TraduzPalavra("horários").ToLower & "...")

                    EnviaRecebePacote(McaNetComandos.EnviarHorarios, lstDADOS.ToArray, stuRESP)

                    If stuRESP.ErroComunicacao = True Then Exit While

                End If

            End While

            If stuRESP.ErroComunicacao = False Then
                RaiseEvent Mensagem(minhaSESSAO.TraduzPalavra("concluído").ToLower)

                ' Each person takes 74 bytes (20 identifier, 50 name, 2 schedule, 1 flag, 1 type),
                ' so a full batch of ten is 6 + 740 = 746 bytes.
                intPES = 0
                While intPES < dtPES.Rows.Count

                    If intPES Mod 10 = 0 Then
                        lstDADOS.Clear()
                        bytCONFIG = 0

                        If intPES = 0 Then bytCONFIG = bytCONFIG Or CByte(1)
                        If intPES + 10 >= dtPES.Rows.Count Then bytCONFIG = bytCONFIG Or CByte(2)

                        lstDADOS.Add(bytCONFIG)

                        shtQTD = dtPES.Rows.Count - intPES
                        If shtQTD > 10 Then shtQTD = 10
                        lstDADOS.Add(CByte(shtQTD))

                        IntToBytes(dtPES.Rows.Count, bytDADOS(0), bytDADOS(1), bytDADOS(2), bytDADOS(3))

                        For intHOR = 0 To 3
                            lstDADOS.Add(bytDADOS(intHOR))
                        Next intHOR
                    End If

                    'matricula
                    For intHOR = 0 To 19
                        ' RetornaDtPessoas pads identifiers to 20 characters, which this loop
                        ' needs; an identifier longer than 20 sends only its first 20.
                        lstDADOS.Add(Asc(dtPES.Rows(intPES)("matricula").ToString.Substring(intHOR, 1)))
                    Next intHOR

                    'nome
                    For intHOR = 0 To 49
                        ' Names are cut at 50 characters or filled with zero bytes. Accents were
                        ' removed earlier, which keeps Asc within a byte for accented letters.
                        If intHOR < dtPES.Rows(intPES)("nome").ToString.Length Then
                            lstDADOS.Add(Asc(dtPES.Rows(intPES)("nome").ToString.Substring(intHOR, 1)))
                        Else
                            lstDADOS.Add(0)
                        End If
                    Next intHOR

                    ' Schedule number, high byte then low byte: 998 sends 3 and 230, and 999 sends
                    ' 3 and 231.
                    lstDADOS.Add(CByte(CShort(dtPES.Rows(intPES)("horario")) \ 256))
                    lstDADOS.Add(CByte(CShort(dtPES.Rows(intPES)("horario")) Mod 256))
                    lstDADOS.Add(CByte(dtPES.Rows(intPES)("sem_digital")))
                    lstDADOS.Add(CByte(dtPES.Rows(intPES)("tipo_pessoa")))

                    intPES += 1

                    If intPES >= dtPES.Rows.Count Or intPES Mod 10 = 0 Then

                        RaiseEvent Mensagem(minhaSESSAO.TraduzPalavra("Enviando") & " " & _
                                            intPES.ToString & " " & _
                                            minhaSESSAO.TraduzPalavra("de").ToLower & " " & _
                                            dtPES.Rows.Count & " " & _
                                            minhaSESSAO.TraduzPalavra("pessoas").ToLower & "...")

                        EnviaRecebePacote(McaNetComandos.EnviarPessoas, lstDADOS.ToArray, stuRESP)

                        If stuRESP.ErroComunicacao = True Then Exit While

                    End If

                End While

                If stuRESP.ErroComunicacao = False Then
                    RaiseEvent Mensagem(minhaSESSAO.TraduzPalavra("concluído").ToLower)
                End If

            End If

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            stuRESP.ErroComunicacao = True
            stuRESP.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " & minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try

        Desconectar()

        Return stuRESP
    End Function
    ''' <summary>
    ''' Runs the capture program in the application folder and waits for it to exit, pumping UI
    ''' messages every 50 ms so the form stays responsive. The program reports through files in the
    ''' same folder: erro.txt with a one-line message on failure, otherwise digital.bin with the
    ''' template and digital.bmp with the image. All three are deleted in the Finally block so a
    ''' later capture never reads leftover output. File.Delete does not throw for a missing file.
    ''' </summary>
    Public Function CapturarDigital() As ScannersDigitais.TemplateScanner
        Dim myPROCESSO As Process = Nothing
        Dim strLINHA As String
        Dim leitor As StreamReader
        Dim arqLEITURA As FileStream
        Dim bytRESPOSTA() As Byte
        Dim objTEMPLATE As New ScannersDigitais.TemplateScanner

        Try
            myPROCESSO = New Process With {.StartInfo = New ProcessStartInfo With {.FileName = minhaSESSAO.CaminhoApp & "SagemCaptura.exe"}}
            myPROCESSO.Start()

            While myPROCESSO.HasExited = False
                Thread.Sleep(50)
                Application.DoEvents()
            End While

            ' The error file takes precedence: when it exists, the template files are not read
            ' even if they were also written.
            If IO.File.Exists(minhaSESSAO.CaminhoApp & "erro.txt") Then
                objTEMPLATE.Falha = True
                leitor = New StreamReader(minhaSESSAO.CaminhoApp & "erro.txt", ENCODING_WINDOWS_1252)
                Try
                    objTEMPLATE.MensagemFalha = leitor.ReadLine
                Finally
                    If leitor Is Nothing = False Then
                        leitor.Dispose()
                    End If
                End Try
            Else
                objTEMPLATE.Falha = False
                arqLEITURA = New IO.FileStream(minhaSESSAO.CaminhoApp & "digital.bin", FileMode.Open)
                Try
                    Array.Resize(objTEMPLATE.Template, arqLEITURA.Length)
                    arqLEITURA.Read(objTEMPLATE.Template, 0, arqLEITURA.Length)
                Finally
                    If arqLEITURA Is Nothing = False Then
                        arqLEITURA.Dispose()
                    End If
                End Try

                arqLEITURA = New IO.FileStream(minhaSESSAO.CaminhoApp & "digital.bmp", FileMode.Open)
                Try
                    ReDim bytRESPOSTA(CInt(arqLEITURA.Length - 1))
                    arqLEITURA.Read(bytRESPOSTA, 0, arqLEITURA.Length)
                    objTEMPLATE.Imagem = Bitmap.FromStream(New MemoryStream(bytRESPOSTA))
                Finally
                    If arqLEITURA Is Nothing = False Then
                        arqLEITURA.Dispose()
                    End If
                End Try

            End If

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            objTEMPLATE.Falha = True
            objTEMPLATE.MensagemFalha = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " & minhaSESSAO.TraduzPalavra("ao comunicar com o scanner")
        Finally
            IO.File.Delete(minhaSESSAO.CaminhoApp & "erro.txt")
            IO.File.Delete(minhaSESSAO.CaminhoApp & "digital.bin")
            IO.File.Delete(minhaSESSAO.CaminhoApp & "digital.bmp")
            If myPROCESSO Is Nothing = False Then myPROCESSO.Dispose()
        End Try

        Return objTEMPLATE
    End Function

    ''' <summary>
    ''' Reloads the configuration from stuEQUIP.Config and discards any previous client without
    ''' stopping the polling thread. It then starts an asynchronous connect to stuEQUIP.IP on
    ''' PortaCom and polls IsConnected every 50 ms for up to myTIMEOUT seconds. If the wait ends
    ''' without a connection, GetStream throws and the catch returns False. That leaves mySTREAM
    ''' Nothing, so later EnviaRecebePacote calls report the equipment as not connected.
    ''' </summary>
    Private Function Conectar() As Boolean
        Dim datINICIO, datFIM As Date
        Dim timTEMPO As TimeSpan
        Dim ex As Exception
        Conectar = False

        stuMCANETCFG = RetornaConfigEquipamento(stuEQUIP.Config)

        ' Desconectar(True) resets IsConnected and closes the old socket without setting fechar or
        ' joining, which lets the polling thread itself call Conectar.
        If (myCLIENT Is Nothing) = False Then Desconectar(True)

        myCLIENT = New TcpClient()

        Try
            myCLIENT.BeginConnect(stuEQUIP.IP, stuMCANETCFG.PortaCom, AddressOf SocketAccepted, Nothing)

            datINICIO = Now

            'Espera responder ou dar timeout
            While (Me.IsConnected = False)
                Thread.Sleep(50)
                datFIM = Now
                timTEMPO = datFIM.Subtract(datINICIO)

                If timTEMPO.TotalSeconds >= Me.myTIMEOUT Then
                    Exit While
                End If
            End While

            If Me.IsConnected = True Then
                Conectar = True
                ultimo_estado_conectado = True
            End If

            mySTREAM = myCLIENT.GetStream()
            ' Reads and writes time out after 5000 ms; a timed-out read throws an IOException,
            ' which callers of LerBytes catch as a receive error.
            mySTREAM.ReadTimeout = CInt(myTIMEOUT * 1000)
            mySTREAM.WriteTimeout = mySTREAM.ReadTimeout

        Catch ex
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Without arguments it first stops the polling thread (sets fechar and joins it), then closes
    ''' the stream and client, so the thread is no longer reading when the stream closes. The True
    ''' form skips the join and pauses 200 ms after closing, before a reconnect. The polling thread
    ''' only ever uses the True form, because joining itself would never return.
    ''' </summary>
    Private Sub Desconectar(Optional ByVal NaoFinalizarOnline As Boolean = False)
        IsConnected = False

        If NaoFinalizarOnline = False Then
            fechar = True
            If thrONLINE Is Nothing = False Then thrONLINE.Join()
        End If

        ultimo_estado_conectado = False

        If mySTREAM Is Nothing = False Then
            mySTREAM.Close()
            mySTREAM.Dispose()
        End If
        If myCLIENT Is Nothing = False Then
            myCLIENT.Close()
        End If
        mySTREAM = Nothing
        myCLIENT = Nothing

        If NaoFinalizarOnline = False Then
            fechar = True
            thrONLINE = Nothing
        Else
            Thread.Sleep(200)
        End If
    End Sub

    ''' <summary>
    ''' Builds one frame, writes it and, for commands that expect an answer, waits for and validates
    ''' the reply. Frame: 9, 8, 2, 1, code high, code low, command, length high, length low,
    ''' checksum, payload. The checksum is the sum of all other bytes mod 256: command 173 for code
    ''' 1 with no payload sums to 194 and sends 9,8,2,1,0,1,173,0,0,194. Returns the reply payload,
    ''' or a one-byte zero array when there is none, so callers must check Resposta before indexing
    ''' it.
    ''' </summary>
    Private Function EnviaRecebePacote(ByVal Comando As McaNetComandos, ByVal Dados() As Byte, _
                                       ByRef Resposta As stuRESPOSTA_OFFLINE, _
                                       Optional ByRef FalhaBiometria As Boolean = False) As Byte()
        Dim stuREC(9) As Byte
        Dim intBYTE_READ, shtTAM, shtPOS, intCKECK_SUM As Integer
        Dim bytRECEB(0) As Byte
        Dim lstDADOS_ENVIO As New List(Of Byte)
        Dim bolECHO_COMANDO As Boolean = False

        'Seta que não houve erro
        FalhaBiometria = False
        Resposta.ErroComunicacao = False

        'O equipamento não está conectado
        If mySTREAM Is Nothing Then
            Resposta.ErroComunicacao = True
            Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Equipamento não está conectado")
            GoTo Fim
        End If

        'Limpa buffer de entrada
        While Comando <> McaNetComandos.ResponderOnline AndAlso mySTREAM.DataAvailable
            ' Discards stale bytes so the next header read belongs to this command.
            ' ResponderOnline skips this drain because, in online mode, pending bytes are frames
            ' the polling thread has not read yet.
            intBYTE_READ = mySTREAM.ReadByte()
            Thread.Sleep(10)
        End While

        'Cabeçalho dos dados [6 bytes]
        With lstDADOS_ENVIO
            .Add(9)
            .Add(8)
            .Add(2)
            .Add(1)

            'Código do equipamento
            shtTAM = CInt(stuEQUIP.Codigo)
            .Add(CType(Int(shtTAM / 256), Byte))
            .Add(shtTAM Mod 256)

            'Comando a ser executado[1 byte]
            .Add(Comando)

            'Tamanho dos dados [2 bytes]
            If IsNothing(Dados) = True Then
                shtTAM = 0
            Else
                shtTAM = Dados.Length
            End If
            .Add(CType(Int(shtTAM / 256), Byte))
            .Add(shtTAM Mod 256)

            'Dados [n bytes]
            If IsNothing(Dados) = False Then
                .AddRange(Dados)
            End If

            'Checksum dos dados
            For shtPOS = 0 To .Count - 1
                intCKECK_SUM += .Item(shtPOS)
            Next shtPOS
            intCKECK_SUM = intCKECK_SUM Mod 256
            ' The sum covers the nine header bytes and the payload, taken before this insertion,
            ' so index 9 ends up holding the checksum of everything else.
            .Insert(9, CByte(intCKECK_SUM))

        End With

        'Envia dados ao equipamento
        Try
            ' The polling thread writes pooling replies on the same stream, so both sides take
            ' this lock.
            SyncLock objESCRITA
                mySTREAM.Write(lstDADOS_ENVIO.ToArray, 0, lstDADOS_ENVIO.Count)
                mySTREAM.Flush()
            End SyncLock

        Catch ex As Exception
            'O equipamento não está conectado
            Resposta.ErroComunicacao = True
            Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Erro ao enviar dados para o equipamento")
            GoTo Fim
        End Try

        'cai fora se for registro online ou pooling
        If Comando = McaNetComandos.ResponderOnline Or Comando = McaNetComandos.EnviarPooling Then Return bytRECEB

        'Espera até que o equipamento leia e responda
        For intCKECK_SUM = 0 To 599

            ' Polls up to 600 times at 50 ms, about 30 seconds, for the first reply byte before
            ' giving up.
            If mySTREAM.DataAvailable Then Exit For

            Thread.Sleep(50)

        Next intCKECK_SUM

        'recupera cabeçalho da resposta (do comando recebido)
        If mySTREAM.DataAvailable = True Then

            While True
                Try
                    ' Reads one ten-byte header. If its command byte differs from the one sent,
                    ' that frame is skipped once: its payload length is read from bytes 7 and 8,
                    ' that many bytes are discarded, and after 300 ms the next header is read if
                    ' data is waiting. If nothing more arrives, the checks below see the skipped
                    ' header. A second mismatch is not skipped.
                    LerBytes(stuREC, 10)
                Catch ex As Exception
                    'Erro ao receber dados do equipamento
                    Resposta.ErroComunicacao = True
                    Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Erro ao receber cabeçalho de dados do equipamento")
                    GoTo Fim
                End Try

                'se este byte não for igual ao comando enviado "pula" essa parte toda
                If stuREC(6) <> CByte(Comando) And bolECHO_COMANDO = False Then
                    bolECHO_COMANDO = True
                    shtTAM = RetornaTamanhoPacote(stuREC(7), stuREC(8))

                    Try
                        For shtPOS = 1 To shtTAM
                            intBYTE_READ = mySTREAM.ReadByte()
                        Next shtPOS
                    Catch ex As Exception
                        'Erro ao receber dados do equipamento
                        Resposta.ErroComunicacao = True
                        Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Erro ao receber dados restantes do equipamento")
                        GoTo Fim
                    End Try

                    Thread.Sleep(300)

                    'se ainda tiverem outros dados disponíveis volta ao while
                    If mySTREAM.DataAvailable Then
                        Continue While
                    Else
                        'não tem mais, cai fora
                        Exit While
                    End If
                End If
                Exit While
            End While

        Else
            'O equipamento não respondeu ao comando
            Resposta.ErroComunicacao = True
            Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Equipamento não respondeu ao comando")
            GoTo Fim
        End If

        ' Commands 170 and above answer with a data frame: constant bytes with 1 as the fourth, a
        ' matching command byte, a payload of the stated length and a checksum over every byte
        ' except index 9. Lower commands answer with a bare header whose fourth byte is 2 and
        ' whose byte 7 is a McaNetRespostas status.
        If Comando >= 170 Then

            'Os dados recebidos não tem o cabeçalho correto
            If Not (stuREC(0) = 9 And stuREC(1) = 8 And stuREC(2) = 2 And stuREC(3) = 1) Then
                Resposta.ErroComunicacao = True
                Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Erro no cabeçalho de recebimento")
                GoTo Fim
            End If

            'O comando recebido não é o enviado [6 bytes]
            If stuREC(6) <> CByte(Comando) Then
                Resposta.ErroComunicacao = True
                Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Comando recebido não foi o mesmo que o enviado")
                GoTo Fim
            End If

            'Tamanho do restante dos dados enviados pelo equipamento [7, 8 bytes]
            shtTAM = RetornaTamanhoPacote(stuREC(7), stuREC(8))
            ' A zero length gives ReDim to -1, which is an empty array, and LerBytes then reads
            ' nothing.
            ReDim bytRECEB(shtTAM - 1)

            Try
                LerBytes(bytRECEB, shtTAM)
            Catch ex As Exception
                'Erro ao receber dados do equipamento
                Resposta.ErroComunicacao = True
                Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Erro ao receber dados restantes do equipamento")
                GoTo Fim
            End Try

            'CheckSum [resto dos dados]
            intCKECK_SUM = 0
            For shtPOS = 0 To stuREC.Length - 1
                If shtPOS = 9 Then Continue For
                intCKECK_SUM += stuREC(shtPOS)
            Next shtPOS
            For shtPOS = 0 To bytRECEB.Length - 1
                intCKECK_SUM += bytRECEB(shtPOS)
            Next shtPOS
            intCKECK_SUM = intCKECK_SUM Mod 256

            If intCKECK_SUM <> stuREC(9) Then
                'Erro de checksum nos dados recebidos
                Resposta.ErroComunicacao = True
                Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Erro de checksum nos dados recebidos do equipamento")
                GoTo Fim
            End If

        Else
            'Os dados recebidos não tem o cabeçalho correto
            If Not (stuREC(0) = 9 And stuREC(1) = 8 And stuREC(2) = 2 And stuREC(3) = 2) Then
                Resposta.ErroComunicacao = True
                Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Erro no cabeçalho de recebimento")
                GoTo Fim
            End If

            'falha de biometria
            If stuREC(7) = 9 Then
                ' Status 9 flags a rejected template to the caller without marking a communication
                ' error. Status 0 is success, and any other value becomes an error message.
                FalhaBiometria = True
                GoTo Fim
            ElseIf stuREC(7) <> 0 Then
                Resposta.ErroComunicacao = True
                Resposta.MensagemErro = RetornaMSGErro(CType(stuREC(7), McaNetRespostas))
                GoTo Fim
            End If

        End If

' Runs on every path, including errors, so leftover bytes of a malformed or skipped reply are not
' taken as the next reply.
Fim:    'Limpa buffer de entrada
        If mySTREAM Is Nothing = False Then
            While mySTREAM.DataAvailable
                intBYTE_READ = mySTREAM.ReadByte()
                Thread.Sleep(10)
            End While
        End If

        Return bytRECEB
    End Function

    ''' <summary>
    ''' Online-mode loop run on thrONLINE. It connects and sends EnviarPooling to enable online
    ''' data. Then, every 50 ms, it stops when fechar is set, reconnects when there is no client or
    ''' after 60 s without a valid frame, raises MudouEstadoOnline on state changes, starts an
    ''' offline collection after 30 s without a frame and reads one incoming frame. It acts only on
    ''' commands 171, 172 and 175 with a correct header and checksum; anything else is drained.
    ''' </summary>
    Private Sub FazPooling()
        Dim intREAD, intLEN As Integer
        Dim datULT_PACKET, datTEMPO As Date
        Dim timTEMPO As TimeSpan
        Dim bytLEN(9), bytCONT(0) As Byte
        Dim stuRESP As New stuRESPOSTA_OFFLINE
        Dim stuREGCATRACA As McaNetRegistro
        Dim bolLIG_DESL, bolLIG_DESL_ANT, bolCOLETA_OFF As Boolean
        Dim sbDATA As New StringBuilder
        Dim sbTIMER As New StringBuilder

        datTEMPO = Now
        ' bolLIG_DESL starts True and its previous value False, so the first pass raises
        ' MudouEstadoOnline(True) and starts the 30-second timer.
        bolLIG_DESL = True
        bolLIG_DESL_ANT = False
        datULT_PACKET = Nothing

        Conectar()

        'Libera recebimento de dados online
        EnviaRecebePacote(McaNetComandos.EnviarPooling, Nothing, stuRESP)

        While True
            Try

                'Dorme para aliviar a thread
                Thread.Sleep(50)

                'Fechar a thread
                If fechar = True Then
                    Exit While
                End If

                If IsNothing(myCLIENT) = True Then
                    ' myCLIENT becomes Nothing only after a Desconectar, here from the 60-second
                    ' check, so a failed connection is retried about once a minute.
                    Conectar()
                Else
                    timTEMPO = Now.Subtract(datTEMPO)

                    ' Each valid frame refreshes datTEMPO, so this fires after a minute of silence
                    ' and marks the device offline until the next valid frame.
                    If timTEMPO.TotalSeconds > 60 Then
                        'reconecta o client
                        Desconectar(True)
                        datTEMPO = Now
                        bolLIG_DESL = False
                    End If

                End If

                'Gera o evento de mudança online/offline
                If bolLIG_DESL_ANT <> bolLIG_DESL Then
                    bolLIG_DESL_ANT = bolLIG_DESL
                    RaiseEvent MudouEstadoOnline(bolLIG_DESL, stuEQUIP.ID)

                    If bolLIG_DESL = True Then
                        datULT_PACKET = Now
                    End If

                End If

                If mySTREAM Is Nothing = False Then

                    'MCA-SAM-MAN-001955
                    '**
                    ' Provavelmente por causa da limpeza de batidas offline do equipamento, o MCA-Sam 
                    ' 'se perde' e não envia mais os dados online.
                    ' Isso acontecia no lado servidor (Java), então somente manualmente reestabelecendo 
                    ' a conexão que o equipamento voltaria a enviar os eventos.
                    ' Implementar o timer que verifica se o último pacote online não foi recebido há muito tempo,
                    ' realizando um pooling manualmente e coletando os dados através desse pooling.
                    ' O tempo de 30 segundos foi escolhido pois o servidor considera (na realização do pooling) o equipamento como offline,
                    ' caso não haja comunicação com o equipamento entre 1 minuto a 1 minuto torcido, 
                    ' tentando fazer com que o equipamento se reconecte, caso porventura tenha perdido a conexão online com o servidor.
                    ' E também testes mostraram que o equipamento não teve problema nenhum por ser feito um pooling ficticio de 30 em 30 segundos, 
                    ' podendo, nessas condições, ser feito de 10 em 10 segundos por exemplo.
                    bolCOLETA_OFF = False

                    ' datULT_PACKET is Nothing while this timer is off. It is set when the state
                    ' turns online, refreshed by valid frames while running, and reset to Nothing
                    ' after a collection, so at most one collection runs per online period.
                    If datULT_PACKET <> Nothing Then

                        Dim timerDATA As TimeSpan = Now.Subtract(datULT_PACKET)
                        If timerDATA.TotalSeconds > 30 Then

                            bolCOLETA_OFF = True

                        End If

                    End If


                    If bolCOLETA_OFF Then

                        If bolLIG_DESL = True Then

                            RaiseEvent LogComunicacao(stuEQUIP.ID.ToString("00000") & " - " & _
                                                      minhaSESSAO.TraduzPalavra("Inicia coleta offline") & "...")

                            ' Runs on this thread with NaoConectar True, so the polling connection
                            ' is reused and stays open. Online frames that arrive meanwhile are
                            ' consumed or drained by EnviaRecebePacote.
                            stuRESP = RecebeRegistrosOffline(stuEQUIP, True)

                            If stuRESP.ErroComunicacao = True Then
                                RaiseEvent LogComunicacao(stuEQUIP.ID.ToString("00000") & " - " & _
                                                          minhaSESSAO.TraduzPalavra("Houve um erro ao coletar offline") & ": " & _
                                                          stuRESP.MensagemErro)
                            Else

                                RaiseEvent LogComunicacao(stuEQUIP.ID.ToString("00000") & " - " & _
                                                          minhaSESSAO.TraduzPalavra("Coleta offline concluída."))

                                ' RecebeColetaOffEmOn raises ReceberRegistrosOff on its own
                                ' thread, so the loop resumes polling while handlers run.
                                Dim thr As New Thread(AddressOf RecebeColetaOffEmOn)
                                thr.Start()

                            End If

                        End If

                        datULT_PACKET = Nothing

                    End If

                    'Tem dados online disponiveis para leitura
                    If mySTREAM.DataAvailable = True Then

                        '        ********** recebe o pacote de registro online **********

                        '[0 à 5]        Cabeçalho dos dados __________________ 6 bytes
                        '        byte [0][1][2][3] -> Constante __________ 009.008.002.002
                        '        byte [4][5] ______ -> Código do equipamento __ 0 à 64000
                        '[6]            Comando executado _____________________ 1 byte
                        '[7][8]         Tamanho dos dados __________________ 0 à 65535
                        '[9]            CheckSum ___________________________ 1 byte

                        '        ********** dados do registro online **********
                        '[10 à x]       Dados do registro online ________ 49 + senha

                        '        ********** recebe o pacote de registro online **********

                        'recupera os 10 bytes do cabeçalho
                        mySTREAM.Read(bytLEN, 0, 10)

                        'Os dados recebidos não tem o cabeçalho correto
                        If Not (bytLEN(0) = 9 And bytLEN(1) = 8 And bytLEN(2) = 2 And bytLEN(3) = 1) Then GoTo Limpa

                        'recupera o tamanho do pacote online
                        intLEN = RetornaTamanhoPacote(bytLEN(7), bytLEN(8))
                        ' A zero length gives an empty bytCONT, and the checksum then covers the
                        ' header alone.
                        ReDim bytCONT(intLEN - 1)

                        'recupera o resto do pacote online
                        If intLEN > 0 Then
                            Try
                                LerBytes(bytCONT, intLEN)
                            Catch
                                GoTo Limpa
                            End Try
                        End If

                        'CheckSum dos dados [resto dos dados]
                        intREAD = 0
                        ' Same checksum rule as EnviaRecebePacote: the header bytes except index
                        ' 9, plus the payload, mod 256.
                        For intLEN = 0 To bytLEN.Length - 1
                            If intLEN = 9 Then Continue For
                            intREAD += bytLEN(intLEN)
                        Next intLEN
                        For intLEN = 0 To bytCONT.Length - 1
                            intREAD += bytCONT(intLEN)
                        Next intLEN
                        intREAD = intREAD Mod 256

                        'Erro de checksum nos dados recebidos
                        If intREAD <> bytLEN(9) Then GoTo Limpa
                        ' Only RegistroOnline (171), GiroCatraca (172) and RecebeuPooling (175)
                        ' are handled; other valid frames are dropped.
                        If bytLEN(6) <> 171 And bytLEN(6) <> 172 And bytLEN(6) <> 175 Then GoTo Limpa

                        ' Every accepted frame refreshes the 60-second reconnect timer and the
                        ' online flag; the 30-second timer is refreshed only while it is running.
                        If datULT_PACKET <> Nothing Then
                            datULT_PACKET = Now
                        End If


                        datTEMPO = Now
                        bolLIG_DESL = True

                        ' ******************** MONTA OBJETO COM DADOS DO ACESSO ********************
                        If bytLEN(6) = 171 Then 'online

                            stuREGCATRACA = Nothing
                            stuREGCATRACA.EquipamentoID = stuEQUIP.ID
                            sbDATA.Length = 0

                            intLEN = 0
                            ' The identifier is ASCII up to a zero byte. A payload starting 49,
                            ' 50, 51, 0 gives "123" and leaves intLEN at 4 after the terminator,
                            ' so the eight fixed bytes must fit in positions 4 to 11.
                            Do While intLEN < bytCONT.Length AndAlso bytCONT(intLEN) <> 0
                                sbDATA.Append(Chr(bytCONT(intLEN)))
                                intLEN += 1
                            Loop
                            intLEN += 1

                            'data/hora [6 bytes], sentido [1 byte] e periférico [1 byte]
                            If intLEN + 8 > bytCONT.Length Then GoTo Limpa

                            stuREGCATRACA.NIdentificador = sbDATA.ToString

                            ' The local receipt time stays in place when the device's fields
                            ' cannot be turned into a date.
                            stuREGCATRACA.DataHora = Now

                            Try
                                sbTIMER.Length = 0
                                sbTIMER.Append(bytCONT(intLEN))
                                sbTIMER.Append("/"c)
                                intLEN += 1
                                sbTIMER.Append(bytCONT(intLEN))
                                sbTIMER.Append("/"c)
                                intLEN += 1
                                sbTIMER.Append(2000 + bytCONT(intLEN))
                                sbTIMER.Append(" "c)
                                intLEN += 1
                                sbTIMER.Append(bytCONT(intLEN))
                                sbTIMER.Append(":"c)
                                intLEN += 1
                                sbTIMER.Append(bytCONT(intLEN))
                                sbTIMER.Append(":"c)
                                intLEN += 1
                                sbTIMER.Append(bytCONT(intLEN))
                                intLEN += 1

                                ' The text reads day/month/year hour:minute:second and is
                                ' converted to Date under the current culture's rules. A failed
                                ' conversion keeps the receipt time.
                                stuREGCATRACA.DataHora = sbTIMER.ToString
                            Catch

                            End Try

                            ' A direction byte of 1 means exit; the next byte is the peripheral,
                            ' in McaNetTipoPeriferico numbering.
                            stuREGCATRACA.EhSaida = bytCONT(intLEN) = 1
                            intLEN += 1
                            stuREGCATRACA.Periferico = CType(bytCONT(intLEN), McaNetTipoPeriferico)

                            ' ******************** FIM DA MONTAGEM DO OBJETO COM DADOS DO ACESSO ********************

                            Dim thrONLINE_CATRACA As New Thread(AddressOf GeraRegistroOnline)
                            ' Handlers run on their own thread, so a slow handler does not hold up
                            ' reading the stream.
                            thrONLINE_CATRACA.Start(stuREGCATRACA)

                        ElseIf bytLEN(6) = 175 Then 'pooling

                            ' A pooling request from the device is answered with EnviarPooling,
                            ' which returns right after writing.
                            EnviaRecebePacote(McaNetComandos.EnviarPooling, Nothing, stuRESP)

                        Else 'giro catraca

                            If bytCONT.Length = 0 Then GoTo Limpa

                            Dim thrGIRO_CATRACA As New Thread(AddressOf GeraGiroCatraca)
                            ' The first payload byte is boxed and passed to GeraGiroCatraca, which
                            ' treats 1 as an exit.
                            thrGIRO_CATRACA.Start(bytCONT(0))

                        End If

                    End If

' Discards whatever remains, including the start of any following frame that is already buffered.
Limpa:              'Limpa buffer de entrada
                    While mySTREAM.DataAvailable
                        intREAD = mySTREAM.ReadByte()
                        Thread.Sleep(10)
                    End While

                End If

            Catch ex As Exception
                ' The current pass is abandoned but the loop continues; only fechar ends it.
                RaiseEvent GerouException(ex)
            End Try

            'Fechar a thread
            If fechar = True Then
                Exit While
            End If

        End While

    End Sub

    ''' <summary>
    ''' Swaps in a fresh list before raising the event, so records from a later collection go to the
    ''' new list. It clears the old list once every handler has returned.
    ''' </summary>
    Private Sub RecebeColetaOffEmOn()
        Dim lstCOLETA As List(Of stuDADOSOFFLINE) = Me.lstDADOS_OFF
        lstDADOS_OFF = New List(Of stuDADOSOFFLINE)
        RaiseEvent ReceberRegistrosOff(lstCOLETA)
        lstCOLETA.Clear()
    End Sub
    ''' <summary>
    ''' Translated text for status codes 1 to 11; OK and unknown values give an empty string.
    ''' </summary>
    Private Function RetornaMSGErro(ByVal erro As McaNetRespostas) As String
        If erro = McaNetRespostas.FalhaChecagemConstante Then
            Return minhaSESSAO.TraduzPalavra("Equipamento retornou") & " " & minhaSESSAO.TraduzPalavra("erro na checagem de constante")
        ElseIf erro = McaNetRespostas.FalhaLeituraCabecalho Then
            Return minhaSESSAO.TraduzPalavra("Equipamento retornou") & " " & minhaSESSAO.TraduzPalavra("falha na leitura do cabeçalho")
        ElseIf erro = McaNetRespostas.QuebraComunicacao Then
            Return minhaSESSAO.TraduzPalavra("Equipamento retornou") & " " & minhaSESSAO.TraduzPalavra("quebra na comunicação")
        ElseIf erro = McaNetRespostas.TamanhoRecebidoDiferente Then
            Return minhaSESSAO.TraduzPalavra("Equipamento retornou") & " " & minhaSESSAO.TraduzPalavra("tamanho diferente do enviado")
        ElseIf erro = McaNetRespostas.ComandoInvalido Then
            Return minhaSESSAO.TraduzPalavra("Equipamento retornou") & " " & minhaSESSAO.TraduzPalavra("comando inválido")
        ElseIf erro = McaNetRespostas.ErroDeCheckSum Then
            Return minhaSESSAO.TraduzPalavra("Equipamento retornou") & " " & minhaSESSAO.TraduzPalavra("erro de checksum")
        ElseIf erro = McaNetRespostas.NumeroErrado Then
            Return minhaSESSAO.TraduzPalavra("Equipamento retornou") & " " & minhaSESSAO.TraduzPalavra("número do equipamento inválido")
        ElseIf erro = McaNetRespostas.BiometriaDesativada Then
            Return minhaSESSAO.TraduzPalavra("Biometria") & " " & minhaSESSAO.TraduzPalavra("desativada").ToLower
        ElseIf erro = McaNetRespostas.ErroBiometria Then
            Return minhaSESSAO.TraduzPalavra("Houve um erro ao processar a biometria") & ". " & minhaSESSAO.TraduzPalavra("Verifique se a biometria informada já está cadastrada no equipamento") & "."
        ElseIf erro = McaNetRespostas.ArquivoInvalido Then
            Return minhaSESSAO.TraduzPalavra("O arquivo enviado é inválido")
        ElseIf erro = McaNetRespostas.TamRegExcedido Then
            Return minhaSESSAO.TraduzPalavra("O limite de registros foi excedido")
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Thread entry point; the record arrives boxed as Object because Thread.Start passes a single
    ''' parameter of that type.
    ''' </summary>
    Private Sub GeraRegistroOnline(ByVal obj As Object)
        Dim reg As McaNetRegistro = obj
        RaiseEvent RegistroOnline(reg)
    End Sub
    ''' <summary>
    ''' A byte value of 1 is reported as an exit.
    ''' </summary>
    Private Sub GeraGiroCatraca(ByVal obj As Object)
        Dim bytDADO As Byte = obj
        RaiseEvent SensorGiroCatraca(stuEQUIP.ID, bytDADO = 1)
    End Sub

    ''' <summary>
    ''' Connect callback, run on a pool thread. It exits when the client has been discarded in the
    ''' meantime. EndConnect throws on a refused or failed connect; that is swallowed and leaves
    ''' IsConnected False, so Conectar times out.
    ''' </summary>
    Private Sub SocketAccepted(ByVal ar As IAsyncResult)
        If myCLIENT Is Nothing Then Exit Sub

        If ar.IsCompleted Then
            Try
                myCLIENT.EndConnect(ar)
                IsConnected = True

            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' The record count comes as four bytes, high first: 0, 0, 1, 44 is 300. qtd stays 0 when the
    ''' exchange fails.
    ''' </summary>
    Private Function RecebeQuantidadeRegistrosOffline(ByRef qtd As Integer) As stuRESPOSTA_OFFLINE
        Dim bytDADOS() As Byte
        Dim stuRESP As New stuRESPOSTA_OFFLINE

        qtd = 0

        bytDADOS = EnviaRecebePacote(McaNetComandos.ReceberQuantidadeRegs, Nothing, stuRESP)
        If stuRESP.ErroComunicacao = True Then Return stuRESP

        qtd = BytesToInt(bytDADOS(0), bytDADOS(1), bytDADOS(2), bytDADOS(3))

        Return stuRESP
    End Function

    ''' <summary>
    ''' Receives one packet of stored records into the punch file and the offline list. The payload
    ''' is the record count, then each record as in an online frame (171): the identifier as ASCII
    ''' text ended by a zero byte, day, month, year minus 2000, hour, minute, second, direction (1 =
    ''' exit) and peripheral.
    ''' </summary>
    Private Function RecebePacoteRegistros(ByVal arqBATIDAS As ArquivoDeBatidas) As stuRESPOSTA_OFFLINE
        Dim bytDADOS() As Byte
        Dim intPOS, intREG As Integer
        Dim stuREG As stuDADOSOFFLINE
        Dim sbMATRICULA As New StringBuilder
        Dim stuRESP As New stuRESPOSTA_OFFLINE

        bytDADOS = EnviaRecebePacote(McaNetComandos.ReceberPacoteRegs, Nothing, stuRESP)
        If stuRESP.ErroComunicacao = True Then Return stuRESP

        ' Byte 0 is the record count, so records start at position 1. Each record takes its
        ' identifier length, one terminator and eight fixed bytes, so an identifier "77" uses 11
        ' bytes and the next record begins 11 bytes later.
        intPOS = 1
        For intREG = 1 To bytDADOS(0)
            sbMATRICULA.Length = 0
            Do While bytDADOS(intPOS) <> 0
                sbMATRICULA.Append(Chr(bytDADOS(intPOS)))
                intPOS += 1
            Loop
            intPOS += 1

            stuREG = New stuDADOSOFFLINE
            stuREG.Matricula = sbMATRICULA.ToString
            ' The fixed bytes arrive as day, month, years since 2000; the Date constructor takes
            ' them as year, month, day. A byte pattern that is not a valid date throws, and
            ' RecebeRegistrosOffline turns that into its generic error.
            stuREG.Data = New Date(2000 + bytDADOS(intPOS + 2), bytDADOS(intPOS + 1), bytDADOS(intPOS))
            ' TimeSpan text has the form hh:mm:ss, so 8, 5, 0 becomes "08:05:00".
            stuREG.Hora = New TimeSpan(bytDADOS(intPOS + 3), bytDADOS(intPOS + 4), bytDADOS(intPOS + 5)).ToString
            stuREG.TipoRegistro = If(bytDADOS(intPOS + 6) = 1, TiposRegistroAcesso.Saida, TiposRegistroAcesso.Entrada)
            ' McaNetTipoPeriferico numbers Teclado to Biometria from 0, TiposPerifericos from 1.
            stuREG.TipoPeriferico = CType(bytDADOS(intPOS + 7) + 1, TiposPerifericos)
            stuREG.EquipamentoID = stuEQUIP.ID
            stuREG.EquipamentoCodigo = stuEQUIP.Codigo
            stuREG.Confirmado = True
            intPOS += 8

            ' Writes into the punch file held in memory, which RecebeRegistrosOffline saves at the
            ' end, and also appends to lstDADOS_OFF for later retrieval.
            arqBATIDAS.InsereRegistro(stuREG.Matricula, stuREG.Data, stuREG.Hora, stuREG.TipoRegistro = TiposRegistroAcesso.Saida,
                                      stuREG.EquipamentoID, 0, False, False, True, stuREG.TipoPeriferico)
            lstDADOS_OFF.Add(stuREG)
        Next intREG

        Return stuRESP
    End Function

    ''' <summary>
    ''' Big-endian: 1 and 44 give 300.
    ''' </summary>
    Private Function RetornaTamanhoPacote(ByVal Byte1 As Byte, ByVal Byte0 As Byte) As Integer
        Return CInt(Byte1) * 256 + CInt(Byte0)
    End Function
    ''' <summary>
    ''' NetworkStream.Read may return fewer bytes than asked for, so this loops until the count is
    ''' filled. A return of 0 means the peer closed the connection. A read timeout makes Read throw
    ''' an IOException by itself.
    ''' </summary>
    Private Sub LerBytes(ByVal Buffer() As Byte, ByVal Quantidade As Integer)
        Dim intLIDOS, intATUAL As Integer

        While intLIDOS < Quantidade
            intATUAL = mySTREAM.Read(Buffer, intLIDOS, Quantidade - intLIDOS)
            If intATUAL <= 0 Then Throw New IOException("Conexão encerrada pelo equipamento")
            intLIDOS += intATUAL
        End While
    End Sub

    ''' <summary>
    ''' Big-endian: 0, 0, 48, 57 gives 12345. A first byte of 128 or more overflows Integer, which
    ''' raises OverflowException under VB's default checked arithmetic.
    ''' </summary>
    Private Function BytesToInt(ByVal Byte3 As Byte, ByVal Byte2 As Byte, ByVal Byte1 As Byte, ByVal Byte0 As Byte) As Integer
        Dim intRET As Integer

        intRET = Byte3 * 16777216
        intRET += Byte2 * 65536
        intRET += Byte1 * 256
        intRET += Byte0

        Return intRET
    End Function
    ''' <summary>
    ''' Inverse of BytesToInt for non-negative values: 12345 gives 0, 0, 48, 57. A negative number
    ''' yields negative remainders, which cannot be stored in a Byte.
    ''' </summary>
    Private Sub IntToBytes(ByVal Numero As Integer, ByRef Byte3 As Byte, ByRef Byte2 As Byte, ByRef Byte1 As Byte, ByRef Byte0 As Byte)
        Byte3 = CInt((Numero \ 16777216) Mod 256)
        Byte2 = CInt((Numero \ 65536) Mod 256)
        Byte1 = CInt((Numero \ 256) Mod 256)
        Byte0 = CInt(Numero Mod 256)
    End Sub

    ''' <summary>
    ''' Big-endian: 1 and 144 give 400. The product is an Integer assigned to a Short, so a first
    ''' byte of 128 or more overflows.
    ''' </summary>
    Private Function BytesToShort(ByVal Byte1 As Byte, ByVal Byte0 As Byte) As Short
        Dim shtRET As Short

        shtRET = Byte1 * 256
        shtRET += Byte0

        Return shtRET
    End Function
    ''' <summary>
    ''' 400 gives 1 and 144; negative values fail the same way as in IntToBytes.
    ''' </summary>
    Private Sub ShortToBytes(ByVal Numero As Short, ByRef Byte1 As Byte, ByRef Byte0 As Byte)
        Byte1 = CInt((Numero \ 256) Mod 256)
        Byte0 = CInt(Numero Mod 256)
    End Sub

    ''' <summary>
    ''' Expands schedule items into one row per flagged weekday. Schedules are numbered
    ''' consecutively from 0 in horario_id order; that number is what the device stores and what
    ''' people rows refer to. Items whose start or end is missing or not a date are skipped, and a
    ''' schedule whose items are all skipped gets no number.
    ''' </summary>
    Private Function RetornaDtHorarios() As DataTable
        Dim dtHOR As DataTable
        Dim bytDIA_SEM, bytHORA_INI, bytMIN_INI, bytHORA_FIM, bytMIN_FIM As Byte
        Dim shtNUM As Short
        Dim intHOR_ID As Integer
        Dim objCONS As New Consultas(minhaSESSAO)
        Dim dtHORARIOS As New DataTable

        dtHORARIOS.Columns.Add("horario_id", GetType(Integer))
        dtHORARIOS.Columns.Add("numero", GetType(Short))
        dtHORARIOS.Columns.Add("dia_semana", GetType(Byte))
        dtHORARIOS.Columns.Add("hora_ini", GetType(Byte))
        dtHORARIOS.Columns.Add("min_ini", GetType(Byte))
        dtHORARIOS.Columns.Add("hora_fim", GetType(Byte))
        dtHORARIOS.Columns.Add("min_fim", GetType(Byte))

        shtNUM = -1
        intHOR_ID = 0

        dtHOR = objCONS.RetornaTabela("select horario_id, inicio, fim, dom, seg, ter, qua, qui, sex, sab, fer from horarios_itens order by horario_id")
        Try
            For Each drHOR As DataRow In dtHOR.Rows

                If drHOR("inicio") Is DBNull.Value OrElse IsDate(drHOR("inicio")) = False OrElse _
                    drHOR("fim") Is DBNull.Value OrElse IsDate(drHOR("fim")) = False Then
                    Continue For
                End If

                If intHOR_ID <> CInt(drHOR("horario_id")) Then
                    shtNUM += 1
                    intHOR_ID = CInt(drHOR("horario_id"))
                End If

                ' Hours come from characters 0 and 1 and minutes from characters 3 and 4 of the
                ' value's text, so "08:30" gives 8 and 30.
                bytHORA_INI = drHOR("inicio").ToString.Substring(0, 2)
                bytMIN_INI = drHOR("inicio").ToString.Substring(3, 2)
                bytHORA_FIM = drHOR("fim").ToString.Substring(0, 2)
                bytMIN_FIM = drHOR("fim").ToString.Substring(3, 2)

                ' Weekday bytes run from dom as 0 through sab as 6, with fer as 7. For example, an
                ' item flagged seg and qua from 08:00 to 12:00 adds two rows, with weekdays 1 and
                ' 3.
                If CBool(drHOR("dom")) = True Then
                    dtHORARIOS.Rows.Add(drHOR("horario_id"), shtNUM, CByte(0), bytHORA_INI, bytMIN_INI, bytHORA_FIM, bytMIN_FIM)
                End If

                If CBool(drHOR("seg")) = True Then
                    dtHORARIOS.Rows.Add(drHOR("horario_id"), shtNUM, CByte(1), bytHORA_INI, bytMIN_INI, bytHORA_FIM, bytMIN_FIM)
                End If

                If CBool(drHOR("ter")) = True Then
                    dtHORARIOS.Rows.Add(drHOR("horario_id"), shtNUM, CByte(2), bytHORA_INI, bytMIN_INI, bytHORA_FIM, bytMIN_FIM)
                End If

                If CBool(drHOR("qua")) = True Then
                    dtHORARIOS.Rows.Add(drHOR("horario_id"), shtNUM, CByte(3), bytHORA_INI, bytMIN_INI, bytHORA_FIM, bytMIN_FIM)
                End If

                If CBool(drHOR("qui")) = True Then
                    dtHORARIOS.Rows.Add(drHOR("horario_id"), shtNUM, CByte(4), bytHORA_INI, bytMIN_INI, bytHORA_FIM, bytMIN_FIM)
                End If

                If CBool(drHOR("sex")) = True Then
                    dtHORARIOS.Rows.Add(drHOR("horario_id"), shtNUM, CByte(5), bytHORA_INI, bytMIN_INI, bytHORA_FIM, bytMIN_FIM)
                End If

                If CBool(drHOR("sab")) = True Then
                    dtHORARIOS.Rows.Add(drHOR("horario_id"), shtNUM, CByte(6), bytHORA_INI, bytMIN_INI, bytHORA_FIM, bytMIN_FIM)
                End If

                If CBool(drHOR("fer")) = True Then
                    dtHORARIOS.Rows.Add(drHOR("horario_id"), shtNUM, CByte(7), bytHORA_INI, bytMIN_INI, bytHORA_FIM, bytMIN_FIM)
                End If

            Next drHOR
        Finally
            If Not dtHOR Is Nothing Then dtHOR.Dispose()
        End Try

        Return dtHORARIOS
    End Function
    ''' <summary>
    ''' Builds the people table sent by EnviarPessoasHorarios. Each row has the identifier padded to
    ''' 20 digits, the name without accents, the device schedule number, the no-biometry flag and a
    ''' type byte that is 1 when classificacao_id is 1. Each person's schedule number is resolved
    ''' through DtHorarios. Afterwards, every special number not already present is added with 999.
    ''' </summary>
    Private Function RetornaDtPessoas(ByRef DtHorarios As DataTable, ByVal EquipamentoID As Integer, _
                                      ByVal SomenteSemDigital As Boolean, ByVal IgnorarBloqueados As Boolean) As DataTable
        Dim dtNIV_PES, dtPES, dtNUM_ESP As DataTable
        Dim sbConsulta As StringBuilder
        Dim intNIV As Integer
        Dim shtHOR As Short
        Dim objCONS As New Consultas(minhaSESSAO)
        Dim dtRETORNO As New DataTable


        dtRETORNO.Columns.Add("matricula", GetType(String))
        dtRETORNO.Columns.Add("nome", GetType(String))
        dtRETORNO.Columns.Add("horario", GetType(Short))
        dtRETORNO.Columns.Add("sem_digital", GetType(Byte))
        dtRETORNO.Columns.Add("tipo_pessoa", GetType(Byte))

        dtNIV_PES = objCONS.RetornaTabela("select nivel_id, horario_id from niveis_itens where equipamento_id = " & _
                        EquipamentoID.ToString())


        sbConsulta = New StringBuilder
        sbConsulta.Append("select id, n_identificador, nome, horario_id, estado, sem_digital, classificacao_id ")
        sbConsulta.Append("from pessoas where n_identificador is not null and estado <> ")
        sbConsulta.Append(CByte(TipoEstadoPessoa.Desligado).ToString())

        If SomenteSemDigital = True Then
            sbConsulta.Append(" and sem_digital = ")
            sbConsulta.Append(objCONS.BooleanSQL(True))
        End If

        If IgnorarBloqueados = True Then
            sbConsulta.Append(" and estado <> ")
            sbConsulta.Append(CByte(TipoEstadoPessoa.Bloqueado).ToString())
        End If

        ' Orders identifiers numerically, so "10" follows "2".
        sbConsulta.Append(" order by cast(n_identificador as bigint)")

        dtPES = objCONS.RetornaTabela(sbConsulta.ToString)
        Try
            For Each drPES As DataRow In dtPES.Rows
                Select Case CByte(drPES("estado"))
                    Case CByte(TipoEstadoPessoa.Ativo)
                        ' An active person with horario_id 1 takes the schedule of the access
                        ' level found for this equipment; any other horario_id is looked up
                        ' directly. Either lookup falls back to 998 when the schedule has no
                        ' numbered row.
                        If CInt(drPES("horario_id")) = 1 Then 'normal
                            intNIV = modPUBLICO.RetornaNivelIDPorPessoaEquipamento(CInt(drPES("id")), EquipamentoID, minhaSESSAO)
                            dtNIV_PES.DefaultView.RowFilter = "nivel_id = " & intNIV.ToString
                            If dtNIV_PES.DefaultView.Count = 0 Then
                                'pessoa nao tem nivel, entao coloca horario de emergencia (998)
                                shtHOR = 998
                            ElseIf CInt(dtNIV_PES.DefaultView(0)("horario_id")) = 1 Then
                                'cadastro de crachá (999)
                                shtHOR = 999
                            Else
                                ' This RowFilter stays on the caller's DefaultView;
                                ' EnviarPessoasHorarios reads dtHOR.Rows, which the filter does
                                ' not affect.
                                DtHorarios.DefaultView.RowFilter = "horario_id = " & dtNIV_PES.DefaultView(0)("horario_id").ToString
                                If DtHorarios.DefaultView.Count > 0 Then
                                    shtHOR = CShort(DtHorarios.DefaultView(0)("numero"))
                                Else
                                    shtHOR = 998
                                End If
                            End If
                        Else
                            DtHorarios.DefaultView.RowFilter = "horario_id = " & drPES("horario_id").ToString
                            If DtHorarios.DefaultView.Count > 0 Then
                                shtHOR = CShort(DtHorarios.DefaultView(0)("numero"))
                            Else
                                shtHOR = 998
                            End If
                        End If
                    Case CByte(TipoEstadoPessoa.Livre)
                        shtHOR = 999
                    Case CByte(TipoEstadoPessoa.Bloqueado)
                        shtHOR = 998
                    Case CByte(TipoEstadoPessoa.Desligado)
                        shtHOR = 998
                End Select

                ' With IgnorarBloqueados, every row resolved to 998 is dropped. That includes
                ' active people with no level or schedule row, not only blocked ones.
                If shtHOR <> 998 OrElse IgnorarBloqueados = False Then

                    dtRETORNO.Rows.Add(drPES("n_identificador").ToString.PadLeft(20, "0"), _
                                       modPUBLICO.Tira_Acentos(drPES("nome").ToString), _
                                       shtHOR, _
                                       If(CBool(drPES("sem_digital")) = True, 1, 0), _
                                       If(CInt(drPES("classificacao_id")) = 1, 1, 0))

                End If

            Next drPES

        Finally
            If Not dtPES Is Nothing Then dtPES.Dispose()
        End Try

        ' A special number already present as a person keeps that row. Others are added with the
        ' number as both identifier and name, and schedule 999.
        dtNUM_ESP = objCONS.RetornaTabela("select numero from numeros_especiais")
        Try
            For Each drPES As DataRow In dtNUM_ESP.Rows

                ' The filter compares padded text, so a special number matches only when its
                ' 20-character padding equals a person row's identifier.
                dtRETORNO.DefaultView.RowFilter = "matricula = '" & _
                                                 drPES("numero").ToString.PadLeft(20, "0") & "'"

                If dtRETORNO.DefaultView.Count = 0 Then
                    dtRETORNO.Rows.Add(drPES("numero").ToString.PadLeft(20, "0"), _
                                       drPES("numero").ToString.PadLeft(20, "0"), _
                                       999S, 0, 0)
                End If

            Next drPES
        Finally
            If Not dtNUM_ESP Is Nothing Then dtNUM_ESP.Dispose()
        End Try

        Return dtRETORNO
    End Function

End Class
