' Drives an access-control clock through the COMUNIC_IP_RT component, both for batch jobs (sending
' configuration, date and time, or the list of people, and collecting stored punches) and for a
' live mode that relays badge queries and arm turns as events. Each batch job runs the same
' sequence: InformarEquipamento loads the equipment record and parses its Config text, and
' Conectar registers and connects the clock. A command is then issued after its ManualResetEvent
' is reset, AguardarRetornoAsync pumps messages until a component handler sets that event, and
' Desconectar tears the component down in Finally. Handlers report success or failure through the
' shared m_retornoAsync flag. Live mode runs on a background thread that pings and reconnects
' until Finalizar stops it.
Imports System.Windows.Forms
Imports COMUNIC_IP_RealTime

Public Class Madis2701
    Implements IEquipamentoOffline
    Implements IEquipamentoOnline

#Region " Constantes "

    ''' <summary>
    ''' Passed to AdicionaRelogio as its communication timeout when the clock is registered in
    ''' Conectar.
    ''' </summary>
    Private Const TIMEOUT_COMUNICACAO = 20
    ''' <summary>
    ''' Used with two different units: as 10 milliseconds in every Sleep and WaitOne slice, and as
    ''' the number compared against the elapsed time since the last punch when
    ''' RecebeRegistrosOffline decides collection is over.
    ''' </summary>
    Private Const TIMEOUT_COLETA_OFFLINE = 10
    ''' <summary>
    ''' Serves as the default badge length in Configuracoes, the width of the display text sent back
    ''' in ResponderOnline, and the longest n_identificador that ConsistirTabelaPessoas lets
    ''' through.
    ''' </summary>
    Private Const QUANTIDADE_MAXIMA_DIGITOS As Int32 = 16

#End Region

#Region " Classe de configurações "

    ''' <summary>
    ''' Conectar casts these values straight to the component's TipoAcionamento, so each number here
    ''' must equal the component's code for the same mode; the values are not sequential and cannot
    ''' be renumbered.
    ''' </summary>
    Public Enum TipoDeAcionamento

        SemAcionamento = 0
        CatracaComSensor = 1
        CatracaEntrada = 8
        CatracaSaida = 9
        CatracaEntradaSaidaLivre = 11
        CatracaCofreDoisLeitores = 16
        CatracaCofreTresLeitores = 15
        CatracaBidirecionalSentidoGiroDependenteLeitor = 10
        CatracaBidirecionalSentidoGiroIndependenteLeitor = 13
        FechaduraSemSensor = 2
        FechaduraComSensor = 7
        FechaduraDuplaSemSensor = 17

    End Enum

    ''' <summary>
    ''' Cast to the component's TipoVerificador by value in InicializarComponente, which is why
    ''' Modulo10 is 2 and Modulo11 is 1.
    ''' </summary>
    Public Enum TipoDeDigitoVerificador

        SemDigito = 0
        Modulo10 = 2
        Modulo11 = 1

    End Enum

    Public Enum TipoDeSentido

        AntiHorario = 0
        Horario = 1

    End Enum

    ''' <summary>
    ''' Both entry and exit settings are cast by value to COMUNIC_IP_RealTime.Liberacao in Conectar,
    ''' so these numbers have to track that enum.
    ''' </summary>
    Public Enum TipoDeLiberacao

        Liberar = 0
        Bloquear = 1
        ConsultarLista = 2
        ConsultarListaSenha = 4

    End Enum

    ''' <summary>
    ''' Holds the per-equipment settings stored as pipe-separated text in the equipment's Config
    ''' field; InformarEquipamento rebuilds it from that text before every connection.
    ''' </summary>
    Public Class Configuracoes

        Property QuantidadeDigitos As Byte = QUANTIDADE_MAXIMA_DIGITOS
        Property TipoVerificador As TipoDeDigitoVerificador = TipoDeDigitoVerificador.SemDigito
        Property TipoAcionamento As TipoDeAcionamento = TipoDeAcionamento.SemAcionamento
        Property TempoAcionamento As Int16 = 0
        Property TipoLiberacaoEntrada As TipoDeLiberacao = TipoDeLiberacao.Liberar
        Property TipoLiberacaoSaida As TipoDeLiberacao = TipoDeLiberacao.Liberar
        Property SentidoGiro As TipoDeSentido = TipoDeSentido.AntiHorario

        Sub New()

        End Sub

        ''' <summary>
        ''' Reads the text ToString writes: the seven properties in their declared order, as numbers
        ''' joined by "|". An empty text keeps the defaults.
        ''' </summary>
        Sub New(stringConfigs As String)
            Me.New()
            ' A null or empty text returns here, leaving every property at its declared default.
            If String.IsNullOrEmpty(stringConfigs) Then Return

            ' Each part is read by position with no count check, so a text with fewer than seven
            ' parts throws IndexOutOfRangeException, and a non-numeric or too-large part throws on
            ' the conversion.
            Dim dados() As String = stringConfigs.Split("|"c)
            QuantidadeDigitos = CByte(dados(0))
            TipoVerificador = CType(CInt(dados(1)), TipoDeDigitoVerificador)
            TipoAcionamento = CType(CInt(dados(2)), TipoDeAcionamento)
            TempoAcionamento = CShort(dados(3))
            TipoLiberacaoEntrada = CType(CInt(dados(4)), TipoDeLiberacao)
            TipoLiberacaoSaida = CType(CInt(dados(5)), TipoDeLiberacao)
            SentidoGiro = CType(CInt(dados(6)), TipoDeSentido)
        End Sub

        Public Overrides Function ToString() As String
            ' Enums are written as their numbers so the constructor can read them back; with every
            ' default the result is "16|0|0|0|0|0|0".
            Return String.Join("|", QuantidadeDigitos, CInt(TipoVerificador), CInt(TipoAcionamento), TempoAcionamento,
                               CInt(TipoLiberacaoEntrada), CInt(TipoLiberacaoSaida), CInt(SentidoGiro))
        End Function

    End Class

#End Region

#Region " Atributos somente para equipamentos Online "

    ''' <summary>
    ''' Declared WithEvents because every command's outcome arrives only through the component's
    ''' events, which the Handles methods below receive.
    ''' </summary>
    Private WithEvents m_comunicacao As COMUNIC_IP_RT
    Private m_sessao As Sessao
    ''' <summary>
    ''' Clock number derived from the equipment's Codigo; every component call and every handler's
    ''' numeroRelogio refer to it.
    ''' </summary>
    Private m_codigoEquipamento As Int16
    Private m_configuracoesEquipamento As Configuracoes
    Private m_dadosEquipamento As Equipamentos.stuEQUIPAMENTO

    'Variáveis para tratamento do retorno assíncrono
    Private m_registrosOffline As New List(Of stuDADOSOFFLINE)
    ''' <summary>
    ''' Gate for the RegistroOffline handler; it is true only for the duration of
    ''' RecebeRegistrosOffline, so punches arriving at any other time are dropped.
    ''' </summary>
    Private m_recebendoOffline As Boolean
    Private m_dataUltimoRegistroOffline As Date
    ''' <summary>
    ''' Each command has its own event, created signaled to mean that no wait is pending; the
    ''' handlers act only on an event that is reset, so a completion that arrives with no command
    ''' outstanding is ignored.
    ''' </summary>
    Private m_eventoConexao As New Threading.ManualResetEvent(True)
    Private m_eventoConfiguracoes As New Threading.ManualResetEvent(True)
    Private m_eventoDataHora As New Threading.ManualResetEvent(True)
    Private m_eventoLimparLista As New Threading.ManualResetEvent(True)
    Private m_eventoEnviarLista As New Threading.ManualResetEvent(True)
    ''' <summary>
    ''' Single result flag shared by every command: completion handlers set it true, the Error
    ''' handler sets it false, and callers read it right after AguardarRetornoAsync returns.
    ''' </summary>
    Private m_retornoAsync As Boolean
    ''' <summary>
    ''' Polled by the live-mode loop; Finalizar sets it and then joins the thread.
    ''' </summary>
    Private m_pararOnline As Boolean

    Private m_threadComunicacao As Threading.Thread

    Private m_mensagemLiberado As String
    Private m_mensagemNegado As String

    ''' <summary>
    ''' Written both by the live-mode loop and by the EstadoComunicacao handler, so the loop
    ''' reconnects whenever the component reports that communication dropped.
    ''' </summary>
    Private m_conectado As Boolean
    ''' <summary>
    ''' Filled by EnviarPessoas and read later by ConsistirTabelaPessoas and EnviarListaDePessoas,
    ''' so those two depend on it having been loaded first.
    ''' </summary>
    Private m_tabelaPessoas As DataTable

    Public Property EquipamentoId As Integer Implements IEquipamentoOnline.EquipamentoId

    Public Sub New(sessao As Sessao)

        m_sessao = sessao
        m_comunicacao = New COMUNIC_IP_RT
        ' Both display banners are built once, translated, upper-cased and centred to the
        ' 16-character display width, so ResponderOnline can recognise them at the start of a
        ' reply message.
        m_mensagemNegado = CentralizaTexto(m_sessao.TraduzPalavra("ACESSO", False, False).ToUpper & "  " & m_sessao.TraduzPalavra("NEGADO", False, False).ToUpper, QUANTIDADE_MAXIMA_DIGITOS)
        m_mensagemLiberado = CentralizaTexto("** " & m_sessao.TraduzPalavra("LIBERADO", False, False).ToUpper & " **", QUANTIDADE_MAXIMA_DIGITOS)

    End Sub

    Public Sub IniciarOnline(equipamento As Equipamentos.stuEQUIPAMENTO) Implements IEquipamentoOnline.IniciarOnline

        ' The thread owns the component while live mode runs: it connects once, then loops until
        ' m_pararOnline is set, and its Finally always disconnects.
        m_threadComunicacao = New Threading.Thread(Sub()

                                                       Try

                                                           m_pararOnline = False
                                                           InformarEquipamento(equipamento)
                                                           m_conectado = Conectar()

                                                           RaiseEvent EstadoComunicacaoOnline(m_dadosEquipamento, m_conectado)

                                                           Do While Not m_pararOnline

                                                               ' The ping is checked first; the loop only
                                                               ' reconnects when the address answers but the
                                                               ' connection flag is down, and it closes the
                                                               ' component before connecting again.
                                                               If EstaPingando() Then

                                                                   If Not m_conectado Then

                                                                       Desconectar()
                                                                       m_conectado = Conectar()

                                                                       RaiseEvent EstadoComunicacaoOnline(m_dadosEquipamento, m_conectado)

                                                                   End If

                                                               Else

                                                                   ' When the ping fails, a disconnected state is
                                                                   ' raised on every pass of the loop, not just when
                                                                   ' the state changes.
                                                                   RaiseEvent EstadoComunicacaoOnline(m_dadosEquipamento, False)
                                                                   m_conectado = False

                                                               End If

                                                               ' DoEvents lets queued component events reach the
                                                               ' handlers between passes; each pass then sleeps 10
                                                               ' ms in addition to the time the ping takes.
                                                               Application.DoEvents()
                                                               Threading.Thread.Sleep(TIMEOUT_COLETA_OFFLINE)
                                                           Loop

                                                       Catch ex As Exception
                                                           GravaErro(m_sessao, ex)
                                                       Finally

                                                           Desconectar()

                                                       End Try

                                                   End Sub)

        m_threadComunicacao.Start()

    End Sub

    ''' <summary>
    ''' Sends the host's decision on a badge query back to the clock; it is the only method here
    ''' that answers the queries the ConsultaCracha handler reports.
    ''' </summary>
    Public Sub ResponderOnline(resposta As stuRESPOSTA_ONLINE) Implements IEquipamentoOnline.ResponderOnline

        Dim tipoRegistroResposta As TipoRegistro
        ' Every answer except Negado counts as allowed; for Negado the Select below matches no
        ' case, so tipoRegistroResposta stays at its default value.
        Dim liberado As Boolean = resposta.Liberacao <> TiposRespostaOnline.Negado

        Select Case resposta.Liberacao

            Case TiposRespostaOnline.Entrada
                tipoRegistroResposta = TipoRegistro.Entrada

            Case TiposRespostaOnline.Saida
                tipoRegistroResposta = TipoRegistro.saida

            Case TiposRespostaOnline.AmbosOsLados
                tipoRegistroResposta = TipoRegistro.Ambos

        End Select

        ' A message that starts with one of the prebuilt banners is treated as two 16-character
        ' lines, and the second line (characters 16 to 31) is sent; any other message sends its
        ' first 16 characters. The message must be at least 32 or 16 characters long respectively,
        ' or Substring throws.
        If resposta.Mensagem.StartsWith(m_mensagemNegado) Or resposta.Mensagem.StartsWith(m_mensagemLiberado) Then

            resposta.Mensagem = resposta.Mensagem.Substring(QUANTIDADE_MAXIMA_DIGITOS, QUANTIDADE_MAXIMA_DIGITOS)

        Else

            resposta.Mensagem = resposta.Mensagem.Substring(0, QUANTIDADE_MAXIMA_DIGITOS)

        End If

        m_comunicacao.RespostaConsultaCracha(m_codigoEquipamento, liberado, tipoRegistroResposta, resposta.Mensagem, False, 0, False)

    End Sub

    Public Sub Finalizar() Implements IEquipamentoOnline.Finalizar

        ' Setting the flag only ends the loop at its next check, so Join can wait through up to
        ' three one-second pings plus the final Desconectar.
        m_pararOnline = True
        m_threadComunicacao.Join()

    End Sub

    Public Event GirouBraco As IEquipamentoOnline.GirouBracoEventHandler Implements IEquipamentoOnline.GirouBraco
    Public Event EstadoComunicacaoOnline As IEquipamentoOnline.EstadoComunicacaoOnlineEventHandler Implements IEquipamentoOnline.EstadoComunicacaoOnline
    Public Event RegistroOnline As IEquipamentoOnline.RegistroOnlineEventHandler Implements IEquipamentoOnline.RegistroOnline

    ''' <summary>
    ''' Tries up to three pings with a one-second timeout each and returns true at the first reply;
    ''' an exception from the ping, for example on a bad address, counts as unreachable.
    ''' </summary>
    Private Function EstaPingando() As Boolean

        Try

            For contador = 1 To 3

                If My.Computer.Network.Ping(m_dadosEquipamento.IP, 1000) Then
                    Return True
                End If

            Next

            Return False

        Catch ex As Exception
            Return False
        End Try

    End Function

#End Region

#Region " Métodos IEquipamentoOffline implementados "

    Public Event Mensagem As IEquipamentoOffline.MensagemEventHandler Implements IEquipamentoOffline.Mensagem

    Public Function EnviaConfiguracoes(dadosEquipamento As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE _
                              Implements IEquipamentoOffline.EnviaConfiguracoes

        Try

            ' InformarEquipamento must run first because Conectar reads the parsed settings and
            ' the clock number it stores.
            InformarEquipamento(dadosEquipamento)

            If Not Conectar() Then
                Return CriarRespostaOfflineErro("Falha ao conectar com o equipamento")
            End If

            ' The event is reset before the command is sent so that the completion handler sees a
            ' pending wait; if the order were reversed, a fast completion would be ignored and the
            ' wait would never end.
            m_eventoConfiguracoes.Reset()
            m_comunicacao.Configuracao(m_codigoEquipamento)

            AguardarRetornoAsync(m_eventoConfiguracoes)

            If Me.m_retornoAsync Then
                Return CriarRespostaOfflineOK()
            Else
                Return CriarRespostaOfflineErro("Falha ao enviar configurações")
            End If

        Catch ex As Exception
            GravaErro(m_sessao, ex)
            Return CriarRespostaOfflineErro("Houve um erro durante a comunicação")
        Finally
            Desconectar()
        End Try

    End Function

    Public Function RecebeConfiguracoes(ByRef dadosEquipamento As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE _
                             Implements IEquipamentoOffline.RecebeConfiguracoes

    End Function

    Public Function EnviaDataHora(ByRef dadosEquipamento As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE _
                             Implements IEquipamentoOffline.EnviaDataHora

        Try

            InformarEquipamento(dadosEquipamento)

            If Not Conectar() Then
                Return CriarRespostaOfflineErro("Falha ao conectar com o equipamento")
            End If

            m_eventoDataHora.Reset()
            ' The same current time is passed for both date-time arguments of the component's
            ' DataHora call.
            m_comunicacao.DataHora(m_codigoEquipamento, Now, Now)

            AguardarRetornoAsync(m_eventoDataHora)

            If Me.m_retornoAsync Then
                Return CriarRespostaOfflineOK()
            Else
                Return CriarRespostaOfflineErro("Falha ao enviar data e hora")
            End If

        Catch ex As Exception
            GravaErro(m_sessao, ex)
            Return CriarRespostaOfflineErro("Houve um erro durante a comunicação")
        Finally
            Desconectar()
        End Try

    End Function

    ''' <summary>
    ''' Loads the people, checks them, clears the clock's list and then sends the new list, stopping
    ''' at the first step that reports an error. Each of the two sends connects and disconnects on
    ''' its own. The equipment record must be stored first because RetornarTabelaPessoas filters by
    ''' its ID.
    ''' </summary>
    Public Function EnviarPessoas(dadosEquipamento As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE

        m_dadosEquipamento = dadosEquipamento
        m_tabelaPessoas = RetornarTabelaPessoas()

        Dim resultado = ConsistirTabelaPessoas()
        If resultado.ErroComunicacao Then
            Return resultado

        Else

            resultado = EnviarListaDePessoasVazia(dadosEquipamento)
            If resultado.ErroComunicacao Then
                Return resultado

            Else

                Return EnviarListaDePessoas(dadosEquipamento)

            End If

        End If

    End Function

    Public Function RecebeRegistrosOffline(dadosEquipamento As Equipamentos.stuEQUIPAMENTO,
                                           Optional naoConectar As Boolean = False) As stuRESPOSTA_OFFLINE _
                                        Implements IEquipamentoOffline.RecebeRegistrosOffline
        Try

            InformarEquipamento(dadosEquipamento)
            ' The gate and the timestamp are set before connecting, because the clock can push
            ' punches as soon as it connects and the handler drops anything that arrives while the
            ' gate is closed.
            m_recebendoOffline = True
            m_dataUltimoRegistroOffline = Now
            ' Preset to true so the loop below runs unless Conectar or a later Error event sets it
            ' to false.
            m_retornoAsync = True

            If Not Conectar() Then
                Return CriarRespostaOfflineErro("Falha ao conectar com o equipamento")
            End If

            ' Each punch received moves m_dataUltimoRegistroOffline forward, so collection
            ' continues until the clock goes quiet; an Error event sets m_retornoAsync to false
            ' and ends the loop early, and the call then returns a failure.
            Do While m_retornoAsync AndAlso (Now - m_dataUltimoRegistroOffline).Seconds <= TIMEOUT_COLETA_OFFLINE
                Threading.Thread.Sleep(TIMEOUT_COLETA_OFFLINE)
                Application.DoEvents()
            Loop

            If Me.m_retornoAsync Then

                ' The count reported is the size of the whole accumulated list, which includes
                ' punches from earlier calls that have not been cleared.
                RaiseEvent Mensagem(m_registrosOffline.Count & " " & m_sessao.TraduzPalavra("registros", False, False).ToLower & " " & m_sessao.TraduzPalavra("recebidos", False, False))
                Return CriarRespostaOfflineOK()

            Else
                Return CriarRespostaOfflineErro("Falha ao receber registros")
            End If

        Catch ex As Exception
            GravaErro(m_sessao, ex)
            Return CriarRespostaOfflineErro("Houve um erro durante a comunicação")
        Finally
            ' The gate is closed in Finally so that punches arriving after any exit, including an
            ' error, are not appended.
            m_recebendoOffline = False
            Desconectar()
        End Try

    End Function

    Public Sub ApagaListaDadosOffline() Implements IEquipamentoOffline.ApagaListaDadosOffline

        m_registrosOffline.Clear()

    End Sub

    Public Function RetornaListaDadosOffline() As List(Of stuDADOSOFFLINE) Implements IEquipamentoOffline.RetornaListaDadosOffline

        Return m_registrosOffline

    End Function

#End Region

#Region " Funções Auxiliares "

    ''' <summary>
    ''' Stops at the first person whose identifier is longer than 16 characters (a 17-digit
    ''' n_identificador fails) and builds a translated message naming the identifier field. When
    ''' every identifier fits, the initial value is returned unchanged.
    ''' </summary>
    Private Function ConsistirTabelaPessoas() As stuRESPOSTA_OFFLINE

        Dim resultado As stuRESPOSTA_OFFLINE = Nothing

        For Each linhaPessoa As DataRow In m_tabelaPessoas.Rows

            If linhaPessoa("n_identificador").ToString.Length > QUANTIDADE_MAXIMA_DIGITOS Then
                Dim errobld As New Text.StringBuilder
                errobld.Append(m_sessao.TraduzPalavra("Não foi possível enviar a lista de pessoas", False, False))
                errobld.Append(", ")
                errobld.Append(m_sessao.TraduzPalavra("pois algumas pessoas possuem", False, False))
                errobld.Append(" ")
                errobld.Append(m_sessao.RetornaNomeCampo("CONFIG_Nome_Pessoas_NIdentificador", "Nº Provisório"))
                errobld.Append(" ")
                errobld.Append(m_sessao.TraduzPalavra("com mais dígitos que o permitido pelo equipamento", False, False))

                resultado.ErroComunicacao = True
                resultado.MensagemErro = errobld.ToString
                Exit For
            End If

        Next

        Return resultado

    End Function

    ''' <summary>
    ''' Returns the active people, plus those dismissed people who are to keep access to this
    ''' equipment. Clone copies only the column layout, so rows are imported one by one.
    ''' </summary>
    Private Function RetornarTabelaPessoas() As DataTable

        Dim sql As New Text.StringBuilder

        sql.Append("SELECT id, n_identificador, estado, horario_id ")
        sql.Append("FROM pessoas ")
        sql.Append("WHERE n_identificador IS NOT NULL")
        sql.Append(" AND (estado = ")
        sql.Append(TipoEstadoPessoa.Ativo)
        sql.Append(" OR estado = ")
        sql.Append(TipoEstadoPessoa.Desligado)
        sql.Append(")")

        Dim consultas As Consultas = New Consultas(m_sessao)

        Dim tabelaDePessoas = consultas.RetornaTabela(sql.ToString, 0, False)

        Dim tabelaResultado = tabelaDePessoas.Clone

        For Each pessoa As DataRow In tabelaDePessoas.Rows

            Select Case CType(pessoa("estado"), TipoEstadoPessoa)

                Case TipoEstadoPessoa.Ativo
                    tabelaResultado.ImportRow(pessoa)

                Case TipoEstadoPessoa.Desligado

                    ' A dismissed person whose horario_id is not 1 is imported without a level
                    ' check; only horario_id 1 triggers the lookup below.
                    If CType(pessoa("horario_id"), Integer) = 1 Then

                        ' m_dadosEquipamento is the equipment the list is being
                        ' sent to.
                        Dim tabNiveisEquips = consultas.RetornaTabela("select nivel_id from niveis_itens where equipamento_id = " & m_dadosEquipamento.ID, 0, False)

                        ' Continue For leaves through the Finally, so the level table is disposed
                        ' whether the person is skipped or imported. The levels query runs again
                        ' for every dismissed person it applies to.
                        Try

                            'Verifica se a pessoa tem acesso ao equipamento
                            Dim nivelid = RetornaNivelIDPorPessoaEquipamento(CInt(pessoa("id")), m_dadosEquipamento.ID, m_sessao)
                            tabNiveisEquips.DefaultView.RowFilter = "nivel_id = " & nivelid.ToString

                            'Pessoas desligadas que não tem acesso não são adicionadas na lista
                            If tabNiveisEquips.DefaultView.Count = 0 Then
                                Continue For
                            End If

                        Finally

                            If tabNiveisEquips IsNot Nothing Then
                                tabNiveisEquips.Dispose()
                            End If

                        End Try

                    End If

                    tabelaResultado.ImportRow(pessoa)

            End Select

        Next

        Return tabelaResultado

    End Function

    Private Function CriarRespostaOfflineOK() As stuRESPOSTA_OFFLINE

        Dim resposta As New stuRESPOSTA_OFFLINE
        resposta.ErroComunicacao = False
        Return resposta

    End Function

    Private Function CriarRespostaOfflineErro(mensagem As String) As stuRESPOSTA_OFFLINE

        Dim resposta As New stuRESPOSTA_OFFLINE
        resposta.ErroComunicacao = True
        ' The error text is passed through TraduzPalavra, so callers supply the untranslated
        ' phrase.
        resposta.MensagemErro = m_sessao.TraduzPalavra(mensagem, False, False)
        Return resposta

    End Function

    Private Sub InformarEquipamento(dadosEquipamento As Equipamentos.stuEQUIPAMENTO)

        EquipamentoId = dadosEquipamento.ID
        m_codigoEquipamento = CType(dadosEquipamento.Codigo, Int16)
        m_dadosEquipamento = dadosEquipamento
        ' Reparses the equipment's Config text on every call, so changes to the stored record take
        ' effect at the next connection.
        m_configuracoesEquipamento = New Configuracoes(dadosEquipamento.Config)

    End Sub

    ''' <summary>
    ''' Rebuilds the component from scratch: it initialises the component with the badge length and
    ''' check-digit type, registers the single clock with its IP, timeout and turnstile settings,
    ''' then asks it to connect. Success is only what the Conectado or Error handler leaves in
    ''' m_retornoAsync.
    ''' </summary>
    Private Function Conectar() As Boolean

        m_comunicacao.InicializarComponente(m_configuracoesEquipamento.QuantidadeDigitos, CType(m_configuracoesEquipamento.TipoVerificador, TipoVerificador))
        m_comunicacao.AdicionaRelogio(m_codigoEquipamento, m_dadosEquipamento.IP, TIMEOUT_COMUNICACAO,
                                                            CType(m_configuracoesEquipamento.TipoAcionamento, TipoAcionamento),
                                                            m_configuracoesEquipamento.TempoAcionamento,
                                                            CType(m_configuracoesEquipamento.TipoLiberacaoEntrada, COMUNIC_IP_RealTime.Liberacao),
                                                            CType(m_configuracoesEquipamento.TipoLiberacaoSaida, COMUNIC_IP_RealTime.Liberacao),
                                                            CType(m_configuracoesEquipamento.SentidoGiro, COMUNIC_IP_RealTime.SentidoGiro),
                                                            TipoAck.Ack1, False)

        m_eventoConexao.Reset()
        m_comunicacao.ConectarRelogio(m_codigoEquipamento)
        AguardarRetornoAsync(m_eventoConexao)

        Return m_retornoAsync

    End Function

    Private Sub Desconectar()

        ' Disconnects, removes every registered clock and finalises the component, so the next
        ' Conectar must start again from InicializarComponente.
        m_comunicacao.DesconectarRelogios()
        m_comunicacao.ApagaRelogios()
        m_comunicacao.FinalizarComponente()

    End Sub

    Private Sub AguardarRetornoAsync(evento As Threading.ManualResetEvent)

        ' The caller resets the event before issuing the command, which marks a wait as
        ' pending; the completion handlers report only while their event is reset.
        ' Waits in 10 ms slices with no overall limit, calling DoEvents between slices so the
        ' component's events can reach the handlers. It returns only once a completion handler
        ' or the Error handler sets the event.
        Do While Not evento.WaitOne(TIMEOUT_COLETA_OFFLINE)
            Application.DoEvents()
        Loop

    End Sub

    Private Function EnviarListaDePessoasVazia(dadosEquipamento As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE

        Try
            InformarEquipamento(dadosEquipamento)

            If Not Conectar() Then
                Return CriarRespostaOfflineErro("Falha ao conectar com o equipamento")
            End If

            m_eventoLimparLista.Reset()
            ' Wipes the clock's list before the new one is loaded; EnviarPessoas sends the new
            ' list only after this step succeeds.
            m_comunicacao.AnulaLista(m_codigoEquipamento)
            AguardarRetornoAsync(m_eventoLimparLista)
            If Me.m_retornoAsync = False Then
                Return CriarRespostaOfflineErro("Falha ao enviar lista de acesso")
            End If

        Catch ex As Exception
            GravaErro(m_sessao, ex)
            Return CriarRespostaOfflineErro("Houve um erro durante a comunicação")
        Finally
            Desconectar()
        End Try

        Return CriarRespostaOfflineOK()

    End Function

    Private Function EnviarListaDePessoas(dadosEquipamento As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE

        Try
            InformarEquipamento(dadosEquipamento)

            If Not Conectar() Then
                Return CriarRespostaOfflineErro("Falha ao conectar com o equipamento")
            End If

            ' The list is assembled inside the component: each badge is added with
            ' verificadorAcesso 0, the badges are grouped under the name "lista", and
            ' EnviarListaNova sends the list with that same name.
            m_comunicacao.InicializaLista()

            For Each linhaPessoa As DataRow In m_tabelaPessoas.Rows
                Dim verificadorAcesso As Integer = 0
                m_comunicacao.AdicionaCrachas(linhaPessoa.Item("n_identificador").ToString, verificadorAcesso)
            Next

            m_comunicacao.AdicionaCrachasLista("lista")
            m_eventoEnviarLista.Reset()
            m_comunicacao.EnviarListaNova(m_codigoEquipamento, "lista")
            AguardarRetornoAsync(m_eventoEnviarLista)

            If Me.m_retornoAsync Then

                ' Reports the number of rows in the loaded table, not a count returned by the
                ' clock.
                RaiseEvent Mensagem("..." & m_tabelaPessoas.Rows.Count & " " & m_sessao.TraduzPalavra("pessoas enviadas", False, False).ToLower & ".")
                Return CriarRespostaOfflineOK()

            Else
                Return CriarRespostaOfflineErro("Falha ao enviar lista de acesso")
            End If

        Catch ex As Exception
            GravaErro(m_sessao, ex)
            Return CriarRespostaOfflineErro("Houve um erro durante a comunicação")
        Finally
            Desconectar()
        End Try

    End Function

#End Region

#Region " Funções ligadas ao componente VB "

    ''' <summary>
    ''' Only acts when Conectar has a wait pending on m_eventoConexao; it records success before
    ''' releasing the wait so that Conectar reads true.
    ''' </summary>
    Private Sub m_comunicacao_Conectado(numeroRelogio As Short) Handles m_comunicacao.Conectado

        If Not m_eventoConexao.WaitOne(0) Then

            Me.m_retornoAsync = True
            m_eventoConexao.Set()

        End If

    End Sub

    Private Sub m_comunicacao_ConcluidaConfiguracao(numeroRelogio As Short) _
        Handles m_comunicacao.ConcluidaConfiguracao

        If Not m_eventoConfiguracoes.WaitOne(0) Then

            Me.m_retornoAsync = True
            m_eventoConfiguracoes.Set()

        End If

    End Sub

    Private Sub m_comunicacao_ConcluidoDataHora(numeroRelogio As Short) _
        Handles m_comunicacao.ConcluidoDataHora

        If Not m_eventoDataHora.WaitOne(0) Then

            Me.m_retornoAsync = True
            m_eventoDataHora.Set()

        End If

    End Sub

    Private Sub m_comunicacao_ConcluidoAnulaLista(numeroRelogio As Short) _
        Handles m_comunicacao.ConcluidoAnulaLista

        If Not m_eventoLimparLista.WaitOne(0) Then

            Me.m_retornoAsync = True
            m_eventoLimparLista.Set()

        End If

    End Sub

    Private Sub m_comunicacao_ConcluidaCargaLista(numeroRelogio As Short) _
        Handles m_comunicacao.ConcluidaCargaLista

        If Not m_eventoEnviarLista.WaitOne(0) Then

            Me.m_retornoAsync = True
            m_eventoEnviarLista.Set()

        End If

    End Sub

    ''' <summary>
    ''' Progress events are passed on to the host as translated text; for example, 200 sent out of
    ''' 1500 gives "Enviando 200 de 1500 pessoas".
    ''' </summary>
    Private Sub m_comunicacao_CarregandoLista(numeroRelogio As Short, totalEnviado As Integer, totalGeral As Integer) _
        Handles m_comunicacao.CarregandoLista

        RaiseEvent Mensagem(m_sessao.TraduzPalavra("Enviando", False, False) & " " & CStr(totalEnviado) & " " &
                            m_sessao.TraduzPalavra("de", False, False) & " " & CStr(totalGeral) & " " &
                            m_sessao.TraduzPalavra("pessoas", False, False))

    End Sub

    ''' <summary>
    ''' Marks the result as failed and releases every pending wait, whichever command caused the
    ''' error, so that no AguardarRetornoAsync loop is left waiting. Events that are already set are
    ''' left alone.
    ''' </summary>
    Private Sub m_comunicacao_Error(numeroRelogio As Short, descricao As String, numeroErro As Integer,
                                    comandoProcessando As TipoComando, comandoEnviado As TipoComando) _
                                 Handles m_comunicacao.Error

        Me.m_retornoAsync = False

        If Not m_eventoConexao.WaitOne(0) Then
            m_eventoConexao.Set()
        End If

        If Not m_eventoConfiguracoes.WaitOne(0) Then
            m_eventoConfiguracoes.Set()
        End If

        If Not m_eventoDataHora.WaitOne(0) Then
            m_eventoDataHora.Set()
        End If

        If Not m_eventoLimparLista.WaitOne(0) Then
            m_eventoLimparLista.Set()
        End If

        If Not m_eventoEnviarLista.WaitOne(0) Then
            m_eventoEnviarLista.Set()
        End If

    End Sub

#End Region

#Region " Funções apenas de equipamentos online "

    ''' <summary>
    ''' A badge presented in live mode is passed to the host with leading zeros removed and the
    ''' current time; the clock's own reply is sent later through ResponderOnline.
    ''' </summary>
    Private Sub m_comunicacao_ConsultaCracha(numeroRelogio As Short, numeroCracha As String,
                                             tipoDoRegistro As TipoRegistro, funcao As Byte, token As String) _
                                Handles m_comunicacao.ConsultaCracha

        Dim registro = New DadosRegistroOnline
        With registro
            .Matricula = TiraZerosEsquerda(numeroCracha)
            .DataHora = Now
            .EhSaida = tipoDoRegistro = COMUNIC_IP_RealTime.TipoRegistro.saida
            .Periferico = TiposPerifericos.NaoInformado
            .EhMaster = False
        End With
        RaiseEvent RegistroOnline(m_dadosEquipamento, registro)

    End Sub

    Private Sub m_comunicacao_ConcluidoAcesso(numeroRelogio As Short, numeroCracha As String,
                                              tipoDoRegistro As TipoRegistro, tipoAcesso As TipoAcesso, funcao As Byte, veiculo As Integer, km As Integer) _
                             Handles m_comunicacao.ConcluidoAcesso

        ' Reports that the arm actually turned, separately from the query, with only the badge and
        ' its direction.
        Dim registroGirou = New DadosRegistroGiro
        With registroGirou
            .Matricula = TiraZerosEsquerda(numeroCracha)
            .EhSaida = tipoDoRegistro = COMUNIC_IP_RealTime.TipoRegistro.saida
        End With
        RaiseEvent GirouBraco(m_dadosEquipamento, registroGirou)

    End Sub

    ''' <summary>
    ''' Punches the clock sends after connecting are kept only while RecebeRegistrosOffline
    ''' collects, and each one restarts its collection window.
    ''' </summary>
    Private Sub m_comunicacao_RegistroOffline(numeroRelogio As Short, numeroCracha As String, tipoDoRegistro As TipoRegistro, funcao As Byte, dataHora As Date) _
        Handles m_comunicacao.RegistroOffline

        If Not m_recebendoOffline Then Exit Sub
        ' The punch time is split into a date-only value and a 24-hour text, for example 14:05:09,
        ' and each record is stored as already confirmed.
        m_registrosOffline.Add(New stuDADOSOFFLINE With {.Matricula = TiraZerosEsquerda(numeroCracha), .Data = dataHora.Date, .Hora = dataHora.ToString("HH:mm:ss"),
                               .EquipamentoID = m_dadosEquipamento.ID, .EquipamentoCodigo = m_dadosEquipamento.Codigo, .Funcao = funcao, .Confirmado = True,
                               .TipoRegistro = If(tipoDoRegistro = COMUNIC_IP_RealTime.TipoRegistro.saida, TiposRegistroAcesso.Saida, TiposRegistroAcesso.Entrada)})
        m_dataUltimoRegistroOffline = Now

    End Sub

    Private Sub m_comunicacao_EstadoComunicacao(numeroRelogio As Short, comunicando As Boolean) _
      Handles m_comunicacao.EstadoComunicacao

        ' Keeps the live-mode loop in step with the component, so a drop reported here makes the
        ' next pass with a successful ping reconnect.
        m_conectado = comunicando

    End Sub

#End Region

End Class
