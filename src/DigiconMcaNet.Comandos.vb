' Implements the device commands for a Digicon equipment driver, offline and online. Most offline
' operations follow one pattern: load the DLL with VerificarSeDllExiste, register the equipment
' with AdicionarEquipamentoOffline, Conectar, pause, send the command, and in Finally call
' Desconectar and RemoverEquipamentoOffline. Errors are reported through stuRESPOSTA_OFFLINE, with
' ErroComunicacao and a translated MensagemErro; _cancelou decides between the "cancelled" text
' and the failure text. Results from the device arrive through dictionaries keyed by equipment
' code, such as _dadosStatusEquipamentos and _dadosDigitaisEquipamentos, and through pendencies
' that the callers create and then wait on. The online part registers equipment, answers access
' events through _digiconServer.Execute, and runs a connection-test thread governed by
' _estaOnline.
Imports System.Threading
Imports Galnelia.Comum.Acesso
Imports Galnelia.Comum.DependenciaOnline
Imports Galnelia.Comum.Equipamentos
Imports Galnelia.Comum.Tipagens
Imports System.Text
Imports Galnelia.AcessoDados
Imports Galnelia.Comum.DigiconMcaNet.BloquearDesbloquearHorario

Partial Public Class DigiconMcaNet
    Implements IEquipamentoOffline
#Region "Constantes"

#End Region

#Region "Variáveis"

#End Region

#Region "Métodos"

#Region "Interface IEquipamentoOffline"

    ''' <summary>
    ''' Returns the status list table for one equipment, or Nothing when the DLL cannot be loaded,
    ''' the connection fails, or the send fails or throws. A null result therefore does not say
    ''' which step failed.
    ''' </summary>
    Public Function RetornarListaEquipamento(dadosEquip As stuEQUIPAMENTO) As DataTable

        Dim resultado = VerificarSeDllExiste()

        If resultado.ErroComunicacao Then
            Return Nothing
        End If

        Dim codigoEquipamento As Integer = dadosEquip.Codigo

        AdicionarEquipamentoOffline(dadosEquip)

        ' Creates the StatusLista slot in _dadosStatusEquipamentos for this equipment. The Return
        ' at the end reads this slot, so it must exist before any failure path writes Nothing into
        ' it.
        MontarTabelaStatus(codigoEquipamento, TipoStatusReceber.StatusLista)

        Try
            If Not Conectar() Then
                Return Nothing
            End If

            ' Registers the pending StatusLista reception for this equipment before the request is
            ' sent.
            _pendenciasComunicacaoOffline(codigoEquipamento).Add(Pendencia.ReceberStatusLista)
            System.Threading.Thread.Sleep(1000)

            If Not EnviarComandoRecebeStatusLista(codigoEquipamento) Then
                ' A failed send clears the slot, so the caller receives Nothing instead of a
                ' partly built table.
                _dadosStatusEquipamentos(codigoEquipamento)(TipoStatusReceber.StatusLista) = Nothing
            End If

        Catch ex As Exception
            _dadosStatusEquipamentos(codigoEquipamento)(TipoStatusReceber.StatusLista) = Nothing
        Finally
            Desconectar()
            RemoverEquipamentoOffline(codigoEquipamento)
        End Try

        ' Runs after Finally has disconnected and unregistered the equipment, so it returns
        ' whatever the slot held by then.
        Return _dadosStatusEquipamentos(codigoEquipamento)(TipoStatusReceber.StatusLista)

    End Function

    ''' <summary>
    ''' Downloads the access records between the two date-time strings into a new ArquivoDeBatidas.
    ''' It saves the file only when at least one record was collected.
    ''' </summary>
    Public Function SolicitarBackupDeAcessos(dadosEquipamento As stuEQUIPAMENTO, dataHoraInicial As String, dataHoraFinal As String) As stuRESPOSTA_OFFLINE

        Dim resposta = New stuRESPOSTA_OFFLINE

        'Carrega a DLL
        resposta = VerificarSeDllExiste()

        If resposta.ErroComunicacao Then
            Return resposta
        End If

        AdicionarEquipamentoOffline(dadosEquipamento)

        Try

            If Not Conectar() Then
                resposta.ErroComunicacao = True
                If _cancelou(0) Then
                    resposta.MensagemErro = _sessao.TraduzPalavra("Processo cancelado")
                Else
                    resposta.MensagemErro = _sessao.TraduzPalavra("Não foi possível conectar com o equipamento")
                End If
                Return resposta
            End If

            ' Each backup gets a fresh file object for this session, so records from an earlier
            ' run are never appended.
            _arquivo = New ArquivoDeBatidas(_sessao)

            ' Cleared so that the Count checked below reflects only the records received during
            ' this request.
            _listaDadosOffline.Clear()

            ' Replaces the whole response with the result of the device exchange, so any error set
            ' there reaches the caller unchanged.
            resposta = SolicitarBackupDeAcessosEquipamento(dadosEquipamento.Codigo, dataHoraInicial, dataHoraFinal)

            ' With zero records, RegistrosProcessados keeps its default and no file is written.
            If _listaDadosOffline.Count > 0 Then
                resposta.RegistrosProcessados = _listaDadosOffline.Count
                _arquivo.SalvarArquivo()
            End If

        Catch ex As Exception
            resposta.ErroComunicacao = True
            resposta.MensagemErro = _sessao.TraduzPalavra("Houve um erro inesperado") & " " & _sessao.TraduzPalavra("na comunicação")
            GravaErro(_sessao, ex)
        Finally
            Desconectar()
            RemoverEquipamentoOffline(dadosEquipamento.Codigo)
        End Try

        Return resposta

    End Function

    ''' <summary>
    ''' Erases one list on the device, or several lists when TipoLista.Todas is given. It stops at
    ''' the first list that fails.
    ''' </summary>
    Public Function ApagarLista(dadosEquip As stuEQUIPAMENTO, tipoListaApagar As TipoLista) As stuRESPOSTA_OFFLINE

        Dim codigoEquipamento As Integer = dadosEquip.Codigo

        'Carrega a DLL
        Dim resposta = VerificarSeDllExiste()

        If resposta.ErroComunicacao Then
            Return resposta
        End If

        AdicionarEquipamentoOffline(dadosEquip)

        Try

            If Not Conectar() Then
                resposta.ErroComunicacao = True
                If _cancelou(0) Then
                    resposta.MensagemErro = _sessao.TraduzPalavra("Processo cancelado")
                Else
                    resposta.MensagemErro = _sessao.TraduzPalavra("Não foi possível conectar com o equipamento")
                End If
                Return resposta
            End If

            If tipoListaApagar = TipoLista.Todas Then
                ' Goes through every value of TipoLista except Todas itself and ListaEmpregados.
                ' For example, an enum with Todas, ListaEmpregados and three other lists sends
                ' three erase commands in declaration order.
                For Each tipoBanco As TipoLista In [Enum].GetValues(GetType(TipoLista))
                    Select Case tipoBanco
                        Case TipoLista.Todas, TipoLista.ListaEmpregados
                            Continue For
                    End Select

                    If Not ApagarListaDoEquipamento(codigoEquipamento, tipoBanco) Then
                        resposta.ErroComunicacao = True
                        If _cancelou(codigoEquipamento) Then
                            resposta.MensagemErro = _sessao.TraduzPalavra("Processo cancelado")
                        Else
                            resposta.MensagemErro = _sessao.TraduzPalavra("Falha ao enviar comando")
                        End If
                    End If

                    ' After a failure no later list is attempted, so lists after the failing one
                    ' stay on the device.
                    If resposta.ErroComunicacao Then
                        Exit For
                    End If

                Next
            Else
                ' The single-list path reports every failure as a send failure and does not check
                ' for cancellation.
                If Not ApagarListaDoEquipamento(codigoEquipamento, tipoListaApagar) Then
                    resposta.ErroComunicacao = True
                    resposta.MensagemErro = _sessao.TraduzPalavra("Falha ao enviar comando")
                End If
            End If

        Catch ex As Exception
            GravaErro(_sessao, ex)
            resposta.ErroComunicacao = True
            resposta.MensagemErro = _sessao.TraduzPalavra("Houve um erro inesperado") & " " & _sessao.TraduzPalavra("na comunicação")
        Finally
            Desconectar()
            RemoverEquipamentoOffline(codigoEquipamento)
        End Try

        Return resposta

    End Function

    ''' <summary>
    ''' Sends one TipoComando to the device and turns the outcome into a response.
    ''' LiberarAcessoContinuo and CancelarAcessoContinuo both go through this method.
    ''' </summary>
    Public Function ExecutarComandoEquipamento(dadosEquip As stuEQUIPAMENTO, comando As TipoComando) As stuRESPOSTA_OFFLINE

        Dim resposta = VerificarSeDllExiste()

        If resposta.ErroComunicacao Then
            Return resposta
        End If

        Dim codigoEquipamento As Integer = dadosEquip.Codigo

        AdicionarEquipamentoOffline(dadosEquip)

        Try

            If Not Conectar() Then
                resposta.ErroComunicacao = True
                If _cancelou(0) Then
                    resposta.MensagemErro = _sessao.TraduzPalavra("Processo cancelado")
                Else
                    resposta.MensagemErro = _sessao.TraduzPalavra("Não foi possível conectar com o equipamento")
                End If
                Return resposta
            End If

            ' Waits one TIME_OUT_IS_ALIVE period after connecting, before the command is sent.
            System.Threading.Thread.Sleep(TIME_OUT_IS_ALIVE)

            If Not EnviarExecucaoComandoEquipamento(codigoEquipamento, comando) Then
                resposta.ErroComunicacao = True
                If _cancelou(codigoEquipamento) Then
                    resposta.MensagemErro = _sessao.TraduzPalavra("Processo cancelado")
                Else
                    resposta.MensagemErro = _sessao.TraduzPalavra("Falha ao enviar comando")
                End If
            End If

        Catch ex As Exception
            GravaErro(_sessao, ex)
            resposta.ErroComunicacao = True
            resposta.MensagemErro = _sessao.TraduzPalavra("Houve um erro inesperado") & " " & _sessao.TraduzPalavra("na comunicação")
        Finally
            Desconectar()
            RemoverEquipamentoOffline(codigoEquipamento)
        End Try

        Return resposta

    End Function

    ''' <summary>
    ''' Sends the firmware file at caminho to the device. Failures and cancellation are reported the
    ''' same way as for the other commands.
    ''' </summary>
    Public Function AtualizarFirmware(dadosEquip As stuEQUIPAMENTO, caminho As String) As stuRESPOSTA_OFFLINE

        Dim resposta = VerificarSeDllExiste()

        If resposta.ErroComunicacao Then
            Return resposta
        End If

        Dim codigoEquipamento As Integer = dadosEquip.Codigo

        AdicionarEquipamentoOffline(dadosEquip)

        Try

            If Not Conectar() Then
                resposta.ErroComunicacao = True
                If _cancelou(0) Then
                    resposta.MensagemErro = _sessao.TraduzPalavra("Processo cancelado")
                Else
                    resposta.MensagemErro = _sessao.TraduzPalavra("Não foi possível conectar com o equipamento")
                End If
                Return resposta
            End If

            System.Threading.Thread.Sleep(1000)

            If Not AtualizarFirmwareNoEquipamento(codigoEquipamento, caminho) Then
                resposta.ErroComunicacao = True
                If _cancelou(codigoEquipamento) Then
                    resposta.MensagemErro = _sessao.TraduzPalavra("Processo cancelado")
                Else
                    resposta.MensagemErro = _sessao.TraduzPalavra("Falha ao enviar comando")
                End If
            End If

        Catch ex As Exception
            GravaErro(_sessao, ex)
            resposta.ErroComunicacao = True
            resposta.MensagemErro = _sessao.TraduzPalavra("Houve um erro inesperado") & " " & _sessao.TraduzPalavra("na comunicação")
        Finally
            Desconectar()
            RemoverEquipamentoOffline(codigoEquipamento)
        End Try

        Return resposta

    End Function

    ''' <summary>
    ''' Loads the holiday table and sends it to the device.
    ''' </summary>
    Public Function EnviarListaFeriados(dadosEquip As stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE

        Dim listaFeriados As New DataTable

        Dim resposta = VerificarSeDllExiste()

        If resposta.ErroComunicacao Then
            Return resposta
        End If

        Dim codigoEquipamento As Integer = dadosEquip.Codigo

        AdicionarEquipamentoOffline(dadosEquip)

        ' Reading the holidays has its own Try. A failure here is logged and flagged in resposta,
        ' but the method still goes on to connect and send with the table as it stands.
        Try
            listaFeriados = RetornarDataTableFeriados()
        Catch ex As Exception
            GravaErro(_sessao, ex)
            resposta.ErroComunicacao = True
            resposta.MensagemErro = _sessao.TraduzPalavra("Houve um erro inesperado") & " " & _sessao.TraduzPalavra("na comunicação")
        End Try

        Try

            If Not Conectar() Then
                resposta.ErroComunicacao = True
                If _cancelou(0) Then
                    resposta.MensagemErro = _sessao.TraduzPalavra("Processo cancelado")
                Else
                    resposta.MensagemErro = _sessao.TraduzPalavra("Não foi possível conectar com o equipamento")
                End If
                Return resposta
            End If

            System.Threading.Thread.Sleep(1000)

            ' A failure or cancellation here overwrites the message set during the holiday read,
            ' if there was one.
            If Not EnviarListaFeriadoParaEquipamento(codigoEquipamento, listaFeriados) Then
                resposta.ErroComunicacao = True
                If _cancelou(codigoEquipamento) Then
                    resposta.MensagemErro = _sessao.TraduzPalavra("Processo cancelado")
                Else
                    resposta.MensagemErro = _sessao.TraduzPalavra("Falha ao enviar comando")
                End If
            End If

        Catch ex As Exception
            GravaErro(_sessao, ex)
            resposta.ErroComunicacao = True
            resposta.MensagemErro = _sessao.TraduzPalavra("Houve um erro inesperado") & " " & _sessao.TraduzPalavra("na comunicação")
        Finally
            Desconectar()
            RemoverEquipamentoOffline(codigoEquipamento)
        End Try

        Return resposta

    End Function

#End Region

#Region "Métodos Online"

    ''' <summary>
    ''' Registers an equipment for online handling. Any earlier registration for the same code and
    ''' its access-release entry are removed first, so calling this again replaces the stored data.
    ''' </summary>
    Public Sub AdicionarEquipamentoOnline(equipamentoDados As stuEQUIPAMENTO)

        Dim codigoEquipamento As Integer = equipamentoDados.Codigo

        RemoverEquipamentoOnline(codigoEquipamento)

        RemoverEquipamentoListaTempoAcesso(codigoEquipamento)

        If Not _listaEquipamentosOnline.ContainsKey(codigoEquipamento) Then
            _listaEquipamentosOnline.Add(codigoEquipamento, equipamentoDados)
            ' Date.MinValue marks "no continuous access release pending", which
            ' CancelarAcessoContinuo tests as Nothing.
            _tempoLiberacaoAcesso.Add(codigoEquipamento, Date.MinValue)
        End If

    End Sub

    ''' <summary>
    ''' Builds the device's answer to an online access event and sends it through _digiconServer.
    ''' Facial readers get a person structure; every other peripheral gets a tag structure with the
    ''' card identifier.
    ''' </summary>
    Public Sub ResponderAcessoOnline(resposta As stuRESPOSTA_ONLINE, deviceId As Integer, readerId As Integer, periferico As TiposPerifericos, identificador As String)

        Dim responseEvent As DigiconFrameworkServer.Objects.MessageObjects.ResponseObjects.ResponseEvent
        ' Produces exactly 32 ASCII bytes. For example, a 15-character message gets 17 trailing
        ' spaces, and a 40-character message is cut to its first 32.
        Dim userMessage = Encoding.ASCII.GetBytes(Tira_Acentos(resposta.Mensagem).PadRight(32).Substring(0, 32))
        responseEvent = RetornarEventoRespostaOnline(resposta, deviceId, readerId, userMessage, periferico)

        Dim response As DigiconFrameworkServer.Objects.MessageObjects.ResponseObjects.Response

        Select Case periferico

            Case TiposPerifericos.Biometria_synpress_facial_touch,
                TiposPerifericos.Biometria_facial_longo_alcance

                Dim response1 As New DigiconFrameworkServer.Objects.MessageObjects.ResponseObjects.ResponsePersonStructure

                response1.EventStructure = responseEvent
                response1.UserMessage = userMessage

                response = response1

            Case Else

                Dim response2 As New DigiconFrameworkServer.Objects.MessageObjects.ResponseObjects.ResponseTagStructure

                response2.EventStructure = responseEvent
                response2.UserMessage = userMessage
                response2.PendingStructure = New DigiconFrameworkServer.Objects.MessageObjects.ResponseObjects.PendingStructure
                ' Zero-pads the identifier to 16 characters, then left-pads it with spaces to 23.
                ' For example, "1234" becomes 7 spaces, 12 zeros, then 1234.
                response2.PersonId = Encoding.ASCII.GetBytes(identificador.PadLeft(16, "0"c).PadLeft(23, " "c))
                ' Requires a numeric identifier: CLng throws for anything else, and this method
                ' has no handler for it.
                response2.PersonlogicalId = RetornarBytesCartao(CLng(identificador))

                response = response2

        End Select

        response.DeviceID = deviceId
        response.AppConnectionStatus = DigiconFrameworkServer.Objects.App.ApplicationRunStatus.Run

        ' DeviceID and AppConnectionStatus are set on the common base type after the Select, so
        ' both branches carry them.
        _digiconServer.Execute(response)

    End Sub

    ''' <summary>
    ''' Connects without awaiting the result and starts the background connection test thread.
    ''' </summary>
    Public Sub IniciarOnline()

        Conectar(False)

        ' Set before the thread starts, so the thread's loop sees online mode as active from its
        ' first check.
        _estaOnline = True

        _threadTestarConexao = New Thread(AddressOf ThreadTestarConexao)
        _threadTestarConexao.Start()

    End Sub

    ''' <summary>
    ''' Must follow IniciarOnline. Otherwise _threadTestarConexao is Nothing and the Join call
    ''' fails.
    ''' </summary>
    Public Sub FinalizarOnline()

        ' Cleared first so the test thread can leave its loop. Join then blocks until it has, and
        ' only after that is the connection closed.
        _estaOnline = False

        _threadTestarConexao.Join()
        _threadTestarConexao = Nothing

        Desconectar()

    End Sub

    ''' <summary>
    ''' Cancels by raising a Cancelar pendency for the equipment. Whatever loop is in progress has
    ''' to notice it; nothing is aborted here.
    ''' </summary>
    Public Sub CancelarComunicacaoOffline(dadosEquipamento As stuEQUIPAMENTO)

        Dim codigoEquipamento As Integer = dadosEquipamento.Codigo

        CriarPendencia(codigoEquipamento, Pendencia.Cancelar)

    End Sub

#End Region

#Region "Métodos Biometria"

    ''' <summary>
    ''' Validates the equipment and the fingerprint list, fills each row's template from the
    ''' database, then sends the rows to the device as inclusions.
    ''' </summary>
    Public Function EnviarDigitais(dadosEquip As stuEQUIPAMENTO, lista As DataTableListaDigitais) As stuRESPOSTA_OFFLINE

        Dim resposta = VerificarSeDllExiste()
        Dim consultas As New Consultas(_sessao)

        If resposta.ErroComunicacao Then
            Return resposta
        End If

        Dim codigoEquipamento As Integer = dadosEquip.Codigo

        ' And evaluates both sides, so ServicoRodando is queried even when ComunicarServidor is
        ' True. The send is refused only when the equipment is not set to go through the server
        ' while the online service runs.
        If Not dadosEquip.ComunicarServidor And modPUBLICO.ServicoRodando(_sessao) Then
            resposta.ErroComunicacao = True
            resposta.MensagemErro = _sessao.TraduzPalavra("Para comunicar offline com este equipamento enquanto o Serviço Online estiver em execução, deve-se utilizar a opção 'Comunicar somente atráves do Serviço Online'.")
            Return resposta
        End If

        Dim configDigicon = RetornarConfig(dadosEquip)

        If Not configDigicon.TemLeitoraHabilitada(LeitoraDigicon.TipoLeitora.Biometria) Then
            resposta.ErroComunicacao = True
            resposta.MensagemErro = _sessao.TraduzPalavra("Não há leitor biométrico habilitado para este equipamento")
            Return resposta
        End If

        ' Rejects the whole list when it has more rows than the configured capacity. For example,
        ' a limit of 1000 with 1200 rows returns an error before anything is sent.
        If RetornaQuantidadeMaximaDigitaisConfigurada(configDigicon.QuantidadeMaximaDeBiometrias) < lista.Rows.Count Then
            resposta.ErroComunicacao = True
            resposta.MensagemErro = _sessao.TraduzPalavra("Equipamento não suporta a quantidade de digitais enviada")
            Return resposta
        End If

        AdicionarEquipamentoOffline(dadosEquip)

        Try

            ' Adds the column that receives each row's template bytes. This runs inside Try, so a
            ' table that already has the column ends in the unexpected-error response.
            lista.Columns.Add("template", GetType(Byte()))
            For i As Integer = 0 To lista.Rows.Count - 1

                ' One identifier that fails the check aborts the whole send. The Return still
                ' passes through Finally.
                If Not ConsistirNumeroIdentificador(lista.Rows(i)("template_codigo").ToString) Then
                    resposta.ErroComunicacao = True
                    resposta.MensagemErro = _sessao.TraduzPalavra("Não é possível enviar biometrias que possuam número identificador com mais de 12 dígitos")
                    Return resposta
                End If

                ' Quotes in the identifier are doubled for the SQL literal, and only ISO 19794-2
                ' 2005 templates are selected. Rows with no match keep an empty template.
                Using dr As DataTable = consultas.RetornaTabela("select template from pessoas_digitais where matricula_digital = '" + lista.Rows(i)("template_codigo").ToString.Replace("'", "''") + "' and tipo_biometria = " + CByte(TiposBiometrias.Iso_19794_2_2005).ToString())
                    If dr.Rows.Count > 0 Then
                        lista.Rows(i)("template") = dr.Rows(0)("template")
                    End If
                End Using
            Next

            If Not Conectar() Then
                resposta.ErroComunicacao = True
                resposta.MensagemErro = _sessao.TraduzPalavra("Não foi possível conectar com o equipamento")
                Return resposta
            End If

            System.Threading.Thread.Sleep(1000)

            resposta = EnviarOuExcluiDigitalFuncioanarioEquipamento(configDigicon, lista, TipoOperacaoLista.IncluirRegistro)
            If resposta.ErroComunicacao Then
                Return resposta
            End If

        Catch ex As Exception
            GravaErro(_sessao, ex)
            resposta.ErroComunicacao = True
            resposta.MensagemErro = _sessao.TraduzPalavra("Houve um erro inesperado") & " " & _sessao.TraduzPalavra("na comunicação") & ": " & ex.Message
        Finally
            ' Pauses before disconnecting, on success and on error alike.
            System.Threading.Thread.Sleep(1000)
            Desconectar()
            RemoverEquipamentoOffline(codigoEquipamento)
        End Try

        Return resposta

    End Function

    ''' <summary>
    ''' Fills and returns the caller's table with the fingerprints listed by the device. It returns
    ''' Nothing on a DLL, connection, send or timeout failure, and on any exception.
    ''' </summary>
    Public Function ListarDigitais(dadosEquip As stuEQUIPAMENTO, Lista As DataTableListaDigitais) As DataTableListaDigitais

        Dim resposta = VerificarSeDllExiste()

        Dim codigoEquipamento As Integer = dadosEquip.Codigo

        If resposta.ErroComunicacao Then
            Return Nothing
        End If

        AdicionarEquipamentoOffline(dadosEquip)

        Try
            If Not Conectar() Then
                Return Nothing
            End If

            System.Threading.Thread.Sleep(1000)
            If Not (EnviaComandoReceberListaDigitaisEquipamento(codigoEquipamento) = RetornoComando.Ok) Then
                Return Nothing
            End If

            ' Stores the caller's table under the equipment code before the wait starts, so the
            ' reception of the list has somewhere to put the rows.
            _dadosDigitaisEquipamentos(codigoEquipamento) = Lista

            CriarPendencia(codigoEquipamento, Pendencia.ListandoBiometria)

            ' Waits up to TIME_OUT_LISTA_BIOMETRIA for the ListandoBiometria pendency to be
            ' answered. On timeout the pendency is removed so it does not stay behind for this
            ' equipment.
            If Not AguardarRespostaComunicacao(codigoEquipamento, Pendencia.ListandoBiometria, TIME_OUT_LISTA_BIOMETRIA) Then
                RemoverPendencia(codigoEquipamento, Pendencia.ListandoBiometria)
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        Finally
            Desconectar()
            RemoverEquipamentoOffline(codigoEquipamento)
        End Try

        Return _dadosDigitaisEquipamentos(codigoEquipamento)

    End Function

    ''' <summary>
    ''' Deletes the given fingerprint identifiers from the device. Unlike EnviarDigitais, it skips
    ''' identifiers that fail the check instead of rejecting the request.
    ''' </summary>
    Public Function ApagarDigitais(dadosEquip As stuEQUIPAMENTO, ArrayDigitais() As String) As stuRESPOSTA_OFFLINE

        Dim lista As DataTableListaDigitais = New DataTableListaDigitais With {.minhaSESSAO = _sessao}

        Dim consultas As New Consultas(_sessao)

        Dim resposta As stuRESPOSTA_OFFLINE = VerificarSeDllExiste()

        If resposta.ErroComunicacao Then
            Return resposta
        End If

        Dim codigoEquipamento As Integer = dadosEquip.Codigo

        If Not dadosEquip.ComunicarServidor And modPUBLICO.ServicoRodando(_sessao) Then
            resposta.ErroComunicacao = True
            resposta.MensagemErro = _sessao.TraduzPalavra("Para comunicar offline com este equipamento enquanto o Serviço Online estiver em execução, deve-se utilizar a opção 'Comunicar somente atráves do Serviço Online'.")
            Return resposta
        End If

        AdicionarEquipamentoOffline(dadosEquip)

        Try

            For i As Integer = 0 To ArrayDigitais.Length - 1
                If Not ConsistirNumeroIdentificador(ArrayDigitais(i)) Then
                    Continue For
                End If
                ' Each identifier fills both the code and the template-code positions of the row,
                ' with no template data, since only exclusion is sent.
                lista.IncluirLinha(ArrayDigitais(i), "", False, False, ArrayDigitais(i), TiposBiometrias.Iso_19794_2_2005)
            Next

            If Not Conectar() Then
                resposta.ErroComunicacao = True
                resposta.MensagemErro = _sessao.TraduzPalavra("Não foi possível conectar com o equipamento")
                Return resposta
            End If

            System.Threading.Thread.Sleep(1000)

            resposta = EnviarOuExcluiDigitalFuncioanarioEquipamento(RetornarConfig(dadosEquip), lista, TipoOperacaoLista.ExcluirRegistro)
            If resposta.ErroComunicacao Then
                Return resposta
            End If

        Catch ex As Exception
            GravaErro(_sessao, ex)
            resposta.ErroComunicacao = True
            resposta.MensagemErro = _sessao.TraduzPalavra("Houve um erro inesperado") & " " & _sessao.TraduzPalavra("na comunicação") & ": " & ex.Message
        Finally
            System.Threading.Thread.Sleep(1000)
            Desconectar()
            RemoverEquipamentoOffline(codigoEquipamento)
        End Try

        Return resposta

    End Function

#End Region

#Region "Métodos Pessoas"

    ''' <summary>
    ''' Sends one person's card data to the device and waits up to 30 seconds for the
    ''' EnviandoDadosPessoa exchange.
    ''' </summary>
    Public Sub EnviarDadosPessoa(codigoEquipamento As Integer, numero As Long)

        Try
            Dim response = New DigiconFrameworkServer.Objects.MessageObjects.ResponseObjects.ResponseDataCard

            Dim cards(0) As DigiconFrameworkServer.Objects.CommandObjects.TemplateListPersonCard

            cards(0) = New DigiconFrameworkServer.Objects.CommandObjects.TemplateListPersonCard()
            ' The single card carries the number as card bytes. PersonId below uses the same
            ' 16-zero and 23-space padding as in ResponderAcessoOnline.
            cards(0).CardID = RetornarBytesCartao(numero)
            cards(0).CardTec = TiposCartoes.ASK
            cards(0).DeviceID = codigoEquipamento

            response.DeviceID = codigoEquipamento
            response.ReturnType = DigiconFrameworkServer.Objects.CommandObjects.ReturnTypeEnum.AllBiometricTemplates
            response.Card = cards
            response.PersonId = Encoding.ASCII.GetBytes(numero.ToString.PadLeft(16, "0"c).PadLeft(23, " "c))
            response.AppConnectionStatus = DigiconFrameworkServer.Objects.App.ApplicationRunStatus.Run

            ' The pendency is created before Execute. If Execute does not succeed, Exit Try leaves
            ' it in place.
            CriarPendencia(codigoEquipamento, Pendencia.EnviandoDadosPessoa)

            If Not _digiconServer.Execute(response) = DigiconFrameworkServer.Objects.MessageObjects.ExecuteResult.Success Then
                Exit Try
            End If

            AguardarRespostaComunicacao(codigoEquipamento, Pendencia.EnviandoDadosPessoa, 30000)

            ' While biometrics for the person are still being sent, the EnviandoDadosPessoa
            ' pendency is kept.
            If TemPendencia(codigoEquipamento, Pendencia.EnviandoBiometriasPessoa) Then
                Exit Try
            End If

            RemoverPendencia(codigoEquipamento, Pendencia.EnviandoDadosPessoa)

        Catch ex As Exception
            GravaErro(_sessao, ex)
            RemoverPendencia(codigoEquipamento, Pendencia.EnviandoDadosPessoa)
        End Try

    End Sub

    ''' <summary>
    ''' Lists the fingerprints on the device and then deletes all of them. When listing returns
    ''' Nothing, an empty array is still passed on to ApagarDigitais, which connects and sends an
    ''' exclusion with no rows.
    ''' </summary>
    Public Function ApagarListaDigitais(dadosEquip As stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE

        Dim lista As DataTableListaDigitais = New DataTableListaDigitais With {.minhaSESSAO = _sessao}
        Dim listaApagar As New List(Of String)

        lista = ListarDigitais(dadosEquip, lista)

        If lista IsNot Nothing Then
            For i As Integer = 0 To lista.Rows.Count - 1
                listaApagar.Add(lista.Rows(i)("template_codigo").ToString)
            Next
        End If

        Return ApagarDigitais(dadosEquip, listaApagar.ToArray)

    End Function

#End Region

#Region "Acesso Continuo"

    ''' <summary>
    ''' Continuous access is switched on by sending the AtivarEmergencia command.
    ''' </summary>
    Public Function LiberarAcessoContinuo(dadosEquip As stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE

        Return ExecutarComandoEquipamento(dadosEquip, TipoComando.AtivarEmergencia)

    End Function

    ''' <summary>
    ''' Waits until the release time stored for this equipment is cleared, then sends
    ''' DesativarEmergencia.
    ''' </summary>
    Public Function CancelarAcessoContinuo(dadosEquip As stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE

        Dim resposta = New stuRESPOSTA_OFFLINE

        ' For a Date, Nothing equals Date.MinValue, so the loop is skipped when no release time is
        ' pending.
        While _tempoLiberacaoAcesso(dadosEquip.Codigo) <> Nothing

            ' Once more than TIME_OUT_IS_ALIVE ms have passed since the stored time, this method
            ' clears the entry itself, so the loop lasts at most about one timeout period. It
            ' checks every 10 ms.
            If (Now - _tempoLiberacaoAcesso(dadosEquip.Codigo)).TotalMilliseconds > TIME_OUT_IS_ALIVE Then
                _tempoLiberacaoAcesso(dadosEquip.Codigo) = Nothing
            End If

            Thread.Sleep(10)

        End While

        resposta = ExecutarComandoEquipamento(dadosEquip, TipoComando.DesativarEmergencia)

        Return resposta

    End Function

#End Region

#End Region

End Class
