Imports System.Data.SqlServerCe

' The ESPECIAL_* flags and the report viewer settings are shared by the whole library: tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Builds a fresh database from the library's schema in a new folder, and a session over it with a
''' logged-in user (ID 1), as a program does after login.
''' </summary>
Public Module BancoDeTeste

    Public Function NovaSessao(Optional ByVal UsuarioID As Integer = 1) As Sessao
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("pt-BR")
        Threading.Thread.CurrentThread.CurrentUICulture = Threading.Thread.CurrentThread.CurrentCulture
        Globalization.CultureInfo.DefaultThreadCurrentCulture = Threading.Thread.CurrentThread.CurrentCulture
        Dim mPasta As String = Path.Combine(Path.GetTempPath(), "galnelia-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(mPasta)
        Dim mArquivo As String = Path.Combine(mPasta, "banco.sdf")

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

        Dim mSessao As New Sessao()
        mSessao.CaminhoApp = mPasta
        mSessao.TipoBancoDeDados = TiposBancoDeDados.SQLServerCE
        mSessao.ConexaoBancoDeDados = "Data Source=" & mArquivo
        mSessao.DadosUsuario = New Usuarios.stuUSUARIOS With {.ID = UsuarioID, .Administrador = True}
        Return mSessao
    End Function

    ''' <summary>
    ''' Runs a query on the session's database and returns the first column of the first row.
    ''' </summary>
    Public Function Valor(ByVal Sessao As Sessao, ByVal SQL As String) As Object
        Dim dt As DataTable = Cria_Database(Sessao).RetornaTabela(SQL, 0)
        If dt.Rows.Count = 0 Then Return Nothing
        Return dt.Rows(0)(0)
    End Function

    ''' <summary>
    ''' Runs a statement (the test's own data) on the session's database.
    ''' </summary>
    Public Sub Executa(ByVal Sessao As Sessao, ByVal SQL As String)
        Dim db = Cria_Database(Sessao)
        db.PreparaSelectComando(SQL)
        db.RetornaSelectComando()
    End Sub

    ''' <summary>
    ''' Registers the equipment as the program does and returns its id.
    ''' </summary>
    Public Function IncluiEquipamento(ByVal Sessao As Sessao, ByVal Equip As Equipamentos.stuEQUIPAMENTO) As Integer
        Dim equipamentos As New Equipamentos(Sessao)
        Assert.Equal(Equipamentos.ResultadoGravacaoEquipamento.OK, equipamentos.IncluirEquipamento(Equip))
        Return equipamentos.RetornaID(Equip.Descricao)
    End Function

    ''' <summary>
    ''' Waits until the condition holds (what another thread does), at most Segundos; returns it.
    ''' </summary>
    Public Function Esperar(ByVal Condicao As Func(Of Boolean), Optional ByVal Segundos As Integer = 15) As Boolean
        Dim limite = Now.AddSeconds(Segundos)
        While Not Condicao() AndAlso Now < limite
            Threading.Thread.Sleep(50)
        End While
        Return Condicao()
    End Function

End Module
