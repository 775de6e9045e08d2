' Builds the device's whole configuration as one text command and sends it through
' EnviaComandoPadrao. Each field is a protocol tag followed by its value in square brackets. The
' values come from RetornaConfig applied to the stored equipment config: enums become
' single-letter codes, and booleans go through BoolParaProtocolo. Some fields are omitted for the
' PRIMMESF model, and reader slots 2 and 4 swap for ARGOS. If the first send reports no
' communication error, a second command carrying only the auto-on setting follows two seconds
' later.
Imports System.Text
Imports Galnelia.Comum.Equipamentos
Imports System.Threading
Imports System.Net.Sockets
Imports System.Windows.Forms
Imports System.Drawing.Graphics
Imports System.IO.Ports

Partial Public Class HenryPrimmeAcesso
  Implements IEquipamentoOffline

#Region "Enviar tudo"

  ''' <summary>
  ''' Returns the response from the auto-on send when the main send succeeded, and otherwise the
  ''' response from the main send.
  ''' </summary>
  Public Function EnviaConfiguracoes(ByVal DadosEquip As stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE Implements IEquipamentoOffline.EnviaConfiguracoes
    Dim RespostaOffLine As stuRESPOSTA_OFFLINE = Nothing
    ' Every value written into the command below is read from this object.
    Dim configuracoes = RetornaConfig(DadosEquip.Config)
    ' Passed as Nothing to both EnviaComandoPadrao calls, and not read afterwards in this method.
    Dim dadosLeitura As sDadosLeitura = Nothing
    Dim sb As New StringBuilder
    With sb
      .Length = 0
      ' Every field follows the pattern tag, "[", value, "]"; for example, NumeroEquipamento 5
      ' yields PC_CONFIG_NR_EQUIP followed by "[5]".
      .Append(PC_CONFIG_NR_EQUIP) : .Append("[") : .Append(configuracoes.NumeroEquipamento) : .Append("]")
      .Append(PC_CONFIG_VOLUME) : .Append("[") : .Append(configuracoes.Volume) : .Append("]")
      ' The display message is passed through RemoveCaracteresReservados before it is placed
      ' between the brackets.
      .Append(PC_CONFIG_MSG_DISPLAY) : .Append("[") : .Append(RemoveCaracteresReservados(configuracoes.MensagemDisplay)) : .Append("]")
      .Append(PC_CONFIG_LEITOR_VER_DIG) : .Append("[") : .Append(BoolParaProtocolo(configuracoes.LeitorVerificaBiometria)) : .Append("]")

      ' For PRIMMESF the whole field, tag included, is left out, not just sent empty; the same
      ' holds for each later PRIMMESF check.
      If configuracoes.Modelo <> TiposModelo.PRIMMESF Then
        .Append(PC_CONFIG_BEEP_TECLADO) : .Append("[") : .Append(BoolParaProtocolo(configuracoes.BeepTeclado)) : .Append("]")
      End If

      .Append(PC_CONFIG_GER_INTELIGENTE) : .Append("[") : .Append(BoolParaProtocolo(configuracoes.GerenciamentoInteligente)) : .Append("]")
      .Append(PC_CONFIG_SENHA_MENU) : .Append("[") : .Append(configuracoes.SenhaMenu) : .Append("]")

      If configuracoes.Modelo <> TiposModelo.PRIMMESF Then
        .Append(PC_CONFIG_LAYOUT_TECLADO_USB) : .Append("[")
        ' A layout matching neither case still emits the tag, with empty brackets "[]"; every
        ' Select Case in this method behaves the same way.
        Select Case configuracoes.LayoutTeclado
          Case ConfiguracoesLayoutTeclado.ABNT2
            .Append("A")
          Case ConfiguracoesLayoutTeclado.USA
            .Append("U")
        End Select
        .Append("]")
      End If

      .Append(PC_CONFIG_TIPO_VALIDA) : .Append("[")
      Select Case configuracoes.TipoValida
        Case TiposValidacoes.Offline
          .Append("F")
        Case TiposValidacoes.Online
          .Append("O")
        Case TiposValidacoes.OnOff
          .Append("A")
        ' The letters are protocol codes, not initials of the enum names: ModoAcessoProx is S here,
        ' LivreNaoCadastrados is V under ACESSO_USUARIO, and Negados is G.
        Case TiposValidacoes.ModoAcessoProx
          .Append("S")
      End Select
      .Append("]")

      .Append(PC_CONFIG_ARMAZENA_REGISTRO) : .Append("[")
      ' Letters are reused across fields with different meanings, e.g. "L" here is Liberados,
      ' while under ACESSO_USUARIO it is LivreTodos.
      Select Case configuracoes.RegistrosGravados
        Case TiposGravacaoRegistro.Todos
          .Append("T")
        Case TiposGravacaoRegistro.Nenhum
          .Append("N")
        Case TiposGravacaoRegistro.Liberados
          .Append("L")
        Case TiposGravacaoRegistro.Negados
          .Append("G")
      End Select
      .Append("]")

      .Append(PC_CONFIG_VALIDACAO_OFF) : .Append("[") : .Append(BoolParaProtocolo(configuracoes.ValidacaoOff)) : .Append("]")
      .Append(PC_CONFIG_TIMEOUT_ON) : .Append("[") : .Append(configuracoes.TimeoutOn) : .Append("]")
      .Append(PC_CONFIG_LATENCIA_OFF) : .Append("[") : .Append(configuracoes.LatenciaOff) : .Append("]")

      .Append(PC_CONFIG_TEMPO_PASSBACK) : .Append("[") : .Append(configuracoes.TempoPassBack) : .Append("]")
      .Append(PC_CONFIG_DIRECAO_PASSBACK) : .Append("[") : .Append(BoolParaProtocolo(configuracoes.DirecaoPassBack)) : .Append("]")

      .Append(PC_CONFIG_ACESSO_USUARIO) : .Append("[")
      Select Case configuracoes.AcessoUsuario
        Case TipoAcessoUsuario.BloquearNaoCadastrados
          .Append("B")
        Case TipoAcessoUsuario.LivreNaoCadastrados
          .Append("V")
        Case TipoAcessoUsuario.LivreTodos
          .Append("L")
      End Select
      .Append("]")

      .Append(PC_CONFIG_ATIVA_MASTER) : .Append("[") : .Append(BoolParaProtocolo(configuracoes.AtivaMaster)) : .Append("]")

      .Append(PC_CONFIG_VERIF_VALIDADE) : .Append("[") : .Append(BoolParaProtocolo(configuracoes.VerificaValidade)) : .Append("]")
      .Append(PC_CONFIG_VERIF_HORARIO) : .Append("[") : .Append(BoolParaProtocolo(configuracoes.VerificaHorarios)) : .Append("]")

      If configuracoes.Modelo <> TiposModelo.PRIMMESF Then
        .Append(PC_CONFIG_GRAVACAO_CICLICA) : .Append("[") : .Append(BoolParaProtocolo(configuracoes.GravacaoCiclica)) : .Append("]")
      End If

      .Append(PC_CONFIG_BIOMETRIA_ONLINE) : .Append("[") : .Append(BoolParaProtocolo(configuracoes.BiometriaOnline)) : .Append("]")

      If configuracoes.Modelo <> TiposModelo.PRIMMESF Then
        .Append(PC_CONFIG_VEL_SERIAL) : .Append("[") : .Append(configuracoes.VelocidadeSerial) : .Append("]")
      End If

      ' Each TiposComunicacao value gets its own letter, e.g. Serial485 is "Q" and TCPIP is "T".
      .Append(PC_CONFIG_TIPO_COM) : .Append("[")
      Select Case configuracoes.TipoComunicacao
        Case TiposComunicacao.Serial
          .Append("S")
        Case TiposComunicacao.Serial485
          .Append("Q")
        Case TiposComunicacao.WiFi
          .Append("W")
        Case TiposComunicacao.TCPIP
          .Append("T")
        Case TiposComunicacao.GPRS
          .Append("G")
      End Select
      .Append("]")

      .Append(PC_CONFIG_CON_SEGURA) : .Append("[") : .Append(BoolParaProtocolo(configuracoes.ConexaoSegura)) : .Append("]")
      .Append(PC_CONFIG_IP_CON_SEGURA) : .Append("[") : .Append(configuracoes.IPConexaoSegura) : .Append("]")

      .Append(PC_CONFIG_DSP_SENSIBILIDADE) : .Append("[") : .Append(configuracoes.DSPSensibilidade) : .Append("]")
      .Append(PC_CONFIG_DSP_SEGURANCA) : .Append("[") : .Append(configuracoes.DSPSeguranca) : .Append("]")

      If configuracoes.Modelo <> TiposModelo.PRIMMESF Then
        .Append(PC_CONFIG_CRIPTO_EN) : .Append("[") : .Append(configuracoes.CriptografiaAtivida) : .Append("]")
      End If

      .Append(PC_CONFIG_CRIPTO_KEY) : .Append("[") : .Append(configuracoes.CriptografiaChave) : .Append("]")
      .Append(PC_CONFIG_DSP_QLDE_IMG) : .Append("[") : .Append(configuracoes.DSPQualidadeImagem) : .Append("]")

      If configuracoes.Modelo <> TiposModelo.PRIMMESF Then
        .Append(PC_CONFIG_MIN_BIO_QUALITY) : .Append("[") : .Append(configuracoes.QualidadeMinimaCadastro) : .Append("]")
      End If

      .Append(PC_CONFIG_1N) : .Append("[") : .Append(BoolParaProtocolo(configuracoes.Bio1N)) : .Append("]")
      .Append(PC_CONFIG_LUMINOSIDADE) : .Append("[")
      Select Case configuracoes.Luminosidade
        Case TiposLuminosidade.Interna
          .Append("I")
        Case TiposLuminosidade.Externa
          .Append("E")
      End Select
      .Append("]")

      ' Leitor1 and LeitorBiometria always go to slots 1 and 3, while slots 2 and 4 depend on the
      ' model below.
      .Append(PC_CONFIG_LEITOR_1) : .Append("[") : .Append(configuracoes.Leitor1) : .Append("]")
      .Append(PC_CONFIG_LEITOR_2) : .Append("[")
      ' For ARGOS, slot 2 carries LeitorExterno and slot 4 carries Leitor2, and other models get
      ' the reverse. This check reads the instance's ModeloEquipamento, not configuracoes.Modelo
      ' as the PRIMMESF checks do.
      If ModeloEquipamento = TiposModelo.ARGOS Then
        .Append(configuracoes.LeitorExterno)
      Else
        .Append(configuracoes.Leitor2)
      End If
      .Append("]")
      .Append(PC_CONFIG_LEITOR_3) : .Append("[") : .Append(configuracoes.LeitorBiometria) : .Append("]")
      .Append(PC_CONFIG_LEITOR_4) : .Append("[")
      If ModeloEquipamento = TiposModelo.ARGOS Then
        .Append(configuracoes.Leitor2)
      Else
        .Append(configuracoes.LeitorExterno)
      End If
      .Append("]")

      .Append(PC_CONFIG_TECLADO) : .Append("[") : .Append(configuracoes.DirecaoTeclado) : .Append("]")
      .Append(PC_CONFIG_ENTRADA_DIGITAL1) : .Append("[") : .Append(configuracoes.ConfigEntradaDigital1) : .Append("]")
      .Append(PC_CONFIG_ENTRADA_DIGITAL2) : .Append("[") : .Append(configuracoes.ConfigEntradaDigital2) : .Append("]")
      .Append(PC_CONFIG_RELE1) : .Append("[") : .Append(configuracoes.Rele1) : .Append("]")
      .Append(PC_CONFIG_RELE2) : .Append("[") : .Append(configuracoes.Rele2) : .Append("]")
      .Append(PC_CONFIG_RELE3) : .Append("[") : .Append(configuracoes.Rele3) : .Append("]")

      If configuracoes.Modelo <> TiposModelo.PRIMMESF Then
        .Append(PC_CONFIG_TAMPER_EXTERNO) : .Append("[")
        Select Case configuracoes.TamperExterno
          Case ConfiguracoesTamper.Desabilitado
            .Append("D")
          Case ConfiguracoesTamper.Alerta
            .Append("A")
          Case ConfiguracoesTamper.Bloqueio
            .Append("B")
          Case ConfiguracoesTamper.AlertaMaisBloqueio
            .Append("S")
        End Select
        .Append("]")
      End If

      .Append(PC_CONFIG_MODO_CADASTRO) : .Append("[")
      ' A boolean written as "A" or "N" directly instead of through BoolParaProtocolo.
      If configuracoes.CadastroAutomatico Then
        .Append("A")
      Else
        .Append("N")
      End If
      .Append("]")

      .Append(PC_CONFIG_EXPANSAO_HABILITADO) : .Append("[")
      ' Desabilitado maps to "D" and Expansao to "H", the same two letters that the
      ' inverted-turnstile field uses for False and True.
      Select Case configuracoes.CatracaTipoPlaca
        Case TipoPlacaCatraca.Desabilitado
          .Append("D")
        Case TipoPlacaCatraca.Expansao
          .Append("H")
        Case TipoPlacaCatraca.Embarcada
          .Append("E")
      End Select
      .Append("]")

      .Append(PC_CONFIG_EXPANSAO_CATRACA_INVERTIDA) : .Append("[")
      ' True sends "H" and False sends "D".
      If configuracoes.CatracaInvertida Then
        .Append("H")
      Else
        .Append("D")
      End If
      .Append("]")

      .Append(PC_CONFIG_EXPANSAO_TEMPO_LIBERACAO) : .Append("[") : .Append(configuracoes.CatracaTempoAcionamento) : .Append("]")
      ' CatracaInvertida is also handed to RetornarLiberacaoSentidoCatraca, so the
      ' release-direction value is computed with the inversion taken into account.
      .Append(PC_CONFIG_EXPANSAO_TIPO_LIBERACAO) : .Append("[") : .Append(RetornarLiberacaoSentidoCatraca(configuracoes.CatracaLiberacao, configuracoes.CatracaInvertida)) : .Append("]")
      .Append(PC_CONFIG_MODO_TCP) : .Append("[")
      ' Any ModoTcp other than Cliente is sent as "S".
      If configuracoes.ModoTcp = ModoTCP.Cliente Then
        .Append("C")
      Else
        .Append("S")
      End If
      .Append("]")
    End With

    ' The whole configuration goes out as a single PC_CMD_ENVIAR_CONFIG command; both sends pass
    ' the same True and PC_ERRO_VAZIO arguments.
    RespostaOffLine = EnviaComandoPadrao(DadosEquip, sb.ToString, PC_CMD_ENVIAR_CONFIG, dadosLeitura, True, PC_ERRO_VAZIO)

    ' If the main send had a communication error, the auto-on command is skipped and the first
    ' response is returned.
    If Not RespostaOffLine.ErroComunicacao Then
      ' Blocks the calling thread for 2000 ms between the two sends.
      Thread.Sleep(2000)

      ' Clearing the builder makes the second command hold only the AUTO_ON field.
      sb.Length = 0
      sb.Append(PC_CONFIG_AUTO_ON) : sb.Append("[") : sb.Append(BoolParaProtocolo(configuracoes.AutoOn)) : sb.Append("]")

      ' This overwrites the first response, so the caller sees only this result even though the
      ' main configuration was already sent.
      RespostaOffLine = EnviaComandoPadrao(DadosEquip, sb.ToString, PC_CMD_ENVIAR_CONFIG, dadosLeitura, True, PC_ERRO_VAZIO)
    End If

    Return RespostaOffLine
  End Function

#End Region

End Class
