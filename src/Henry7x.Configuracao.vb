' Reads and writes the configuration of a Henry 7x device through mKernel: general settings,
' biometric reader (DSP) settings, memory partitioning and the standard messages. General settings
' and messages are converted into the shared stuC7X structure, which RetornaString serializes into
' DadosEquip.Config. Each public method first stores DadosEquip in stuEQUIP. When
' ComunicandoServidor is False, the method opens its own link with Conectar then AguardaSincronia
' and calls Desconectar(False) before returning from the later steps; when it is True, connecting
' and disconnecting are left to the caller. _cancelar_op is polled after device transfers so a
' user cancel can abort with a translated message.
#If INTELBRAS Or TOPDATA Then
#Else
Imports Kernel7x
#End If
Imports Galnelia.Comum.Acesso.Sistema
Partial Public Class Henry7x
    Implements IEquipamentoOffline

#Region "Configuração"

    ''' <summary>
    ''' Uploads the device configuration with RecebeConfiguracao and, for turnstiles, the arm
    ''' status. It then takes the parsed structure from RecebeConfigDoAlternativo, maps it field by
    ''' field into stuC7X and serializes stuC7X into the caller's DadosEquip.Config. Success is
    ''' signalled by ErroComunicacao = False with no message.
    ''' </summary>
    Public Function RecebeConfiguracoes(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE Implements IEquipamentoOffline.RecebeConfiguracoes
        Dim resp_config As New stuRESPOSTA_OFFLINE
        Dim config As Kernel7x.SConfiguracao = Nothing
        Dim giro As Kernel7x.SStatusGiro = Nothing

        ' Stored before any connection step, as every method in this class file does.
        stuEQUIP = DadosEquip

        ' With ComunicandoServidor True, the link is already open and owned elsewhere, so this
        ' method neither connects nor disconnects.
        If ComunicandoServidor = False Then
            If Conectar() = False Then
                resp_config.ErroComunicacao = True

                ' When versao_incorreta is set, the user is asked to restart instead of getting
                ' the generic connection failure.
                If versao_incorreta Then
                    resp_config.MensagemErro = minhaSESSAO.TraduzPalavra("O sistema teve que configurar o Windows para poder comunicar com o equipamento. Reinicie o sistema para que seja possível fazer a comunicação.")
                Else
                    resp_config.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível conectar com o equipamento")
                End If

                Return resp_config
            End If
            If AguardaSincronia() = False Then
                resp_config.ErroComunicacao = True
                resp_config.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível sincronizar comunicação GPRS")
                Return resp_config
            End If
        End If

        Try
            ' The kernel's success flag is negated into ErroComunicacao, so the same field serves
            ' both as the result and as the branch test below.
            resp_config.ErroComunicacao = Not (mKernel.RecebeConfiguracao(H7xThread))

            If resp_config.ErroComunicacao = False Then
                ' The arm status is fetched only when the stored device is a turnstile; otherwise
                ' giro keeps the Nothing it was declared with.
                If stuEQUIP.Catraca Then
                    Dim ncatrs As Byte = 0
                    mKernel.RecebeTipoCatraca(H7xThread, giro, ncatrs)
                End If
            Else

                ' RetornaErro supplies the message, and the link is closed only if this method
                ' opened it.
                resp_config.MensagemErro = RetornaErro()

                If ComunicandoServidor = False Then
                    Desconectar(False)
                End If

                Return resp_config
            End If

            ' Called after the upload succeeded and before the link is closed below.
            config = RecebeConfigDoAlternativo()

            If ComunicandoServidor = False Then
                Desconectar(False)
            End If


            ' Cancel is checked only here, after every transfer and the disconnect. A cancel
            ' therefore discards the received data without touching stuC7X or DadosEquip.Config.
            If _cancelar_op Then
                resp_config.ErroComunicacao = True
                resp_config.MensagemErro = minhaSESSAO.TraduzPalavra("Operação cancelada pelo usuário")
                Return resp_config
            End If


            ' The device's own turnstile flag overwrites the caller's value in DadosEquip. CBool
            ' here and below normalizes each kernel flag to Boolean.
            DadosEquip.Catraca = CBool(config.CtrlAcessoEx.Catraca)
            stuC7X.AntiModoEntSai = CBool(config.AntiPassBack.EntradaSaida)
            stuC7X.AntiPassBack = CBool(config.AntiPassBack.Habilitado)
            stuC7X.AntiTempoBloqueio = config.AntiPassBack.Tempo

            ' Maps to 0, 1 or 2. A value outside these cases leaves stuC7X.AutoOn with whatever it
            ' held before, as with the other Select Case mappings below.
            Select Case config.Controles.AutoOn
                Case SAutoOn.caoDesativado
                    stuC7X.AutoOn = 0
                Case SAutoOn.caoOffboard
                    stuC7X.AutoOn = 1
                Case SAutoOn.caoOnboard
                    stuC7X.AutoOn = 2
            End Select

            stuC7X.BiometriaOnline = CBool(config.Controles.BiometriaOnline)
            stuC7X.CatracaDuploAc = CBool(config.CtrlAcessoEx.CatracaDupla)
            stuC7X.CatracaInvertida = CBool(config.CtrlAcessoEx.CatracaInvertida)

            ' Only these three access-control modes are mapped. Any other value keeps the previous
            ' ControleAcesso.
            Select Case config.CtrlAcesso
                Case SCtrlAcesso.ccaLivreTodos
                    stuC7X.ControleAcesso = ControleAcesso7x.LivreparaTodos
                Case SCtrlAcesso.ccaLivreNaoCadastrados
                    stuC7X.ControleAcesso = ControleAcesso7x.Livreparanãocadastrados
                Case SCtrlAcesso.ccaBloqNaoCadastrados
                    stuC7X.ControleAcesso = ControleAcesso7x.Bloquearnãocadastrados
            End Select

            stuC7X.SomAoDigitar = CBool(config.Controles.Touch)
            stuC7X.Digitais1p1 = CBool(config.Controles.Digitais11)
            stuC7X.Digitos = config.NumDigitos
            stuC7X.DigitosAutomaticos = CBool(config.CodigoBarras.DigitosAutomatico)
            stuC7X.EntradaViaTeclado = config.Teclado
            stuC7X.Funcoes = CBool(config.Controles.FuncoesEspecificas)
            stuC7X.HibernarTempo = config.AutoOff.Tempo
            stuC7X.Leitor1 = config.Leitores.Leitor1
            stuC7X.Leitor2 = config.Leitores.Leitor2
            stuC7X.Leitor3 = config.Leitores.Leitor3
            stuC7X.LeitorasNDigitais = CBool(config.Controles.LeitorDigitalFree)
            stuC7X.LetrasCrachas = CBool(config.CodigoBarras.Letras)
            stuC7X.LiberarAmbos = CBool(config.Controles.CatBioLiberaAmbos)
            stuC7X.Master = CBool(config.CtrlAcessoEx.AtivarMaster)

            ' Four kernel communication modes map one to one onto ModoCom7x.
            Select Case config.ModoComunicacao
                Case SModoComunicacao.cmcOffline
                    stuC7X.ModoComunicacao = ModoCom7x.Offline
                Case SModoComunicacao.cmcOnline
                    stuC7X.ModoComunicacao = ModoCom7x.Online
                Case SModoComunicacao.cmcOnOff
                    stuC7X.ModoComunicacao = ModoCom7x.OnOff
                Case SModoComunicacao.cmcOnOffCtrl
                    stuC7X.ModoComunicacao = ModoCom7x.OnOffCtrl
            End Select


            ' Recording mode maps one to one. An unmatched value keeps the earlier ModoGravacao.
            Select Case config.CtrlAcessoEx.Gravacao
                Case SGravacao.cgBloqueados
                    stuC7X.ModoGravacao = ModoGravacao7x.GravarBloqueados
                Case SGravacao.cgLiberados
                    stuC7X.ModoGravacao = ModoGravacao7x.GravarLiberados
                Case SGravacao.cgNaoGravar
                    stuC7X.ModoGravacao = ModoGravacao7x.NaoGravar
                Case SGravacao.cgTodos
                    stuC7X.ModoGravacao = ModoGravacao7x.GravarTodos
            End Select

            stuC7X.OcultarDigitos = CBool(config.CodigoBarras.OcultarDigitos)
            stuC7X.PadraoD = CBool(config.CodigoBarras.PadraoD)
            stuC7X.PadraoT = CBool(config.CodigoBarras.PadraoT)
            stuC7X.Rele1Acionamento = config.Reles.Rele1.Status

            ' NA is True only for a normally open relay. Any other contact type gives False, and
            ' the same rule repeats for relays 2 to 5.
            If config.Reles.Rele1.TipoNANF = Kernel7x.SReleNANF.crnNormalAberto Then
                stuC7X.Rele1NA = True
            Else
                stuC7X.Rele1NA = False
            End If

            stuC7X.Rele1Tempo = config.Reles.Rele1.Tempo
            stuC7X.Rele2Acionamento = config.Reles.Rele2.Status

            If config.Reles.Rele2.TipoNANF = Kernel7x.SReleNANF.crnNormalAberto Then
                stuC7X.Rele2NA = True
            Else
                stuC7X.Rele2NA = False
            End If

            stuC7X.Rele2Tempo = config.Reles.Rele2.Tempo

            ' For relay 3 alone, the pictogram-safe status is stored as 0. Every other status is
            ' copied unchanged, as relays 1, 2, 4 and 5 always are.
            If config.Reles.Rele3.Status = Kernel7x.SReleStatus.crsPictogramaCofre Then
                stuC7X.Rele3Acionamento = 0
            Else
                stuC7X.Rele3Acionamento = config.Reles.Rele3.Status
            End If

            If config.Reles.Rele3.TipoNANF = Kernel7x.SReleNANF.crnNormalAberto Then
                stuC7X.Rele3NA = True
            Else
                stuC7X.Rele3NA = False
            End If

            stuC7X.Rele3Tempo = config.Reles.Rele3.Tempo
            stuC7X.Rele4Acionamento = config.Reles.Rele4.Status

            If config.Reles.Rele4.TipoNANF = Kernel7x.SReleNANF.crnNormalAberto Then
                stuC7X.Rele4NA = True
            Else
                stuC7X.Rele4NA = False
            End If

            stuC7X.Rele4Tempo = config.Reles.Rele4.Tempo
            stuC7X.Rele5Acionamento = config.Reles.Rele5.Status

            If config.Reles.Rele5.TipoNANF = Kernel7x.SReleNANF.crnNormalAberto Then
                stuC7X.Rele5NA = True
            Else
                stuC7X.Rele5NA = False
            End If

            stuC7X.Rele5Tempo = config.Reles.Rele5.Tempo
            stuC7X.RevistaPercentual = config.Revista.PercentRevista
            stuC7X.RevistaTipo = config.Revista.Tipo
            stuC7X.Selecionados = config.DigitosSel.Selecionados
            stuC7X.Senha = config.Senha
            stuC7X.Sensor1Ativar = CBool(config.Sensores.Sensor1.Habilitado)
            stuC7X.Sensor1Porta = CBool(config.Sensores.Sensor1.Porta)
            ' Builds a text of one character group per relay, in order 1 to 5, by appending each
            ' relay flag times -1. With a VB True (-1) a set relay gives 1 and a clear one 0, so
            ' relays 1 and 3 set yield "10100".
            stuC7X.Sensor1Reles = config.Sensores.Sensor1.Rele1 * -1
            stuC7X.Sensor1Reles &= config.Sensores.Sensor1.Rele2 * -1
            stuC7X.Sensor1Reles &= config.Sensores.Sensor1.Rele3 * -1
            stuC7X.Sensor1Reles &= config.Sensores.Sensor1.Rele4 * -1
            stuC7X.Sensor1Reles &= config.Sensores.Sensor1.Rele5 * -1
            stuC7X.Sensor2Ativar = CBool(config.Sensores.Sensor2.Habilitado)
            stuC7X.Sensor2Porta = CBool(config.Sensores.Sensor2.Porta)
            ' Same five-relay encoding as for sensor 1.
            stuC7X.Sensor2Reles = config.Sensores.Sensor2.Rele1 * -1
            stuC7X.Sensor2Reles &= config.Sensores.Sensor2.Rele2 * -1
            stuC7X.Sensor2Reles &= config.Sensores.Sensor2.Rele3 * -1
            stuC7X.Sensor2Reles &= config.Sensores.Sensor2.Rele4 * -1
            stuC7X.Sensor2Reles &= config.Sensores.Sensor2.Rele5 * -1
            stuC7X.Sinalizar50 = CBool(config.CtrlAcessoEx.Sinaliza50Percent)
            stuC7X.TratarPeriodoBloqueio = CBool(config.Controles.BloqueiaPeriodo)
            stuC7X.Visitantes = CBool(config.Controles.Visitantes)
            stuC7X.TimeoutProcessamento = config.ControleTempos.ProcessamentoOnline
            stuC7X.LatenciaOffline = config.ControleTempos.LatenciaOffline

            ' Only these three arm statuses are mapped. Any other giro value, including the
            ' default left when the device is not a turnstile, keeps the previous
            ' TipoLiberacaoBraco.
            If giro = SStatusGiro.csgBloqueada Then
                stuC7X.TipoLiberacaoBraco = TipoLiberacaoBraco.BracosTravados
            ElseIf giro = SStatusGiro.csgLibEntradaForever Then
                stuC7X.TipoLiberacaoBraco = TipoLiberacaoBraco.EntradaSempreLiberada
            ElseIf giro = SStatusGiro.csgLibSaidaForever Then
                stuC7X.TipoLiberacaoBraco = TipoLiberacaoBraco.SaidaSempreLiberada
            End If


            ' The whole stuC7X is serialized, so message fields last filled by RecebeMsgPadrao are
            ' carried along unchanged.
            DadosEquip.Config = RetornaString(stuC7X)

        Catch ex As Exception
            ' The exception is logged and the link closed if owned. The message joins two
            ' translated fragments with ex.Message.
            GravaErro(minhaSESSAO, ex)
            If ComunicandoServidor = False Then
                Desconectar(False)
            End If
            resp_config.ErroComunicacao = True
            resp_config.MensagemErro = (minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " _
                                        & minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message)
        End Try

        Return resp_config
    End Function

    ''' <summary>
    ''' Reads the DSP settings into the ByRef pConfigBio fields, retrying while pConfigBio.Status
    ''' stays False.
    ''' </summary>
    Public Function RecebeConfigBioS(DadosEquip As Equipamentos.stuEQUIPAMENTO, ByRef pConfigBio As ConfigBio) As Boolean
        stuEQUIP = DadosEquip
        Dim tentativas As Integer
        Try
            If ComunicandoServidor = False Then
                If Conectar() = False Then
                    Return False
                End If
                If AguardaSincronia() = False Then
                    Return False
                End If
            End If

            ' tentativas starts at 0 and is tested before incrementing, so there are at most four
            ' calls (tentativas 1 to 4). If Status is already True on entry, no call is made at
            ' all.
            Do While Not pConfigBio.Status And tentativas <= 3
                tentativas += 1
                mKernel.RecebeConfigDSP(H7xThread, pConfigBio.NivelSeguranca, pConfigBio.Velocidade, pConfigBio.Sensibilidade, pConfigBio.QualidadeImagem, pConfigBio.CondicaoIluminacao, pConfigBio.Status)
                ' Cancel is checked after each attempt and ends the method with False, closing the
                ' link if owned.
                If _cancelar_op Then
                    If ComunicandoServidor = False Then
                        Desconectar(False)
                    End If
                    Return False
                End If
            Loop

            If ComunicandoServidor = False Then
                Desconectar(False)
            End If

            ' True means only that no connection failure, cancel or exception occurred. The caller
            ' must read pConfigBio.Status to know whether the settings actually arrived.
            Return True
        Catch ex As Exception
            ' Logged like the other methods, then reported as False.
            GravaErro(minhaSESSAO, ex)
            If ComunicandoServidor = False Then
                Desconectar(False)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This sends the pConfigBio settings to the biometric reader. It returns False on a connection
    ''' or sync failure, when the reader does not take the settings, or on an exception.
    ''' </summary>
    Public Function EnviaConfigBioS(DadosEquip As Equipamentos.stuEQUIPAMENTO, ByRef pConfigBio As ConfigBio) As Boolean
        stuEQUIP = DadosEquip
        Try
            If ComunicandoServidor = False Then
                If Conectar() = False Then
                    Return False
                End If
                If AguardaSincronia() = False Then
                    Return False
                End If
            End If

            ' The kernel's Boolean result is held until after the disconnect and returned as is.
            Dim result = mKernel.EnviaConfigDSP(H7xThread, pConfigBio.NivelSeguranca, pConfigBio.Velocidade, pConfigBio.Sensibilidade, pConfigBio.QualidadeImagem, pConfigBio.CondicaoIluminacao)

            If ComunicandoServidor = False Then
                Desconectar(False)
            End If

            Return result
        Catch ex As Exception
            ' Exceptions are not passed to GravaErro here; they only turn into False.
            If ComunicandoServidor = False Then
                Desconectar(False)
            End If
            Return False
        End Try
    End Function

#End Region

#Region "Formatacao"

    ''' <summary>
    ''' Reads the device memory partition and converts each area's start address into the size of
    ''' that area, written back into MHenry.
    ''' </summary>
    Public Function VerificaFormatacao(DadosEquip As Equipamentos.stuEQUIPAMENTO, ByRef MHenry As MemoriaHenry7x) As Boolean
        stuEQUIP = DadosEquip

        Try
            If Not ComunicandoServidor Then
                If Not Conectar() Then Return False
                If Not AguardaSincronia() Then Return False
            End If

            ' Each field receives the start address of its area. The areas lie in the order
            ' Funcoes, Feriados, Acionamentos, ListaAcesso, Periodos, Horarios, MsgEspecifica,
            ' Registros, the same order EnviaFormatacao allocates.
            mKernel.RecebeParticionamento(H7xThread, MHenry.Funcoes, MHenry.Feriados, MHenry.Acionamentos, MHenry.ListaAcesso, MHenry.Periodos, MHenry.Horarios,
                                          MHenry.MsgEspecifica, MHenry.Registros)

            ' A zero address means the area is absent. Filling backward from Registros gives it
            ' the next area's start, so its size comes out 0. For example, Feriados = 0 with
            ' Acionamentos = 700 becomes 700, giving a size of 0.
            If MHenry.MsgEspecifica = 0 Then MHenry.MsgEspecifica = MHenry.Registros
            If MHenry.Horarios = 0 Then MHenry.Horarios = MHenry.MsgEspecifica
            If MHenry.Periodos = 0 Then MHenry.Periodos = MHenry.Horarios
            If MHenry.ListaAcesso = 0 Then MHenry.ListaAcesso = MHenry.Periodos
            If MHenry.Acionamentos = 0 Then MHenry.Acionamentos = MHenry.ListaAcesso
            If MHenry.Feriados = 0 Then MHenry.Feriados = MHenry.Acionamentos
            If MHenry.Funcoes = 0 Then MHenry.Funcoes = MHenry.Feriados
            ' 65023 equals 65535 minus the 512-byte start used by EnviaFormatacao.
            MHenry.TotalMemoria = 65023
            ' Each size is the next area's start minus its own. The order matters because every
            ' line reads a field that is still an address, for example Feriados 600 minus Funcoes
            ' 512 gives 88.
            MHenry.Funcoes = MHenry.Feriados - MHenry.Funcoes
            MHenry.Feriados = MHenry.Acionamentos - MHenry.Feriados
            MHenry.Acionamentos = MHenry.ListaAcesso - MHenry.Acionamentos
            MHenry.ListaAcesso = MHenry.Periodos - MHenry.ListaAcesso
            MHenry.Periodos = MHenry.Horarios - MHenry.Periodos
            MHenry.Horarios = MHenry.MsgEspecifica - MHenry.Horarios
            MHenry.MsgEspecifica = MHenry.Registros - MHenry.MsgEspecifica
            ' The record area runs from its start to the top address 65535.
            MHenry.Registros = 65535 - MHenry.Registros

            If Not ComunicandoServidor Then
                Desconectar(False)
            End If

            Return True

        Catch ex As Exception
            If Not ComunicandoServidor Then
                Desconectar(False)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Turns the area sizes in CFGMem7x into start addresses and sends the new partition to the
    ''' device.
    ''' </summary>
    Public Function EnviaFormatacao(DadosEquip As Equipamentos.stuEQUIPAMENTO, CFGMem7x As MemoriaHenry7x) As stuRESPOSTA_OFFLINE
        Dim resposta As New stuRESPOSTA_OFFLINE
        stuEQUIP = DadosEquip
        If ComunicandoServidor = False Then
            If Conectar() = False Then
                resposta.ErroComunicacao = True
                If versao_incorreta Then
                    resposta.MensagemErro = minhaSESSAO.TraduzPalavra("O sistema teve que configurar o Windows para poder comunicar com o equipamento. Reinicie o sistema para que seja possível fazer a comunicação.")
                Else
                    resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível conectar com o equipamento")
                End If
                Return resposta
            End If
            If AguardaSincronia() = False Then
                resposta.ErroComunicacao = True
                resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível sincronizar comunicação GPRS")
                Return resposta
            End If
        End If

        Try
            ' The configuration upload must succeed before partitioning is attempted. Otherwise
            ' RetornaErro's message is returned.
            If mKernel.RecebeConfiguracao(H7xThread) = False Then
                resposta.ErroComunicacao = True
                resposta.MensagemErro = RetornaErro()

                If ComunicandoServidor = False Then
                    Desconectar(False)
                End If

                Return resposta
            End If

            If _cancelar_op Then
                resposta.ErroComunicacao = True
                resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Operação cancelada pelo usuário")

                If ComunicandoServidor = False Then
                    Desconectar(False)
                End If

                Return resposta
            End If

            ' Allocation starts at address 512. Each non-zero area gets posAtual as its start,
            ' then advances by the span the kernel's SR function returns for the requested count.
            ' With Funcoes = 10 and SRFuncoes returning 200, Funcoes becomes 512 and the next area
            ' starts at 712.
            Dim posAtual As Integer = 512
            Dim posCalc As Integer = posAtual

            ' An area left at 0 stays 0, which VerificaFormatacao later reads back as an empty
            ' area.
            If CFGMem7x.Funcoes <> 0 Then
                posCalc = posAtual + mKernel.SRFuncoes(CFGMem7x.Funcoes)
                CFGMem7x.Funcoes = posAtual
                posAtual = posCalc
            End If

            If CFGMem7x.Feriados <> 0 Then
                posCalc = posAtual + mKernel.SRFeriados(CFGMem7x.Feriados)
                CFGMem7x.Feriados = posAtual
                posAtual = posCalc
            End If

            If CFGMem7x.Acionamentos <> 0 Then
                posCalc = posAtual + mKernel.SRAcionamentos(CFGMem7x.Acionamentos)
                CFGMem7x.Acionamentos = posAtual
                posAtual = posCalc
            End If

            If CFGMem7x.ListaAcesso <> 0 Then
                posCalc = posAtual + mKernel.SRListaAcesso(CFGMem7x.ListaAcesso)
                CFGMem7x.ListaAcesso = posAtual
                posAtual = posCalc
            End If

            If CFGMem7x.Periodos <> 0 Then
                posCalc = posAtual + mKernel.SRPeriodos(CFGMem7x.Periodos)
                CFGMem7x.Periodos = posAtual
                posAtual = posCalc
            End If

            ' The span of the schedule area also depends on the event counts per schedule and per
            ' scale.
            If CFGMem7x.Horarios <> 0 Then
                posCalc = posAtual + mKernel.SRHorariosEscalas(CFGMem7x.Horarios,
                                                               CFGMem7x.EvPerHorario, CFGMem7x.EvEscalas,
                                                               CFGMem7x.EvHorEscalas)
                CFGMem7x.Horarios = posAtual
                posAtual = posCalc
            End If

            If CFGMem7x.MsgEspecifica <> 0 Then
                posCalc = posAtual + mKernel.SRMsgEspecifica(CFGMem7x.MsgEspecifica, CFGMem7x.EvMatPorMSG)
                CFGMem7x.MsgEspecifica = posAtual
                posAtual = posCalc
            End If

            ' Records take everything from the end of the last allocated area onward.
            CFGMem7x.Registros = posAtual

            ' On failure RetornaErro gives the message. On success ErroComunicacao and
            ' MensagemErro are reset explicitly.
            If mKernel.EnviaParticionamento(H7xThread, CFGMem7x.Funcoes, CFGMem7x.Feriados, CFGMem7x.Acionamentos,
                                            CFGMem7x.ListaAcesso,
                                            CFGMem7x.Periodos, CFGMem7x.Horarios, CFGMem7x.MsgEspecifica,
                                            CFGMem7x.Registros) = False Then
                resposta.ErroComunicacao = True
                resposta.MensagemErro = RetornaErro()
            Else
                resposta.ErroComunicacao = False
                resposta.MensagemErro = ""
            End If


        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            resposta.ErroComunicacao = True
            resposta.MensagemErro = (minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " _
                                     & minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message)
        End Try

        ' The single disconnect point for the success, send-failure and exception paths. The early
        ' returns inside the Try close the link themselves.
        If ComunicandoServidor = False Then
            Desconectar(False)
        End If

        Return resposta
    End Function

#End Region

#Region "Mensagens"

    ''' <summary>
    ''' Reads the standard, entry and exit messages. Their text lines go straight into the stuC7X
    ''' fields passed ByRef, while the styles and display times are mapped into stuC7X and
    ''' serialized into DadosEquip.Config.
    ''' </summary>
    Public Function RecebeMsgPadrao(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE
        Dim resp_config As New stuRESPOSTA_OFFLINE

        stuEQUIP = DadosEquip

        If ComunicandoServidor = False Then
            If Conectar() = False Then
                resp_config.ErroComunicacao = True
                If versao_incorreta Then
                    resp_config.MensagemErro = minhaSESSAO.TraduzPalavra("O sistema teve que configurar o Windows para poder comunicar com o equipamento. Reinicie o sistema para que seja possível fazer a comunicação.")
                Else
                    resp_config.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível conectar com o equipamento")
                End If
                Return resp_config
            End If
            If AguardaSincronia() = False Then
                resp_config.ErroComunicacao = True
                resp_config.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível sincronizar comunicação GPRS")
                Return resp_config
            End If
        End If

        Try
            Dim pEstiloP As Kernel7x.SMsgEstilo = Nothing
            Dim pEstiloE As Kernel7x.SMsgEstilo = Nothing
            Dim pEstiloS As Kernel7x.SMsgEstilo = Nothing
            ' Nothing on Byte and Boolean gives 0 and False, so pOK stays False unless the kernel
            ' sets it.
            Dim pTempoE As Byte = Nothing
            Dim pTempoS As Byte = Nothing
            Dim pOleds As Byte = Nothing
            Dim pOK As Boolean = Nothing

            mKernel.RecebeMsgPadrao(H7xThread, pEstiloP, pEstiloE, pEstiloS, stuC7X.MSGPadraoLinha1,
                                    stuC7X.MSGPadraoLinha2, stuC7X.MSGEntradaLinha1, stuC7X.MSGEntradaLinha2,
                                    stuC7X.MSGSaidaLinha1, stuC7X.MSGSaidaLinha2, pOleds, pTempoE, pTempoS, pOK)

            If _cancelar_op Then
                resp_config.ErroComunicacao = True
                resp_config.MensagemErro = minhaSESSAO.TraduzPalavra("Operação cancelada pelo usuário")

                If ComunicandoServidor = False Then
                    Desconectar(False)
                End If

                Return resp_config
            End If

            ' Styles, times and DadosEquip.Config are updated only when the kernel reports
            ' success.
            If pOK Then
                ' The standard message has three styles (0 to 2), while entry and exit have five
                ' (0 to 4). DataHora is therefore 1 here but 2 for entry and exit.
                Select Case pEstiloP
                    Case Kernel7x.SMsgEstilo.cmeDesativada
                        stuC7X.MSGPadraoEstilo = 0
                    Case Kernel7x.SMsgEstilo.cmeDataHora
                        stuC7X.MSGPadraoEstilo = 1
                    Case Kernel7x.SMsgEstilo.cmePersonalizada
                        stuC7X.MSGPadraoEstilo = 2
                End Select

                Select Case pEstiloE
                    Case Kernel7x.SMsgEstilo.cmeDesativada
                        stuC7X.MSGEntradaEstilo = 0
                    Case Kernel7x.SMsgEstilo.cmeMatricula
                        stuC7X.MSGEntradaEstilo = 1
                    Case Kernel7x.SMsgEstilo.cmeDataHora
                        stuC7X.MSGEntradaEstilo = 2
                    Case Kernel7x.SMsgEstilo.cmePersonalizada
                        stuC7X.MSGEntradaEstilo = 3
                    Case Kernel7x.SMsgEstilo.cmeSaudacao
                        stuC7X.MSGEntradaEstilo = 4
                End Select

                Select Case pEstiloS
                    Case Kernel7x.SMsgEstilo.cmeDesativada
                        stuC7X.MSGSaidaEstilo = 0
                    Case Kernel7x.SMsgEstilo.cmeMatricula
                        stuC7X.MSGSaidaEstilo = 1
                    Case Kernel7x.SMsgEstilo.cmeDataHora
                        stuC7X.MSGSaidaEstilo = 2
                    Case Kernel7x.SMsgEstilo.cmePersonalizada
                        stuC7X.MSGSaidaEstilo = 3
                    Case Kernel7x.SMsgEstilo.cmeSaudacao
                        stuC7X.MSGSaidaEstilo = 4
                End Select

                stuC7X.MSGEntradaTempo = pTempoE
                stuC7X.MSGSaidaTempo = pTempoS
                ' Serializes all of stuC7X, so the general settings last filled by
                ' RecebeConfiguracoes go along with the messages.
                DadosEquip.Config = RetornaString(stuC7X)
            Else
                ' When pOK is False, DadosEquip.Config is left unchanged and RetornaErro gives the
                ' message.
                resp_config.ErroComunicacao = True
                resp_config.MensagemErro = RetornaErro()
            End If
        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            resp_config.ErroComunicacao = True
            resp_config.MensagemErro = (minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " _
                                        & minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message)
        End Try

        ' The single disconnect point for the success, failure and exception paths. The cancel
        ' branch disconnects on its own.
        If ComunicandoServidor = False Then
            Desconectar(False)
        End If

        Return resp_config
    End Function

#End Region

End Class
