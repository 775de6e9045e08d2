' Converts a Henry Primme Acesso device configuration to and from a backslash-delimited string,
' and collects offline punch records from the device. RetornaStringConfig writes 79 fields in
' fixed positions, and RetornaConfig reads the same positions back, so the two must change
' together. RecebeRegistrosOffline loads the stored configuration through Equipamentos and resumes
' reading from its UltimoIndiceBatidas. It then calls LerRegistrosOffline once per index until a
' call reports an error, and saves the advanced index back through RetornaStringConfig. The
' instance fields _registrosOffline, ModeloEquipamento and Catraca are shared across these
' methods; both conversion methods overwrite ModeloEquipamento.
Imports Galnelia.Comum.Interfaces

Partial Public Class HenryPrimmeAcesso : Implements IEquipamentoOffline

#Region "Variáveis Privadas"

#End Region

    ''' <summary>
    ''' Delegates to RecebeStatusInterno with True as the first argument. RecebeRegistrosOffline
    ''' calls the same method with False and Nothing instead.
    ''' </summary>
    Public Function RecebeStatus(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO, ByVal status As TiposStatus, ByRef valor As String) As stuRESPOSTA_OFFLINE
        Return RecebeStatusInterno(True, DadosEquip, status, valor)
    End Function

#Region "Configurações Equipamentos"

    ''' <summary>
    ''' Besides building the string, this sets the shared ModeloEquipamento and Catraca fields from
    ''' Config. Booleans become "True" or "False", which CBool reads back, and enums become their
    ''' numeric value, which RetornaConfig converts with CByte and CType. For example, AutoOn False
    ''' and BeepTeclado True make the string start "False\True\".
    ''' </summary>
    Public Function RetornaStringConfig(ByVal Config As sDadosConfigs) As String

        ModeloEquipamento = Config.Modelo
        Catraca = Config.Catraca

        ' Declaring texto(78) gives 79 slots, indices 0 to 78. A new field needs a larger array, a
        ' matching index in RetornaConfig, and a guard there of Dados.Length >= index + 1.
        Dim texto(78) As String

        texto(0) = Config.AutoOn.ToString
        texto(1) = Config.BeepTeclado.ToString
        texto(2) = Config.Bio1N.ToString
        texto(3) = Config.ConexaoSegura.ToString
        texto(4) = Config.ConfigEntradaDigital1.ToString
        texto(5) = Config.ConfigEntradaDigital2.ToString
        texto(6) = Config.CriptografiaAtivida.ToString
        ' Free-text values such as this one are written unescaped. They must not contain a
        ' backslash, because RetornaConfig splits on that character and every later index would
        ' shift.
        texto(7) = Config.CriptografiaChave
        texto(8) = Config.DirecaoPassBack.ToString
        texto(9) = Config.DNS
        texto(10) = Config.DSPModoRapido.ToString
        texto(11) = Config.DSPQualidadeImagem.ToString
        texto(12) = Config.DSPSeguranca.ToString
        texto(13) = Config.DSPSensibilidade.ToString
        texto(14) = Config.GateWay
        texto(15) = Config.GerenciamentoInteligente.ToString
        texto(16) = Config.GravacaoCiclica.ToString
        texto(17) = Config.DirecaoTeclado.ToString
        texto(18) = Config.IP
        texto(19) = Config.IPConexaoSegura
        texto(20) = Config.LatenciaOff.ToString
        ' CByte raises an OverflowException if the enum's underlying value is outside 0 to 255, so
        ' every enum written this way must stay within a byte.
        texto(21) = CByte(Config.LayoutTeclado).ToString
        texto(22) = Config.LeitorBiometria.ToString
        texto(23) = CByte(Config.LeitorCartao).ToString
        texto(24) = Config.Leitor2.ToString
        texto(25) = Config.Leitor1.ToString
        texto(26) = Config.LeitorVerificaBiometria.ToString
        texto(27) = CByte(Config.Luminosidade).ToString
        texto(28) = Config.MAC
        texto(29) = Config.MascaraSubRede
        texto(30) = Config.MensagemDisplay
        texto(31) = CByte(Config.Modelo).ToString
        texto(32) = CByte(Config.AcessoUsuario).ToString
        texto(33) = Config.AtivaMaster.ToString
        texto(34) = Config.NumeroEquipamento.ToString
        texto(35) = Config.PortaTCP.ToString
        texto(36) = Config.QualidadeMinimaCadastro.ToString
        texto(37) = CByte(Config.RegistrosGravados).ToString
        texto(38) = Config.Rele1.ToString
        texto(39) = Config.Rele2.ToString
        texto(40) = Config.Rele3.ToString
        texto(41) = Config.SenhaMenu
        texto(42) = CByte(Config.TamperExterno).ToString
        texto(43) = Config.TimeoutOn.ToString
        texto(44) = CByte(Config.TipoComunicacao).ToString
        texto(45) = CByte(Config.TipoValida).ToString
        texto(46) = Config.ValidacaoOff.ToString
        texto(47) = Config.VelocidadeSerial.ToString
        texto(48) = Config.VerificaHorarios.ToString
        texto(49) = Config.VerificaValidade.ToString
        texto(50) = Config.VersaoProduto
        texto(51) = Config.VersaoProtocolo
        texto(52) = Config.Volume.ToString
        texto(53) = Config.DHCP.ToString
        texto(54) = Config.CadastroAutomatico.ToString

        texto(55) = CByte(Config.MensagemEntradaLinha1).ToString
        texto(56) = Config.MensagemEntradaLinha1Personalizada
        texto(57) = CByte(Config.MensagemEntradaLinha2).ToString
        texto(58) = Config.MensagemEntradaLinha2Personalizada
        texto(59) = CByte(Config.MensagemSaidaLinha1).ToString
        texto(60) = Config.MensagemSaidaLinha1Personalizada
        texto(61) = CByte(Config.MensagemSaidaLinha2).ToString
        texto(62) = Config.MensagemSaidaLinha2Personalizada

        texto(63) = Config.TempoPassBack.ToString()
        texto(64) = Config.UltimoIndiceBatidas.ToString
        texto(65) = Config.DesativarICMP.ToString()
        texto(66) = Config.CatracaInvertida.ToString()
        texto(67) = Config.CatracaTempoAcionamento.ToString()
        texto(68) = CByte(Config.CatracaLiberacao).ToString()

        texto(69) = Config.BiometriaOnline.ToString()

        texto(70) = Config.Leitor1ControlaMensalista.ToString()
        texto(71) = Config.Leitor2ControlaMensalista.ToString()
        texto(72) = Config.LeitorBiometriaControlaMensalista.ToString()
        texto(73) = Config.LeitorTecladoControlaMensalista.ToString()

        texto(74) = Config.IgnorarAmbosLadosVisitantes.ToString

        texto(75) = CByte(Config.CatracaTipoPlaca).ToString

        texto(76) = CByte(Config.ModoTcp).ToString()
        texto(77) = Config.IpServidor.ToString

        texto(78) = Config.LeitorExterno.ToString

        ' VB string literals have no escapes, so "\" is a single backslash. The result always
        ' holds 78 separators between the 79 values.
        Return String.Join("\", texto)

    End Function

    ''' <summary>
    ''' Every known field first gets a default, and then the fields present in the string overwrite
    ''' it. An empty string therefore returns the defaults unchanged.
    ''' </summary>
    Public Function RetornaConfig(ByVal sconfig As String) As sDadosConfigs

        ' Split runs before the empty check below. An empty string yields a one-element array, and
        ' the guard then ignores it.
        Dim Dados As String() = sconfig.Split(CChar("\"))

        ' Modelo, TimeoutOn, DHCP, CadastroAutomatico, BiometriaOnline and CatracaTipoPlaca get no
        ' default below. They are set only from the string.
        Dim Config As sDadosConfigs

        Config.AutoOn = False
        Config.BeepTeclado = True
        Config.Bio1N = True
        Config.Volume = 7

        Config.ConexaoSegura = False
        Config.ConfigEntradaDigital1 = sConfigEntradaDig.Parse("D")
        Config.ConfigEntradaDigital2 = sConfigEntradaDig.Parse("D")

        Config.CriptografiaAtivida = False
        Config.CriptografiaChave = ""
        Config.DirecaoPassBack = False
        Config.TempoPassBack = 0
        Config.DesativarICMP = False
        Config.DirecaoTeclado = sConfigDirecaoTeclado.Parse("D")
        Config.DNS = "192.168.0.1"
        ' These defaults store character codes, so Asc("3") gives 51, not 3. Values read from the
        ' string go through CByte of the text, so saving and reloading 51 keeps 51.
        Config.DSPModoRapido = Asc("3")            'Modo de pesquisa
        Config.DSPQualidadeImagem = Asc("1")       'Qualidade da Imagem
        Config.DSPSeguranca = Asc("6")             'Nível de Segurança
        Config.DSPSensibilidade = Asc("7")
        Config.GateWay = "192.168.0.1"
        Config.GerenciamentoInteligente = False
        Config.GravacaoCiclica = False
        Config.IP = "192.168.0.1"
        Config.IPConexaoSegura = ""
        Config.LatenciaOff = 60
        Config.LayoutTeclado = ConfiguracoesLayoutTeclado.ABNT2
        Config.LeitorBiometria = sConfigLeitorBio.Parse("D")
        Config.LeitorExterno = sConfigLeitor.Parse("N")
        Config.LeitorCartao = ConfiguracoesLeitores.Nenhum
        Config.Leitor2 = sConfigLeitor.Parse("N")
        Config.Leitor1 = sConfigLeitor.Parse("N")
        Config.LeitorVerificaBiometria = False
        Config.Luminosidade = TiposLuminosidade.Externa
        Config.MAC = ""
        Config.MascaraSubRede = "192.168.0.1"
        Config.MensagemDisplay = " PRIMME ACESSO "
        Config.AtivaMaster = False
        Config.AcessoUsuario = TipoAcessoUsuario.LivreTodos
        Config.NumeroEquipamento = 1
        Config.PortaTCP = 3000
        Config.QualidadeMinimaCadastro = 70
        Config.RegistrosGravados = TiposGravacaoRegistro.Todos
        Config.Rele1 = sConfigRele.Parse("D")
        Config.Rele2 = sConfigRele.Parse("D")
        Config.Rele3 = sConfigRele.Parse("D")
        Config.SenhaMenu = ""
        Config.TamperExterno = ConfiguracoesTamper.Desabilitado
        Config.TipoComunicacao = TiposComunicacao.TCPIP
        Config.TipoValida = TiposValidacoes.Offline
        Config.ValidacaoOff = False
        Config.VelocidadeSerial = 11520
        Config.VerificaHorarios = False
        Config.VerificaValidade = False
        Config.VersaoProduto = ""
        Config.VersaoProtocolo = ""

        Config.MensagemEntradaLinha1 = TipoMensagensPadrao.Saudacao
        Config.MensagemEntradaLinha1Personalizada = ""
        Config.MensagemEntradaLinha2 = TipoMensagensPadrao.NomeDoEmpregado
        Config.MensagemEntradaLinha2Personalizada = ""
        Config.MensagemSaidaLinha1 = TipoMensagensPadrao.Saudacao
        Config.MensagemSaidaLinha1Personalizada = ""
        Config.MensagemSaidaLinha2 = TipoMensagensPadrao.NomeDoEmpregado
        Config.MensagemSaidaLinha2Personalizada = ""

        Config.UltimoIndiceBatidas = 0

        Config.CatracaInvertida = False
        Config.CatracaTempoAcionamento = 3
        Config.CatracaLiberacao = TipoLiberacaoCatraca.Bloqueado

        Config.Leitor1ControlaMensalista = False
        Config.Leitor2ControlaMensalista = False
        Config.LeitorBiometriaControlaMensalista = False
        Config.LeitorTecladoControlaMensalista = False

        Config.IgnorarAmbosLadosVisitantes = False

        Config.ModoTcp = ModoTCP.Servidor
        Config.IpServidor = String.Empty

        ' Indices 0 to 52 are read without length checks, so a non-empty string with fewer than 53
        ' fields raises IndexOutOfRangeException. Text that CBool, CByte or CUShort cannot convert
        ' raises InvalidCastException or OverflowException, and nothing here catches either.
        If Not String.IsNullOrEmpty(sconfig) Then
            Config.AutoOn = CBool(Dados(0))
            Config.BeepTeclado = CBool(Dados(1))
            Config.Bio1N = CBool(Dados(2))
            Config.ConexaoSegura = CBool(Dados(3))
            Config.ConfigEntradaDigital1 = sConfigEntradaDig.Parse(Dados(4))
            Config.ConfigEntradaDigital2 = sConfigEntradaDig.Parse(Dados(5))
            Config.CriptografiaAtivida = CBool(Dados(6))
            Config.CriptografiaChave = Dados(7)
            Config.DirecaoPassBack = CBool(Dados(8))
            Config.DNS = Dados(9)
            Config.DSPModoRapido = CByte(Dados(10))
            Config.DSPQualidadeImagem = CByte(Dados(11))
            Config.DSPSeguranca = CByte(Dados(12))
            Config.DSPSensibilidade = CByte(Dados(13))
            Config.GateWay = Dados(14)
            Config.GerenciamentoInteligente = CBool(Dados(15))
            Config.GravacaoCiclica = CBool(Dados(16))
            Config.DirecaoTeclado = sConfigDirecaoTeclado.Parse(Dados(17))
            Config.IP = Dados(18)
            Config.IPConexaoSegura = Dados(19)
            Config.LatenciaOff = CUShort(Dados(20))
            Config.LayoutTeclado = CType(CByte(Dados(21)), ConfiguracoesLayoutTeclado)
            Config.LeitorBiometria = sConfigLeitorBio.Parse(Dados(22))
            Config.LeitorCartao = CType(CByte(Dados(23)), ConfiguracoesLeitores)
            Config.Leitor2 = sConfigLeitor.Parse(Dados(24))
            Config.Leitor1 = sConfigLeitor.Parse(Dados(25))
            Config.LeitorVerificaBiometria = CBool(Dados(26))
            Config.Luminosidade = CType(CByte(Dados(27)), TiposLuminosidade)
            Config.MAC = Dados(28)
            Config.MascaraSubRede = Dados(29)
            Config.MensagemDisplay = Dados(30)
            Config.Modelo = CType(CByte(Dados(31)), TiposModelo)
            Config.AcessoUsuario = CType(CByte(Dados(32)), TipoAcessoUsuario)
            Config.AtivaMaster = CBool(Dados(33))
            Config.NumeroEquipamento = CByte(Dados(34))
            Config.PortaTCP = CUShort(Dados(35))
            Config.QualidadeMinimaCadastro = CByte(Dados(36))
            Config.RegistrosGravados = CType(CByte(Dados(37)), TiposGravacaoRegistro)
            Config.Rele1 = sConfigRele.Parse(Dados(38))
            Config.Rele2 = sConfigRele.Parse(Dados(39))
            Config.Rele3 = sConfigRele.Parse(Dados(40))
            Config.SenhaMenu = Dados(41)
            Config.TamperExterno = CType(CByte(Dados(42)), ConfiguracoesTamper)
            Config.TimeoutOn = CInt(Dados(43))
            Config.TipoComunicacao = CType(CByte(Dados(44)), TiposComunicacao)
            Config.TipoValida = CType(CByte(Dados(45)), TiposValidacoes)
            Config.ValidacaoOff = CBool(Dados(46))

            Config.VelocidadeSerial = CInt(Dados(47))
            Config.VerificaHorarios = CBool(Dados(48))
            Config.VerificaValidade = CBool(Dados(49))

            Config.VersaoProduto = Dados(50)
            Config.VersaoProtocolo = Dados(51)
            Config.Volume = CByte(Dados(52))
            ' From index 53 on, each field is read only if the array reaches it, so shorter
            ' strings saved with fewer fields still load. For example, a 60-field string sets
            ' everything up to MensagemSaidaLinha1 at index 59 and leaves the later fields at
            ' their defaults.
            If Dados.Length >= 54 Then
                Config.DHCP = CBool(Dados(53))
            End If
            If Dados.Length >= 55 Then
                Config.CadastroAutomatico = CBool(Dados(54))
            End If

            If Dados.Length >= 56 Then
                ' The message types are read with CInt but written with CByte. Both produce plain
                ' numeric text, so the round trip agrees while the values fit in a byte.
                Config.MensagemEntradaLinha1 = CType(CInt(Dados(55)), TipoMensagensPadrao)
            End If

            If Dados.Length >= 57 Then
                Config.MensagemEntradaLinha1Personalizada = Dados(56)
            End If

            If Dados.Length >= 58 Then
                Config.MensagemEntradaLinha2 = CType(CInt(Dados(57)), TipoMensagensPadrao)
            End If

            If Dados.Length >= 59 Then
                Config.MensagemEntradaLinha2Personalizada = Dados(58)
            End If

            If Dados.Length >= 60 Then
                Config.MensagemSaidaLinha1 = CType(CInt(Dados(59)), TipoMensagensPadrao)
            End If

            If Dados.Length >= 61 Then
                Config.MensagemSaidaLinha1Personalizada = Dados(60)
            End If

            If Dados.Length >= 62 Then
                Config.MensagemSaidaLinha2 = CType(CInt(Dados(61)), TipoMensagensPadrao)
            End If

            If Dados.Length >= 63 Then
                Config.MensagemSaidaLinha2Personalizada = Dados(62)
            End If

            If Dados.Length >= 64 Then
                ' TempoPassBack is read as unsigned and UltimoIndiceBatidas as a Long. Negative
                ' text in the first raises OverflowException.
                Config.TempoPassBack = CUInt(Dados(63))
            End If
            If Dados.Length >= 65 Then
                Config.UltimoIndiceBatidas = CLng(Dados(64))
            End If

            If Dados.Length >= 66 Then
                Config.DesativarICMP = CBool(Dados(65))
            End If

            If Dados.Length >= 67 Then
                Config.CatracaInvertida = CBool(Dados(66))
            End If

            If Dados.Length >= 68 Then
                Config.CatracaTempoAcionamento = CUShort(Dados(67))
            End If

            If Dados.Length >= 69 Then
                Config.CatracaLiberacao = CType(CByte(Dados(68)), TipoLiberacaoCatraca)
            End If

            If Dados.Length >= 70 Then
                Config.BiometriaOnline = CBool(Dados(69))
            End If

            If Dados.Length >= 71 Then
                Config.Leitor1ControlaMensalista = CBool(Dados(70))
            End If

            If Dados.Length >= 72 Then
                Config.Leitor2ControlaMensalista = CBool(Dados(71))
            End If

            If Dados.Length >= 73 Then
                Config.LeitorBiometriaControlaMensalista = CBool(Dados(72))
            End If

            If Dados.Length >= 74 Then
                Config.LeitorTecladoControlaMensalista = CBool(Dados(73))
            End If

            If Dados.Length >= 75 Then
                Config.IgnorarAmbosLadosVisitantes = CBool(Dados(74))
            End If

            If Dados.Length >= 76 Then
                Config.CatracaTipoPlaca = CType(CByte(Dados(75)), TipoPlacaCatraca)
            End If

            If Dados.Length >= 77 Then
                Config.ModoTcp = CType(CByte(Dados(76)), ModoTCP)
            End If

            If Dados.Length >= 78 Then
                ' Dados holds strings, so ToString returns the same text. An empty field gives an
                ' empty IpServidor, matching the default.
                Config.IpServidor = Dados(77).ToString
            End If

            If Dados.Length >= 79 Then
                Config.LeitorExterno = sConfigLeitor.Parse(Dados(78))
            End If

        End If

        ' Keeps the shared model field in step with the configuration just parsed. Unlike
        ' RetornaStringConfig, this method leaves Catraca untouched.
        ModeloEquipamento = Config.Modelo

        Return Config

    End Function


#End Region

#Region "Dados Offline"

    ''' <summary>
    ''' Clears the same list instance that RetornaListaDadosOffline hands out, so callers holding
    ''' that reference see it emptied.
    ''' </summary>
    Public Sub ApagaListaDadosOffline() Implements IEquipamentoOffline.ApagaListaDadosOffline
        _registrosOffline.Clear()
    End Sub

    Public Function RetornaListaDadosOffline() As List(Of stuDADOSOFFLINE) Implements IEquipamentoOffline.RetornaListaDadosOffline
        Return _registrosOffline
    End Function

    ''' <summary>
    ''' When NaoConectar is True, both Conectar and Desconectar are skipped, and the caller owns the
    ''' connection. The method returns the result of the last step that ran, with ErroComunicacao
    ''' set on failure.
    ''' </summary>
    Public Function RecebeRegistrosOffline(ByVal DadosEquip As Equipamentos.stuEQUIPAMENTO, Optional ByVal NaoConectar As Boolean = False) As stuRESPOSTA_OFFLINE Implements IEquipamentoOffline.RecebeRegistrosOffline
        Dim RetornoDados As New stuRESPOSTA_OFFLINE

        Dim ListaEquipamentos As New List(Of Integer)

        ' Created before any connection attempt. Its SalvarArquivo call at the end runs on the
        ' error paths inside the Try as well, but not on the early connection returns.
        Dim ArquivoBatidas As New ArquivoDeBatidas(_sessao)

        Dim deviceTCP As New Equipamentos(_sessao)
        ' The stored configuration for this equipment ID supplies the model and the
        ' UltimoIndiceBatidas resume point for this run.
        Dim DadosConfig = RetornaConfig(deviceTCP.RetornaConfig(DadosEquip.ID))

        Dim numeroRegistrosPendentes As String = ""

        ' This starting value of 1 only matters if no index is assigned inside the Try. The model
        ' check below always replaces it.
        Dim pTermino As Long = 1

        If Not NaoConectar Then

            Dim resultadoConexao = Conectar(DadosEquip)

            ' A connection counts as failed in two cases: when Conectar does not return OK, and
            ' when it returns OK but IsConnected is still false. Both cases return before any
            ' read, so nothing is saved.
            If resultadoConexao <> HenryPrimmeAcesso.ResultadoConectar.OK Then
                RetornoDados.ErroComunicacao = True
                RetornoDados.MensagemErro = RetornaMensagemErro(resultadoConexao)
                Return RetornoDados
            ElseIf Not IsConnected Then
                RetornoDados.ErroComunicacao = True
                RetornoDados.MensagemErro = RetornaMensagemErro(HenryPrimmeAcesso.ResultadosComunicacao.NaoConectado)
                Return RetornoDados
            End If

        End If

        Try

            ' Models other than PRIMMESF resume exactly at the stored index, which can be 0. For
            ' PRIMMESF a stored 0 becomes 1, while a stored 7 stays 7.
            If DadosConfig.Modelo <> TiposModelo.PRIMMESF Then
                pTermino = DadosConfig.UltimoIndiceBatidas
            Else
                pTermino = If(DadosConfig.UltimoIndiceBatidas = 0, 1, DadosConfig.UltimoIndiceBatidas)
            End If

            ' Only models other than ARGOS and PRIMMESF ask for the pending count first. The
            ' pending count comes back through the ByRef numeroRegistrosPendentes, and the
            ' returned structure replaces RetornoDados.
            If DadosConfig.Modelo <> TiposModelo.ARGOS And DadosConfig.Modelo <> TiposModelo.PRIMMESF Then
                RetornoDados = RecebeStatusInterno(False, Nothing, TiposStatus.QtdeRegistrosNaoColetados, numeroRegistrosPendentes)

                ' The communication error message is replaced with the not-connected text, and the
                ' read loop is skipped.
                If RetornoDados.ErroComunicacao Then
                    RetornoDados.MensagemErro = RetornaMensagemErro(HenryPrimmeAcesso.ResultadosComunicacao.NaoConectado)
                    Exit Try
                End If

                ' The comparison is made on the text. A result of exactly "0" skips the loop,
                ' which still reaches the disconnect and saves the unchanged index.
                If numeroRegistrosPendentes <> "0" Then
                    RaiseEvent Mensagem(numeroRegistrosPendentes & " " & _sessao.TraduzPalavra("registros online/offline", False, False).ToLower & " " & _sessao.TraduzPalavra("para receber", False, False))
                Else
                    Exit Try
                End If
            End If


            ' The loop has no other exit condition: it ends only when LerRegistrosOffline returns
            ' ErroComunicacao. Some error codes are then treated as a normal end of data.
            Do
                RetornoDados = LerRegistrosOffline(DadosEquip, ArquivoBatidas, DadosConfig, pTermino)

                If RetornoDados.ErroComunicacao Then
                    ' myUltimoCodigoErro is compared as text. Code "50" counts as a normal end
                    ' only for PRIMMESF, and code "240" counts as one for any model. For example,
                    ' a non-PRIMMESF device reporting "50" keeps the error, and nothing is saved.
                    If DadosConfig.Modelo = TiposModelo.PRIMMESF AndAlso myUltimoCodigoErro = "50" Then
                        RetornoDados.ErroComunicacao = False
                        RetornoDados.MensagemErro = ""
                        Exit Do
                    ElseIf myUltimoCodigoErro = "240" Then
                        RetornoDados.ErroComunicacao = False
                        RetornoDados.MensagemErro = ""
                    End If
                    Exit Do
                Else
                    ' The index advances only after a successful read, so the saved value is the
                    ' index whose read ended the loop. For example, a stored 5 followed by three
                    ' successful reads and an end code saves 8.
                    pTermino += 1
                    RaiseEvent Mensagem(_registrosOffline.Count & " " & _sessao.TraduzPalavra("recebidos", False, False).ToLower)
                End If
            Loop

        Catch ex As Exception
            ' Any exception is logged and turned into a communication error carrying its message.
            ' That error blocks the save below, so the next run restarts from the previously
            ' stored index.
            GravaErro(_sessao, ex)
            RetornoDados.ErroComunicacao = True
            RetornoDados.MensagemErro = RetornaMensagemErro(HenryPrimmeAcesso.ResultadosComunicacao.ErroDesconhecido) & " " & ex.Message
        End Try

        ' Disconnects after both success and failure inside the Try, but only when this method
        ' opened the connection.
        If Not NaoConectar Then
            Desconectar()
        End If

        ' The index is stored only when no error remains. A failed run therefore leaves the saved
        ' resume point where it was.
        If Not RetornoDados.ErroComunicacao Then

            ' This is the total size of the shared list, which this method never clears. Entries
            ' left from earlier calls are counted too, unless ApagaListaDadosOffline ran before.
            RetornoDados.RegistrosProcessados = _registrosOffline.Count

            If _registrosOffline.Count = 0 Then
                RaiseEvent Mensagem(_sessao.TraduzPalavra("Não há registros a receber", False, False))
            End If

            ' Writing the string back through RetornaStringConfig also resets ModeloEquipamento
            ' and Catraca from this configuration.
            DadosConfig.UltimoIndiceBatidas = pTermino
            Dim devicex As New Equipamentos(_sessao)
            devicex.SalvaConfig(DadosEquip.ID, RetornaStringConfig(DadosConfig))
        End If
        ' Runs on both success and error paths inside the Try, so records already passed to
        ' ArquivoBatidas are written out even when the index is not advanced.
        ArquivoBatidas.SalvarArquivo()

        Return RetornoDados
    End Function

#End Region

End Class
