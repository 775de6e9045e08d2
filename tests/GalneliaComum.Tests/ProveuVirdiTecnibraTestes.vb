Imports Proveu.Comunicador
Imports UNIONCOMM.SDK.UCBioBSP

''' <summary>
''' The drivers ProveuAcesso, VirdiFOH02 and TecnibraIHMSocket against the stand-ins of their
''' terminals, scanners and vendor libraries. One class, so the stand-ins' shared state is used by
''' one test at a time.
''' </summary>
Public Class ProveuVirdiTecnibraTestes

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
        Return Enumerable.Range(0, 200).Select(Function(i) CByte((i * 7 * N + N) Mod 256)).ToArray()
    End Function

    ''' <summary>
    ''' Enrols finger N through the scanner and keeps it in pessoas_digitais as the Virdi template.
    ''' </summary>
    Private Shared Sub Cadastrar(ByVal s As Sessao, ByVal Matricula As String, ByVal N As Integer, Optional ByVal PessoaID As Integer = 0)
        UCBioAPI.Scanners.Clear()
        UCBioAPI.Scanners.Add(New UCBioAPI.Type.DEVICE_INFO_EX With {.NameID = 2, .Instance = 1, .Name = "HFDU"})
        UCBioAPI.DigitalNoSensor = Dedo(N)
        Dim mCaptura = New VirdiFOH02(s).CapturarBiometria()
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
            AddHandler ihm.ComandoProcessado, Sub(r, d) processados += If(r = TecnibraTCAIHM.ResultadoComando.Ok, 1, 100)

            Assert.False(ihm.Envia_Comando("01;13;"))
            ihm.AbrirComunicacao()
            Assert.True(Esperar(Function() estados.Contains(True)))
            Assert.True(ihm.Envia_Comando("01;13;"))
            Assert.Equal("01;13;0001234;15/03/2024 08:00|0005678;15/03/2024 08:05" & vbCr, ihm.RetornaBufferRegistros())
            Assert.Equal(1, processados)

            terminal.SolicitarAcesso("01;15;0001234", "E")
            Assert.True(Esperar(Function() dados.Count = 1))
            Assert.Equal(415, dados(0).Length)
            Assert.StartsWith("01;15;0001234" & vbCr & "E ", dados(0))
            Assert.Contains("01;15;", terminal.Recebidos)

            terminal.Avisar("$")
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
        s.SalvarConfig("Virdi_Nivel_Seguranca", "7")
        Dim virdi As New VirdiFOH02(s)
        Dim configuracoes = virdi.RetornarConfiguracoes()
        Assert.Equal(7UI, configuracoes.NivelSegurancaCaptura)
        Assert.Equal(2UI, configuracoes.QuantidadeCapturasNecessarias)
        configuracoes.TimeoutPadrao = 4000
        virdi.SalvarConfiguracoes(configuracoes)
        Assert.Equal(4000, New VirdiFOH02(s).RetornarConfiguracoes().TimeoutPadrao)

        Dim captura = virdi.CapturarBiometria()
        Assert.False(captura.Falha, captura.MensagemFalha)
        Assert.Equal(100, captura.Qualidade)
        Assert.Equal(1024, captura.BytesImagem.Length)
        Assert.Equal(32, captura.Imagem.Width)
        Assert.False(virdi.CapturarBiometria(captura.Template).Falha)
        UCBioAPI.DigitalNoSensor = Dedo(2)
        Assert.Equal("Digital não é semelhante à última informada", virdi.CapturarBiometria(captura.Template).MensagemFalha)
        UCBioAPI.DigitalNoSensor = Nothing
        Assert.Equal("Tempo de captura excedido", virdi.CapturarBiometria().MensagemFalha)
        UCBioAPI.Scanners.Clear()
        Assert.Equal("Não foi possível inicializar comunicação com o scanner", New VirdiFOH02(s).CapturarBiometria().MensagemFalha)
    End Sub

    <Fact>
    Public Sub VirdiFOH02_reconhecimento_remoto_acha_a_digital_entre_as_da_base_e_recarrega_o_que_mudou()
        Dim s = NovaSessao()
        Cria_Database(s).RetornaTabela("insert into pessoas (id, nome, n_identificador, estado) values (1, 'Ana', '11', 0), (4, 'Bia', '44', 3)")
        Cadastrar(s, "11", 1, 1)
        Cadastrar(s, "22", 2)
        Cadastrar(s, "44", 4, 4)
        Cria_Database(s).RetornaTabela("insert into pessoas_digitais (matricula_digital, template, tipo_biometria) select '33', template, 3 from pessoas_digitais where matricula_digital = '22'")
        Dim remoto As New VirdiFOH02.ReconhecimentoRemoto(s)
        remoto.CarregarDigitais()

        Assert.Equal("22", remoto.VerificarTemplate(Dedo(2)))
        Assert.Equal("11", remoto.VerificarTemplate(Dedo(1)))
        Assert.Equal("0", remoto.VerificarTemplate(Dedo(4)))
        Assert.Equal("0", remoto.VerificarTemplate(Dedo(5)))

        Cadastrar(s, "55", 5)
        remoto.CarregarDigitais()
        Assert.Equal("55", remoto.VerificarTemplate(Dedo(5)))
        Call New PessoasDigitais(s).ExcluirDigital("11-1")
        remoto.CarregarDigitais()
        Assert.Equal("0", remoto.VerificarTemplate(Dedo(1)))
        Assert.Equal("22", remoto.VerificarTemplate(Dedo(2)))
    End Sub

End Class
