Imports Proveu.Comunicador
Imports UNIONCOMM.SDK.UCBioBSP

''' <summary>
''' The drivers ProveuAcesso, VirdiFOH02 and TecnibraIHMSocket against the stand-ins of their
''' terminals, scanners and vendor libraries. One class, so the stand-ins' shared state is used by
''' one test at a time.
''' </summary>
Public Class ProveuVirdiTecnibraTestes

    ''' <summary>
    ''' Polls every 50 ms for up to 15 seconds and returns the condition's final value. Callers
    ''' assert on that result instead of hanging when an event never arrives.
    ''' </summary>
    Private Shared Function Esperar(ByVal Condicao As Func(Of Boolean)) As Boolean
        Dim mFim = Now.AddSeconds(15)
        While Not Condicao() AndAlso Now < mFim
            Threading.Thread.Sleep(50)
        End While
        Return Condicao()
    End Function

    ''' <summary>
    ''' The features of finger N as the scanner stand-in reads them.
    ''' </summary>
    Private Shared Function Dedo(ByVal N As Integer) As Byte()
        ' Worked: finger 1 gives bytes 1, 8, 15 and so on from 7i+1 mod 256, and finger 2 gives 2,
        ' 16, 30. Each N thus yields a distinct, repeatable 200-byte set.
        Return Enumerable.Range(0, 200).Select(Function(i) CByte((i * 7 * N + N) Mod 256)).ToArray()
    End Function

    ''' <summary>
    ''' Enrols finger N through the scanner and keeps it in pessoas_digitais as the Virdi template.
    ''' </summary>
    Private Shared Sub Cadastrar(ByVal s As Sessao, ByVal Matricula As String, ByVal N As Integer, Optional ByVal PessoaID As Integer = 0)
        ' The scanner list is class-wide, so it is cleared before a single device is registered
        ' for the capture to find.
        UCBioAPI.Scanners.Clear()
        UCBioAPI.Scanners.Add(New UCBioAPI.Type.DEVICE_INFO_EX With {.NameID = 2, .Instance = 1, .Name = "HFDU"})
        UCBioAPI.DigitalNoSensor = Dedo(N)
        ' A fresh driver captures the finger, and its template is what gets stored rather than the
        ' raw bytes.
        Dim mCaptura = New VirdiFOH02(s).CapturarBiometria()
        ' The template code is the identifier, a dash and N. This is the key later used to send or
        ' delete that finger.
        Call New PessoasDigitais(s).IncluirDigital(New PessoasDigitais.stuDIGITAL With {.PessoaID = PessoaID, .MatriculaDigital = Matricula,
            .TemplateCodigo = Matricula & "-" & N, .Template = mCaptura.Template, .TipoBiometria = ScannersDigitais.TiposBiometrias.Virdi})
    End Sub

    <Fact>
    Public Sub TecnibraIHM_conecta_envia_comandos_e_recebe_registros_acessos_e_reconexao()
        Using terminal As New TerminalTecnibraIHM()
            terminal.Registros.AddRange({"0001234;15/03/2024 08:00", "0005678;15/03/2024 08:05"})
            Dim ihm As New TecnibraIHMSocket("127.0.0.1", "1")
            Dim estados As New List(Of Boolean), dados As New List(Of String), reconexoes, processados As Integer
            AddHandler ihm.MudouEstadoComunicacao, Sub(c) estados.Add(c)
            AddHandler ihm.DadosRecebidos, Sub(d) dados.Add(d)
            AddHandler ihm.HouveReconexao, Sub() reconexoes += 1
            ' Ok counts 1 and any other result counts 100, so a single total shows both how many
            ' commands ran and whether any failed.
            AddHandler ihm.ComandoProcessado, Sub(r, d) processados += If(r = TecnibraTCAIHM.ResultadoComando.Ok, 1, 100)

            ' A command sent before the connection is opened is refused.
            Assert.False(ihm.Envia_Comando("01;13;"))
            ihm.AbrirComunicacao()
            Assert.True(Esperar(Function() estados.Contains(True)))
            Assert.True(ihm.Envia_Comando("01;13;"))
            ' The reply joins both stored records with a vertical bar after the command prefix and
            ' ends with a carriage return.
            Assert.Equal("01;13;0001234;15/03/2024 08:00|0005678;15/03/2024 08:05" & vbCr, ihm.RetornaBufferRegistros())
            Assert.Equal(1, processados)

            terminal.SolicitarAcesso("01;15;0001234", "E")
            Assert.True(Esperar(Function() dados.Count = 1))
            ' The access request arrives as one 415-character block: the request, a carriage
            ' return, then the side letter.
            Assert.Equal(415, dados(0).Length)
            Assert.StartsWith("01;15;0001234" & vbCr & "E ", dados(0))
            ' The driver answers the terminal with the same command prefix.
            Assert.Contains("01;15;", terminal.Recebidos)

            terminal.Avisar("$")
            ' The dollar notice is expected to cause exactly one reconnection event.
            Assert.True(Esperar(Function() reconexoes = 1))
            ihm.FechaComunicacao()
            Assert.True(Esperar(Function() estados.Contains(False)))
        End Using
    End Sub

    <Fact>
    Public Sub VirdiFOH02_captura_confere_com_a_anterior_e_guarda_configuracoes()
        Dim s = NovaSessao()
        UCBioAPI.Scanners.Clear()
        UCBioAPI.Scanners.Add(New UCBioAPI.Type.DEVICE_INFO_EX With {.NameID = 2, .Instance = 1, .Name = "HFDU"})
        UCBioAPI.DigitalNoSensor = Dedo(1)
        ' The security level is read from the saved setting, while the capture count stays at its
        ' default of 2.
        s.SalvarConfig("Virdi_Nivel_Seguranca", "7")
        Dim virdi As New VirdiFOH02(s)
        Dim configuracoes = virdi.RetornarConfiguracoes()
        Assert.Equal(7UI, configuracoes.NivelSegurancaCaptura)
        Assert.Equal(2UI, configuracoes.QuantidadeCapturasNecessarias)
        configuracoes.TimeoutPadrao = 4000
        virdi.SalvarConfiguracoes(configuracoes)
        ' A new driver reads the changed timeout, so settings persist through the session and are
        ' not kept only in the object.
        Assert.Equal(4000, New VirdiFOH02(s).RetornarConfiguracoes().TimeoutPadrao)

        Dim captura = virdi.CapturarBiometria()
        Assert.False(captura.Falha, captura.MensagemFalha)
        Assert.Equal(100, captura.Qualidade)
        ' 1024 bytes with a width of 32 make 32 rows of 32 pixels, one byte per pixel.
        Assert.Equal(1024, captura.BytesImagem.Length)
        Assert.Equal(32, captura.Imagem.Width)
        ' The first pixel byte lands in the corner.
        Assert.Equal(captura.BytesImagem(0), DirectCast(captura.Imagem, Drawing.Bitmap).GetPixel(0, 0).R)
        ' Passing the previous template turns a capture into a comparison. The same finger passes,
        ' while another finger gives the similarity message.
        Assert.False(virdi.CapturarBiometria(captura.Template).Falha)
        UCBioAPI.DigitalNoSensor = Dedo(2)
        Assert.Equal("Digital não é semelhante à última informada", virdi.CapturarBiometria(captura.Template).MensagemFalha)
        UCBioAPI.DigitalNoSensor = Nothing
        ' With nothing on the sensor, the capture ends with the timeout message.
        Assert.Equal("Tempo de captura excedido", virdi.CapturarBiometria().MensagemFalha)
        UCBioAPI.Scanners.Clear()
        ' With no scanner listed, a new driver cannot start.
        Assert.Equal("Não foi possível inicializar comunicação com o scanner", New VirdiFOH02(s).CapturarBiometria().MensagemFalha)
    End Sub

    <Fact>
    Public Sub VirdiFOH02_reconhecimento_remoto_acha_a_digital_entre_as_da_base_e_recarrega_o_que_mudou()
        Dim s = NovaSessao()
        Cria_Database(s).RetornaTabela("insert into pessoas (id, nome, n_identificador, estado) values (1, 'Ana', '11', 0), (4, 'Bia', '44', 3)")
        Cadastrar(s, "11", 1, 1)
        Cadastrar(s, "22", 2)
        Cadastrar(s, "44", 4, 4)
        ' The 33 row copies finger 2's template with biometric type 3 instead of Virdi. Finger 2
        ' is still expected to match 22.
        Cria_Database(s).RetornaTabela("insert into pessoas_digitais (matricula_digital, template, tipo_biometria) select '33', template, 3 from pessoas_digitais where matricula_digital = '22'")
        Dim remoto As New VirdiFOH02.ReconhecimentoRemoto(s)
        remoto.CarregarDigitais()

        Assert.Equal("22", remoto.VerificarTemplate(Dedo(2)))
        Assert.Equal("11", remoto.VerificarTemplate(Dedo(1)))
        ' Finger 4 belongs to a person with state 3 and gives 0, the same answer as a finger never
        ' enrolled.
        Assert.Equal("0", remoto.VerificarTemplate(Dedo(4)))
        Assert.Equal("0", remoto.VerificarTemplate(Dedo(5)))

        Cadastrar(s, "55", 5)
        ' CarregarDigitais reloads from the table, so the newly enrolled finger is found.
        remoto.CarregarDigitais()
        Assert.Equal("55", remoto.VerificarTemplate(Dedo(5)))
        Call New PessoasDigitais(s).ExcluirDigital("11-1")
        remoto.CarregarDigitais()
        ' Once reloaded, a deleted finger is no longer matched, while the other fingers still are.
        Assert.Equal("0", remoto.VerificarTemplate(Dedo(1)))
        Assert.Equal("22", remoto.VerificarTemplate(Dedo(2)))
    End Sub

    Private Shared Function NovaSessaoProveu() As Sessao
        Dim s = NovaSessao()
        ' A separator is appended so that file names can be concatenated onto the folder, as
        ' Batidas.txt is below. The terminal list is cleared so that terminals left from other
        ' tests do not answer.
        s.CaminhoApp &= Path.DirectorySeparatorChar
        Comunicador.Terminais.Clear()
        Return s
    End Function

    Private Shared Function NovoTerminal(ByVal Numero As String) As Terminal
        Dim mTerminal As New Terminal With {.Numero = Numero, .IP = "127.0.0.1"}
        ' The terminal joins the shared list. Its number is the equipment code padded with zeros
        ' to four digits.
        Comunicador.Terminais.Add(mTerminal)
        Return mTerminal
    End Function

    <Fact>
    Public Sub ProveuAcesso_envia_pessoas_configuracoes_relogio_e_digitais_coleta_e_abre_o_gerenciador()
        Dim s = NovaSessaoProveu()
        Cria_Database(s).RetornaTabela("insert into pessoas (id, nome, n_identificador, sem_digital, estado, master, horario_id) values " &
            "(1, 'José Ávila', '1234', 0, 0, 0, 0), (2, 'Bloqueado', '99', 0, 3, 0, 0), (3, 'Mestre', '77', 1, 2, 1, 0)")
        Cria_Database(s).RetornaTabela("insert into numeros_especiais values ('555')")
        Cria_Database(s).RetornaTabela("insert into equipamentos (id, codigo, descricao, tipo) values (5, '7', 'Catraca', 30)")
        Dim terminal = NovoTerminal("0007")
        Dim proveu As New ProveuAcesso(s)
        ' Nothing gives the default settings. Only the new password and the first reader's action
        ' are changed before sending.
        Dim config = proveu.RetornaConfig(Nothing)
        config.SenhaNovaEquipamento = "4321"
        config.Leitor1 = ProveuAcesso.TipoAcaoLeitor.Entrada
        Dim equip As New Equipamentos.stuEQUIPAMENTO With {.ID = 5, .Codigo = "7", .Config = proveu.RetornaString(config)}

        Assert.Null(proveu.EnviarPessoasConfiguracoes(equip, False, False).MensagemErro)
        ' Each user line holds the identifier padded to 16 digits, the name without accents padded
        ' or cut to 16, two yes/no flags and a number. The blocked person is absent, and the
        ' special number is added with itself right-aligned as the name.
        Assert.Equal({"0000000000000077;Mestre          ;NAO;SIM;7", "0000000000001234;Jose Avila      ;SIM;SIM;0", "0000000000000555;             555;NAO;SIM;0"},
                     ENCODING_WINDOWS_1252.GetString(terminal.Arquivos("Usuarios.prv")).Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries))
        Assert.Contains("Leitor1=ENTRADA" & Environment.NewLine, ENCODING_WINDOWS_1252.GetString(terminal.Arquivos("Configuracao.ini")))
        Assert.Equal("4321", terminal.Senha)
        equip.Config = CStr(Valor(s, "select config from equipamentos where id = 5"))
        ' After the send, the saved equipment row holds the new password as the current one.
        Assert.Equal("4321", proveu.RetornaConfig(equip.Config).SenhaEquipamento)

        Assert.Null(proveu.EnviaDataHora(equip).MensagemErro)
        ' The terminal clock may be up to a minute behind now.
        Assert.InRange((Now - terminal.DataHora).TotalSeconds, 0, 60)
        terminal.Registros.Add("1234;15/03/2024;08:01;0;0;3;E;0;0;0")
        Assert.Null(proveu.RecebeRegistrosOffline(equip).MensagemErro)
        ' The collected record goes to the batch file with seconds added to the time and the
        ' equipment code after the direction letter.
        Assert.Equal({"1234;15/03/2024;08:01:00;E;7;255;0;0;1;5"}, File.ReadAllLines(s.CaminhoApp & "Batidas.txt"))
        Assert.Single(proveu.RetornaListaDadosOffline())

        Cadastrar(s, "1234", 1)
        Dim lista As New ScannersDigitais.DataTableListaDigitais
        lista.IncluirLinha("1234", "1", False, False, "1234-1", ScannersDigitais.TiposBiometrias.Virdi)
        Assert.Null(proveu.EnviarDigitais(equip, lista).MensagemErro)
        Dim digitais = terminal.Arquivos("Digitais.bin")
        ' The file is a 7-byte header followed by the finger's 200 feature bytes, which start at
        ' offset 7.
        Assert.Equal(807, digitais.Length)
        Assert.Equal({CByte(210), CByte(4), CByte(0), CByte(0), CByte(1), CByte(32), CByte(3)}, digitais.Take(7).ToArray())
        Assert.Equal(Dedo(1), digitais.Skip(7).Take(200).ToArray())
        Assert.Null(proveu.ApagarDigitais(equip, {"1234-1"}).MensagemErro)
        ' After the only finger is deleted, the file is just the header, and its fifth byte drops
        ' from 1 to 0.
        Assert.Equal({CByte(210), CByte(4), CByte(0), CByte(0), CByte(0), CByte(32), CByte(3)}, terminal.Arquivos("Digitais.bin"))

        Assert.Null(proveu.ExecutaGerenciadorBiometrico(equip).MensagemErro)
        Assert.True(terminal.GerenciadorAberto)
        ' A second start while the manager is running is refused with a message.
        Assert.Equal("O Gerenciador biométrico já esta em execução", proveu.ExecutaGerenciadorBiometrico(equip).MensagemErro)

        ' Busy with the manager, the terminal refuses the update: the new password stays pending.
        config.SenhaEquipamento = "4321"
        config.SenhaNovaEquipamento = "5555"
        equip.Config = proveu.RetornaString(config)
        Call New Equipamentos(s).SalvaConfig(5, equip.Config)
        Assert.NotNull(proveu.EnviarPessoasConfiguracoes(equip, False, False).MensagemErro)
        ' The failed send leaves the pending new password in the saved settings, so a later send
        ' can apply it.
        Assert.Equal("5555", proveu.RetornaConfig(CStr(Valor(s, "select config from equipamentos where id = 5"))).SenhaNovaEquipamento)
    End Sub

    <Fact>
    Public Sub ProveuAcesso_online_recebe_acessos_responde_libera_reconecta_e_finaliza()
        Dim s = NovaSessaoProveu()
        Cadastrar(s, "1234", 1)
        Dim terminal = NovoTerminal("0007"), outro = NovoTerminal("0008")
        terminal.Registros.Add("1234;15/03/2024;08:01;0;0;1;E;0;0;0")
        Dim proveu As New ProveuAcesso(s)
        Dim estados As New List(Of String), registros As New List(Of String), situacoes As New List(Of String), comOffline As New List(Of Integer)
        ' State events come from the driver's threads, so this list is changed under a lock.
        AddHandler proveu.MudouEstadoOnline, Sub(c, id)
                                                 SyncLock estados
                                                     estados.Add(id & "=" & c)
                                                 End SyncLock
                                             End Sub
        AddHandler proveu.ExistemRegistrosOffline, Sub(id) comOffline.Add(id)
        AddHandler proveu.RegistroOnline, Sub(indice, id, cracha, periferico, operacao, dataHora, mestre) registros.Add(String.Join(";", indice, id, cracha, periferico, operacao))
        AddHandler proveu.StatusOnline, Sub(id, situacao) situacoes.Add(id & "=" & situacao.ToString())
        ' The fingerprints are loaded before going online so that a fingerprint-only request can
        ' be resolved to an identifier.
        proveu.CarregarListaDigitais()
        proveu.LigaOnline(New Equipamentos.stuEQUIPAMENTO With {.ID = 5, .Codigo = "7", .IP = "127.0.0.1"})
        proveu.LigaOnline(New Equipamentos.stuEQUIPAMENTO With {.ID = 6, .Codigo = "8", .IP = "127.0.0.1"})
        ' Both devices have the same IP and are told apart by code. Device 5 reports its pending
        ' offline record once it connects.
        Assert.True(Esperar(Function() estados.Contains("5=True") AndAlso estados.Contains("6=True") AndAlso comOffline.Contains(5)))
        Assert.Single(proveu.RetornaListaDadosOffline(5))

        ' This request has no badge and only finger 1's feature bytes; the loaded templates
        ' resolve it to 1234.
        terminal.SolicitarAcesso("", 3, 1, "15/03/2024 08:02", "", Dedo(1))
        Assert.True(Esperar(Function() registros.Count = 1))
        Assert.Equal("0;5;1234;Biometria;Entrada", registros(0))
        ' The index 0 taken from the event ties this answer to that request.
        proveu.RespondeOnline(0, ProveuAcesso.TipoAcaoAcesso.LiberarEntrada, ProveuAcesso.TipoAcaoBiometria.NaoExige, "Bem vindo", "Ana", 3)
        Assert.Equal("RESPOSTA;1;0;Bem vindo;Ana;5", terminal.Comandos.Last())
        terminal.InformarStatus(1)
        ' Status 1 from the terminal is reported as a turn on the entry side.
        Assert.True(Esperar(Function() situacoes.Contains("5=GirouEntrada")))

        ' Records collected for a device that is not online stay out of the online devices' lists.
        outro.Registros.Add("77;15/03/2024;08:03;0;0;1;E;0;0;0")
        ' With devices online, an unknown code gives this message. A driver with none online gives
        ' a different message, as the other collection test shows.
        Assert.Equal("Equipamento não encontrado", proveu.RecebeRegistrosOffline(New Equipamentos.stuEQUIPAMENTO With {.ID = 9, .Codigo = "9"}).MensagemErro)
        Assert.Single(proveu.RetornaListaDadosOffline(5))
        ' The device 8 record stays on its terminal because that device was never collected.
        Assert.Empty(proveu.RetornaListaDadosOffline(6))

        terminal.Desligar()
        Assert.True(Esperar(Function() estados.Contains("5=False")))
        terminal.Ligado = True
        ' The driver notices the power drop and reconnects on its own. A reconnect counts only if
        ' it comes after the first drop.
        Assert.True(Esperar(Function() estados.LastIndexOf("5=True") > estados.IndexOf("5=False")))
        Assert.True(proveu.LiberarAcesso(5, 1))
        ' A release goes out as a LIBERAR command carrying the number passed in.
        Assert.Equal("LIBERAR;1;Acesso;Liberado;5", terminal.Comandos.Last())
        proveu.FinalizaOnline(5)
        Assert.False(proveu.LiberarAcesso(5, 1))
        ' After device 5 is finalized, a release to it fails while the other device still accepts
        ' one.
        Assert.True(proveu.LiberarAcesso(6, 2))
        Assert.Equal("LIBERAR;2;Acesso;Liberado;5", outro.Comandos.Last())
        proveu.FinalizaOnline(6)
    End Sub

    <Fact>
    Public Sub ProveuAcesso_arquivo_de_coleta_da_sentido_negado_confirmado_e_periferico()
        Dim s = NovaSessaoProveu()
        Dim terminal = NovoTerminal("0007")
        terminal.Registros.AddRange({"1234;15/03/2024;08:01;0;0;1;E;1;0;0", "1234;15/03/2024;12:00;0;1;2;S;1;0;0", "77;16/03/2024;13:30;0;0;5;D;0;0;0",
                                    "77;16/03/2024;13:31;0;0;9;E", "88;16/03/2024;14:00;0;0;7;E;0;0;0"})
        Dim proveu As New ProveuAcesso(s)
        Dim config = proveu.RetornaConfig("")
        config.TipoLeitor = ProveuAcesso.OpcoesTipoLeitor.Proximidade
        Dim equip As New Equipamentos.stuEQUIPAMENTO With {.ID = 5, .Codigo = "7", .ControlarGiro = True, .Config = proveu.RetornaString(config)}

        Assert.Null(proveu.RecebeRegistrosOffline(equip).MensagemErro)
        equip.Catraca = True
        terminal.Registros.AddRange({"1234;17/03/2024;08:00;0;0;1;E;1;0;0", "1234;17/03/2024;08:05;0;0;1;E;0;0;0"})
        ' The second collection runs with Catraca on and appends to the same batch file. Its two
        ' records differ in one input flag and come out with different values in the ninth field.
        Assert.Null(proveu.RecebeRegistrosOffline(equip).MensagemErro)

        Assert.Equal({"1234;15/03/2024;08:01:00;E;7;255;0;0;1;3", "1234;15/03/2024;12:00:00;S;7;255;0;1;1;1", "77;16/03/2024;13:30:00;E;7;255;0;0;0;5",
                      "88;16/03/2024;14:00:00;E;7;255;0;0;1;6", "1234;17/03/2024;08:00:00;E;7;255;0;0;0;3", "1234;17/03/2024;08:05:00;E;7;255;0;0;1;3"},
                     File.ReadAllLines(s.CaminhoApp & "Batidas.txt"))
        ' The record with letter D is written with E in the file, but it is listed as Registro
        ' rather than as a direction.
        Assert.Equal("Entrada Saida Registro Entrada", String.Join(" ", proveu.RetornaListaDadosOffline().Take(4).Select(Function(r) r.TipoRegistro)))
        ' A driver with no device online reports an unknown code with this message.
        Assert.Equal("Equipamento não localizado", New ProveuAcesso(s).RecebeRegistrosOffline(New Equipamentos.stuEQUIPAMENTO With {.ID = 9, .Codigo = "9"}).MensagemErro)
    End Sub

    <Fact>
    Public Sub ProveuAcesso_recusa_digitais_de_numero_longo_ou_nao_numerico()
        Dim s = NovaSessaoProveu()
        NovoTerminal("0007")
        Cadastrar(s, "1234567890", 1)
        Cadastrar(s, "12a", 2)
        Dim equip As New Equipamentos.stuEQUIPAMENTO With {.ID = 5, .Codigo = "7"}
        Dim lista As New ScannersDigitais.DataTableListaDigitais
        lista.IncluirLinha("1234567890", "1", False, False, "1234567890-1", ScannersDigitais.TiposBiometrias.Virdi)
        ' A 10-digit identifier exceeds the 9-digit limit, so the send is refused.
        Assert.Equal("O campo N° Identificador deve possuir no máximo 9 dígitos", New ProveuAcesso(s).EnviarDigitais(equip, lista).MensagemErro)
        lista.Clear()
        lista.IncluirLinha("12a", "1", False, False, "12a-2", ScannersDigitais.TiposBiometrias.Virdi)
        ' Letters in the identifier are refused with their own message.
        Assert.Equal("O campo N° Identificador deve conter somente números", New ProveuAcesso(s).EnviarDigitais(equip, lista).MensagemErro)
    End Sub

End Class
