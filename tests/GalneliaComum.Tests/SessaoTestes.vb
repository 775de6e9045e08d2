''' <summary>
''' Checks the session object on a fresh database from NovaSessao: settings saved and read under any
''' case, switches and field labels derived from them, special flags, start-up values, logout,
''' translation and backup. IniciaEspeciais sets shared flags such as ESPECIAL_ELECTROLUX and
''' UsaMiniAcesso from Config_Especial and registro_sistema_config. Those flags hold whatever the
''' latest call set, and a call with an empty setting turns the checked ones off. Translations come
''' from the file that LerArquivoIdioma loads for the current Idioma. ExecutaBackup returns an empty
''' string on success or a message naming the problem.
''' </summary>
Public Class SessaoTestes

    <Fact>
    Public Sub Configuracao_gravada_e_lida_sem_distinguir_maiusculas_e_com_log()
        Dim s = NovaSessao()
        ' Saving the same key in another case overwrites the one row and the last value wins. Each
        ' save still writes a log with acao_id 3, hence one config row and two logs.
        s.SalvarConfig("Nome_Filtro3", "Departamento")
        s.SalvarConfig("NOME_FILTRO3", "Setor")

        Assert.Equal("Setor", s.LerConfig("nome_filtro3"))
        Assert.Equal(1L, CLng(Valor(s, "SELECT count(*) FROM configs")))
        Assert.Equal(2L, CLng(Valor(s, "SELECT count(*) FROM logs WHERE acao_id = 3")))
    End Sub

    <Fact>
    Public Sub Controles_so_com_True_exato_e_nomes_de_campo_por_tipo_de_sistema()
        Dim s = NovaSessao()
        ' A control is on only for the exact text "True": "true" leaves UsaControleClaviculario
        ' False, and a control never saved reads False. These three saves leave two rows in
        ' configs.
        s.SalvarConfig("ControleDeRefeitorio", "True")
        s.SalvarConfig("ControleDeClaviculario", "true")
        s.SalvarConfig("x' OR '1'='1", "1")

        Assert.True(s.UsaControleRefeitorio())
        Assert.False(s.UsaControleClaviculario())
        Assert.False(s.UsaControleDeContaCorrente())
        Assert.Equal(2L, CLng(Valor(s, "SELECT count(*) FROM configs")))
        ' A field's default label depends on TipoSistema (ClubeNet "Nº Título", AcademiaNet "Nº
        ' Ficha") until a config saved under the same name overrides it. An unknown name gives "".
        s.TipoSistema = TiposSistema.ClubeNet
        Assert.Equal("Nº Título", s.RetornaNomeCampo(CONFIG_Nome_Pessoas_NFolha))
        s.TipoSistema = TiposSistema.AcademiaNet
        Assert.Equal("Nº Ficha", s.RetornaNomeCampo(CONFIG_Nome_Pessoas_NFolha))
        s.SalvarConfig(CONFIG_Nome_Pessoas_NFolha, "Matrícula")
        Assert.Equal("Matrícula", s.RetornaNomeCampo(CONFIG_Nome_Pessoas_NFolha))
        Assert.Equal("", s.RetornaNomeCampo("Desconhecido"))
    End Sub

    <Fact>
    Public Sub Inicio_da_sessao_liga_especiais_cria_caixa_uma_vez_e_logout_gera_log()
        Dim s = NovaSessao()
        ' Tokens are comma-separated, may be followed by a space, and match regardless of case:
        ' "proc_sp" still sets ESPECIAL_PROC_SP.
        s.SalvarConfig("Config_Especial", "proc_sp, SMARTPOINT_BRITANITE")
        Dim db = Cria_Database(s)
        db.Inicia_Update("registro_sistema_config")
        db.Insere_Campo("mini_acesso", True, TiposCampos.Boolean)
        db.Atualiza()
        s.TipoSistema = TiposSistema.EstacionamentoNet

        s.IniciaEspeciais()
        s.InserirValoresIniciais()
        ' The second call adds no second "Caixa da Empresa" account.
        s.InserirValoresIniciais()
        s.FazerLogout()

        Assert.True(ESPECIAL_PROC_SP)
        Assert.True(ESPECIAL_SMARTPOINT_BRITANITE)
        Assert.True(UsaMiniAcesso)
        Assert.Equal("CID", s.RetornaNomeCampo(CONFIG_Nome_Pessoas_NProvisorio))
        Assert.Equal(1L, CLng(Valor(s, "SELECT count(*) FROM contas_correntes WHERE descricao = 'Caixa da Empresa'")))
        Assert.Equal(1L, CLng(Valor(s, "SELECT count(*) FROM logs WHERE acao_id = 2")))
    End Sub

    <Fact>
    Public Sub Especiais_seguem_os_tokens_e_electrolux_acha_terceiros()
        Dim s = NovaSessao()
        Dim db = Cria_Database(s)
        db.Inicia_Insert("classificacoes")
        db.Insere_Campo("descricao", "Terceiros")
        db.Atualiza()
        s.SalvarConfig("Config_Especial", "ELECTROLUX")
        s.IniciaEspeciais()
        Assert.True(ESPECIAL_ELECTROLUX)
        Assert.False(ESPECIAL_SMARTPOINT_BRITANITE)
        ' IDClassificacaoTerceiros is found by the description "Terceiros"; here that is the only
        ' classification, id 1.
        Assert.Equal(1, s.IDClassificacaoTerceiros)

        s.SalvarConfig("Config_Especial", "")
        s.IniciaEspeciais()
        Assert.False(ESPECIAL_ELECTROLUX)
        Assert.False(UsaMiniAcesso)
    End Sub

    <Fact>
    Public Sub Traducao_le_o_arquivo_do_idioma()
        Dim s = NovaSessao()
        ' The language file holds one entry per line: the Portuguese word, a tab, then the
        ' translation.
        File.WriteAllText(Path.Combine(s.CaminhoApp, "Idioma_Ingles.txt"), "Pessoas" & vbTab & "people" & vbLf)
        s.Idioma = Idiomas.Ingles
        s.LerArquivoIdioma()

        Assert.Equal(Idiomas.Ingles, s.Idioma)
        ' The second argument capitalises the first letter and the third upper-cases everything. A
        ' word missing from the file comes back unchanged, and after switching back to Portugues
        ' words come back as written.
        Assert.Equal("People", s.TraduzPalavra("Pessoas", True))
        Assert.Equal("PEOPLE", s.TraduzPalavra("Pessoas", False, True))
        Assert.Equal("Cargos", s.TraduzPalavra("Cargos"))
        s.Idioma = Idiomas.Portugues
        s.LerArquivoIdioma()
        Assert.Equal("Pessoas", s.TraduzPalavra("Pessoas"))
    End Sub

    <Fact>
    Public Sub Tela_e_grade_WinForms_traduzidas()
        Dim s = NovaSessao()
        File.WriteAllText(Path.Combine(s.CaminhoApp, "Idioma_Espanhol.txt"), "Pessoas" & vbTab & "Personas" & vbLf & "Nome" & vbTab & "Nombre" & vbLf & "Salvar" & vbTab & "Guardar" & vbLf)
        s.Idioma = Idiomas.Espanhol
        s.LerArquivoIdioma()
        Using f As New Windows.Forms.Form With {.Text = "Pessoas"}, dica As New Windows.Forms.ToolTip
            Dim botao As New Windows.Forms.Button With {.Text = "Salvar"}
            Dim grade As New Windows.Forms.DataGridView
            grade.Columns.Add("nome", "Nome")
            f.Controls.Add(botao)
            f.Controls.Add(grade)
            dica.SetToolTip(botao, "Nome")

            ' TraduzTela covers the form title, child controls, their tooltips and grid column
            ' headers; TraduzGrid translates a single grid on its own.
            s.TraduzTela(f, dica)

            Assert.Equal("Personas", f.Text)
            Assert.Equal("Guardar", botao.Text)
            Assert.Equal("Nombre", dica.GetToolTip(botao))
            Assert.Equal("Nombre", grade.Columns(0).HeaderText)
            grade.Columns(0).HeaderText = "Pessoas"
            s.TraduzGrid(grade)
            Assert.Equal("Personas", grade.Columns(0).HeaderText)
        End Using
    End Sub

    <Fact>
    Public Sub Backup_SQLCE_compacta_e_copia_e_recusa_destino_existente_Firebird_sem_nbackup()
        Dim s = NovaSessao()
        ' conexao_db.ini names the SQL Server CE file. A successful backup returns "", and the
        ' copy opens as a database of its own that still holds the saved setting.
        File.WriteAllText(Path.Combine(s.CaminhoApp, "conexao_db.ini"), "NomeServidor=banco.sdf" & vbLf)
        s.SalvarConfig("Nome_Filtro1", "Área")
        Dim destino As String = s.CaminhoApp & "copia.sdf"

        Assert.Equal("", s.ExecutaBackup(destino))
        Dim copia As New Sessao With {.CaminhoApp = s.CaminhoApp, .TipoBancoDeDados = TiposBancoDeDados.SQLServerCE, .ConexaoBancoDeDados = "Data Source=" & destino}
        Assert.Equal("Área", copia.LerConfig("Nome_Filtro1"))
        Assert.Equal("Já existe um arquivo com este nome nesta pasta", s.ExecutaBackup(destino))
        Assert.Equal("Diretório informado para o arquivo de backup não existe", s.ExecutaBackup(s.CaminhoApp & "nao\existe\x.sdf"))
        s.TipoBancoDeDados = TiposBancoDeDados.FirebirdServer
        Assert.Equal("Arquivo nbackup.exe não foi encontrado", s.ExecutaBackup(s.CaminhoApp & "x.fdb"))
    End Sub

End Class
