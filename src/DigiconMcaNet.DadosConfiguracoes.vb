' Converts the device settings held here into the firmware configuration object that is sent to
' the equipment. The constructor first fills fixed-size default collections: 22 readers in a set
' order by type, four digital inputs, eleven default output states and four standard messages. The
' conversion code later reads these by position, so their order and counts must stay in step with
' it. ToConfigFirmware copies scalar settings and then calls the Retornar builders;
' RetornarLeitoras uses RetornarPersonTypeDirEspecifico and RetornarAtuadorDeLeitora, which goes
' through RetornarAtuador and RetornarAcionamento. Reader actions are encoded as
' semicolon-separated strings of single-digit flags.
Imports System.Text

Partial Public Class DigiconMcaNet
    Implements IEquipamentoOffline

    Partial Public Class DadosConfiguracoes
        ''' <summary>
        ''' When True, UseDisplay is sent as 0 both for the device and for each active reader;
        ''' otherwise it is sent as 1.
        ''' </summary>
        Public Property EquipamentoNaoUsaDisplay As Boolean

        Public ReadOnly Property Leitoras As IEnumerable(Of LeitoraDigicon)
            Get
                Return _leitoras
            End Get
        End Property

        Public Property VeraoInicio As DateTime
        Public Property VeraoFim As DateTime

        ''' <summary>
        ''' The constructor fills this with 11 False entries, in the groups 0-1, 2 and 3-10.
        ''' RetornarSaidasDigitaisEstadoPadrao turns it into 1/0 flags and pads it with zeros to 13
        ''' entries, so any replacement array of up to 13 entries still yields 13 fields.
        ''' </summary>
        Public Property AcionamentosPadraoNormalmenteFechado As Boolean()

        Public ReadOnly Property EntradasDigitais As IEnumerable(Of EntradaDigital)
            Get
                Return _entradasDigitais
            End Get
        End Property

        Public Property FuncaoDigitacaoTeclado As Integer
        Public Property FuncaoCadastroBiometria As Integer

        ' Tipo de criptografia usado nos números de barras
        Public Property BarrasTipoCriptografia As TipoCriptografia

        ' Chave de criptografia dos números de barras
        Public Property BarrasChaveCriptografia As String

        ' Sub Tipo de criptografia dos números de barras
        Public Property BarrasSubTipoCriptografia As Integer

        Public Property RfidTipo As TipoLeitoraProximidade
        Public Property TipoRfidComplemento As TipoComplementoRfid

        ' Tipo do equipamento
        Public Property TipoDoEquipamento As TipoEquipamento

        ' Desabilitar security level (0) e trabalhar como catraca (1)
        Public Property EhCatraca As Boolean

        ' Nível de conferência biométrica
        Public Property NivelConferenciaBiometrica As Byte

        ' Quantidade máxima de impressões digitais
        Public Property QuantidadeMaximaDeBiometrias As QuantidadeMaximaBiometrias

        ' Tipo de lista de acesso
        Public Property TipoListaAcesso As TipoLista

        ' Enviar informações de cadastro de biometria online
        Public Property CadastrarBiometriasOnline As Boolean

        ' Exigir cartão master para cadastrar
        Public Property CadastrarBiometriasExigeCartaoMestre As Boolean

        ' Última vez que foram enviadas as configurações
        Public Property UltimaConexao As DateTime

        ''' <summary>
        ''' Starts empty and gets its four entries from CriarMensagensPadrao in the constructor;
        ''' callers see it read-only through MensagensPadroes.
        ''' </summary>
        Private Property _mensagensPadroes As List(Of MensagensPadroes) = New List(Of MensagensPadroes)

        ''' <summary>
        ''' Any value other than Somente11 makes each biometric reader send ReaderValidate = 1;
        ''' Somente11 sends 0.
        ''' </summary>
        Public Property VerificacaoBiometrica As TipoVerificacaoBiometrica

        ' Mensagens que o equipamento pode mandar para o servidor
        Public ReadOnly Property MensagensPadroes As IEnumerable(Of MensagensPadroes)
            Get
                Return _mensagensPadroes
            End Get
        End Property

        ''' <summary>
        ''' Each Criar method appends to its collection, so they run once here. A second call would
        ''' append duplicates and shift the positions that the conversion methods index into.
        ''' </summary>
        Public Sub New()
            CriarLeitoras()
            CriarEntradasDigitais()
            CriarEstadosPadroesAcionamentos()
            CriarMensagensPadrao()
        End Sub

        ''' <summary>
        ''' True when any reader of this type in the list is not deactivated.
        ''' </summary>
        Public Function TemLeitoraHabilitada(tipo As LeitoraDigicon.TipoLeitora) As Boolean
            ' ToConfigFirmware uses this to decide which fields to fill, and RetornarLeitoras uses
            ' it to set BioAssociated on non-biometric readers. An empty reader list gives False.
            Return Leitoras.Any(Function(leitora) leitora.Tipo = tipo AndAlso leitora.Sentido <> LeitoraDigicon.SentidoLeitora.Desativado)
        End Function

        ''' <summary>
        ''' The position in _leitoras is the reader slot: zero-based indices 0-2 are Mifare, 3-5
        ''' Rfid, 6-8 Barras, 9-11 Biometria, 12 Teclado, 13-15 BiometriaHandkey and 16-21 MRA. That
        ''' is 22 in all, the count RetornarLeitoras walks.
        ''' </summary>
        Private Sub CriarLeitoras()
            ' Leitora 1, 2 e 3 - Mifare
            For i As Integer = 1 To 3
                _leitoras.Add(New LeitoraDigicon(LeitoraDigicon.TipoLeitora.Mifare))
            Next

            ' Leitora 4,5 e 6 - RFID
            For i As Integer = 4 To 6
                _leitoras.Add(New LeitoraDigicon(LeitoraDigicon.TipoLeitora.Rfid))
            Next

            ' Leitora 7, 8 e 9 - Barras
            For i As Integer = 7 To 9
                _leitoras.Add(New LeitoraDigicon(LeitoraDigicon.TipoLeitora.Barras))
            Next

            ' Leitora 10, 11 e 12 - Biometria
            For i As Integer = 10 To 12
                _leitoras.Add(New LeitoraDigicon(LeitoraDigicon.TipoLeitora.Biometria))
            Next

            ' Leitora 13 - Teclado
            For i As Integer = 13 To 13
                _leitoras.Add(New LeitoraDigicon(LeitoraDigicon.TipoLeitora.Teclado))
            Next

            ' Leitora 14, 15 e 16 - Biometria Handkey
            For i As Integer = 14 To 16
                _leitoras.Add(New LeitoraDigicon(LeitoraDigicon.TipoLeitora.BiometriaHandkey))
            Next

            ' Leitora 17 a 22 - MRA
            For i As Integer = 17 To 22
                _leitoras.Add(New LeitoraDigicon(LeitoraDigicon.TipoLeitora.MRA))
            Next
        End Sub

        ''' <summary>
        ''' Four inputs. RetornarEntradasDigitais emits one Actuate per input in this order and uses
        ''' the input's 1-based position as its EnterDependence value.
        ''' </summary>
        Private Sub CriarEntradasDigitais()
            For i As Integer = 1 To 4
                _entradasDigitais.Add(New EntradaDigital())
            Next
        End Sub

        ''' <summary>
        ''' Builds 11 entries in three groups (2 + 1 + 8), all False, so every default output state
        ''' is sent as 0.
        ''' </summary>
        Private Sub CriarEstadosPadroesAcionamentos()
            Dim acionamentos As List(Of Boolean) = New List(Of Boolean)()

            For i As Integer = 0 To 1
                ' Acionamentos das catracas e urna
                acionamentos.Add(False)
            Next

            For i As Integer = 2 To 2
                ' Acionamento da urna
                acionamentos.Add(False)
            Next

            For i As Integer = 3 To 10
                ' Acionamentos das saídas digitais 
                acionamentos.Add(False)
            Next

            AcionamentosPadraoNormalmenteFechado = acionamentos.ToArray()
        End Sub

        ''' <summary>
        ''' Four entries, each created with MensagensPadroes' own defaults.
        ''' </summary>
        Private Sub CriarMensagensPadrao()
            For i As Integer = 1 To 4
                _mensagensPadroes.Add(New MensagensPadroes())
            Next
        End Sub

        ''' <summary>
        ''' Fills a new ConfigFirmware in a fixed order: network and server fields, summer time,
        ''' fixed buffer and timing values, display, reader-type-specific fields, then the
        ''' collections built by the Retornar methods. Fields not assigned here keep whatever the
        ''' ConfigFirmware constructor gives them.
        ''' </summary>
        Friend Function ToConfigFirmware() As DigiconFrameworkServer.Objects.CommandObjects.ConfigFirmware
            Dim configuracao = New DigiconFrameworkServer.Objects.CommandObjects.ConfigFirmware()

            ' Número do equipamento
            configuracao.NewDeviceID = NumeroEquipamento

            ' Endereço IP
            If UsaDhcp Then
                ' With DHCP the mode is 1 and the address, mask and gateway are all sent as
                ' 0.0.0.0. A static setup sends mode 0 with the configured values.
                configuracao.ConnMode = 1
                configuracao.NewDeviceIP = "0.0.0.0"
                configuracao.NewNetMask = "0.0.0.0"
                configuracao.NewNetGw = "0.0.0.0"
            Else
                configuracao.ConnMode = 0
                configuracao.NewDeviceIP = EnderecoIp
                configuracao.NewNetMask = MascaraSubRede
                configuracao.NewNetGw = GateWay
            End If

            ' Mensagem padrão
            configuracao.StandardMsg = MsgDisplay

            ' ID equipamento subsidiario dialup
            configuracao.SubsidiaryID = 0

            ' Ip servidor
            configuracao.ServerIP = IpServidor

            ' Porta servidor
            configuracao.ServerPort = PortaServidor

            ' Periodo verão
            If VeraoInicio = DateTime.MinValue Then
                ' A VeraoInicio of DateTime.MinValue means there is no summer period, and start
                ' and end are then sent as the same fixed date. When VeraoInicio is set, VeraoFim
                ' is formatted as it stands, with a two-digit day and month and a four-digit year.
                configuracao.InitSummerTime = "01/01/1974"
                configuracao.EndSummerTime = "01/01/1974"
            Else
                ' The invariant culture is used so that the text always contains "/" as the
                ' date separator, whatever the current culture.
                configuracao.InitSummerTime = VeraoInicio.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                configuracao.EndSummerTime = VeraoFim.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
            End If

            ' Fuso Horário
            configuracao.Utc = FusoHorario

            ' Key block (zero)
            configuracao.KeyBlock = 0

            ' Keep alive
            configuracao.KeepAlive = 10000

            ' Timeout da comunicação
            configuracao.CommTimeout = 15000

            ' Tamanho do buffer de envio do arquivo de access
            configuracao.AccessSendedFileLength = 256

            ' Tamanho do buffer de envio do arquivo de alarme
            configuracao.AlarmSendedFileLength = 256

            ' Tamanho do buffer de envio do arquivo de access
            configuracao.AccessFileLength = 256

            ' Tamanho do buffer de envio do arquivo de alarme
            configuracao.AlarmFileLength = 256

            ' Tamanho do buffer de envio do arquivo de log
            configuracao.LogFileLength = 64

            configuracao.SmartCardValidation = 1

            ' Periodo de timeout da autorização
            configuracao.AuthorizerTimeout = 0

            ' Usar display
            If EquipamentoNaoUsaDisplay Then
                configuracao.UseDisplay = 0
            Else
                configuracao.UseDisplay = 1
            End If

            ' RFID type and complement are sent only when an enabled Rfid reader exists; otherwise these
            ' fields are left unset.
            If TemLeitoraHabilitada(LeitoraDigicon.TipoLeitora.Rfid) Then
                configuracao.RfidType = RfidTipo
                configuracao.RfidNumComp = TipoRfidComplemento
            End If

            ' The barcode mask is set only when an enabled Barras reader exists; otherwise the
            ' field is left unset.
            If (TemLeitoraHabilitada(LeitoraDigicon.TipoLeitora.Barras)) Then
                configuracao.BarcodeMask = "0000000000000CCCCCCCCCCCC"
            End If

            'Tipo de criptogradia 
            configuracao.BarcodeCripType = BarrasTipoCriptografia

            ' Chave e subtipo de criptografia dos números de barras
            If BarrasTipoCriptografia = TipoCriptografia.Telematica Or BarrasTipoCriptografia = TipoCriptografia.Senior Then
                ' The key and subtype are sent only for Telematica or Senior. Encoding.ASCII maps
                ' every character outside ASCII to '?', so the key bytes match the string only for
                ' plain ASCII text. A Nothing key makes GetBytes throw ArgumentNullException.
                configuracao.BarcodeCripKey = Encoding.ASCII.GetBytes(BarrasChaveCriptografia)
                configuracao.BarcodeCripSubtype = BarrasSubTipoCriptografia
            End If

            ' These builders rely on the constructor's collections. RetornarLeitoras reads exactly
            ' 22 readers by position, and the input and output builders read the four inputs and
            ' the default-state array.
            configuracao.Readers = RetornarLeitoras()
            configuracao.AlarmActuactor = RetornarEntradasDigitais()
            configuracao.Inputs = RetornarEntradasDigitaisInputs()
            configuracao.StandardDigitalOut = RetornarSaidasDigitaisEstadoPadrao()
            configuracao.Functions = RetornarFuncoes()
            configuracao.EventMessages = RetornarMensagensPadroes()

            ' In turnstile mode the emergency actuator gets a fixed turnstile action with
            ' ActionTime 0 and EnterDependence 1; otherwise it keeps its defaults.
            If EhCatraca Then
                configuracao.EmergencyActuator.Catraca.ExitAction = "1;1;0;0"
                configuracao.EmergencyActuator.Catraca.ActionTime = 0
                configuracao.EmergencyActuator.Catraca.EnterDependence = 1
            End If

            Return configuracao
        End Function

        Private Function RetornarLeitoras() As DigiconFrameworkServer.Objects.CommandObjects.Reader()
            ' Every slot gets a Reader object, so the array always has 22 entries, even for
            ' deactivated readers. Leitoras(i) is read by position, so at least 22 readers must
            ' exist in constructor order.
            Dim total As Integer = 22 ' Total de fontes de acionamentos 
            Dim configuracoesLeitoras As DigiconFrameworkServer.Objects.CommandObjects.Reader() = New DigiconFrameworkServer.Objects.CommandObjects.Reader(total - 1) {}

            For i As Integer = 0 To total - 1
                configuracoesLeitoras(i) = New DigiconFrameworkServer.Objects.CommandObjects.Reader()
                ' Active is cleared before the deactivation check, so a skipped reader is still
                ' sent, marked inactive and with no other fields set.
                configuracoesLeitoras(i).Active = 0

                If Leitoras(i).Sentido = LeitoraDigicon.SentidoLeitora.Desativado Then
                    Continue For
                End If

                configuracoesLeitoras(i).CheckLevel = 1
                configuracoesLeitoras(i).Active = 1

                ' Usar display
                If EquipamentoNaoUsaDisplay Then
                    configuracoesLeitoras(i).UseDisplay = 0
                Else
                    configuracoesLeitoras(i).UseDisplay = 1
                End If

                Dim atuador = New StringBuilder()

                ' AccessWay has four single-digit fields: the first is 1 only for Ambos, the
                ' second is always 0, and the last two are the open/closed pair. Example: Entrada,
                ' not inverted, gives "0;0;1;0"; Saida outside turnstile mode, not inverted, gives
                ' "0;0;0;1".
                atuador.Append(If(Leitoras(i).Sentido = LeitoraDigicon.SentidoLeitora.Ambos, "1", "0"))
                atuador.Append(";0;")

                ' CatracaInvertida swaps which digit means open and which means closed, so an
                ' inverted Entrada reader gives "0;0;0;1", the same as a non-inverted Saida reader
                ' outside turnstile mode. When EhCatraca is True, Saida is not reordered.
                Dim entradaAberta As String = If(Leitoras(i).CatracaInvertida, "0", "1")
                Dim entradaFechada As String = If(Leitoras(i).CatracaInvertida, "1", "0")

                If Leitoras(i).Sentido = LeitoraDigicon.SentidoLeitora.Saida AndAlso Not EhCatraca Then
                    atuador.Append(entradaFechada & ";" & entradaAberta)
                Else
                    atuador.Append(entradaAberta & ";" & entradaFechada)
                End If

                configuracoesLeitoras(i).AccessWay = atuador.ToString()
                ' Level1 and Level2 are 1 and 2, swapped to 2 and 1 for an inverted turnstile.
                configuracoesLeitoras(i).Level1 = If(Leitoras(i).CatracaInvertida, 2, 1)
                configuracoesLeitoras(i).Level2 = If(Leitoras(i).CatracaInvertida, 1, 2)

                ' Filtro de pessoas
                configuracoesLeitoras(i).PersonTypeDir1 = "1;1;1;1;1;1;1;1;1;1;1;1;1;1;1;1"
                configuracoesLeitoras(i).PersonTypeDir2 = "1;1;1;1;1;1;1;1;1;1;1;1;1;1;1;1"

                ' Alguma leitora tem filtro de pessoas
                Dim existeFiltro As Boolean = Leitoras.Any(Function(l) l.GravarFiltroPessoa)

                ' existeFiltro has the same value for every reader in the loop. Once any reader
                ' has GravarFiltroPessoa, every active reader, not only the flagged ones, gets a
                ' filter built from its own Urna and CatracaInvertida. Otherwise all sixteen flags
                ' stay 1 in both directions.
                If existeFiltro Then
                    Dim filtros = RetornarPersonTypeDirEspecifico(Leitoras(i))
                    configuracoesLeitoras(i).PersonTypeDir1 = filtros(0)
                    configuracoesLeitoras(i).PersonTypeDir2 = filtros(1)
                End If

                ' Atuador liberado 
                configuracoesLeitoras(i).ValidAccessActions = RetornarAtuadorDeLeitora(Leitoras(i), TipoAcaoLeitora.Liberado)

                ' Atuador negado 
                configuracoesLeitoras(i).DenyAccessActions = RetornarAtuadorDeLeitora(Leitoras(i), TipoAcaoLeitora.Negado)


                ' Só faz este ajuste quando leitora associada for diferente de 10 
                If TemLeitoraHabilitada(LeitoraDigicon.TipoLeitora.Biometria) And Leitoras(i).Tipo <> LeitoraDigicon.TipoLeitora.Biometria Then
                    ' Non-biometric readers are tied to the value 10 whenever at least one
                    ' biometric reader is enabled. Biometric readers never get BioAssociated here.
                    configuracoesLeitoras(i).BioAssociated = 10
                End If


                If Leitoras(i).Tipo = LeitoraDigicon.TipoLeitora.Biometria Then
                    ' Only biometric readers get the maximum template count, BioTec 1 and the
                    ' configured check level; other reader types leave these fields unset.
                    configuracoesLeitoras(i).MaxBioUser = QuantidadeMaximaDeBiometrias
                    configuracoesLeitoras(i).BioTec = 1


                    'Verificação Biométrica (1:1/1:N)
                    If VerificacaoBiometrica <> TipoVerificacaoBiometrica.Somente11 Then
                        configuracoesLeitoras(i).ReaderValidate = 1
                    Else
                        configuracoesLeitoras(i).ReaderValidate = 0
                    End If

                    configuracoesLeitoras(i).BioConfLevel = NivelConferenciaBiometrica
                End If
            Next

            Return configuracoesLeitoras
        End Function

        ''' <summary>
        ''' Builds the two 16-field person-type strings, in which only the fourth field varies and
        ''' all the others are 1. Both the fourth-field digits and the slot order flip with
        ''' CatracaInvertida, so the two flips cancel. Without Urna, filtros(0) has 1 in the fourth
        ''' field and filtros(1) has 0; with Urna it is the reverse, e.g. filtros(0) =
        ''' "1;1;1;0;1;1;1;1;1;1;1;1;1;1;1;1".
        ''' </summary>
        Private Function RetornarPersonTypeDirEspecifico(leitora As LeitoraDigicon) As String()
            Dim bloqueioEntrada As New Text.StringBuilder()
            Dim bloqueioSaida As New Text.StringBuilder()

            bloqueioEntrada.Append("1;1;1;")
            bloqueioSaida.Append("1;1;1;")

            If leitora.CatracaInvertida Then
                If leitora.Urna Then
                    bloqueioEntrada.Append("1")
                    bloqueioSaida.Append("0")
                Else
                    bloqueioEntrada.Append("0")
                    bloqueioSaida.Append("1")
                End If
            Else
                If leitora.Urna Then
                    bloqueioEntrada.Append("0")
                    bloqueioSaida.Append("1")
                Else
                    bloqueioEntrada.Append("1")
                    bloqueioSaida.Append("0")
                End If
            End If

            bloqueioEntrada.Append(";1;1;1;1;1;1;1;1;1;1;1;1")
            bloqueioSaida.Append(";1;1;1;1;1;1;1;1;1;1;1;1")

            ' An upper bound of 1 gives two slots: slot 0 for direction 1 and slot 1 for direction
            ' 2, as RetornarLeitoras reads them back.
            Dim filtros(1) As String

            If leitora.CatracaInvertida Then
                filtros(1) = bloqueioEntrada.ToString()
                filtros(0) = bloqueioSaida.ToString()
            Else
                filtros(0) = bloqueioEntrada.ToString()
                filtros(1) = bloqueioSaida.ToString()
            End If

            Return filtros
        End Function

        ''' <summary>
        ''' Wraps RetornarAtuador's output for one reader and one action, the same way for both
        ''' Liberado and Negado.
        ''' </summary>
        Private Function RetornarAtuadorDeLeitora(leitora As LeitoraDigicon, tipoAcao As TipoAcaoLeitora) As DigiconFrameworkServer.Objects.CommandObjects.ReaderActuator
            Dim config = New DigiconFrameworkServer.Objects.CommandObjects.ReaderActuator()

            ' Ações do atuador para a ação do leitor (Libera ou Bloqueia)
            config.Aciona = RetornarAtuador(leitora, tipoAcao)

            ' Se for para liberar o acesso
            If tipoAcao = TipoAcaoLeitora.Liberado Then
                ' Only Liberado gets a Signal, with action 1, buzzer 500 and LED 3000. For Negado,
                ' Signal stays as the ReaderActuator constructor leaves it.
                config.Signal = New DigiconFrameworkServer.Objects.CommandObjects.Signal()
                config.Signal.Action = 1
                config.Signal.BuzzerTime = 500
                config.Signal.LedTime = 3000
                config.Signal.EnterDependence = 0
            End If

            Return config
        End Function

        ''' <summary>
        ''' Each call builds fresh pictogram, buzzer, turnstile and display settings with fixed
        ''' values. Only the solenoids, the urn, the outputs and, for Liberado in turnstile mode,
        ''' the turnstile action come from the reader.
        ''' </summary>
        Private Function RetornarAtuador(leitora As LeitoraDigicon, tipoAcao As TipoAcaoLeitora) As DigiconFrameworkServer.Objects.CommandObjects.Actuate
            Dim config = New DigiconFrameworkServer.Objects.CommandObjects.Actuate()

            config = New DigiconFrameworkServer.Objects.CommandObjects.Actuate()
            config.EnterDependence = 0

            ' Configuração do pictograma
            config.Pictograma = New DigiconFrameworkServer.Objects.CommandObjects.ConfAcionamentoPictograma()
            config.Pictograma.ExitAction = "0;0;0;0"
            config.Pictograma.ActionTime = 0
            config.Pictograma.EnterDependence = 0

            config.PictogramaDir = New DigiconFrameworkServer.Objects.CommandObjects.ConfAcionamentoPictograma()
            config.PictogramaDir.ExitAction = "0;0;0;0"
            config.PictogramaDir.ActionTime = 0
            config.PictogramaDir.EnterDependence = 0

            config.PictogramaEsq = New DigiconFrameworkServer.Objects.CommandObjects.ConfAcionamentoPictograma()
            config.PictogramaEsq.ExitAction = "0;0;0;0"
            config.PictogramaEsq.ActionTime = 0
            config.PictogramaEsq.EnterDependence = 0

            ' Configuração do buzzer
            config.Buzzer = New DigiconFrameworkServer.Objects.CommandObjects.ConfAcionamento()
            config.Buzzer.ExitAction = 1
            config.Buzzer.ActionTime = 500
            config.Buzzer.EnterDependence = 0

            ' Recupera todos os acionamentos
            Dim acionamentos As IEnumerable(Of Acionamento) = Nothing

            ' Liberado reads AcionamentosLiberado and Negado reads AcionamentosNegado. The chosen
            ' list needs at least 11 entries: 0-1 for the doors, 2 for the urn and 3-10 for the
            ' outputs.
            Select Case tipoAcao
                Case TipoAcaoLeitora.Liberado
                    acionamentos = leitora.AcionamentosLiberado
                Case TipoAcaoLeitora.Negado
                    acionamentos = leitora.AcionamentosNegado
            End Select

            ' Configurações das portas
            For i As Integer = 0 To 1
                config.Solenoides(i) = RetornarAcionamento(acionamentos(i))
            Next

            ' Configurações da urna
            config.Urna = RetornarAcionamento(acionamentos(2))

            ' Configurações das saídas
            Dim indice As Integer
            For i As Integer = 0 To 7
                ' Output i (0-7) reads entry i + 3, so output 0 comes from entry 3 and output 7
                ' from entry 10.
                indice = i + 3

                config.Saidas(i) = RetornarAcionamento(acionamentos(indice))
            Next

            ' Configurações da catraca
            config.Catraca = New DigiconFrameworkServer.Objects.CommandObjects.ConfAcionamentoCatraca()
            config.Catraca.ExitAction = "0;0;0;0"
            config.Catraca.ActionTime = 0
            config.Catraca.EnterDependence = 0

            ' The turnstile action is built only in turnstile mode and only for Liberado;
            ' otherwise it stays "0;0;0;0" with time 0.
            If EhCatraca AndAlso tipoAcao = TipoAcaoLeitora.Liberado Then
                Dim exitAction As New System.Text.StringBuilder()

                ' The first field allows entry for Ambos or Entrada, and the second allows exit
                ' for Ambos or Saida, so Entrada gives "1;0", Saida "0;1" and Ambos "1;1".
                If leitora.Sentido = LeitoraDigicon.SentidoLeitora.Ambos OrElse leitora.Sentido = LeitoraDigicon.SentidoLeitora.Entrada Then
                    exitAction.Append("1")
                Else
                    exitAction.Append("0")
                End If

                exitAction.Append(";")

                If leitora.Sentido = LeitoraDigicon.SentidoLeitora.Ambos OrElse leitora.Sentido = LeitoraDigicon.SentidoLeitora.Saida Then
                    exitAction.Append("1")
                Else
                    exitAction.Append("0")
                End If

                If leitora.CatracaInvertida Then
                    ' Ocorrencia 121931

                    Dim action = exitAction.ToString()

                    ' Reversing the three-character string swaps the two flags, because each flag
                    ' is a single character: "1;0" becomes "0;1", while "1;1" and "0;0" stay the
                    ' same. Appending the Char array writes the characters back.
                    Dim actionInvertida = action.Reverse().ToArray()

                    exitAction.Clear()
                    exitAction.Append(actionInvertida)
                End If

                exitAction.Append(";0;")

                ' The result has four fields. For example, Entrada, not inverted, on a McaNet
                ' gives "1;0;0;1"; other equipment types end in 0.
                If TipoDoEquipamento = TipoEquipamento.McaNet Then
                    exitAction.Append("1")
                Else
                    exitAction.Append("0")
                End If

                config.Catraca.ExitAction = exitAction.ToString()
                ' TempoAcionamentoCatraca is multiplied by 1000, so 5 becomes 5000.
                config.Catraca.ActionTime = leitora.TempoAcionamentoCatraca * 1000
            End If

            ' Configuração do display
            config.Display = New DigiconFrameworkServer.Objects.CommandObjects.ConfAcionamento()
            config.Display.ExitAction = 1
            config.Display.ActionTime = 3000
            config.Display.EnterDependence = 0
            config.DisplayPrimeiraLinha = ""
            config.DisplaySegundaLinha = ""

            Return config
        End Function

        ''' <summary>
        ''' ExitAction is 1 only when Habilitar is set, and Tempo is multiplied by 1000, so a Tempo
        ''' of 3 gives 3000. A Tempo of 0 with Habilitar True still sends ExitAction 1, with time 0;
        ''' EnterDependence is always 0.
        ''' </summary>
        Private Function RetornarAcionamento(configuracao As Acionamento) As DigiconFrameworkServer.Objects.CommandObjects.ConfAcionamento
            Dim resultado = New DigiconFrameworkServer.Objects.CommandObjects.ConfAcionamento()
            resultado.ExitAction = If(configuracao.Habilitar, 1, 0)
            resultado.ActionTime = configuracao.Tempo * 1000
            resultado.EnterDependence = 0

            Return resultado
        End Function

        ''' <summary>
        ''' Produces one Actuate per digital input, in EntradasDigitais order. Each Actuate's Saidas
        ''' holds one entry per AcionamentosSaidasDigitais item of that input.
        ''' </summary>
        Private Function RetornarEntradasDigitais() As DigiconFrameworkServer.Objects.CommandObjects.Actuate()
            Dim resultados As List(Of DigiconFrameworkServer.Objects.CommandObjects.Actuate) = New List(Of DigiconFrameworkServer.Objects.CommandObjects.Actuate)()
            Dim resultado As DigiconFrameworkServer.Objects.CommandObjects.Actuate
            Dim habilitarEntradaDepencente As Boolean = False
            Dim indiceAtuador As Integer = 0
            Dim listaAtuadores As List(Of DigiconFrameworkServer.Objects.CommandObjects.ConfAcionamento) = New List(Of DigiconFrameworkServer.Objects.CommandObjects.ConfAcionamento)()
            Dim atuador As DigiconFrameworkServer.Objects.CommandObjects.ConfAcionamento

            For Each entrada As EntradaDigital In EntradasDigitais
                resultado = New DigiconFrameworkServer.Objects.CommandObjects.Actuate()

                For Each acionamento As AcionamentosSaidaDigital In entrada.AcionamentosSaidasDigitais
                    atuador = New DigiconFrameworkServer.Objects.CommandObjects.ConfAcionamento()
                    atuador.ActionTime = acionamento.TempoAcionamento * 1000

                    ' A non-zero TempoAcionamento enables the output with EnterDependence 1 and
                    ' marks the input as dependent. Zero sends 0 for both flags, with ActionTime
                    ' 0.
                    If acionamento.TempoAcionamento <> 0 Then
                        atuador.ExitAction = 1
                        atuador.EnterDependence = 1
                        habilitarEntradaDepencente = True
                    Else
                        atuador.ExitAction = 0
                        atuador.EnterDependence = 0
                        atuador.ExitAction = 0
                    End If

                    listaAtuadores.Add(atuador)
                Next

                indiceAtuador += 1

                ' A dependent input gets its 1-based position as EnterDependence, so the third
                ' input with any timed output gets 3. An input with no timed outputs gets 0.
                If habilitarEntradaDepencente Then
                    resultado.EnterDependence = indiceAtuador
                Else
                    resultado.EnterDependence = 0
                End If

                ' ToArray copies the list, so the Clear that follows only empties the shared
                ' buffer for the next input and leaves this input's Saidas intact. The flag is
                ' reset after it so that each input starts fresh.
                resultado.Saidas = listaAtuadores.ToArray()
                resultados.Add(resultado)

                listaAtuadores.Clear()
                habilitarEntradaDepencente = False
            Next

            Return resultados.ToArray()
        End Function

        ''' <summary>
        ''' Joins one 1/0 flag per entry of AcionamentosPadraoNormalmenteFechado and pads with "0"
        ''' up to 13 entries. With the constructor's 11 entries it adds two zeros, giving 13 fields;
        ''' an array of 13 or more entries gets no padding.
        ''' </summary>
        Private Function RetornarSaidasDigitaisEstadoPadrao() As String
            Dim estados As List(Of String) = New List(Of String)()
            Dim total As Integer '  Para descobrir o total de portas

            For i As Integer = 0 To AcionamentosPadraoNormalmenteFechado.Length - 1
                ' Portas 1 a 4 (digitais)
                estados.Add(If(AcionamentosPadraoNormalmenteFechado(i), 1, 0).ToString())
            Next

            total = AcionamentosPadraoNormalmenteFechado.Count()

            ' Running from total + 1 to 13 adds 13 - total entries when total is 12 or less, e.g.
            ' one zero when total is 12.
            For i As Integer = total + 1 To 13
                ' Portas 5 a 14 (expansão)
                estados.Add("0")
            Next

            Return String.Join(";", estados.ToArray())
        End Function
    End Class
End Class
