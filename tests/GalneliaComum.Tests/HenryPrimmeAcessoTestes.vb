''' <summary>
''' The HenryPrimmeAcesso terminal driver against the terminal stand-in (SimuladorPrimmeAcesso) on
''' 127.0.0.1, as a caller uses it: an equipment row whose config gives the stand-in's port, ping off.
''' </summary>
Public Class HenryPrimmeAcessoTestes

    ''' <summary>
    ''' Builds an equipment row the driver can talk to. It starts from the driver's default config
    ''' (read from empty text), points it at the simulator's port, switches ping off, and applies
    ''' the optional adjustment last so a test can override anything. The config is stored as text
    ''' in the row, and the ID comes from the inserted row, because driver methods such as
    ''' RecebeRegistrosOffline write config back to that row. Every call inserts a new row with the
    ''' same code and IP, so one test can hold several equipments on one simulator.
    ''' </summary>
    Private Shared Function Equipamento(s As Sessao, sim As SimuladorPrimmeAcesso,
                                        Optional ajusta As Func(Of HenryPrimmeAcesso.sDadosConfigs, HenryPrimmeAcesso.sDadosConfigs) = Nothing) As Equipamentos.stuEQUIPAMENTO
        Dim driver As New HenryPrimmeAcesso(s)
        Dim cfg = driver.RetornaConfig("")
        cfg.PortaTCP = CUShort(sim.Porta)
        cfg.DesativarICMP = True
        If ajusta IsNot Nothing Then cfg = ajusta(cfg)
        Dim equip As New Equipamentos.stuEQUIPAMENTO With {.Codigo = "7", .IP = "127.0.0.1", .Config = driver.RetornaStringConfig(cfg)}
        Dim db = Cria_Database(s)
        db.Inicia_Insert("equipamentos")
        db.Insere_Campo("codigo", equip.Codigo, TiposCampos.String)
        db.Insere_Campo("ip", equip.IP, TiposCampos.String)
        db.Insere_Campo("config", equip.Config, TiposCampos.String)
        db.Atualiza()
        equip.ID = db.RetornaUltimoID("equipamentos")
        Return equip
    End Function

    ''' <summary>
    ''' Person 10 (Ana, free) with two stored templates, fingers 0 and 1.
    ''' </summary>
    Private Shared Function PessoaComDigitais(s As Sessao) As Byte()()
        Cria_Database(s).RetornaTabela("insert into pessoas (id, nome, n_identificador, sem_digital, estado, master, classificacao_id, horario_id) values (1, 'Ana', '10', 0, 2, 0, 2, 1)")
        ' Two 384-byte templates: the first runs 0,1,…,255,0,…,127 and the second holds 255 minus
        ' those values. Every byte value from 0 to 255 occurs, so a round trip through the
        ' simulator's Windows-1252 strings that lost or changed any byte would fail the
        ' comparison. The two templates differ at every position, so a swapped finger is also
        ' caught.
        Dim modelos = {Enumerable.Range(0, 384).Select(Function(i) CByte(i Mod 256)).ToArray(),
                       Enumerable.Range(0, 384).Select(Function(i) CByte(255 - i Mod 256)).ToArray()}
        For dedo = 0 To 1
            Call New PessoasDigitais(s).IncluirDigital(New PessoasDigitais.stuDIGITAL With {.PessoaID = 1, .MatriculaDigital = "10", .TemplateCodigo = "10-" & dedo,
                                                       .Dedo = CType(dedo, TiposDeDedos), .Template = modelos(dedo), .TipoBiometria = ScannersDigitais.TiposBiometrias.PrimmeArgos})
        Next
        ' Returns the templates in finger order (index 0 is finger 0) so callers can compare them
        ' with what reaches the device or the database.
        Return modelos
    End Function

    ''' <summary>
    ''' One list row per identifier given, always finger "0" with template code
    ''' "&lt;identifier&gt;-0". Repeated identifiers give repeated rows, as the Argos case passes
    ''' "10" twice.
    ''' </summary>
    Private Shared Function ListaDigitais(s As Sessao, ParamArray numeros() As String) As ScannersDigitais.DataTableListaDigitais
        Dim lista As New ScannersDigitais.DataTableListaDigitais With {.minhaSESSAO = s}
        For Each numero In numeros
            lista.IncluirLinha(numero, "0", False, False, numero & "-0", ScannersDigitais.TiposBiometrias.PrimmeArgos)
        Next
        Return lista
    End Function

    <Fact>
    Public Sub Configuracoes_enviadas_e_lidas_de_volta_relogio_mensagens_e_status()
        Dim s = NovaSessao()
        Using sim As New SimuladorPrimmeAcesso
            Dim driver As New HenryPrimmeAcesso(s)
            Dim equip = Equipamento(s, sim, Function(c)
                                                c.LayoutTeclado = HenryPrimmeAcesso.ConfiguracoesLayoutTeclado.USA
                                                c.TipoValida = HenryPrimmeAcesso.TiposValidacoes.ModoAcessoProx
                                                c.RegistrosGravados = HenryPrimmeAcesso.TiposGravacaoRegistro.Negados
                                                c.AcessoUsuario = HenryPrimmeAcesso.TipoAcessoUsuario.LivreNaoCadastrados
                                                c.TipoComunicacao = HenryPrimmeAcesso.TiposComunicacao.Serial485
                                                c.TamperExterno = HenryPrimmeAcesso.ConfiguracoesTamper.Bloqueio
                                                c.CatracaTipoPlaca = HenryPrimmeAcesso.TipoPlacaCatraca.Expansao
                                                c.CatracaLiberacao = HenryPrimmeAcesso.TipoLiberacaoCatraca.Ambos
                                                c.Luminosidade = HenryPrimmeAcesso.TiposLuminosidade.Interna
                                                c.AutoOn = True
                                                c.Volume = 3
                                                c.Leitor1 = New HenryPrimmeAcesso.sConfigLeitor With {.Configuracao = HenryPrimmeAcesso.ConfiguracoesLeitores.Wiegand, .Direcao = HenryPrimmeAcesso.TiposDirecoes.Entrada}
                                                c.Rele1 = New HenryPrimmeAcesso.sConfigRele With {.Configuracao = HenryPrimmeAcesso.ConfiguracoesRele.SomenteSaida, .Tempo = 5}
                                                c.MensagemEntradaLinha1 = HenryPrimmeAcesso.TipoMensagensPadrao.Personalizada
                                                c.MensagemEntradaLinha1Personalizada = "BEM VINDO"
                                                Return c
                                            End Function)

            ' Sending the configuration issues exactly two commands. The second must be the
            ' AUTO_ON one, which carries the AutoOn = True set above.
            Assert.False(driver.EnviaConfiguracoes(equip).ErroComunicacao)
            Assert.Equal(2, sim.Comandos.Count)
            Assert.Equal("EC+AUTO_ON[H]", sim.Comandos(1))
            Assert.False(driver.EnviaMensagensPadrao(equip).ErroComunicacao)

            ' A second equipment with the defaults reads all of it back from the device.
            Dim lido = Equipamento(s, sim)
            ' The second equipment starts with default config and an empty message set. Both reads
            ' must overwrite its Config text so that it matches the first equipment's text field
            ' for field.
            Assert.False(driver.RecebeConfiguracoes(lido).ErroComunicacao)
            Assert.False(driver.RecebeMensagensPadrao(lido).ErroComunicacao)
            Assert.Equal(equip.Config, lido.Config)

            ' The clock goes in the device's format whatever this computer's culture.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            ' In de-DE the "/" in a date format becomes ".", so the culture is set back to pt-BR
            ' before building the expected date. The device string must still start with dd/MM/yy
            ' although it was produced under de-DE.
            Assert.False(driver.EnviaDataHora(equip).ErroComunicacao)
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("pt-BR")
            Assert.StartsWith(Now.ToString("dd/MM/yy"), sim.DataHora)
            Assert.EndsWith("]00/01/01]00/01/01", sim.DataHora)

            sim.Usuarios.AddRange({"1[A[[1[1", "2[B[[1[2"})
            Dim valor As String = ""
            ' The status value comes back as text: two users placed in the simulator give "2".
            Assert.False(driver.RecebeStatus(equip, HenryPrimmeAcesso.TiposStatus.QtdeUsuarios, valor).ErroComunicacao)
            Assert.Equal("2", valor)
        End Using
    End Sub

    <Fact>
    Public Sub Pessoas_e_horarios_enviados_e_apagados_os_que_so_o_equipamento_tem()
        Dim s = NovaSessao()
        Dim db = Cria_Database(s)
        db.RetornaTabela("insert into horarios (id, nome) values (1, 'Sempre liberado')")
        db.RetornaTabela("insert into horarios (id, nome) values (2, 'Comercial')")
        db.RetornaTabela("insert into horarios_itens (horario_id, inicio, fim, seg, ter, qua, qui, sex, sab, dom, fer) values (2, '08:00', '12:00', 1, 1, 1, 1, 1, 0, 0, 0)")
        db.RetornaTabela("insert into pessoas (id, nome, n_identificador, sem_digital, estado, master, classificacao_id, horario_id) values (1, 'Ana', '10', 0, 0, 0, 2, 2)")
        db.RetornaTabela("insert into pessoas (id, nome, n_identificador, sem_digital, estado, master, classificacao_id, horario_id) values (2, 'Bruno', '11', 0, 2, 0, 2, 2)")
        Using sim As New SimuladorPrimmeAcesso
            sim.Usuarios.AddRange({"5[Ana antiga[[1[10", "99[Zeca[[1[99"})

            ' Ana and Bruno exist locally, while the device already holds an old Ana in slot 5 and
            ' a Zeca in slot 99.
            Dim resposta = New HenryPrimmeAcesso(s).EnviarPessoasHorarios(Equipamento(s, sim), False, False)

            Assert.False(resposta.ErroComunicacao)
            ' The single period comes from the only horarios_itens row. Its Monday-to-Friday flags
            ' appear as the digits 23456, and its times gain seconds.
            Assert.Equal({"1[08:00:00[12:00:00[23456"}, sim.Periodos)
            ' The schedule name "Comercial" reaches the device cut to "Comercia", eight
            ' characters.
            Assert.Equal({"1[Comercia[1[1"}, sim.Horarios)
            ' Ana keeps the slot the device gave her, Zeca (only on the device) is deleted.
            Assert.Equal({"5[Ana[[1[10", "11[Bruno[[1[11"}, sim.Usuarios)
        End Using
    End Sub

    <Fact>
    Public Sub Registros_offline_recebidos_confirmados_gravados_e_indice_guardado()
        Dim s = NovaSessao()
        Using sim As New SimuladorPrimmeAcesso
            sim.Registros.AddRange({"1[1[0123[10/05/2024 08:00:00[1[0[5",
                                    "2[30[0124[10/05/2024 08:05:00[2[0[4",
                                    "3[99[0125[10/05/2024 08:06:00[1[0[1",
                                    "4[1[0126[10/05/2024 09:00:00[1[0[0"})
            Dim equip = Equipamento(s, sim)
            Dim driver As New HenryPrimmeAcesso(s)

            Dim resposta = driver.RecebeRegistrosOffline(equip)

            Assert.False(resposta.ErroComunicacao)
            ' Four records are on the device but only three count as processed, because the one
            ' with event 99 is skipped.
            Assert.Equal(3, resposta.RegistrosProcessados)
            ' Event 99 is not an access; all four are confirmed.
            Assert.Equal({"0123;10/05/2024;08:00:00;E;" & equip.ID & ";255;0;0;1;5",
                          "0124;10/05/2024;08:05:00;S;" & equip.ID & ";255;0;1;1;1",
                          "0126;10/05/2024;09:00:00;E;" & equip.ID & ";255;0;0;1;0"}, File.ReadAllLines(Path.Combine(s.CaminhoApp, "Batidas.txt")))
            ' Confirmation covers every record read, including the skipped one, so the simulator
            ' sees four collected.
            Assert.Equal(4, sim.Coletados.Count)
            ' The index is read back from the database row, not from the in-memory equipment. The
            ' saved value is 5, one past the highest record index (4).
            Assert.Equal(5L, driver.RetornaConfig(CStr(Valor(s, "select config from equipamentos where id = " & equip.ID))).UltimoIndiceBatidas)
            ' The offline data list holds one entry per processed access (three) until
            ' ApagaListaDadosOffline empties it.
            Assert.Equal(3, driver.RetornaListaDadosOffline().Count)
            driver.ApagaListaDadosOffline()
            Assert.Empty(driver.RetornaListaDadosOffline())

            ' The pending count fails: reported, and the connection is closed all the same.
            sim.ComandoOcupado = "RQ"
            ' The simulator answers busy once to the pending-count command. Unlike the busy case
            ' for templates, here the call ends with an error.
            sim.VezesOcupado = 1
            Assert.True(driver.RecebeRegistrosOffline(equip).ErroComunicacao)
            ' Esperar polls the condition up to the given limit. The simulator's open-connection
            ' count must drop to zero, so the error path still closes the socket.
            Assert.True(Esperar(Function() sim.Abertas = 0, 5))
        End Using
    End Sub

    <Fact>
    Public Sub Digitais_enviadas_listadas_recebidas_e_apagadas()
        Dim s = NovaSessao()
        Dim modelos = PessoaComDigitais(s)
        Using sim As New SimuladorPrimmeAcesso
            Dim equip = Equipamento(s, sim)
            Dim driver As New HenryPrimmeAcesso(s)

            ' The person the device lacks is registered first, then her templates go.
            Assert.False(driver.EnviaDigitais(equip, ListaDigitais(s, "10")).ErroComunicacao)
            ' Ana was absent from the device, so she is registered with her identifier used as the
            ' slot, and one card entry is created for her.
            Assert.Equal({"10[Ana[[1[10"}, sim.Usuarios)
            Assert.Single(sim.Cartoes)
            ' The simulator stores each template as a string; encoding it back with Windows-1252
            ' must give the original bytes in finger order.
            Assert.Equal(modelos, sim.Digitais("10").Select(Function(m) ENCODING_WINDOWS_1252.GetBytes(m)).ToArray())

            ' The list ends on code 26 (end of list) without an error.
            Dim lista As New ScannersDigitais.DataTableListaDigitais With {.minhaSESSAO = s}
            ' The device holds two templates for identifier 10, yet the list gets a single row for
            ' her.
            Assert.False(driver.RecebeListaDigitais(equip, lista).ErroComunicacao)
            Assert.Equal("10", lista.Rows.Cast(Of DataRow).Single()("n_identificador"))

            ' Local templates are deleted first so the next call must rebuild both rows from what
            ' the device returns.
            Cria_Database(s).RetornaTabela("delete from pessoas_digitais")
            Assert.False(driver.RecebeDigitais(equip, lista).ErroComunicacao)
            Using dt = Cria_Database(s).RetornaTabela("select template, template_codigo, pessoa_id, tipo_biometria from pessoas_digitais order by template_codigo")
                Assert.Equal(modelos, dt.Rows.Cast(Of DataRow).Select(Function(r) DirectCast(r("template"), Byte())).ToArray())
                Assert.Equal({"10-0", "10-1"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("template_codigo"))))
                ' The person ID is resolved from identifier "10" to person 1, and the biometry
                ' type is stored on every row.
                Assert.All(dt.Rows.Cast(Of DataRow), Sub(r) Assert.Equal({1L, 11L}, {CLng(r("pessoa_id")), CLng(r("tipo_biometria"))}))
            End Using
            ' Stored templates are replaced, not repeated, for each finger row of the identifier.
            lista.IncluirLinha("10", "1", False, False, "10-1", ScannersDigitais.TiposBiometrias.PrimmeArgos)
            ' Now the list has two rows for identifier 10 (fingers 0 and 1) and the device two
            ' templates. The table still holds 2 rows, not 4, after this second receive.
            Assert.False(driver.RecebeDigitais(equip, lista).ErroComunicacao)
            Assert.Equal(2L, CLng(Valor(s, "select count(*) from pessoas_digitais")))

            ' Deleting by template code takes both of Ana's templates off the device.
            Assert.False(driver.ApagarDigitais(equip, {"10-0", "10-1"}).ErroComunicacao)
            Assert.Empty(sim.Digitais)
            ' A template for an identifier the database never had; deleting all must remove it
            ' too.
            sim.Digitais("77") = New List(Of String) From {New String("x"c, 384)}
            Assert.False(driver.ApagarDigitaisTodas(equip).ErroComunicacao)
            Assert.Empty(sim.Digitais)

            ' A reply that does not decode is reported, and the connection is closed all the same.
            sim.Digitais("10") = New List(Of String) From {New String("x"c, 385)}
            ' A 385-character template, one longer than the 384 stored, cannot be decoded and
            ' makes the receive fail.
            Assert.True(driver.RecebeDigitais(equip, lista).ErroComunicacao)
            Assert.True(Esperar(Function() sim.Abertas = 0, 5))
        End Using
    End Sub

    <Fact>
    Public Sub Modo_online_eventos_respostas_liberacoes_coleta_e_pausa()
        Dim s = NovaSessao()
        Using sim As New SimuladorPrimmeAcesso
            sim.Registros.Add("1[1[0123[10/05/2024 08:00:00[1[0[5")
            Dim equip = Equipamento(s, sim)
            Dim driver As New HenryPrimmeAcesso(s)
            ' pendentes starts at -1 so the wait can tell "event not raised yet" from a count of
            ' zero.
            Dim estados As New List(Of Boolean), pendentes As Integer = -1, erros As New List(Of Exception)
            Dim acesso As HenryPrimmeAcesso.sAcessoOnline, evento As String = ""
            AddHandler driver.MudouEstadoOnline, Sub(conectado, id) estados.Add(conectado)
            AddHandler driver.ExistemRegistrosOffline, Sub(id, quantidade) pendentes = quantidade
            AddHandler driver.EventoOnline, Sub(id, dados) If dados <> "" Then evento = dados
            AddHandler driver.GerouException, Sub(ex) erros.Add(ex)
            ' A plain denial, with an empty message.
            AddHandler driver.RegistroOnline, Sub(registro)
                                                  acesso = registro
                                                  ' The answer is given from inside the RegistroOnline
                                                  ' handler, on the driver's own loop, using the
                                                  ' peripheral the event reported.
                                                  driver.RespostaOnline(New stuRESPOSTA_ONLINE With {.Liberacao = TiposRespostaOnline.Negado, .Mensagem = ""}, registro.Periferico)
                                              End Sub

            driver.IniciaOnline(equip)
            ' Going online must both report the connection and announce the one record waiting on
            ' the simulator.
            Assert.True(Esperar(Function() estados.Contains(True) AndAlso pendentes = 1, 20))

            sim.EnviarEvento("0]0123]10/05/2024 08:00:00]2]0]5]")
            Assert.True(Esperar(Function() sim.RespostasOnline.Count = 1, 20))
            ' A denial with an empty message reaches the device as "30]3]]".
            Assert.Equal("30]3]]", sim.RespostasOnline(0))
            Assert.Equal("0123", acesso.Matricula)
            ' The "2" after the timestamp marks an exit, matching the offline record whose "2"
            ' became "S".
            Assert.True(acesso.EhSaida)
            Assert.Equal(TiposPerifericos.Biometria, acesso.Periferico)
            Assert.Equal(equip.ID, acesso.EquipamentoID)

            sim.EnviarEvento("9]PORTA ABERTA")
            ' A message that is not an access event is passed on as-is through EventoOnline. The
            ' handler ignores empty texts, so only a non-empty one can end the wait.
            Assert.True(Esperar(Function() evento = "9]PORTA ABERTA", 20))

            driver.EnviarLiberacaoCatracaUnica()
            Assert.True(Esperar(Function() sim.RespostasOnline.Count = 2, 20))
            ' A single turnstile release needs no pending access and goes out as "4]3] Acesso
            ' Liberado]".
            Assert.Equal("4]3] Acesso Liberado]", sim.RespostasOnline(1))

            driver.SolicitarInicioColetaOff()
            ' The request is taken up by the online loop; ColetaOffEmEspera turns false once it
            ' has collected, and the one record index is confirmed.
            Assert.True(Esperar(Function() Not driver.ColetaOffEmEspera, 20))
            Assert.Equal({"1"}, sim.Coletados)

            ' Paused, a caller uses the online connection for its own command.
            driver.PausarComunicacaoOnline()
            ' Between pause and continue the caller's command runs over the online connection
            ' without the loop competing for it.
            Assert.False(driver.EnviaDataHora(equip).ErroComunicacao)
            driver.ContinuarComunicacaoOnline()
            Assert.NotEqual("", sim.DataHora)

            ' Sent straight away; the loop takes the device's answers as events.
            Assert.True(driver.EnviarLiberacaoCatracaContinuo(HenryPrimmeAcesso.TipoLiberacaoCatraca.Entrada))
            ' Continuous release returns True at once; the command is checked by polling because
            ' the loop reads the device's reply.
            Assert.True(Esperar(Function() sim.Comandos.Contains("EC+EXP_TIPO_LIBERACAO[E]"), 20))
            Assert.True(driver.CancelarLiberacaoCatracaContinuo())
            ' Cancelling sends the same command with B instead of E.
            Assert.True(Esperar(Function() sim.Comandos.Contains("EC+EXP_TIPO_LIBERACAO[B]"), 20))

            driver.FinalizaOnline()
            ' The disconnected state is already reported when FinalizaOnline returns, so no wait
            ' is needed.
            Assert.False(estados.Last())
            ' No exception was raised through GerouException during the whole session.
            Assert.Empty(erros)
        End Using
    End Sub

    <Fact>
    Public Sub Abortar_interrompe_a_coleta_com_a_mensagem_de_cancelamento()
        Dim s = NovaSessao()
        Using sim As New SimuladorPrimmeAcesso
            sim.Registros.Add("1[1[0123[10/05/2024 08:00:00[1[0[5")
            Dim equip = Equipamento(s, sim)
            Dim driver As New HenryPrimmeAcesso(s)
            ' The abort is requested from the Mensagem handler, inside RecebeRegistrosOffline,
            ' once the message saying the records were received arrives.
            AddHandler driver.Mensagem, Sub(texto) If texto.EndsWith("recebidos") Then driver.AbortaOperacaoCorrente()

            Dim resposta = driver.RecebeRegistrosOffline(equip)

            ' The abort surfaces as a communication error carrying the cancel message rather than
            ' as an exception.
            Assert.True(resposta.ErroComunicacao)
            Assert.Equal("Operação cancelada pelo usuário", resposta.MensagemErro)
            ' The index in the database is still 0, so an aborted collection saves nothing.
            Assert.Equal(0L, driver.RetornaConfig(CStr(Valor(s, "select config from equipamentos where id = " & equip.ID))).UltimoIndiceBatidas)
        End Using
    End Sub

    <Fact>
    Public Sub Config_em_texto_caracteres_reservados_e_leitores_de_ambos_os_lados()
        Dim driver As New HenryPrimmeAcesso(NovaSessao())
        Dim cfg = driver.RetornaConfig("")
        cfg.Modelo = HenryPrimmeAcesso.TiposModelo.PRIMME2
        cfg.UltimoIndiceBatidas = 42
        cfg.CatracaTempoAcionamento = 9
        cfg.Leitor1 = New HenryPrimmeAcesso.sConfigLeitor With {.Configuracao = HenryPrimmeAcesso.ConfiguracoesLeitores.CodigoDeBarras, .Direcao = HenryPrimmeAcesso.TiposDirecoes.Ambos}
        cfg.LeitorBiometria = New HenryPrimmeAcesso.sConfigLeitorBio With {.ModuloBiometrico = True, .Direcao = HenryPrimmeAcesso.TiposDirecoes.Ambos}
        cfg.IpServidor = "10.0.0.9"

        Dim texto = driver.RetornaStringConfig(cfg)
        ' The config text has 79 fields separated by backslashes; the round trip text to config to
        ' text gives the same text.
        Assert.Equal(79, texto.Split("\"c).Length)
        Assert.Equal(texto, driver.RetornaStringConfig(driver.RetornaConfig(texto)))
        Assert.Equal(42L, driver.RetornaConfig(texto).UltimoIndiceBatidas)
        ' A text written before the later fields existed keeps their defaults.
        Dim antigo = driver.RetornaConfig(String.Join("\", texto.Split("\"c).Take(53)))
        ' Only the first 53 fields are kept: Modelo lies among them and survives, while
        ' CatracaTempoAcionamento lies beyond them and falls back to the default 3 instead of 9.
        Assert.Equal(HenryPrimmeAcesso.TiposModelo.PRIMME2, antigo.Modelo)
        Assert.Equal(3US, antigo.CatracaTempoAcionamento)

        ' Each reserved character (+, [, ], /) becomes a single space, so lengths are unchanged.
        Assert.Equal("A B C D E", driver.RemoveCaracteresReservados("A+B[C]D/E"))

        ' RetornarPerifericoAmbosLados reads the config of the equipment set in
        ' DadosEquipamentoOnline: Leitor1 is a barcode reader for both directions and the
        ' biometric module too, and nothing else is configured that way.
        driver.DadosEquipamentoOnline = New Equipamentos.stuEQUIPAMENTO With {.Config = texto}
        Assert.True(driver.RetornarPerifericoAmbosLados(TiposPerifericos.Barras))
        Assert.True(driver.RetornarPerifericoAmbosLados(TiposPerifericos.Biometria))
        Assert.False(driver.RetornarPerifericoAmbosLados(TiposPerifericos.Mifare))
        Assert.False(driver.RetornarPerifericoAmbosLados(TiposPerifericos.Teclado))
    End Sub

    <Fact>
    Public Sub Envio_de_digitais_repete_quando_ocupado_e_para_no_limite()
        Dim s = NovaSessao()
        PessoaComDigitais(s)
        Using sim As New SimuladorPrimmeAcesso
            ' The card is already on the simulator, so no registration command is sent and the
            ' first command is ED.
            sim.Cartoes.Add("10[10")
            sim.ComandoOcupado = "ED"
            sim.VezesOcupado = 1
            Dim equip = Equipamento(s, sim)
            Dim driver As New HenryPrimmeAcesso(s)

            ' 29 (busy): tried again after a second.
            Assert.False(driver.EnviaDigitais(equip, ListaDigitais(s, "10")).ErroComunicacao)
            ' One busy answer to ED leaves exactly two ED commands for the two templates, and both
            ' templates are stored.
            Assert.Equal(2, sim.Comandos.Where(Function(c) c.StartsWith("ED+")).Count)
            Assert.Equal(2, sim.Digitais("10").Count)

            ' 27 (limit): stops with the limit message, before an identifier that would fit.
            sim.Digitais.Clear()
            ' With a limit of 1, nothing is stored, not even identifier 11, which has no templates
            ' locally.
            sim.LimiteDigitais = 1
            sim.Cartoes.Add("11[11")
            Dim resposta = driver.EnviaDigitais(equip, ListaDigitais(s, "10", "11"))
            Assert.True(resposta.ErroComunicacao)
            Assert.Equal("O limite de biometrias foi atingido", resposta.MensagemErro)
            Assert.Empty(sim.Digitais)

            ' The terminal refuses the person: her error comes back, and no template is sent.
            sim.LimiteDigitais = Integer.MaxValue
            sim.Cartoes.Clear()
            ' Without the card, the person must be registered first. The registration command gets
            ' one busy answer, and unlike ED this ends in an error with no template sent.
            sim.ComandoOcupado = "EU"
            sim.VezesOcupado = 1
            Assert.True(driver.EnviaDigitais(equip, ListaDigitais(s, "10")).ErroComunicacao)
            Assert.Empty(sim.Digitais)

            ' On Argos a blocked person the terminal lacks is reported, and none of her rows is sent.
            Executa(s, "update pessoas set estado = " & CByte(TipoEstadoPessoa.Bloqueado))
            ' Every person is now blocked. An Argos equipment is created on the same simulator,
            ' and the list names identifier 10 twice. The error must name Ana, and neither row may
            ' send a template.
            Dim argos = Equipamento(s, sim, Function(c)
                                                c.Modelo = HenryPrimmeAcesso.TiposModelo.ARGOS
                                                Return c
                                            End Function)
            resposta = driver.EnviaDigitais(argos, ListaDigitais(s, "10", "10"))
            Assert.True(resposta.ErroComunicacao)
            Assert.Contains("Ana", resposta.MensagemErro)
            Assert.Empty(sim.Digitais)
        End Using
    End Sub

End Class
