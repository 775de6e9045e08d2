' Private helpers of the partial class that drives access-control devices through a device server
' object. They connect and disconnect that server, decide which incoming messages to accept or
' acknowledge, and track each device's connection state. They also push the date, the time and
' access lists to devices. Commands follow one sequence: CriarPendencia registers the pending item
' for a device, EnviarComando sends, AguardarRespostaComunicacao waits with a timeout, then
' TemPendencia checks the outcome and RemoverPendencia clears the item. Shared state is kept in
' dictionaries keyed by device code and in the _estaOnline and _estaConectado flags, and several
' routines run on their own threads.
Imports System.Text
Imports System.Math
Imports System.IO
Imports Galnelia.Comum.Equipamentos
Imports NiTgen.SDK.NBioBSP
Imports NiTgen.SDK.NBioBSP.NBioAPI
Imports DigiconFrameworkServer.Objects.CommandObjects
Imports DigiconFrameworkServer.Objects.MessageObjects
Imports DigiconFrameworkServer.Objects.MessageObjects.CardObjects
Imports DigiconFrameworkServer.Objects.MessageObjects.AsyncObjects
Imports DigiconFrameworkServer.Objects.MessageObjects.EventObjects
Imports DigiconFrameworkServer.Objects.MessageObjects.DFSListObject
Imports DigiconFrameworkServer.Objects.MessageObjects.UserObjects
Imports DigiconFrameworkServer.Objects.MessageObjects.RequestObjects
Imports DigiconFrameworkServer.Objects
Imports DigiconFrameworkServer.Control


Partial Public Class DigiconMcaNet
    Implements IEquipamentoOffline

#Region " ATRIBUTOS E PROPRIEDADES PRIVADAS "
#End Region

#Region " EVENTOS "
#End Region

#Region " FUNÇÕES PRIVADAS "

#Region " Liberar Acesso "


    ''' <summary>
    ''' A device missing from _tempoLiberacaoAcesso is reported as a communication error. A value of
    ''' DateTime.MinValue means no release is running. In that case the first call opens access
    ''' continuously, stamps the current time and starts the blocking countdown. Any later call made
    ''' while the countdown runs only restamps the time, which extends the release, and returns an
    ''' empty response without sending a command.
    ''' </summary>
    Public Function LiberarAcesso(ByVal dadosEquip As stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE

        Dim resposta As New stuRESPOSTA_OFFLINE

        If Not _tempoLiberacaoAcesso.ContainsKey(dadosEquip.Codigo) Then
            resposta.ErroComunicacao = True
            Return resposta
        End If

        If _tempoLiberacaoAcesso(dadosEquip.Codigo) = DateTime.MinValue Then

            '1 - Enviar comando liberar acesso
            resposta = LiberarAcessoContinuo(dadosEquip)

            '2 - Inicia o "tempoLiberacao" do equipamento e inicia uma thread para realizar a contagem
            'enviando o comando de bloqueio assim que esse tempo expirar
            _tempoLiberacaoAcesso(dadosEquip.Codigo) = Now

            ' The lambda captures dadosEquip, so the countdown thread works on this device. The
            ' thread is not joined, so this method returns while the countdown is still running.
            Dim thread As New Threading.Thread(
            Sub() RotinaContagemBloqueioAcesso(dadosEquip))
            thread.Start()
        Else
            'Se já foi executado a função LiberarAcesso, apenas reseta o "tempoLiberacao"
            _tempoLiberacaoAcesso(dadosEquip.Codigo) = Now
        End If

        Return resposta

    End Function

#End Region

#Region " Verificar se Dll existe "


    ''' <summary>
    ''' Looks for the server library file in the application folder. An empty response means the
    ''' file was found. Otherwise the error message is the file name followed by the translated "not
    ''' found".
    ''' </summary>
    Private Function VerificarSeDllExiste() As stuRESPOSTA_OFFLINE

        Dim resposta As New stuRESPOSTA_OFFLINE
        Dim nomeDll = "dfs-10.4.1.0.dll"

        ' The path is built by plain concatenation, so CaminhoApp has to end with a directory
        ' separator for the check to find the file.
        If Not File.Exists(_sessao.CaminhoApp + nomeDll) Then
            resposta.ErroComunicacao = True
            resposta.MensagemErro = nomeDll + " " + _sessao.TraduzPalavra("não encontrada")
            Return resposta
        End If

        Return resposta

    End Function


#End Region

#Region " Conectar / Desconectar "

    ''' <summary>
    ''' Overload that blocks until the connection is up, times out or is cancelled.
    ''' </summary>
    Private Function Conectar() As Boolean
        Return Conectar(True)
    End Function

    ''' <summary>
    ''' Returns True at once while online communication is already active. Otherwise it starts the
    ''' server and, when esperarConectar is set, polls _estaConectado every 100 ms for up to 60000
    ''' ms, which is 600 polls. That flag is set outside this method.
    ''' </summary>
    Private Function Conectar(ByVal esperarConectar As Boolean) As Boolean

        Dim tempoLimite = 60000

        'Não deve conectar novamente caso a comunicação online esteja ativa
        If _estaOnline Then Return True

        'se ainda não criou o objeto do servidor, cria uma nova instância
        If _digiconServer Is Nothing Then
            _digiconServer = New DigiconFrameworkServer.DigiconServer()
        End If

        'Seta o evento de recebimento de mensagem
        AddHandler DigiconFrameworkServer.Control.MessageManager.MessageReceivedChanged,
            AddressOf ServerCallback

        'Inicia a comunicação
        If _digiconServer.Start(RetornarIpServidorOnline(), 3232, 2) <> 0 Then Return False

        'se não é para esperar conectar retorna  true
        If Not esperarConectar Then Return True

        ' The loop ends on connection, on timeout, or when TemPendencia reports the pending value
        ' for device 0 that the loop watches.
        While tempoLimite > 0 AndAlso Not _estaConectado
            tempoLimite -= 100

            Threading.Thread.Sleep(100)

            If TemPendencia(0, CType(255, Pendencia)) Then Exit While
        End While

        ' A wait ended by that pending entry clears it and sets _cancelou(0). Unless the
        ' connection had already come up, the method then returns False.
        If TemPendencia(0, CType(255, Pendencia)) Then

            RemoverPendencia(0, Pendencia.Cancelar)
            _cancelou(0) = True
        End If

        'se passou do tempo limite de conexão
        If Not _estaConectado OrElse (tempoLimite <= 0) Then
            Return False
        End If

        ' Even after a successful connection, the method pauses one more second before returning
        ' True.
        Threading.Thread.Sleep(1000)

        Return True

    End Function

    ''' <summary>
    ''' The cancel flag for device 0 is cleared first, even in online mode. Only in offline mode
    ''' does the method stop the server and detach ServerCallback, which undoes the AddHandler done
    ''' in Conectar.
    ''' </summary>
    Private Sub Desconectar()

        _cancelou(0) = False

        If _estaOnline Then Exit Sub

        _estaConectado = False

        If _digiconServer IsNot Nothing Then
            _digiconServer.Stop()
        End If

        RemoveHandler DigiconFrameworkServer.Control.MessageManager.MessageReceivedChanged,
                AddressOf ServerCallback

    End Sub

#End Region

#Region " IP Servidor Online "

    ''' <summary>
    ''' RetornaIPePortaServidorOnline fills ip through a ByRef argument. If the result is the
    ''' literal "localhost", it is replaced by the address from RetornaIPLocal before being passed
    ''' to the server's Start.
    ''' </summary>
    Private Function RetornarIpServidorOnline() As String

        Dim ip As String = Nothing
        Dim porta As String = ""

        RetornaIPePortaServidorOnline(ip, porta, _sessao)

        If ip = "localhost" Then
            ip = RetornaIPLocal()
        End If

        Return ip

    End Function

#End Region

#Region " Verificações "

    Private Function ConsistirNumeroIdentificador(ByVal numeroIdentificador As String) As Boolean

        Dim num As Long
        ' Long.TryParse fails on Nothing, and OrElse stops there, so Length is never read on
        ' a null string. Only a positive whole number of at most 12 characters passes.
        If Not Long.TryParse(numeroIdentificador, num) OrElse num <= 0 OrElse numeroIdentificador.Length > 12 Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Validates a whole column in two passes. The first pass uses a LEN filter on DefaultView and
    ''' fails the table if any value is longer than 12 characters. The second pass fails on the
    ''' first value that is not a positive Long. For example, "123456789012345" fails the length
    ''' pass, "12a" fails parsing and "0" fails the sign check. An empty response means every row
    ''' passed.
    ''' </summary>
    Private Function ConsistirNumeroIdentificador(ByVal dataTablePessoas As DataTable, ByVal nomeColuna As String) As stuRESPOSTA_OFFLINE

        Dim resposta As New stuRESPOSTA_OFFLINE

        Dim num As Long

        dataTablePessoas.DefaultView.RowFilter = "LEN(" + nomeColuna + ") > 12"

        If dataTablePessoas.DefaultView.Count > 0 Then
            resposta.ErroComunicacao = True
            resposta.MensagemErro = _sessao.TraduzPalavra("O campo N° Identificador deve possuir no máximo 12 dígitos")
            Return resposta
        End If

        ' The loop walks Rows rather than the filtered view, so the LEN filter left on DefaultView
        ' does not limit it.
        For Each row As DataRow In dataTablePessoas.Rows

            If Not Long.TryParse(row(nomeColuna).ToString(), num) OrElse num <= 0 Then
                resposta.ErroComunicacao = True
                resposta.MensagemErro = _sessao.TraduzPalavra("O campo N° Identificador deve conter somente números")
                Return resposta
            End If

        Next

        Return resposta
    End Function

#End Region

#Region " Existe na lista Enviar Ack "

    ''' <summary>
    ''' Returns True only when the message's MessageType is not one of the eleven types listed. An
    ''' EventConnChangeStatus instance always yields False, whatever its MessageType is.
    ''' </summary>
    Private Function DeveEnviarAck(ByVal msg As Message) As Boolean

        Dim listaTiposMensagens = New List(Of MessageType)()
        listaTiposMensagens.Add(MessageType.ACCESS_BACKUP_RESP)
        listaTiposMensagens.Add(MessageType.ACCESS_REQUEST_CARD)
        listaTiposMensagens.Add(MessageType.ACCESS_REQUEST_PERSON)
        listaTiposMensagens.Add(MessageType.ACCESS_TRIGGER)
        listaTiposMensagens.Add(MessageType.AUTO_PROCESS_RESP)
        listaTiposMensagens.Add(MessageType.BLOCK_DEVICE_RESP)
        listaTiposMensagens.Add(MessageType.CHECKBIO_RESP)
        listaTiposMensagens.Add(MessageType.CONFIGFIRMWARE_RESP)
        listaTiposMensagens.Add(MessageType.CONNCHANGESTATUS)
        listaTiposMensagens.Add(MessageType.DELETE_LIST_RESP)
        listaTiposMensagens.Add(MessageType.DATA_LOG_REQUEST)

        Dim retorno As Boolean = listaTiposMensagens.Where(
                                    Function(tipo) tipo = msg.MessageType).Count = 0

        If TypeOf msg Is EventConnChangeStatus Then
            retorno = False
        End If

        Return retorno
    End Function


#End Region

#Region " Existe na lista Enviar Ack Retornos "

    ''' <summary>
    ''' Returns True when the runtime type of the message is exactly one of the 22 response classes
    ''' listed. The comparison uses Is on Type objects, so a subclass of a listed class does not
    ''' match.
    ''' </summary>
    Private Function DeveEnviarAckRetornos(ByVal msg As Message) As Boolean

        Dim listaTiposMensagens = New List(Of Type)()
        listaTiposMensagens.Add(GetType(AutoProcessResp))
        listaTiposMensagens.Add(GetType(BlockDeviceResp))
        listaTiposMensagens.Add(GetType(CheckBioResp))
        listaTiposMensagens.Add(GetType(ConfigFirmwareResp))
        listaTiposMensagens.Add(GetType(DeletListResp))
        listaTiposMensagens.Add(GetType(DisableDigitalOutResp))
        listaTiposMensagens.Add(GetType(DisableEmergencyResp))
        listaTiposMensagens.Add(GetType(EnableDigitalOutResp))
        listaTiposMensagens.Add(GetType(EnableEmergencyResp))
        listaTiposMensagens.Add(GetType(HandkeyCalibrateResp))
        listaTiposMensagens.Add(GetType(UpdateDateTimeResp))
        listaTiposMensagens.Add(GetType(UpdateSummerTimeResp))
        listaTiposMensagens.Add(GetType(DigitalOutStatusResp))
        listaTiposMensagens.Add(GetType(DigitalInStatusResp))
        listaTiposMensagens.Add(GetType(LoadListResp))
        listaTiposMensagens.Add(GetType(ListStatusResp))
        listaTiposMensagens.Add(GetType(AlarmBackupResp))
        listaTiposMensagens.Add(GetType(DeviceStatusResp))
        listaTiposMensagens.Add(GetType(AccessBackupResp))
        listaTiposMensagens.Add(GetType(UnblockDeviceResp))
        listaTiposMensagens.Add(GetType(LoadSmartMapResp))
        listaTiposMensagens.Add(GetType(UpdateBioResp))


        Dim tipo = msg.GetType()
        Dim retorno As Boolean = listaTiposMensagens.Where(
                                    Function(t) t Is tipo).Count > 0

        Return retorno
    End Function


#End Region

#Region " Existe na lista de equipamentos "

    ''' <summary>
    ''' In online mode a device is accepted if it is in either the online or the offline dictionary.
    ''' Otherwise only the offline dictionary counts.
    ''' </summary>
    Private Function DeveAceitarComunicacao(ByVal codigoEquipamento As Integer) As Boolean

        If _estaOnline Then

            If Not _listaEquipamentosOnline.ContainsKey(codigoEquipamento) AndAlso
               Not _listaEquipamentosOffline.ContainsKey(codigoEquipamento) Then
                Return False
            End If

        Else

            If Not _listaEquipamentosOffline.ContainsKey(codigoEquipamento) Then
                Return False
            End If
        End If

        Return True

    End Function

#End Region

#Region " Atualizar Status "

    ''' <summary>
    ''' Unknown devices are ignored. The first report for a device records False, so a first
    ''' "connected" report counts as a change. The lock makes the compare and the store a single
    ''' step, so concurrent reports of the same change act only once.
    ''' </summary>
    Private Sub AtualizarStatus(ByVal conectado As Boolean, ByVal deviceId As Integer)

        If Not _listaEquipamentosOnline.ContainsKey(deviceId) AndAlso
               Not _listaEquipamentosOffline.ContainsKey(deviceId) Then Exit Sub

        SyncLock _lockStatusComunicacao
            If Not _statusEquipamentos.ContainsKey(deviceId) Then
                _statusEquipamentos.Add(deviceId, False)
            End If

            If conectado <> _statusEquipamentos(deviceId) Then
                _statusEquipamentos(deviceId) = conectado

                ' Only devices in the online list raise MudouEstadoOnline and get their
                ' last-connection time saved. On a reconnection they also trigger the download of
                ' offline records.
                If _listaEquipamentosOnline.ContainsKey(deviceId) Then
                    'Se está online, chama o evento
                    RaiseEvent MudouEstadoOnline(conectado, _listaEquipamentosOnline(deviceId).ID)

                    SalvarDataHoraUltimaConexao(deviceId)

                    If conectado Then
                        ReceberRegistrosOfflineTodosEquipamentosOnlineAsync()
                    End If
                End If
            End If
        End SyncLock

    End Sub

#End Region

#Region " Salvar Data Hora Ultima Conexão "

    ''' <summary>
    ''' Reads the device record, rebuilds its Config string with UltimaConexao set to now, and
    ''' assigns the record back to the dictionary entry.
    ''' </summary>
    Private Sub SalvarDataHoraUltimaConexao(ByVal deviceId As Integer)

        Dim dadosEquip = _listaEquipamentosOnline(deviceId)
        Dim config = RetornarConfig(dadosEquip)
        config.UltimaConexao = Now

        dadosEquip.Config = RetornarStringConfig(config)
        _listaEquipamentosOnline(deviceId) = dadosEquip

    End Sub

#End Region

#Region " Testar Conexão "

    ''' <summary>
    ''' Runs while online mode is active. Each pass sends IsAlive only to online devices that are
    ''' not marked connected and have no pending item, and marks a device disconnected if the send
    ''' fails or no answer arrives within TIME_OUT_IS_ALIVE. It then sleeps 600 times 100 ms, about
    ''' one minute, checking _estaOnline after each step so that shutdown ends the wait within a
    ''' tenth of a second.
    ''' </summary>
    Private Sub ThreadTestarConexao()

        While _estaOnline

            For i = 0 To _listaEquipamentosOnline.Keys.Count - 1

                ' The loop bound is fixed when the loop starts, so this check stops the loop if
                ' the dictionary has shrunk since then.
                If i >= _listaEquipamentosOnline.Keys.Count Then Exit For

                Dim key = _listaEquipamentosOnline.Keys(i)

                'Se o equipamento estiver online pula o loop testando o próximo
                If _statusEquipamentos.ContainsKey(key) AndAlso _statusEquipamentos(key) Then Continue For

                'Se o equipamento estiver com pendencia pula o loop testando o próximo
                If TemPendencia(key) Then
                    Continue For
                End If

                Dim is_alive As New IsAlive
                Dim cancelar As Boolean = False

                is_alive.CommStatus = 2
                is_alive.DeviceID = key
                is_alive.SeqCmd = INDICE_MENSAGEM

                'Cria no dicionario a pendência sendo aguardada
                CriarPendencia(key, Pendencia.IsAlive)

                If EnviarComando(key, is_alive) <> RetornoComando.Ok OrElse
                Not AguardarRespostaComunicacao(key, Pendencia.IsAlive, TIME_OUT_IS_ALIVE) Then
                    cancelar = True
                End If

                ' An IsAlive entry still present after the wait is removed, so the next pass does
                ' not skip this device at the TemPendencia check.
                If TemPendencia(key, CType(11, Pendencia)) Then
                    RemoverPendencia(key, Pendencia.IsAlive)
                End If

                If cancelar Then
                    AtualizarStatus(False, key)
                    Continue For
                End If

            Next

            For j = 1 To 600

                Threading.Thread.Sleep(100)
                If Not _estaOnline Then Exit For

            Next

        End While

    End Sub

#End Region

#Region " Tratar Registro Online "

    ''' <summary>
    ''' Ignores devices that are not in the online list. Otherwise the card bytes are turned into a
    ''' number and passed on as an online access record.
    ''' </summary>
    Private Sub TratarRegistroOnline(ByVal msg As AccessRequestCard)

        If Not _listaEquipamentosOnline.ContainsKey(msg.DeviceID) Then Exit Sub

        Dim numero = RetornarNumeroCartao(msg.CardId)
        EnviarRegistroOnline(numero, msg.DeviceID, msg.ReaderId)

    End Sub

    Private Sub TratarRegistroOnline(ByVal msg As AccessRequestPerson)

        If Not _listaEquipamentosOnline.ContainsKey(msg.DeviceID) Then Exit Sub

        ' PersonId is decoded as ASCII and the resulting string is converted implicitly to Long. A
        ' non-numeric identifier throws InvalidCastException here.
        Dim numero As Long = System.Text.Encoding.ASCII.GetString(msg.PersonId)
        EnviarRegistroOnline(numero, msg.DeviceID, msg.ReaderId)

    End Sub

#End Region

#Region " Enviar Registro Online "

    ''' <summary>
    ''' readerId is 1-based, so reader 1 reads Leitoras(0). A reader configured as Saida produces an
    ''' exit record, and every other direction produces an entry record.
    ''' </summary>
    Private Sub EnviarRegistroOnline(ByVal numero As Long, _
                                     ByVal deviceId As Integer, _
                                     ByVal readerId As Integer)

        Dim dados As New DadosAcessoOnline
        Dim leitoraConfig = RetornarConfig(_listaEquipamentosOnline(deviceId)).Leitoras(readerId - 1)
        dados.Periferico = RetornarTipoPeriferico(readerId)
        dados.Matricula = numero
        dados.EquipamentoDados = _listaEquipamentosOnline(deviceId)
        dados.LeitoraId = readerId
        dados.Urna = leitoraConfig.Urna

        If leitoraConfig.Sentido = LeitoraDigicon.SentidoLeitora.Saida Then
            dados.Sentido = TiposRegistroAcesso.Saida
        Else
            dados.Sentido = TiposRegistroAcesso.Entrada
        End If

        RaiseEvent RecebeuRegistroOnline(dados)

    End Sub

#End Region

#Region " Receber Registros Offline "

    ''' <summary>
    ''' The download runs on a new thread because AtualizarStatus calls this method inside its lock.
    ''' The lock is therefore not held for the whole download.
    ''' </summary>
    Private Sub ReceberRegistrosOfflineTodosEquipamentosOnlineAsync()

        Dim thread As New Threading.Thread(AddressOf ReceberRegistrosOfflineTodosEquipamentosOnline)
        thread.Start()

    End Sub

#End Region

#Region " Enviar Data Hora "

    ''' <summary>
    ''' Returns False when sending fails or no answer arrives within 30000 ms. It also returns False
    ''' when TemPendencia still reports the checked value after the wait, and in that case the
    ''' pending entry is removed before returning.
    ''' </summary>
    Private Function EnviarDataHoraParaEquipamento(ByVal codigoEquipamento As Integer) As Boolean

        Dim comando As New UpdateDateTime
        ' The invariant culture keeps "/" as the date separator, whatever the machine's
        ' culture. HH gives a 24-hour clock.
        comando.Time = Now.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)

        'Cria a pendência
        CriarPendencia(codigoEquipamento, Pendencia.EnviandoDataHora)

        'Envia o comando
        If EnviarComando(codigoEquipamento, comando) <> RetornoComando.Ok OrElse
                  Not AguardarRespostaComunicacao(codigoEquipamento,
                                                Pendencia.EnviandoDataHora,
                                                30000) Then
            Return False
        End If

        If TemPendencia(codigoEquipamento, CType(1, Pendencia)) Then
            RemoverPendencia(codigoEquipamento, Pendencia.EnviandoDataHora)
            Return False
        End If

        Return True

    End Function

#End Region

#Region " Retornar DataTable Pessoas "

    ''' <summary>
    ''' Builds a SELECT over persons that have a non-null identifier. The optional conditions are
    ''' appended as fixed fragments, and BooleanSQL supplies the database's literal for true.
    ''' </summary>
    Private Function RetornarDataTablePessoas(ByVal somenteSemDigital As Boolean, _
                                              ByVal ignorarBloqueados As Boolean) As DataTable

        Dim sql As New StringBuilder
        Dim consultas As New Consultas(_sessao)

        sql.Append("SELECT n_identificador, nome, sem_digital, estado, ")
        sql.Append("master, id, classificacao_id FROM pessoas ")
        sql.Append("WHERE n_identificador is not null")

        If somenteSemDigital Then
            sql.Append(" AND sem_digital = ")
            sql.Append(consultas.BooleanSQL(True))
        End If

        If ignorarBloqueados Then
            sql.Append(" AND estado <> ")
            sql.Append(1)
        End If

        Dim data = consultas.RetornaTabela(sql.ToString())

        Return data

    End Function

#End Region

#Region " Retornar DataTable Numeros Especiais "

    ''' <summary>
    ''' Keeps only the special numbers that are not also a person's identifier and that parse as
    ''' Long. The loop runs backwards, so RemoveAt does not shift rows that have not been visited
    ''' yet.
    ''' </summary>
    Private Function RetornarDataTableNumerosEspeciais(ByVal dataTablePessoas As DataTable) As DataTable

        Dim resposta As New stuRESPOSTA_OFFLINE
        Dim dt As New DataTable
        Dim consultas As New Consultas(_sessao)

        dt = consultas.RetornaTabela("select numero from numeros_especiais")

        'Usa um loop para fazer a lista ficar somente com registros válidos
        For i = dt.Rows.Count - 1 To 0 Step -1

            'Remove todos os registros que são numeros especiais também para pessoa
            dataTablePessoas.DefaultView.RowFilter = "n_identificador = '" + dt.Rows(i)("numero").ToString().Replace("'", "''") + "'"

            If dataTablePessoas.DefaultView.Count <> 0 Then
                dt.Rows.RemoveAt(i)
                Continue For
            End If

            'Remove todos os registros que não formam um numero válido
            Dim num As Long
            If Not Long.TryParse(dt.Rows(i)("numero").ToString, num) Then
                dt.Rows.RemoveAt(i)
            End If

        Next

        ' Clears the filter so later readers of the person table's DefaultView see every row
        ' again.
        dataTablePessoas.DefaultView.RowFilter = ""

        Return dt

    End Function

#End Region

#Region " Enviar Pessoas Para Equipamento "

    ''' <summary>
    ''' Takes the device record from the online list when online mode is on and the device is there.
    ''' Otherwise it indexes the offline list, which throws if the code is in neither list. Persons
    ''' fill positions 0 to n-1 and special numbers fill positions n to n+m-1. With 3 persons and 2
    ''' numbers the array has 5 entries, and the numbers go to indices 3 and 4.
    ''' </summary>
    Private Function EnviarPessoasParaEquipamento(ByVal codigoEquipamento As Integer, _
                                                  ByVal dataTablePessoas As DataTable, _
                                                  ByVal dataTableNumerosEspeciais As DataTable) As stuRESPOSTA_OFFLINE

        Dim resposta As New stuRESPOSTA_OFFLINE
        Dim dadosEquip As stuEQUIPAMENTO

        If _estaOnline AndAlso _listaEquipamentosOnline.ContainsKey(codigoEquipamento) Then
            dadosEquip = _listaEquipamentosOnline(codigoEquipamento)
        Else
            dadosEquip = _listaEquipamentosOffline(codigoEquipamento)
        End If

        Dim tipoLista = RetornarConfig(dadosEquip).TipoListaAcesso
        Dim accessListValues() As AccessListValues
        Dim loadList As LoadList
        Dim accessList As DFSList
        Dim listCount As Integer

        'Array que conterá as pessoas e os numeros especias
        listCount = dataTablePessoas.Rows.Count + dataTableNumerosEspeciais.Rows.Count
        ' ReDim to listCount - 1 gives exactly listCount slots. With no rows at all, ReDim to -1
        ' gives an empty array.
        ReDim accessListValues(listCount - 1)

        'Carrega todos os cadastros do usuário
        Try

            ' Any exception while converting a person row abandons the whole list and returns a
            ' translated error. Nothing has been sent to the device at that point.
            For i = 0 To dataTablePessoas.Rows.Count - 1

                accessListValues(i) = New AccessListValues
                accessListValues(i).CardID = RetornarBytesCartao(dataTablePessoas.Rows(i)("n_identificador"))
                accessListValues(i).CardType = RetornarTipoCartao(dataTablePessoas.Rows(i))

                Dim pessoaId = CInt(dataTablePessoas.Rows(i)("id"))
                Dim estadoPessoa As TipoEstadoPessoa = dataTablePessoas.Rows(i)("estado")
                Dim tipoCartao = CType(accessListValues(i).CardType, TipoCartao)
                accessListValues(i).ActivatedReaders = RetornarLeitorasAtivas(codigoEquipamento, _
                                                                              dadosEquip.ID, _
                                                                              pessoaId, _
                                                                              estadoPessoa, _
                                                                              tipoCartao)
                accessListValues(i).DeviceID = codigoEquipamento
            Next

        Catch ex As Exception

            resposta.ErroComunicacao = True
            resposta.MensagemErro = _sessao.TraduzPalavra("Falha ao montar lista de pessoas para enviar ao equipamento")
            Return resposta

        End Try

        Try

            For i = 0 To dataTableNumerosEspeciais.Rows.Count - 1

                accessListValues(dataTablePessoas.Rows.Count + i) = New AccessListValues
                accessListValues(dataTablePessoas.Rows.Count + i).CardID = RetornarBytesCartao(dataTableNumerosEspeciais.Rows(i)("numero"))


                ' Special numbers get a fixed card type and a semicolon-separated string of 1s,
                ' with the same value for every reader position. They do not go through the
                ' per-person reader lookup.
                accessListValues(dataTablePessoas.Rows.Count + i).CardType = 1
                accessListValues(dataTablePessoas.Rows.Count + i).ActivatedReaders =
                "1;1;1;1;1;1;1;1;1;1;1;1;1;1;1;1;1;1;1;1;1;1"
                accessListValues(dataTablePessoas.Rows.Count + i).DeviceID = codigoEquipamento

            Next

        Catch ex As Exception

            resposta.ErroComunicacao = True
            resposta.MensagemErro = _sessao.TraduzPalavra("Falha ao montar lista de números especiais para enviar ao equipamento")
            Return resposta

        End Try

        loadList = New LoadList

        ' With the ControlarTodos setting the values go into an AccessList, and any other setting
        ' uses a BlockList. loadList.Type is set to match the chosen list class.
        If tipoLista = DadosConfiguracoes.TipoLista.ControlarTodos Then

            Dim tmpAccessList = New AccessList()
            tmpAccessList.Values = accessListValues
            accessList = tmpAccessList
            loadList.Type = 3

        Else

            Dim tmpAccessList = New BlockList()
            tmpAccessList.Values = accessListValues
            accessList = tmpAccessList
            loadList.Type = 5

        End If

        accessList.DeviceID = codigoEquipamento
        loadList.List = accessList
        loadList.OperationType = 0

        'Cria a pendência
        CriarPendencia(codigoEquipamento, Pendencia.EnviandoPessoas)

        'Envia o comando
        If EnviarComando(codigoEquipamento, loadList) <> RetornoComando.Ok Then
            ' A failed send returns here, before any wait for an answer.
            resposta.ErroComunicacao = True
            resposta.MensagemErro = _sessao.TraduzPalavra("Falha ao enviar funcionário")
            Return resposta
        End If

        'Aguarda resposta do comando por no máximo 30 segundos
        If Not AguardarRespostaComunicacao(codigoEquipamento,
                                           Pendencia.EnviandoPessoas,
                                           30000) Then

            ' A timeout after 30000 ms is reported to the caller as a cancelled process.
            resposta.ErroComunicacao = True
            resposta.MensagemErro = _sessao.TraduzPalavra("Processo cancelado")

            Return resposta
        End If

        'Verifica se deu erro
        If TemPendencia(codigoEquipamento, CType(2, Pendencia)) Then
            ' An answer did arrive, but TemPendencia still reports the checked value, so the
            ' response is marked as failed. The pending entry is removed afterwards either way.
            resposta.ErroComunicacao = True
            resposta.MensagemErro = _sessao.TraduzPalavra("Falha ao enviar funcionário")
        End If

        'Remove a pendência da lista
        RemoverPendencia(codigoEquipamento, Pendencia.EnviandoPessoas)

        Return resposta

    End Function

#End Region

#End Region

End Class
