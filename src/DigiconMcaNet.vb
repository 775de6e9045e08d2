' Runs offline exchanges with equipment through DigiconServer, one connection per call. Most
' public operations follow the same sequence: check the library, register the equipment in the
' offline dictionary, connect, exchange data, and then disconnect and unregister in a Finally
' block. Results come back as stuRESPOSTA_OFFLINE, which carries ErroComunicacao and a message
' translated by the session. Dictionaries keyed by equipment code hold the state these methods
' share: online status, cancellation flags, pending requests and received status tables.
' RecebeRegistrosOffline reports the contents of _listaDadosOffline, and callers read and clear
' that list through the two list methods.
Imports Galnelia.Comum.Comunicador
Imports System.Threading

Partial Public Class DigiconMcaNet
    Implements IEquipamentoOffline

#Region "Constantes"

    ''' <summary>
    ''' RecebeRegistrosOffline counts this down by 100 for each Thread.Sleep(100), so 60000 gives
    ''' 600 passes, about one minute.
    ''' </summary>
    Private Const TIMEOUT_CONEXAO As Integer = 60000

    Private Const INDICE_MENSAGEM As Integer = 66

    ''' <summary>
    ''' ReceberStatusEquipamento passes TIME_OUT_RECEBER_STATUS to AguardarRespostaComunicacao for
    ''' each of its three stages.
    ''' </summary>
    Private Const TIME_OUT_ENVIAR_CONFIGURACOES As Integer = 60000
    Private Const TIME_OUT_ENVIAR_DATA_HORA As Integer = 30000
    Private Const TIME_OUT_ENVIAR_PESSOAS As Integer = 30000
    Private Const TIME_OUT_ENVIAR_EMPREGADOS As Integer = 180000
    Private Const TIME_OUT_RECEBER_MARCACOES As Integer = 60000
    Private Const TIME_OUT_RECEBER_STATUS As Integer = 30000
    Private Const TIME_OUT_RECEBER_STATUS_LISTA As Integer = 30000
    Private Const TIME_OUT_APAGAR_LISTA As Integer = 30000
    Private Const TIME_OUT_IS_ALIVE As Integer = 5000
    Private Const TIME_OUT_ENVIAR_BIOMETRIA As Integer = 3600000
    Private Const TIME_OUT_LISTA_BIOMETRIA As Integer = 600000
    Private Const TIME_OUT_ENVIAR_DADOS_PESSOA As Integer = 30000

#End Region

#Region "Variáveis"

    Private _digiconServer As DigiconFrameworkServer.DigiconServer
    Private _sessao As Sessao

    ''' <summary>
    ''' RetornaListaDadosOffline hands out this same instance, and the shown code empties it only in
    ''' ApagaListaDadosOffline, so a later collection that isn't preceded by a clear also counts the
    ''' earlier records.
    ''' </summary>
    Private _listaDadosOffline As New List(Of stuDADOSOFFLINE)
    Private _arquivo As ArquivoDeBatidas

    ''' <summary>
    ''' Reset to TIMEOUT_CONEXAO on every RecebeRegistrosOffline call. Its wait loop stops only when
    ''' this reaches exactly zero, so any value written here must stay a multiple of 100.
    ''' </summary>
    Private _timeOutReceberRegistros As Integer = TIMEOUT_CONEXAO

    Private _listaEquipamentosOnline As New Dictionary(Of Integer, Equipamentos.stuEQUIPAMENTO)
    Private _listaEquipamentosOffline As New Dictionary(Of Integer, Equipamentos.stuEQUIPAMENTO)
    Private _pendenciasComunicacaoOffline As New Dictionary(Of Integer, List(Of Pendencia))
    ''' <summary>
    ''' Status tables per equipment code and kind. ReceberStatusEquipamento returns the
    ''' StatusEquipamento entry for its code, so that entry must exist when the method finishes.
    ''' </summary>
    Private _dadosStatusEquipamentos As New Dictionary(Of Integer, Dictionary(Of TipoStatusReceber, DataTable))
    Private _statusListaRecebendo As New Dictionary(Of Integer, TipoLista)
    Private _dadosDigitaisEquipamentos As New Dictionary(Of Integer, DataTableListaDigitais)
    ''' <summary>
    ''' While _estaOnline is True, a missing key is treated the same as False, and
    ''' EnviaConfiguracoes and RecebeRegistrosOffline refuse the equipment.
    ''' </summary>
    Private _statusEquipamentos As New Dictionary(Of Integer, Boolean)
    Private _tempoLiberacaoAcesso As New Dictionary(Of Integer, DateTime)
    Private _estaOnline As Boolean
    Private _estaConectado As Boolean
    Private _lockStatusComunicacao As Object = New Object
    ''' <summary>
    ''' Key 0 is checked after Conectar fails, and the equipment code is checked after a send fails.
    ''' A True flag selects "Processo cancelado" instead of the generic failure text.
    ''' </summary>
    Private _cancelou As New Dictionary(Of Integer, Boolean)
    Private _threadTestarConexao As Thread
    Private _nivelVerificacaoBiometrica As Byte

#End Region

#Region "Eventos"

    Public Event Mensagem As IEquipamentoOffline.MensagemEventHandler Implements IEquipamentoOffline.Mensagem

    Public Event RecebeuRegistroOnline As RecebeuRegistroOnlineEventHandler
    Public Event MudouEstadoOnline As MudouEstadoOnlineEventHandler

    Public Event RecebeuRegistrosOffline As RecebeuRegistrosOfflineEventHandler

    Public Event GirouBraco As GirouBracoEventHandler
    Public Event MensagemColetaBiometrias As MensagemColetaBiometriasEventHandler
    Public Event ExecutarProcesso As ExecutarProcessoEventHandler

#End Region

#Region "Construtor"

    ''' <summary>
    ''' The stored session translates every message, logs errors and is passed to ServicoRodando.
    ''' </summary>
    Public Sub New(ByRef sessaoAtual As Sessao)
        _sessao = sessaoAtual
    End Sub

#End Region

#Region "Enviar Configuracoes"

    ''' <summary>
    ''' Builds the configuration with RetornarConfig before connecting. It then requires, in order,
    ''' a connected device (when the link is online), an empty firmware check result and a
    ''' successful send. Only after that is the equipment added to the online list, and only if both
    ''' it and the link are online.
    ''' </summary>
    Public Function EnviaConfiguracoes(dadosEquip As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE Implements IEquipamentoOffline.EnviaConfiguracoes
        Dim retorno = New stuRESPOSTA_OFFLINE
        Dim idEquipamento As Integer = dadosEquip.Codigo
        Dim dadosConfiguracoes As DadosConfiguracoes

        'Verificando se a dll do Rep existe
        retorno = VerificarSeDllExiste()
        ' Returns before anything is registered, so this path has nothing to clean up.
        If retorno.ErroComunicacao Then Return retorno

        AdicionarEquipamentoOffline(dadosEquip)

        dadosConfiguracoes = RetornarConfig(dadosEquip)

        Try
            If Not Conectar() Then
                retorno.ErroComunicacao = True

                If _cancelou(0) Then
                    retorno.MensagemErro = _sessao.TraduzPalavra("Processo cancelado")
                Else
                    retorno.MensagemErro = _sessao.TraduzPalavra("Não foi possível conectar com o equipamento")
                End If

                Return retorno
            End If

            ' With the link online, a device not reported as connected is refused before any
            ' firmware or configuration traffic.
            If _estaOnline AndAlso (Not _statusEquipamentos.ContainsKey(idEquipamento) OrElse Not _statusEquipamentos(idEquipamento)) Then
                retorno.ErroComunicacao = True
                retorno.MensagemErro = _sessao.TraduzPalavra("Não foi possível conectar com o equipamento")
                Return retorno
            End If

            ' Nothing or an empty string means the firmware is accepted. Any other text becomes
            ' the error message unchanged.
            Dim err = VerificarVersaoFirmware(idEquipamento)

            If Not String.IsNullOrEmpty(err) Then
                retorno.ErroComunicacao = True
                retorno.MensagemErro = err
                Return retorno
            End If

            If Not EnviarConfiguracoesParaEquipamento(idEquipamento, dadosConfiguracoes) Then
                retorno.ErroComunicacao = True
                If _cancelou(idEquipamento) Then
                    retorno.MensagemErro = _sessao.TraduzPalavra("Processo cancelado")
                Else
                    retorno.MensagemErro = _sessao.TraduzPalavra("Falha ao enviar configurações")
                End If
            ElseIf dadosEquip.Online And _estaOnline Then
                AdicionarEquipamentoOnline(dadosEquip)
            End If
        Catch ex As ArgumentException
            retorno.ErroComunicacao = True
            retorno.MensagemErro = RetornarMensagemErro(ex)
        Catch ex As Exception
            retorno.ErroComunicacao = True
            retorno.MensagemErro = _sessao.TraduzPalavra("Houve um erro inesperado") & " " & _sessao.TraduzPalavra("na comunicação")
            GravaErro(_sessao, ex)
        Finally
            ' Runs on every path that enters the Try, including its early Return statements, so a
            ' failed connect still ends disconnected and unregistered.
            Desconectar()
            RemoverEquipamentoOffline(dadosEquip.Codigo)
        End Try

        Return retorno
    End Function

    Public Function EnviaDataHora(ByRef dadosEquip As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE Implements IEquipamentoOffline.EnviaDataHora
        Dim retorno = New stuRESPOSTA_OFFLINE
        Dim idEquipamento As Integer = dadosEquip.Codigo

        'Aqui tambem deve ser possivel enviar data e hora, senao iria permitir enviar informacoes na etapa de configurar o equipamento
        If Not dadosEquip.ComunicarServidor And ServicoRodando(_sessao) Then
            retorno.ErroComunicacao = True
            retorno.MensagemErro = _sessao.TraduzPalavra("Para comunicar offline com este equipamento enquanto o Serviço Online estiver em execução, deve-se utilizar a opção 'Comunicar somente atráves do Serviço Online'.")
            Return retorno
        End If

        AdicionarEquipamentoOffline(dadosEquip)

        'Verificando se a dll do Rep existe
        retorno = VerificarSeDllExiste()
        If retorno.ErroComunicacao Then Return retorno

        Try
            If Not Conectar() Then
                retorno.ErroComunicacao = True
                If _cancelou(0) Then
                    retorno.MensagemErro = _sessao.TraduzPalavra("Processo cancelado")
                Else
                    retorno.MensagemErro = _sessao.TraduzPalavra("Não foi possível conectar com o equipamento")
                End If
                Return retorno
            End If

            If Not EnviarDataHoraParaEquipamento(idEquipamento) Then
                retorno.ErroComunicacao = True
                If _cancelou(idEquipamento) Then
                    retorno.MensagemErro = _sessao.TraduzPalavra("Processo cancelado")
                Else
                    retorno.MensagemErro = _sessao.TraduzPalavra("Falha ao enviar data e hora")
                End If
            End If

        Catch ex As Exception
            retorno.ErroComunicacao = True
            ' Unlike EnviaConfiguracoes, this handler appends the exception text and does not call
            ' GravaErro.
            retorno.MensagemErro = _sessao.TraduzPalavra("Houve um erro inesperado") & " " & _sessao.TraduzPalavra("na comunicação") & ": " & ex.Message
        Finally
            Desconectar()
            RemoverEquipamentoOffline(idEquipamento)
        End Try

        Return retorno
    End Function

    ''' <summary>
    ''' Loads people and special numbers and validates each table's identifiers. Over a single
    ''' connection it then sends people and, one second later, employees. Both DataTables are
    ''' disposed in the last Finally.
    ''' </summary>
    Public Function EnviarPessoas(ByRef dadosEquip As Equipamentos.stuEQUIPAMENTO, somenteSemDigital As Boolean, ignorarBloqueados As Boolean) As stuRESPOSTA_OFFLINE
        Dim dtPessoas = New DataTable
        Dim dtNumerosEspeciais = New DataTable
        Dim retorno = New stuRESPOSTA_OFFLINE
        Dim idEquipamento As Integer = dadosEquip.Codigo

        If Not dadosEquip.ComunicarServidor And ServicoRodando(_sessao) Then
            retorno.ErroComunicacao = True
            retorno.MensagemErro = _sessao.TraduzPalavra("Para comunicar offline com este equipamento enquanto o Serviço Online estiver em execução, deve-se utilizar a opção 'Comunicar somente atráves do Serviço Online'.")
            Return retorno
        End If

        'Verificando se a dll do Rep existe
        retorno = VerificarSeDllExiste()
        If retorno.ErroComunicacao Then Return retorno

        Try
            dtPessoas = RetornarDataTablePessoas(somenteSemDigital, ignorarBloqueados)

            ' The validation result replaces retorno, so a passing check's response becomes the
            ' starting value for the rest of the method.
            retorno = ConsistirNumeroIdentificador(dtPessoas, "n_identificador")
            If retorno.ErroComunicacao Then
                Desconectar()
                Return retorno
            End If

        Catch ex As Exception
            GravaErro(_sessao, ex)
            retorno.ErroComunicacao = True
            retorno.MensagemErro = _sessao.TraduzPalavra("Erro ao abrir tabela") & " " & _sessao.TraduzPalavra("de").ToLower & " " & _sessao.TraduzPalavra("pessoas").ToLower
            Return retorno
        End Try

        Try
            dtNumerosEspeciais = RetornarDataTableNumerosEspeciais(dtPessoas)

            retorno = ConsistirNumeroIdentificador(dtNumerosEspeciais, "numero")
            If retorno.ErroComunicacao Then
                Desconectar()
                Return retorno
            End If

        Catch ex As Exception
            GravaErro(_sessao, ex)
            retorno.ErroComunicacao = True
            retorno.MensagemErro = _sessao.TraduzPalavra("Erro ao abrir tabela") & " " & _sessao.TraduzPalavra("de").ToLower & " " & _sessao.TraduzPalavra("números especiais").ToLower
            Return retorno
        End Try

        ' Registration happens only after both tables loaded and passed validation, so the earlier
        ' returns have nothing to unregister.
        AdicionarEquipamentoOffline(dadosEquip)

        ' Example: 120 people rows and 5 special numbers announce "Enviando 125 pessoas...".
        Dim numeroRegistrosEnviar = dtPessoas.Rows.Count + dtNumerosEspeciais.Rows.Count

        RaiseEvent Mensagem(_sessao.TraduzPalavra("Enviando") & " " & numeroRegistrosEnviar.ToString & " " & _sessao.TraduzPalavra("pessoas").ToLower & "...")

        Try
            If Not Conectar() Then
                retorno.ErroComunicacao = True
                If _cancelou(0) Then
                    retorno.MensagemErro = _sessao.TraduzPalavra("Processo cancelado")
                Else
                    retorno.MensagemErro = _sessao.TraduzPalavra("Não foi possível conectar com o equipamento")
                End If
                Return retorno
            End If

            ' The employee send runs only if the people send reported no error, and its response
            ' overwrites the people send's response.
            retorno = EnviarPessoasParaEquipamento(idEquipamento, dtPessoas, dtNumerosEspeciais)
            If Not retorno.ErroComunicacao Then
                Thread.Sleep(1000)
                retorno = EnviarEmpregadosParaEquipamento(idEquipamento, dtPessoas, dtNumerosEspeciais)
            End If

        Catch ex As Exception
            GravaErro(_sessao, ex)
            retorno.ErroComunicacao = True
            retorno.MensagemErro = _sessao.TraduzPalavra("Houve um erro inesperado") & " " & _sessao.TraduzPalavra("na comunicação") & ": " & ex.Message
        Finally
            Desconectar()
            RemoverEquipamentoOffline(idEquipamento)
            dtPessoas.Dispose()
            dtNumerosEspeciais.Dispose()
        End Try

        Return retorno
    End Function


    ''' <summary>
    ''' Waits a fixed window, then reports how many records _listaDadosOffline holds and saves the
    ''' batch file if it holds any. With comunicandoOnline the current link is reused: there is no
    ''' service check and no Conectar, and the wait ends as soon as the link drops.
    ''' </summary>
    Public Function RecebeRegistrosOffline(dadosEquip As Equipamentos.stuEQUIPAMENTO, Optional comunicandoOnline As Boolean = False) As stuRESPOSTA_OFFLINE Implements IEquipamentoOffline.RecebeRegistrosOffline
        Dim retorno = New stuRESPOSTA_OFFLINE
        Dim idEquipamento As Integer = 0

        ' Equipment without a positive ID is collected under key 0 and never registered in the
        ' offline dictionary.
        If dadosEquip.ID > 0 Then
            idEquipamento = dadosEquip.Codigo
        End If

        ' A running collection under key 0 blocks every equipment. A running collection for this
        ' code blocks a second one for the same code.
        If TemPendencia(0, Pendencia.ReceberRegistros) OrElse TemPendencia(idEquipamento, Pendencia.ReceberRegistros) Then
            retorno.ErroComunicacao = True
            retorno.MensagemErro = _sessao.TraduzPalavra("Já existe uma coleta para este equipamento em andamento")
            Return retorno
        End If

        If Not comunicandoOnline Then
            If Not dadosEquip.ComunicarServidor And ServicoRodando(_sessao) Then
                retorno.ErroComunicacao = True
                retorno.MensagemErro = _sessao.TraduzPalavra("Para comunicar offline com este equipamento enquanto o Serviço Online estiver em execução, deve-se utilizar a opção 'Comunicar somente atráves do Serviço Online'.")
                Return retorno
            End If
        End If

        _timeOutReceberRegistros = TIMEOUT_CONEXAO

        'Verificando se a dll do Rep existe
        retorno = VerificarSeDllExiste()
        If retorno.ErroComunicacao Then Return retorno

        If idEquipamento > 0 Then
            AdicionarEquipamentoOffline(dadosEquip)
        End If

        ' A new batch file is created per call, and it is saved only when the list is non-empty
        ' after the wait.
        _arquivo = New ArquivoDeBatidas(_sessao)

        Try
            CriarPendencia(idEquipamento, Pendencia.ReceberRegistros)

            If Not comunicandoOnline Then
                If Not Conectar() Then
                    retorno.ErroComunicacao = True
                    If _cancelou(0) Then
                        retorno.MensagemErro = _sessao.TraduzPalavra("Processo cancelado")
                    Else
                        retorno.MensagemErro = _sessao.TraduzPalavra("Não foi possível conectar com o equipamento")
                    End If
                    Return retorno
                End If
            End If

            If idEquipamento > 0 AndAlso _estaOnline AndAlso (Not _statusEquipamentos.ContainsKey(idEquipamento) OrElse Not _statusEquipamentos(idEquipamento)) Then
                retorno.ErroComunicacao = True
                retorno.MensagemErro = _sessao.TraduzPalavra("Não foi possível conectar com o equipamento")
                Return retorno
            End If

            ' Leaves only when the counter reaches exactly zero, or in online mode when
            ' _estaOnline becomes False.
            Do While _timeOutReceberRegistros <> 0
                _timeOutReceberRegistros -= 100
                Thread.Sleep(100)

                If comunicandoOnline And Not _estaOnline Then
                    Exit Do
                End If
            Loop

        Catch ex As Exception
            GravaErro(_sessao, ex)
            retorno.ErroComunicacao = True
            retorno.MensagemErro = _sessao.TraduzPalavra("Houve um erro inesperado") & " " & _sessao.TraduzPalavra("na comunicação") & ": " & ex.Message
        Finally
            ' Also runs in online mode, where this method never called Conectar.
            Desconectar()
            RemoverPendencia(idEquipamento, Pendencia.ReceberRegistros)
            RemoverEquipamentoOffline(idEquipamento)
        End Try

        ' Reached after normal completion or a caught exception, but not after the early Return
        ' statements inside the Try.
        If _listaDadosOffline.Count > 0 Then
            RaiseEvent Mensagem(_listaDadosOffline.Count.ToString & " " & _sessao.TraduzPalavra("registros").ToLower & " " & _sessao.TraduzPalavra("recebidos"))
            _arquivo.SalvarArquivo()
        Else
            RaiseEvent Mensagem(_sessao.TraduzPalavra("Não há registros a receber"))
        End If

        Return retorno
    End Function

    Public Sub ApagaListaDadosOffline() Implements IEquipamentoOffline.ApagaListaDadosOffline
        _listaDadosOffline.Clear()
    End Sub

    ''' <summary>
    ''' Returns the class's own list, so a caller's changes to it alter what later calls see.
    ''' </summary>
    Public Function RetornaListaDadosOffline() As List(Of stuDADOSOFFLINE) Implements IEquipamentoOffline.RetornaListaDadosOffline
        Return _listaDadosOffline
    End Function

    ''' <summary>
    ''' Runs three stages: equipment status, digital inputs and digital outputs. Each stage creates
    ''' a pending entry, sends its request and waits on that same entry, with one-second pauses
    ''' between stages. Any failure, including an exception, returns Nothing.
    ''' </summary>
    Public Function ReceberStatusEquipamento(dadosEquip As Equipamentos.stuEQUIPAMENTO) As DataTable
        Dim retorno = VerificarSeDllExiste()
        Dim idEquipamento As Integer = dadosEquip.Codigo

        If retorno.ErroComunicacao Then
            Return Nothing
        Else
            AdicionarEquipamentoOffline(dadosEquip)

            ' The status table is prepared before connecting, while the library check has already
            ' passed.
            MontarTabelaStatus(idEquipamento, TipoStatusReceber.StatusEquipamento)
        End If

        Try
            'Estabelecendo conexao
            If Not Conectar() Then
                Return Nothing
            End If

            Thread.Sleep(1000)

            'Enviando pedido para receber status
            CriarPendencia(idEquipamento, Pendencia.ReceberStatus)

            ' Calls the Integer overload to send the request. Any result other than
            ' RetornoComando.Ok ends the method.
            If ReceberStatusEquipamento(idEquipamento) <> RetornoComando.Ok Then
                Return Nothing
            End If

            ' A pending task is removed here on a wait timeout. The other failure paths
            ' return Nothing and leave it to the Finally block.
            If Not AguardarRespostaComunicacao(idEquipamento, Pendencia.ReceberStatus, TIME_OUT_RECEBER_STATUS) Then
                RemoverPendencia(idEquipamento, Pendencia.ReceberStatus)
                Return Nothing
            End If

            Thread.Sleep(1000)

            CriarPendencia(idEquipamento, Pendencia.ReceberStatusEntradasDigitais)

            If Not EnviarExecucaoComandoEquipamento(idEquipamento, TipoComando.StatusEntradaDigitais) Then
                Return Nothing
            End If

            If Not AguardarRespostaComunicacao(idEquipamento, Pendencia.ReceberStatusEntradasDigitais, TIME_OUT_RECEBER_STATUS) Then
                RemoverPendencia(idEquipamento, Pendencia.ReceberStatusEntradasDigitais)
                Return Nothing
            End If

            Thread.Sleep(1000)

            CriarPendencia(idEquipamento, Pendencia.ReceberStatusSaidasDigitais)

            If Not EnviarExecucaoComandoEquipamento(idEquipamento, TipoComando.StatusSaidasDigitais) Then
                Return Nothing
            End If

            If Not AguardarRespostaComunicacao(idEquipamento, Pendencia.ReceberStatusSaidasDigitais, TIME_OUT_RECEBER_STATUS) Then
                RemoverPendencia(idEquipamento, Pendencia.ReceberStatusSaidasDigitais)
                Return Nothing
            End If

        Catch ex As Exception
            'Falha no envido do comando
            Return Nothing
        Finally
            'Encerrando a conexao
            Desconectar()
            RemoverEquipamentoOffline(idEquipamento)
            ' All three entries are removed no matter which stage the sequence reached.
            RemoverPendencia(idEquipamento, Pendencia.ReceberStatus)
            RemoverPendencia(idEquipamento, Pendencia.ReceberStatusEntradasDigitais)
            RemoverPendencia(idEquipamento, Pendencia.ReceberStatusSaidasDigitais)
        End Try

        ' Reached only when all three stages succeed, because every failure returns inside the Try
        ' or Catch. Only the StatusEquipamento table is returned, even though input and output
        ' statuses were also requested.
        Return _dadosStatusEquipamentos(idEquipamento).Item(TipoStatusReceber.StatusEquipamento)
    End Function

#End Region


End Class
