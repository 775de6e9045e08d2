' Pushes a full set of terminal settings to a 7x device and checks whether the device holds
' records. EnviaConfiguracoes first reads the device's current configuration through mKernel and
' RecebeConfigDoAlternativo. It then overlays the values held in the shared stuC7X and stuEQUIP
' fields, stages each settings group with the mKernel cfg_set calls, and commits them with
' EnviaConfiguracao; for turnstiles it then sends the arm release mode. Both methods open and
' close the connection themselves only when ComunicandoServidor is False, and they pass the shared
' H7xThread to every device exchange.
Partial Public Class Henry7x
    Implements IEquipamentoOffline, IDisposable

    ''' <summary>
    ''' Outcome travels in a stuRESPOSTA_OFFLINE: ErroComunicacao True means the settings may not
    ''' have reached the device, and MensagemErro then holds a translated or device-supplied text.
    ''' Connection, Card V digit validation, user cancellation and exceptions each end the call
    ''' early with ErroComunicacao set.
    ''' </summary>
    Public Function EnviaConfiguracoes(ByVal DadosEquip As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE Implements IEquipamentoOffline.EnviaConfiguracoes
        Dim resposta As stuRESPOSTA_OFFLINE = New stuRESPOSTA_OFFLINE
        Dim configuracao As Kernel7x.SConfiguracao = New Kernel7x.SConfiguracao
        ' Kept in the shared field because later steps read stuEQUIP.Tipo and stuEQUIP.Catraca
        ' from the field rather than from the argument.
        stuEQUIP = DadosEquip
        Dim existem_registros As Boolean
        Dim bSts As Kernel7x.SStatusGiro
        Dim Digitos As Integer
        ' With ComunicandoServidor True the connection is already managed outside, so this method
        ' neither connects nor disconnects; every Desconectar below is guarded by the same test.
        If Not ComunicandoServidor Then
            If Not Conectar() Then
                resposta.ErroComunicacao = True
                ' versao_incorreta picks the message: it asks for a restart instead of reporting a
                ' plain connection failure.
                If versao_incorreta Then
                    resposta.MensagemErro = minhaSESSAO.TraduzPalavra("O sistema teve que configurar o Windows para poder comunicar com o equipamento. Reinicie o sistema para que seja possível fazer a comunicação.", False, False)
                Else
                    resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível conectar com o equipamento", False, False)
                End If
                Return resposta
            ElseIf Not AguardaSincronia() Then
                resposta.ErroComunicacao = True
                resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível sincronizar comunicação GPRS", False, False)
                Return resposta
            End If
        End If
        If configuracao.CodigoBarras.DigitosAutomatico Then configuracao.NumDigitos = 20

        ' Card V accepts only 3 to 8 effective digits; each three characters of Selecionados
        ' remove one digit, using integer division. Example: Digitos 10 with a 9-character
        ' Selecionados gives 10 - 3 = 7, accepted; Digitos 12 with 3 characters gives 11,
        ' rejected. ESPECIAL_PROC_SP skips this check.
        If stuEQUIP.Tipo = Equipamentos.TipoEquipamento.Card_V And Not ESPECIAL_PROC_SP Then
            Digitos = stuC7X.Digitos
            Digitos -= (stuC7X.Selecionados.Length \ 3)
            If Digitos < 3 Or Digitos > 8 Then
                ' The connection was opened above, so it is closed before the early return.
                If Not ComunicandoServidor Then Desconectar(False)

                resposta.ErroComunicacao = True
                resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Número de digitos incompatível com modelo. O Card V deve possuir entre 3 e 8 digitos válidos.", False, False)
                Return resposta
            End If
        End If
        Try
            ' The device's current configuration is read first, so any setting not overwritten
            ' below is sent back unchanged.
            resposta.ErroComunicacao = Not mKernel.RecebeConfiguracao(H7xThread)
            If resposta.ErroComunicacao Then
                resposta.MensagemErro = RetornaErro()
                If Not ComunicandoServidor Then Desconectar(False)
                Return resposta
            End If
            ' Cancellation is polled only between device exchanges, so a request made during
            ' RecebeConfiguracao takes effect here.
            If _cancelar_op Then
                resposta.ErroComunicacao = True
                resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Operação cancelada pelo usuário", False, False)
                If Not ComunicandoServidor Then Desconectar(False)
                Return resposta
            End If
            ' Replaces the freshly created structure, discarding the DigitosAutomatico adjustment
            ' made before the Try.
            configuracao = RecebeConfigDoAlternativo() 'Preenche configSTC7x com as configurações atuais
            ' True only when the device already holds records and the requested digit count
            ' differs from the device's. Example: device at 8 digits, stuC7X.Digitos 10, records
            ' present gives True. Because And does not short-circuit, ExistemRegistros is always
            ' called.
            existem_registros = (mKernel.ExistemRegistros(H7xThread) And (stuC7X.Digitos <> configuracao.NumDigitos))
            If _cancelar_op Then
                resposta.ErroComunicacao = True
                resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Operação cancelada pelo usuário", False, False)
                If Not ComunicandoServidor Then Desconectar(False)
                Return resposta
            End If
            ' When existem_registros is True, the digit count, barcode options and selected digits
            ' keep the values read from the device, so stored records are not reinterpreted with a
            ' different length. All other groups are still overwritten.
            If Not existem_registros Then
                configuracao.NumDigitos = stuC7X.Digitos
                configuracao.CodigoBarras.PadraoD = stuC7X.PadraoD
                configuracao.CodigoBarras.PadraoT = stuC7X.PadraoT
                ' Free pattern is on only when neither the D nor the T pattern is selected.
                If Not stuC7X.PadraoD And Not stuC7X.PadraoT Then configuracao.CodigoBarras.PadraoLivre = True Else configuracao.CodigoBarras.PadraoLivre = False
                configuracao.CodigoBarras.Letras = stuC7X.LetrasCrachas
                configuracao.CodigoBarras.DigitosAutomatico = stuC7X.DigitosAutomaticos
                configuracao.CodigoBarras.OcultarDigitos = stuC7X.OcultarDigitos
                configuracao.DigitosSel.Selecionados = stuC7X.Selecionados
            End If
            ' These Select Case blocks have no Case Else: an out-of-range code leaves the value
            ' read from the device in place instead of failing.
            Select Case stuC7X.ModoComunicacao
                Case 0 : configuracao.ModoComunicacao = Kernel7x.SModoComunicacao.cmcOffline
                Case 1 : configuracao.ModoComunicacao = Kernel7x.SModoComunicacao.cmcOnline
                Case 2 : configuracao.ModoComunicacao = Kernel7x.SModoComunicacao.cmcOnOff
                Case 3 : configuracao.ModoComunicacao = Kernel7x.SModoComunicacao.cmcOnOffCtrl
            End Select

            Select Case stuC7X.EntradaViaTeclado
                Case 0 : configuracao.Teclado = Kernel7x.STeclado.ctDesativado
                Case 1 : configuracao.Teclado = Kernel7x.STeclado.ctPerguntaES
                Case 2 : configuracao.Teclado = Kernel7x.STeclado.ctLeitor1
                Case 3 : configuracao.Teclado = Kernel7x.STeclado.ctLeitor2
                Case 4 : configuracao.Teclado = Kernel7x.STeclado.ctLeitor3Bio
                Case 5 : configuracao.Teclado = Kernel7x.STeclado.ctAtalhoFuncoes
            End Select
            '                                  Forma de Leitura:
            configuracao.Leitores.Leitor1 = RetornaSLeitor(stuC7X.Leitor1)
            configuracao.Leitores.Leitor2 = RetornaSLeitor(stuC7X.Leitor2)
            configuracao.Leitores.Leitor3 = RetornaSLeitor(stuC7X.Leitor3)

            Select Case stuC7X.ControleAcesso
                Case 0 : configuracao.CtrlAcesso = Kernel7x.SCtrlAcesso.ccaLivreTodos
                Case 1 : configuracao.CtrlAcesso = Kernel7x.SCtrlAcesso.ccaLivreNaoCadastrados
                Case 2 : configuracao.CtrlAcesso = Kernel7x.SCtrlAcesso.ccaBloqNaoCadastrados
            End Select

            configuracao.CtrlAcessoEx.AtivarMaster = stuC7X.Master
            ' Turnstile presence comes from the equipment record, not from stuC7X.
            configuracao.CtrlAcessoEx.Catraca = stuEQUIP.Catraca
            configuracao.CtrlAcessoEx.CatracaInvertida = stuC7X.CatracaInvertida
            configuracao.CtrlAcessoEx.CatracaDupla = stuC7X.CatracaDuploAc
            Select Case stuC7X.ModoGravacao
                Case ModoGravacao7x.NaoGravar : configuracao.CtrlAcessoEx.Gravacao = Kernel7x.SGravacao.cgNaoGravar
                Case ModoGravacao7x.GravarTodos : configuracao.CtrlAcessoEx.Gravacao = Kernel7x.SGravacao.cgTodos
                Case ModoGravacao7x.GravarBloqueados : configuracao.CtrlAcessoEx.Gravacao = Kernel7x.SGravacao.cgBloqueados
                Case ModoGravacao7x.GravarLiberados : configuracao.CtrlAcessoEx.Gravacao = Kernel7x.SGravacao.cgLiberados
            End Select
            ' A password counts as set only if something remains after TiraZerosEsquerda, so "000"
            ' and Nothing both clear the flag. The field receives 0 or True, relying on implicit
            ' conversion.
            If stuC7X.Senha Is Nothing OrElse TiraZerosEsquerda(stuC7X.Senha).Length = 0 Then
                configuracao.CtrlAcessoEx.SenhaPadraoHenry = 0
            Else
                configuracao.CtrlAcessoEx.SenhaPadraoHenry = True
            End If
            configuracao.CtrlAcessoEx.Sinaliza50Percent = stuC7X.Sinalizar50
            configuracao.Controles.BiometriaOnline = stuC7X.BiometriaOnline
            configuracao.Controles.BloqueiaPeriodo = stuC7X.TratarPeriodoBloqueio
            configuracao.Controles.CatBioLiberaAmbos = stuC7X.LiberarAmbos
            configuracao.Controles.Digitais11 = stuC7X.Digitais1p1
            configuracao.Controles.FuncoesEspecificas = stuC7X.Funcoes
            configuracao.Controles.LeitorDigitalFree = stuC7X.LeitorasNDigitais
            configuracao.Controles.Touch = stuC7X.SomAoDigitar
            configuracao.Controles.Visitantes = stuC7X.Visitantes
            Select Case stuC7X.AutoOn
                Case 0 : configuracao.Controles.AutoOn = Kernel7x.SAutoOn.caoDesativado
                Case 1 : configuracao.Controles.AutoOn = Kernel7x.SAutoOn.caoOffboard
                Case 2 : configuracao.Controles.AutoOn = Kernel7x.SAutoOn.caoOnboard
            End Select
            ' Each relay gets the same treatment: acionamento mapped by RetornaSReleStatus, NA
            ' True meaning normally open and False normally closed, and the time copied as is.
            configuracao.Reles.Rele1.Status = RetornaSReleStatus(stuC7X.Rele1Acionamento)
            If stuC7X.Rele1NA Then configuracao.Reles.Rele1.TipoNANF = Kernel7x.SReleNANF.crnNormalAberto Else configuracao.Reles.Rele1.TipoNANF = Kernel7x.SReleNANF.crnNormalFechado
            configuracao.Reles.Rele1.Tempo = stuC7X.Rele1Tempo
            configuracao.Reles.Rele2.Status = RetornaSReleStatus(stuC7X.Rele2Acionamento)
            If stuC7X.Rele2NA Then configuracao.Reles.Rele2.TipoNANF = Kernel7x.SReleNANF.crnNormalAberto Else configuracao.Reles.Rele2.TipoNANF = Kernel7x.SReleNANF.crnNormalFechado
            configuracao.Reles.Rele2.Tempo = stuC7X.Rele2Tempo
            configuracao.Reles.Rele3.Status = RetornaSReleStatus(stuC7X.Rele3Acionamento)
            If stuC7X.Rele3NA Then configuracao.Reles.Rele3.TipoNANF = Kernel7x.SReleNANF.crnNormalAberto Else configuracao.Reles.Rele3.TipoNANF = Kernel7x.SReleNANF.crnNormalFechado
            configuracao.Reles.Rele3.Tempo = stuC7X.Rele3Tempo
            configuracao.Reles.Rele4.Status = RetornaSReleStatus(stuC7X.Rele4Acionamento)
            If stuC7X.Rele4NA Then configuracao.Reles.Rele4.TipoNANF = Kernel7x.SReleNANF.crnNormalAberto Else configuracao.Reles.Rele4.TipoNANF = Kernel7x.SReleNANF.crnNormalFechado
            configuracao.Reles.Rele4.Tempo = stuC7X.Rele4Tempo
            configuracao.Reles.Rele5.Status = RetornaSReleStatus(stuC7X.Rele5Acionamento)
            If stuC7X.Rele5NA Then configuracao.Reles.Rele5.TipoNANF = Kernel7x.SReleNANF.crnNormalAberto Else configuracao.Reles.Rele5.TipoNANF = Kernel7x.SReleNANF.crnNormalFechado
            configuracao.Reles.Rele5.Tempo = stuC7X.Rele5Tempo
            Select Case stuC7X.RevistaTipo
                Case 0 : configuracao.Revista.Tipo = Kernel7x.STipoRevista.ctrDesativada
                Case 1 : configuracao.Revista.Tipo = Kernel7x.STipoRevista.ctrPercentagem
                Case 2 : configuracao.Revista.Tipo = Kernel7x.STipoRevista.ctrAleatoria
            End Select
            configuracao.Revista.PercentRevista = stuC7X.RevistaPercentual
            ' Same emptiness rule as above. With no password the menu flag is 0 and "0" is sent;
            ' otherwise the original string, leading zeros included, is sent.
            If stuC7X.Senha Is Nothing OrElse TiraZerosEsquerda(stuC7X.Senha).Length = 0 Then
                configuracao.SenhaMenu = 0
                configuracao.Senha = "0"
            Else
                configuracao.SenhaMenu = True
                configuracao.Senha = stuC7X.Senha
            End If
            ' Anti-passback values are copied straight from stuC7X without range checks.
            configuracao.AntiPassBack.Habilitado = stuC7X.AntiPassBack
            configuracao.AntiPassBack.EntradaSaida = stuC7X.AntiModoEntSai
            configuracao.AntiPassBack.Tempo = stuC7X.AntiTempoBloqueio
            'Sensor 1
            configuracao.Sensores.Sensor1.Habilitado = stuC7X.Sensor1Ativar
            ' Porta and Botao are kept mutually exclusive: the sensor is either a door sensor or a
            ' button.
            If stuC7X.Sensor1Porta Then configuracao.Sensores.Sensor1.Porta = True : configuracao.Sensores.Sensor1.Botao = False Else configuracao.Sensores.Sensor1.Porta = False : configuracao.Sensores.Sensor1.Botao = True
            ' Indices 0 to 4 select relays 1 to 5 from the Sensor1Reles value.
            configuracao.Sensores.Sensor1.Rele1 = RetornaSensorRele(0, stuC7X.Sensor1Reles)
            configuracao.Sensores.Sensor1.Rele2 = RetornaSensorRele(1, stuC7X.Sensor1Reles)
            configuracao.Sensores.Sensor1.Rele3 = RetornaSensorRele(2, stuC7X.Sensor1Reles)
            configuracao.Sensores.Sensor1.Rele4 = RetornaSensorRele(3, stuC7X.Sensor1Reles)
            configuracao.Sensores.Sensor1.Rele5 = RetornaSensorRele(4, stuC7X.Sensor1Reles)
            'Sensor 2
            configuracao.Sensores.Sensor2.Habilitado = stuC7X.Sensor2Ativar
            If stuC7X.Sensor2Porta Then configuracao.Sensores.Sensor2.Porta = True : configuracao.Sensores.Sensor2.Botao = False Else configuracao.Sensores.Sensor2.Porta = False : configuracao.Sensores.Sensor2.Botao = True
            configuracao.Sensores.Sensor2.Rele1 = RetornaSensorRele(0, stuC7X.Sensor2Reles)
            configuracao.Sensores.Sensor2.Rele2 = RetornaSensorRele(1, stuC7X.Sensor2Reles)
            configuracao.Sensores.Sensor2.Rele3 = RetornaSensorRele(2, stuC7X.Sensor2Reles)
            configuracao.Sensores.Sensor2.Rele4 = RetornaSensorRele(3, stuC7X.Sensor2Reles)
            configuracao.Sensores.Sensor2.Rele5 = RetornaSensorRele(4, stuC7X.Sensor2Reles)
            'Entra em modo de hibernação após os minutos informados.
            If stuC7X.HibernarTempo = 0 Then configuracao.AutoOff.Habilitado = False : configuracao.AutoOff.Tempo = 0 Else configuracao.AutoOff.Habilitado = True : configuracao.AutoOff.Tempo = stuC7X.HibernarTempo
            ' Company codes, rings to answer and access level are fixed constants, whatever stuC7X
            ' holds.
            configuracao.Empresas.Empresa1 = "000000"
            configuracao.Empresas.Empresa2 = "000000"
            configuracao.Empresas.Empresa3 = "000000"
            configuracao.Empresas.Empresa4 = "000000"
            configuracao.Empresas.Empresa5 = "000000"
            configuracao.ToquesAtender = 1
            configuracao.NivelAcesso = 0
            ' These calls load values into mKernel; the device receives them only through
            ' EnviaConfiguracao below, which takes nothing but the thread. A failure after this
            ' point leaves the device configuration unchanged.
            mKernel.cfg_setAntiPassBack(configuracao.AntiPassBack.Habilitado, configuracao.AntiPassBack.EntradaSaida, configuracao.AntiPassBack.Tempo)
            mKernel.cfg_setCodigoBarras(configuracao.CodigoBarras.PadraoD, configuracao.CodigoBarras.Letras, configuracao.CodigoBarras.PadraoLivre, configuracao.CodigoBarras.DigitosAutomatico, configuracao.CodigoBarras.PadraoT, configuracao.CodigoBarras.OcultarDigitos)
            ' The parentheses around SenhaMenu force it to be passed by value, so the call cannot
            ' write back into configuracao.
            mKernel.cfg_setConfig(configuracao.ModoComunicacao, configuracao.Teclado, configuracao.NumDigitos, configuracao.NivelAcesso, configuracao.ToquesAtender, configuracao.DigitosSel.Selecionados, (configuracao.SenhaMenu), configuracao.Senha, configuracao.CtrlAcesso)
            mKernel.cfg_setControles(configuracao.Controles.BloqueiaPeriodo, configuracao.Controles.BiometriaOnline, configuracao.Controles.FuncoesEspecificas, configuracao.Controles.CatBioLiberaAmbos, configuracao.Controles.Visitantes, configuracao.Controles.Touch, False, configuracao.Controles.AutoOn)
            ' LeitorDigitalFree is inverted before it is passed.
            mKernel.cfg_setControleLeitoras(Not CBool(configuracao.Controles.LeitorDigitalFree), configuracao.Controles.Digitais11)
            mKernel.cfg_setCtrlAcessoEx(configuracao.CtrlAcessoEx.Gravacao, configuracao.CtrlAcessoEx.AtivarMaster, configuracao.CtrlAcessoEx.Sinaliza50Percent, configuracao.CtrlAcessoEx.SenhaPadraoHenry, configuracao.CtrlAcessoEx.Catraca, configuracao.CtrlAcessoEx.CatracaInvertida, configuracao.CtrlAcessoEx.CatracaDupla)
            mKernel.cfg_setEmpresas(configuracao.Empresas.Empresa1, configuracao.Empresas.Empresa2, configuracao.Empresas.Empresa3, configuracao.Empresas.Empresa4, configuracao.Empresas.Empresa5)
            mKernel.cfg_setLeitores(configuracao.Leitores.Leitor1, configuracao.Leitores.Leitor2, configuracao.Leitores.Leitor3)
            ' Relay numbers are zero-based here: 0 is Rele1 and 4 is Rele5.
            mKernel.cfg_setReles(0, configuracao.Reles.Rele1.Status, configuracao.Reles.Rele1.TipoNANF, configuracao.Reles.Rele1.Tempo)
            mKernel.cfg_setReles(1, configuracao.Reles.Rele2.Status, configuracao.Reles.Rele2.TipoNANF, configuracao.Reles.Rele2.Tempo)
            mKernel.cfg_setReles(2, configuracao.Reles.Rele3.Status, configuracao.Reles.Rele3.TipoNANF, configuracao.Reles.Rele3.Tempo)
            mKernel.cfg_setReles(3, configuracao.Reles.Rele4.Status, configuracao.Reles.Rele4.TipoNANF, configuracao.Reles.Rele4.Tempo)
            mKernel.cfg_setReles(4, configuracao.Reles.Rele5.Status, configuracao.Reles.Rele5.TipoNANF, configuracao.Reles.Rele5.Tempo)
            mKernel.cfg_setRevista(configuracao.Revista.Tipo, configuracao.Revista.PercentRevista)
            mKernel.cfg_setSensores(0, configuracao.Sensores.Sensor1.Habilitado, configuracao.Sensores.Sensor1.Porta, configuracao.Sensores.Sensor1.Botao, configuracao.Sensores.Sensor1.Rele1, configuracao.Sensores.Sensor1.Rele2, configuracao.Sensores.Sensor1.Rele3, configuracao.Sensores.Sensor1.Rele4, configuracao.Sensores.Sensor1.Rele5)
            mKernel.cfg_setSensores(1, configuracao.Sensores.Sensor2.Habilitado, configuracao.Sensores.Sensor2.Porta, configuracao.Sensores.Sensor2.Botao, configuracao.Sensores.Sensor2.Rele1, configuracao.Sensores.Sensor2.Rele2, configuracao.Sensores.Sensor2.Rele3, configuracao.Sensores.Sensor2.Rele4, configuracao.Sensores.Sensor2.Rele5)
            ' Timeout and offline latency bypass configuracao and come directly from stuC7X.
            mKernel.cfg_setControleTempos(stuC7X.TimeoutProcessamento, stuC7X.LatenciaOffline)

            ' Commits everything staged above in one exchange; the arm mode is sent only when this
            ' succeeds.
            resposta.ErroComunicacao = Not mKernel.EnviaConfiguracao(H7xThread)
            If Not resposta.ErroComunicacao Then
                ' Only equipment flagged with a turnstile gets an arm release mode. If
                ' TipoLiberacaoBraco matches none of the three cases, bSts keeps its default
                ' value.
                If stuEQUIP.Catraca Then
                    If stuC7X.TipoLiberacaoBraco = TipoLiberacaoBraco.BracosTravados Then
                        bSts = Kernel7x.SStatusGiro.csgBloqueada
                    ElseIf stuC7X.TipoLiberacaoBraco = TipoLiberacaoBraco.EntradaSempreLiberada Then
                        bSts = Kernel7x.SStatusGiro.csgLibEntradaForever
                    ElseIf stuC7X.TipoLiberacaoBraco = TipoLiberacaoBraco.SaidaSempreLiberada Then
                        bSts = Kernel7x.SStatusGiro.csgLibSaidaForever
                    End If
                    ' Up to five attempts, with a five-second pause after each failure, including
                    ' the last. The worst case adds 25 seconds, and a final failure leaves
                    ' ErroComunicacao True.
                    For i As Integer = 1 To 5
                        resposta.ErroComunicacao = Not mKernel.EnviaTipoCatraca(H7xThread, bSts, 0)
                        If resposta.ErroComunicacao Then
                            Threading.Thread.Sleep(5000)
                        Else
                            Exit For
                        End If
                    Next
                End If
            End If
            ' Covers failure of either EnviaConfiguracao or the last turnstile attempt; the text
            ' comes from RetornaErro.
            If resposta.ErroComunicacao Then resposta.MensagemErro = RetornaErro()
        Catch ex As Exception
            ' Any exception is logged with the session and reported as a communication error that
            ' includes the exception message. Execution then falls through to the shared
            ' disconnect below.
            GravaErro(minhaSESSAO, ex)
            resposta.ErroComunicacao = True
            resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado", False, False) & " " & minhaSESSAO.TraduzPalavra("na comunicação", False, False) & ": " & ex.Message
        End Try

        ' Normal completion and the exception path both close the connection here.
        If Not ComunicandoServidor Then Desconectar(False)
        Return resposta
    End Function

    ''' <summary>
    ''' Connects if needed and asks the device whether it holds records. Connection failure, sync
    ''' failure and an exception all return False, so a caller cannot tell "no records" from "could
    ''' not ask". The result is returned by assigning to the function name.
    ''' </summary>
    Public Function VerificaExistenciaRegistros(ByVal DadosEquip As Equipamentos.stuEQUIPAMENTO) As Boolean
        stuEQUIP = DadosEquip
        If Not ComunicandoServidor Then
            If Not Conectar() Then Return False
            If Not AguardaSincronia() Then Return False
        End If
        Try
            VerificaExistenciaRegistros = mKernel.ExistemRegistros(H7xThread)
        Catch ex As Exception
            VerificaExistenciaRegistros = False
        End Try
        If Not ComunicandoServidor Then Desconectar(False)
    End Function

End Class
