' Runs a TCP client to the device at the given IP on port 2051 through a small state machine on
' one background thread. AbrirComunicacao starts the thread in Conectar, a successful connection
' moves it to Pooling, Envia_Comando hands text over by switching to EnviarComando, and
' FechaComunicacao sets Desconectar so the loop closes the socket and ends. The caller's thread
' and the worker share the state field, the pending command, its six-character prefix and the
' confirmation flag, without locks. Lines read from the device go out through DadosRecebidos.
' After about 30 seconds without incoming data the loop pings the device, then either resends a
' command or returns to Conectar.
Imports System.Threading
Imports System.Net.Sockets
Imports System.Text
Imports Galnelia.Comum.TecnibraTCAIHM

Public Class TecnibraIHMSocket
    ''' <summary>
    ''' Parado is 0, the field's default, so a new instance starts stopped and AbrirComunicacao
    ''' accepts it.
    ''' </summary>
    Private Enum IHMSockTipoEstadoMaquina
        Parado = 0
        Conectar = 1
        EnviarComando = 2
        Pooling = 3
        Desconectar = 4
    End Enum

    ''' <summary>
    ''' Seconds used both as the connect wait in TentaConexao and, times 1000, as the stream read
    ''' and write timeouts.
    ''' </summary>
    Private myTIMEOUT As Double = 10
    Private myCLIENT As TcpClient
    Private mySTREAM As NetworkStream
    Private IsConnected As Boolean
    Private myESTADO_MAQUINA As IHMSockTipoEstadoMaquina
    ''' <summary>
    ''' Seconds slept at the end of each loop pass: 0.2 gives 200 ms.
    ''' </summary>
    Private myPOOL_TIME As Double = 0.2
    ''' <summary>
    ''' Set by Envia_Comando, then written and cleared by the worker in the EnviarComando state.
    ''' </summary>
    Private _dados_enviar As String
    ''' <summary>
    ''' Set by the caller when no reply is awaited, or by the worker when a line starts with the
    ''' sent prefix; Envia_Comando polls it.
    ''' </summary>
    Private _envio_confirmado As Boolean
    Private thrEXEC_MAQUINA As Thread
    ''' <summary>
    ''' Holds the full reply to the last command whose prefix ends in ";13;"; RetornaBufferRegistros
    ''' returns it.
    ''' </summary>
    Private _buffer_registros_off As String
    ''' <summary>
    ''' First six characters of a command still waiting for its reply; empty means no reply is being
    ''' matched.
    ''' </summary>
    Private _strComando_enviado As String = ""

    ''' <summary>
    ''' Raised on the caller's thread, only with ResultadoComando.Ok and empty data, after a
    ''' successful send.
    ''' </summary>
    Public Event ComandoProcessado(ByVal Result As ResultadoComando, ByVal Dados_Acesso As String)
    ''' <summary>
    ''' Raised only from TentaConexao, on the worker thread, when starting the connection throws.
    ''' </summary>
    Public Event Erro_Ocorrido(ByVal ex As Exception)
    Public Event DadosRecebidos(ByVal Dados As String)
    Public Event MudouEstadoComunicacao(ByVal Conectado As Boolean)

    ''' <summary>
    ''' Raised when the device sends a '$' byte.
    ''' </summary>
    Public Event HouveReconexao()

    Private _equipamento As String
    ''' <summary>
    ''' Fixed at 2051; no member changes it.
    ''' </summary>
    Private _porta_com As Integer = 2051
    Private _ip As String
    Private _comando_executar As String = ""

    Public ReadOnly Property IP() As String
        Get
            Return _ip
        End Get
    End Property

    Public ReadOnly Property Numero_porta() As Integer
        Get
            Return _porta_com
        End Get
    End Property

    Public ReadOnly Property Numero_Equipamento() As String
        Get
            Return _equipamento
        End Get
    End Property

    ''' <summary>
    ''' Cria uma nova comunicação com a máquina
    ''' </summary>
    ''' <param name="Ip">Ip da máquina</param>
    ''' <param name="Equipamento">Número da máquina</param>
    Public Sub New(ByVal Ip As String, _
                    ByVal Equipamento As String)
        _ip = Ip
        _equipamento = Equipamento
    End Sub

    ''' <summary>
    ''' Abre uma nova comunicação com a máquina
    ''' </summary>
    Public Sub AbrirComunicacao()
        ' Only a stopped instance starts a worker, so repeated calls never run two loops on the
        ' same socket.
        If myESTADO_MAQUINA <> IHMSockTipoEstadoMaquina.Parado Then
            Exit Sub
        End If
        myESTADO_MAQUINA = IHMSockTipoEstadoMaquina.Conectar
        thrEXEC_MAQUINA = New Thread(AddressOf ExecutaMaquina)
        thrEXEC_MAQUINA.Start()
    End Sub

    ''' <summary>
    ''' Encerra a comunicação com a máquina
    ''' </summary>
    Public Sub FechaComunicacao()
        ' Only the worker closes the socket, on its next pass. Join waits at most 5 seconds; after
        ' that the reference is dropped whether or not the thread has ended.
        myESTADO_MAQUINA = IHMSockTipoEstadoMaquina.Desconectar
        If thrEXEC_MAQUINA IsNot Nothing Then
            thrEXEC_MAQUINA.Join(5000)
            thrEXEC_MAQUINA = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Envia comando a máquina
    ''' </summary>
    ''' <param name="Dados">Comando para enviar a máquina</param>
    ''' <param name="NaoAguardarRetorno">Não aguarda o retorno da maquina</param>
    Public Function Envia_Comando(ByVal Dados As String, _
                                  Optional ByVal NaoAguardarRetorno As Boolean = False) As Boolean
        ' While still connecting, checks every 500 ms for up to 24 checks, about 12 seconds. lend
        ' reaches 25 only when every check still found Conectar.
        If myESTADO_MAQUINA = IHMSockTipoEstadoMaquina.Conectar Then
            Dim lend As Integer = 1
            Do
                Thread.Sleep(500)
                If myESTADO_MAQUINA <> IHMSockTipoEstadoMaquina.Conectar Then
                    Exit Do
                End If
                lend += 1
            Loop While lend <= 24
            If lend = 25 Then
                Return False
            End If
        ElseIf myESTADO_MAQUINA <> IHMSockTipoEstadoMaquina.Pooling Then
            Return False
        End If
        ' Commands end with a carriage return (13), added only when missing: "01;19;" becomes
        ' "01;19;" plus CR.
        If Right(Dados, 1) <> System.Convert.ToChar(13) Then
            Dados &= System.Convert.ToChar(13)
        End If
        ' Data and flag are set before the state changes, so the worker finds the text when it
        ' enters EnviarComando.
        _dados_enviar = Dados
        _envio_confirmado = NaoAguardarRetorno
        myESTADO_MAQUINA = IHMSockTipoEstadoMaquina.EnviarComando
        ' Clearing the prefix keeps later lines from being taken as this command's reply.
        If NaoAguardarRetorno = True Then
            _strComando_enviado = ""
            _envio_confirmado = True
        Else
            ' Polls every 500 ms for up to 10 checks, about 5 seconds, for the worker to match a
            ' reply. lend = 11 means none arrived.
            Dim lend As Integer = 1
            Do
                Thread.Sleep(500)
                If _envio_confirmado = True Then
                    Exit Do
                End If
                lend += 1
            Loop While lend <= 10
            If lend = 11 Then
                Return False
            End If
        End If
        RaiseEvent ComandoProcessado(ResultadoComando.Ok, "")
        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing until a ";13;" command has been answered.
    ''' </summary>
    Public Function RetornaBufferRegistros() As String
        Return _buffer_registros_off
    End Function

    ''' <summary>
    ''' Executa a "maquina" que gerencia a comunicação com
    ''' a máquina que disponibiliza os batimentos (AFD "online")
    ''' </summary>
    Private Sub ExecutaMaquina()
        ' Last line handled, so an identical repeated line can be dropped.
        Dim strAcessos As String = ""
        Dim timeout_pooling As Integer, lsecond As Integer
        Dim CAPTURADO As Boolean
        Dim QTDE_DADOS_LIDOS As Integer
        Dim DADOS_ENVIAR() As Byte
        Dim sBuffer As New StringBuilder

        Do
            ' Counts changes of Now.Second seen while in Pooling. With 200 ms passes this
            ' approximates seconds of silence. It resets in any other state and whenever data
            ' arrives.
            If myESTADO_MAQUINA <> IHMSockTipoEstadoMaquina.Pooling Then
                timeout_pooling = 0
            Else
                If lsecond <> Now.Second Then
                    timeout_pooling += 1
                    lsecond = Now.Second
                End If
                ' Pings up to 3 times, 1 second apart. ReenviaComando runs on its own thread
                ' because Envia_Comando waits for this loop to confirm the reply. Three failed
                ' pings send the machine back to Conectar.
                If timeout_pooling >= 30 Then


                    CAPTURADO = 0
                    For lend As Integer = 1 To 3
                        If My.Computer.Network.Ping(_ip) Then
                            Dim thRECONEXAO As New Thread(AddressOf ReenviaComando)
                            thRECONEXAO.Start()
                            Exit For
                        Else
                            If lend = 3 Then
                                myESTADO_MAQUINA = IHMSockTipoEstadoMaquina.Conectar
                                GeraEventoMudouEstadoComunicacao(False)
                            Else
                                Thread.Sleep(1000)
                            End If
                        End If
                    Next
                    timeout_pooling = 0
                End If
            End If

            Select Case myESTADO_MAQUINA
                Case IHMSockTipoEstadoMaquina.Conectar
                    ' Tenta conexão
                    If TentaConexao() Then
                        ' Checked again because FechaComunicacao may have set Desconectar during
                        ' the wait, and that must not be overwritten.
                        If myESTADO_MAQUINA = IHMSockTipoEstadoMaquina.Conectar Then
                            myESTADO_MAQUINA = IHMSockTipoEstadoMaquina.Pooling
                            GeraEventoMudouEstadoComunicacao(True)
                        End If
                    End If

                Case IHMSockTipoEstadoMaquina.Pooling
                    ' Verifica se há dados retornados
                    If mySTREAM.DataAvailable Then
                        timeout_pooling = 0
                        sBuffer.Length = 0
                        Do
                            Try
                                QTDE_DADOS_LIDOS = mySTREAM.ReadByte
                            Catch ex As Exception
                                QTDE_DADOS_LIDOS = -1
                            End Try

                            ' A '$' (36) is echoed back to the device and not stored.
                            If QTDE_DADOS_LIDOS = 36 Then   ' $
                                mySTREAM.WriteByte(36)
                                Dim thRECONEXAO As New Thread(AddressOf CriaEventoReconexao)
                                thRECONEXAO.Start()
                            ElseIf QTDE_DADOS_LIDOS <> -1 Then
                                sBuffer.Append(Chr(QTDE_DADOS_LIDOS))
                                If QTDE_DADOS_LIDOS = 13 Then
                                    Exit Do
                                End If
                            End If
                            ' The byte variable doubles as the counter. A For loop that runs to
                            ' the end leaves it at 4, so 4 means three 30 ms waits found nothing.
                            For QTDE_DADOS_LIDOS = 1 To 3
                                If mySTREAM.DataAvailable Then
                                    Exit For
                                Else
                                    Thread.Sleep(30)
                                End If
                            Next
                            If QTDE_DADOS_LIDOS = 4 Then
                                Exit Do
                            End If
                        Loop
                        If sBuffer.Length <> 0 Then
                            ' A line starting with the sent prefix, e.g. "01;13;", confirms the
                            ' send and is consumed, so it is not raised as data. For a ";13;"
                            ' prefix the whole line is kept first for RetornaBufferRegistros.
                            If Not String.IsNullOrEmpty(_strComando_enviado) Then
                                If sBuffer.ToString.StartsWith(_strComando_enviado) Then
                                    _envio_confirmado = True
                                    If _strComando_enviado.EndsWith(";13;") Then
                                        _buffer_registros_off = sBuffer.ToString
                                    End If
                                    _strComando_enviado = ""
                                    sBuffer.Length = 0
                                End If
                            End If
                            ' A line equal to the previous one is dropped; otherwise it becomes
                            ' the new reference.
                            If sBuffer.ToString.Equals(strAcessos) Then
                                sBuffer.Length = 0
                            Else
                                strAcessos = sBuffer.ToString
                            End If
                            ' Applies when characters 3 to 6 are ";15;", e.g. "01;15;...". The
                            ' first six characters plus CR are sent back. Then reading continues
                            ' until the buffer holds 415 characters, or stops after five failed
                            ' reads 300 ms apart. Length > 6 keeps Substring(2, 4) in range.
                            If sBuffer.Length > 6 AndAlso sBuffer.ToString.Substring(2, 4) = ";15;" Then
                                DADOS_ENVIAR = System.Text.Encoding.ASCII.GetBytes(sBuffer.ToString.Substring(0, 6) & ControlChars.Cr)
                                mySTREAM.Write(DADOS_ENVIAR, 0, DADOS_ENVIAR.Length)
                                Thread.Sleep(500)
                                Dim timeout As Integer = 0
                                Do While sBuffer.Length < 415
                                    ' Reset so a read that throws counts as a failure and does not
                                    ' reuse the previous byte.
                                    QTDE_DADOS_LIDOS = -1
                                    Try
                                        QTDE_DADOS_LIDOS = mySTREAM.ReadByte
                                        timeout = 0
                                    Catch ex As Exception

                                    End Try

                                    If QTDE_DADOS_LIDOS <> -1 Then
                                        sBuffer.Append(Chr(QTDE_DADOS_LIDOS))
                                    Else
                                        timeout += 1
                                        If timeout = 5 Then Exit Do
                                        Thread.Sleep(300)
                                    End If
                                Loop
                            End If
                            ' The length converts to Boolean, so any non-empty line is raised. It
                            ' goes out on a new thread with its own copy of the string, because
                            ' sBuffer is reused.
                            If sBuffer.Length Then
                                Dim thRECONEXAO As New Thread(AddressOf CriaEventoDadosRecebidos)
                                thRECONEXAO.Start(sBuffer.ToString)
                            End If
                        End If
                    End If

                Case IHMSockTipoEstadoMaquina.EnviarComando
                    ' Envia o comando
                    For lend As Integer = 1 To 3
                        Try
                            DADOS_ENVIAR = System.Text.Encoding.ASCII.GetBytes(_dados_enviar)
                            mySTREAM.Write(DADOS_ENVIAR, 0, DADOS_ENVIAR.Length)
                            ' The prefix is stored only when the caller waits for a reply and the
                            ' command is longer than six characters.
                            If _dados_enviar.Length > 6 AndAlso Not _envio_confirmado Then
                                _strComando_enviado = _dados_enviar.Substring(0, 6)
                            End If
                            _dados_enviar = ""
                            ' Returns to Pooling only if nothing, such as FechaComunicacao,
                            ' changed the state meanwhile.
                            If myESTADO_MAQUINA = IHMSockTipoEstadoMaquina.EnviarComando Then
                                myESTADO_MAQUINA = IHMSockTipoEstadoMaquina.Pooling
                            End If
                            Exit For
                        Catch ex As Exception
                            If lend = 3 Then
                                myESTADO_MAQUINA = IHMSockTipoEstadoMaquina.Conectar
                                GeraEventoMudouEstadoComunicacao(False)
                            Else
                                Thread.Sleep(500)
                            End If
                        End Try
                    Next

                Case IHMSockTipoEstadoMaquina.Desconectar
                    ' Faz a desconexao
                    FazDesconexao()
                    ' Parado lets AbrirComunicacao start a new worker. Exit Do ends this thread.
                    myESTADO_MAQUINA = IHMSockTipoEstadoMaquina.Parado
                    GeraEventoMudouEstadoComunicacao(False)
                    Exit Do
            End Select
            ' 1000 * 0.2 gives a 200 ms pause per pass.
            Thread.Sleep(1000 * myPOOL_TIME)
        Loop
    End Sub

    ''' <summary>
    ''' Cria um evento para informar a reconexão
    ''' </summary>
    Private Sub CriaEventoReconexao()
        RaiseEvent HouveReconexao()
    End Sub

    ''' <summary>
    ''' Cria um evento com os dados recebidos
    ''' </summary>
    ''' <param name="sBuffer">Os dados recebidos</param>
    Private Sub CriaEventoDadosRecebidos(ByVal sBuffer As Object)
        RaiseEvent DadosRecebidos(sBuffer.ToString)
    End Sub

    ''' <summary>
    ''' Faz a desconexao com a máquina
    ''' </summary>
    Private Sub FazDesconexao()
        ' Both are cleared so TentaConexao and SocketAccepted see that no client exists.
        If mySTREAM IsNot Nothing Then
            mySTREAM.Close()
            mySTREAM.Dispose()
        End If
        If myCLIENT IsNot Nothing Then
            myCLIENT.Close()
        End If
        mySTREAM = Nothing
        myCLIENT = Nothing
    End Sub

    ''' <summary>
    ''' Tenta conexao com a máquina
    ''' </summary>
    ''' <returns>True se sucesso, False se nao conseguiu conectar</returns>
    Private Function TentaConexao() As Boolean
        Dim result As Boolean = False
        ' Any earlier client is closed before a new one is made, including one whose connect timed
        ' out.
        If myCLIENT IsNot Nothing Then
            FazDesconexao()
        End If
        myCLIENT = New TcpClient
        IsConnected = False
        Try
            ' Connects asynchronously; SocketAccepted sets IsConnected. This thread polls every 50
            ' ms for up to myTIMEOUT (10) seconds, and the result stays False on timeout.
            myCLIENT.BeginConnect(_ip, _porta_com, AddressOf SocketAccepted, Nothing)
            Dim timeout_host As Date = Now
            Do While Not IsConnected ' Aguarda
                Thread.Sleep(50)
                If Now.Subtract(timeout_host).TotalSeconds >= myTIMEOUT Then
                    Exit Do
                End If
            Loop
            If IsConnected Then
                result = True
                mySTREAM = myCLIENT.GetStream
                ' 10 * 1000 = 10000 ms, so a blocked ReadByte or Write throws after 10 seconds.
                ' The read loops treat that as no data.
                mySTREAM.ReadTimeout = myTIMEOUT * 1000
                mySTREAM.WriteTimeout = myTIMEOUT * 1000
            End If
        Catch ex As Exception
            result = False
            RaiseEvent Erro_Ocorrido(ex)
            ' Stays in Conectar so the next pass retries.
            myESTADO_MAQUINA = IHMSockTipoEstadoMaquina.Conectar
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Procedimento chamado para assincrono de conexao
    ''' </summary>
    ''' <param name="ar">Objeto de status assincrono da conexão</param>
    Private Sub SocketAccepted(ByVal ar As IAsyncResult)
        ' The callback can arrive after FazDesconexao has cleared the client.
        If myCLIENT Is Nothing Then
            Exit Sub
        End If
        If ar.IsCompleted Then
            Try
                ' EndConnect throws when the connect failed. IsConnected then stays False, and
                ' TentaConexao times out.
                myCLIENT.EndConnect(ar)
                IsConnected = True
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Cria evento indicando se o socket esta conectado ou nao
    ''' </summary>
    ''' <param name="Conectado">Indica se está conectado ou não</param>
    Private Sub GeraEventoMudouEstadoComunicacao(ByVal Conectado As Boolean)
        ' Raised on a separate thread so a slow handler cannot stall the worker. Two quick changes
        ' may reach handlers in either order.
        Dim thrEVENTO As New Thread(AddressOf ThreadMudouEstadoComunicacao)
        thrEVENTO.Start(Conectado)
    End Sub

    ''' <summary>
    ''' Thread que gera o evento de mudanca de estado de comunicao
    ''' </summary>
    ''' <param name="Conectado">Indica se está conectado ou não</param>
    Private Sub ThreadMudouEstadoComunicacao(ByVal Conectado As Object)
        RaiseEvent MudouEstadoComunicacao(Conectado)
    End Sub

    ''' <summary>
    ''' Reenvia o comando para a máquina depois de um reset
    ''' </summary>
    Private Sub ReenviaComando()
        Try
            For lend As Integer = 1 To 3
                ' Sends the equipment number as two digits plus ";19;": "7" becomes "07;19;". Each
                ' attempt can wait several seconds inside Envia_Comando. If CInt throws, the Catch
                ' ends the attempts silently.
                If Not Envia_Comando(CInt(_equipamento).ToString("00") & ";19;") Then
                    If lend = 3 Then
                        myESTADO_MAQUINA = IHMSockTipoEstadoMaquina.Conectar
                        GeraEventoMudouEstadoComunicacao(False)
                    End If
                Else
                    Exit For
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

End Class
