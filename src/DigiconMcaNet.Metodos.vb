Imports System.Text
Imports System.Threading
Imports DigiconFrameworkServer.Control
Imports DigiconFrameworkServer.Objects.CommandObjects
Imports DigiconFrameworkServer.Objects.MessageObjects
Imports DigiconFrameworkServer.Objects.MessageObjects.AsyncObjects
Imports DigiconFrameworkServer.Objects.MessageObjects.DFSListObject
Imports DigiconFrameworkServer.Objects.MessageObjects.EventObjects
Imports DigiconFrameworkServer.Objects.MessageObjects.RequestObjects
Imports DigiconFrameworkServer.Objects.MessageObjects.ResponseObjects

''' <summary>
''' The exchange with the server library: every incoming message goes through ServerCallback, and a
''' command waits for its reply through a pendency (CriarPendencia, AguardarRespostaComunicacao). A
''' reply that reports success removes the pendency; one that reports a failure leaves it in place
''' and only marks it answered, so the caller reads the failure with TemPendencia.
''' </summary>
Partial Public Class DigiconMcaNet

    ''' <summary>
    ''' Separates the fields of the settings text (config_ext); the fields use ";", ",", "|" and "/".
    ''' </summary>
    Private Const SEPARADOR_CONFIG As Char = "\"c

    ''' <summary>
    ''' LoadList.Type of the fingerprint template list.
    ''' </summary>
    Private Const LISTA_BIOMETRIAS As Integer = 4

    ''' <summary>
    ''' Pairs of (device code, pendency) answered since the pendency was last created.
    ''' RegistrarResposta adds to it, CriarPendencia clears its pair, and
    ''' AguardarRespostaComunicacao ends the wait on a match. It is only touched under the lock on
    ''' _pendenciasComunicacaoOffline.
    ''' </summary>
    Private _respondidas As New HashSet(Of Tuple(Of Integer, Pendencia))
    ''' <summary>
    ''' Last DeviceStatusResp per device code. ServerCallback stores it before filling the status
    ''' table, and RecebeConfiguracoes reads the raw values from here.
    ''' </summary>
    Private _ultimoStatus As New Dictionary(Of Integer, DeviceStatusResp)

#Region "Recebe Configurações"

    ''' <summary>
    ''' Reads what the device reports of its settings (address, time zone, summer time) into the
    ''' equipment's settings text.
    ''' </summary>
    Public Function RecebeConfiguracoes(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE Implements IEquipamentoOffline.RecebeConfiguracoes
        ' When the check already reports ErroComunicacao, that result goes back unchanged and
        ' nothing is sent.
        Dim retorno = VerificarSeDllExiste()
        If retorno.ErroComunicacao Then Return retorno

        ' Only a Nothing result counts as failure here.
        If ReceberStatusEquipamento(DadosEquip) Is Nothing Then
            retorno.ErroComunicacao = True
            retorno.MensagemErro = _sessao.TraduzPalavra("Não foi possível conectar com o equipamento")
            Return retorno
        End If

        ' The lookup throws KeyNotFoundException if no DeviceStatusResp for this code has reached
        ' ServerCallback yet.
        Dim status = _ultimoStatus(CInt(DadosEquip.Codigo))
        Dim config = RetornarConfig(DadosEquip)
        config.EnderecoIp = String.Join(".", status.DeviceIP)
        config.FusoHorario = status.Gmt
        ' Summer-time fields are day counts from 1 Jan 1970, so 100 gives 11 Apr 1970. A count of
        ' 1461 becomes Date.MinValue, matching the empty value the status table shows for it.
        config.VeraoInicio = If(status.InitSummerTime = 1461, Date.MinValue, #1/1/1970#.AddDays(status.InitSummerTime))
        config.VeraoFim = If(status.EndSummerTime = 1461, Date.MinValue, #1/1/1970#.AddDays(status.EndSummerTime))
        ' The whole text is rewritten, so fields not set above keep what RetornarConfig parsed,
        ' and an equipment with empty Config gets the defaults of a new DadosConfiguracoes.
        DadosEquip.Config = RetornarStringConfig(config)

        Return retorno
    End Function

#End Region

#Region "Configurações"

    ''' <summary>
    ''' Starts from the equipment's type and turnstile flag, then lets the stored settings text fill
    ''' the rest.
    ''' </summary>
    Private Function RetornarConfig(dadosEquip As Equipamentos.stuEQUIPAMENTO) As DadosConfiguracoes
        Dim configuracoes As New DadosConfiguracoes

        ' Any type other than Mca is treated as McaNet.
        configuracoes.TipoDoEquipamento = If(dadosEquip.Tipo = Equipamentos.TipoEquipamento.Mca, DadosConfiguracoes.TipoEquipamento.Mca, DadosConfiguracoes.TipoEquipamento.McaNet)
        configuracoes.EhCatraca = dadosEquip.Catraca

        ' With no settings text, every other field keeps its default value.
        If String.IsNullOrEmpty(dadosEquip.Config) Then Return configuracoes

        ' The current layout has a field per reader from 19 to 40; the older one at most 26 fields.
        Dim strs = dadosEquip.Config.Split(SEPARADOR_CONFIG)
        ' Exactly 41 fields is enough to pick the current parser. Fewer fields fall back to the
        ' older layout.
        If strs.Length >= 41 Then
            PreencherConfiguracoes(configuracoes, strs)
        Else
            PreencherConfiguracoesCompatibilidade(configuracoes, strs)
        End If

        Return configuracoes
    End Function

    ''' <summary>
    ''' The current layout, field by field as PreencherConfiguracoes reads it.
    ''' </summary>
    Private Function RetornarStringConfig(c As DadosConfiguracoes) As String
        ' The first 19 fields, at indexes 0 to 18. The two lists are joined with ";", which is why
        ' the outer separator is "\".
        Dim campos As New List(Of String) From {c.NumeroEquipamento, c.PortaServidor, c.EnderecoIp, c.MascaraSubRede, c.GateWay,
            c.IpServidor, c.UsaDhcp, c.MsgDisplay, c.FusoHorario, c.VeraoInicio, c.VeraoFim,
            String.Join(";", c.AcionamentosPadraoNormalmenteFechado), String.Join(";", c.EntradasDigitais),
            c.FuncaoDigitacaoTeclado, c.FuncaoCadastroBiometria, CInt(c.BarrasTipoCriptografia), c.BarrasChaveCriptografia,
            c.BarrasSubTipoCriptografia, CInt(c.RfidTipo)}

        ' One field per reader, in Leitoras order, as each reader's ToString writes it.
        ' PreencherConfiguracoes must parse that same text back.
        campos.AddRange(c.Leitoras.Select(Function(leitora) leitora.ToString()))
        ' Enums are cast to Integer so they are stored as numbers, not names.
        campos.AddRange({c.EquipamentoNaoUsaDisplay, c.NivelConferenciaBiometrica, CInt(c.QuantidadeMaximaDeBiometrias), CInt(c.TipoListaAcesso),
                         CInt(c.TipoRfidComplemento), c.CadastrarBiometriasOnline, c.CadastrarBiometriasExigeCartaoMestre, c.UltimaConexao})
        ' The number of message fields follows MensagensPadroes, so VerificacaoBiometrica is
        ' always the last field rather than at a fixed index.
        campos.AddRange(c.MensagensPadroes.Select(Function(mensagem) mensagem.ToString()))
        campos.Add(CInt(c.VerificacaoBiometrica))

        Return String.Join(SEPARADOR_CONFIG, campos)
    End Function

    ''' <summary>
    ''' The library refuses an address that is not an IP, naming the field.
    ''' </summary>
    Private Function RetornarMensagemErro(ex As ArgumentException) As String
        ' ParamName is the argument the library rejected. Any other name, including Nothing, falls
        ' to Case Else, which appends the exception text.
        Select Case ex.ParamName
            Case "NewDeviceIP"
                Return _sessao.TraduzPalavra("Endereço IP inválido")
            Case "NewNetMask"
                Return _sessao.TraduzPalavra("Máscara de sub-rede inválida")
            Case "NewNetGw"
                Return _sessao.TraduzPalavra("Gateway inválido")
            Case "ServerIP"
                Return _sessao.TraduzPalavra("IP do servidor inválido")
            Case Else
                Return _sessao.TraduzPalavra("Configuração inválida") & ": " & ex.Message
        End Select
    End Function

    ''' <summary>
    ''' "" when the device reports its firmware version, else the text to show.
    ''' </summary>
    Private Function VerificarVersaoFirmware(codigoEquipamento As Integer) As String
        ' The table is rebuilt empty before the request, so rows from an earlier status are not
        ' mixed in. The DeviceStatusResp handler fills it.
        MontarTabelaStatus(codigoEquipamento, TipoStatusReceber.StatusEquipamento)
        ' Created before sending, so a reply that arrives before the wait starts still removes it,
        ' and the wait then returns True at once.
        CriarPendencia(codigoEquipamento, Pendencia.ReceberStatus)

        ' If the send fails, OrElse skips the wait. On either failure the pendency is removed so
        ' it does not linger for TemPendencia(codigo).
        If ReceberStatusEquipamento(codigoEquipamento) <> RetornoComando.Ok OrElse
           Not AguardarRespostaComunicacao(codigoEquipamento, Pendencia.ReceberStatus, TIME_OUT_RECEBER_STATUS) Then
            RemoverPendencia(codigoEquipamento, Pendencia.ReceberStatus)
            Return _sessao.TraduzPalavra("Não foi possível verificar a versão do firmware do equipamento")
        End If

        ' On success the status handler has already removed the pendency after adding all its
        ' rows.
        Return ""
    End Function

#End Region

#Region "Equipamentos e pendências"

    ''' <summary>
    ''' Registers the device for offline work and resets its cancel flag.
    ''' </summary>
    Private Sub AdicionarEquipamentoOffline(dadosEquip As Equipamentos.stuEQUIPAMENTO)
        Dim codigoEquipamento As Integer = dadosEquip.Codigo

        _listaEquipamentosOffline(codigoEquipamento) = dadosEquip
        _cancelou(codigoEquipamento) = False
        ' Key 0 stands for the all-devices collection. It is initialised only once, so adding
        ' another device does not reset its cancel flag.
        If Not _cancelou.ContainsKey(0) Then _cancelou(0) = False

        ' Locked because the callback thread reads and changes these lists too.
        SyncLock _pendenciasComunicacaoOffline
            If Not _pendenciasComunicacaoOffline.ContainsKey(codigoEquipamento) Then
                _pendenciasComunicacaoOffline(codigoEquipamento) = New List(Of Pendencia)
            End If
        End SyncLock
    End Sub

    Private Sub RemoverEquipamentoOffline(codigoEquipamento As Integer)
        _listaEquipamentosOffline.Remove(codigoEquipamento)
    End Sub

    Private Sub RemoverEquipamentoOnline(codigoEquipamento As Integer)
        _listaEquipamentosOnline.Remove(codigoEquipamento)
    End Sub

    Private Sub RemoverEquipamentoListaTempoAcesso(codigoEquipamento As Integer)
        _tempoLiberacaoAcesso.Remove(codigoEquipamento)
    End Sub

    ''' <summary>
    ''' A pendency already waited for is not added twice; creating it clears its answer.
    ''' </summary>
    Private Sub CriarPendencia(codigoEquipamento As Integer, pendencia As Pendencia)
        ' This one lock guards both the dictionary and _respondidas.
        SyncLock _pendenciasComunicacaoOffline
            If Not _pendenciasComunicacaoOffline.ContainsKey(codigoEquipamento) Then
                _pendenciasComunicacaoOffline(codigoEquipamento) = New List(Of Pendencia)
            End If
            ' Not added twice, so a single RemoverPendencia clears it.
            If Not _pendenciasComunicacaoOffline(codigoEquipamento).Contains(pendencia) Then
                _pendenciasComunicacaoOffline(codigoEquipamento).Add(pendencia)
            End If
            ' Drops the answer of an earlier command of the same kind. Otherwise the next wait
            ' would end at once on that old reply.
            _respondidas.Remove(Tuple.Create(codigoEquipamento, pendencia))
        End SyncLock
    End Sub

    Private Sub RemoverPendencia(codigoEquipamento As Integer, pendencia As Pendencia)
        ' An unknown device code is ignored.
        SyncLock _pendenciasComunicacaoOffline
            If _pendenciasComunicacaoOffline.ContainsKey(codigoEquipamento) Then
                _pendenciasComunicacaoOffline(codigoEquipamento).Remove(pendencia)
            End If
        End SyncLock
    End Sub

    Private Function TemPendencia(codigoEquipamento As Integer, pendencia As Pendencia) As Boolean
        SyncLock _pendenciasComunicacaoOffline
            Return _pendenciasComunicacaoOffline.ContainsKey(codigoEquipamento) AndAlso
                   _pendenciasComunicacaoOffline(codigoEquipamento).Contains(pendencia)
        End SyncLock
    End Function

    ''' <summary>
    ''' True when any pendency of any kind is open for this device.
    ''' </summary>
    Private Function TemPendencia(codigoEquipamento As Integer) As Boolean
        SyncLock _pendenciasComunicacaoOffline
            Return _pendenciasComunicacaoOffline.ContainsKey(codigoEquipamento) AndAlso
                   _pendenciasComunicacaoOffline(codigoEquipamento).Count > 0
        End SyncLock
    End Function

    ''' <summary>
    ''' A reply to the pendency: success removes it, failure leaves it; both end the wait.
    ''' </summary>
    Private Sub RegistrarResposta(codigoEquipamento As Integer, pendencia As Pendencia, sucesso As Boolean)
        ' RemoverPendencia takes the same lock again on the same thread, which Monitor allows.
        ' Holding it across both steps means the waiter sees the removal and the answer mark
        ' together.
        SyncLock _pendenciasComunicacaoOffline
            If sucesso Then RemoverPendencia(codigoEquipamento, pendencia)
            ' Tuple compares by value, so a pair built later with the same code and pendency
            ' matches. Adding a pair that is already present does nothing.
            _respondidas.Add(Tuple.Create(codigoEquipamento, pendencia))
        End SyncLock
    End Sub

    ''' <summary>
    ''' True once the pendency is answered; False when the time (ms) runs out or the device's
    ''' communication is cancelled (then _cancelou is set).
    ''' </summary>
    Private Function AguardarRespostaComunicacao(codigoEquipamento As Integer, pendencia As Pendencia, tempoLimite As Integer) As Boolean
        ' Polls every 100 ms. With tempoLimite 1000 there are ten sleeps and 11 checks before
        ' False is returned. A limit of 0 or less checks once.
        Do
            ' Cancel is tested before the answer, so it wins over a reply arriving at the same
            ' moment. The Cancelar pendency is consumed so the next wait is not cancelled too.
            If TemPendencia(codigoEquipamento, Pendencia.Cancelar) Then
                RemoverPendencia(codigoEquipamento, Pendencia.Cancelar)
                _cancelou(codigoEquipamento) = True
                Return False
            End If

            SyncLock _pendenciasComunicacaoOffline
                ' True when success removed the pendency or a failure marked it answered; callers
                ' tell these apart with TemPendencia. True at once if the pendency was never
                ' created.
                If Not TemPendencia(codigoEquipamento, pendencia) OrElse _respondidas.Contains(Tuple.Create(codigoEquipamento, pendencia)) Then Return True
            End SyncLock

            If tempoLimite <= 0 Then Return False
            tempoLimite -= 100
            Thread.Sleep(100)
        Loop
    End Function

#End Region

#Region "Comandos"

    ''' <summary>
    ''' Stamps the target device on the message itself. Any exception, or no server object, is
    ''' logged where thrown and becomes Falha.
    ''' </summary>
    Private Function EnviarComando(codigoEquipamento As Integer, comando As Message) As RetornoComando
        Try
            comando.DeviceID = codigoEquipamento
            If _digiconServer IsNot Nothing AndAlso _digiconServer.Execute(comando) = ExecuteResult.Success Then Return RetornoComando.Ok
        Catch ex As Exception
            GravaErro(_sessao, ex)
        End Try
        Return RetornoComando.Falha
    End Function

    Private Function ReceberStatusEquipamento(codigoEquipamento As Integer) As RetornoComando
        Return EnviarComando(codigoEquipamento, New DeviceStatus)
    End Function

    ''' <summary>
    ''' Sends the command only; the status commands are waited for by the caller.
    ''' </summary>
    Private Function EnviarExecucaoComandoEquipamento(codigoEquipamento As Integer, comando As TipoComando) As Boolean
        ' A command not in the Select leaves mensagem as Nothing, and EnviarComando then logs the
        ' resulting exception and returns Falha.
        Dim mensagem As Message = Nothing

        Select Case comando
            Case TipoComando.Bloquear
                mensagem = New BlockDevice
            Case TipoComando.Desbloquear
                mensagem = New UnblockDevice
            Case TipoComando.AtivarEmergencia
                mensagem = New EnableEmergency
            Case TipoComando.DesativarEmergencia
                mensagem = New DisableEmergency
            Case TipoComando.StatusEntradaDigitais
                mensagem = New DigitalInStatus
            Case TipoComando.StatusSaidasDigitais
                mensagem = New DigitalOutStatus
        End Select

        Return EnviarComando(codigoEquipamento, mensagem) = RetornoComando.Ok
    End Function

    ''' <summary>
    ''' Asks the record count of every list, one at a time, into the StatusLista table.
    ''' </summary>
    Private Function EnviarComandoRecebeStatusLista(codigoEquipamento As Integer) As Boolean
        ' Enum.GetValues yields the list types in ascending numeric order. Each one is waited for
        ' before the next, because the reply handler labels its row with the one type in
        ' _statusListaRecebendo.
        For Each tipo As TipoLista In [Enum].GetValues(GetType(TipoLista))
            If tipo = TipoLista.Todas Then Continue For

            ' Must be set before the send, since the ListStatusResp handler reads it to name the
            ' row.
            _statusListaRecebendo(codigoEquipamento) = tipo
            CriarPendencia(codigoEquipamento, Pendencia.ReceberStatusLista)

            ' The first failure stops the loop. Rows already added for earlier lists stay in the
            ' table.
            If EnviarComando(codigoEquipamento, New ListStatus With {.ListType = tipo}) <> RetornoComando.Ok OrElse
               Not AguardarRespostaComunicacao(codigoEquipamento, Pendencia.ReceberStatusLista, TIME_OUT_RECEBER_STATUS_LISTA) Then
                RemoverPendencia(codigoEquipamento, Pendencia.ReceberStatusLista)
                Return False
            End If
        Next

        Return True
    End Function

    Private Function ApagarListaDoEquipamento(codigoEquipamento As Integer, tipo As TipoLista) As Boolean
        CriarPendencia(codigoEquipamento, Pendencia.ApagandoLista)

        ' True only when the command was sent, the wait was not cancelled or timed out, and the
        ' reply reported success (a failure leaves the pendency set).
        Dim apagou = EnviarComando(codigoEquipamento, New DeleteList With {.ListType = tipo}) = RetornoComando.Ok AndAlso
                     AguardarRespostaComunicacao(codigoEquipamento, Pendencia.ApagandoLista, TIME_OUT_APAGAR_LISTA) AndAlso
                     Not TemPendencia(codigoEquipamento, Pendencia.ApagandoLista)

        ' Removed on every path so a failed delete does not leave the pendency behind.
        RemoverPendencia(codigoEquipamento, Pendencia.ApagandoLista)
        Return apagou
    End Function

    Private Function AtualizarFirmwareNoEquipamento(codigoEquipamento As Integer, caminho As String) As Boolean
        ' The file is read before EnviarComando is entered, so a read error reaches the caller
        ' instead of becoming Falha. Only the send result is returned; no reply is waited for.
        Return EnviarComando(codigoEquipamento, New UpdateFirmware With {.Firmware = IO.File.ReadAllBytes(caminho)}) = RetornoComando.Ok
    End Function

    Private Function RetornarDataTableFeriados() As DataTable
        Return New Consultas(_sessao).RetornaTabela("select data, descricao from feriados order by data")
    End Function

    Private Function EnviarListaFeriadoParaEquipamento(codigoEquipamento As Integer, feriados As DataTable) As Boolean
        Dim lista As New HolidayList With {.DeviceID = codigoEquipamento}
        ' CDate throws if a row's date is DBNull.
        lista.Dates = feriados.Rows.Cast(Of DataRow).Select(Function(linha) CDate(linha("data"))).ToArray()

        ' Returns on the send result alone, without creating or waiting on a pendency.
        Return EnviarComando(codigoEquipamento, New LoadList With {.Type = TipoLista.ListaFeriados, .List = lista, .OperationType = TipoOperacaoLista.SobreporTudo}) = RetornoComando.Ok
    End Function

    ''' <summary>
    ''' When the counting started by LiberarAcesso runs out, continuous access is cancelled.
    ''' </summary>
    Private Sub RotinaContagemBloqueioAcesso(dadosEquip As Equipamentos.stuEQUIPAMENTO)
        Try
            CancelarAcessoContinuo(dadosEquip)
        Catch ex As Exception
            GravaErro(_sessao, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Collects the stored records of every online device (pendency under key 0), then tells which
    ''' devices were online.
    ''' </summary>
    Private Sub ReceberRegistrosOfflineTodosEquipamentosOnline()
        Try
            ' An empty equipment with True asks for all devices. The IDs are read from the online
            ' list at the moment the event is raised.
            If Not RecebeRegistrosOffline(New Equipamentos.stuEQUIPAMENTO, True).ErroComunicacao Then
                RaiseEvent RecebeuRegistrosOffline(_listaEquipamentosOnline.Values.Select(Function(equip) equip.ID).ToList())
            End If
        Catch ex As Exception
            GravaErro(_sessao, ex)
        End Try
    End Sub

#End Region

#Region "Pessoas"

    Private Function RetornarTipoCartao(pessoa As DataRow) As Byte
        ' A DBNull master counts as not master. The person state is checked only when the card is
        ' not a master card.
        If pessoa("master") IsNot DBNull.Value AndAlso CBool(pessoa("master")) Then Return TipoCartao.Mestre
        If CInt(pessoa("estado")) = TipoEstadoPessoa.Livre Then Return TipoCartao.Visitante
        Return TipoCartao.Empregado
    End Function

    ''' <summary>
    ''' One flag per reader: 1 where the reader is on and the person may pass (not blocked or
    ''' dismissed, and a master card or an access level on this equipment).
    ''' </summary>
    Private Function RetornarLeitorasAtivas(codigoEquipamento As Integer, equipamentoId As Integer, pessoaId As Integer,
                                            estadoPessoa As TipoEstadoPessoa, tipoCartao As TipoCartao) As String
        ' Falls back to the offline list. Item throws if the code is in neither list.
        Dim dadosEquip = If(_estaOnline AndAlso _listaEquipamentosOnline.ContainsKey(codigoEquipamento),
                            _listaEquipamentosOnline(codigoEquipamento), _listaEquipamentosOffline(codigoEquipamento))

        ' OrElse skips the access-level lookup for master cards, and AndAlso skips it for blocked
        ' or dismissed people.
        Dim liberado = estadoPessoa <> TipoEstadoPessoa.Bloqueado AndAlso estadoPessoa <> TipoEstadoPessoa.Desligado AndAlso
                       (tipoCartao = TipoCartao.Mestre OrElse RetornaNivelIDPorPessoaEquipamento(pessoaId, equipamentoId, _sessao) > 0)

        ' With three readers where the second is disabled, an allowed person gets "1;0;1" and a
        ' refused one gets "0;0;0".
        Return String.Join(";", RetornarConfig(dadosEquip).Leitoras.Select(
                           Function(leitora) If(liberado AndAlso leitora.Sentido <> LeitoraDigicon.SentidoLeitora.Desativado, "1", "0")))
    End Function

#End Region

#Region "Biometria"

    ''' <summary>
    ''' Adds or removes the listed templates on the device numbered in the settings.
    ''' </summary>
    Private Function EnviarOuExcluiDigitalFuncioanarioEquipamento(config As DadosConfiguracoes, lista As DataTableListaDigitais,
                                                                  operacao As TipoOperacaoLista) As stuRESPOSTA_OFFLINE
        Dim resposta As New stuRESPOSTA_OFFLINE
        ' The device is taken from the settings number, not from an equipment code.
        Dim codigoEquipamento As Integer = config.NumeroEquipamento
        Dim templates As New TemplateList With {.DeviceID = codigoEquipamento}

        ' An empty table gives an upper bound of -1, which makes an empty array.
        ReDim templates.Person(lista.Rows.Count - 1)
        For i = 0 To lista.Rows.Count - 1
            ' The template number is used both as the person ID and as the card number.
            Dim numero = CLng(lista.Rows(i)("template_codigo"))
            ' 123 becomes 7 spaces plus "0000000000000123", the same form
            ' AdicionarEmpregadoNaLista uses, but sent as ASCII bytes. A missing template column
            ' or a null value sends an empty template.
            templates.Person(i) = New TemplateListPerson With {
                .PersonId = Encoding.ASCII.GetBytes(numero.ToString.PadLeft(16, "0"c).PadLeft(23, " "c)),
                .Card = {New TemplateListPersonCard With {.CardID = RetornarBytesCartao(numero), .CardTec = TiposCartoes.ASK, .DeviceID = codigoEquipamento}},
                .Template = If(lista.Columns.Contains("template") AndAlso lista.Rows(i)("template") IsNot DBNull.Value, lista.Rows(i)("template"), New Byte() {})}
        Next

        CriarPendencia(codigoEquipamento, Pendencia.EnviandoOuApagandoBiometria)

        ' Fails when the send fails, the wait ends without an answer, or the pendency survives
        ' because the device reported a failure.
        If EnviarComando(codigoEquipamento, New LoadList With {.Type = LISTA_BIOMETRIAS, .List = templates, .OperationType = operacao}) <> RetornoComando.Ok OrElse
           Not AguardarRespostaComunicacao(codigoEquipamento, Pendencia.EnviandoOuApagandoBiometria, TIME_OUT_ENVIAR_BIOMETRIA) OrElse
           TemPendencia(codigoEquipamento, Pendencia.EnviandoOuApagandoBiometria) Then
            resposta.ErroComunicacao = True
            resposta.MensagemErro = _sessao.TraduzPalavra("Falha ao enviar biometrias")
        End If

        ' Removed on every path, including success, where the reply already removed it.
        RemoverPendencia(codigoEquipamento, Pendencia.EnviandoOuApagandoBiometria)
        Return resposta
    End Function

    Private Function EnviaComandoReceberListaDigitaisEquipamento(codigoEquipamento As Integer) As RetornoComando
        ' The CheckBioResp reply adds its rows to _dadosDigitaisEquipamentos for this device. No
        ' pendency is created here.
        Return EnviarComando(codigoEquipamento, New CheckBio)
    End Function

#End Region

#Region "Status"

    ''' <summary>
    ''' Replaces any earlier table of this type for the device.
    ''' </summary>
    Private Sub MontarTabelaStatus(codigoEquipamento As Integer, tipo As TipoStatusReceber)
        Dim tabela As New DataTable
        tabela.Columns.Add("Informação", GetType(String))
        tabela.Columns.Add("Valor", GetType(String))

        If Not _dadosStatusEquipamentos.ContainsKey(codigoEquipamento) Then
            _dadosStatusEquipamentos(codigoEquipamento) = New Dictionary(Of TipoStatusReceber, DataTable)
        End If
        _dadosStatusEquipamentos(codigoEquipamento)(tipo) = tabela
    End Sub

    Private Function CriarLinhaStatus(codigoEquipamento As Integer, tipo As TipoStatusReceber) As DataRow
        ' Throws if MontarTabelaStatus has not run for this device and type. NewRow only builds
        ' the row; AdicionarLinhaStatus adds it.
        Return _dadosStatusEquipamentos(codigoEquipamento)(tipo).NewRow()
    End Function

    Private Sub AdicionarLinhaStatus(codigoEquipamento As Integer, tipo As TipoStatusReceber, linha As DataRow)
        _dadosStatusEquipamentos(codigoEquipamento)(tipo).Rows.Add(linha)
    End Sub

#End Region

#Region "Online"

    Private Function RetornarEventoRespostaOnline(resposta As stuRESPOSTA_ONLINE, deviceId As Integer, readerId As Integer,
                                                  userMessage As Byte(), periferico As TiposPerifericos) As ResponseEvent
        ' TempoMensagem is in seconds and DisplayTime in milliseconds, so 3 becomes 3000.
        Dim evento As New ResponseEvent With {.ReaderId = readerId, .DisplayTime = resposta.TempoMensagem * 1000}

        ' Direction as TiposRespostaOnline numbers it: 1 entry, 2 exit, 3 both.
        If resposta.Liberacao = TiposRespostaOnline.Negado Then
            ' A denied reply leaves AccessDirection unset.
            evento.EventID = EventMessageType.AccessDeniedNoAuth
        Else
            evento.EventID = EventMessageType.AccessGranted
            evento.AccessDirection = resposta.Liberacao
        End If

        Return evento
    End Function

#End Region

#Region "Mensagens recebidas"

    ''' <summary>
    ''' Handles every message from the library, of the devices this object talks to. Stored access
    ''' events are taken only during a collection, and acknowledged only when taken, so the device
    ''' keeps the others.
    ''' </summary>
    Private Sub ServerCallback(sender As Object, args As MessageReceivedArgs)
        ' Runs on the library's thread, alongside the waits in the command methods.
        Dim msg As Message = args.Msg
        Dim codigoEquipamento As Integer = msg.DeviceID

        Try
            ' Messages from devices that are not accepted are dropped before any handling, and
            ' they get no ack.
            If Not DeveAceitarComunicacao(codigoEquipamento) Then Exit Sub

            If TypeOf msg Is EventConnChangeStatus Then
                ' CommStatus 1 means connected. This handler only ever sets _estaConectado to
                ' True, never back to False.
                Dim conectado = CType(msg, EventConnChangeStatus).CommStatus = 1
                If conectado Then _estaConectado = True
                AtualizarStatus(conectado, codigoEquipamento)
            ElseIf TypeOf msg Is AccessBackupResp Then
                TratarEventoAcesso(msg)
            ElseIf TypeOf msg Is EventMessage Then
                ' EventType 1, the turn events, is always handled. Other stored events are handled
                ' only while the all-devices collection (key 0) or this device's collection is
                ' pending. Exit Sub skips the ack, so the device keeps those events.
                If CType(msg, EventMessage).EventType <> 1 AndAlso Not TemPendencia(0, Pendencia.ReceberRegistros) AndAlso
                   Not TemPendencia(codigoEquipamento, Pendencia.ReceberRegistros) Then Exit Sub
                TratarEventoAcesso(msg)
            ElseIf TypeOf msg Is AccessRequestCard Then
                TratarRegistroOnline(CType(msg, AccessRequestCard))
            ElseIf TypeOf msg Is AccessRequestPerson Then
                TratarRegistroOnline(CType(msg, AccessRequestPerson))
            ElseIf TypeOf msg Is DeviceStatusResp Then
                ' Stored before the table is filled, so RecebeConfiguracoes can read the raw
                ' values. The handler then removes the ReceberStatus pendency.
                _ultimoStatus(codigoEquipamento) = msg
                ReceberStatusEquipamento(args)
            ElseIf TypeOf msg Is DigitalInStatusResp Then
                ReceberStatusEntradasDigitais(args)
            ElseIf TypeOf msg Is DigitalOutStatusResp Then
                ReceberStatusSaidasDigitais(args)
            ElseIf TypeOf msg Is ListStatusResp Then
                Dim linha = CriarLinhaStatus(codigoEquipamento, TipoStatusReceber.StatusLista)
                ' The row is named after the list type noted when the request was sent. Only one
                ' request is outstanding at a time, so the reply matches it.
                linha("Informação") = _sessao.TraduzPalavra(RetornaDescricaoValorEnum(_statusListaRecebendo(codigoEquipamento)), False, False)
                linha("Valor") = CType(msg, ListStatusResp).Count.ToString()
                AdicionarLinhaStatus(codigoEquipamento, TipoStatusReceber.StatusLista, linha)
                RemoverPendencia(codigoEquipamento, Pendencia.ReceberStatusLista)
            ElseIf TypeOf msg Is CheckBioResp Then
                For Each pessoa In CType(msg, CheckBioResp).PersonIds
                    ' Each person ID becomes both the row's number and its template code.
                    ' _dadosDigitaisEquipamentos must already have an entry for this device, or
                    ' the exception is logged.
                    Dim numero = CLng(pessoa).ToString()
                    _dadosDigitaisEquipamentos(codigoEquipamento).IncluirLinha(numero, "", False, False, numero, TiposBiometrias.Iso_19794_2_2005)
                Next
                RemoverPendencia(codigoEquipamento, Pendencia.ListandoBiometria)
            ElseIf TypeOf msg Is IsAliveResp Then
                RemoverPendencia(codigoEquipamento, Pendencia.IsAlive)
                AtualizarStatus(True, codigoEquipamento)
            ElseIf TypeOf msg Is Resp Then
                ' Result 0 is success. Any other value is a failure, which RegistrarResposta
                ' leaves pending for the caller to read.
                Dim sucesso = CType(msg, Resp).Result = 0
                ' The first matching TypeOf wins. A Resp of any other kind is ignored here but
                ' still goes through the ack check below.
                Select Case True
                    Case TypeOf msg Is ConfigFirmwareResp
                        RegistrarResposta(codigoEquipamento, Pendencia.EnviandoConfiguracoes, sucesso)
                    Case TypeOf msg Is UpdateDateTimeResp
                        RegistrarResposta(codigoEquipamento, Pendencia.EnviandoDataHora, sucesso)
                    Case TypeOf msg Is DeletListResp
                        RegistrarResposta(codigoEquipamento, Pendencia.ApagandoLista, sucesso)
                    Case TypeOf msg Is UpdateBioResp
                        RegistrarResposta(codigoEquipamento, Pendencia.EnviandoDadosPessoa, sucesso)
                    Case TypeOf msg Is LoadListResp
                        ' The list type picks the pendency. Access and block lists share
                        ' EnviandoPessoas, so only one of them can be waited for at a time.
                        Select Case CType(msg, LoadListResp).Type
                            Case TipoLista.ListaAcesso, TipoLista.ListaBloqueios
                                RegistrarResposta(codigoEquipamento, Pendencia.EnviandoPessoas, sucesso)
                            Case TipoLista.ListaEmpregados
                                RegistrarResposta(codigoEquipamento, Pendencia.EnviandoEmpregados, sucesso)
                            Case LISTA_BIOMETRIAS
                                RegistrarResposta(codigoEquipamento, Pendencia.EnviandoOuApagandoBiometria, sucesso)
                        End Select
                End Select
            End If

            ' Reached only when handling did not exit or throw. An exception above skips the ack,
            ' so the device can resend the message.
            If DeveEnviarAck(msg) OrElse DeveEnviarAckRetornos(msg) Then
                ' The ack echoes the message's SeqCmd so the device can match it.
                EnviarComando(codigoEquipamento, New Ack With {.SeqCmd = msg.SeqCmd})
            End If
        Catch ex As Exception
            ' Logged and not rethrown, so an error in one message does not escape into the
            ' library's callback.
            GravaErro(_sessao, ex)
        End Try
    End Sub

#End Region

End Class
