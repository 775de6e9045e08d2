' STAND-IN for the clock communication component COMUNIC_IP_RealTime (class COMUNIC_IP_RT), which
' can't be had here. Only the members Madis2701 calls. The clocks it reaches are kept in
' COMUNIC_IP_RT.Relogios by IP, put there by a test. Every command is answered by its event,
' raised on another thread as the component does (before the call returns, as from a clock that
' answers at once), or by Error when no clock is at that IP. On
' connecting, a clock sends its stored punches (RegistroOffline) and forgets them.
Namespace Global.COMUNIC_IP_RealTime

    Public Enum TipoVerificador
        SemDigito = 0
    End Enum

    Public Enum TipoAcionamento
        SemAcionamento = 0
    End Enum

    Public Enum Liberacao
        Liberar = 0
    End Enum

    Public Enum SentidoGiro
        AntiHorario = 0
    End Enum

    Public Enum TipoAck
        Ack1 = 1
    End Enum

    Public Enum TipoRegistro
        Entrada = 1
        Saida = 2
        Ambos = 3
    End Enum

    Public Enum TipoAcesso
        Normal = 0
    End Enum

    Public Enum TipoComando
        Conexao
        Configuracao
        DataHora
        AnulaLista
        Lista
    End Enum

    Public Structure RegistroMadis
        Public Cracha As String
        Public Tipo As TipoRegistro
        Public Funcao As Byte
        Public DataHora As Date
    End Structure

    ''' <summary>
    ''' One clock. Configuracoes gets "acionamento;tempo;entrada;saida;sentido" on each
    ''' configuration; Respostas gets "liberado;tipo;mensagem" on each online answer.
    ''' </summary>
    Public Class RelogioMadis
        Public DataHora As Date
        Public Configuracoes As New List(Of String)
        Public Lista As New List(Of String)
        Public Registros As New List(Of RegistroMadis)
        Public Respostas As New Concurrent.ConcurrentQueue(Of String)
        Friend Componente As COMUNIC_IP_RT
        Friend Codigo As Short

        ''' <summary>
        ''' A badge read at the clock: the connected component asks the host (ConsultaCracha).
        ''' </summary>
        Public Sub PassarCracha(cracha As String, tipo As TipoRegistro)
            Componente.Disparar(Sub(c) c.AvisarConsulta(Codigo, cracha, tipo))
        End Sub

        ''' <summary>
        ''' The arm turned after a release (ConcluidoAcesso).
        ''' </summary>
        Public Sub Girar(cracha As String, tipo As TipoRegistro)
            Componente.Disparar(Sub(c) c.AvisarGiro(Codigo, cracha, tipo))
        End Sub
    End Class

    Public Class COMUNIC_IP_RT

        Public Shared Relogios As New Dictionary(Of String, RelogioMadis)

        Public Event Conectado(numeroRelogio As Short)
        Public Event ConcluidaConfiguracao(numeroRelogio As Short)
        Public Event ConcluidoDataHora(numeroRelogio As Short)
        Public Event ConcluidoAnulaLista(numeroRelogio As Short)
        Public Event ConcluidaCargaLista(numeroRelogio As Short)
        Public Event CarregandoLista(numeroRelogio As Short, totalEnviado As Integer, totalGeral As Integer)
        Public Event [Error](numeroRelogio As Short, descricao As String, numeroErro As Integer, comandoProcessando As TipoComando, comandoEnviado As TipoComando)
        Public Event ConsultaCracha(numeroRelogio As Short, numeroCracha As String, tipoDoRegistro As TipoRegistro, funcao As Byte, token As String)
        Public Event ConcluidoAcesso(numeroRelogio As Short, numeroCracha As String, tipoDoRegistro As TipoRegistro, tipoAcesso As TipoAcesso, funcao As Byte, veiculo As Integer, km As Integer)
        Public Event EstadoComunicacao(numeroRelogio As Short, comunicando As Boolean)
        Public Event RegistroOffline(numeroRelogio As Short, numeroCracha As String, tipoDoRegistro As TipoRegistro, funcao As Byte, dataHora As Date)

        Private _enderecos As New Dictionary(Of Short, String)
        Private _configuracoes As New Dictionary(Of Short, String)
        Private _crachas As New List(Of String)
        Private _listas As New Dictionary(Of String, List(Of String))

        ''' <summary>
        ''' Raises on a pool thread. The clock answers at once, so the call returns only after the
        ''' event was raised (1 s at most).
        ''' </summary>
        Friend Sub Disparar(acao As Action(Of COMUNIC_IP_RT))
            Dim feito As New Threading.ManualResetEvent(False)
            Threading.ThreadPool.QueueUserWorkItem(Sub(estado)
                                                       acao(Me)
                                                       feito.Set()
                                                   End Sub)
            feito.WaitOne(1000)
        End Sub

        Friend Sub AvisarConsulta(codigo As Short, cracha As String, tipo As TipoRegistro)
            RaiseEvent ConsultaCracha(codigo, cracha, tipo, 0, "")
        End Sub

        Friend Sub AvisarGiro(codigo As Short, cracha As String, tipo As TipoRegistro)
            RaiseEvent ConcluidoAcesso(codigo, cracha, tipo, TipoAcesso.Normal, 0, 0, 0)
        End Sub

        ''' <summary>
        ''' The clock registered under this code, or Nothing after raising Error for the command.
        ''' </summary>
        Private Function Relogio(codigo As Short, comando As TipoComando) As RelogioMadis
            Dim encontrado As RelogioMadis = Nothing
            SyncLock Relogios
                If _enderecos.ContainsKey(codigo) Then Relogios.TryGetValue(_enderecos(codigo), encontrado)
            End SyncLock
            If encontrado Is Nothing Then Disparar(Sub(c) c.AvisarErro(codigo, comando))
            Return encontrado
        End Function

        Private Sub AvisarErro(codigo As Short, comando As TipoComando)
            RaiseEvent [Error](codigo, "Relógio não responde", -1, comando, comando)
        End Sub

        Public Sub InicializarComponente(quantidadeDigitos As Byte, verificador As TipoVerificador)
            _crachas.Clear()
            _listas.Clear()
        End Sub

        Public Sub AdicionaRelogio(codigo As Short, ip As String, timeout As Integer, acionamento As TipoAcionamento, tempoAcionamento As Short,
                                   liberacaoEntrada As Liberacao, liberacaoSaida As Liberacao, sentido As SentidoGiro, ack As TipoAck, biometria As Boolean)
            _enderecos(codigo) = ip
            _configuracoes(codigo) = String.Join(";", CInt(acionamento), tempoAcionamento, CInt(liberacaoEntrada), CInt(liberacaoSaida), CInt(sentido))
        End Sub

        Public Sub ConectarRelogio(codigo As Short)
            Dim r = Relogio(codigo, TipoComando.Conexao)
            If r Is Nothing Then Return
            r.Componente = Me
            r.Codigo = codigo
            Dim registros = r.Registros.ToArray()
            r.Registros.Clear()
            Disparar(Sub(c) c.AvisarConexao(codigo, registros))
        End Sub

        Private Sub AvisarConexao(codigo As Short, registros As RegistroMadis())
            RaiseEvent Conectado(codigo)
            RaiseEvent EstadoComunicacao(codigo, True)
            For Each registro In registros
                RaiseEvent RegistroOffline(codigo, registro.Cracha, registro.Tipo, registro.Funcao, registro.DataHora)
            Next
        End Sub

        Public Sub DesconectarRelogios()
            SyncLock Relogios
                For Each r In Relogios.Values.Where(Function(x) x.Componente Is Me)
                    r.Componente = Nothing
                Next
            End SyncLock
        End Sub

        Public Sub ApagaRelogios()
            _enderecos.Clear()
            _configuracoes.Clear()
        End Sub

        Public Sub FinalizarComponente()
            _crachas.Clear()
            _listas.Clear()
        End Sub

        Public Sub Configuracao(codigo As Short)
            Dim r = Relogio(codigo, TipoComando.Configuracao)
            If r Is Nothing Then Return
            r.Configuracoes.Add(_configuracoes(codigo))
            Disparar(Sub(c) c.AvisarConcluido(codigo, TipoComando.Configuracao))
        End Sub

        Public Sub DataHora(codigo As Short, data As Date, hora As Date)
            Dim r = Relogio(codigo, TipoComando.DataHora)
            If r Is Nothing Then Return
            r.DataHora = data.Date + hora.TimeOfDay
            Disparar(Sub(c) c.AvisarConcluido(codigo, TipoComando.DataHora))
        End Sub

        Public Sub AnulaLista(codigo As Short)
            Dim r = Relogio(codigo, TipoComando.AnulaLista)
            If r Is Nothing Then Return
            r.Lista.Clear()
            Disparar(Sub(c) c.AvisarConcluido(codigo, TipoComando.AnulaLista))
        End Sub

        Public Sub InicializaLista()
            _crachas = New List(Of String)
        End Sub

        Public Sub AdicionaCrachas(cracha As String, verificador As Integer)
            _crachas.Add(cracha)
        End Sub

        Public Sub AdicionaCrachasLista(nome As String)
            _listas(nome) = _crachas
        End Sub

        Public Sub EnviarListaNova(codigo As Short, nome As String)
            Dim r = Relogio(codigo, TipoComando.Lista)
            If r Is Nothing Then Return
            r.Lista = New List(Of String)(_listas(nome))
            Disparar(Sub(c) c.AvisarConcluido(codigo, TipoComando.Lista, r.Lista.Count))
        End Sub

        Private Sub AvisarConcluido(codigo As Short, comando As TipoComando, Optional total As Integer = 0)
            Select Case comando
                Case TipoComando.Configuracao : RaiseEvent ConcluidaConfiguracao(codigo)
                Case TipoComando.DataHora : RaiseEvent ConcluidoDataHora(codigo)
                Case TipoComando.AnulaLista : RaiseEvent ConcluidoAnulaLista(codigo)
                Case Else
                    RaiseEvent CarregandoLista(codigo, total, total)
                    RaiseEvent ConcluidaCargaLista(codigo)
            End Select
        End Sub

        Public Sub RespostaConsultaCracha(codigo As Short, liberado As Boolean, tipo As TipoRegistro, mensagem As String, biometria As Boolean, tempo As Integer, senha As Boolean)
            Dim r = Relogio(codigo, TipoComando.Conexao)
            If r IsNot Nothing Then r.Respostas.Enqueue(String.Join(";", liberado, tipo, mensagem))
        End Sub

    End Class

End Namespace
