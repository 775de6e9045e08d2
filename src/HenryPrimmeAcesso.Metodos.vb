' Reads the full configuration back from the device and merges it into the configuration stored in
' DadosEquip.Config. The method builds a request that lists every configuration key, each followed
' by "]", and sends it through EnviaComandoPadrao with PC_CMD_RECEBER_CONFIG. It then turns the
' reply bytes into text, splits it into "KEY[VALUE]" entries, and writes each recognised value
' onto a configuration object obtained from RetornaConfig. Only when the whole reply parses
' without an exception is the object serialised with RetornaStringConfig and stored back into the
' ByRef DadosEquip. A communication error, or any exception while parsing, returns an error result
' and leaves the stored configuration as it was.
Partial Public Class HenryPrimmeAcesso
    Implements IEquipamentoOffline


#Region "Funções públicas"

    ''' <summary>
    ''' DadosEquip is passed ByRef because its Config field is replaced at the end, but only on
    ''' success. The result is the stuRESPOSTA_OFFLINE produced by EnviaComandoPadrao, which is
    ''' marked as an error only if parsing the reply throws.
    ''' </summary>
    Public Function RecebeConfiguracoes(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE Implements IEquipamentoOffline.RecebeConfiguracoes


        ' Parsing starts from the stored configuration, so a key missing from the reply, or a
        ' letter code no Select Case branch recognises, keeps its previous value. Numeric entries
        ' are different: when TryParse fails it writes 0 into the target.
        Dim Configuracao = RetornaConfig(DadosEquip.Config)
        Dim strConfig As New Text.StringBuilder
        Dim RetornoCom As stuRESPOSTA_OFFLINE
        ' Filled by EnviaComandoPadrao. Its BufferComu holds the raw reply bytes that are parsed
        ' below.
        Dim RetornoLeitor As New sDadosLeitura

        strConfig.Length = 0

        ' The request is the key names, each followed by "]", for example "K1]K2]". MODELO is
        ' requested before LEITOR_2 and LEITOR_4, which matters for how those two reader entries
        ' are routed further down.
        strConfig.Append(PC_CONFIG_NR_EQUIP)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_VOLUME)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_MSG_DISPLAY)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_BEEP_TECLADO)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_GER_INTELIGENTE)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_SENHA_MENU)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_LAYOUT_TECLADO_USB)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_LEITOR_VER_DIG)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_MODELO)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_LEITOR_CARTAO)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_VERSAO_PRODUTO)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_VERSAO_PROTOCOLO)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_TIPO_VALIDA)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_ARMAZENA_REGISTRO)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_VALIDACAO_OFF)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_TIMEOUT_ON)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_LATENCIA_OFF)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_TEMPO_PASSBACK)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_DIRECAO_PASSBACK)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_ACESSO_USUARIO)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_ATIVA_MASTER)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_VERIF_VALIDADE)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_VERIF_HORARIO)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_GRAVACAO_CICLICA)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_BIOMETRIA_ONLINE)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_IP)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_MASC_SUBREDE)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_DNS)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_GATEWAY)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_MAC)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_PORTA_TCP)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_VEL_SERIAL)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_TIPO_COM)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_CON_SEGURA)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_IP_CON_SEGURA)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_CRIPTO_EN)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_CRIPTO_KEY)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_DSP_SENSIBILIDADE)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_DSP_SEGURANCA)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_DSP_QLDE_IMG)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_DSP_MODO_RAPIDO)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_MIN_BIO_QUALITY)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_AUTO_ON)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_1N)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_LUMINOSIDADE)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_LEITOR_1)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_LEITOR_2)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_LEITOR_3)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_LEITOR_4)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_TECLADO)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_ENTRADA_DIGITAL1)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_ENTRADA_DIGITAL2)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_RELE1)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_RELE2)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_RELE3)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_TAMPER_EXTERNO)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_MODO_CADASTRO)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_DHCP)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_EXPANSAO_CATRACA_INVERTIDA)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_EXPANSAO_TEMPO_LIBERACAO)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_EXPANSAO_TIPO_LIBERACAO)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_EXPANSAO_HABILITADO)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_MODO_TCP)
        strConfig.Append("]")
        strConfig.Append(PC_CONFIG_IP_SERVIDOR)
        strConfig.Append("]")


        ' The reply is delivered through RetornoLeitor. The last two arguments are passed to
        ' EnviaComandoPadrao as they stand.
        RetornoCom = EnviaComandoPadrao(DadosEquip, strConfig.ToString, PC_CMD_RECEBER_CONFIG, RetornoLeitor, True, PC_ERRO_VAZIO)

        ' Returning here skips the final assignment, so DadosEquip.Config is not changed when the
        ' exchange itself fails.
        If RetornoCom.ErroComunicacao Then
            Return RetornoCom
        End If

        Try

            ' The same builder is reused to hold the reply text.
            strConfig.Length = 0

            ' Every byte except the last two becomes one character. With a two-byte buffer the
            ' upper bound is -1 and the text is empty. A missing buffer throws inside the Try and
            ' is reported as an invalid reply.
            For I As Integer = 0 To RetornoLeitor.BufferComu.Length - 3
                strConfig.Append(Chr(RetornoLeitor.BufferComu(I)))
            Next

            ' Entries are separated by "]". Splitting an entry on "[" puts the key in subItem(0)
            ' and the value in subItem(1), so "XX[5]" gives {"XX", "5"}. An entry with a known key
            ' but no "[" makes subItem(1) throw, and the whole reply is then rejected. A value
            ' that itself contains "[" is cut at that character.
            Dim strArray = strConfig.ToString.Split("]"c)
            Dim subItem As String()
            ' Stays Nothing when the reply has no port entry. In that case the stored PortaTCP is
            ' left as it is.
            Dim strPortaTcp As String = Nothing

            For I As Integer = 0 To strArray.Length - 1

                subItem = strArray(I).Split("["c)

                ' Keys that match no case are ignored.
                Select Case subItem(0)

                    Case PC_CONFIG_NR_EQUIP
                        ' A value outside 0–255 or non-numeric text fails the parse and sets the
                        ' field to 0.
                        Byte.TryParse(subItem(1), Configuracao.NumeroEquipamento)

                    Case PC_CONFIG_VOLUME
                        Byte.TryParse(subItem(1), Configuracao.Volume)

                    Case PC_CONFIG_MSG_DISPLAY
                        Configuracao.MensagemDisplay = subItem(1)

                    Case PC_CONFIG_BEEP_TECLADO
                        ' Every flag in this method is True only for exactly "H". Any other text,
                        ' including an empty value, gives False.
                        Configuracao.BeepTeclado = subItem(1) = "H"

                    Case PC_CONFIG_GER_INTELIGENTE
                        Configuracao.GerenciamentoInteligente = subItem(1) = "H"

                    Case PC_CONFIG_SENHA_MENU
                        Configuracao.SenhaMenu = subItem(1)

                    Case PC_CONFIG_LAYOUT_TECLADO_USB
                        ' A code other than "A" or "U" leaves the stored layout unchanged.
                        Select Case subItem(1)

                            Case "A"
                                Configuracao.LayoutTeclado = ConfiguracoesLayoutTeclado.ABNT2

                            Case "U"
                                Configuracao.LayoutTeclado = ConfiguracoesLayoutTeclado.USA

                        End Select

                    Case PC_CONFIG_LEITOR_VER_DIG
                        Configuracao.LeitorVerificaBiometria = subItem(1) = "H"

                    Case PC_CONFIG_MODELO
                        ' Unlike the other coded settings, an unknown model does not keep the
                        ' previous value. It falls back to PRIMMEACESSO. The code "ACESSO" maps to
                        ' PRIMMESF.
                        Select Case subItem(1)

                            Case "PRIMMEACESSO"
                                Configuracao.Modelo = TiposModelo.PRIMMEACESSO

                            Case "PRIMME"
                                Configuracao.Modelo = TiposModelo.PRIMME

                            Case "PRIMME2"
                                Configuracao.Modelo = TiposModelo.PRIMME2

                            Case "ARGOS"
                                Configuracao.Modelo = TiposModelo.ARGOS

                            Case "PRISMA2"
                                Configuracao.Modelo = TiposModelo.PRISMA2

                            Case "ACESSO"
                                Configuracao.Modelo = TiposModelo.PRIMMESF

                            Case Else
                                Configuracao.Modelo = TiposModelo.PRIMMEACESSO

                        End Select

                    Case PC_CONFIG_LEITOR_CARTAO
                        ' The whole value is compared, so "BM" selects BarrasMifare and does not
                        ' match the single-letter "B".
                        Select Case subItem(1)

                            Case "B"
                                Configuracao.LeitorCartao = ConfiguracoesLeitores.CodigoDeBarras

                            Case "W"
                                Configuracao.LeitorCartao = ConfiguracoesLeitores.Wiegand

                            Case "A"
                                Configuracao.LeitorCartao = ConfiguracoesLeitores.AbatrackII

                            Case "N"
                                Configuracao.LeitorCartao = ConfiguracoesLeitores.Nenhum

                            Case "H"
                                Configuracao.LeitorCartao = ConfiguracoesLeitores.ProximidadeEBarras

                            Case "BMW"
                                Configuracao.LeitorCartao = ConfiguracoesLeitores.BarrasWiegandEMifare

                            Case "BM"
                                Configuracao.LeitorCartao = ConfiguracoesLeitores.BarrasMifare

                            Case "WM"
                                Configuracao.LeitorCartao = ConfiguracoesLeitores.WigandMifare


                        End Select

                    Case PC_CONFIG_VERSAO_PRODUTO
                        Configuracao.VersaoProduto = subItem(1)

                    Case PC_CONFIG_VERSAO_PROTOCOLO
                        Configuracao.VersaoProtocolo = subItem(1)

                    Case PC_CONFIG_TIPO_VALIDA
                        ' An unrecognised letter keeps the previous validation type.
                        Select Case subItem(1)

                            Case "F"
                                Configuracao.TipoValida = TiposValidacoes.Offline

                            Case "O"
                                Configuracao.TipoValida = TiposValidacoes.Online

                            Case "A"
                                Configuracao.TipoValida = TiposValidacoes.OnOff

                            Case "S"
                                Configuracao.TipoValida = TiposValidacoes.ModoAcessoProx

                        End Select


                    Case PC_CONFIG_ARMAZENA_REGISTRO
                        ' Same rule: only T, N, G or L change the stored value.
                        Select Case subItem(1)

                            Case "T"
                                Configuracao.RegistrosGravados = TiposGravacaoRegistro.Todos

                            Case "N"
                                Configuracao.RegistrosGravados = TiposGravacaoRegistro.Nenhum

                            Case "G"
                                Configuracao.RegistrosGravados = TiposGravacaoRegistro.Negados

                            Case "L"
                                Configuracao.RegistrosGravados = TiposGravacaoRegistro.Liberados

                        End Select

                    Case PC_CONFIG_VALIDACAO_OFF
                        Configuracao.ValidacaoOff = subItem(1) = "H"

                    Case PC_CONFIG_TIMEOUT_ON
                        ' TimeoutOn accepts the Integer range. Text that does not parse sets it to
                        ' 0.
                        Integer.TryParse(subItem(1), Configuracao.TimeoutOn)

                    Case PC_CONFIG_LATENCIA_OFF
                        ' The latency must fit 0–65535, otherwise it becomes 0.
                        UShort.TryParse(subItem(1), Configuracao.LatenciaOff)

                    Case PC_CONFIG_TEMPO_PASSBACK
                        UInteger.TryParse(subItem(1), Configuracao.TempoPassBack)

                    Case PC_CONFIG_DIRECAO_PASSBACK
                        Configuracao.DirecaoPassBack = subItem(1) = "H"

                    Case PC_CONFIG_ACESSO_USUARIO
                        ' An unknown letter leaves AcessoUsuario unchanged.
                        Select Case subItem(1)

                            Case "B"
                                Configuracao.AcessoUsuario = TipoAcessoUsuario.BloquearNaoCadastrados

                            Case "V"
                                Configuracao.AcessoUsuario = TipoAcessoUsuario.LivreNaoCadastrados

                            Case "L"
                                Configuracao.AcessoUsuario = TipoAcessoUsuario.LivreTodos

                        End Select

                    Case PC_CONFIG_ATIVA_MASTER
                        Configuracao.AtivaMaster = subItem(1) = "H"

                    Case PC_CONFIG_VERIF_VALIDADE
                        Configuracao.VerificaValidade = subItem(1) = "H"

                    Case PC_CONFIG_VERIF_HORARIO
                        Configuracao.VerificaHorarios = subItem(1) = "H"

                    Case PC_CONFIG_GRAVACAO_CICLICA
                        Configuracao.GravacaoCiclica = subItem(1) = "H"

                    Case PC_CONFIG_BIOMETRIA_ONLINE
                        Configuracao.BiometriaOnline = subItem(1) = "H"

                    Case PC_CONFIG_IP
                        Configuracao.IP = subItem(1)


                    Case PC_CONFIG_MASC_SUBREDE
                        Configuracao.MascaraSubRede = subItem(1)


                    Case PC_CONFIG_DHCP
                        Configuracao.DHCP = subItem(1) = "H"

                    Case PC_CONFIG_DNS
                        Configuracao.DNS = subItem(1)

                    Case PC_CONFIG_GATEWAY
                        Configuracao.GateWay = subItem(1)

                    Case PC_CONFIG_MAC
                        Configuracao.MAC = subItem(1)

                    Case PC_CONFIG_PORTA_TCP
                        ' The port is kept only if ModoTcp is Servidor once every entry has been
                        ' handled, so the mode in this reply decides, whatever the entry order.
                        strPortaTcp = subItem(1)

                    Case PC_CONFIG_VEL_SERIAL
                        ' The serial speed is parsed as Integer. A failed parse stores 0.
                        Integer.TryParse(subItem(1), Configuracao.VelocidadeSerial)

                    Case PC_CONFIG_TIPO_COM
                        ' Only the first character is used, so "TCP" selects TCPIP. An empty value
                        ' throws here, and because the exception is caught the entire reply is
                        ' treated as invalid.
                        Dim strTipo As String = subItem(1).Chars(0).ToString
                        Select Case strTipo

                            Case "S"
                                Configuracao.TipoComunicacao = TiposComunicacao.Serial

                            Case "Q"
                                Configuracao.TipoComunicacao = TiposComunicacao.Serial485

                            Case "W"
                                Configuracao.TipoComunicacao = TiposComunicacao.Wifi

                            Case "G"
                                Configuracao.TipoComunicacao = TiposComunicacao.GPRS

                            Case "T"
                                Configuracao.TipoComunicacao = TiposComunicacao.TCPIP

                        End Select


                    Case PC_CONFIG_CON_SEGURA
                        Configuracao.ConexaoSegura = subItem(1) = "H"

                    Case PC_CONFIG_IP_CON_SEGURA
                        Configuracao.IPConexaoSegura = subItem(1)

                    Case PC_CONFIG_CRIPTO_EN
                        Configuracao.CriptografiaAtivida = subItem(1) = "H"

                    Case PC_CONFIG_CRIPTO_KEY
                        Configuracao.CriptografiaChave = subItem(1)

                    Case PC_CONFIG_DSP_SENSIBILIDADE
                        Byte.TryParse(subItem(1), Configuracao.DSPSensibilidade)
                        ' The value is clamped to 48–55. Text like "60" gives 55, while text that
                        ' fails to parse gives 0 and is then raised to 48.
                        If Configuracao.DSPSensibilidade < 48 Then Configuracao.DSPSensibilidade = 48
                        If Configuracao.DSPSensibilidade > 55 Then Configuracao.DSPSensibilidade = 55

                    Case PC_CONFIG_DSP_SEGURANCA
                        Byte.TryParse(subItem(1), Configuracao.DSPSeguranca)
                        ' The value is clamped to 48–82, so a failed parse also ends at 48.
                        If Configuracao.DSPSeguranca < 48 Then Configuracao.DSPSeguranca = 48
                        If Configuracao.DSPSeguranca > 82 Then Configuracao.DSPSeguranca = 82

                    Case PC_CONFIG_DSP_QLDE_IMG
                        Byte.TryParse(subItem(1), Configuracao.DSPQualidadeImagem)
                        If Configuracao.DSPQualidadeImagem < 48 Then Configuracao.DSPQualidadeImagem = 48
                        ' The value is clamped to 48–51.
                        If Configuracao.DSPQualidadeImagem > 51 Then Configuracao.DSPQualidadeImagem = 51

                    Case PC_CONFIG_DSP_MODO_RAPIDO
                        ' There is no clamp here, so the field takes any Byte value, or 0 on
                        ' failure.
                        Byte.TryParse(subItem(1), Configuracao.DSPModoRapido)

                    Case PC_CONFIG_MIN_BIO_QUALITY
                        Byte.TryParse(subItem(1), Configuracao.QualidadeMinimaCadastro)
                        ' A Byte cannot be negative, so in practice only the upper limit acts:
                        ' "150" becomes 100. "300" overflows Byte and becomes 0.
                        If Configuracao.QualidadeMinimaCadastro < 0 Then Configuracao.QualidadeMinimaCadastro = 0
                        If Configuracao.QualidadeMinimaCadastro > 100 Then Configuracao.QualidadeMinimaCadastro = 100


                    Case PC_CONFIG_AUTO_ON
                        Configuracao.AutoOn = subItem(1) = "H"

                    Case PC_CONFIG_1N
                        Configuracao.Bio1N = subItem(1) = "H"

                    Case PC_CONFIG_LUMINOSIDADE
                        ' An empty value throws on Chars(0) and rejects the whole reply, since
                        ' this case has no blank check.
                        Select Case subItem(1).Chars(0).ToString

                            Case "I"
                                Configuracao.Luminosidade = TiposLuminosidade.Interna

                            Case "E"
                                Configuracao.Luminosidade = TiposLuminosidade.Externa

                        End Select

                    Case PC_CONFIG_LEITOR_1
                        ' The raw value text is handed to sConfigLeitor.Parse, which builds the
                        ' reader settings.
                        Configuracao.Leitor1 = sConfigLeitor.Parse(subItem(1).ToString)

                    Case PC_CONFIG_LEITOR_2
                        'InternoExterno


                        If Configuracao.Modelo = TiposModelo.ARGOS Then
                            Configuracao.LeitorExterno = sConfigLeitor.Parse(subItem(1).ToString)
                        Else
                            Configuracao.Leitor2 = sConfigLeitor.Parse(subItem(1).ToString)
                        End If

                    Case PC_CONFIG_LEITOR_3
                        ' The third reader entry is parsed with the biometric reader's own parser.
                        Configuracao.LeitorBiometria = sConfigLeitorBio.Parse(subItem(1).ToString)

                    Case PC_CONFIG_LEITOR_4
                        'InternoExterno

                        If Configuracao.Modelo = TiposModelo.ARGOS Then
                            Configuracao.Leitor2 = sConfigLeitor.Parse(subItem(1).ToString)

                        Else
                            Configuracao.LeitorExterno = sConfigLeitor.Parse(subItem(1).ToString)

                        End If

                    Case PC_CONFIG_TECLADO
                        ' The keyboard direction, digital inputs and relays below are each handed
                        ' whole to their own Parse method.
                        Configuracao.DirecaoTeclado = sConfigDirecaoTeclado.Parse(subItem(1).ToString)

                    Case PC_CONFIG_ENTRADA_DIGITAL1
                        Configuracao.ConfigEntradaDigital1 = sConfigEntradaDig.Parse(subItem(1).ToString)

                    Case PC_CONFIG_ENTRADA_DIGITAL2
                        Configuracao.ConfigEntradaDigital2 = sConfigEntradaDig.Parse(subItem(1).ToString)

                    Case PC_CONFIG_RELE1
                        Configuracao.Rele1 = sConfigRele.Parse(subItem(1).ToString)

                    Case PC_CONFIG_RELE2
                        Configuracao.Rele2 = sConfigRele.Parse(subItem(1).ToString)

                    Case PC_CONFIG_RELE3
                        Configuracao.Rele3 = sConfigRele.Parse(subItem(1).ToString)

                    Case PC_CONFIG_TAMPER_EXTERNO
                        ' A blank value leaves the stored tamper setting unchanged, and this check
                        ' keeps Chars(0) from throwing.
                        If Not String.IsNullOrWhiteSpace(subItem(1)) Then
                            Select Case subItem(1).Chars(0).ToString

                                Case "D"
                                    Configuracao.TamperExterno = ConfiguracoesTamper.Desabilitado

                                Case "A"
                                    Configuracao.TamperExterno = ConfiguracoesTamper.Alerta

                                Case "B"
                                    Configuracao.TamperExterno = ConfiguracoesTamper.Bloqueio

                                Case "S"
                                    Configuracao.TamperExterno = ConfiguracoesTamper.AlertaMaisBloqueio

                            End Select
                        End If

                    Case PC_CONFIG_MODO_CADASTRO
                        ' Automatic enrolment is on only for exactly "A".
                        Configuracao.CadastroAutomatico = subItem(1) = "A"

                    Case PC_CONFIG_EXPANSAO_CATRACA_INVERTIDA
                        Configuracao.CatracaInvertida = subItem(1) = "H"

                    Case PC_CONFIG_EXPANSAO_TEMPO_LIBERACAO
                        ' A missing or invalid release time falls back to 3 rather than the 0 that
                        ' TryParse would leave.
                        If Not UShort.TryParse(subItem(1), Configuracao.CatracaTempoAcionamento) Then
                            Configuracao.CatracaTempoAcionamento = 3
                        End If

                    Case PC_CONFIG_EXPANSAO_TIPO_LIBERACAO

                        ' A blank value or an unknown letter keeps the previous release direction.
                        If Not String.IsNullOrWhiteSpace(subItem(1)) Then
                            Select Case subItem(1).Chars(0).ToString

                                Case "B"
                                    Configuracao.CatracaLiberacao = TipoLiberacaoCatraca.Bloqueado

                                Case "E"
                                    Configuracao.CatracaLiberacao = TipoLiberacaoCatraca.Entrada

                                Case "S"
                                    Configuracao.CatracaLiberacao = TipoLiberacaoCatraca.Saida

                                Case "A"
                                    Configuracao.CatracaLiberacao = TipoLiberacaoCatraca.Ambos

                            End Select
                        End If

                    Case PC_CONFIG_EXPANSAO_HABILITADO
                        ' Here a blank value is not ignored: it sets the board type to
                        ' Desabilitado. An unknown first letter still keeps the previous value.
                        If Not String.IsNullOrWhiteSpace(subItem(1)) Then
                            Select Case subItem(1).Chars(0).ToString

                                Case "D"
                                    Configuracao.CatracaTipoPlaca = TipoPlacaCatraca.Desabilitado

                                Case "H"
                                    Configuracao.CatracaTipoPlaca = TipoPlacaCatraca.Expansao

                                Case "E"
                                    Configuracao.CatracaTipoPlaca = TipoPlacaCatraca.Embarcada

                            End Select
                        Else
                            Configuracao.CatracaTipoPlaca = TipoPlacaCatraca.Desabilitado
                        End If

                    Case PC_CONFIG_MODO_TCP
                        If Not String.IsNullOrWhiteSpace(subItem(1)) Then
                            ' Only a leading "C" means Cliente. Any other non-blank value means
                            ' Servidor, and a blank value keeps the stored mode.
                            If subItem(1).Chars(0).ToString = "C" Then
                                Configuracao.ModoTcp = ModoTCP.Cliente
                            Else
                                Configuracao.ModoTcp = ModoTCP.Servidor
                            End If
                        End If

                    Case PC_CONFIG_IP_SERVIDOR
                        ' A blank value clears the server IP to String.Empty instead of keeping
                        ' the old one.
                        If Not String.IsNullOrWhiteSpace(subItem(1)) Then
                            Configuracao.IpServidor = subItem(1).ToString
                        Else
                            Configuracao.IpServidor = String.Empty
                        End If

                End Select

            Next

            ' This runs after the loop so the final ModoTcp decides. That mode may be the stored
            ' one if the reply had no MODO_TCP entry. A port that fails to parse writes 0. In
            ' client mode the stored PortaTCP is left untouched.
            If strPortaTcp IsNot Nothing AndAlso Configuracao.ModoTcp = ModoTCP.Servidor Then
                UShort.TryParse(strPortaTcp, Configuracao.PortaTCP)
            End If

        Catch Ex As Exception

            ' The error is added to the result from the exchange, and the method returns before
            ' DadosEquip.Config is overwritten, so a partly parsed reply is never stored.
            RetornoCom.ErroComunicacao = True
            RetornoCom.MensagemErro = RetornaMensagemErro(ResultadosComunicacao.RespostaNaComunicacaoInvalida)
            Return RetornoCom

        End Try

        ' The merged configuration is serialised and stored back through the ByRef parameter. Only
        ' fully parsed replies reach this point.
        DadosEquip.Config = RetornaStringConfig(Configuracao)

        ' On success the result from EnviaComandoPadrao is returned unchanged.
        Return RetornoCom

    End Function


#End Region


End Class
