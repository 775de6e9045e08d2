''' <summary>
''' The shared types the device drivers build on: stored templates, the device fingerprint list
''' and the punch file.
''' </summary>
Public Class TiposDriversTestes

    <Fact>
    Public Sub Digital_incluida_e_achada_pelos_numeros_que_os_drivers_usam_e_excluida()
        Dim s = NovaSessao()
        Dim digitais As New PessoasDigitais(s)
        ' The stored tipo_biometria follows the scanner type, DigiconSagem as 3 and Virdi as 10,
        ' which are the numbers the drivers filter on. An unset PessoaID is stored as NULL and
        ' PolegarDireito as dedo 4.
        digitais.IncluirDigital(New PessoasDigitais.stuDIGITAL With {.MatriculaDigital = "55", .TemplateCodigo = "55-1", .Master = True,
                                .Dedo = TiposDeDedos.PolegarDireito, .Template = {1, 2, 3}, .TipoBiometria = ScannersDigitais.TiposBiometrias.DigiconSagem})
        digitais.IncluirDigital(New PessoasDigitais.stuDIGITAL With {.PessoaID = 4, .MatriculaDigital = "56", .TemplateCodigo = "56-1",
                                .Template = {9}, .TipoBiometria = ScannersDigitais.TiposBiometrias.Virdi})

        ' SecMCANet reads its templates with "tipo_biometria = 3", VirdiFOH02 with 10.
        Assert.Equal({CByte(1), CByte(2), CByte(3)}, DirectCast(Valor(s, "select template from pessoas_digitais where tipo_biometria = 3 and matricula_digital = '55'"), Byte()))
        Assert.Equal(4L, CLng(Valor(s, "select pessoa_id from pessoas_digitais where tipo_biometria = 10")))
        Assert.True(IsDBNull(Valor(s, "select pessoa_id from pessoas_digitais where template_codigo = '55-1'")))
        Assert.Equal(4L, CLng(Valor(s, "select dedo from pessoas_digitais where template_codigo = '55-1'")))

        ' ExcluirDigital takes either a template_codigo string or the row id, and these two calls
        ' remove both rows.
        digitais.ExcluirDigital("55-1")
        digitais.ExcluirDigital(CInt(Valor(s, "select id from pessoas_digitais where template_codigo = '56-1'")))
        Assert.Equal(0L, CLng(Valor(s, "select count(*) from pessoas_digitais")))
    End Sub

    <Fact>
    Public Sub Lista_de_digitais_liga_a_pessoa_pelo_numero()
        Dim s = NovaSessao()
        Cria_Database(s).RetornaTabela("insert into pessoas (id, nome, n_identificador) values (8, 'Ana', '123')")
        Dim lista As New ScannersDigitais.DataTableListaDigitais With {.minhaSESSAO = s}

        ' IncluirLinha looks the number up in pessoas: "123" fills pessoa_id 8 and nome "Ana" in
        ' place of the "A" given, while "999" leaves pessoa_id DBNull. MCA_Sagem is stored as
        ' Short 3 and ZK as 9.
        lista.IncluirLinha("123", "A", False, True, "123-0", ScannersDigitais.TiposBiometrias.MCA_Sagem, #5/6/2024 10:20:30 AM#)
        lista.IncluirLinha("999", "B", True, False, "999-1", ScannersDigitais.TiposBiometrias.ZK)

        Assert.Equal(8, lista.Rows(0)("pessoa_id"))
        Assert.Equal("Ana", lista.Rows(0)("nome"))
        Assert.Equal(CShort(3), lista.Rows(0)("tipo_biometria"))
        Assert.Equal(#5/6/2024 10:20:30 AM#, lista.Rows(0)("data"))
        Assert.True(IsDBNull(lista.Rows(1)("pessoa_id")))
        Assert.Equal(CShort(9), lista.Rows(1)("tipo_biometria"))
    End Sub

    <Fact>
    Public Sub Arquivo_de_batidas_so_grava_ao_salvar_e_acrescenta()
        Dim s = NovaSessao()
        Dim arquivo = Path.Combine(s.CaminhoApp, "Batidas.txt")
        Dim batidas As New ArquivoDeBatidas(s)

        ' The flags become 0 or 1 and the peripheral becomes a code, Biometria 5 and Teclado 1.
        batidas.InsereRegistro("0012", #3/1/2024#, "08:01:02", False, 7, 2, False, True, True, TiposPerifericos.Biometria)
        ' This overload writes six fields, with the event text in place of the flags and
        ' peripheral. Numbers keep their leading zeros.
        batidas.InsereRegistro("0013", #3/1/2024#, "08:05:00", True, 7, "Evento Botao")
        Assert.False(File.Exists(arquivo))
        ' Each SalvarArquivo appends only the records added since the previous save, so the third
        ' call adds no line and the file ends with three.
        batidas.SalvarArquivo()
        batidas.InsereRegistro("14", #3/2/2024#, "09:00:00", True, 3, 0, True, False, False, TiposPerifericos.Teclado)
        batidas.SalvarArquivo()
        batidas.SalvarArquivo()

        Assert.Equal({"0012;01/03/2024;08:01:02;E;7;2;0;1;1;5", "0013;01/03/2024;08:05:00;S;7;Evento Botao", "14;02/03/2024;09:00:00;S;3;0;1;0;0;1"},
                     File.ReadAllLines(arquivo))
    End Sub

End Class
