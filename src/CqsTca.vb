' Drives access-control turnstiles through the native TCA.dll: it sets the device clock in one-off
' offline calls and keeps a polling thread per registered device for online operation.
' AdicionarEquipamento fills four parallel lists (device, paused flag, thread, lock object) that
' share one index, and IniciarOnline starts a thread per paused device. Each Pooling thread owns
' its device's port, turns card, keypad and biometric reads into RecebeuDadosOnline events and arm
' turns into GirouBracoCatraca events. EnviarRespostaOnline sends the host's grant or denial back
' under the same per-device lock, so it never interleaves with a poll. FinalizarOnline stops one
' device or all of them.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.IO
Imports Galnelia.Comum.modPUBLICO
Imports Galnelia.Comum.Equipamentos
Public Class CqsTca
    Implements IEquipamentoOffline

    ''' <summary>
    ''' Native entry points of TCA.dll; each returns False on failure, and every call except the
    ''' port open and close addresses a device by its numeric code.
    ''' </summary>
    Private Declare Function InicializaComunicacao Lib "TCA.dll" (ByVal portacom As Integer) As Boolean
    Private Declare Function InicializacaoRelogio Lib "TCA.dll" (ByVal catraca As Integer, ByVal buffer As String) As Boolean
    Private Declare Function EncerraComunicacao Lib "TCA.dll" () As Boolean
    Private Declare Function AcertaDataHora Lib "TCA.dll" (ByVal catraca As Integer, ByVal dia As Integer, ByVal mes As Integer, ByVal ano As Integer, ByVal hora As Integer, ByVal minuto As Integer, ByVal segundo As Integer) As Boolean
    ''' <summary>
    ''' Polling fills one status byte by reference; Pooling only fetches a packet when that byte
    ''' comes back as 49.
    ''' </summary>
    Private Declare Function Polling Lib "TCA.dll" (ByVal catraca As Integer, ByRef dados As Byte) As Boolean
    ''' <summary>
    ''' Fills the caller's array; Pooling passes a 16-byte buffer, indexes 0 to 15, which
    ''' LerPacoteDadosAcesso reads.
    ''' </summary>
    Private Declare Function SolicitaDados Lib "TCA.dll" (ByVal catraca As Integer, ByVal dados() As Byte) As Boolean
    Private Declare Function ConfirmaRecebimento Lib "TCA.dll" (ByVal catraca As Integer, ByVal situacao As Integer) As Boolean
    Private Declare Function AcionaSolenoide Lib "TCA.dll" (ByVal catraca As Integer, ByVal direcao As Integer, ByVal tempo As Integer, ByVal motivo As String) As Boolean
    Private Declare Function AcessoNegado Lib "TCA.dll" (ByVal catraca As Integer, ByVal motivo As String) As Boolean

    Public Event AlterouEstadoOnline(ByVal conectado As Boolean, ByVal equipamentoID As Integer)
    Public Event RecebeuDadosOnline(ByVal dadosAcesso As DadosAcesso)
    Public Event GirouBracoCatraca(ByVal dadosGiro As DadosGiro)
    Public Event Mensagem As IEquipamentoOffline.MensagemEventHandler Implements IEquipamentoOffline.Mensagem
    Public Event GerouLog(ByVal tipoPacoteRegistro As TipoPacoteRegistro, ByVal linha As String)

    ''' <summary>
    ''' Values match the digit character stored in byte 0 of a packet, which LerPacoteDadosAcesso
    ''' converts to a number.
    ''' </summary>
    Public Enum TipoInformacao As Byte
        CartaoLidoPeloLeitor1 = 1
        CartaoLidoPeloLeitor2 = 2
        GiroDeBraco = 3
        TimeoutDeAcionamento = 4
        CodigoLidoPeloTeclado = 5
        LeitorBiometrico = 7
    End Enum

    ''' <summary>
    ''' Byte 1 of a packet holds one of the characters 1, 2, G, g, E or S, and LerPacoteDadosAcesso
    ''' maps them to these values in that order.
    ''' </summary>
    Public Enum TipoComplemento As Byte
        PassagemDoCartaoNaDirecao1 = 0
        PassagemDoCartaoNaDirecao2 = 1
        GiroDoBracoNaDirecao1 = 2
        GiroDoBracoNaDirecao2 = 3
        DigitacaoNoTecladoParaEntrada = 4
        DigitacaoNoTecladoParaSaida = 5
    End Enum

    Public Class DadosAcesso
        Public Property TipoInfo As TipoInformacao
        Public Property Complemento As TipoComplemento
        Public Property Matricula As String
        Public Property DataHora As DateTime
        Public Property EquipamentoID As Integer
        Public Property EquipamentoCodigo As String
        Public Property SentidoSaida As Boolean
        Public Property Periferico As TiposPerifericos
    End Class

    Public Class DadosGiro
        Public Property Matricula As String
        Public Property EquipamentoID As Integer
        Public Property EquipamentoCodigo As String
        Public Property DataHora As DateTime
        Public Property Sentido As Char
    End Class

    Private _minhaSessao As Sessao

    ''' <summary>
    ''' These four lists are parallel: AdicionarEquipamento appends to all of them together, so a
    ''' device's index is valid in each one. FinalizarOnline() clears all four, which invalidates
    ''' every index.
    ''' </summary>
    Private _listaEquipamentosOnline As New List(Of stuEQUIPAMENTO)
    Private _listaEquipamentosPausados As New List(Of Boolean)
    Private _listaThreadPooling As New List(Of Thread)
    Private _listaLockOnline As New List(Of Object)
    ''' <summary>
    ''' Read by every polling thread at the top of its loop; setting it makes each thread leave its
    ''' loop on its next pass.
    ''' </summary>
    Private _finalizarPooling As Boolean

    ''' <summary>
    ''' When True, Conectar and Desconectar leave the port as it is, so offline calls run over
    ''' whatever connection is already open.
    ''' </summary>
    Public Property ComunicandoOfflineDuranteOnline As Boolean

    Public Sub New(ByVal dllSessao As Sessao)
        _minhaSessao = dllSessao

        ' Checks the application folder for the DLL up front, so a missing library fails here and
        ' not on the first native call.
        If Not File.Exists(_minhaSessao.CaminhoApp + "TCA.dll") Then
            Throw New FileNotFoundException(_minhaSessao.TraduzPalavra("Arquivo não encontrado"), _minhaSessao.CaminhoApp + "TCA.dll")
        End If
    End Sub

#Region "Implementacao Interface"

    Public Function EnviaDataHora(ByRef dadosEquip As stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE Implements IEquipamentoOffline.EnviaDataHora
        Dim retorno As New stuRESPOSTA_OFFLINE

        ' With the online service running, offline calls are refused unless the device is set to
        ' communicate only through the server.
        If (Not dadosEquip.ComunicarServidor) And ServicoRodando(_minhaSessao) Then
            retorno.ErroComunicacao = True
            retorno.MensagemErro = _minhaSessao.TraduzPalavra("Para comunicar offline com este equipamento enquanto o Serviço Online estiver em execução, deve-se utilizar a opção 'Comunicar somente atráves do Serviço Online'.")
            Return retorno
        End If

        retorno = Conectar(dadosEquip)

        If retorno.ErroComunicacao Then Return retorno

        With dadosEquip
            ' Sends the local clock's day, month, year, hour, minute and second, read as separate
            ' Now calls.
            If Not AcertaDataHora(.Codigo, Now.Day, Now.Month, Now.Year, Now.Hour, Now.Minute, Now.Second) Then
                retorno.MensagemErro = "Erro ao enviar data e hora"
                retorno.ErroComunicacao = True
            End If
        End With

        ' Runs whether or not the time was accepted, so the port opened by Conectar is always
        ' closed again.
        Desconectar()
        Return retorno
    End Function

    ''' <summary>
    ''' Both methods report the feature as unsupported through an error response, not through an
    ''' exception.
    ''' </summary>
    Public Function EnviarPessoas(ByRef dadosEquip As stuEQUIPAMENTO, ByVal somenteSemDigital As Boolean, ByVal ignorarBloqueados As Boolean) As stuRESPOSTA_OFFLINE
        Return New stuRESPOSTA_OFFLINE With {.ErroComunicacao = True, .MensagemErro = _minhaSessao.TraduzPalavra("Função não suportada por este equipamento.")}
    End Function

    Public Function RecebeRegistrosOffline(ByVal dadosEquip As stuEQUIPAMENTO, Optional ByVal naoConectar As Boolean = False) As stuRESPOSTA_OFFLINE Implements IEquipamentoOffline.RecebeRegistrosOffline
        Return New stuRESPOSTA_OFFLINE With {.ErroComunicacao = True, .MensagemErro = _minhaSessao.TraduzPalavra("Função não suportada por este equipamento.")}
    End Function

    Public Sub AdicionarEquipamento(ByVal dadosEquip As stuEQUIPAMENTO)
        ' Duplicates are detected by ID; a second registration of the same ID is ignored, even if
        ' its other fields differ.
        For x As Integer = 0 To _listaEquipamentosOnline.Count - 1
            If _listaEquipamentosOnline(x).ID = dadosEquip.ID Then Exit Sub
        Next x

        _listaEquipamentosOnline.Add(dadosEquip)
        ' A new device starts paused, which is the state ThreadInicializaOnline looks for when it
        ' starts polling.
        _listaEquipamentosPausados.Add(True)
        _listaThreadPooling.Add(Nothing)
        _listaLockOnline.Add(New Object)
    End Sub

    ''' <summary>
    ''' Counts every registered device, whether paused or polling.
    ''' </summary>
    Public Function TotalEquipsOnline() As Integer
        Return _listaEquipamentosOnline.Count
    End Function

    Public Sub IniciarOnline()
        Dim meuThread As Thread

        _finalizarPooling = False

        ' Thread setup runs on a separate thread, so IniciarOnline returns without waiting for
        ' polling to start.
        meuThread = New Thread(AddressOf ThreadInicializaOnline)
        meuThread.Start()
    End Sub

    Public Sub FinalizarOnline()
        _finalizarPooling = True

        For Each thr As Thread In _listaThreadPooling
            ' Each polling thread gets up to 3000 ms to see _finalizarPooling and leave its loop
            ' before it is aborted.
            If thr IsNot Nothing AndAlso thr.IsAlive AndAlso Not thr.Join(3000) Then thr.Abort()
        Next thr

        For x As Integer = 0 To _listaEquipamentosOnline.Count - 1
            RaiseEvent AlterouEstadoOnline(False, _listaEquipamentosOnline(x).ID)
        Next x

        ' One port shutdown for the whole DLL, after all threads have stopped.
        EncerraComunicacao()

        ' After the lists are cleared, devices must be registered again with AdicionarEquipamento
        ' before IniciarOnline.
        _listaEquipamentosOnline.Clear()
        _listaEquipamentosPausados.Clear()
        _listaThreadPooling.Clear()
        _listaLockOnline.Clear()

        Thread.Sleep(1000)
    End Sub

    Public Sub FinalizarOnline(ByVal equipamentoID As Integer)
        Dim indiceEquipamento As Integer = -1

        For x As Integer = 0 To _listaEquipamentosOnline.Count - 1
            With _listaEquipamentosOnline(x)
                If .ID = equipamentoID Then
                    indiceEquipamento = x
                    Exit For
                End If
            End With
        Next x

        If indiceEquipamento = -1 Then Exit Sub

        ' Pauses the device under its lock. The thread stays alive but stops polling, and a later
        ' IniciarOnline clears the flag again. The sleep keeps the lock for one second.
        SyncLock _listaLockOnline(indiceEquipamento)
            _listaEquipamentosPausados(indiceEquipamento) = True
            Thread.Sleep(1000)
        End SyncLock
    End Sub

    Public Sub EnviarRespostaOnline(ByVal respostaOnline As stuRESPOSTA_ONLINE, ByVal equipamentoNumero As String)
        Dim tipoAciona As Byte
        Dim indiceEquipamento As Integer
        Dim sucesso As Boolean

        ' Maps the grant to the DLL direction code: Negado 0, Entrada 1, Saida 2, AmbosOsLados 3.
        ' Any other value leaves 0.
        Select Case respostaOnline.Liberacao
            Case TiposRespostaOnline.Negado
                tipoAciona = 0
            Case TiposRespostaOnline.Entrada
                tipoAciona = 1
            Case TiposRespostaOnline.Saida
                tipoAciona = 2
            Case TiposRespostaOnline.AmbosOsLados
                tipoAciona = 3
        End Select

        ' Message time is clamped to 1–9 and 0 becomes 3. For example, 0 gives 3, 12 gives 9 and 5
        ' stays 5.
        If respostaOnline.TempoMensagem = 0 Then
            respostaOnline.TempoMensagem = 3
        ElseIf respostaOnline.TempoMensagem > 9 Then
            respostaOnline.TempoMensagem = 9
        End If

        ' Text is cut to 16 characters; a 20-character message keeps only its first 16.
        If respostaOnline.Mensagem.Length > 16 Then
            respostaOnline.Mensagem = respostaOnline.Mensagem.Substring(0, 16)
        End If

        ' Unlike the other methods, this matches devices by Codigo, not by ID. Only the first
        ' match is used, and if none matches nothing is sent and nothing is logged.
        For indiceEquipamento = 0 To _listaEquipamentosOnline.Count - 1
            With _listaEquipamentosOnline(indiceEquipamento)
                If equipamentoNumero <> .Codigo Then Continue For
            End With

            ' Shares the device's lock with Pooling, so the command is not sent while that device
            ' is being polled.
            SyncLock _listaLockOnline(indiceEquipamento)
                If respostaOnline.Liberacao = TiposRespostaOnline.Negado Then
                    sucesso = AcessoNegado(equipamentoNumero, respostaOnline.Mensagem)
                Else
                    sucesso = AcionaSolenoide(equipamentoNumero, tipoAciona, respostaOnline.TempoMensagem, respostaOnline.Mensagem)
                End If
            End SyncLock

            If Not sucesso Then RaiseEvent GerouLog(TipoPacoteRegistro.Evento, "Erro ao enviar. Equipamento: " + equipamentoNumero + ".")

            Exit For
        Next indiceEquipamento
    End Sub

#End Region

    ''' <summary>
    ''' Each of these members does nothing; the configuration and data-list functions return
    ''' Nothing, which callers must handle.
    ''' </summary>
    Public Sub ApagaListaDadosOffline() Implements IEquipamentoOffline.ApagaListaDadosOffline
    End Sub

    Public Function EnviaConfiguracoes(ByVal dadosEquip As stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE Implements IEquipamentoOffline.EnviaConfiguracoes
        Return Nothing
    End Function

    Public Function RecebeConfiguracoes(ByRef dadosEquip As stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE Implements IEquipamentoOffline.RecebeConfiguracoes
        Return Nothing
    End Function

    Public Function RetornaListaDadosOffline() As List(Of stuDADOSOFFLINE) Implements IEquipamentoOffline.RetornaListaDadosOffline
        Return Nothing
    End Function

    Private Function Conectar(ByVal dadosEquip As stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE
        Dim retorno As New stuRESPOSTA_OFFLINE
        Dim mensagem As String
        Dim catraca As Integer

        ' A connection is assumed to exist already, so an empty, error-free response is returned
        ' and no port is opened.
        If ComunicandoOfflineDuranteOnline Then
            Return New stuRESPOSTA_OFFLINE
        End If

        ' The DLL is given PortaCOM minus one, so a device set to port 3 is opened as 2.
        If Not InicializaComunicacao(dadosEquip.PortaCOM - 1) Then
            retorno.MensagemErro = "Erro ao abrir porta de comunicação"
            retorno.ErroComunicacao = True
            Return retorno
        End If

        With dadosEquip
            catraca = .Codigo
        End With

        mensagem = ""

        If Not InicializacaoRelogio(catraca, mensagem) Then
            retorno.MensagemErro = "Falha ao conectar com o equipamento"
            retorno.ErroComunicacao = True
            ' Closes the port again when the clock handshake fails, so a failed Conectar leaves
            ' nothing open.
            Desconectar()
        End If

        Return retorno
    End Function

    Private Function Desconectar() As Boolean
        If ComunicandoOfflineDuranteOnline Then Return True

        Return EncerraComunicacao()
    End Function

    Private Sub ThreadInicializaOnline()
        Try
            For x As Integer = 0 To _listaEquipamentosOnline.Count - 1
                ' Only paused devices are started, so devices that are already polling are left
                ' alone when IniciarOnline is called again.
                If Not _listaEquipamentosPausados(x) Then Continue For

                _listaEquipamentosPausados(x) = False

                If _listaThreadPooling(x) Is Nothing Then
                    ' The copy gives each lambda its own index, not the loop variable shared
                    ' across iterations.
                    Dim indice As Integer = x

                    ' A thread is created only once per index; a device paused by
                    ' FinalizarOnline(ID) keeps its thread and only has its flag cleared.
                    _listaThreadPooling(indice) = New Thread(Sub() Pooling(indice))
                End If
            Next x

            ' Starts every thread that is not alive, including ones created on earlier calls.
            For Each thrPooling As Thread In _listaThreadPooling
                If Not thrPooling.IsAlive Then thrPooling.Start()
            Next thrPooling

        Catch ex As Exception
            GravaErro(_minhaSessao, ex)

        End Try
    End Sub

    ''' <summary>
    ''' Runs on its own thread for one device index. liberado tracks whether the device is
    ''' answering, so AlterouEstadoOnline fires only when that changes. mensagem carries the last
    ''' Matricula read, to attach to the following arm turn.
    ''' </summary>
    Private Sub Pooling(ByVal indiceEquipamento As Integer)
        Dim liberado As Boolean
        Dim ultimaVerificacao As DateTime
        Dim buffer(15) As Byte
        Dim byteDado As Byte
        Dim mensagem As String = String.Empty
        Dim pacoteDadosAcesso As DadosAcesso
        Dim pacoteDadosGiro As DadosGiro

        ' Opens the port and runs the clock handshake once; return values are not checked here,
        ' since a failing device only shows up as failed polls later.
        InicializaComunicacao(_listaEquipamentosOnline(indiceEquipamento).PortaCOM - 1)
        InicializacaoRelogio(_listaEquipamentosOnline(indiceEquipamento).Codigo, "")

        Do While True
            If _finalizarPooling Then Exit Do

            SyncLock _listaLockOnline(indiceEquipamento)
                ' While paused, the loop goes round again without polling and resets liberado, so
                ' resuming raises a fresh connected event. Continue Do leaves the SyncLock block,
                ' which releases the lock.
                If _listaEquipamentosPausados(indiceEquipamento) Then
                    liberado = False
                    Continue Do
                End If

                ' Zeroed before each poll, so the packet branch below runs only if Polling writes
                ' 49 into it.
                byteDado = 0

                If Not Polling(_listaEquipamentosOnline(indiceEquipamento).Codigo, byteDado) Then
                    If liberado Then
                        liberado = False

                        ' Marks when the link went down. A device that never answered still has
                        ' DateTime.MinValue here, so its first failed poll triggers a handshake at
                        ' once.
                        ultimaVerificacao = Now

                        RaiseEvent AlterouEstadoOnline(False, _listaEquipamentosOnline(indiceEquipamento).ID)
                    End If

                    ' After more than five seconds of failed polls, the clock handshake is retried
                    ' and the 100 ms sleep is skipped for that pass.
                    If (Now - ultimaVerificacao).TotalSeconds > 5 Then
                        ultimaVerificacao = Now
                        InicializacaoRelogio(_listaEquipamentosOnline(indiceEquipamento).Codigo, "")

                        Continue Do
                    End If
                Else
                    If Not liberado Then
                        liberado = True

                        RaiseEvent AlterouEstadoOnline(True, _listaEquipamentosOnline(indiceEquipamento).ID)
                    End If
                End If

                ' When the status byte is 49, a packet is fetched and acknowledged before it is
                ' parsed, so a packet that fails to parse or is rejected is still acknowledged.
                If byteDado = 49 And SolicitaDados(_listaEquipamentosOnline(indiceEquipamento).Codigo, buffer) Then
                    ConfirmaRecebimento(_listaEquipamentosOnline(indiceEquipamento).Codigo, 1)

                    pacoteDadosAcesso = New DadosAcesso
                    Try
                        LerPacoteDadosAcesso(buffer, pacoteDadosAcesso)
                    Catch ex As Exception
                        ' A packet that does not parse is dropped, as one the check below rejects.
                        GravaErro(_minhaSessao, ex)
                        Continue Do
                    End Try

                    If Not ConsistirDadosAcesso(pacoteDadosAcesso) Then Continue Do

                    If pacoteDadosAcesso.TipoInfo = TipoInformacao.GiroDeBraco Then
                        pacoteDadosGiro = New DadosGiro
                        pacoteDadosGiro.EquipamentoID = _listaEquipamentosOnline(indiceEquipamento).ID
                        pacoteDadosGiro.EquipamentoCodigo = _listaEquipamentosOnline(indiceEquipamento).Codigo
                        ' An arm-turn packet has no Matricula, so the event reports the one from
                        ' this device's last access packet, or an empty string if none has been
                        ' seen yet.
                        pacoteDadosGiro.Matricula = mensagem
                        pacoteDadosGiro.DataHora = Now
                        ' Direction 1 becomes "E". Direction 2 and any other complement become
                        ' "S".
                        pacoteDadosGiro.Sentido = If(pacoteDadosAcesso.Complemento = TipoComplemento.GiroDoBracoNaDirecao1, "E"c, "S"c)

                        GerarEventoGiro(pacoteDadosGiro)
                    Else
                        mensagem = pacoteDadosAcesso.Matricula
                        pacoteDadosAcesso.EquipamentoID = _listaEquipamentosOnline(indiceEquipamento).ID
                        pacoteDadosAcesso.EquipamentoCodigo = _listaEquipamentosOnline(indiceEquipamento).Codigo

                        Select Case pacoteDadosAcesso.TipoInfo
                            Case TipoInformacao.CodigoLidoPeloTeclado
                                pacoteDadosAcesso.Periferico = TiposPerifericos.Teclado

                            Case TipoInformacao.LeitorBiometrico
                                pacoteDadosAcesso.Periferico = TiposPerifericos.Biometria

                            Case Else
                                pacoteDadosAcesso.Periferico = TiposPerifericos.NaoInformado

                        End Select

                        GerarEventoOnline(pacoteDadosAcesso)
                    End If
                End If

                ' Sleeps while still holding the lock, so EnviarRespostaOnline waits at least this
                ' long between polls of the same device.
                Thread.Sleep(100)
            End SyncLock
        Loop
    End Sub

#Region "Converter Pacotes"

    ''' <summary>
    ''' Parses the 16-byte packet in place. A non-digit in byte 0 or a bad date makes this throw,
    ''' and Pooling catches that and drops the packet.
    ''' </summary>
    Private Sub LerPacoteDadosAcesso(ByVal bufferDadosAcesso As Byte(), ByRef dadosAcesso As DadosAcesso)
        Dim strComplemento As String
        Dim dataHora As Text.StringBuilder

        ' Byte 0 is a digit character. For example 0x33 becomes "3" and then 3, GiroDeBraco.
        dadosAcesso.TipoInfo = CByte(Chr(bufferDadosAcesso(0)).ToString)
        strComplemento = Chr(bufferDadosAcesso(1)).ToString

        ' A complement character outside this set leaves the default value 0,
        ' PassagemDoCartaoNaDirecao1.
        If strComplemento = "1" Then
            dadosAcesso.Complemento = TipoComplemento.PassagemDoCartaoNaDirecao1
        ElseIf strComplemento = "2" Then
            dadosAcesso.Complemento = TipoComplemento.PassagemDoCartaoNaDirecao2
        ElseIf strComplemento = "G" Then
            dadosAcesso.Complemento = TipoComplemento.GiroDoBracoNaDirecao1
        ElseIf strComplemento = "g" Then
            dadosAcesso.Complemento = TipoComplemento.GiroDoBracoNaDirecao2
        ElseIf strComplemento = "E" Then
            dadosAcesso.Complemento = TipoComplemento.DigitacaoNoTecladoParaEntrada
        ElseIf strComplemento = "S" Then
            dadosAcesso.Complemento = TipoComplemento.DigitacaoNoTecladoParaSaida
        End If

        ' Arm-turn and timeout packets stop after the type and complement, leaving Matricula,
        ' DataHora and SentidoSaida unset.
        If dadosAcesso.TipoInfo <> TipoInformacao.GiroDeBraco And dadosAcesso.TipoInfo <> TipoInformacao.TimeoutDeAcionamento Then
            ' Bytes 2 to 8 are seven bytes, read as 14 hexadecimal digits.
            dadosAcesso.Matricula = ConverterPacoteDadosAcesso(bufferDadosAcesso, 2, 8)
            dataHora = New Text.StringBuilder
            ' Bytes 9 to 14 each give two hexadecimal digits, joined as a/b/c d:e:f.
            ' DateTime.Parse then reads that text in the current culture.
            dataHora.Append(ConverterPacoteDadosAcesso(bufferDadosAcesso, 9, 9))
            dataHora.Append("/")
            dataHora.Append(ConverterPacoteDadosAcesso(bufferDadosAcesso, 10, 10))
            dataHora.Append("/")
            dataHora.Append(ConverterPacoteDadosAcesso(bufferDadosAcesso, 11, 11))
            dataHora.Append(" ")
            dataHora.Append(ConverterPacoteDadosAcesso(bufferDadosAcesso, 12, 12))
            dataHora.Append(":")
            dataHora.Append(ConverterPacoteDadosAcesso(bufferDadosAcesso, 13, 13))
            dataHora.Append(":")
            dataHora.Append(ConverterPacoteDadosAcesso(bufferDadosAcesso, 14, 14))
            dadosAcesso.DataHora = DateTime.Parse(dataHora.ToString)
            ' True when the first hex digit of byte 15 is 3. For example 0x31 gives "31" and so
            ' True, while 0x21 gives False.
            dadosAcesso.SentidoSaida = (ConverterPacoteDadosAcesso(bufferDadosAcesso, 15, 15).Substring(0, 1) = "3")
        End If
    End Sub

    ''' <summary>
    ''' Each byte becomes two uppercase hexadecimal digits with no separator. For example bytes 0x12
    ''' and 0x34 give "1234", so BCD-coded digits read back as their decimal text.
    ''' </summary>
    Private Function ConverterPacoteDadosAcesso(ByVal buffer As Byte(), ByVal posInicial As Integer, ByVal posFinal As Integer) As String
        Dim resultado As String = String.Empty

        For x As Integer = posInicial To posFinal
            resultado += BitConverter.ToString(buffer, x, 1)
        Next x

        Return resultado
    End Function

#End Region

    Private Function ConsistirDadosAcesso(ByVal dadosAcesso As DadosAcesso) As Boolean
        Dim matricula As Long

        ' Timeout packets and packets whose Matricula is not numeric raise no event. Arm-turn
        ' packets carry no Matricula and always pass.
        If dadosAcesso.TipoInfo = TipoInformacao.TimeoutDeAcionamento Then Return False
        If dadosAcesso.TipoInfo = TipoInformacao.GiroDeBraco Then Return True
        ' Matricula is hexadecimal text, so a byte holding A to F, such as 0x5A, makes the parse
        ' fail and the packet is dropped.
        If Not Long.TryParse(dadosAcesso.Matricula, matricula) Then Return False

        Return True
    End Function

    Private Sub GerarEventoGiro(ByVal dadosGiro As DadosGiro)
        ' The event is raised on a new thread, so handlers run without the device lock and do not
        ' delay polling. Handlers that update a UI must marshal the call themselves.
        Dim meuThread As New Thread(Sub() RaiseEvent GirouBracoCatraca(dadosGiro))

        meuThread.Start()
    End Sub

    Private Sub GerarEventoOnline(ByVal dadosAcesso As DadosAcesso)
        ' Same as GerarEventoGiro: each access packet gets its own short-lived thread, so handlers
        ' for successive packets may run concurrently.
        Dim meuThread As New Thread(Sub() RaiseEvent RecebeuDadosOnline(dadosAcesso))

        meuThread.Start()
    End Sub

End Class
