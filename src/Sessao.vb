' Holds the state of one application run: the database connection string and type, the application
' folder, user data, the system kind, and integration and meal-reservation data. It also offers
' helpers that read and write name/value rows in the configs table. Database work goes through an
' object from Cria_Database(Me), so the connection settings must be set before LerConfig,
' SalvarConfig, TestaRegistroSistema, IniciaEspeciais or InserirValoresIniciais run. Translation
' calls go to one Traducao instance, which shares the folder and language with the session.
' TestaRegistroSistema sets the flag that EhSistemaRegistrado reads, IniciaEspeciais turns the
' Config_Especial text into global flags, and ExecutaBackup picks a backup method from the
' database type.
Imports Galnelia.DBA
Imports Galnelia.Traducao
Imports System.IO
Imports System.Threading

Public Class Sessao
    Dim meuConexaoBancoDeDados As String
    ''' <summary>
    ''' Used as given to open the SQL Server connection for backups and to compact the SQL Server CE
    ''' database.
    ''' </summary>
    Public Property ConexaoBancoDeDados() As String
        Get
            Return meuConexaoBancoDeDados
        End Get
        Set(ByVal value As String)
            meuConexaoBancoDeDados = value
        End Set
    End Property

    Dim meuTipoBancoDeDados As TiposBancoDeDados
    ''' <summary>
    ''' ExecutaBackup chooses its backup method from this value; a type it does not list makes the
    ''' backup do nothing and report success.
    ''' </summary>
    Public Property TipoBancoDeDados() As TiposBancoDeDados
        Get
            Return meuTipoBancoDeDados
        End Get
        Set(ByVal value As TiposBancoDeDados)
            meuTipoBancoDeDados = value
        End Set
    End Property

    Dim meuCaminhoApp As String
    Public Property CaminhoApp() As String
        Get
            Return meuCaminhoApp
        End Get
        Set(ByVal value As String)
            ' The path always ends with a backslash, so callers can append file names directly;
            ' for example "C:\App" is stored as "C:\App\". The value must not be Nothing, because
            ' EndsWith is called on it.
            If Not value.EndsWith("\") Then
                value += "\"
            End If
            ' The translator gets the same normalized path, so the session and the translator
            ' always agree on the application folder.
            meuTradutor.CaminhoApp = value
            meuCaminhoApp = value
        End Set
    End Property


    ''' <summary>
    ''' Starts as a default instance, so DadosUsuario returns a usable value before any user is
    ''' assigned.
    ''' </summary>
    Dim meustUsuario As New Usuarios.stuUSUARIOS
    Public Property DadosUsuario() As Usuarios.stuUSUARIOS
        Get
            Return meustUsuario
        End Get
        Set(ByVal value As Usuarios.stuUSUARIOS)
            meustUsuario = value
        End Set
    End Property


    Dim meuNomeSistema As String
    Public Property NomeSistema() As String
        Get
            Return meuNomeSistema
        End Get
        Set(ByVal value As String)
            meuNomeSistema = value
        End Set
    End Property

    Dim meuTipoSistema As TiposSistema
    ''' <summary>
    ''' RetornaNomeCampo reads this to pick the default label for the sheet-number field.
    ''' </summary>
    Public Property TipoSistema() As TiposSistema
        Get
            Return meuTipoSistema
        End Get
        Set(ByVal value As TiposSistema)
            meuTipoSistema = value
        End Set
    End Property

    ''' <summary>
    ''' Only TestaRegistroSistema writes this, so it stays False until that method has run.
    ''' </summary>
    Private mSistemaRegistrado As Boolean
    Public Function EhSistemaRegistrado() As Boolean
        Return mSistemaRegistrado
    End Function

    Dim meustIntegracao As New stuINTEGRACAO_CONFIG
    Public Property DadosIntegracao() As stuINTEGRACAO_CONFIG
        Get
            Return meustIntegracao
        End Get
        Set(ByVal value As stuINTEGRACAO_CONFIG)
            meustIntegracao = value
        End Set
    End Property

    Dim meustReserva As New ReservasRefeicoes.stuRESERVA_REF
    Public Property DadosReservaRefeicoes() As ReservasRefeicoes.stuRESERVA_REF
        Get
            Return meustReserva
        End Get
        Set(ByVal value As ReservasRefeicoes.stuRESERVA_REF)
            meustReserva = value
        End Set
    End Property

    ''' <summary>
    ''' Only writes a log entry carrying the system name; no session property is cleared.
    ''' </summary>
    Public Sub FazerLogout()
        GeraLog(Me, 2, "SISTEMA: " & meuNomeSistema)
    End Sub

    ''' <summary>
    ''' Finds one value by name without regard to case, because both the column (ucase) and the
    ''' parameter are upper-cased. The result is an empty string when AntiSQLIn rejects the name,
    ''' when no row matches, or when the value is NULL, so callers never need a Nothing check. If
    ''' several rows match, only the first is used.
    ''' </summary>
    Public Function LerConfig(ByVal ConfigNome As String) As String
        Dim Retorno As String = String.Empty
        Dim dtConfig As DataTable
        Dim mDatabase = Cria_Database(Me)
        If mDatabase.AntiSQLIn(ConfigNome) Then
            Return String.Empty
        End If

        mDatabase.PreparaSelectComando("SELECT valor FROM configs WHERE ucase(nome) = @nome", 0)
        mDatabase.Insere_Parametro("@nome", ConfigNome.ToUpper(), TiposCampos.String)
        dtConfig = mDatabase.RetornaSelectComando()

        If dtConfig.Rows.Count <> 0 Then
            If IsDBNull(dtConfig.Rows(0).Item(0)) = False Then
                ' Relies on late-bound conversion of the cell object to String.
                Retorno = dtConfig.Rows(0).Item(0)
            End If
        End If

        dtConfig.Dispose()

        Return Retorno
    End Function

    ''' <summary>
    ''' Inserts the value or updates the existing row. If AntiSQLIn rejects either argument, the
    ''' method returns at once: nothing is saved and nothing is logged.
    ''' </summary>
    Public Sub SalvarConfig(ByVal ConfigNome As String, ByVal ConfigValor As String)
        Dim mDatabase = Cria_Database(Me)
        Dim mExiste As Boolean
        If mDatabase.AntiSQLIn(ConfigNome) OrElse mDatabase.AntiSQLIn(ConfigValor) Then
            Exit Sub
        End If

        mDatabase.PreparaSelectComando("SELECT nome FROM configs WHERE ucase(nome) = @nome", 0)
        mDatabase.Insere_Parametro("@nome", ConfigNome.ToUpper(), TiposCampos.String)
        Dim dtExiste As DataTable = mDatabase.RetornaSelectComando()
        mExiste = dtExiste.Rows.Count <> 0
        Dim mNomeGravado As String = ConfigNome
        ' The update's WHERE uses the name exactly as it is stored, not as the caller wrote it. A
        ' row stored as "tdr_config" is then still matched when ConfigNome is "TDR_Config", even
        ' where = compares with case.
        If mExiste AndAlso Not IsDBNull(dtExiste.Rows(0).Item(0)) Then mNomeGravado = dtExiste.Rows(0).Item(0).ToString()
        dtExiste.Dispose()

        ' An existing row keeps its stored name and only its valor changes. A new row takes the
        ' name exactly as given.
        If mExiste Then
            mDatabase.Inicia_Update("configs")
            mDatabase.Insere_Where("nome", mNomeGravado, TiposCampos.String, "=")
        Else
            mDatabase.Inicia_Insert("configs")
            mDatabase.Insere_Campo("nome", ConfigNome, TiposCampos.String)
        End If

        mDatabase.Insere_Campo("valor", ConfigValor, TiposCampos.String)

        ' Runs the INSERT or UPDATE built up by the Inicia_ and Insere_ calls above.
        mDatabase.Atualiza()

        GeraLog(Me, 3, ConfigNome)
    End Sub

    Public Function UsaControleRefeitorio() As Boolean
        ' The comparison is exact and case-sensitive: only the text "True" turns the feature on.
        ' "true", "1" or a missing config all give False. The two methods below follow the same
        ' rule for their own keys.
        If LerConfig("ControleDeRefeitorio").Equals("True") Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function UsaControleClaviculario() As Boolean
        If LerConfig("ControleDeClaviculario").Equals("True") Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function UsaControleDeContaCorrente() As Boolean
        If LerConfig("ControleDeContaCorrente").Equals("True") Then
            Return True
        Else
            Return False
        End If
    End Function

    Dim meuUsaRede As Boolean
    Public Property ExecutandoViaRede() As Boolean
        Get
            Return meuUsaRede
        End Get
        Set(ByVal value As Boolean)
            meuUsaRede = value
        End Set
    End Property

    Dim meuTituloAplicacao As String
    Public Property TituloAplicacao() As String
        Get
            Return meuTituloAplicacao
        End Get
        Set(ByVal value As String)
            meuTituloAplicacao = value
        End Set
    End Property

    Dim meuRodandoWeb As Boolean
    ''' <summary>
    ''' When True, TestaRegistroSistema also requires web use to be enabled in
    ''' registro_sistema_config.
    ''' </summary>
    Public Property RodandoWeb() As Boolean
        Get
            Return meuRodandoWeb
        End Get
        Set(ByVal value As Boolean)
            meuRodandoWeb = value
        End Set
    End Property

    ''' <summary>
    ''' Created with the session. The CaminhoApp setter, the Idioma property and every translation
    ''' method below all use this one instance.
    ''' </summary>
    Dim meuTradutor As New Traducao

    Dim meuIDCLassificacaoTerceiros As Integer
    Public Property IDClassificacaoTerceiros() As Integer
        Get
            Return meuIDCLassificacaoTerceiros
        End Get
        Set(ByVal value As Integer)
            meuIDCLassificacaoTerceiros = value
        End Set
    End Property

    ''' <summary>
    ''' This table name is used until a caller replaces it.
    ''' </summary>
    Dim meuNomeTabelaAcessos As String = "eventos_acessos"
    Public Property NomeTabelaAcessos() As String
        Get
            Return meuNomeTabelaAcessos
        End Get
        Set(ByVal value As String)
            meuNomeTabelaAcessos = value
        End Set
    End Property

#Region "TRADUÇÃO"

    ''' <summary>
    ''' There is no field here: the language is kept only in the translator, so
    ''' RetornaArquivoIdiomaStimulsoft and the translation calls read the same value.
    ''' </summary>
    Public Property Idioma() As Idiomas
        Get
            Return meuTradutor.Idioma
        End Get
        Set(ByVal value As Idiomas)
            meuTradutor.Idioma = value
        End Set
    End Property

    Public Function TraduzPalavra(ByVal xPALAVRA As String, Optional ByVal PrimeiraLetraMaiuscula As Boolean = False, Optional ByVal xCASE As Boolean = False) As String
        Return meuTradutor.TraduzPalavra(xPALAVRA, PrimeiraLetraMaiuscula, xCASE)
    End Function

    Public Sub TraduzTela(ByRef Form As System.Windows.Forms.Form, ByRef ToolTip As System.Windows.Forms.ToolTip, Optional ByVal PrimeiraLetraMaiuscula As Boolean = False, Optional ByVal xCASE As Boolean = False)
        meuTradutor.TraduzTela(Form, ToolTip, PrimeiraLetraMaiuscula, xCASE)
    End Sub

    ''' <summary>
    ''' Overload for WPF windows; the one above takes a Windows Forms form together with its
    ''' ToolTip.
    ''' </summary>
    Public Sub TraduzTela(ByVal form As System.Windows.Window)
        meuTradutor.TraduzTela(form)
    End Sub

    Public Sub TraduzGrid(ByVal dgv As System.Windows.Forms.DataGridView, Optional ByVal PrimeiraLetraMaiuscula As Boolean = False)
        meuTradutor.TraduzGrid(dgv, PrimeiraLetraMaiuscula)
    End Sub

    Public Sub TraduzGrid(ByVal dataGrid As System.Windows.Controls.DataGrid, Optional ByVal PrimeiraLetraMaiuscula As Boolean = False)
        meuTradutor.TraduzGrid(dataGrid, PrimeiraLetraMaiuscula)
    End Sub

    Public Sub LerArquivoIdioma()
        meuTradutor.LerArquivoIdioma()
    End Sub

#End Region

#Region "CONTROLE DE REGISTRO"

    ''' <summary>
    ''' Decides whether the system counts as registered, in three stages. An online check runs at
    ''' most once every 7 days and may clear registro_sistema. RegistroSistema then checks for
    ''' pending registrations. For web runs, web use must also be enabled. When the result is "not
    ''' registered", the access counter in registro_sistema_config goes up. The result is also
    ''' stored for EhSistemaRegistrado.
    ''' </summary>
    Public Function TestaRegistroSistema() As Boolean
        Dim dtDados As New DataTable
        Dim dtEmpresas As DataTable
        Dim mRetorno As Boolean
        Dim mAcessos As Integer
        Dim mDatabase = Cria_Database(Me)
        mDatabase.TemRegistros("select nome from configs", 1)
        Dim mWS As New ServicosOnline(Me)
        Dim mCnpjEmpresa As String = ""

        ' TDR_Config holds the date of the last online check as six digits, ddMMyy; it is written
        ' at the end of the online branch below.
        Dim mVerificaControle = LerConfig("TDR_Config")

        Try
            ' Turns ddMMyy into dd/MM/yy so IsDate and CDate can parse it; both parse with the
            ' current culture. If the text is shorter than six characters, Substring throws and
            ' the catch leaves the value as it was.
            mVerificaControle = mVerificaControle.Substring(0, 2) & "/" & mVerificaControle.Substring(2, 2) & "/" & mVerificaControle.Substring(4, 2)
        Catch ex As Exception

        End Try

        Dim mVerificaOnline As Boolean
        ' The online check is forced when no date is stored or the text is not a date. It also
        ' runs when the last check was at least 7 days ago: a gap of 7 days gives TotalDays 7, so
        ' the check runs; a gap of 6 days skips it.
        If String.IsNullOrEmpty(mVerificaControle) Then
            mVerificaOnline = True
        ElseIf IsDate(mVerificaControle) Then
            If Now.Date.Subtract(CDate(mVerificaControle)).TotalDays >= 7 Then
                mVerificaOnline = True
            End If
        Else
            mVerificaOnline = True
        End If

        If mVerificaOnline Then
            ' Only the first company by id supplies the CNPJ sent to the service; if that CNPJ is
            ' NULL, an empty string is sent. With no companies, the service is not called, but the
            ' date is still saved.
            dtEmpresas = mDatabase.RetornaTabela("select cnpj from empresas order by id", 1)

            If dtEmpresas.Rows.Count <> 0 Then
                If IsDBNull(dtEmpresas.Rows(0).Item(0)) = False Then
                    mCnpjEmpresa = dtEmpresas.Rows(0).Item(0).ToString()
                End If
                If mWS.VerificaTabelaDesregistro(mCnpjEmpresa) Then
                    ' When the service confirms the CNPJ, registro_sistema is cleared; no
                    ' condition is added before Atualiza.
                    mDatabase.Inicia_Delete("registro_sistema")
                    mDatabase.Atualiza()
                End If

            End If

            dtEmpresas.Dispose()

            ' Saves today's date whatever the service answered, so the next 6 days skip the online
            ' check.
            SalvarConfig("TDR_Config", Now.ToString("ddMMyy"))
        End If


        Dim mControle As New RegistroSistema(Me)
        ' dtDados is handed to RetornaRegistrosPendentes, and its rows are read afterwards as the
        ' pending list. mRetorno True means "not registered". A situation other than OK always
        ' gives True. OK with pending rows gives True unless PermiteRodarEmRede allows it. OK with
        ' no rows gives False.
        Dim mSituacao As RegistroSistema.SituacoesRegistro = mControle.RetornaRegistrosPendentes(dtDados)
        If mSituacao <> RegistroSistema.SituacoesRegistro.OK Then
            mRetorno = True
        Else
            If dtDados.Rows.Count <> 0 Then
                mRetorno = True
                If mControle.PermiteRodarEmRede Then
                    mRetorno = False
                End If
            End If
        End If

        'Web pode rodar mesmo se tiver não "liberações" sem assinatura
        If meuRodandoWeb Then
            ' BooleanSQL writes the true literal in the form the current database expects. If no
            ' row has tipo_web set, a web run counts as unregistered.
            If mDatabase.TemRegistros("SELECT tipo_web FROM registro_sistema_config where tipo_web = " & mDatabase.BooleanSQL(True), 0) = False Then
                mRetorno = True
            End If
        End If

        If mRetorno Then
            mSistemaRegistrado = False

            ' The access counter is kept as text in the first row of registro_sistema_config.
            dtDados = mDatabase.RetornaTabela("select acessos from registro_sistema_config", 0)
            Dim mTemValor As Boolean
            If dtDados.Rows.Count = 0 OrElse IsDBNull(dtDados.Rows(0).Item(0)) Then
                mTemValor = False
            Else
                mTemValor = True
            End If
            If mTemValor Then
                ' The counter is written with a trailing space, as the update below shows. For
                ' example "5 " is read as 5 and stored as "6 ". A value without the space is
                ' treated as 99, so the next value stored is "100 ". If the conversion throws,
                ' mAcessos stays 0 and "1 " is stored.
                If dtDados.Rows(0).Item(0).ToString.EndsWith(" ") Then
                    Try
                        mAcessos = dtDados.Rows(0).Item(0)
                    Catch ex As Exception

                    End Try
                Else
                    mAcessos = 99
                End If
            End If
            ' With no row, one is inserted with a NULL counter so that the update below has a row
            ' to change; the count then starts at 0 and "1 " is stored.
            If dtDados.Rows.Count = 0 Then
                mDatabase.Inicia_Insert("registro_sistema_config")
                mDatabase.Insere_Campo("acessos", DBNull.Value, TiposCampos.String)
                mDatabase.Atualiza()
            End If
            dtDados.Dispose()

            mAcessos += 1

            ' The update has no condition, so every row of registro_sistema_config gets the new
            ' count.
            mDatabase.Inicia_Update("registro_sistema_config")
            mDatabase.Insere_Campo("acessos", mAcessos.ToString & " ", TiposCampos.String)
            mDatabase.Atualiza()

        Else
            mSistemaRegistrado = True
            If mControle.PermiteRodarEmRede = False Then
            End If
        End If

        Return mSistemaRegistrado

    End Function

#End Region

#Region "BACKUP"

    ''' <summary>
    ''' Returns an empty string on success and a message otherwise. It checks that the target folder
    ''' exists, loads the connection settings from conexao_db.ini in the application folder, and
    ''' branches on TipoBancoDeDados. Any exception in any branch is logged and turned into the
    ''' generic message.
    ''' </summary>
    Public Function ExecutaBackup(ByVal Caminho As String) As String
        Dim mCaminho1 As Integer
        Dim mCaminho2 As String = ""
        Dim mRetorno As String = ""

        Try
            'Pegando só o caminho do arquivo de backup
            mCaminho1 = Caminho.LastIndexOf("\")
            If Not mCaminho1 = 0 Then mCaminho2 = Caminho.Substring(0, mCaminho1 + 1)

            ' Or evaluates both sides; Directory.Exists returns False for an empty path anyway.
            If Not Directory.Exists(mCaminho2) Or mCaminho2.Length = 0 Then
                mRetorno = "Diretório informado para o arquivo de backup não existe"
                Return mRetorno
            End If

            Dim mConfig = (New ConexaoBancoDeDados(Me)).CarregaArquivo(CaminhoApp & "\conexao_db.ini")

            'Backup SQL Server
            If TipoBancoDeDados = TiposBancoDeDados.SQLServer Then
                Using mCNN As New Data.SqlClient.SqlConnection(ConexaoBancoDeDados)
                    mCNN.Open()
                    ' Only the target path goes in as a parameter; the database name is placed
                    ' into the SQL text. WITH INIT overwrites any backup sets already in the file.
                    ' CommandTimeout is in seconds, so the backup may take up to 10 minutes.
                    Using mCMD As New Data.SqlClient.SqlCommand("BACKUP DATABASE " & mConfig.NomeBanco & " TO DISK = @caminho WITH INIT", mCNN)
                        mCMD.CommandTimeout = 600
                        mCMD.Parameters.AddWithValue("@caminho", Caminho)
                        mCMD.ExecuteNonQuery()
                    End Using
                    mCNN.Close()
                End Using

                'Backup Oracle 
            ElseIf TipoBancoDeDados = TiposBancoDeDados.NativeOracle10 Or TipoBancoDeDados = TiposBancoDeDados.OracleMS Then
                Using mProcesso As New Process()
                    ' Runs the Oracle exp tool with user/password@server and waits for it to end.
                    ' Its exit code is not read, so this branch returns an empty string once the
                    ' tool finishes.
                    mProcesso.StartInfo = New System.Diagnostics.ProcessStartInfo("exp", mConfig.Usuario & "/" & mConfig.Senha & "@" & mConfig.NomeServidor & " file='" & Caminho & "'")
                    mProcesso.Start()
                    mProcesso.WaitForExit()
                    mProcesso.Close()
                End Using

                'Backup Firebird
            ElseIf TipoBancoDeDados = TiposBancoDeDados.FirebirdServer Then

                ' With no path configured, the default is nbackup.exe in the folder returned by
                ' RetornaCaminhoFB.
                If mConfig.CaminhoNBackup = String.Empty Then mConfig.CaminhoNBackup = RetornaCaminhoFB() & "nbackup.exe"

                If File.Exists(mConfig.CaminhoNBackup) Then
                    Dim mProcesso As New Process()
                    Dim mParametros As String = "-u " & mConfig.Usuario & " -p " & mConfig.Senha & " "

                    'Bloqueando o arquivo MDF para o BackUP
                    mProcesso.StartInfo = New System.Diagnostics.ProcessStartInfo(mConfig.CaminhoNBackup, mParametros & "-l " & mConfig.NomeBanco)
                    ' The steps must run in this order: lock, copy the database file, unlock. The
                    ' copy has its own Try, so the unlock step still runs when the copy fails;
                    ' skipping it would leave the database in the state the first call put it in.
                    mProcesso.Start()
                    mProcesso.WaitForExit()

                    'Copiando o MDF
                    Try
                        ' NomeBanco is used here as the path of the database file being copied.
                        FileCopy(mConfig.NomeBanco, Caminho)
                    Catch ex As Exception
                        GravaErro(Me, ex)
                        mRetorno = "Houve um erro inesperado durante a geração do arquivo de backup"
                    End Try

                    'Desbloqueando o MDF
                    mProcesso.StartInfo = New System.Diagnostics.ProcessStartInfo(mConfig.CaminhoNBackup, mParametros & "-u " & mConfig.NomeBanco)
                    mProcesso.Start()
                    mProcesso.WaitForExit()

                    mProcesso.Dispose()
                Else
                    mRetorno = "Arquivo nbackup.exe não foi encontrado"
                End If

                'Backup SQL Server CE 
            ElseIf TipoBancoDeDados = TiposBancoDeDados.SQLServerCE Then
                ' Unlike the other branches, this one refuses to overwrite an existing file and
                ' returns a translated message.
                If File.Exists(Caminho) Then
                    mRetorno = TraduzPalavra("Já existe um arquivo com este nome nesta pasta")
                    Return mRetorno
                End If


                ' The database is compacted before the copy. The source file is the application
                ' folder plus NomeServidor; if that file is missing, nothing is copied and success
                ' is still reported.
                clsSQLCE.CompactaBancoDados(ConexaoBancoDeDados)
                If File.Exists(CaminhoApp & mConfig.NomeServidor) Then File.Copy(CaminhoApp & mConfig.NomeServidor, Caminho)

            End If

        Catch ex As Exception
            GravaErro(Me, ex)
            mRetorno = "Houve um erro inesperado durante a geração do arquivo de backup"
        End Try

        Return mRetorno
    End Function


#End Region


#Region "Reservas Restaurante"
    ''' <summary>
    ''' Returns the label for a person field: the config value when one is set, otherwise a
    ''' translated default chosen by key and, for the sheet number, by TipoSistema. For example,
    ''' with no config and AcademiaNet, CONFIG_Nome_Pessoas_NFolha gives the translation of "Nº
    ''' Ficha". An unknown key with no config returns an empty string.
    ''' </summary>
    Public Function RetornaNomeCampo(ByVal ConfigNomeCampo As String, Optional ByVal Provisorio As String = "Nº Provisório") As String
        Dim mTexto As String = LerConfig(ConfigNomeCampo)

        If String.IsNullOrEmpty(mTexto) Then
            Select Case ConfigNomeCampo
                Case "CONFIG_Nome_Pessoas_NIdentificador"
                    mTexto = TraduzPalavra("Nº Identificador")
                Case "CONFIG_Nome_Pessoas_NFolha"
                    If TipoSistema = TiposSistema.ClubeNet OrElse TipoSistema = TiposSistema.ModuloConsumoClubeNet Then
                        mTexto = TraduzPalavra("Nº Título")
                    ElseIf TipoSistema = TiposSistema.AcademiaNet OrElse _
                           TipoSistema = TiposSistema.ModuloConsumoAcademiaNet OrElse _
                           TipoSistema = TiposSistema.ModuloConsultasAcademiaNet Then
                        mTexto = TraduzPalavra("Nº Ficha")
                    Else
                        mTexto = TraduzPalavra("Nº Folha")
                    End If
                Case "CONFIG_Nome_Pessoas_NProvisorio"
                    mTexto = TraduzPalavra(Provisorio)
                    ' ESPECIAL_PROC_SP is set by IniciaEspeciais, so this override only applies
                    ' after that method has run.
                    If ESPECIAL_PROC_SP Then
                        mTexto = "CID"
                    End If
            End Select
        End If

        Return mTexto
    End Function
#End Region
#Region "Especiais"

    ''' <summary>
    ''' Reads Config_Especial once and sets each global ESPECIAL flag when its token appears
    ''' anywhere in the upper-cased text. Order, separators and case in the stored text therefore do
    ''' not matter. Every flag is assigned on each call, so earlier values are replaced. An empty
    ''' config turns all of them off.
    ''' </summary>
    Public Sub IniciaEspeciais()
        Dim xConfig_Especial As String
        Dim dt As DataTable
        xConfig_Especial = LerConfig("Config_Especial")


        If xConfig_Especial.ToUpper.Contains("ANEEL") Then
            ESPECIAL_ANEEL = True
        Else
            ESPECIAL_ANEEL = False
        End If

        If xConfig_Especial.ToUpper.Contains("LABORINFO_FIRJAN") Then
            ESPECIAL_LABORINFO_FIRJAN = True
        Else
            ESPECIAL_LABORINFO_FIRJAN = False
        End If

        If xConfig_Especial.ToUpper.Contains("PROC_SP") Then
            ESPECIAL_PROC_SP = True
        Else
            ESPECIAL_PROC_SP = False
        End If


        If xConfig_Especial.ToUpper.Contains("MULTICARD_VIVALLE") Then
            ESPECIAL_MULTICARD_VIVALLE = True
        Else
            ESPECIAL_MULTICARD_VIVALLE = False
        End If

        If xConfig_Especial.ToUpper.Contains("CONECTA_LIBERACAO") Then
            ESPECIAL_CONECTA_LIBERACAO = True
        Else
            ESPECIAL_CONECTA_LIBERACAO = False
        End If

        If xConfig_Especial.ToUpper.Contains("UNESP") Then
            ESPECIAL_CF_BRASIL_UNESP = True
        Else
            ESPECIAL_CF_BRASIL_UNESP = False
        End If

        If xConfig_Especial.ToUpper.Contains("GPR_ATLAS") Then
            ESPECIAL_GPR_ATLAS = True
        Else
            ESPECIAL_GPR_ATLAS = False
        End If

        If xConfig_Especial.ToUpper.Contains("TRESP") Then
            ESPECIAL_TRESP = True
        Else
            ESPECIAL_TRESP = False
        End If

        If xConfig_Especial.ToUpper.Contains("UFES") Then
            ESPECIAL_UFES = True
        Else
            ESPECIAL_UFES = False
        End If

        If xConfig_Especial.ToUpper.Contains("MILLENIUM_DELL") Then
            ESPECIAL_MILLENIUM_DELL = True
        Else
            ESPECIAL_MILLENIUM_DELL = False
        End If

        If xConfig_Especial.ToUpper.Contains("MILLENIUM_ZERO_HORA") Then
            ESPECIAL_MILLENIUM_ZERO_HORA = True
        Else
            ESPECIAL_MILLENIUM_ZERO_HORA = False
        End If

        If xConfig_Especial.ToUpper.Contains("GPR_ALPHAVILLE") Then
            ESPECIAL_GPR_ALPHAVILLE = True
        Else
            ESPECIAL_GPR_ALPHAVILLE = False
        End If


        If xConfig_Especial.ToUpper.Contains("SMARTPOINT_FLASH") Then
            ESPECIAL_SMARTPOINT_FLASH = True
        Else
            ESPECIAL_SMARTPOINT_FLASH = False
        End If

        ESPECIAL_SUBSEA7 = xConfig_Especial.ToUpper().Contains("SUBSEA7")
        ESPECIAL_ELECTROLUX = xConfig_Especial.ToUpper().Contains("ELECTROLUX")

        ' When this flag is on, IDClassificacaoTerceiros becomes the id of the classification
        ' described as 'TERCEIROS' (matched through UPPER); if there is no such row, the property
        ' keeps its previous value.
        If ESPECIAL_ELECTROLUX Then
            Dim dtPessoasClassificacao As New DataTable
            Dim cnsClassificacoes As New Consultas(Me)
            dtPessoasClassificacao = cnsClassificacoes.RetornaTabela("SELECT id FROM classificacoes WHERE UPPER(descricao) = 'TERCEIROS'", 0, False)
            If dtPessoasClassificacao.Rows.Count > 0 Then
                IDClassificacaoTerceiros = dtPessoasClassificacao.Rows(0)("id")
            End If
        End If

        ESPECIAL_MASTERSP_RAI = xConfig_Especial.ToUpper().Contains("MASTERSP_RAI")
        ESPECIAL_TECNOPONTO_THA = xConfig_Especial.ToUpper().Contains("TECNOPONTO_THA")
        ESPECIAL_TOTALSEG = xConfig_Especial.ToUpper().Contains("TOTALSEG")
        ESPECIAL_SMARTPOINT_BRITANITE = xConfig_Especial.ToUpper().Contains("SMARTPOINT_BRITANITE")
        ESPECIAL_DATAPONTO = xConfig_Especial.ToUpper().Contains("DATAPONTO")
        ESPECIAL_FALEX_VARIOS_NUMEROS = xConfig_Especial.ToUpper().Contains("FALEX_VARIOS_NUMEROS")
        ESPECIAL_CONSISTEM_CONSISTENCIA_SOMENTE_VISITANTES = xConfig_Especial.ToUpper().Contains("CONSISTEM_CONSISTENCIA_SOMENTE_VISITANTES")
        ESPECIAL_CONSISTEM_INNER_PLACA_CONTROLADORA = xConfig_Especial.ToUpper().Contains("CONSISTEM_INNER_PLACA_CONTROLADORA")
        ESPECIAL_FALEX_FADALEAL = xConfig_Especial.ToUpper().Contains("FALEX_FADALEAL")
        ESPECIAL_CONSISTEM_MOTOROLA = xConfig_Especial.ToUpper().Contains("CONSISTEM_MOTOROLA")
        ESPECIAL_MODO_BILHETERIA = xConfig_Especial.ToUpper().Contains("MODO_BILHETERIA")
        ESPECIAL_INTEGRACAO_SAGRES = xConfig_Especial.ToUpper().Contains("INTEGRACAO_SAGRES")

        Dim cnsSql = New Consultas(Me)
        ' Rows(0) needs registro_sistema_config to have at least one row. With none, an exception
        ' leaves this method after all the flags above are already set, and UsaMiniAcesso is not
        ' changed.
        dt = cnsSql.RetornaTabela("SELECT mini_acesso FROM registro_sistema_config", 0, False)
        UsaMiniAcesso = dt.Rows(0).Item("mini_acesso")
        dt.Dispose()

    End Sub
#End Region

#Region "Idioma"

    ''' <summary>
    ''' Maps the current language to a localization file name; any other language gives an empty
    ''' string.
    ''' </summary>
    Public Function RetornaArquivoIdiomaStimulsoft() As String
        Select Case Idioma
            Case Idiomas.Portugues
                Return "Stimulsoft.Localization.xml"
            Case Idiomas.Ingles
                Return "en.xml"
            Case Idiomas.Espanhol
                Return "es.xml"
        End Select

        Return String.Empty
    End Function

#End Region

    ''' <summary>
    ''' Opens help for one page. On the first request it writes a small file named "lkjs_" plus the
    ''' page under the help folder; a script in that file sends the browser to index.html?page. The
    ''' file is then opened with the shell's default handler. Later calls reuse the file.
    ''' StreamWriter does not create folders, so a missing help folder ends in the catch.
    ''' </summary>
    Public Sub AbrirAjudaEspecifica(pagina As String)

        Try
            Dim mCaminho = CaminhoApp
            ' Repeats the setter's normalization. If CaminhoApp was never set, EndsWith throws
            ' here and the catch logs it.
            If Not mCaminho.EndsWith("\") Then
                mCaminho += "\"
            End If
            mCaminho = mCaminho & "help\lkjs_" & pagina
            If Not File.Exists(mCaminho) Then
                Using sw As New StreamWriter(mCaminho)
                    sw.WriteLine("<script type=""text/javascript"">")
                    sw.WriteLine("window.location = ""index.html?" & pagina & """")
                    sw.WriteLine("</script>")
                End Using
                Thread.Sleep(100)
            End If
            ' The path is quoted so that a folder with spaces reaches the shell as one argument.
            System.Diagnostics.Process.Start("""" & mCaminho & """")

        Catch ex As Exception
            ' Errors are only logged; the caller is not told that help failed to open.
            GravaErro(Me, ex)
        End Try
    End Sub


    ''' <summary>
    ''' Adds the "Caixa da Empresa" account only for EstacionamentoNet, and only when no account
    ''' with that description exists (compared through ucase), so running it again does not create
    ''' duplicates.
    ''' </summary>
    Public Sub InserirValoresIniciais()
        Dim mDatabase As IDBConnection
        mDatabase = Cria_Database(Me)
        If EhEstacionamentoNet(Me) Then
            If Not mDatabase.TemRegistros("select id from contas_correntes where ucase(descricao) = 'CAIXA DA EMPRESA'", 0) Then
                mDatabase.Inicia_Insert("contas_correntes")
                mDatabase.Insere_Campo("descricao", "Caixa da Empresa", TiposCampos.String)
                mDatabase.Atualiza()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Public table whose columns are defined in the constructor; nothing in this class adds rows
    ''' to it.
    ''' </summary>
    Public dtPropagandas As New DataTable("ListaPropagandas")

    Public Sub New()

        With dtPropagandas.Columns
            .Add("id", GetType(Integer))
            .Add("tela", GetType(Integer))
            .Add("texto", GetType(String))
            .Add("cor_rgb", GetType(Integer))
            .Add("imagem", GetType(String))
            .Add("link", GetType(String))
        End With
    End Sub
End Class
