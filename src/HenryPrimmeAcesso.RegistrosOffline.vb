' Talks to an access device over TCP: it collects stored access records in batches and
' acknowledges them, opens and closes the link, clears a list, sends user records, and runs the
' online loop. FazPoolingOnline drives most of it. It keeps the link up through Conectar and reads
' one frame per pass. Access frames become events raised on new threads through DadosPoolingOnline
' objects. Any pending _online_resposta goes back under the index of the last frame read, and the
' link is checked with pings and a periodic status query. IsConnected, mySTREAM, myCLIENT and
' myLISTENER are shared: Conectar and Desconectar set them and the loop reads them. Command text
' puts "+" between a count and the body, "]" between items and "[" between fields.
Imports System.Text
Imports System.Threading
Imports System.Net.Sockets

Partial Public Class HenryPrimmeAcesso
    Implements IEquipamentoOffline

    ''' <summary>
    ''' Number of records asked for in each collection request; it goes into the command text as
    ''' "50".
    ''' </summary>
    Private Const DIVISAO_PACOTE_ENVIO_PRIMME As Byte = 50
    ''' <summary>
    ''' Used in LerRegistrosOffline as the minimum length of the first record of a reply; a shorter
    ''' one is treated as a failed read.
    ''' </summary>
    Private Const DIVISAO_PACOTE_ENVIO_ARGOS As Byte = 10

#Region "Leitura de Registros Offline"

    ''' <summary>
    ''' Requests one batch of stored records, parses each into stuDADOSOFFLINE, and stores it in
    ''' both oArquivo and _registrosOffline. For models other than ARGOS and PRIMMESF it then
    ''' acknowledges the batch. indice_inicial is ByRef and holds the index of the last record
    ''' parsed on return, so a caller can pass it back to ask ARGOS or PRIMMESF for the following
    ''' batch.
    ''' </summary>
    Private Function LerRegistrosOffline(ByVal stEquip As Equipamentos.stuEQUIPAMENTO,
                                         ByRef oArquivo As ArquivoDeBatidas,
                                         cfgREL As sDadosConfigs,
                                         ByRef indice_inicial As Long) As stuRESPOSTA_OFFLINE

        Dim stRet As New stuRESPOSTA_OFFLINE
        Dim stLeitura As New sDadosLeitura
        Dim mens_comando As New StringBuilder
        Dim pares As List(Of Long) = New List(Of Long)

        Try

            mens_comando.Length = 0

            ' ARGOS and PRIMMESF are asked for records from a given index, e.g. index 120 gives
            ' "T]50]120". Other models get "C]50]0" and depend on the acknowledgement sent by
            ' ResponderLeituraOffline.
            If cfgREL.Modelo = TiposModelo.ARGOS OrElse
               cfgREL.Modelo = TiposModelo.PRIMMESF Then

                mens_comando.Append("T]")
                mens_comando.Append(DIVISAO_PACOTE_ENVIO_PRIMME.ToString)
                mens_comando.Append("]")
                mens_comando.Append(indice_inicial)

            Else
                mens_comando.Append("C]")
                mens_comando.Append(DIVISAO_PACOTE_ENVIO_PRIMME.ToString)
                mens_comando.Append("]0")
            End If

            stRet = EnviaComandoPadrao(stEquip, mens_comando.ToString, PC_CMD_RECEBER_REGISTROS, stLeitura, False,
                              "01")

            If stRet.ErroComunicacao Then
                stRet.ErroComunicacao = True
                ' Replaces whatever message came back with the generic communication-error text.
                stRet.MensagemErro = RetornaMensagemErro(ResultadosComunicacao.HouveErroComunicacao)
                Return stRet
            End If

            mens_comando.Length = 0

            ' Copies the reply as characters, leaving out the last two bytes of the buffer.
            For i As Integer = 0 To stLeitura.BufferComu.Length - 3
                mens_comando.Append(Chr(stLeitura.BufferComu(i)))
            Next

            ' Records are separated by "]". The first one still carries the header up to its last
            ' "+", which is cut off so that retorno(0) starts at the first record's own fields.
            Dim retorno() As String = mens_comando.ToString.Split("]")
            Dim posicao = retorno(0).LastIndexOf("+"c)
            retorno(0) = retorno(0).Substring(posicao + 1)

            ' A first record shorter than 10 characters, an empty reply included, ends the read
            ' with error code "240"; nothing is stored or acknowledged.
            If retorno(0).Length < DIVISAO_PACOTE_ENVIO_ARGOS Then
                myUltimoCodigoErro = "240"
                stRet.ErroComunicacao = True
                Return stRet
            End If

            For regs As Integer = 0 To retorno.Length - 1

                ' Fields are split on "[": 0 index, 1 event code, 2 matricula, 3 date and time, 4
                ' direction, 6 peripheral and 7 an optional expired flag. A record with fewer than
                ' six fields is skipped and its index is not acknowledged.
                Dim dados() As String = retorno(regs).Split("[")

                If dados.Length < 6 Then Continue For

                Dim event_code As Byte
                Dim registro_expirado As Byte
                Dim periferico As Byte

                Dim registro As New stuDADOSOFFLINE

                With registro
                    .TipoEvento = TiposEventoRegsOffline.RegistroOffline
                    .Funcao = 255
                    .Confirmado = True
                    .TipoRegistro = TiposRegistroAcesso.Registro
                    .EquipamentoCodigo = stEquip.Codigo
                    .EquipamentoID = stEquip.ID

                    ' A non-numeric index leaves 0 in indice_inicial, and 0 is queued. The index
                    ' is queued before the expired and event-code checks, so skipped records are
                    ' still acknowledged.
                    Long.TryParse(dados(0), indice_inicial)
                    pares.Add(indice_inicial)

                    event_code = CByte(dados(1))

                    ' Only records with an eighth field can be expired; a value of 1 drops the
                    ' record.
                    If dados.Length > 7 Then
                        registro_expirado = CByte(dados(7))
                        If registro_expirado = 1 Then
                            Continue For
                        End If
                    End If

                    'Ignora eventos que não são registros válidos
                    If Not VerificaCodigoEvento(registro, stEquip, event_code) Then
                        Continue For
                    End If

                    ' The date comes from the first ten characters through CDate, using the
                    ' current culture, and the time from characters 11 to 18. The field therefore
                    ' needs at least 19 characters, with one separator between date and time.
                    .Data = CDate(dados(3).Substring(0, 10))
                    .Hora = dados(3).Substring(11, 8)
                    .Matricula = dados(2)

                    ' 1 means Entrada and 2 means Saida. Any other value keeps the Registro type
                    ' set above.
                    Select Case CByte(dados(4))
                        Case 1
                            .TipoRegistro = TiposRegistroAcesso.Entrada
                        Case 2
                            .TipoRegistro = TiposRegistroAcesso.Saida
                    End Select

                    periferico = CByte(dados(6))

                    ' Peripheral codes map as follows: 0 none, 1 or 6 reader 1, 2 or 7 reader 2, 4
                    ' keypad, 3, 5 or 8 biometric, anything else Outros. For a reader, the kind
                    ' comes from its Leitor configuration, and a configuration not listed leaves
                    ' TipoPeriferico at its default.
                    If periferico = 0 Then
                        .TipoPeriferico = TiposPerifericos.NaoInformado
                    ElseIf periferico = 1 Or periferico = 6 Then
                        If cfgREL.Leitor1.Configuracao = ConfiguracoesLeitores.CodigoDeBarras Or
                           cfgREL.Leitor1.Configuracao = ConfiguracoesLeitores.BarrasMifare Or
                           cfgREL.Leitor1.Configuracao = ConfiguracoesLeitores.BarrasWiegandEMifare Then
                            .TipoPeriferico = TiposPerifericos.Barras
                        ElseIf cfgREL.Leitor1.Configuracao = ConfiguracoesLeitores.Mifare Then
                            .TipoPeriferico = TiposPerifericos.Mifare
                        ElseIf cfgREL.Leitor1.Configuracao = ConfiguracoesLeitores.AbatrackII Or
                           cfgREL.Leitor1.Configuracao = ConfiguracoesLeitores.ProximidadeEBarras Or
                           cfgREL.Leitor1.Configuracao = ConfiguracoesLeitores.Wiegand Or
                           cfgREL.Leitor1.Configuracao = ConfiguracoesLeitores.WigandMifare Then
                            .TipoPeriferico = TiposPerifericos.Proximidade
                        End If
                    ElseIf periferico = 2 Or periferico = 7 Then
                        If cfgREL.Leitor2.Configuracao = ConfiguracoesLeitores.CodigoDeBarras Or
                           cfgREL.Leitor2.Configuracao = ConfiguracoesLeitores.BarrasMifare Or
                           cfgREL.Leitor2.Configuracao = ConfiguracoesLeitores.BarrasWiegandEMifare Then
                            .TipoPeriferico = TiposPerifericos.Barras
                        ElseIf cfgREL.Leitor2.Configuracao = ConfiguracoesLeitores.Mifare Then
                            .TipoPeriferico = TiposPerifericos.Mifare
                        ElseIf cfgREL.Leitor2.Configuracao = ConfiguracoesLeitores.AbatrackII Or
                           cfgREL.Leitor2.Configuracao = ConfiguracoesLeitores.ProximidadeEBarras Or
                           cfgREL.Leitor2.Configuracao = ConfiguracoesLeitores.Wiegand Or
                           cfgREL.Leitor2.Configuracao = ConfiguracoesLeitores.WigandMifare Then
                            .TipoPeriferico = TiposPerifericos.Proximidade
                        End If
                    ElseIf periferico = 4 Then
                        .TipoPeriferico = TiposPerifericos.Teclado
                    ElseIf periferico = 3 Or periferico = 5 Or periferico = 8 Then
                        .TipoPeriferico = TiposPerifericos.Biometria
                    Else
                        .TipoPeriferico = TiposPerifericos.Outros
                    End If

                End With

                ' The exit flag passed here is True only for Saida; Entrada and plain Registro
                ' both pass False.
                oArquivo.InsereRegistro(registro.Matricula,
                                        registro.Data,
                                        registro.Hora,
                                        registro.TipoRegistro = TiposRegistroAcesso.Saida,
                                        registro.EquipamentoID,
                                        registro.Funcao,
                                        False,
                                        registro.Negado,
                                        registro.Confirmado,
                                        registro.TipoPeriferico)
                _registrosOffline.Add(registro)

            Next

        Catch ex As Exception
            ' A parse or conversion error ends the batch here. Records already added stay in
            ' oArquivo and _registrosOffline, but no acknowledgement is sent.
            stRet.ErroComunicacao = True
            stRet.MensagemErro = _sessao.TraduzPalavra("Houve um erro inesperado", False, False) & " " & ex.Message

            GravaErro(_sessao, ex)
            Return stRet
        End Try

        ' The acknowledgement goes out only for models other than ARGOS and PRIMMESF, and only
        ' with at least one index; its result is not checked.
        If cfgREL.Modelo <> TiposModelo.ARGOS And pares.Count <> 0 AndAlso
            cfgREL.Modelo <> TiposModelo.PRIMMESF Then ResponderLeituraOffline(pares)

        Return stRet

    End Function

    ''' <summary>
    ''' Builds "count+index]index..." from the collected indexes, e.g. 15, 16 and 17 give
    ''' "3+15]16]17", and sends it as the acknowledgement.
    ''' </summary>
    Private Function ResponderLeituraOffline(ByVal listaRegistrosColetados As List(Of Long)) As stuRESPOSTA_OFFLINE

        Dim stRet As New stuRESPOSTA_OFFLINE
        Dim mens_comando As New StringBuilder
        Dim stLeitura As New sDadosLeitura

        mens_comando.Append(listaRegistrosColetados.Count)
        mens_comando.Append("+"c)

        For Each par As Long In listaRegistrosColetados
            mens_comando.Append(par.ToString)
            mens_comando.Append("]"c)
        Next

        ' Drops the separator left after the last index. An empty list gives "0+", which ends in
        ' "+" and is sent unchanged.
        If mens_comando.ToString(mens_comando.Length - 1, 1) = "]" Then
            mens_comando.Remove(mens_comando.Length - 1, 1)
        End If

        stRet = EnviaComandoPadrao(Nothing, mens_comando.ToString, PC_CMD_ENVIAR_REGISTROS_COLETADOS, stLeitura, False,
                                   PC_ERRO_VAZIO)

        Return stRet

    End Function

#End Region

    ''' <summary>
    ''' Opens the link in one of two ways. In Cliente mode it listens, so the device connects to
    ''' this machine; otherwise it connects out to the device. It then waits for IsConnected, which
    ''' this method resets but never sets to true. The wait ends when IsConnected turns true, after
    ''' myTIMEOUT seconds, or when _op_cancelada is set.
    ''' </summary>
    Private Function Conectar(ByVal dadosEquipamento As Equipamentos.stuEQUIPAMENTO) As ResultadoConectar

        Dim conectou As Boolean = False
        Dim cfgREL As sDadosConfigs = RetornaConfig(dadosEquipamento.Config)
        myREMOTE_IP = dadosEquipamento.IP
        myREMOTE_PORT = cfgREL.PortaTCP

        ' Clears any cancellation left from an earlier attempt so that the wait loop below can
        ' run.
        _op_cancelada = False

        ModoConexao = cfgREL.ModoTcp

        If myREMOTE_IP.Trim.Length = 0 Then Return ResultadoConectar.IPNaoInformado
        If myREMOTE_PORT = 0 Then Return ResultadoConectar.PortaNaoInformada

        IsConnected = False

        ' The listener binds all local addresses on the configured port. An existing listener is
        ' closed first through Desconectar, which also releases the stream and client.
        If cfgREL.ModoTcp = ModoTCP.Cliente Then
            If myLISTENER IsNot Nothing Then
                Desconectar()
            End If

            myLISTENER = New TcpListener(Net.IPAddress.Any, myREMOTE_PORT)
        Else
            ' Unless ICMP is disabled in the configuration, a failed ping returns before any
            ' client is created.
            If Not cfgREL.DesativarICMP AndAlso Not FazPing(dadosEquipamento.IP, 3, PING_TIMEOUT) Then Return ResultadoConectar.FalhaAoConectar

            If myCLIENT IsNot Nothing Then
                Desconectar()
            End If

            myCLIENT = New TcpClient()

        End If

        Try 'Tenta Conectar

            If cfgREL.ModoTcp = ModoTCP.Cliente Then
                myLISTENER.Start()
                myLISTENER.BeginAcceptTcpClient(AddressOf SocketAccepted, Nothing)
            Else
                myCLIENT.BeginConnect(myREMOTE_IP, myREMOTE_PORT, AddressOf SocketAccepted, Nothing)
            End If

            ' Polls every 50 ms; with myTIMEOUT 5 that is about 100 checks before giving up.
            Dim horaInicio As Date = Now

            While Not IsConnected

                Thread.Sleep(50)

                Dim horaAgora As Date = Now
                'Verifica TIMEOUT
                If horaAgora.Subtract(horaInicio).TotalSeconds >= myTIMEOUT Then Exit While
                If _op_cancelada Then Exit While

            End While

            If IsConnected Then conectou = True

            ' The read timeout is three times the write timeout: myTIMEOUT 5 gives 15000 ms for
            ' reads and 5000 ms for writes.
            If myCLIENT IsNot Nothing Then
                mySTREAM = myCLIENT.GetStream()
                mySTREAM.ReadTimeout = myTIMEOUT * 1000 * 3
                mySTREAM.WriteTimeout = myTIMEOUT * 1000
            End If

        Catch ex As Exception
            ' Any socket error counts as a failure. The listener or client stays assigned until
            ' the next Desconectar.
            conectou = False
        End Try

        If conectou Then
            Return ResultadoConectar.OK
        Else
            Return ResultadoConectar.FalhaAoConectar
        End If

    End Function

    ''' <summary>
    ''' Closes the stream, then the client, then the listener. It clears all three along with
    ''' IsConnected so that the next Conectar builds new objects.
    ''' </summary>
    Private Sub Desconectar()

        Try
            'Verifica se a variável STREAM está Nula, e já foi inicializada
            If mySTREAM IsNot Nothing Then
                'Fecha a conexão
                mySTREAM.Close()
                mySTREAM.Dispose()
            End If

            If myCLIENT IsNot Nothing Then
                myCLIENT.Close()
            End If

            If myLISTENER IsNot Nothing Then
                myLISTENER.Stop()
            End If

            mySTREAM = Nothing
            myCLIENT = Nothing
            myLISTENER = Nothing
            IsConnected = False

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Sends the fixed text "1+L" under the given message index and returns the standard reply
    ''' without checking its content.
    ''' </summary>
    Private Function LimparLista(ByVal INDICE_MENSAGEM As String) As stuRESPOSTA_OFFLINE

        Dim stRet As New stuRESPOSTA_OFFLINE
        Dim stLeitura As New sDadosLeitura
        Dim mens_comando As String = "1+L"

        stRet = EnviaComandoPadrao(Nothing, mens_comando, INDICE_MENSAGEM, stLeitura, False, PC_ERRO_VAZIO)

        Return stRet

    End Function

    ''' <summary>
    ''' Online loop that runs until _online_parar is set. Each 100 ms pass does these steps in
    ''' order: reconnect, optional offline collection, state-change notice, read at most one frame,
    ''' send any pending reply, ping, and a periodic status check. Exceptions are raised as
    ''' GerouException and the loop goes on.
    ''' </summary>
    Private Sub FazPoolingOnline()

        Dim _conexaoOk_Last As Boolean
        Dim pooling As New DadosPoolingOnline()
        pooling.Driver = Me

        Dim mensagemComando As String = ""
        pooling.TextoRecebido = New System.Text.StringBuilder
        Dim stLeitura As sDadosLeitura
        Dim i As Integer
        Dim status As stuRESPOSTA_OFFLINE
        Dim _qT As String = ""
        Dim ut_check As DateTime
        ' Starting at MinValue makes the first ping happen on the first connected pass.
        Dim ultimoPingOk As DateTime = DateTime.MinValue

        ut_check = Now

        Do

            Threading.Thread.Sleep(100)

            ' While another part of the driver uses the link, the loop only reports that it is
            ' paused, and it does not check _online_parar during that time.
            If _comunicandoServidor Then
                _onlineParado = True
                Continue Do
            End If

            If _online_parar Then Exit Do

            Try

                If Not IsConnected Then
                    Conectar(_online_equip)
                End If

                ' The flag requests one offline collection and is cleared once that collection
                ' returns.
                If _iniciarColetaOff Then
                    RecebeRegistrosOffline(_online_equip, True)
                    _iniciarColetaOff = False
                End If

                ' On a connection change, aviso.Quantidade is set to "1" for ARGOS and PRIMMESF.
                ' For other models it gets the device's count of uncollected records, or "0" when
                ' none comes back. Then aviso.DispararRegistrosOffline runs on its own thread.
                If _conexaoOk_Last <> IsConnected Then
                    Dim aviso As New DadosPoolingOnline.AvisoRegistrosOffline
                    aviso.Pooling = pooling
                    aviso.Quantidade = "0"

                    Dim cfgR As sDadosConfigs = RetornaConfig(Me._online_equip.Config)

                    If cfgR.Modelo = TiposModelo.ARGOS OrElse
                        cfgR.Modelo = TiposModelo.PRIMMESF Then
                        aviso.Quantidade = "1"
                    Else
                        RecebeStatusInterno(False, _online_equip, TiposStatus.QtdeRegistrosNaoColetados, aviso.Quantidade)

                        If String.IsNullOrEmpty(aviso.Quantidade) Then aviso.Quantidade = "0"
                    End If

                    Dim t As New Thread(AddressOf aviso.DispararRegistrosOffline)
                    t.Start()

                    _conexaoOk_Last = IsConnected

                    RaiseEvent MudouEstadoOnline(IsConnected, _online_equip.ID)
                End If

                'VERIFICA SE EXISTE ALGUMA COISA NA FILA PARA SER LIDA
                '##########################################################'
                If IsConnected AndAlso mySTREAM.DataAvailable Then

                    ' Reads only when bytes are waiting. A read error marks the link as down
                    ' further below.
                    stLeitura = ReadData()

                    If Not stLeitura.Erro Then

                        Dim aviso As New DadosPoolingOnline.AvisoRegistroOnline
                        aviso.Pooling = pooling

                        ut_check = Now
                        ' The first two bytes are the frame's message index, taken before
                        ' LimpaBufferResposta. They stay in mensagemComando so that the reply sent
                        ' below answers this frame.
                        mensagemComando = CStr(Chr(stLeitura.BufferComu(0))) & CStr(Chr(stLeitura.BufferComu(1)))

                        stLeitura.BufferComu = LimpaBufferResposta(stLeitura.BufferComu)

                        pooling.TextoRecebido.Length = 0
                        ' Leaves out the last two bytes, as LerRegistrosOffline does.
                        For i = 0 To stLeitura.BufferComu.Length - 3
                            pooling.TextoRecebido.Append(Chr(stLeitura.BufferComu(i)))
                        Next

                        Dim retorno() As String = pooling.TextoRecebido.ToString.Split("]")

                        aviso.Acesso = New sAcessoOnline

                        ' A first field of "0" is an access event. Any other reply goes to
                        ' aviso.DispararEventoOnline on its own thread.
                        If retorno(0) = "0" Then

                            ' Fields: 1 matricula, 2 date and time (left at its default if it does
                            ' not parse), 3 "2" for exit, 4 "1" for master, 5 peripheral code.
                            ' Unlike the offline mapping, an unlisted reader configuration counts
                            ' as Proximidade, and unknown codes leave Periferico unset.
                            aviso.Acesso.Matricula = retorno(1)
                            Date.TryParse(retorno(2), aviso.Acesso.DataHora)
                            aviso.Acesso.EhSaida = (retorno(3) = "2")
                            aviso.Acesso.EhMaster = (retorno(4) = "1")

                            aviso.Acesso.EquipamentoID = _online_equip.ID

                            If (retorno(5) = "5" Or retorno(5) = "8") Then
                                aviso.Acesso.Periferico = TiposPerifericos.Biometria
                            ElseIf (retorno(5) = "4") Then
                                aviso.Acesso.Periferico = TiposPerifericos.Teclado
                            ElseIf (retorno(5) = "1" Or retorno(5) = "6") Then
                                If _online_equip_config.Leitor1.Configuracao = ConfiguracoesLeitores.CodigoDeBarras Or
                                   _online_equip_config.Leitor1.Configuracao = ConfiguracoesLeitores.BarrasMifare Or
                                   _online_equip_config.Leitor1.Configuracao = ConfiguracoesLeitores.BarrasWiegandEMifare Then
                                    aviso.Acesso.Periferico = TiposPerifericos.Barras
                                ElseIf _online_equip_config.Leitor1.Configuracao = ConfiguracoesLeitores.Mifare Then
                                    aviso.Acesso.Periferico = TiposPerifericos.Mifare
                                Else
                                    aviso.Acesso.Periferico = TiposPerifericos.Proximidade
                                End If
                            ElseIf (retorno(5) = "2" Or retorno(5) = "7") Then
                                If _online_equip_config.Leitor2.Configuracao = ConfiguracoesLeitores.CodigoDeBarras Or
                                   _online_equip_config.Leitor2.Configuracao = ConfiguracoesLeitores.BarrasMifare Or
                                   _online_equip_config.Leitor2.Configuracao = ConfiguracoesLeitores.BarrasWiegandEMifare Then
                                    aviso.Acesso.Periferico = TiposPerifericos.Barras
                                ElseIf _online_equip_config.Leitor2.Configuracao = ConfiguracoesLeitores.Mifare Then
                                    aviso.Acesso.Periferico = TiposPerifericos.Mifare
                                Else
                                    aviso.Acesso.Periferico = TiposPerifericos.Proximidade
                                End If

                            End If

                            ' Matricula "-1" marks a frame that carries a biometric template.
                            ' Field 6 holds its length, and the raw characters start right after
                            ' the seventh "]". Example: for "0]-1]d]1]0]5]3]abc" the seventh "]"
                            ' comes just before "a", so with a length of 3 the template is the
                            ' codes of "abc".
                            If aviso.Acesso.Matricula = "-1" Then

                                Dim tamanhoTag As Integer = CInt(retorno(6))
                                Dim enviouDtT As Integer = -1
                                Dim quantosDT As Integer = 0

                                For u As Integer = 0 To pooling.TextoRecebido.ToString.Length - 1
                                    If pooling.TextoRecebido.ToString()(u) = "]" Then
                                        quantosDT += 1
                                    End If

                                    If quantosDT = 7 Then
                                        enviouDtT = u + 1
                                        Exit For
                                    End If
                                Next

                                Dim textoRecebido As String = pooling.TextoRecebido.ToString()

                                ' Rejects a negative length, a frame with fewer than seven "]",
                                ' and a length longer than the text after the start. The
                                ' FormatException reaches the Catch and is raised as
                                ' GerouException.
                                If enviouDtT < 0 OrElse tamanhoTag < 0 OrElse
                                   tamanhoTag > textoRecebido.Length - enviouDtT Then
                                    Throw New FormatException("Tamanho de biometria inválido")
                                End If

                                ' A length of 0 gives an empty array, and the copy loop below does
                                ' not run.
                                ReDim aviso.Acesso.Biometria(tamanhoTag - 1)

                                For bioB As Integer = 0 To tamanhoTag - 1
                                    ' Each character becomes its Asc code, so the template bytes
                                    ' are the character codes of the received text.
                                    aviso.Acesso.Biometria(bioB) = CByte(Asc(textoRecebido(enviouDtT + bioB)))
                                Next

                            End If

                            aviso.Acesso.IgnorarAmbosLadosVisitante = _online_equip_config.IgnorarAmbosLadosVisitantes

                            ' The event is raised on a new thread so that a slow handler does not
                            ' hold up the loop.
                            Dim t As New Thread(AddressOf aviso.DispararRegistroOnline)
                            t.Start()

                        Else

                            Dim t As New Thread(AddressOf aviso.DispararEventoOnline)
                            t.Start()

                        End If

                    Else
                        IsConnected = False
                    End If

                End If
                '##########################################################'

                'VERIFICA SE EXISTE ALGUMA RESPOSTA A SER ENVIADA, PARA ENVIAR E GARANTIR QUE O EQUIPAMENTO ESTÁ ON.
                '##########################################################'
                If IsConnected AndAlso Not String.IsNullOrEmpty(_online_resposta) Then

                    ' Reply frame: a header with PC_CMD_EVENTO_ONLINE and the index of the last
                    ' frame read, then "+", then _online_resposta character by character, then the
                    ' frame end.
                    Dim enviar_linha As New List(Of Byte)

                    MontaInicioBuffer(enviar_linha, PC_CMD_EVENTO_ONLINE, mensagemComando, PC_ERRO_VAZIO)
                    enviar_linha.Add(43) '"+"

                    For indice As Integer = 0 To _online_resposta.Length - 1
                        enviar_linha.Add(Asc(_online_resposta(indice)))
                    Next

                    MontaFimBuffer(enviar_linha)

                    ' Cleared before sending, so if SendData throws, the same reply is not sent
                    ' again.
                    _online_resposta = ""

                    SendData(enviar_linha.ToArray)

                    ' The device must answer the reply; a read error marks the link as down.
                    stLeitura = ReadData()

                    If stLeitura.Erro Then
                        IsConnected = False
                    End If

                End If
                '##########################################################'

                If IsConnected AndAlso Not _online_equip_config.DesativarICMP Then
                    Dim agora = Now
                    Dim diferenca = agora.Subtract(ultimoPingOk)
                    ' Pings at most once every 3 seconds. The timestamp is updated whether the
                    ' ping succeeds or fails.
                    If diferenca.TotalSeconds > 3 Then

                        If Not FazPing(_online_equip.IP, 3, PING_TIMEOUT) Then
                            IsConnected = False
                        End If

                        ultimoPingOk = Now

                    End If
                End If

                If IsConnected Then

                    Dim agora = Now
                    Dim diferenca = agora.Subtract(ut_check)
                    ' When neither a frame nor a check has come for over a minute (ut_check is
                    ' reset by both), a total-records status query tests the link.
                    If diferenca.TotalMinutes > 1 Then

                        status = RecebeStatusInterno(False, _online_equip, TiposStatus.QtdeRegistrosTotais, _qT)

                        If status.ErroComunicacao Then
                            IsConnected = False
                        End If

                        ut_check = Now

                    End If

                End If

                ' Reports a change caused during this pass (read error, failed ping or failed
                ' status query) without waiting for the next pass.
                If _conexaoOk_Last <> IsConnected Then

                    _conexaoOk_Last = IsConnected
                    RaiseEvent MudouEstadoOnline(IsConnected, _online_equip.ID)

                End If

            Catch ex As Exception

                RaiseEvent GerouException(ex)

            End Try

            If _online_parar Then Exit Do

        Loop

        ' After the loop stops, the link is closed and offline is reported once more.
        Desconectar()
        RaiseEvent MudouEstadoOnline(False, _online_equip.ID)

    End Sub

    ''' <summary>
    ''' Builds one command for all users: "count+", then entries separated by "]", each
    ''' "action[indice[name[[quantity[references", with the validity field left empty. Example: a
    ''' PRIMMESF inclusion with Indice 7 and name N gives "1+I[7[N[[1[7". Per-user results are
    ''' parsed from the reply.
    ''' </summary>
    Private Function EnviaPessoas(pessoas() As sDadosUsuario) As stuRESPOSTA_OFFLINE

        Dim mensagemComando As New StringBuilder
        Dim stRet As New stuRESPOSTA_OFFLINE
        Dim stLeitura As New sDadosLeitura

        With mensagemComando
            .Length = 0

            .Append(pessoas.Length)
            .Append("+"c)

            For u As Integer = 0 To pessoas.Length - 1

                If u <> 0 Then
                    .Append("]"c)
                End If

                ' An action other than these three produces an entry with no action letter.
                If pessoas(u).Acao = TiposAcaoUsuario.Inclusao Then
                    .Append("I[")
                ElseIf pessoas(u).Acao = TiposAcaoUsuario.Alteracao Then
                    .Append("A[")
                ElseIf pessoas(u).Acao = TiposAcaoUsuario.Exclusao Then
                    .Append("E[")
                End If

                'Indice
                .Append(pessoas(u).Indice)
                .Append("["c)

                'Nome
                .Append(Tira_Acentos(pessoas(u).Nome))
                .Append("["c)

                'Validade (sem Validade)
                .Append("[")

                'Qt Referencias
                If ModeloEquipamento = TiposModelo.PRIMMESF Then
                    ' PRIMMESF always gets one reference, and that reference is the user's Indice.
                    .Append(1)
                Else
                    .Append(pessoas(u).QuantReferencias)
                End If

                'Referencias
                .Append("["c)
                If ModeloEquipamento = TiposModelo.PRIMMESF Then
                    .Append(pessoas(u).Indice)
                Else
                    .Append(pessoas(u).Referencias)
                End If
            Next

        End With

        stRet = EnviaComandoPadrao(Nothing, mensagemComando.ToString, PC_CMD_ENVIAR_USUARIO, stLeitura, False, PC_ERRO_VAZIO)

        ' The reply is parsed per user only when the exchange succeeded; otherwise stRet carries
        ' the communication error.
        If Not stRet.ErroComunicacao Then

            stRet = ProcessaRetornoDeLista(stLeitura.BufferComu, pessoas)

        End If

        Return stRet

    End Function

    ''' <summary>
    ''' What the online loop shares with the threads it starts: the driver and the text of the last
    ''' frame read. The nested classes raise the driver's events from those threads.
    ''' </summary>
    Private Class DadosPoolingOnline
        Public Driver As HenryPrimmeAcesso
        ''' <summary>
        ''' The loop refills this same builder for every frame, and DispararEventoOnline reads it
        ''' from its own thread.
        ''' </summary>
        Public TextoRecebido As StringBuilder

        ''' <summary>
        ''' Raises ExistemRegistrosOffline with the count in Quantidade.
        ''' </summary>
        Public Class AvisoRegistrosOffline
            Public Pooling As DadosPoolingOnline
            Public Quantidade As String

            Public Sub DispararRegistrosOffline()
                ' Copies the event's delegate field into a local before testing it, so the test
                ' and the call use the same handler list.
                Dim evento = Pooling.Driver.ExistemRegistrosOfflineEvent
                ' Quantidade is converted with CInt, so "0" raises the event with a count of zero.
                If evento IsNot Nothing Then evento(Pooling.Driver._online_equip.ID, CInt(Quantidade))
            End Sub
        End Class

        ''' <summary>
        ''' Raises RegistroOnline with the access in Acesso, or EventoOnline with the frame text.
        ''' </summary>
        Public Class AvisoRegistroOnline
            Public Pooling As DadosPoolingOnline
            Public Acesso As sAcessoOnline

            Public Sub DispararRegistroOnline()
                Dim evento = Pooling.Driver.RegistroOnlineEvent
                If evento IsNot Nothing Then evento(Acesso)
            End Sub

            Public Sub DispararEventoOnline()
                Dim evento = Pooling.Driver.EventoOnlineEvent
                ' The equipment ID and the text are read from the driver and the shared builder
                ' when this thread runs.
                If evento IsNot Nothing Then evento(Pooling.Driver._online_equip.ID, Pooling.TextoRecebido.ToString)
            End Sub
        End Class
    End Class

End Class
