' STAND-IN for the terminal library Proveu.Comunicador and the access terminals it reaches (vendor
' library and devices), which can't be had here: only the members the library calls. The terminals
' are those a test put in Comunicador.Terminais (number, IP, port, password). A terminal hands over
' the records a test put in Registros (the collection file, one line each), keeps the clock it was
' set to, the files it was loaded with (Configuracao.ini, whose SenhaEquipamento becomes its
' password, Usuarios.prv, Digitais.bin) and each release or answer it got (Comandos). Its online
' side (SolicitarAcesso, InformarStatus, Desligar) is driven by a test and raises the library's
' events. Codes are those of ProveuAcesso.TipoErroFuncoes.
Namespace Global.Proveu.Comunicador

    Public Class Comunicador
        Public Shared ReadOnly Terminais As New List(Of Terminal)
        Public ReadOnly ListaEquipamentos As New ListaEquipamentos(Me)

        Public Event OnDesconecta(ByVal numeroEquipamento As String, ByVal indiceEquipamento As Integer)
        Public Event OnExcecao(ByVal classeExcecao As String, ByVal msgExcecao As String)
        Public Event OnSolicitarAcesso(ByVal numeroEquipamento As String, ByVal indiceEquipamento As Integer, ByVal numeroCracha As String, ByVal periferico As Integer,
                                       ByVal operacao As Integer, ByVal dataHora As String, ByVal crachaMestre As String, ByVal template As Byte())
        Public Event OnStatusAcesso(ByVal numeroEquipamento As String, ByVal indiceEquipamento As Integer, ByVal status As Integer)

        ''' <summary>
        ''' Starts the library over with an empty terminal list and its log file.
        ''' </summary>
        Public Function Inicializar(ByVal ArquivoLog As String) As Integer
            IO.File.AppendAllText(ArquivoLog, Now.ToString("s") & " Inicializar" & vbCrLf)
            ListaEquipamentos.Itens.Clear()
            Return 0
        End Function

        Friend Sub AvisarSolicitacao(ByVal Equip As Equipamento, ByVal Cracha As String, ByVal Periferico As Integer, ByVal Operacao As Integer,
                                     ByVal DataHora As String, ByVal Mestre As String, ByVal Template As Byte())
            RaiseEvent OnSolicitarAcesso(Equip.Numero, Equip.Indice, Cracha, Periferico, Operacao, DataHora, Mestre, Template)
        End Sub

        Friend Sub AvisarStatus(ByVal Equip As Equipamento, ByVal Status As Integer)
            RaiseEvent OnStatusAcesso(Equip.Numero, Equip.Indice, Status)
        End Sub

        Friend Sub AvisarDesconexao(ByVal Equip As Equipamento)
            RaiseEvent OnDesconecta(Equip.Numero, Equip.Indice)
        End Sub

        Friend Sub AvisarExcecao(ByVal Ex As Exception)
            RaiseEvent OnExcecao(Ex.GetType().Name, Ex.Message)
        End Sub
    End Class

    Public Class ListaEquipamentos
        Private ReadOnly mComunicador As Comunicador
        Friend ReadOnly Itens As New List(Of Equipamento)

        Friend Sub New(ByVal Dono As Comunicador)
            mComunicador = Dono
        End Sub

        Default Public ReadOnly Property Item(ByVal Indice As Integer) As Equipamento
            Get
                Return Itens(Indice)
            End Get
        End Property

        ''' <summary>
        ''' Finds the terminal by its number on the network.
        ''' </summary>
        Public Function AdicionarEquipamento(ByVal Numero As String, ByRef Indice As Integer) As Integer
            Dim mTerminal = Comunicador.Terminais.FirstOrDefault(Function(t) t.Numero = Numero)
            If mTerminal Is Nothing Then Return 24
            Return AdicionarEquipamento(Numero, mTerminal.IP, mTerminal.Porta, Indice)
        End Function

        Public Function AdicionarEquipamento(ByVal Numero As String, ByVal IP As String, ByVal Porta As Integer, ByRef Indice As Integer) As Integer
            Indice = Itens.Count
            Itens.Add(New Equipamento With {.Comunicador = mComunicador, .Numero = Numero, .IP = IP, .Porta = Porta, .Indice = Indice})
            Return 0
        End Function
    End Class

    Public Class Equipamento
        Friend Comunicador As Comunicador
        Friend Numero, IP As String
        Friend Porta, Indice As Integer
        Friend Terminal As Terminal

        Public Function Conectar(ByVal Senha As String) As Integer
            Dim mTerminal = Comunicador.Terminais.FirstOrDefault(Function(t) t.Numero = Numero AndAlso t.IP = IP AndAlso t.Porta = Porta AndAlso t.Ligado)
            If mTerminal Is Nothing Then Return 25
            If mTerminal.Senha <> Senha Then Return 39
            Terminal = mTerminal
            mTerminal.Conexao = Me
            Return 0
        End Function

        Public Sub Desconectar()
            If Terminal IsNot Nothing Then Terminal.Conexao = Nothing
            Terminal = Nothing
        End Sub

        Public Function AjustarDataHora(ByVal Dia As Integer, ByVal Mes As Integer, ByVal Ano As Integer, ByVal Hora As Integer, ByVal Minuto As Integer, ByVal Segundo As Integer) As Integer
            If Terminal Is Nothing Then Return 36
            Try
                Terminal.DataHora = New Date(Ano, Mes, Dia, Hora, Minuto, Segundo)
            Catch ex As ArgumentOutOfRangeException
                Return 64
            End Try
            Return 0
        End Function

        ''' <summary>
        ''' Opens the vendor's fingerprint manager program for this terminal (128 while it is open).
        ''' </summary>
        Public Function GerenciadorBiometrico() As Integer
            If Terminal Is Nothing Then Return 36
            If Terminal.GerenciadorAberto Then Return 128
            Terminal.GerenciadorAberto = True
            Return 0
        End Function

        ''' <summary>
        ''' Writes the terminal's records to Pasta + Arquivo; unless kept, they leave the terminal.
        ''' </summary>
        Public Function ColetarRegistros(ByVal Pasta As String, ByVal Arquivo As String, ByVal Manter As Boolean) As Integer
            If Terminal Is Nothing Then Return 36
            If Terminal.Registros.Count = 0 Then Return 144
            Try
                IO.File.WriteAllLines(Pasta & Arquivo, Terminal.Registros)
            Catch ex As Exception
                Comunicador.AvisarExcecao(ex)
                Return 147
            End Try
            If Not Manter Then Terminal.Registros.Clear()
            Return 0
        End Function

        ''' <summary>
        ''' Loads the terminal with the files found in Pasta (103 when there is none, 34 while the
        ''' fingerprint manager is open). The second argument is not used here.
        ''' </summary>
        Public Function AtualizarEquipamento(ByVal Pasta As String, ByVal Opcao As Boolean) As Integer
            If Terminal Is Nothing Then Return 36
            If Terminal.GerenciadorAberto Then Return 34
            Dim mAchados = {"Configuracao.ini", "Usuarios.prv", "Digitais.bin"}.Where(Function(a) IO.File.Exists(Pasta & a)).ToList()
            If mAchados.Count = 0 Then Return 103
            For Each mArquivo In mAchados
                Terminal.Arquivos(mArquivo) = IO.File.ReadAllBytes(Pasta & mArquivo)
            Next
            If mAchados.Contains("Configuracao.ini") Then
                Dim mSenha = IO.File.ReadAllLines(Pasta & "Configuracao.ini").FirstOrDefault(Function(l) l.StartsWith("SenhaEquipamento="))
                If mSenha IsNot Nothing Then Terminal.Senha = mSenha.Substring(17)
            End If
            Return 0
        End Function

        Public Function LiberarAcesso(ByVal Operacao As Integer, ByVal Linha1 As String, ByVal Linha2 As String, ByVal Tempo As Integer) As Integer
            If Terminal Is Nothing Then Return 36
            Terminal.Comandos.Add(String.Join(";", "LIBERAR", Operacao, Linha1.TrimEnd(), Linha2.TrimEnd(), Tempo))
            Return 0
        End Function

        Public Function ResponderSolicitacaoAcesso(ByVal Acao As Integer, ByVal ExigeBiometria As Integer, ByVal Linha1 As String, ByVal Linha2 As String, ByVal Tempo As Integer) As Integer
            If Terminal Is Nothing Then Return 36
            Terminal.Comandos.Add(String.Join(";", "RESPOSTA", Acao, ExigeBiometria, Linha1, Linha2, Tempo))
            Return 0
        End Function
    End Class

    Public Class Terminal
        Public Numero, IP As String
        Public Porta As Integer = 5151
        Public Senha As String = "100001"
        Public Ligado As Boolean = True
        Public DataHora As Date
        Public GerenciadorAberto As Boolean
        Public ReadOnly Registros As New List(Of String)
        Public ReadOnly Arquivos As New Dictionary(Of String, Byte())
        Public ReadOnly Comandos As New List(Of String)
        Friend Conexao As Equipamento

        Public Sub SolicitarAcesso(ByVal Cracha As String, ByVal Periferico As Integer, ByVal Operacao As Integer, ByVal DataHora As String,
                                   ByVal Mestre As String, Optional ByVal Template As Byte() = Nothing)
            If Conexao IsNot Nothing Then Conexao.Comunicador.AvisarSolicitacao(Conexao, Cracha, Periferico, Operacao, DataHora, Mestre, Template)
        End Sub

        Public Sub InformarStatus(ByVal Status As Integer)
            If Conexao IsNot Nothing Then Conexao.Comunicador.AvisarStatus(Conexao, Status)
        End Sub

        ''' <summary>
        ''' The terminal drops off the network until a test sets Ligado again.
        ''' </summary>
        Public Sub Desligar()
            Ligado = False
            Dim mConexao = Conexao
            If mConexao Is Nothing Then Return
            mConexao.Desconectar()
            mConexao.Comunicador.AvisarDesconexao(mConexao)
        End Sub
    End Class

End Namespace
