Imports System.Drawing

Public Class ModPublicoTestes

    <Fact>
    Public Sub Banco_por_tipo_e_logs_no_banco_e_em_arquivo()
        Dim s = NovaSessao()
        ' The two arrays are paired by index: each database kind must produce the class at the
        ' same position.
        Dim tipos() As TiposBancoDeDados = {TiposBancoDeDados.ADONet, TiposBancoDeDados.SQLServer, TiposBancoDeDados.NativeOracle10, TiposBancoDeDados.OracleMS, TiposBancoDeDados.FirebirdServer}
        Dim classes() As Type = {GetType(clsACCESS), GetType(clsSQLSERVER), GetType(clsORACLE), GetType(clsMS_ORACLE), GetType(clsFIREBIRD)}
        Dim outra As New Sessao With {.NomeSistema = "Comunicação online"}
        For i As Integer = 0 To tipos.Length - 1
            ' The same session object is reused, and only its database kind changes on each round.
            outra.TipoBancoDeDados = tipos(i)
            Assert.IsType(classes(i), Cria_Database(outra))
        Next
        ' After the loop the session holds the last kind in the list, so the timeout of 9 is
        ' checked on that class.
        Assert.Equal(9, Cria_Database(outra).TimeOutResposta)

        GeraLog(s, 7, "teste")
        ' A session of another database kind over the same connection is expected not to reach the
        ' table, so the count below finds only the first log.
        GeraLog(New Sessao With {.TipoBancoDeDados = TiposBancoDeDados.SQLServerCE, .ConexaoBancoDeDados = s.ConexaoBancoDeDados}, 8)
        ' Errors and free notes go to text files in the application folder, not to the logs table.
        GravaErro(s, New InvalidOperationException("falhou"))
        Gravalog(s, "anotado")

        Assert.Equal("teste", Valor(s, "SELECT obs FROM logs WHERE acao_id = 7 AND usuario_id = 1"))
        Assert.Equal(1L, CLng(Valor(s, "SELECT count(*) FROM logs")))
        Assert.Contains("falhou", File.ReadAllText(Path.Combine(s.CaminhoApp, "Log-Erros.txt")))
        Assert.Contains("anotado", File.ReadAllText(Path.Combine(s.CaminhoApp, "Log-diversos.txt")))
    End Sub

    <Fact>
    Public Sub Imagem_gravada_lida_trocada_e_apagada_no_banco()
        Dim s = NovaSessao()
        ' The file name is appended straight to CaminhoApp, so the folder is expected to end with
        ' a separator.
        Dim arquivo As String = s.CaminhoApp & "foto.png"
        Using b As New Bitmap(4, 3)
            b.SetPixel(1, 1, Color.Red)
            b.Save(arquivo.Replace("\", "/"), Imaging.ImageFormat.Png)
        End Using
        Dim img As Image = AbrirImagem(arquivo)

        ' Images are keyed by file name alone. A full path, a bare name and a path in another
        ' folder all reach the same row, as the later reads and the single-row count show.
        Assert.True(IncluirImagemBD(s, "C:\fotos\p1.png", img, Imaging.ImageFormat.Png))
        Assert.Equal(Color.Red.ToArgb(), RetornaImagemBD(s, "p1.png").GetPixel(1, 1).ToArgb())
        ' Resizing changes the image in place. Saving it again under the same name replaces the
        ' stored row instead of adding a new one.
        RedimencionarImagem(img, New Size(8, 6))
        Assert.True(IncluirImagemBD(s, "p1.png", img, Imaging.ImageFormat.Png))
        Assert.Equal(8, RetornaImagemBD(s, "D:\outra\p1.png").Width)
        Assert.Equal(1L, CLng(Valor(s, "SELECT count(*) FROM arquivo_fotos")))
        ' Passing no image removes the stored one, so the next read returns Nothing.
        Assert.True(IncluirImagemBD(s, "p1.png", Nothing))
        Assert.Null(RetornaImagemBD(s, "p1.png"))
        ' A missing file yields Nothing rather than an exception.
        Assert.Null(AbrirImagem(s.CaminhoApp & "nao_existe.png"))
    End Sub

    <Fact>
    Public Sub Icones_e_cubos_por_tipo_de_sistema()
        Dim s = NovaSessao()
        ' Each listed system kind must have both an icon and a cube in each of the two languages.
        For Each tipo In {TiposSistema.AcessoNet, TiposSistema.ModuloEstacao, TiposSistema.AcademiaNet, TiposSistema.ClubeNet, TiposSistema.EstacionamentoNet}
            s.TipoSistema = tipo
            For Each idioma In {Idiomas.Ingles, Idiomas.Espanhol}
                s.Idioma = idioma
                Assert.NotNull(BuscarIconeSistemaTraduzido(s))
                Assert.NotNull(BuscarCuboSistemaTraduzido(s))
            Next
        Next
        ' This system kind has no translated resources, so both lookups return Nothing.
        s.TipoSistema = TiposSistema.ModuloRecepcao
        Assert.Null(BuscarIconeSistemaTraduzido(s))
        Assert.Null(BuscarCuboSistemaTraduzido(s))
    End Sub

    <Fact>
    Public Sub Niveis_de_acesso_da_pessoa_no_equipamento()
        Dim s = NovaSessao()
        ' Person 1 reaches device 1 through its own level 10 and extra level 20, while level 30
        ' sits on device 2. Levels 40 and 50 reach the person only through structure 5 and the job
        ' title.
        Executa(s, "INSERT INTO pessoas (id, nivel_id, estrutura_id, cargo) VALUES (1, 10, 5, 'Porteiro')")
        Executa(s, "INSERT INTO pessoas_niveis (pessoa_id, nivel_id) VALUES (1, 20), (1, 30)")
        Executa(s, "INSERT INTO niveis_itens (id, nivel_id, equipamento_id) VALUES (1, 10, 1), (2, 20, 1), (3, 30, 2), (4, 40, 1), (5, 40, 1), (6, 50, 1)")
        Executa(s, "INSERT INTO niveis_estruturas (nivel_id, estrutura_id) VALUES (40, 5)")
        Executa(s, "INSERT INTO niveis_cargos (nivel_id, cargo_descricao) VALUES (50, 'Porteiro')")

        ' The regular list holds the own and extra levels that cover the device, and leaves out
        ' the structure and title levels.
        Assert.Equal({10, 20}, RetornaListaNiveisPessoaEquipamento(1, 1, s))
        Assert.Equal(10, RetornaNivelIDPorPessoaEquipamento(1, 1, s))
        ' Level 40 has two items on device 1, yet it appears only once.
        Assert.Equal({40, 50}, RetornaListaNiveisPessoaEquipamentoSytavio(1, 1, s))
        s.TipoSistema = TiposSistema.EstacionamentoNet
        ' For this system kind the extra levels are ignored and only the person's own level
        ' counts.
        Assert.Equal({10}, RetornaListaNiveisPessoaEquipamento(1, 1, s))
        ' No level of the person covers device 3, so the answer is 0.
        Assert.Equal(0, RetornaNivelIDPorPessoaEquipamento(1, 3, s))
    End Sub

    <Fact>
    Public Sub Nivel_de_estrutura_ou_cargo_so_com_especial_SYTAVIO()
        Dim s = NovaSessao()
        Executa(s, "INSERT INTO niveis_estruturas (nivel_id, estrutura_id) VALUES (40, 5)")
        Executa(s, "INSERT INTO niveis_cargos (nivel_id, cargo_descricao) VALUES (50, 'Porteiro')")
        ' With the switch off, the check is false even for a matching structure and title.
        Assert.False(TemNivelEstruturaCargoSYTAVIO(s, 5, "Porteiro"))

        ' The switch is shared global state. Resetting it in Finally keeps a failed assertion from
        ' leaking the True value into other tests.
        ESPECIAL_SYTAVIO = True
        Try
            Assert.True(TemNivelEstruturaCargoSYTAVIO(s, 5, ""))
            ' One matching half is enough: a structure alone, or a title compared without regard
            ' to case.
            Assert.True(TemNivelEstruturaCargoSYTAVIO(s, 0, "porteiro"))
            Assert.False(TemNivelEstruturaCargoSYTAVIO(s, 6, "Gerente"))
        Finally
            ESPECIAL_SYTAVIO = False
        End Try
    End Sub

    <Fact>
    Public Sub Relatorio_recebe_logo_reduzido_ou_o_da_pasta_autor_e_bloqueio()
        Dim pasta As String = NovaSessao().CaminhoApp.TrimEnd("\"c)
        Using b As New Bitmap(3, 2)
            b.Save(pasta & "/JCM.LGT", Imaging.ImageFormat.Png)
        End Using
        Dim relatorio As New Stimulsoft.Report.StiReport
        relatorio.Dictionary.Variables.Add(New Stimulsoft.Report.Dictionary.StiVariable With {.Name = "LogoEmpresa"})
        relatorio.Dictionary.Variables.Add(New Stimulsoft.Report.Dictionary.StiVariable With {.Name = "LogoAcessoNet"})
        ' The viewer settings are a shared service, so the print and open flags are read from the
        ' same instance that the report configuration changes.
        Dim visor = CType(Stimulsoft.Report.StiConfig.Services.GetService(GetType(Stimulsoft.Report.Viewer.StiViewerConfigService)), Stimulsoft.Report.Viewer.StiViewerConfigService)

        ' A 1000x300 company logo is expected at 250x75, a quarter on each side. The folder logo
        ' then stays unset, and the True flag turns printing off.
        ConfiguraRelatorio(relatorio, New Bitmap(1000, 300), pasta, "Autor", True)
        Dim logo As Image = relatorio.Dictionary.Variables("LogoEmpresa").ValueObject
        Assert.Equal(New Size(250, 75), logo.Size)
        Assert.Null(relatorio.Dictionary.Variables("LogoAcessoNet").ValueObject)
        Assert.Equal("Autor", relatorio.ReportAuthor)
        Assert.False(visor.PrintEnabled)
        ' Without a company logo, the 3-pixel-wide file from the folder fills the second variable.
        ' Printing comes back on while opening stays off.
        ConfiguraRelatorio(relatorio, Nothing, pasta, "Outro")
        Assert.Equal(3, CType(relatorio.Dictionary.Variables("LogoAcessoNet").ValueObject, Image).Width)
        Assert.True(visor.PrintEnabled)
        Assert.False(visor.OpenEnabled)
    End Sub

    <Fact>
    Public Sub Dia_da_semana_com_feriado_da_tabela()
        Dim s = NovaSessao()
        Dim db = Cria_Database(s)
        ' The insert builder is used in order: start the table, add the fields, then Atualiza
        ' writes the row.
        db.Inicia_Insert("feriados")
        db.Insere_Campo("data", #11/15/2024#, TiposCampos.Data)
        db.Insere_Campo("descricao", "Proclamação")
        db.Atualiza()

        ' A holiday in the table takes precedence over the weekday name.
        Assert.Equal("fer", Horario_semana(#11/15/2024#, s))
        Assert.Equal("sab", Horario_semana("16/11/2024", s))
        Assert.Equal("dom", Horario_semana(8, s))
        ' The day may come as a date, as day/month/year text or as a number; text that is not a
        ' date gives an empty string.
        Assert.Equal("", Horario_semana("amanhã", s))
    End Sub

    <Fact>
    Public Sub Horas_textos_e_numeros()
        ' Worked: 8*60+30 is 510 minutes, 1*3600+2*60+3 is 3723 seconds, and 1500 minutes read
        ' 25:00, so hours do not wrap at 24.
        Assert.Equal(510, Minutos("08:30"))
        Assert.Equal(3723, Segundos("01:02:03"))
        Assert.Equal("25:00", HoraMinutos(1500))
        Assert.Equal("100:00:00", HoraSegundos(360000L))
        ' Going from 22:00 to 02:00 crosses midnight, which gives 4 hours, returned as 14400
        ' seconds.
        Assert.Equal(14400, Dif_Horas("22:00", "02:00"))
        Assert.Equal("Acao Sao Joao", Tira_Acentos("Ação São João"))
        Assert.Equal("120", TiraZerosEsquerda(" 00120 "))
        Assert.Equal("2W", ConverteBaseGalnelia(100))
        ' With no digits at all, the result is 0 rather than an empty string.
        Assert.Equal("0", Somente_Numeros("abc"))
        ' The text is broken at the space so that no line is longer than 5 characters.
        Assert.Equal("abc" & Environment.NewLine & "defgh", QuebraLinhas("abc defgh", 5))
        ' With False the rounded two-digit decimal part is expected, so 3.456 gives 46. With True
        ' an integer is expected, and -2.5 gives -3.
        Assert.Equal(46, RetornaInteiroDecimal(3.456, False))
        Assert.Equal(-3, RetornaInteiroDecimal(-2.5, True))
    End Sub

    <Fact>
    Public Sub PIS_pelo_digito_verificador()
        ' Punctuation is ignored and only the check digit decides, so changing the last digit
        ' makes the same number fail.
        Assert.True(ValidaPIS("120.5451.098-1"))
        Assert.False(ValidaPIS("120.5451.098-0"))
        ' The results fit a weighted mod-11 check with short numbers padded by leading zeros. For
        ' 19, only the 1 is weighted, by 2, which leaves remainder 2 and check digit 11-2=9.
        Assert.True(ValidaPIS("19"))
        Assert.False(ValidaPIS("abc"))
        ' Thirteen digits is longer than the number allows, so it fails.
        Assert.False(ValidaPIS("1234567890123"))
    End Sub

    <Fact>
    Public Sub Valor_por_extenso()
        Dim e As New NumeroExtenso(NovaSessao())
        Assert.Equal("Um mil duzentos e cinquenta reais e trinta e cinco centavos", e.NumeroParaExtenso(1250.35D))
        ' 1.019 reads as one centavo, not two, so the cents are cut rather than rounded.
        Assert.Equal("Um real e um centavo", e.NumeroParaExtenso(1.019D))
        Assert.Equal("Dois milhões reais", e.NumeroParaExtenso(2000000D))
        ' Zero gives a lowercase word with no currency name.
        Assert.Equal("zero", e.NumeroParaExtenso(0D))
    End Sub

End Class
