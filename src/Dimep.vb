' Wraps one BIO_IP_RealTime.BIO_IP_RT device link. A caller creates it with a Sessao and stores
' the equipment and a fixed option set with InformarConfiguracoesEquip. Conectar then initializes
' the component, registers and connects the device, and starts a background monitor thread. Access
' requests and completed passages from the component become the AcessoOnline and GirouBraco
' events, and ResponderAcesso sends a decision back to the device. The monitor thread, the
' component's handlers and the public methods share the idle counter and the error and stop flags,
' and Desconectar stops the monitor and tears down the component.
Imports System.Threading

Public Class Dimep

    ''' <summary>
    ''' Data handed to AcessoOnline subscribers for one access request; Saida is true only for exit
    ''' registrations.
    ''' </summary>
    Public Class DadosAcesso
        Public Property NIdentificador As String
        Public Property Saida As [Boolean]
        Public Property Periferico As TiposPerifericos
        Public Property DataHora As DateTime
    End Class

    ''' <summary>
    ''' Used twice: as the timeout given to AdicionaRelogio, and as the number of one-second monitor
    ''' ticks without device activity before a status check.
    ''' </summary>
    Private Const TIMEOUT = 10

    Private _sessao As Sessao
    Private _configuracoesEquipamento As ConfiguracoesEquipamento
    Private _dadosEquipamento As Equipamentos.stuEQUIPAMENTO
    Private _finalizar As Boolean
    Private _erroConexao As Boolean
    Private _estaConectado As Boolean
    Private _contador_teste_conexao As Integer
    ''' <summary>
    ''' WithEvents lets the Handles clauses below bind to this instance; InicializarComponentes
    ''' creates it once and reuses it on reconnects.
    ''' </summary>
    Private WithEvents _comunicacaoBioPrint As BIO_IP_RealTime.BIO_IP_RT

    Private _mensagemLiberado As String
    Private _mensagemNegado As String

    Sub New(sessao As Sessao)
        _sessao = sessao

        ' Both prefixes are built at width 16 from translated, upper-cased words; ResponderAcesso
        ' relies on a prefix filling the first 16 characters of a message.
        _mensagemNegado = modPUBLICO.CentralizaTexto(_sessao.TraduzPalavra("ACESSO", False, False).ToUpper & "  " & _sessao.TraduzPalavra("NEGADO", False, False).ToUpper, 16)
        _mensagemLiberado = modPUBLICO.CentralizaTexto("** " & _sessao.TraduzPalavra("LIBERADO", False, False).ToUpper & " **", 16)
    End Sub

    Public Function Conectar() As Boolean
        ' InformarConfiguracoesEquip must have run first, because InicializarComponentes and
        ' ConectarEquipamento read the options and equipment it stores; any exception in either
        ' step becomes a False result.
        If Not InicializarComponentes() Then
            Return False
        End If

        If Not ConectarEquipamento() Then
            Return False
        End If

        ' Cleared here, so the monitor of a reconnect runs until the next Desconectar.
        _finalizar = False
        MonitorarConexaoEquipamento()

        Return True
    End Function
    Public Function Desconectar() As Boolean
        Try

            ' Raising the disconnected event first lets subscribers see the change even if the
            ' teardown below throws; nothing is raised when the state was already disconnected.
            DispararEventoTrocaConexao(False)

            ' Setting the flag ends the monitor loop at its next pass and stops it logging errors
            ' that the teardown may cause.
            _finalizar = True

            _comunicacaoBioPrint.DesconectarRelogios()
            _comunicacaoBioPrint.ApagaRelogios()
            _comunicacaoBioPrint.FinalizarComponente()

            Return True

        Catch ex As Exception
            GravaErro(_sessao, ex)
            Return False
        End Try
    End Function

    Public Function EnviarDataHora() As Boolean
        Try
            ' The clock is sent with minute precision in the dd/MM/yyyy HH:mm pattern, using the
            ' invariant culture so the slashes and colon stay literal.
            _comunicacaoBioPrint.DataHora(_dadosEquipamento.Codigo, Now.ToString("dd/MM/yyyy HH:mm", System.Globalization.CultureInfo.InvariantCulture), New Date(1900, 1, 1), New Date(1900, 1, 1))

            Return True

        Catch ex As Exception
            GravaErro(_sessao, ex)
            Return False
        End Try
    End Function

    Public Sub ResponderAcesso(respostaOnline As stuRESPOSTA_ONLINE)
        Try
            ' A reply counts as device activity, so the monitor restarts its idle count.
            _contador_teste_conexao = 0

            ' Any Liberacao other than Negado allows passage, and the same numeric value is cast
            ' and reused as the registration type sent to the device.
            Dim liberado As Boolean = respostaOnline.Liberacao <> TiposRespostaOnline.Negado
            Dim motivoOuTipoRegistro = CType(respostaOnline.Liberacao, BIO_IP_RealTime.TipoRegistro)

            ' A message carrying one of the constructor's 16-character prefixes has the prefix
            ' stripped and keeps the next 16 characters, so it needs at least 32 characters or
            ' Substring throws. Any other message is cut to its first 16 characters, and shorter
            ' ones are kept whole.
            If respostaOnline.Mensagem.StartsWith(_mensagemNegado) OrElse respostaOnline.Mensagem.StartsWith(_mensagemLiberado) Then
                respostaOnline.Mensagem = respostaOnline.Mensagem.Substring(16, 16)
            Else
                respostaOnline.Mensagem = respostaOnline.Mensagem.Substring(0, If(respostaOnline.Mensagem.Length < 16, respostaOnline.Mensagem.Length, 16))
            End If

            _comunicacaoBioPrint.RespostaConsultaCracha(_dadosEquipamento.Codigo, liberado, motivoOuTipoRegistro, Tira_Acentos(respostaOnline.Mensagem), False, 0, "", 0, "")

        Catch
            Throw
        End Try
    End Sub

    Public Sub InformarConfiguracoesEquip(dadosEquipamento As Equipamentos.stuEQUIPAMENTO)
        _dadosEquipamento = dadosEquipamento

        ' Every device gets the same options: 10-digit badges, no check digit, normal encryption,
        ' a simple clock without actuation, both directions allowed, a clockwise turn and Ack2.
        ' TipoAcessoDigital and ModeloEquip keep their default values.
        _configuracoesEquipamento = New ConfiguracoesEquipamento With { _
            .NumeroDigitosCracha = 10,
            .TipoVerificador = BIO_IP_RealTime.TipoVerificador.Sem_Dígito_Verificador,
            .TipoCriptografia = BIO_IP_RealTime.TipoCriptografia.Normal,
            .TipoAcionamento = BIO_IP_RealTime.TipoAcionamento.Relógio_Simples_sem_Acionamento,
            .LiberacaoEntrada = BIO_IP_RealTime.Liberacao.Libera,
            .LiberacaoSaida = BIO_IP_RealTime.Liberacao.Libera,
            .SentidoGiro = BIO_IP_RealTime.SentidoGiro.Horario,
            .Sensor = BIO_IP_RealTime.ModeloRelogio.Sensor_2,
            .TipoAck = BIO_IP_RealTime.TipoAck.Ack2
            }
    End Sub

    Private Function ConectarEquipamento() As Boolean
        Try
            ' Registers the device with the component under its Codigo, and every later status,
            ' connect and response call addresses it by that same Codigo.
            _comunicacaoBioPrint.AdicionaRelogio(_dadosEquipamento.Codigo, _dadosEquipamento.IP, TIMEOUT, _
                                                 _configuracoesEquipamento.TipoAcionamento, _dadosEquipamento.TempoAcionamento, _
                                                 _configuracoesEquipamento.LiberacaoEntrada, _configuracoesEquipamento.LiberacaoSaida, _
                                                 _configuracoesEquipamento.SentidoGiro, _configuracoesEquipamento.TipoAck, _
                                                 _configuracoesEquipamento.Sensor, _configuracoesEquipamento.TipoAcessoDigital)

            _comunicacaoBioPrint.ConectarRelogio(_dadosEquipamento.Codigo)

            Return True

        Catch ex As Exception
            GravaErro(_sessao, ex)
            Return False
        End Try
    End Function

    Private Function InicializarComponentes() As Boolean
        Try
            If _comunicacaoBioPrint Is Nothing Then
                ' Created only once, so a later Conectar reuses the same instance and its event
                ' bindings.
                _comunicacaoBioPrint = New BIO_IP_RealTime.BIO_IP_RT
            End If

            _comunicacaoBioPrint.InicializarComponente(_configuracoesEquipamento.NumeroDigitosCracha, _
                                                       _configuracoesEquipamento.TipoVerificador, _
                                                       _configuracoesEquipamento.TipoCriptografia)

            Return True
        Catch ex As Exception
            ' Failures return False without calling GravaErro.
            Return False
        End Try
    End Function

    Private Function EstaPingando() As Boolean
        Try
            ' Up to three pings of 1000 ms each, stopping at the first reply; an exception from
            ' the ping also yields False.
            For tentativa As Integer = 1 To 3
                If My.Computer.Network.Ping(_dadosEquipamento.IP, 1000) Then
                    Return True
                End If
            Next

            Return False
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only ErroComunicacao numbers found in this list mark the link as broken; any other error
    ''' number is ignored.
    ''' </summary>
    Private _listaErrosConexao As New List(Of Long)(New Long() { -2147220784, -2147220787, -2147220788 })

    Private Sub MonitorarConexaoEquipamento()
        Try
            ' Each successful Conectar starts a new thread, which runs ThreadConexao until
            ' _finalizar is set.
            Dim monitorConexao As New Thread(AddressOf ThreadConexao)
            monitorConexao.Start()
        Catch ex As Exception
            GravaErro(_sessao, ex)
        End Try
    End Sub

    Private Sub ThreadConexao()
        ' Aguardar até que seja requisitado o fechamento do teste de conexão
        While Not _finalizar

            Try
                ' Aguardar até que o tempo de pulso se esgote
                If _contador_teste_conexao >= TIMEOUT Then
                    _contador_teste_conexao = 0

                    ' Status probes the device. A connection failure shows up when ErroComunicacao
                    ' sets _erroConexao, which is read right after this call.
                    _comunicacaoBioPrint.Status(_dadosEquipamento.Codigo)

                    If _erroConexao Then
                        DispararEventoTrocaConexao(False)

                        ' Sempre que houver uma desconexão do dispositivo vamos efetuar uma tentativa simples de reconexão antes de reiniciar todo o comando
                        _comunicacaoBioPrint.ConectarRelogio(_dadosEquipamento.Codigo)

                        _erroConexao = False

                    ElseIf EstaPingando() Then
                        DispararEventoTrocaConexao(True)
                    End If

                Else
                    _contador_teste_conexao = _contador_teste_conexao + 1
                End If
            Catch ex As Exception
                ' Once Desconectar has set the flag, errors from the torn-down component are not
                ' logged.
                If Not _finalizar Then
                    GravaErro(_sessao, ex)
                End If
            End Try

            Thread.Sleep(1000)
        End While
    End Sub

    Private Sub DispararEventoTrocaConexao(conectado As Boolean)
        ' Subscribers hear only about a change of state, never a repeat, and the initial state
        ' counts as disconnected.
        If _estaConectado = conectado Then
            Return
        End If

        _estaConectado = conectado

        RaiseEvent MudouEstadoConexao(_dadosEquipamento, conectado)

    End Sub

    Private Function RetornarTipoPeriferico(tipoConsulta As BIO_IP_RealTime.TipoConsulta) As TiposPerifericos
        ' Every branch below overwrites this initial value.
        Dim tipoLocal = CType(0, TiposPerifericos)

        Select Case tipoConsulta
            ' A proximity card maps to Barras, the keypad to Teclado, and any other kind of query
            ' to Biometria.
            Case BIO_IP_RealTime.TipoConsulta.Cartao_de_Proximidade
                tipoLocal = TiposPerifericos.Barras
                Exit Select

            Case BIO_IP_RealTime.TipoConsulta.Teclado
                tipoLocal = TiposPerifericos.Teclado
                Exit Select

            Case Else
                tipoLocal = TiposPerifericos.Biometria
                Exit Select
        End Select

        Return tipoLocal
    End Function

    Private Sub _comunicacaoBioPrint_ConcluidoAcesso(Numero_Relogio As Short, Numero_Cracha As String, Tipo_Registro As BIO_IP_RealTime.TipoRegistro, Tipo_Acesso As BIO_IP_RealTime.TipoAcesso, Funcao As [Byte], Data_Hora As DateTime) Handles _comunicacaoBioPrint.ConcluidoAcesso
        ' A completed passage counts as activity for the monitor, and its details are forwarded
        ' unchanged along with this device's data.
        _contador_teste_conexao = 0

        RaiseEvent GirouBraco(_dadosEquipamento, Numero_Cracha, Tipo_Registro, Tipo_Acesso)
    End Sub

    Private Sub SolicitarAcesso(codigoEquip As Short, nIdentificador As String, tipoConsulta As BIO_IP_RealTime.TipoConsulta, _
                                tipoRegistro As BIO_IP_RealTime.TipoRegistro, funcao As [Byte], numeroDigital As [Byte], dataHora As DateTime) Handles _comunicacaoBioPrint.RequisicaoAcesso

        ' The request is stamped with this machine's clock at the moment it arrives.
        Dim acesso As New DadosAcesso With {.NIdentificador = nIdentificador, .Saida = tipoRegistro = BIO_IP_RealTime.TipoRegistro.Saida, .DataHora = Now, .Periferico = RetornarTipoPeriferico(tipoConsulta)}

        _contador_teste_conexao = 0

        RaiseEvent AcessoOnline(_dadosEquipamento, acesso)

    End Sub

    Private Sub ErroComunicacao(codigoEquip As Short, descricao As String, numeroErro As Long, tipoComandoProcessando As BIO_IP_RealTime.TipoComando, tipoComandoEnviado As BIO_IP_RealTime.TipoComando) Handles _comunicacaoBioPrint.ErroComunicacao
        ' Only sets the flag; the monitor thread acts on it at its next status check and clears it
        ' after trying to reconnect.
        If _listaErrosConexao.Contains(numeroErro) Then
            _erroConexao = True
        End If
    End Sub

    ''' <summary>
    ''' Sensor and the device-behaviour options feed AdicionaRelogio, while NumeroDigitosCracha,
    ''' TipoVerificador and TipoCriptografia feed InicializarComponente.
    ''' </summary>
    Public Class ConfiguracoesEquipamento
        Public Property TipoAcionamento As BIO_IP_RealTime.TipoAcionamento
        Public Property LiberacaoEntrada As BIO_IP_RealTime.Liberacao
        Public Property LiberacaoSaida As BIO_IP_RealTime.Liberacao
        Public Property SentidoGiro As BIO_IP_RealTime.SentidoGiro
        Public Property TipoAck As BIO_IP_RealTime.TipoAck
        Public Property ModeloEquip As BIO_IP_RealTime.ModeloRelogio
        Public Property TipoAcessoDigital As BIO_IP_RealTime.TipoAcessoDigital


        Public Property NumeroDigitosCracha As [Byte]
        Public Property TipoVerificador As BIO_IP_RealTime.TipoVerificador
        Public Property TipoCriptografia As BIO_IP_RealTime.TipoCriptografia
        Public Property Sensor As BIO_IP_RealTime.ModeloRelogio
    End Class

    Public Delegate Sub AcessoOnlineEventHandler(dadosEquipamento As Equipamentos.stuEQUIPAMENTO, dadosAcesso As DadosAcesso)
    Public Delegate Sub MudouEstadoConexaoEventHandler(dadosEquip As Equipamentos.stuEQUIPAMENTO, conectado As Boolean)
    Public Delegate Sub GirouBracoEventHandler(dadosEquipamento As Equipamentos.stuEQUIPAMENTO, NIdentificador As String, TipoRegistro As Integer, TipoAcesso As Integer)

    ''' <summary>
    ''' Reads the ID of the equipment stored by InformarConfiguracoesEquip.
    ''' </summary>
    Public ReadOnly Property EquipamentoId As Integer
        Get
            Return _dadosEquipamento.ID
        End Get
    End Property
    ''' <summary>
    ''' Raised from the component's event handlers, so subscribers run on whatever thread the
    ''' component uses for its events. MudouEstadoConexao can also come from the monitor thread or
    ''' from Desconectar.
    ''' </summary>
    Public Event AcessoOnline As AcessoOnlineEventHandler
    Public Event MudouEstadoConexao As MudouEstadoConexaoEventHandler
    Public Event GirouBraco As GirouBracoEventHandler
End Class
