Imports GriauleFingerprintLibrary
Imports System.Threading

''' <summary>
''' The own fingerprint engine BiometriaGalnelia against the fingerprint SDK stand-in, with the
''' turnstile off (TipoCatraca.Desativado). One class, so the SDK's scanners are used by one test at
''' a time.
''' </summary>
Public Class BiometriaGalneliaTestes

    ''' <summary>
    ''' Polls the condition every 50 ms for up to 15 seconds, so a test can wait for events raised
    ''' on the engine's own threads. The condition is checked once more after the loop, so one that
    ''' became true right at the deadline still counts.
    ''' </summary>
    Private Shared Function Esperar(ByVal Condicao As Func(Of Boolean)) As Boolean
        Dim mFim = Now.AddSeconds(15)
        While Not Condicao() AndAlso Now < mFim
            Thread.Sleep(50)
        End While
        Return Condicao()
    End Function

    ''' <summary>
    ''' Builds a 200-byte template that depends only on N, so the same N always gives the same bytes
    ''' and can be matched again later. Byte i is (7·N·i + N) mod 256, so N=1 gives 1, 8, 15, and so
    ''' on. The first byte equals N, so the 250 people in the Match test each get a different
    ''' template.
    ''' </summary>
    Private Shared Function Dedo(ByVal N As Integer) As Byte()
        Return Enumerable.Range(0, 200).Select(Function(i) CByte((i * 7 * N + N) Mod 256)).ToArray()
    End Function

    ''' <summary>
    ''' A person with finger N kept as the engine's template (tipo_biometria 7).
    ''' </summary>
    Private Shared Sub Pessoa(ByVal s As Sessao, ByVal ID As Integer, ByVal N As Integer, Optional ByVal Matricula As String = Nothing)
        ' A pessoas row, with sem_digital 1 and estado 0, is inserted only when a registration
        ' number is given. Otherwise only the fingerprint row is written, as happens for all but
        ' one person in the Match test.
        If Matricula IsNot Nothing Then Cria_Database(s).RetornaTabela("insert into pessoas (id, nome, n_identificador, sem_digital, estado) values (" & ID & ", 'P', '" & Matricula & "', 1, 0)")
        Dim db = Cria_Database(s)
        ' Inicia_Insert starts a pending insert into pessoas_digitais. Each Insere_Campo adds a
        ' column to it, and nothing reaches the table until Atualiza runs.
        db.Inicia_Insert("pessoas_digitais")
        db.Insere_Campo("pessoa_id", ID, TiposCampos.Int)
        db.Insere_Campo("template", Dedo(N), TiposCampos.Binario)
        db.Insere_Campo("template_qualidade", 80, TiposCampos.Int)
        db.Insere_Campo("tipo_biometria", 7, TiposCampos.Int)
        db.Atualiza()
    End Sub

    ''' <summary>
    ''' Starts a background thread that places finger N on the named sensor every 200 ms until Feito
    ''' returns True. This feeds a capture call that blocks on the test thread. The thread is never
    ''' joined; it ends on its own once Feito turns True.
    ''' </summary>
    Private Shared Sub Escanear(ByVal Sensor As String, ByVal N As Integer, ByVal Feito As Func(Of Boolean))
        Dim mThread As New Thread(Sub()
                                      Do
                                          ' The sleep comes before the first reading, so the
                                          ' capture below has started before any finger arrives.
                                          ' The check after the sleep lets the loop stop without
                                          ' placing one more finger.
                                          Thread.Sleep(200)
                                          If Feito() Then Exit Do
                                          FingerprintCore.ColocarDedo(Sensor, Dedo(N))
                                      Loop
                                  End Sub)
        mThread.Start()
    End Sub

    <Fact>
    Public Sub Configuracoes_gerais_e_do_equipamento_voltam_como_foram_salvas()
        Dim s = NovaSessao()
        ' With nothing saved yet, the general settings come back with a tolerance of 70.
        Assert.Equal(70, New BiometriaGalnelia(s).RetornaConfiguracaoGeral().Tolerancia)
        ' Each step uses a new engine instance, so the values read back are the persisted ones
        ' rather than fields of the instance that saved them.
        Call New BiometriaGalnelia(s).SalvarConfiguracaoGeral(New BiometriaGalnelia.ConfiguracaoGeral With {
            .QualidadeMinima = BiometriaGalnelia.QualidadeBiometria.Alta, .MinimoCapturaDigitais = 2, .DesativarConferencia = True,
            .Tolerancia = 60, .RotacaoMaxima = 45, .ChaveLicenca = "ABC"})
        Dim geral = New BiometriaGalnelia(s).RetornaConfiguracaoGeral()
        Assert.Equal("Alta 2 True 60 45 ABC", String.Join(" ", geral.QualidadeMinima, geral.MinimoCapturaDigitais, geral.DesativarConferencia, geral.Tolerancia, geral.RotacaoMaxima, geral.ChaveLicenca))

        ' A known turnstile model gets its fixed pins; the reader fields follow only for the HenryCatmec3.
        Dim texto = BiometriaGalnelia.RetornaStringConfigs(New BiometriaGalnelia.Configuracoes With {.Leitor1 = "S1", .Leitor2 = "S2",
            .SentidoLeitor1 = BiometriaGalnelia.Sentido.Entrada, .SentidoLeitor2 = BiometriaGalnelia.Sentido.Saida, .TipoCatraca = BiometriaGalnelia.TipoCatraca.TrixXPLite,
            .PinoAcionaEntrada = 9, .PortaComunicacaoCatraca = 3, .TempoAcionamentoPino = 5})
        ' The fields are joined by "|": readers, their directions, the turnstile type and its
        ' pins, then port 3 and time 5. The 9 given for PinoAcionaEntrada does not survive:
        ' reading the string back gives 4 for that pin and 8 for PinoSensorSaida.
        Assert.Equal("S1|S2|1|2|2|4|7|6|8|0|3|5", texto)
        Dim lida = BiometriaGalnelia.RetornaConfigs(texto)
        Assert.Equal("S2 Saida TrixXPLite 4 8 3 5", String.Join(" ", lida.Leitor2, lida.SentidoLeitor2, lida.TipoCatraca, lida.PinoAcionaEntrada, lida.PinoSensorSaida, lida.PortaComunicacaoCatraca, lida.TempoAcionamentoPino))
        ' This string has 11 fields instead of the 12 written above, so the last field (the time)
        ' is missing and TempoAcionamentoPino falls back to 3.
        Assert.Equal(3, BiometriaGalnelia.RetornaConfigs("S1|S2|1|2|0|0|0|0|0|0|1").TempoAcionamentoPino)
    End Sub

    <Fact>
    Public Sub Cadastro_lista_os_scanners_captura_com_qualidade_crescente_e_cancela()
        Dim s = NovaSessao()
        ' With no scanner connected yet, a capture returns the message saying communication with
        ' the scanner could not be started.
        Assert.Equal("Não foi possível inicializar comunicação com o scanner", New BiometriaGalnelia(s).CapturarUmaDigital(Nothing, True).MensagemFalha)
        FingerprintCore.ConectarScanner("S1")
        Try
            Dim bio As New BiometriaGalnelia(s)
            Dim scanners() As String = Nothing
            ' RetornaListaScanners fills the ByRef array and reports communication trouble through
            ' ErroComunicacao in its result.
            Assert.False(bio.RetornaListaScanners(scanners).ErroComunicacao)
            Assert.Equal({"S1"}, scanners)

            bio.IniciarOnline()
            Dim capturas As New List(Of ScannersDigitais.TemplateScanner)
            ' Captures the same finger three times. The first capture passes Nothing as the
            ' reference, and the later ones pass the first capture's template. The reported
            ' qualities rise 1, 2, 3.
            For i As Integer = 1 To 3
                Dim feito As Boolean = False
                ' The lambda captures feito, so setting it after the capture returns stops this
                ' iteration's scanning thread before the next iteration starts another.
                Escanear("S1", 4, Function() feito)
                capturas.Add(bio.CapturarUmaDigital(If(i = 1, Nothing, capturas(0).Template), True))
                feito = True
            Next
            Assert.Equal({1, 2, 3}, capturas.Select(Function(c) c.Qualidade))
            Assert.Equal(Dedo(4), capturas(2).Template)
            Assert.Equal(16, capturas(2).Imagem.Width)

            ' A second thread cancels after 300 ms while the capture below is blocked with no
            ' finger placed. The capture then returns "Processo cancelado" instead of waiting.
            Dim cancelar As New Thread(Sub()
                                           Thread.Sleep(300)
                                           bio.CancelaCapturaUmaDigital()
                                       End Sub)
            cancelar.Start()
            Assert.Equal("Processo cancelado", bio.CapturarUmaDigital(Nothing, True).MensagemFalha)
            bio.PararOnline()
        Finally
            FingerprintCore.DesconectarScanner("S1")
        End Try
    End Sub

    <Fact>
    Public Sub Online_com_catraca_desativada_reconhece_a_digital_e_avisa_acesso_e_estado_do_leitor()
        Dim s = NovaSessao()
        ' Persons 1 and 2 own fingers 1 and 2. Finger 3, placed later, belongs to nobody.
        Pessoa(s, 1, 1, "1234")
        Pessoa(s, 2, 2, "5678")
        ' Reader S1 is set as the entry and S2 as the exit, with the turnstile type left at its
        ' default. Later the equipment is added online by ID 1 only, yet the accesses report
        ' Entrada and Saida, which come from the configuration saved here.
        Dim config = BiometriaGalnelia.RetornaStringConfigs(New BiometriaGalnelia.Configuracoes With {.Leitor1 = "S1", .Leitor2 = "S2",
            .SentidoLeitor1 = BiometriaGalnelia.Sentido.Entrada, .SentidoLeitor2 = BiometriaGalnelia.Sentido.Saida})
        Assert.Equal(Equipamentos.ResultadoGravacaoEquipamento.OK, New Equipamentos(s).IncluirEquipamento(New Equipamentos.stuEQUIPAMENTO With {
            .Codigo = "5", .Descricao = "Catraca", .Tipo = 40, .TipoComunicacao = TipoComunicacao.USB, .Config = config}))
        FingerprintCore.ConectarScanner("S1")
        Try
            Dim bio As New BiometriaGalnelia(s)
            Dim acessos As New List(Of String), estados As New List(Of String)
            AddHandler bio.AcessoOnline, Sub(pessoaId, matricula, equipamentoId, sentido, semDigital, periferico) acessos.Add(String.Join(" ", pessoaId, matricula, equipamentoId, sentido, semDigital, periferico))
            AddHandler bio.EstadoComunicacao, Sub(equipamentoId, conectado) estados.Add(equipamentoId & "=" & conectado)
            bio.AdicionarEquipamentoOnline(New Equipamentos.stuEQUIPAMENTO With {.ID = 1})
            bio.IniciarOnline()
            ' EstadoComunicacao reports "1=True" once equipment 1 is up. S2 is connected only
            ' after that, and its finger is still recognised.
            Assert.True(Esperar(Function() estados.Contains("1=True")))
            FingerprintCore.ConectarScanner("S2")

            FingerprintCore.ColocarDedo("S1", Dedo(1))
            Assert.True(Esperar(Function() acessos.Count = 1))
            FingerprintCore.ColocarDedo("S2", Dedo(2))
            Assert.True(Esperar(Function() acessos.Count = 2))
            ' Each access carries person id, registration number, equipment id, the reader's
            ' direction, True for semDigital (both people were stored with sem_digital 1) and the
            ' Biometria peripheral.
            Assert.Equal({"1 1234 1 Entrada True Biometria", "2 5678 1 Saida True Biometria"}, acessos)
            FingerprintCore.ColocarDedo("S1", Dedo(3))
            ' An unknown finger raises no access; an event row is written instead. The row is
            ' polled for because it appears on another thread.
            Assert.True(Esperar(Function() Valor(s, "select descricao from eventos_registros") IsNot Nothing))
            Assert.Equal("Digital não encontrada", Valor(s, "select descricao from eventos_registros"))

            ' The turnstile is off: answers and releases reach no pin.
            Assert.False(bio.AcionamentoAtivado(1))
            ' With the turnstile off, these calls must neither fail nor add accesses. The count is
            ' still 2 after PararOnline.
            bio.ResponderOnline(1, New stuRESPOSTA_ONLINE With {.Liberacao = TiposRespostaOnline.Entrada})
            bio.LiberarAcesso(1, BiometriaGalnelia.TipoLiberacao.LiberarUm, New stuRESPOSTA_ONLINE With {.Liberacao = TiposRespostaOnline.AmbosOsLados})

            FingerprintCore.DesconectarScanner("S1")
            ' Unplugging S1 makes the engine report "1=False" for equipment 1.
            Assert.True(Esperar(Function() estados.Contains("1=False")))
            bio.PararOnline()
            Assert.Equal(2, acessos.Count)
        Finally
            FingerprintCore.DesconectarScanner("S1")
            FingerprintCore.DesconectarScanner("S2")
        End Try
    End Sub

    <Fact>
    Public Sub Match_acha_a_pessoa_entre_muitas_digitais_ignora_a_propria_e_respeita_a_conferencia_desativada()
        Dim s = NovaSessao()
        ' Creates 250 people, each with their own finger. Only person 240 gets a pessoas row, with
        ' registration number 2400.
        For n As Integer = 1 To 250
            Pessoa(s, n, n, If(n = 240, "2400", Nothing))
        Next
        Dim bio As New BiometriaGalnelia(s)
        bio.IniciarOnline()
        Try
            ' Match returns the registration number of the person found. It is polled rather than
            ' checked once right after IniciarOnline, because it may not yet find the person at
            ' that moment.
            Assert.True(Esperar(Function() bio.Match(New ScannersDigitais.TemplateScanner With {.Template = Dedo(240)}) = "2400"))
            ' Finger 251 belongs to nobody, and Match answers "0".
            Assert.Equal("0", bio.Match(New ScannersDigitais.TemplateScanner With {.Template = Dedo(251)}))
            ' Finger 7 checked for person 99 gives True, but checked for its owner, person 7,
            ' gives False. So the person's own template is left out of the comparison.
            Assert.True(bio.ConferirDigital(Dedo(7), 99))
            Assert.False(bio.ConferirDigital(Dedo(7), 7))
            bio.SalvarConfiguracaoGeral(New BiometriaGalnelia.ConfiguracaoGeral With {.QualidadeMinima = BiometriaGalnelia.QualidadeBiometria.Media, .DesativarConferencia = True, .Tolerancia = 70})
            ' Once DesativarConferencia is saved, the same check that gave True now gives False.
            Assert.False(bio.ConferirDigital(Dedo(7), 99))
        Finally
            ' PararOnline sits in Finally, so the engine's threads stop even when an assertion
            ' fails.
            bio.PararOnline()
        End Try
    End Sub

End Class
