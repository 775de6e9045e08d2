Imports System.Drawing

''' <summary>
''' The SecMCANet terminal driver over its own protocol, against the terminal stand-in on 127.0.0.1
''' (terminal number 300 unless said), equipment id 3.
''' </summary>
Public Class SecMCANetTestes

    ''' <summary>
    ''' Appends a directory separator to CaminhoApp, because later paths are built by plain
    ''' concatenation such as s.CaminhoApp &amp; "mca.bin"; without it those files would sit beside
    ''' the folder under a joined name.
    ''' </summary>
    Private Shared Function Sessao() As Sessao
        Dim s = NovaSessao()
        s.CaminhoApp &= Path.DirectorySeparatorChar
        Return s
    End Function

    Private Shared Function Equipamento(terminal As TerminalMcaNetSimulado, driver As SecMCANet) As Equipamentos.stuEQUIPAMENTO
        Dim config As New SecMCANet.McaNetConfig With {.SenhaTecnica = "12", .TipoComunicacao = SecMCANet.McaNetTipoCom.OnOff,
            .CfgTeclado = SecMCANet.McaNetTipoEntradaDados.PerguntaES, .CfgBiometria = SecMCANet.McaNetTipoEntradaDados.Entrada, .TipoBiometria = 1,
            .TcpIPSubRede = "255.255.255.0", .TcpIPGateway = "127.0.0.1", .PortaCom = terminal.Porta}
        Return New Equipamentos.stuEQUIPAMENTO With {.ID = 3, .Codigo = terminal.Codigo, .IP = "127.0.0.1", .Catraca = True, .Config = driver.RetornaString(config)}
    End Function

    ''' <summary>
    ''' The steps share one equipment and keep their order: RecebeConfiguracoes writes the values it
    ''' reads back into equip.Config, which is why the check below parses equip.Config.
    ''' </summary>
    <Fact>
    Public Sub Configuracao_data_hora_e_firmware()
        Dim s = Sessao()
        Dim driver As New SecMCANet(s)
        Using terminal As New TerminalMcaNetSimulado(300)
            Dim equip = Equipamento(terminal, driver)
            Assert.False(driver.EnviaConfiguracoes(equip).ErroComunicacao)
            ' Number 300 as 1, 44, the password padded to "00012", on/off, turnstile; biometrics on entry.
            Assert.Equal(New Byte() {1, 44, 48, 48, 48, 49, 50, 2, 1}, terminal.Configuracao.Take(9))
            Assert.Equal(CByte(SecMCANet.McaNetTipoEntradaDados.Entrada), terminal.Configuracao(15))

            ' Changed on the terminal, read back; the port is not in the reply and stays.
            terminal.Configuracao(12) = SecMCANet.McaNetTipoEntradaDados.Saida
            ' Byte 12 is the byte read back as CfgBarras, so Saida set here must come back as
            ' "Saida".
            Assert.False(driver.RecebeConfiguracoes(equip).ErroComunicacao)
            Dim config = driver.RetornaConfigEquipamento(equip.Config)
            ' SenhaTecnica now reads "00012", not the "12" set in Equipamento.
            Assert.Equal({"00012", "Saida", terminal.Porta.ToString()}, {config.SenhaTecnica, config.CfgBarras.ToString(), config.PortaCom.ToString()})

            Assert.False(driver.EnviaDataHora(equip).ErroComunicacao)
            Assert.InRange((Now - terminal.Relogio).TotalSeconds, 0, 10)

            Dim versao As String = Nothing
            terminal.VersaoFirmware = "MCA 2.1.0"
            Assert.False(driver.RecebeVersaoFirmware(equip, versao).ErroComunicacao)
            Assert.Equal("MCA 2.1.0", versao)

            ' 1300 bytes go in three chunks.
            Dim firmware = Enumerable.Range(0, 1300).Select(Function(i) CByte(i Mod 251)).ToArray()
            File.WriteAllBytes(s.CaminhoApp & "mca.bin", firmware)
            ' The byte-for-byte comparison checks that the chunks are joined in order and that the
            ' last, shorter one adds no padding.
            Assert.False(driver.EnviaFirmware(equip, s.CaminhoApp & "mca.bin").ErroComunicacao)
            Assert.Equal(firmware, terminal.Firmware)
        End Using
    End Sub

    ''' <summary>
    ''' Two records per packet splits the three records into packets of 2 and 1, so the collection
    ''' must keep asking after the first packet to reach "125".
    ''' </summary>
    <Fact>
    Public Sub Registros_coletados_por_pacote_e_recuperados()
        Dim s = Sessao()
        Dim driver As New SecMCANet(s)
        Using terminal As New TerminalMcaNetSimulado(300) With {.RegistrosPorPacote = 2}
            Dim equip = Equipamento(terminal, driver)
            ' Each record becomes a Batidas.txt line: the number; the date as dd/MM/yyyy
            ' (#3/5/2024# gives 05/03/2024); the time; E or S (the True on "124" gives S);
            ' equipment ID 3; and a last field from the peripheral: Biometria 5, Proximidade 3,
            ' Teclado 1.
            terminal.GuardarRegistro("123", #3/5/2024 8:07:09 AM#, False, SecMCANet.McaNetTipoPeriferico.Biometria)
            terminal.GuardarRegistro("124", #3/5/2024 9:00:00 AM#, True, SecMCANet.McaNetTipoPeriferico.Proximidade)
            terminal.GuardarRegistro("125", #3/6/2024 10:00:00 AM#, False, SecMCANet.McaNetTipoPeriferico.Teclado)

            Assert.False(driver.RecebeRegistrosOffline(equip).ErroComunicacao)
            ' Collection empties the terminal's store, and RecuperarRegistros at the end brings
            ' all three records back.
            Assert.Equal(0, terminal.RegistrosGuardados)
            Assert.Equal({"123;05/03/2024;08:07:09;E;3;0;0;0;1;5", "124;05/03/2024;09:00:00;S;3;0;0;0;1;3", "125;06/03/2024;10:00:00;E;3;0;0;0;1;1"},
                         File.ReadAllLines(s.CaminhoApp & "Batidas.txt"))
            Assert.Equal({"123", "124", "125"}, driver.RetornaListaDadosOffline().Select(Function(r) r.Matricula))

            Assert.False(driver.RecuperarRegistros(equip).ErroComunicacao)
            Assert.Equal(3, terminal.RegistrosGuardados)
        End Using
    End Sub

    <Fact>
    Public Sub Digitais_listadas_recebidas_enviadas_e_apagadas()
        Dim s = Sessao()
        Dim driver As New SecMCANet(s)
        ' Only "123" matches a person (8). "124" has no person, yet it is still listed and stored,
        ' as the count of 2 below shows.
        Cria_Database(s).RetornaTabela("insert into pessoas (id, nome, n_identificador) values (8, 'Ana', '123')")
        Using terminal As New TerminalMcaNetSimulado(300)
            Dim equip = Equipamento(terminal, driver)
            terminal.Digitais(123) = Tuple.Create(New Byte() {1, 2, 3}, #3/5/2024 8:00:00 AM#)
            terminal.Digitais(124) = Tuple.Create(New Byte() {4, 5}, #3/6/2024 9:10:11 AM#)

            Dim lista As New ScannersDigitais.DataTableListaDigitais With {.minhaSESSAO = s}
            Assert.False(driver.RecebeListaDigitais(equip, lista).ErroComunicacao)
            ' Rows keep the terminal's order and dates. pessoa_id comes from the list's own lookup
            ' of n_identificador through minhaSESSAO.
            Assert.Equal({"123", "124"}, lista.Rows.Cast(Of DataRow).Select(Function(r) r("n_identificador").ToString()))
            Assert.Equal(#3/6/2024 9:10:11 AM#, lista.Rows(1)("data"))
            Assert.Equal(8, lista.Rows(0)("pessoa_id"))

            Assert.False(driver.RecebeDigitais(equip, lista).ErroComunicacao)
            Assert.Equal(New Byte() {1, 2, 3}, Valor(s, "select template from pessoas_digitais where matricula_digital = '123' and tipo_biometria = 3 and pessoa_id = 8"))
            Assert.Equal(2L, Valor(s, "select count(*) from pessoas_digitais"))

            Assert.False(driver.ApagarDigitaisTodas(equip).ErroComunicacao)
            Assert.Empty(terminal.Digitais)
            ' Sending after the wipe restores {4, 5} under 124, so the list rows are enough to
            ' reach the templates that RecebeDigitais saved.
            Assert.False(driver.EnviaDigitais(equip, lista).ErroComunicacao)
            Assert.Equal(New Byte() {4, 5}, terminal.Digitais(124).Item1)

            Dim apagar = {"123"}
            Assert.False(driver.ApagarDigitais(equip, apagar).ErroComunicacao)
            Assert.Equal({124}, terminal.Digitais.Keys)
        End Using
    End Sub

    <Fact>
    Public Sub Horarios_e_pessoas_enviados()
        Dim s = Sessao()
        Dim driver As New SecMCANet(s)
        With Cria_Database(s)
            ' Each horario_itens row gives one frame per day flagged 1, so schedules 10 (seg, ter)
            ' and 11 (sab, fer) give four frames. In each frame the first two bytes hold the
            ' schedule's position (0 for 10, 1 for 11) and the third holds the day (seg 1, ter 2,
            ' sab 6, fer 7). The rest are the start and end hour and minute, e.g. 8, 0, 12, 30.
            .RetornaTabela("insert into horarios_itens (horario_id, inicio, fim, seg, ter, qua, qui, sex, sab, dom, fer) values (10, '08:00', '12:30', 1, 1, 0, 0, 0, 0, 0, 0)")
            .RetornaTabela("insert into horarios_itens (horario_id, inicio, fim, seg, ter, qua, qui, sex, sab, dom, fer) values (11, '13:00', '18:00', 0, 0, 0, 0, 0, 1, 0, 1)")
            ' Estado decides what is sent: Ana (0) gets her schedule 11 as position 1, Bia (2)
            ' gets 999, Caio (1) gets 998 and Davi (3) is not sent. 'Ána' arrives as "Ana".
            .RetornaTabela("insert into pessoas (id, nome, n_identificador, sem_digital, estado, classificacao_id, horario_id) values (1, 'Ána', '22', 1, 0, 1, 11)")
            .RetornaTabela("insert into pessoas (id, nome, n_identificador, sem_digital, estado, classificacao_id, horario_id) values (2, 'Bia', '5', 0, 2, 0, 10)")
            .RetornaTabela("insert into pessoas (id, nome, n_identificador, sem_digital, estado, classificacao_id, horario_id) values (3, 'Caio', '7', 0, 1, 0, 10)")
            .RetornaTabela("insert into pessoas (id, nome, n_identificador, sem_digital, estado, classificacao_id, horario_id) values (4, 'Davi', '8', 0, 3, 0, 10)")
            .RetornaTabela("insert into numeros_especiais (numero) values ('900')")
        End With
        Using terminal As New TerminalMcaNetSimulado(300)
            Assert.False(driver.EnviarPessoasHorarios(Equipamento(terminal, driver), False, False).ErroComunicacao)

            Assert.Equal({New Byte() {0, 0, 1, 8, 0, 12, 30}, New Byte() {0, 0, 2, 8, 0, 12, 30}, New Byte() {0, 1, 6, 13, 0, 18, 0}, New Byte() {0, 1, 7, 13, 0, 18, 0}},
                         terminal.Horarios)
            ' Number, name, schedule (free 999, blocked 998), without fingerprint, class 1; the dismissed left out.
            Dim pessoa = Function(p As Byte()) System.Text.Encoding.ASCII.GetString(p, 0, 20).TrimStart("0"c) & ";" & System.Text.Encoding.ASCII.GetString(p, 20, 50).TrimEnd(ChrW(0)) & ";" &
                                               (p(70) * 256 + p(71)).ToString() & ";" & p(72) & ";" & p(73)
            ' People come out as 5, 7, 22 and then the special 900, which is neither id order nor
            ' string order. The lambda reads 20 bytes of zero-padded number, 50 bytes of
            ' zero-padded name, a big-endian schedule (999 is 3, 231) and then the fingerprint and
            ' class bytes. 900 travels with its padded number as its name.
            Assert.Equal({"5;Bia;999;0;0", "7;Caio;998;0;0", "22;Ana;1;1;1", "900;00000000000000000900;999;0;0"}, terminal.Pessoas.Select(pessoa))
        End Using
    End Sub

    <Fact>
    Public Sub Online_registro_resposta_giro_e_polling()
        Dim driver As New SecMCANet(Sessao())
        Dim estados As New List(Of Boolean)
        Dim giros As New List(Of Boolean)
        Dim registro As SecMCANet.McaNetRegistro? = Nothing
        AddHandler driver.MudouEstadoOnline, Sub(conectado, id) estados.Add(conectado)
        AddHandler driver.RegistroOnline, Sub(r) registro = r
        AddHandler driver.SensorGiroCatraca, Sub(id, saida) giros.Add(saida)
        Using terminal As New TerminalMcaNetSimulado(300)
            driver.LigaOnline(Equipamento(terminal, driver))
            Try
                Esperar(Function() terminal.Pollings = 1)

                terminal.ApresentarCartao("4567", #3/5/2024 8:07:09 AM#, True, SecMCANet.McaNetTipoPeriferico.Mifare)
                Esperar(Function() registro.HasValue)
                Assert.Equal({"3", "4567", "05/03/2024 08:07:09", "True", "Mifare"}, {registro.Value.EquipamentoID.ToString(), registro.Value.NIdentificador,
                             registro.Value.DataHora.ToString("dd/MM/yyyy HH:mm:ss"), registro.Value.EhSaida.ToString(), registro.Value.Periferico.ToString()})

                ' The reply frame starts with bytes 2 and 3, the second matching the last
                ' argument, followed by the message space-padded to 32 ASCII bytes.
                Assert.False(driver.EnviaRespostaOnline(TiposRespostaOnline.Saida, "Ate logo", 3).ErroComunicacao)
                Esperar(Function() terminal.RespostasOnline.Count = 1)
                Assert.Equal({2, 3}, terminal.RespostasOnline(0).Take(2).Select(Function(b) CInt(b)))
                Assert.Equal("Ate logo".PadRight(32), System.Text.Encoding.ASCII.GetString(terminal.RespostasOnline(0), 2, 32))

                terminal.GirarBraco(True)
                Esperar(Function() giros.Count = 1)
                Assert.Equal({True}, giros)
                terminal.PedirPolling()
                Esperar(Function() terminal.Pollings = 2)
                Assert.Equal(2, terminal.Pollings)
                ' A single True shows that connecting raised MudouEstadoOnline once, and that
                ' neither the turn nor the extra poll raised it again.
                Assert.Equal({True}, estados)
            Finally
                driver.FinalizaOnline()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Digital_capturada_pelo_programa_do_scanner()
        Dim s = Sessao()
        ' The capture goes through SagemCaptura.exe in CaminhoApp. With no dedo.bmp there, it
        ' fails with the no-finger message.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SagemCaptura.exe"), s.CaminhoApp & "SagemCaptura.exe")
        Dim driver As New SecMCANet(s)

        Dim semDedo = driver.CapturarDigital()
        Assert.True(semDedo.Falha)
        Assert.Equal("Nenhum dedo no leitor", semDedo.MensagemFalha)

        Using dedo As New Bitmap(4, 6), bmp As New MemoryStream
            dedo.Save(bmp, Imaging.ImageFormat.Bmp)
            File.WriteAllBytes(s.CaminhoApp & "dedo.bmp", bmp.ToArray())
        End Using
        ' With a 4x6 bitmap in place, the capture returns a 32-byte template and an image of that
        ' size, and no digital.bin remains afterwards.
        Dim captura = driver.CapturarDigital()
        Assert.False(captura.Falha)
        Assert.Equal(32, captura.Template.Length)
        Assert.Equal(New Size(4, 6), captura.Imagem.Size)
        Assert.False(File.Exists(s.CaminhoApp & "digital.bin"))
    End Sub

    <Fact>
    Public Sub Respostas_de_erro_do_terminal()
        Dim s = Sessao()
        Dim driver As New SecMCANet(s)
        Using terminal As New TerminalMcaNetSimulado(300)
            Dim equip = Equipamento(terminal, driver)
            Dim versao As String = Nothing

            ' A frame for another number is refused in the acknowledgement.
            equip.Codigo = "301"
            Assert.Equal("Equipamento retornou número do equipamento inválido", driver.EnviaDataHora(equip).MensagemErro)
            equip.Codigo = "300"

            terminal.ChecksumErrado = True
            Assert.Equal("Erro de checksum nos dados recebidos do equipamento", driver.RecebeVersaoFirmware(equip, versao).MensagemErro)
            terminal.ChecksumErrado = False

            ' A template the terminal already has is a fingerprint failure: the run goes on and lists it.
            Call New PessoasDigitais(s).IncluirDigital(New PessoasDigitais.stuDIGITAL With {.MatriculaDigital = "55", .Template = {9}, .TipoBiometria = ScannersDigitais.TiposBiometrias.MCA_Sagem})
            Call New PessoasDigitais(s).IncluirDigital(New PessoasDigitais.stuDIGITAL With {.MatriculaDigital = "56", .Template = {8}, .TipoBiometria = ScannersDigitais.TiposBiometrias.MCA_Sagem})
            terminal.Digitais(55) = Tuple.Create(New Byte() {7}, Now)
            Dim lista As New ScannersDigitais.DataTableListaDigitais
            lista.IncluirLinha("55", "", False, False, "55", ScannersDigitais.TiposBiometrias.MCA_Sagem)
            lista.IncluirLinha("56", "", False, False, "56", ScannersDigitais.TiposBiometrias.MCA_Sagem)
            Dim envio = driver.EnviaDigitais(equip, lista)
            ' ErroComunicacao is True even though 56 was sent, so it does not mean that nothing
            ' reached the terminal.
            Assert.True(envio.ErroComunicacao)
            Assert.Contains(Environment.NewLine & "55" & Environment.NewLine, envio.MensagemErro)
            Assert.Equal(New Byte() {8}, terminal.Digitais(56).Item1)
        End Using
    End Sub

    <Fact>
    Public Sub Terminal_ausente_ou_mudo_esgota_a_espera()
        Dim driver As New SecMCANet(Sessao())
        Dim versao As String = Nothing
        Dim equip As Equipamentos.stuEQUIPAMENTO
        Using terminal As New TerminalMcaNetSimulado(300)
            equip = Equipamento(terminal, driver)
            terminal.Responde = False
            Dim inicio = Now
            Assert.Equal("Equipamento não respondeu ao comando", driver.RecebeVersaoFirmware(equip, versao).MensagemErro)
            Assert.InRange((Now - inicio).TotalSeconds, 29, 40)
        End Using

        Dim tentativa = Now
        Assert.Equal("Não foi possível conectar com o equipamento", driver.RecebeVersaoFirmware(equip, versao).MensagemErro)
        Assert.InRange((Now - tentativa).TotalSeconds, 4.5, 10)
    End Sub

End Class
