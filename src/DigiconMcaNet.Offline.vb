' Implements the offline side of a Digicon MCA device: it sends the employee and special-number
' list, requests an access backup, turns device access events into stored offline records, sends
' configuration, and turns status replies into display rows. Sends follow one pattern:
' CriarPendencia, then EnviarComando, then AguardarRespostaComunicacao, then TemPendencia, where a
' pendency still present after the wait counts as failure. Two fields carry state between methods.
' _nivelVerificacaoBiometrica is set before AdicionarEmpregadoNaLista reads it.
' _timeOutReceberRegistros is armed by the backup request and re-armed by TratarEventoAcesso for
' each stored record. RetornarBytesCartao and RetornarNumeroCartao are inverse five-byte
' big-endian conversions of the card number.
Option Strict Off

Imports DigiconFrameworkServer.Control
Imports DigiconFrameworkServer.Objects
Imports DigiconFrameworkServer.Objects.CommandObjects
Imports DigiconFrameworkServer.Objects.MessageObjects
Imports DigiconFrameworkServer.Objects.MessageObjects.AsyncObjects
Imports DigiconFrameworkServer.Objects.MessageObjects.EventObjects


Partial Public Class DigiconMcaNet
    Implements IEquipamentoOffline

#Region "Constantes"

#End Region

#Region "Variáveis"

    'Colocadas para tratar o giro de braço

    'Campo usado para verificação biométrica

#End Region

#Region "Eventos"

#End Region

#Region "Funções Privadas"

#Region "Offline"

    ''' <summary>
    ''' Builds one EmployeeList holding every employee row followed by every special number, sends
    ''' it as a single LoadList command, and waits for the device to clear the EnviandoEmpregados
    ''' pendency. An empty return structure means success; ErroComunicacao plus a translated message
    ''' means a send, wait or confirmation failure.
    ''' </summary>
    Private Function EnviarEmpregadosParaEquipamento(ByVal codigoEquipamento As Integer,
                                                     ByVal dataTableEmpregados As DataTable,
                                                     ByVal dataTableNumerosEspeciais As DataTable) As stuRESPOSTA_OFFLINE

        Dim i As Integer
        Dim configuracao As DadosConfiguracoes
        Dim equipamentoOnline As Equipamentos.stuEQUIPAMENTO
        Dim empregados As New EmployeeList
        Dim comandoEnviarListaEmpregado As LoadList
        Dim retornoFuncao As New stuRESPOSTA_OFFLINE
        Dim timeOut As Integer

        timeOut = TIME_OUT_ENVIAR_EMPREGADOS

        empregados.DeviceID = codigoEquipamento


        ' The array is sized for both tables at once, so 3 employees and 2 special numbers give
        ' indices 0 to 4; with both tables empty the upper bound is -1 and the array is empty.
        ReDim empregados.Person(dataTableEmpregados.Rows.Count + dataTableNumerosEspeciais.Rows.Count - 1)

        ' Uses the online dictionary only when the driver is online and knows the device;
        ' otherwise the offline list must hold the code.
        If _estaOnline AndAlso _listaEquipamentosOnline.ContainsKey(codigoEquipamento) Then
            equipamentoOnline = _listaEquipamentosOnline.Item(codigoEquipamento)
        Else
            equipamentoOnline = _listaEquipamentosOffline.Item(codigoEquipamento)
        End If

        configuracao = RetornarConfig(equipamentoOnline)

        ' The level must be set before the loops below, because AdicionarEmpregadoNaLista reads
        ' this field for every person with a fingerprint; Somente1N forces level 0.
        If configuracao.VerificacaoBiometrica = DadosConfiguracoes.TipoVerificacaoBiometrica.Somente1N Then
            _nivelVerificacaoBiometrica = 0
        Else
            _nivelVerificacaoBiometrica = configuracao.NivelConferenciaBiometrica
        End If

        'Enviando funcionários do empregador
        For i = 0 To dataTableEmpregados.Rows.Count - 1
            AdicionarEmpregadoNaLista(empregados, i, dataTableEmpregados.Rows(i)("n_identificador").ToString(),
                                      CBool(dataTableEmpregados.Rows(i)("sem_digital")))
        Next

        'Enviando os números especiais

        For indice1 As Integer = 0 To dataTableNumerosEspeciais.Rows.Count - 1
            ' After the first loop VB leaves i at Rows.Count, so special numbers continue right
            ' after the employees: with 3 employees they land at 3 and 4, and with none i is 0 and
            ' they start at 0.
            AdicionarEmpregadoNaLista(empregados, indice1 + i, dataTableNumerosEspeciais.Rows(indice1)("numero").ToString(), False)
        Next

        comandoEnviarListaEmpregado = New LoadList
        comandoEnviarListaEmpregado.List = empregados
        comandoEnviarListaEmpregado.Type = 6
        comandoEnviarListaEmpregado.OperationType = 0

        ' The pendency exists before the command goes out, so the check after the wait can tell
        ' whether the device answered.
        CriarPendencia(codigoEquipamento, Pendencia.EnviandoEmpregados)

        If Not EnviarComando(codigoEquipamento, comandoEnviarListaEmpregado) = RetornoComando.Ok Then
            retornoFuncao.ErroComunicacao = True
            retornoFuncao.MensagemErro = _sessao.TraduzPalavra("Falha ao enviar funcionário", False, False)
            Return retornoFuncao
        End If

        'Aguardando resposta do equipamento
        If Not AguardarRespostaComunicacao(codigoEquipamento, Pendencia.EnviandoEmpregados, timeOut) Then
            ' A false result from the wait is reported as a cancelled process rather than a send
            ' failure.
            retornoFuncao.ErroComunicacao = True
            retornoFuncao.MensagemErro = _sessao.TraduzPalavra("Processo cancelado", False, False)
            Return retornoFuncao
        End If

        ' The wait returned but the pendency is still set, so the device did not confirm the list;
        ' the pendency is removed either way before returning.
        If TemPendencia(codigoEquipamento, Pendencia.EnviandoEmpregados) Then
            retornoFuncao.ErroComunicacao = True
            retornoFuncao.MensagemErro = _sessao.TraduzPalavra("Falha ao enviar funcionário", False, False)
        End If

        RemoverPendencia(codigoEquipamento, Pendencia.EnviandoEmpregados)
        Return retornoFuncao

    End Function

    ''' <summary>
    ''' Fills slot indice of the preallocated Person array; the slot must exist, so the caller has
    ''' to size the array first.
    ''' </summary>
    Private Sub AdicionarEmpregadoNaLista(ByRef listaEmpregados As EmployeeList, indice As Integer,
                                          identificador As String, semDigital As Boolean)

        listaEmpregados.Person(indice) = New EmployeeListPerson()
        ' PersonID is seven spaces plus the identifier zero-padded to 16 characters, so "1234"
        ' becomes 7 spaces + "0000000000001234" (23 characters); PadLeft does not cut identifiers
        ' longer than 16.
        listaEmpregados.Person(indice).PersonID = (New String(" "c, 7)) + identificador.PadLeft(16, "0"c)
        listaEmpregados.Person(indice).DeviceID = listaEmpregados.DeviceID
        listaEmpregados.Person(indice).Card = New EmployeeListPersonCard(0) {}
        ' People flagged without a fingerprint get confidence level 0 whatever the configured
        ' biometric level.
        If semDigital Then
            listaEmpregados.Person(indice).BioConfLevel = 0
        Else
            listaEmpregados.Person(indice).BioConfLevel = _nivelVerificacaoBiometrica
        End If

        Dim carto As New EmployeeListPersonCard

        ' CLng needs a numeric identifier; a non-numeric string raises a conversion error here and
        ' aborts the whole list build.
        carto.CardID = RetornarBytesCartao(CLng(identificador))
        carto.CardTec = 0
        carto.DeviceID = listaEmpregados.DeviceID

        listaEmpregados.Person(indice).Card(0) = carto
    End Sub

    ''' <summary>
    ''' Asks the device for access events between the two date-time strings, which are passed on
    ''' unchanged, and then blocks while the events arrive through TratarEventoAcesso.
    ''' </summary>
    Private Function SolicitarBackupDeAcessosEquipamento(ByVal codigoEquipamento As Integer,
                                                         ByVal dataHoraInicial As String, ByVal dataHoraFinal As String) As stuRESPOSTA_OFFLINE

        Dim backupAcessos As New BackupAccess
        Dim retornoFuncao As New stuRESPOSTA_OFFLINE

        backupAcessos.EventInitDateTime = dataHoraInicial
        backupAcessos.EventEndDateTime = dataHoraFinal

        ' Armed before sending, so the polling loop below has a full 60 s window for the first
        ' record.
        _timeOutReceberRegistros = 60000

        If Not EnviarComando(codigoEquipamento, backupAcessos) = RetornoComando.Ok Then
            retornoFuncao.ErroComunicacao = True
            retornoFuncao.MensagemErro = _sessao.TraduzPalavra("Falha ao solicitar backup de acessos", False, False)
            Return retornoFuncao
        End If

        ' Counts down in 100 ms steps; TratarEventoAcesso resets the counter to 60000 on each
        ' stored record, so the loop ends about 60 s after the last record arrives, or 60 s after
        ' the request if none come.
        While _timeOutReceberRegistros > 0
            _timeOutReceberRegistros -= 100
            Threading.Thread.Sleep(100)
        End While

        Return retornoFuncao
    End Function

    ''' <summary>
    ''' Splits the card number into five big-endian bytes, highest first: 1234 (0x04D2) gives {0, 0,
    ''' 0, 4, 210}; bits above the 40th are dropped by the Mod on the top byte.
    ''' </summary>
    Private Function RetornarBytesCartao(ByVal cartao As Long) As Byte()

        Dim retorno(4) As Byte

        Try
            ' VB evaluates \ before Mod, so each line is (cartao \ 256^k) Mod 256.
            retorno(0) = CType(cartao \ 4294967296 Mod (256), Byte)
            retorno(1) = CType(cartao \ 16777216 Mod (256), Byte)
            retorno(2) = CType(cartao \ 65536 Mod (256), Byte)
            retorno(3) = CType(cartao \ 256 Mod (256), Byte)
            retorno(4) = CType(cartao \ 1 Mod (256), Byte)
        Catch ex As Exception
            ' A negative number makes Mod negative and the Byte conversion overflow, which lands
            ' here and returns a four-byte all-zero array.
            retorno = New Byte(0 To 3) {0, 0, 0, 0}
        End Try
        Return retorno
    End Function

    ''' <summary>
    ''' Handles one access event: if RetornarEstruturaDadosAcesso accepts it, the record is written
    ''' through _arquivo, kept in _listaDadosOffline and the backup wait is re-armed.
    ''' </summary>
    Private Sub TratarEventoAcesso(ByVal evento As EventMessage)

        Dim acessoOffLine As New stuDADOSOFFLINE

        If RetornarEstruturaDadosAcesso(acessoOffLine, evento) Then

            ' The If yields 0 for Entrada and 1 for Saida, so the Boolean passed is False for
            ' entry and True for exit.
            _arquivo.InsereRegistro(acessoOffLine.Matricula, acessoOffLine.Data, acessoOffLine.Hora,
                                    CBool(If(acessoOffLine.TipoRegistro = TiposRegistroAcesso.Entrada, 0, 1)),
                                    acessoOffLine.EquipamentoID, 0, False, acessoOffLine.Negado, acessoOffLine.Confirmado, acessoOffLine.TipoPeriferico)

            _listaDadosOffline.Add(acessoOffLine)

            ' Keeps SolicitarBackupDeAcessosEquipamento waiting while records keep coming.
            _timeOutReceberRegistros = 60000

        End If

    End Sub

    ''' <summary>
    ''' Fills acessoOffLine from a device event and returns True only when the event should become a
    ''' stored record; turnstile-rotation events raise GirouBraco and return False instead.
    ''' </summary>
    Private Function RetornarEstruturaDadosAcesso(ByRef acessoOffLine As stuDADOSOFFLINE,
                                                  ByVal evento As EventMessage) As Boolean
        Dim equipamento As Equipamentos.stuEQUIPAMENTO
        Dim dataHora As Date
        Dim equipamentosBanco As New Equipamentos(_sessao)
        Dim sentido As LeitoraDigicon.SentidoLeitora = LeitoraDigicon.SentidoLeitora.Ambos
        Dim dadosGiro As DadosGiro

        If _estaOnline Then
            ' Unlike the sender, this lookup does not check ContainsKey, so the event's DeviceID
            ' must already be in the chosen list.
            equipamentosBanco.LocalizarEquipamento(_listaEquipamentosOnline.Item(evento.DeviceID).ID, equipamento)
        Else
            equipamentosBanco.LocalizarEquipamento(_listaEquipamentosOffline.Item(evento.DeviceID).ID, equipamento)
        End If

        ' Direction 1 is entry and any other value is exit; for event IDs 10 and 20 this is
        ' overridden below by the reader's configured direction.
        If evento.AcessDirection = 1 Then
            acessoOffLine.TipoRegistro = TiposRegistroAcesso.Entrada
        Else
            acessoOffLine.TipoRegistro = TiposRegistroAcesso.Saida
        End If
        ' Event 20 skips classification and keeps Negado at its default; any other event must map
        ' to granted or denied, or it is discarded.
        If evento.EventID <> 20 Then
            Select Case RetornarTipoAcessoOffline(evento)
                Case TipoAcesso.AcessoLiberado
                    acessoOffLine.Negado = False
                Case TipoAcesso.AcessoNegado
                    acessoOffLine.Negado = True
                Case Else
                    Return False
            End Select


        End If

        ' Event type 1 never produces a record; it only raises GirouBraco, unless the event is 10
        ' on a device with ControlarGiro or is 20 or 21.
        If (evento.EventType = 1) Then
            If Not (evento.EventID = 10 AndAlso equipamento.ControlarGiro) AndAlso
                                                 (evento.EventID <> 21 And evento.EventID <> 20) Then
                dadosGiro = New DadosGiro
                dadosGiro.EquipamentoID = If(_estaOnline, _listaEquipamentosOnline.Item(evento.DeviceID).ID,
                                             _listaEquipamentosOffline.Item(evento.DeviceID).ID)
                dadosGiro.Sentido = acessoOffLine.TipoRegistro

                RaiseEvent GirouBraco(dadosGiro)
            End If
            Return False
        End If

        ' Only reader IDs 1 to 22 index the configured readers (zero-based, so reader 1 is
        ' Leitoras(0)); any other ID keeps the default Ambos.
        If modPUBLICO.Between(evento.ReaderID, 1, 22) Then
            sentido = RetornarConfig(equipamento).Leitoras(evento.ReaderID - 1).Sentido
        End If

        ' For events 10 and 20 the reader decides: a Saida reader gives exit, while Entrada or
        ' Ambos gives entry.
        If ((evento.EventID = 10) OrElse (evento.EventID = 20)) Then

            If (sentido = LeitoraDigicon.SentidoLeitora.Saida) Then
                acessoOffLine.TipoRegistro = TiposRegistroAcesso.Saida
            Else
                acessoOffLine.TipoRegistro = TiposRegistroAcesso.Entrada
            End If
        End If

        acessoOffLine.EquipamentoCodigo = evento.DeviceID
        acessoOffLine.Matricula = RetornarNumeroCartao(evento.IdentificationData).ToString()

        ' The device timestamp is shifted by GMT1 minutes and SummerTime hours: 12:00 with GMT1
        ' -180 and SummerTime 1 becomes 10:00.
        dataHora = evento.Timestamp
        dataHora = dataHora.AddMinutes(evento.GMT1)
        dataHora = dataHora.AddHours(evento.SummerTime)

        acessoOffLine.Data = dataHora.Date
        acessoOffLine.Hora = dataHora.ToString("HH:mm:ss")
        acessoOffLine.EquipamentoID = equipamento.ID
        acessoOffLine.Funcao = 255
        acessoOffLine.TipoPeriferico = RetornarTipoPeriferico(evento.ReaderID)

        ' Event 20, and event 10 on a device with ControlarGiro, are stored as unconfirmed; every
        ' other accepted event is confirmed.
        If ((evento.EventID = 10 AndAlso equipamento.ControlarGiro) OrElse (evento.EventID = 20)) Then
            acessoOffLine.Confirmado = False
        Else
            acessoOffLine.Confirmado = True
        End If

        Return True

    End Function

    ''' <summary>
    ''' Maps reader IDs to peripheral kinds: up to 6 proximity (including zero and negatives), 7 to
    ''' 9 barcode, 13 keypad, 10 to 12 and 14 to 16 biometric because 13 is tested first, and above
    ''' 16 other.
    ''' </summary>
    Private Function RetornarTipoPeriferico(ByVal ReaderID As Integer) As TiposPerifericos

        If ReaderID <= 6 Then

            Return TiposPerifericos.Proximidade

        ElseIf ReaderID <= 9 Then

            Return TiposPerifericos.Barras

        ElseIf ReaderID = 13 Then

            Return TiposPerifericos.Teclado

        ElseIf ReaderID <= 16 Then

            Return TiposPerifericos.Biometria

        Else

            Return TiposPerifericos.Outros

        End If

    End Function

    ''' <summary>
    ''' Classifies an event ID as denied, granted or neither; the lists are rebuilt on every call,
    ''' and the denied list is searched first, so it would win if an ID appeared in both.
    ''' </summary>
    Private Function RetornarTipoAcessoOffline(ByVal args As EventMessage) As TipoAcesso

        Dim eventosAcessoNegado As New List(Of EventMessageType)
        Dim eventosAcessoLiberado As New List(Of EventMessageType)
        eventosAcessoNegado.Add(EventMessageType.AccessDeniedCrdFwr)
        eventosAcessoNegado.Add(EventMessageType.AccessDeniedCrdOufW)
        eventosAcessoNegado.Add(EventMessageType.AccessDeniedInvalidSc)
        eventosAcessoNegado.Add(EventMessageType.AccessDeniedNoAuth)
        eventosAcessoNegado.Add(EventMessageType.AccessDeniedNotScdCrd)
        eventosAcessoNegado.Add(EventMessageType.AccessDeniedSchNAcc)
        eventosAcessoNegado.Add(EventMessageType.AccessDeniedSpvisedCr)
        eventosAcessoNegado.Add(EventMessageType.AccessDeniedSysLkdCrd)
        eventosAcessoNegado.Add(EventMessageType.AlineSensBlock)
        eventosAcessoNegado.Add(EventMessageType.AntiPassBack)
        eventosAcessoNegado.Add(EventMessageType.BiometricAlm)
        eventosAcessoNegado.Add(EventMessageType.CardNotReleased)
        eventosAcessoNegado.Add(EventMessageType.ForceAlarm)
        eventosAcessoNegado.Add(EventMessageType.Intrusion)
        eventosAcessoNegado.Add(EventMessageType.ManDisabledCrd)
        eventosAcessoNegado.Add(EventMessageType.SecCrdAuthFail)
        eventosAcessoNegado.Add(EventMessageType.SecCrdDifRdr)
        eventosAcessoNegado.Add(EventMessageType.SecCrdPswChgFail)
        eventosAcessoNegado.Add(EventMessageType.SuperTimeOut)
        eventosAcessoNegado.Add(EventMessageType.TamperAlarmStart)
        eventosAcessoNegado.Add(EventMessageType.TamperAlarmEnd)
        eventosAcessoNegado.Add(EventMessageType.FalseFinger)
        eventosAcessoNegado.Add(EventMessageType.VehicleNotReleased)

        eventosAcessoLiberado.Add(EventMessageType.AccessGranted)
        eventosAcessoLiberado.Add(EventMessageType.BreakInDoor)
        eventosAcessoLiberado.Add(EventMessageType.CrdWrtChg)
        eventosAcessoLiberado.Add(EventMessageType.OverSpdCrd)
        eventosAcessoLiberado.Add(EventMessageType.SysUnlkCrd)
        eventosAcessoLiberado.Add(EventMessageType.FiftlContactCrd)
        eventosAcessoLiberado.Add(EventMessageType.FiftlContactSup)
        eventosAcessoLiberado.Add(EventMessageType.ManUnlkCrd)
        eventosAcessoLiberado.Add(EventMessageType.SpvisedCrdAuth)
        eventosAcessoLiberado.Add(EventMessageType.LessenManReq)

        If eventosAcessoNegado.FindIndex(Function(evento) evento = args.EventID) <> -1 Then

            Return TipoAcesso.AcessoNegado

        ElseIf eventosAcessoLiberado.FindIndex(Function(evento) evento = args.EventID) <> -1 Then

            Return TipoAcesso.AcessoLiberado

        Else

            ' Nenhum makes RetornarEstruturaDadosAcesso discard the event.
            Return TipoAcesso.Nenhum

        End If

    End Function

    ''' <summary>
    ''' Rebuilds the card number from the first five bytes, highest first, so {0, 0, 0, 4, 210}
    ''' gives 1234; fewer than five bytes raise an index error.
    ''' </summary>
    Private Function RetornarNumeroCartao(ByVal bytes As Byte()) As Long
        Dim retorno As Long
        retorno = bytes(4)
        retorno += (bytes(3) * 256)
        retorno += (bytes(2) * 65536)
        ' The two highest bytes are widened to Long before multiplying so the products cannot
        ' overflow Integer.
        retorno += (bytes(1) * CLng(16777216))
        retorno += (bytes(0) * CLng(4294967296))

        Return retorno
    End Function

    ''' <summary>
    ''' Sends the configuration up to three times. It returns True once the device clears the
    ''' EnviandoConfiguracoes pendency, and False on any send or wait failure or if the pendency is
    ''' still set after the third try.
    ''' </summary>
    Private Function EnviarConfiguracoesParaEquipamento(ByVal codigoEquipamento As Integer,
                                                        ByVal configuracoesEquipamento As DadosConfiguracoes) As Boolean

        Dim comandoEnviarConfiguracoes As ConfigFirmware = configuracoesEquipamento.ToConfigFirmware()

        CriarPendencia(codigoEquipamento, Pendencia.EnviandoConfiguracoes)

        ' A pendency still present after a successful wait just starts the next attempt with the
        ' same command.
        For tentativa As Integer = 0 To 2

            If Not EnviarComando(codigoEquipamento, comandoEnviarConfiguracoes) = RetornoComando.Ok Then
                Return False
            End If

            If Not AguardarRespostaComunicacao(codigoEquipamento, Pendencia.EnviandoConfiguracoes, 60000) Then
                Return False
            End If

            If Not TemPendencia(codigoEquipamento, Pendencia.EnviandoConfiguracoes) Then
                'Verificando o equipamento apos 5 segundos
                Threading.Thread.Sleep(TIME_OUT_IS_ALIVE)
                Exit For
            End If

            If tentativa = 2 Then
                Return False
            End If

        Next

        ' Reached only through Exit For, which means the device confirmed the configuration.
        RemoverPendencia(codigoEquipamento, Pendencia.EnviandoConfiguracoes)

        Return True

    End Function

#End Region

    ''' <summary>
    ''' Turns a DeviceStatusResp into translated Informação/Valor rows, appended in the order
    ''' written, and then clears the ReceberStatus pendency.
    ''' </summary>
    Private Sub ReceberStatusEquipamento(ByVal args As MessageReceivedArgs)

        Dim dadosStatus As DeviceStatusResp = args.Msg
        Dim LinhaEquipamentoStatus As DataRow
        Dim equipamento As Integer = args.Msg.DeviceID
        Dim dataVerao As DateTime = CDate("01/01/1970")
        Dim dataInicioVerao As DateTime
        Dim dataFimVerao As DateTime
        Dim dataUltimoUpdate As DateTime

        ' The summer-time bounds arrive as day counts from 01/01/1970, so 365 gives 01/01/1971.
        dataInicioVerao = dataVerao.AddDays(dadosStatus.InitSummerTime)
        dataFimVerao = dataVerao.AddDays(dadosStatus.EndSummerTime)

        'Preenchendo tabela
        LinhaEquipamentoStatus = CriarLinhaStatus(equipamento, TipoStatusReceber.StatusEquipamento)

        LinhaEquipamentoStatus("Informação") = _sessao.TraduzPalavra("Versão Firmware", False, False)
        LinhaEquipamentoStatus("Valor") = dadosStatus.FirmwareVersion(0).ToString() + "." +
                                          dadosStatus.FirmwareVersion(1).ToString() + "." +
                                          dadosStatus.FirmwareVersion(2).ToString() + "." +
                                          dadosStatus.FirmwareVersion(3).ToString()

        AdicionarLinhaStatus(equipamento, TipoStatusReceber.StatusEquipamento, LinhaEquipamentoStatus)

        LinhaEquipamentoStatus = CriarLinhaStatus(equipamento, TipoStatusReceber.StatusEquipamento)
        LinhaEquipamentoStatus("Informação") = _sessao.TraduzPalavra("Último update da Firmware", False, False)
        LinhaEquipamentoStatus("Valor") = dadosStatus.LastFirmwareUpdate.ToString()

        AdicionarLinhaStatus(equipamento, TipoStatusReceber.StatusEquipamento, LinhaEquipamentoStatus)

        LinhaEquipamentoStatus = CriarLinhaStatus(equipamento, TipoStatusReceber.StatusEquipamento)
        LinhaEquipamentoStatus("Informação") = _sessao.TraduzPalavra("Fuso Horário", False, False)
        ' Gmt is in minutes and is shown in hours: -180 displays as -3.
        LinhaEquipamentoStatus("Valor") = (dadosStatus.Gmt / 60).ToString()

        AdicionarLinhaStatus(equipamento, TipoStatusReceber.StatusEquipamento, LinhaEquipamentoStatus)

        LinhaEquipamentoStatus = CriarLinhaStatus(equipamento, TipoStatusReceber.StatusEquipamento)
        LinhaEquipamentoStatus("Informação") = _sessao.TraduzPalavra("Última configuração", False, False)

        ' The last configuration time is moved to local time by Gmt minutes, and gains one more
        ' hour when it falls inside the summer-time window, bounds included.
        dataUltimoUpdate = dadosStatus.LastConfUpdate.AddMinutes(dadosStatus.Gmt)

        If dataUltimoUpdate >= dataInicioVerao AndAlso dataUltimoUpdate <= dataFimVerao Then
            dataUltimoUpdate = dataUltimoUpdate.AddHours(1)
        End If

        LinhaEquipamentoStatus("Valor") = dataUltimoUpdate.ToString()

        AdicionarLinhaStatus(equipamento, TipoStatusReceber.StatusEquipamento, LinhaEquipamentoStatus)

        LinhaEquipamentoStatus = CriarLinhaStatus(equipamento, TipoStatusReceber.StatusEquipamento)
        LinhaEquipamentoStatus("Informação") = _sessao.TraduzPalavra("Início horário de verão", False, False)

        ' A start date that formats as 01/01/1974 is displayed as an empty value.
        If dataInicioVerao.ToString("dd/MM/yyyy") = "01/01/1974" Then
            LinhaEquipamentoStatus("Valor") = ""
        Else
            LinhaEquipamentoStatus("Valor") = dataInicioVerao.ToString("dd/MM/yyyy")
        End If

        AdicionarLinhaStatus(equipamento, TipoStatusReceber.StatusEquipamento, LinhaEquipamentoStatus)

        LinhaEquipamentoStatus = CriarLinhaStatus(equipamento, TipoStatusReceber.StatusEquipamento)
        LinhaEquipamentoStatus("Informação") = _sessao.TraduzPalavra("Fim horário de verão", False, False)

        If dataFimVerao.ToString("dd/MM/yyyy") = "01/01/1974" Then
            LinhaEquipamentoStatus("Valor") = ""
        Else
            LinhaEquipamentoStatus("Valor") = dataFimVerao.ToString("dd/MM/yyyy")
        End If

        AdicionarLinhaStatus(equipamento, TipoStatusReceber.StatusEquipamento, LinhaEquipamentoStatus)

        LinhaEquipamentoStatus = CriarLinhaStatus(equipamento, TipoStatusReceber.StatusEquipamento)
        LinhaEquipamentoStatus("Informação") = _sessao.TraduzPalavra("IP Equipamento", False, False)
        LinhaEquipamentoStatus("Valor") = dadosStatus.DeviceIP(0).ToString() + "." +
                                          dadosStatus.DeviceIP(1).ToString() + "." +
                                          dadosStatus.DeviceIP(2).ToString() + "." +
                                          dadosStatus.DeviceIP(3).ToString()

        AdicionarLinhaStatus(equipamento, TipoStatusReceber.StatusEquipamento, LinhaEquipamentoStatus)

        LinhaEquipamentoStatus = CriarLinhaStatus(equipamento, TipoStatusReceber.StatusEquipamento)
        LinhaEquipamentoStatus("Informação") = _sessao.TraduzPalavra("Emergência", False, False)
        LinhaEquipamentoStatus("Valor") = dadosStatus.Emergency.ToString()

        AdicionarLinhaStatus(equipamento, TipoStatusReceber.StatusEquipamento, LinhaEquipamentoStatus)

        LinhaEquipamentoStatus = CriarLinhaStatus(equipamento, TipoStatusReceber.StatusEquipamento)
        LinhaEquipamentoStatus("Informação") = _sessao.TraduzPalavra("ID Equipamento", False, False)
        LinhaEquipamentoStatus("Valor") = dadosStatus.DeviceId.ToString()

        AdicionarLinhaStatus(equipamento, TipoStatusReceber.StatusEquipamento, LinhaEquipamentoStatus)

        LinhaEquipamentoStatus = CriarLinhaStatus(equipamento, TipoStatusReceber.StatusEquipamento)
        LinhaEquipamentoStatus("Informação") = _sessao.TraduzPalavra("Leitoras", False, False)
        ' Reader block values are listed separated by semicolons, for example "0;1;0".
        LinhaEquipamentoStatus("Valor") = String.Join(";", dadosStatus.ReaderBlock.Select(Function(num) num.ToString()))

        AdicionarLinhaStatus(equipamento, TipoStatusReceber.StatusEquipamento, LinhaEquipamentoStatus)

        RemoverPendencia(equipamento, Pendencia.ReceberStatus)

    End Sub

    ''' <summary>
    ''' Adds one row listing the digital input states separated by semicolons, such as "1;0;1", and
    ''' clears the ReceberStatusEntradasDigitais pendency.
    ''' </summary>
    Private Sub ReceberStatusEntradasDigitais(ByVal args As MessageReceivedArgs)
        Dim dadosStatus As DigitalInStatusResp = args.Msg
        Dim LinhaEquipamentoStatus As DataRow
        Dim equipamento As Integer = args.Msg.DeviceID

        LinhaEquipamentoStatus = CriarLinhaStatus(equipamento, TipoStatusReceber.StatusEquipamento)
        LinhaEquipamentoStatus("Informação") = _sessao.TraduzPalavra("Estado", False, False) + " " + _sessao.TraduzPalavra("Entradas Digitais", False, False)
        LinhaEquipamentoStatus("Valor") = String.Join(";", dadosStatus.InStatus.Select(Function(num) num.ToString()))

        AdicionarLinhaStatus(equipamento, TipoStatusReceber.StatusEquipamento, LinhaEquipamentoStatus)

        RemoverPendencia(equipamento, Pendencia.ReceberStatusEntradasDigitais)
    End Sub

    ''' <summary>
    ''' Adds one row listing the digital output and solenoid states separated by semicolons, and
    ''' clears the ReceberStatusSaidasDigitais pendency.
    ''' </summary>
    Private Sub ReceberStatusSaidasDigitais(ByVal args As MessageReceivedArgs)
        Dim dadosStatus As DigitalOutStatusResp = args.Msg
        Dim LinhaEquipamentoStatus As DataRow
        Dim equipamento As Integer = args.Msg.DeviceID

        LinhaEquipamentoStatus = CriarLinhaStatus(equipamento, TipoStatusReceber.StatusEquipamento)
        LinhaEquipamentoStatus("Informação") = _sessao.TraduzPalavra("Estado", False, False) + " " +
                                               _sessao.TraduzPalavra("Saídas Digitais", False, False) +
                                               " / " + _sessao.TraduzPalavra("Solenóides", False, False)
        LinhaEquipamentoStatus("Valor") = String.Join(";", dadosStatus.OutStatus.Select(Function(num) num.ToString()))

        AdicionarLinhaStatus(equipamento, TipoStatusReceber.StatusEquipamento, LinhaEquipamentoStatus)

        RemoverPendencia(equipamento, Pendencia.ReceberStatusSaidasDigitais)
    End Sub

#End Region
End Class
