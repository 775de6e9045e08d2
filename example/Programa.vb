Imports System.Data.SqlServerCe

''' <summary>
''' Opens a session on a fresh database built from the library's schema, with a logged-in user,
''' then writes and reads back a setting, translates a word and shows the log rows written.
''' </summary>
Module Programa

    Sub Main(ByVal Argumentos() As String)
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("pt-BR")
        Threading.Thread.CurrentThread.CurrentUICulture = Threading.Thread.CurrentThread.CurrentCulture
        Dim mPasta As String = If(Argumentos.Length > 0, Argumentos(0), Path.Combine(Path.GetTempPath(), "galnelia-exemplo"))
        Directory.CreateDirectory(mPasta)
        Dim mArquivo As String = Path.Combine(mPasta, "exemplo.sdf")
        If File.Exists(mArquivo) Then File.Delete(mArquivo)

        ' The database: every statement of the schema that ships beside the library.
        Using mConexao = SqlCeProviderFactory.Instance.CreateConnection()
            mConexao.ConnectionString = "Data Source=" & mArquivo
            mConexao.Open()
            Dim mSchema As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema", "schema.sql"))
            For Each mComando As String In mSchema.Split({";" & vbLf, ";" & vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                If mComando.Trim().Length = 0 Then Continue For
                Using mCmd = mConexao.CreateCommand()
                    mCmd.CommandText = mComando
                    mCmd.ExecuteNonQuery()
                End Using
            Next
        End Using

        ' The session, as a program opens it after its login screen.
        Dim mSessao As New Sessao()
        mSessao.CaminhoApp = mPasta
        mSessao.TipoBancoDeDados = TiposBancoDeDados.SQLServerCE
        mSessao.ConexaoBancoDeDados = "Data Source=" & mArquivo
        mSessao.NomeSistema = "Exemplo"
        mSessao.DadosUsuario = New Usuarios.stuUSUARIOS With {.ID = 1, .Administrador = True}

        File.WriteAllText(Path.Combine(mPasta, "Idioma_Ingles.txt"), "Pessoas" & vbTab & "People" & vbLf)
        mSessao.Idioma = Idiomas.Ingles
        mSessao.LerArquivoIdioma()

        mSessao.SalvarConfig("Nome_Filtro3", "Departamento")
        Console.WriteLine("Setting Nome_Filtro3 read back: " & mSessao.LerConfig("NOME_FILTRO3"))
        Console.WriteLine("'Pessoas' translated: " & mSessao.TraduzPalavra("Pessoas"))
        Console.WriteLine("Licence check, system registered: " & mSessao.TestaRegistroSistema())
        mSessao.FazerLogout()

        Dim mLogs As DataTable = Cria_Database(mSessao).RetornaTabela("SELECT acao_id, obs, data_hora FROM logs ORDER BY id", 0)
        For Each mLinha As DataRow In mLogs.Rows
            Console.WriteLine("Log row: action " & mLinha("acao_id").ToString() & ", " & mLinha("obs").ToString() & ", " & mLinha("data_hora").ToString())
        Next
    End Sub

End Module
