' STAND-IN for the biometric clock component BIO_IP_RealTime (class BIO_IP_RT), which can't be had
' here. Only the members Dimep calls. The clocks it reaches are kept in BIO_IP_RT.Relogios by IP,
' put there by a test. Its events are raised on other threads, as the component does; a command
' to a clock that is missing or Desligado raises ErroComunicacao with the lost-connection number.
Namespace Global.BIO_IP_RealTime

    Public Enum TipoVerificador
        Sem_Dígito_Verificador = 0
    End Enum

    Public Enum TipoCriptografia
        Normal = 0
    End Enum

    Public Enum TipoAcionamento
        Relógio_Simples_sem_Acionamento = 0
    End Enum

    Public Enum Liberacao
        Libera = 0
    End Enum

    Public Enum SentidoGiro
        Horario = 0
    End Enum

    Public Enum ModeloRelogio
        Sensor_2 = 2
    End Enum

    Public Enum TipoAck
        Ack2 = 2
    End Enum

    Public Enum TipoAcessoDigital
        Nenhum = 0
    End Enum

    Public Enum TipoConsulta
        Cartao_de_Proximidade = 1
        Teclado = 2
        Biometria = 3
    End Enum

    ''' <summary>
    ''' Numbered as TiposRespostaOnline, which Dimep casts to it.
    ''' </summary>
    Public Enum TipoRegistro
        Nenhum = 0
        Entrada = 1
        Saida = 2
        Ambos = 3
    End Enum

    Public Enum TipoAcesso
        Normal = 0
    End Enum

    Public Enum TipoComando
        Conexao
        DataHora
        Status
    End Enum

    ''' <summary>
    ''' One clock. Respostas gets "liberado;tipo;mensagem" on each online answer.
    ''' </summary>
    Public Class RelogioDimep
        Public DataHora As String
        Public Desligado As Boolean
        Public Respostas As New Concurrent.ConcurrentQueue(Of String)
        Public Conexoes As Integer
        Friend Componente As BIO_IP_RT
        Friend Codigo As Short

        ''' <summary>
        ''' A badge or finger read at the clock: the component asks the host (RequisicaoAcesso).
        ''' </summary>
        Public Sub PassarCracha(cracha As String, consulta As TipoConsulta, tipo As TipoRegistro)
            Dim c = Componente, codigo = Me.Codigo
            Threading.ThreadPool.QueueUserWorkItem(Sub(estado) c.AvisarRequisicao(codigo, cracha, consulta, tipo))
        End Sub

        ''' <summary>
        ''' The arm turned after a release (ConcluidoAcesso).
        ''' </summary>
        Public Sub Girar(cracha As String, tipo As TipoRegistro)
            Dim c = Componente, codigo = Me.Codigo
            Threading.ThreadPool.QueueUserWorkItem(Sub(estado) c.AvisarGiro(codigo, cracha, tipo))
        End Sub
    End Class

    Public Class BIO_IP_RT

        Public Shared Relogios As New Dictionary(Of String, RelogioDimep)

        Public Event ConcluidoAcesso(Numero_Relogio As Short, Numero_Cracha As String, Tipo_Registro As TipoRegistro, Tipo_Acesso As TipoAcesso, Funcao As Byte, Data_Hora As DateTime)
        Public Event RequisicaoAcesso(codigoEquip As Short, nIdentificador As String, tipoConsulta As TipoConsulta, tipoRegistro As TipoRegistro, funcao As Byte, numeroDigital As Byte, dataHora As DateTime)
        Public Event ErroComunicacao(codigoEquip As Short, descricao As String, numeroErro As Long, tipoComandoProcessando As TipoComando, tipoComandoEnviado As TipoComando)

        Private _enderecos As New Dictionary(Of Short, String)

        Friend Sub AvisarRequisicao(codigo As Short, cracha As String, consulta As TipoConsulta, tipo As TipoRegistro)
            RaiseEvent RequisicaoAcesso(codigo, cracha, consulta, tipo, 0, 0, Now)
        End Sub

        Friend Sub AvisarGiro(codigo As Short, cracha As String, tipo As TipoRegistro)
            RaiseEvent ConcluidoAcesso(codigo, cracha, tipo, TipoAcesso.Normal, 0, Now)
        End Sub

        ''' <summary>
        ''' The clock under this code if it answers, else Nothing after raising ErroComunicacao.
        ''' </summary>
        Private Function Relogio(codigo As Short, comando As TipoComando) As RelogioDimep
            Dim encontrado As RelogioDimep = Nothing
            SyncLock Relogios
                If _enderecos.ContainsKey(codigo) Then Relogios.TryGetValue(_enderecos(codigo), encontrado)
            End SyncLock
            If encontrado IsNot Nothing AndAlso Not encontrado.Desligado Then Return encontrado
            Threading.ThreadPool.QueueUserWorkItem(Sub(estado) RaiseEvent ErroComunicacao(codigo, "Relógio não responde", -2147220784, comando, comando))
            Return Nothing
        End Function

        Public Sub InicializarComponente(digitosCracha As Byte, verificador As TipoVerificador, criptografia As TipoCriptografia)
            _enderecos.Clear()
        End Sub

        Public Sub AdicionaRelogio(codigo As Short, ip As String, timeout As Integer, acionamento As TipoAcionamento, tempoAcionamento As Integer,
                                   liberacaoEntrada As Liberacao, liberacaoSaida As Liberacao, sentido As SentidoGiro, ack As TipoAck,
                                   sensor As ModeloRelogio, acessoDigital As TipoAcessoDigital)
            _enderecos(codigo) = ip
        End Sub

        Public Sub ConectarRelogio(codigo As Short)
            Dim r = Relogio(codigo, TipoComando.Conexao)
            If r Is Nothing Then Return
            r.Componente = Me
            r.Codigo = codigo
            r.Conexoes += 1
        End Sub

        Public Sub Status(codigo As Short)
            Relogio(codigo, TipoComando.Status)
        End Sub

        Public Sub DataHora(codigo As Short, dataHora As String, inicioHorarioVerao As Date, fimHorarioVerao As Date)
            Dim r = Relogio(codigo, TipoComando.DataHora)
            If r IsNot Nothing Then r.DataHora = dataHora
        End Sub

        Public Sub RespostaConsultaCracha(codigo As Short, liberado As Boolean, tipo As TipoRegistro, mensagem As String, biometria As Boolean,
                                          tempo As Integer, senha As String, funcao As Integer, token As String)
            Dim r = Relogio(codigo, TipoComando.Conexao)
            If r IsNot Nothing Then r.Respostas.Enqueue(String.Join(";", liberado, tipo, mensagem))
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
        End Sub

        Public Sub FinalizarComponente()
        End Sub

    End Class

End Namespace
