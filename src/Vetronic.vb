' Talks to a Vetronic turnstile in two ways. In offline mode it writes text files and runs the
' external megacomm and megaconfig2 programs with command lines built from the stored
' configuration. It then reads megacomm's result from info.txt and parses the downloaded
' Registros.txt. In online mode, IniciarOnline starts a background thread that pings the device,
' keeps a TCP connection open and reads carriage-return-terminated, semicolon-separated messages,
' which it turns into events. ResponderAcesso writes the answer on the same socket. The parsed
' settings in _configuracoes, the reader types in _configuracoesLeitor and the list of downloaded
' records are shared by both paths, and _configuracoes must be filled before Conectar or
' ResponderAcesso is used.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class Vetronic
    Implements IEquipamentoOffline

    ''' <summary>
    ''' Session used for translations, error logging, database access and CaminhoApp, the base
    ''' folder under which the Vetronic files and programs are found.
    ''' </summary>
    Private _sessao As Sessao
    Private _conexao As Galnelia.DBA.IDBConnection
    ''' <summary>
    ''' Number of rows returned by the people query in RetornarPessoas; it is shown in the progress
    ''' message and is not the number of lines written to Pessoas.txt.
    ''' </summary>
    Private _totalPessoas As Integer
    Private _consulta As Consultas
    ''' <summary>
    ''' Polled at the top of each pass of the online loop; PararOnline sets it and then waits for
    ''' the thread to end.
    ''' </summary>
    Private _pararOnline As Boolean
    Private _threadOnline As Threading.Thread
    Private _totalRegistros As Integer
    Private _estaConectado As Boolean
    ''' <summary>
    ''' Time of the last connection attempt in the online loop, used for the ten-second
    ''' disconnection check.
    ''' </summary>
    Private _ultimaDataTesteConexao As Date
    ''' <summary>
    ''' Stays Nothing until LerConfiguracoesTipoDeLeitora runs once; after that
    ''' TratarRegistrosBatidas no longer opens a TCP connection to read reader types.
    ''' </summary>
    Private _configuracoesLeitor As ConfiguracoesLeitores
    ''' <summary>
    ''' Settings used by Conectar, TestarConexao, ResponderAcesso and LerConfiguracoesTipoDeLeitora.
    ''' IniciarOnline and TratarRegistrosBatidas fill it; other methods parse their own local copy.
    ''' </summary>
    Private _configuracoes As ConfiguracoesVetronic
    ''' <summary>
    ''' Grows with every download until ApagaListaDadosOffline clears it; RetornaListaDadosOffline
    ''' hands out this same instance.
    ''' </summary>
    Private _registrosOffLine As New List(Of stuDADOSOFFLINE)
    Private _clienteTCP As TcpClient
    Private _streamTcp As NetworkStream
    ''' <summary>
    ''' Equipment passed to IniciarOnline, sent with the online events and used when records are
    ''' downloaded from the online thread.
    ''' </summary>
    Private _dadosEquip As Equipamentos.stuEQUIPAMENTO
    ''' <summary>
    ''' Reflects only the last of the PING_N_VEZES pings made in TestarConexao.
    ''' </summary>
    Private _estaPingando As Boolean
    ''' <summary>
    ''' Direction of the most recent access request, set in TratarMensagemRecebida and read by
    ''' ResponderAcesso to decide whether both sides are released.
    ''' </summary>
    Private _ultimoSentidoSolicitacaoAcesso As TiposRespostaOnline

    Public Property EquipamentoId As Integer

#Region "Comandos"

    ''' <summary>
    ''' Command names for megacomm; ObterParametros puts each one after a slash and chooses the
    ''' trailing argument from it.
    ''' </summary>
    Private Const CMD_ENVIAR_DATA_HORA As String = "edh"
    Private Const CMD_ENVIAR_HORARIOS As String = "etj"
    Private Const CMD_ENVIAR_PESSOAS As String = "etc"
    Private Const CMD_RECEBER_BATIDAS As String = "rdd"

    ''' <summary>
    ''' TestarLimiteHorarios accepts up to and including this many rows in the horarios table.
    ''' </summary>
    Private Const LIMITE_HORARIOS As Byte = 250

    ''' <summary>
    ''' Informação Básica do cabeçalho das mensagens do modo Online
    ''' </summary>
    Private Const CMD_TIPO_MSG_ONLINE As String = "0"

    ''' <summary>
    ''' Sinaliza que há uma pessoa solicitando acesso
    ''' </summary>
    Private Const CMD_SOLICITACAO_ACESSO As String = "1"

    ''' <summary>
    ''' Possui registros OFF normal para pegar de uma vez. As batidas sempre serão de REGISTRO apenas.
    ''' </summary>
    Private Const CMD_EXISTEM_REGISTROS_OFF As String = "2"

    ''' <summary>
    ''' Uma pessoa girou o braço do equipamento para esté posicionar na catraca
    ''' </summary>
    Private Const CMD_GIROU_BRACO As String = "6"

    ''' <summary>
    ''' Responder ao equipamento para liberar acesso ou negado
    ''' </summary>
    Private Const CMD_RESPOSTA_ACESSO As String = "51"

#End Region

    ''' <summary>
    ''' Pings per TestarConexao call, and the timeout in milliseconds for each ping; the timeout is
    ''' also the pause after an exception in the online loop.
    ''' </summary>
    Private Const PING_N_VEZES As Integer = 3
    Private Const PING_TIMEOUT As Integer = 1000

    ''' <summary>
    ''' Online parameter-read request. The three codes that follow select the reader on channels 1,
    ''' 2 and 3 in LerConfiguracoesTipoDeLeitora.
    ''' </summary>
    Private Const CMD_LEITURA_PARAMETRO As String = "7"
    Private Const CMD_LEITURA_TIPO_LEITOR_1 As String = "36"
    Private Const CMD_LEITURA_TIPO_LEITOR_2 As String = "46"
    Private Const CMD_LEITURA_TIPO_LEITOR_3 As String = "56"

    Public Event Mensagem As IEquipamentoOffline.MensagemEventHandler Implements IEquipamentoOffline.Mensagem

    ''' <summary>
    ''' Evento que ocorre quando os registros offline são recebidos
    ''' </summary>
    Public Event ReceberRegistrosOff(Registros As List(Of stuDADOSOFFLINE))

    ''' <summary>
    ''' Evento que ocorre quando o estado da conexão com o equipamento muda
    ''' </summary>
    Public Event MudouEstadoConexao(dadosEquip As Equipamentos.stuEQUIPAMENTO, conectado As Boolean)

    ''' <summary>
    ''' Evento que ocorre quando um cliente é identificado
    ''' </summary>
    Public Event RegistroOnline(dadosEquip As Equipamentos.stuEQUIPAMENTO, dadosAcesso As DadosAcesso)

    ''' <summary>
    ''' Evento que ocorre quando uma pessoa gira o braço da catraca
    ''' </summary>
    Public Event GirouBraco(dadosGiro As DadosGiro)

    ''' <summary>
    ''' Keeps the session and builds the query helper that every database read in this class goes
    ''' through.
    ''' </summary>
    Public Sub New(DLLSessao As Sessao)
        _sessao = DLLSessao
        _conexao = Cria_Database(_sessao)
        _consulta = New Consultas(_sessao)
    End Sub

    ''' <summary>
    ''' Writes the stored configuration to a file for megaconfig2 to edit, then stores the first
    ''' line read back in its place; when nothing is read back, the stored one stays. Only a
    ''' missing megaconfig2 is reported as an error; other failures are logged, and the returned
    ''' response shows none.
    ''' </summary>
    Public Function ConfigurarEquipamento(equipamentoId As Integer) As stuRESPOSTA_OFFLINE
        Dim resposta As New stuRESPOSTA_OFFLINE

        Try
            ' When no configuration is stored for the equipment, no file is written and
            ' megaconfig2 is still started.
            CriarArquivoConfigs(equipamentoId)

            resposta = ExecutarMegaConfig2(equipamentoId)

            If resposta.ErroComunicacao = False Then
                ' Only the first line of the edited file is kept, and the file is deleted after
                ' reading.
                Dim configuracao = LerArquivoConfigs(equipamentoId)
                If String.IsNullOrEmpty(configuracao) = False Then
                    SalvarConfiguracoesDoArquivoNoBanco(equipamentoId, configuracao)
                End If
            End If
        Catch ex As Exception
            GravaErro(_sessao, ex)
        End Try

        Return resposta
    End Function

    ''' <summary>
    ''' Parses the stored configuration string, nine semicolon-separated fields in the fixed order
    ''' of ConfiguracoesVetronic: equipment code, computer code, model, device IP, device port,
    ''' gateway, subnet mask, server IP and computer port. A null or empty string returns an object
    ''' with all defaults. A non-numeric value where a number is expected, or fewer than nine
    ''' fields, is logged, and the properties assigned before that point keep their values.
    ''' </summary>
    Public Function RetornarConfiguracoes(configuracao As String) As ConfiguracoesVetronic
        Dim configuracoes As New ConfiguracoesVetronic

        Try
            If Not String.IsNullOrEmpty(configuracao) Then
                Dim configSeparada = configuracao.Split(";"c)

                With configuracoes
                    .CodigoEquipamento = CInt(configSeparada(0))
                    .CodigoComputador = CInt(configSeparada(1))
                    .Modelo = CInt(configSeparada(2))
                    .IPEquipamento = configSeparada(3)
                    .PortaEquipamento = CInt(configSeparada(4))
                    .Gateway = configSeparada(5)
                    .MascaraSubRede = configSeparada(6)
                    .IPServidor = configSeparada(7)
                    .PortaComputador = CInt(configSeparada(8))
                End With
            End If
        Catch ex As Exception
            GravaErro(_sessao, ex)
        End Try

        Return configuracoes
    End Function

    ''' <summary>
    ''' Sends the schedule table first and the access list second, because the person rows refer to
    ''' the schedule numbers written to Horarios.txt. Each step writes a file and runs megacomm, and
    ''' the first failure returns at once with ErroComunicacao set. Progress goes out through the
    ''' Mensagem event.
    ''' </summary>
    Public Function EnviarPessoasHorarios(DadosEquip As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE
        Dim resposta As New stuRESPOSTA_OFFLINE

        If TestarLimiteHorarios() = False Then
            resposta.MensagemErro = _sessao.TraduzPalavra("O número de horários cadastrados é maior do que o suportado pelo equipamento")
            resposta.ErroComunicacao = True
            Return resposta
        End If

        ' This local hides the field of the same name, so a send never changes the settings used
        ' by an online session.
        Dim _configuracoes = New ConfiguracoesVetronic()

        _configuracoes = RetornarConfiguracoes(DadosEquip.Config)

        Dim dataTableHorarios = RetornarHorarios()

        RaiseEvent Mensagem(_sessao.TraduzPalavra("Enviando") & " " & _sessao.TraduzPalavra("horários").ToLower() & "...")

        resposta = CriarArquivoEnvioHorarios(dataTableHorarios)

        If resposta.ErroComunicacao = True Then Return resposta

        Dim parametros = ObterParametros(_configuracoes, CMD_ENVIAR_HORARIOS)

        If ExecutarMegacomm(parametros) = False Then
            resposta.MensagemErro = _sessao.TraduzPalavra("Não foi possível enviar") & " " & _sessao.TraduzPalavra("horários").ToLower()
            resposta.ErroComunicacao = True
            Return resposta
        Else
            RaiseEvent Mensagem(_sessao.TraduzPalavra("concluído").ToLower())
        End If

        ' Receives the same schedule table, so the schedule numbers in Pessoas.txt match the ones
        ' just written to Horarios.txt.
        Dim dataTablePessoas = RetornarPessoas(dataTableHorarios, DadosEquip.ID)

        RaiseEvent Mensagem(_sessao.TraduzPalavra("Enviando") & " " & _totalPessoas.ToString() & " " & _sessao.TraduzPalavra("pessoas").ToLower() & "...")

        ' Checked before the file is written, so a single card longer than 16 characters stops the
        ' whole access list.
        If ValidarNumerosIdentificadoresPessoas(dataTablePessoas) Then
            resposta = CriarArquivoEnvioPessoas(dataTablePessoas)
        Else
            resposta.MensagemErro = _sessao.TraduzPalavra("Não foi possível enviar") & " " & _sessao.TraduzPalavra("lista de acesso").ToLower() & ", " & _sessao.TraduzPalavra("Nº Identificador") & " " & _sessao.TraduzPalavra("deve possuir no máximo").ToLower() & " " & _sessao.TraduzPalavra("16 dígitos").ToLower()
            resposta.ErroComunicacao = True
        End If

        If resposta.ErroComunicacao = True Then Return resposta

        parametros = ObterParametros(_configuracoes, CMD_ENVIAR_PESSOAS)

        If ExecutarMegacomm(parametros) = False Then
            resposta.MensagemErro = _sessao.TraduzPalavra("Não foi possível enviar") & " " & _sessao.TraduzPalavra("lista de acesso").ToLower()
            resposta.ErroComunicacao = True
            Return resposta
        Else
            RaiseEvent Mensagem(_sessao.TraduzPalavra("concluído").ToLower())
        End If

        Return resposta
    End Function

    ''' <summary>
    ''' Reads the configuration from the database by ID instead of using DadosEquip.Config.
    ''' </summary>
    Public Function EnviaDataHora(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE Implements IEquipamentoOffline.EnviaDataHora
        Return EnviarDataHora(DadosEquip.ID)
    End Function

    ''' <summary>
    ''' Returns a default response without talking to the device; EnviaConfiguracoes below does the
    ''' same.
    ''' </summary>
    Public Function RecebeConfiguracoes(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE Implements IEquipamentoOffline.RecebeConfiguracoes
        Return New stuRESPOSTA_OFFLINE()
    End Function

    Public Function EnviaConfiguracoes(DadosEquip As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE Implements IEquipamentoOffline.EnviaConfiguracoes
        Return New stuRESPOSTA_OFFLINE()
    End Function

    Public Function RecebeRegistrosOffline(DadosEquip As Equipamentos.stuEQUIPAMENTO, Optional NaoConectar As Boolean = False) As stuRESPOSTA_OFFLINE Implements IEquipamentoOffline.RecebeRegistrosOffline
        Return ReceberRegistros(DadosEquip)
    End Function

    ''' <summary>
    ''' Returns the live list rather than a copy, so a caller holding it sees later downloads and
    ''' clears.
    ''' </summary>
    Public Function RetornaListaDadosOffline() As List(Of stuDADOSOFFLINE) Implements IEquipamentoOffline.RetornaListaDadosOffline
        Return _registrosOffLine
    End Function

    Public Sub ApagaListaDadosOffline() Implements IEquipamentoOffline.ApagaListaDadosOffline
        _registrosOffLine.Clear()
    End Sub

    ''' <summary>
    ''' Must come before ResponderAcesso and PararOnline. It fills _dadosEquip and _configuracoes,
    ''' which the polling thread and the replies use, and then starts the thread.
    ''' </summary>
    Public Sub IniciarOnline(dadosEquip As Equipamentos.stuEQUIPAMENTO)
        _dadosEquip = dadosEquip
        _configuracoes = RetornarConfiguracoes(_dadosEquip.Config)
        Me.EquipamentoId = dadosEquip.ID

        _pararOnline = False

        _threadOnline = New Threading.Thread(AddressOf FazerPoolingOnline)
        _threadOnline.Start()
    End Sub

    ''' <summary>
    ''' Blocks until the polling thread notices the flag. A pass can spend up to three one-second
    ''' pings and a five-second socket read before the flag is checked again.
    ''' </summary>
    Public Sub PararOnline()
        _pararOnline = True
        _threadOnline.Join()
        _threadOnline = Nothing
    End Sub

    ''' <summary>
    ''' Builds the reply "computer;equipment;0;51;identifier;direction;flag;message;time;" ended by
    ''' a carriage return. For example, identifier "123" becomes "0000000000000123", and a reply of
    ''' Entrada with a time of 0 gives ";E;L;", the message padded to 16 characters and a time of 3.
    ''' Values longer than 16 characters are not cut.
    ''' </summary>
    Public Sub ResponderAcesso(resposta As stuRESPOSTA_ONLINE, nIdentificador As String)
        Dim respostaDLL = New StringBuilder()

        respostaDLL.Append(_configuracoes.CodigoComputador)
        respostaDLL.Append(";")
        respostaDLL.Append(_configuracoes.CodigoEquipamento)
        respostaDLL.Append(";")
        respostaDLL.Append(CMD_TIPO_MSG_ONLINE)
        respostaDLL.Append(";")
        respostaDLL.Append(CMD_RESPOSTA_ACESSO)
        respostaDLL.Append(";")
        respostaDLL.Append(nIdentificador.PadLeft(16, "0"c))

        ' Evaluates to 1 only when LadoAutomatico is off, the last request came in as "I" and the
        ' reply is not Negado. For example, an "I" request answered with Saida is sent as ";I;L;",
        ' and with LadoAutomatico on it stays ";S;L;".
        Dim liberouIsso = If(_dadosEquip.LadoAutomatico OrElse _ultimoSentidoSolicitacaoAcesso <> TiposRespostaOnline.AmbosOsLados OrElse resposta.Liberacao = TiposRespostaOnline.Negado, 0, 1)

        If liberouIsso = 1 Then
            resposta.Liberacao = TiposRespostaOnline.AmbosOsLados
        End If

        ' A Liberacao value outside these four cases adds no direction or flag fields to the
        ' message.
        Select Case resposta.Liberacao
            Case TiposRespostaOnline.Entrada
                respostaDLL.Append(";E;L;")

            Case TiposRespostaOnline.Saida
                respostaDLL.Append(";S;L;")

            Case TiposRespostaOnline.Negado
                respostaDLL.Append(";I;B;")

            Case TiposRespostaOnline.AmbosOsLados
                respostaDLL.Append(";I;L;")

        End Select

        respostaDLL.Append(resposta.Mensagem.PadRight(16))
        respostaDLL.Append(";")

        If resposta.TempoMensagem <= 0 Then resposta.TempoMensagem = 3

        respostaDLL.Append(resposta.TempoMensagem)
        respostaDLL.Append(";")
        ' The carriage return terminates the message; ReceberMensagem reads the device's messages
        ' up to the same byte.
        respostaDLL.Append(vbCr)

        EnviarMensagem(respostaDLL.ToString())
    End Sub

    ''' <summary>
    ''' Closes the socket only; the polling thread keeps running and reconnects on its next pass
    ''' unless PararOnline is called.
    ''' </summary>
    Public Sub FinalizarOnline()
        Desconectar()
    End Sub

#Region "Funções Auxiliares"

    ''' <summary>
    ''' Runs megacomm with the edh command. ObterParametros appends the current local date and time,
    ''' so the device gets the PC clock at the moment the command line is built.
    ''' </summary>
    Private Function EnviarDataHora(equipamentoId As Integer) As Galnelia.Comum.stuRESPOSTA_OFFLINE
        Dim configuracao As String

        Dim equipamentos As New Equipamentos(_sessao)


        configuracao = equipamentos.RetornaConfig(equipamentoId)


        Dim estruturaConfiguracao = RetornarConfiguracoes(configuracao)

        Dim resultado = New stuRESPOSTA_OFFLINE()

        Dim parametros = ObterParametros(estruturaConfiguracao, CMD_ENVIAR_DATA_HORA)

        If ExecutarMegacomm(parametros) = False Then
            resultado.ErroComunicacao = True
            resultado.MensagemErro = _sessao.TraduzPalavra("Não foi possível enviar") & " " & _sessao.TraduzPalavra("data e hora").ToLower()
        End If

        Return resultado
    End Function

    ''' <summary>
    ''' Builds the megacomm command line "/eth IP PORT /CMD COMPUTER EQUIPMENT ARG /ns". For etc it
    ''' gives "/eth IP PORT /etc 1 2 "Pessoas.txt"  /ns /bh", with a double space because the file
    ''' argument ends in a space. For edh the argument is the date as dd/MM/yy and the time as
    ''' HH:mm:ss with invariant culture. An unknown command gets no argument.
    ''' </summary>
    Private Function ObterParametros(estruturaConfiguracao As ConfiguracoesVetronic, comando As String) As String
        Dim parametros = New StringBuilder()
        Dim parametroExtra = " /ns"

        With parametros
            .Append("/eth ")
            .Append(estruturaConfiguracao.IPEquipamento)
            .Append(" ")
            .Append(estruturaConfiguracao.PortaEquipamento)
            .Append(" /")
            .Append(comando)
            .Append(" ")
            .Append(estruturaConfiguracao.CodigoComputador)
            .Append(" ")
            .Append(estruturaConfiguracao.CodigoEquipamento)
            .Append(" ")

            Select Case comando
                Case CMD_ENVIAR_DATA_HORA
                    .Append(Date.Now.ToString("dd/MM/yy", System.Globalization.CultureInfo.InvariantCulture) + " " + DateTime.Now.ToString("HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                Case CMD_ENVIAR_HORARIOS
                    .Append("""Horarios.txt"" ")
                Case CMD_ENVIAR_PESSOAS
                    .Append("""Pessoas.txt"" ")
                    parametroExtra += " /bh"
                Case CMD_RECEBER_BATIDAS
                    .Append("""Registros.txt"" ")
            End Select

            .Append(parametroExtra)
        End With

        Return parametros.ToString()
    End Function

    ''' <summary>
    ''' Writes one line per schedule number and weekday, from day 1 to day 7. Each line holds
    ''' "numero;dia;" followed by exactly six start;end pairs, and unused pairs are filled with
    ''' "99:99;99:99;". Rows are grouped by numero in first-seen order and sorted by day within each
    ''' group; a day that has no rows gets a line made only of fillers. Any exception is logged and
    ''' returned as a failed send.
    ''' </summary>
    Private Function CriarArquivoEnvioHorarios(dataTableHorarios As Data.DataTable) As stuRESPOSTA_OFFLINE
        Dim resposta As New stuRESPOSTA_OFFLINE

        Try

            Dim linhaArquivo = New StringBuilder()

            Dim auxDia As Integer = 1
            Dim k As Integer, faltando As Integer
            Dim auxDiaNumero As Integer

            Using sW = New StreamWriter(_sessao.CaminhoApp & "\Vetronic\Horarios.txt", False, ENCODING_WINDOWS_1252)

                Dim horariosVetronic = New List(Of Integer)

                For Each Registro As Data.DataRow In dataTableHorarios.Rows
                    If horariosVetronic.Contains(Registro("numero")) = False Then
                        horariosVetronic.Add(Registro("numero"))
                    End If
                Next

                For Each numero In horariosVetronic
                    ' The columns in RetornarHorarios have no type, so the sort is textual; it
                    ' works because the days are the single digits 1 to 7.
                    dataTableHorarios.DefaultView.RowFilter = "numero = " & numero
                    dataTableHorarios.DefaultView.Sort = "dia"
                    auxDia = 1
                    faltando = 6

                    linhaArquivo.Clear()

                    For i As Integer = 0 To dataTableHorarios.DefaultView.Count - 1
                        auxDiaNumero = CInt(dataTableHorarios.DefaultView(i)("dia"))

                        ' On a day change, the first pass of this loop pads and writes the line
                        ' already in progress. Each later pass writes an all-filler line for a
                        ' skipped day. For example, rows only on days 2 and 4 give day 1 and day 3
                        ' as filler lines.
                        If auxDia <> auxDiaNumero Then
                            For j = auxDia To auxDiaNumero - 1
                                If linhaArquivo.Length = 0 Then
                                    linhaArquivo.Append(numero)
                                    linhaArquivo.Append(";")
                                    linhaArquivo.Append(j)
                                    linhaArquivo.Append(";")
                                End If

                                Do While faltando > 0
                                    linhaArquivo.Append("99:99;99:99;")
                                    faltando -= 1
                                Loop
                                sW.WriteLine(linhaArquivo.ToString())
                                faltando = 6
                                linhaArquivo.Clear()
                            Next
                            auxDia = auxDiaNumero
                        ElseIf faltando <= 0 Then
                            Continue For
                        End If

                        If linhaArquivo.Length = 0 Then
                            linhaArquivo.Append(numero)
                            linhaArquivo.Append(";")
                            linhaArquivo.Append(auxDiaNumero)
                            linhaArquivo.Append(";")
                        End If

                        ' The last row of a group closes its line. Trace: two rows on day 2
                        ' (08:00-12:00 and 13:00-17:00) write a day-1 filler line, then
                        ' "1;2;08:00;12:00;13:00;17:00;" with four filler pairs, then filler lines
                        ' for days 3 to 7.
                        If i = dataTableHorarios.DefaultView.Count - 1 Then
                            linhaArquivo.Append(dataTableHorarios.DefaultView(i)("hora_inicio"))
                            linhaArquivo.Append(";")
                            linhaArquivo.Append(dataTableHorarios.DefaultView(i)("hora_fim"))
                            linhaArquivo.Append(";")

                            faltando -= 1

                            Do While faltando > 0
                                linhaArquivo.Append("99:99;99:99;")
                                faltando -= 1
                            Loop
                            sW.WriteLine(linhaArquivo.ToString())
                            linhaArquivo.Clear()

                            If auxDiaNumero < 7 Then
                                For k = auxDiaNumero + 1 To 7
                                    linhaArquivo.Append(numero)
                                    linhaArquivo.Append(";")
                                    linhaArquivo.Append(k)
                                    linhaArquivo.Append(";")
                                    linhaArquivo.Append("99:99;99:99;99:99;99:99;99:99;99:99;99:99;99:99;99:99;99:99;99:99;99:99;")
                                    sW.WriteLine(linhaArquivo.ToString())
                                    linhaArquivo.Clear()
                                Next
                            End If
                        End If

                        linhaArquivo.Append(dataTableHorarios.DefaultView(i)("hora_inicio"))
                        linhaArquivo.Append(";")
                        linhaArquivo.Append(dataTableHorarios.DefaultView(i)("hora_fim"))
                        linhaArquivo.Append(";")

                        faltando -= 1
                    Next

                Next

            End Using

        Catch ex As Exception
            resposta.ErroComunicacao = True
            resposta.MensagemErro = _sessao.TraduzPalavra("Não foi possível enviar") & " " & _sessao.TraduzPalavra("horários").ToLower()

            GravaErro(_sessao, ex)
        End Try

        Return resposta
    End Function

    ''' <summary>
    ''' Returns False on the first card longer than 16 characters, the width ResponderAcesso pads
    ''' identifiers to. An empty table passes.
    ''' </summary>
    Private Function ValidarNumerosIdentificadoresPessoas(dataTablePessoas As Data.DataTable) As Boolean
        For Each Registro As Data.DataRow In dataTablePessoas.Rows
            If Registro("cartao").ToString().Length > 16 Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Overwrites Pessoas.txt with one line per row: the card, a fixed block of values, the
    ''' schedule number from the horario column, then another fixed block. A number of 0 comes from
    ''' the cases in RetornarPessoas that carry no schedule.
    ''' </summary>
    Private Function CriarArquivoEnvioPessoas(dataTablePessoas As Data.DataTable) As stuRESPOSTA_OFFLINE
        Dim resposta As New stuRESPOSTA_OFFLINE

        Try
            Dim linhaArquivo = New StringBuilder()

            Dim cartao As String

            Using sW = New StreamWriter(_sessao.CaminhoApp & "\Vetronic\Pessoas.txt", False, ENCODING_WINDOWS_1252)
                For Each Registro As Data.DataRow In dataTablePessoas.Rows
                    cartao = Registro("cartao").ToString()

                    linhaArquivo.Append(cartao)
                    linhaArquivo.Append(";")
                    linhaArquivo.Append("0;1;0;0;0;0;0;0;0;0;0;")
                    linhaArquivo.Append(Registro("horario"))
                    linhaArquivo.Append(";")
                    linhaArquivo.Append("1/1/5;0;1/1/5;0;0;0;1/1;0;1/1;0;")

                    sW.WriteLine(linhaArquivo.ToString())
                    linhaArquivo.Clear()
                Next
            End Using

        Catch ex As Exception
            resposta.ErroComunicacao = True
            resposta.MensagemErro = _sessao.TraduzPalavra("Não foi possível enviar") & " " & _sessao.TraduzPalavra("lista de acesso").ToLower()

            GravaErro(_sessao, ex)
        End Try

        Return resposta
    End Function

#Region "Configurações"

    ''' <summary>
    ''' Overwrites Configuracao{id}.cfg with the string stored in the database, so that megaconfig2
    ''' starts from it. Errors are logged and not reported back.
    ''' </summary>
    Private Sub CriarArquivoConfigs(equipamentoId As Integer)
        Try
            Dim configuracao As String
            Dim equipamentos As New Equipamentos(_sessao)

            configuracao = equipamentos.RetornaConfig(equipamentoId)

            If String.IsNullOrEmpty(configuracao) = True Then
                Exit Sub
            End If

            Using sW As New StreamWriter(_sessao.CaminhoApp & String.Format("\Vetronic\Configuracao{0}.cfg", equipamentoId), False, ENCODING_WINDOWS_1252)
                sW.Write(configuracao)
            End Using

        Catch ex As Exception
            GravaErro(_sessao, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first line of Configuracao{id}.cfg and then deletes the file. An empty file
    ''' gives Nothing, and an error gives an empty string unless the line was already read before
    ''' the failure.
    ''' </summary>
    Private Function LerArquivoConfigs(equipamentoId As Integer) As String
        Dim configuracao As String = String.Empty

        Try
            Dim equipamentos As New Equipamentos(_sessao)

            Using sR = New StreamReader(_sessao.CaminhoApp & String.Format("\Vetronic\Configuracao{0}.cfg", equipamentoId))
                configuracao = sR.ReadLine()
            End Using

            File.Delete(_sessao.CaminhoApp & String.Format("\Vetronic\Configuracao{0}.cfg", equipamentoId))

        Catch ex As Exception
            GravaErro(_sessao, ex)
        End Try

        Return configuracao
    End Function

    Private Sub SalvarConfiguracoesDoArquivoNoBanco(equipamentoId As Integer, configuracao As String)
        Dim equipamentos As New Equipamentos(_sessao)

        equipamentos.SalvaConfig(equipamentoId, configuracao)
    End Sub

    ''' <summary>
    ''' For equipment 5 the arguments are: 5 "Vetronic\Configuracao5.cfg" /i. The relative path
    ''' resolves against CaminhoApp, the working directory that ExecutarPrograma sets.
    ''' </summary>
    Private Function ExecutarMegaConfig2(equipamentoId As Integer) As Galnelia.Comum.stuRESPOSTA_OFFLINE
        Dim parametros As String
        Dim resultado As New stuRESPOSTA_OFFLINE

        parametros = String.Format("{0} ""Vetronic\Configuracao{0}.cfg"" /i", equipamentoId)

        If File.Exists(_sessao.CaminhoApp & "Vetronic\megaconfig2.exe") = False Then
            resultado.ErroComunicacao = True
            resultado.MensagemErro = _sessao.TraduzPalavra("Arquivo") & " MegaConfig2 " & _sessao.TraduzPalavra("não encontrado")

            Return resultado
        End If

        ExecutarPrograma(_sessao.CaminhoApp & "Vetronic\megaconfig2", parametros)

        Return resultado
    End Function

#End Region

    ''' <summary>
    ''' Blocks the calling thread, checking every 50 ms, until the process exits, with no time
    ''' limit. The working directory is CaminhoApp, and relative paths in the arguments depend on
    ''' it. It is given with the system's separator: Mono does not map a backslash there.
    ''' </summary>
    Private Sub ExecutarPrograma(programa As String, parametros As String)
        Dim meuMegaComm = New Process()

        With meuMegaComm
            .StartInfo = New ProcessStartInfo(programa, parametros) With {
                .WorkingDirectory = _sessao.CaminhoApp.Replace("\", Path.DirectorySeparatorChar)
            }

            .Start()

            While Not .HasExited
                Threading.Thread.Sleep(50)
            End While
        End With
    End Sub

    ''' <summary>
    ''' Success means that the first line of info.txt, written by megacomm, is exactly "OK". A
    ''' failure to open the file is not caught here and reaches the caller.
    ''' </summary>
    Private Function ExecutarMegacomm(parametros As String) As Boolean
        ExecutarPrograma(_sessao.CaminhoApp & "Vetronic\megacomm", parametros)

        Using sR = New StreamReader(_sessao.CaminhoApp & "Vetronic\info.txt")
            Return sR.ReadLine().Equals("OK")
        End Using
    End Function

    ''' <summary>
    ''' Builds the card and schedule-number rows for Pessoas.txt from people that have an identifier
    ''' and are not Desligado, in numeric order of identifier. People with estado 0 get the number
    ''' of their own schedule. When horario_id is 1, the number comes from their access level's
    ''' schedule on this equipment, and a level schedule of 1 gives 0. Any other estado gives 0.
    ''' Special numbers missing from the people table are added with 0.
    ''' </summary>
    Private Function RetornarPessoas(dataTableHorarios As Data.DataTable, equipamentoId As Integer) As DataTable
        Dim dataTableRetorno As New Data.DataTable()

        With dataTableRetorno.Columns
            .Add("cartao")
            .Add("horario")
        End With

        Dim stringSql = New StringBuilder()

        stringSql.Append("select n_identificador, horario_id, estado, id ")
        stringSql.Append("from pessoas ")
        stringSql.Append("where n_identificador is not null")
        stringSql.Append(" AND estado <> ")
        stringSql.Append(TipoEstadoPessoa.Desligado)
        stringSql.Append(" order by cast(n_identificador as float)")

        Dim dataTablePessoas = _consulta.RetornaTabela(stringSql.ToString())
        Dim dataTableNiveis = _consulta.RetornaTabela("select nivel_id, horario_id from niveis_itens where equipamento_id = " & equipamentoId.ToString())
        Dim numeroIdHorario As UInteger = 0
        Dim j As Integer, idNivel As Integer
        _totalPessoas = dataTablePessoas.Rows.Count

        For Each Registro As Data.DataRow In dataTablePessoas.Rows
            If CByte(Registro("estado")) = 0 Then
                If Convert.ToInt32(Registro("horario_id")) = 1 Then
                    idNivel = RetornaNivelIDPorPessoaEquipamento(CInt(Registro("id")), equipamentoId, _sessao)

                    dataTableNiveis.DefaultView.RowFilter = "nivel_id = " & idNivel.ToString()

                    ' A person whose access level has no row for this equipment gets no line in
                    ' the file at all.
                    If dataTableNiveis.DefaultView.Count > 0 Then
                        If Convert.ToInt32(dataTableNiveis.DefaultView(0)("horario_id")) = 1 Then
                            dataTableRetorno.Rows.Add(Registro("n_identificador"), 0)
                        Else
                            numeroIdHorario = 0
                            ' RetornarHorarios gives every row of one schedule id the same numero,
                            ' so this loop adds one row for the person; a schedule with no items
                            ' adds none.
                            dataTableHorarios.DefaultView.RowFilter = "id = " & dataTableNiveis.DefaultView(0)("horario_id").ToString()

                            For j = 0 To dataTableHorarios.DefaultView.Count - 1
                                If numeroIdHorario <> Convert.ToUInt32(dataTableHorarios.DefaultView(j)("numero")) Then
                                    numeroIdHorario = Convert.ToUInt32(dataTableHorarios.DefaultView(j)("numero"))

                                    dataTableRetorno.Rows.Add(Registro("n_identificador"), numeroIdHorario)
                                End If
                            Next
                        End If
                    End If
                Else
                    numeroIdHorario = 0
                    dataTableHorarios.DefaultView.RowFilter = "id = " & Registro("horario_id").ToString()

                    For j = 0 To dataTableHorarios.DefaultView.Count - 1
                        If numeroIdHorario <> Convert.ToUInt32(dataTableHorarios.DefaultView(j)("numero")) Then
                            numeroIdHorario = Convert.ToUInt32(dataTableHorarios.DefaultView(j)("numero"))

                            dataTableRetorno.Rows.Add(Registro("n_identificador"), numeroIdHorario)
                        End If
                    Next
                End If
            Else
                dataTableRetorno.Rows.Add(Registro("n_identificador"), 0)
            End If
        Next

        ' Special numbers are skipped when a person already has the same identifier, so no card is
        ' written twice from this source.
        Using dataTableNumerosEspeciais = _consulta.RetornaTabela("select numero from numeros_especiais")
            For Each Numero As Data.DataRow In dataTableNumerosEspeciais.Rows
                dataTablePessoas.DefaultView.RowFilter = "n_identificador = '" & Numero("numero").ToString() & "'"
                If dataTablePessoas.DefaultView.Count = 0 Then
                    dataTableRetorno.Rows.Add(Numero("numero").ToString(), 0)
                End If
            Next
        End Using

        dataTableNiveis.Dispose()
        dataTablePessoas.Dispose()

        Return dataTableRetorno
    End Function

    ''' <summary>
    ''' Counts whole schedules in horarios, not their items, and compares the count with
    ''' LIMITE_HORARIOS; for example, 251 schedules fail the check.
    ''' </summary>
    Private Function TestarLimiteHorarios() As Boolean
        Dim dataTableQtdeHoraios = _consulta.RetornaTabela("select count(id) as quantidade from horarios")
        Dim quantidade As Integer = dataTableQtdeHoraios.Rows(0)("quantidade")

        Return quantidade <= LIMITE_HORARIOS
    End Function

    ''' <summary>
    ''' Turns every horarios_itens row into one row per weekday it is flagged for, with Sunday as 1
    ''' through Saturday as 7 and times as HH:mm. Each new horario_id in ascending order gets the
    ''' next sequential numero. For example, ids 4 and 9 become numbers 1 and 2, and these numbers
    ''' are the ones written to both files.
    ''' </summary>
    Private Function RetornarHorarios() As Data.DataTable
        Dim dataTableRetorno As New Data.DataTable()
        Dim numeroId = 0
        Dim horarioId = 0
        Dim nResultado As String
        Dim nEntrada As String

        With dataTableRetorno.Columns
            .Add("id")
            .Add("numero")
            .Add("dia")
            .Add("hora_inicio")
            .Add("hora_fim")
        End With

        Dim dataTable = _consulta.RetornaTabela("select horario_id, inicio, fim, seg, ter, qua, qui, sex, sab, dom from horarios_itens order by horario_id")

        For Each Registro As Data.DataRow In dataTable.Rows
            nResultado = CDate(Registro("inicio")).ToString("HH:mm")
            nEntrada = CDate(Registro("fim")).ToString("HH:mm")

            ' The counter starts at 0, so a first horario_id of 0 does not advance the numbering
            ' and gets numero 0.
            If CInt(Registro("horario_id")) <> horarioId Then
                horarioId = CInt(Registro("horario_id"))
                numeroId += 1
            End If

            If Convert.ToBoolean(Registro("dom")) = True Then
                dataTableRetorno.Rows.Add(horarioId, numeroId, 1, nResultado, nEntrada)
            End If
            If Convert.ToBoolean(Registro("seg")) = True Then
                dataTableRetorno.Rows.Add(horarioId, numeroId, 2, nResultado, nEntrada)
            End If
            If Convert.ToBoolean(Registro("ter")) = True Then
                dataTableRetorno.Rows.Add(horarioId, numeroId, 3, nResultado, nEntrada)
            End If
            If Convert.ToBoolean(Registro("qua")) = True Then
                dataTableRetorno.Rows.Add(horarioId, numeroId, 4, nResultado, nEntrada)
            End If
            If Convert.ToBoolean(Registro("qui")) = True Then
                dataTableRetorno.Rows.Add(horarioId, numeroId, 5, nResultado, nEntrada)
            End If
            If Convert.ToBoolean(Registro("sex")) = True Then
                dataTableRetorno.Rows.Add(horarioId, numeroId, 6, nResultado, nEntrada)
            End If
            If Convert.ToBoolean(Registro("sab")) = True Then
                dataTableRetorno.Rows.Add(horarioId, numeroId, 7, nResultado, nEntrada)
            End If
        Next

        Return dataTableRetorno
    End Function

    ''' <summary>
    ''' Runs megacomm with rdd and then parses Registros.txt. When megacomm reports OK but no file
    ''' was produced, it reports that there is nothing to receive and returns success. The local
    ''' _configuracoes hides the field; TratarRegistrosBatidas fills the field itself when it needs
    ''' a connection.
    ''' </summary>
    Private Function ReceberRegistros(DadosEquip As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE
        Dim resposta As New stuRESPOSTA_OFFLINE

        Dim _configuracoes = RetornarConfiguracoes(DadosEquip.Config)

        Dim parametros = ObterParametros(_configuracoes, CMD_RECEBER_BATIDAS)

        If ExecutarMegacomm(parametros) = False Then
            resposta.MensagemErro = _sessao.TraduzPalavra("Não foi possível receber") & " " & _sessao.TraduzPalavra("registros").ToLower()
            resposta.ErroComunicacao = True
            Return resposta
        Else
            If File.Exists(_sessao.CaminhoApp & "Vetronic\Registros.txt") = False Then
                RaiseEvent Mensagem(_sessao.TraduzPalavra("Não há registros a receber"))
                Return resposta
            End If
        End If

        Dim respostaTratamento = TratarRegistrosBatidas(DadosEquip)

        If respostaTratamento.ErroComunicacao = True Then
            resposta.MensagemErro = _sessao.TraduzPalavra("Não foi possível receber") & " " & _sessao.TraduzPalavra("registros").ToLower()
            resposta.ErroComunicacao = True

            Return resposta
        Else
            RaiseEvent Mensagem(_totalRegistros & " " & _sessao.TraduzPalavra("registros").ToLower() & " " & _sessao.TraduzPalavra("recebidos").ToLower())
        End If

        Return resposta
    End Function

    Private Function TratarRegistrosBatidas(dadosEquip As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE
        Dim resposta As New stuRESPOSTA_OFFLINE

        Try
            If _configuracoesLeitor Is Nothing Then
                ' Conectar reads the field, so it has to be filled from this equipment before the
                ' connection is opened.
                _configuracoes = RetornarConfiguracoes(dadosEquip.Config)
                Dim respostaConexao = Conectar()

                If respostaConexao.ErroComunicacao = False Then
                    LerConfiguracoesTipoDeLeitora()
                End If

                Desconectar()
            End If

            Dim arquivoBatidas = New ArquivoDeBatidas(_sessao)
            ' When the reader types could not be read, channels 1 to 3 are left NaoInformado and
            ' the read is tried again on the next download.
            Dim leitores = If(_configuracoesLeitor, New ConfiguracoesLeitores())

            Using sR = New StreamReader(_sessao.CaminhoApp & "\Vetronic\Registros.txt")
                Dim linha As String
                Dim informacoes As String()
                Dim informacao As stuDADOSOFFLINE

                _totalRegistros = 0

                ' Each line is expected as "registration;date;HH:mm;?;channel;direction;function".
                ' For example, "…;08:15;…;1;E;0" becomes hour "08:15:00", the Leitor1 type,
                ' Entrada and function 255. Function 11 also maps to 255, and it is left
                ' unconfirmed when ControlarGiro is on. A channel outside 0 to 3 keeps the default
                ' type, and an unparsable date keeps the default date.
                While sR.EndOfStream = False
                    linha = sR.ReadLine()

                    ' Counts every line read, including one whose parsing then fails; the count is
                    ' shown in ReceberRegistros' message.
                    _totalRegistros += 1

                    informacoes = Split(linha, ";")
                    informacao = New stuDADOSOFFLINE()
                    informacao.Matricula = TiraZerosEsquerda(informacoes(0))
                    Date.TryParse(informacoes(1), informacao.Data)
                    informacao.Hora = informacoes(2) & ":00"
                    informacao.EquipamentoID = dadosEquip.ID

                    Select Case CByte(informacoes(4))
                        Case 0
                            informacao.TipoPeriferico = TiposPerifericos.Teclado
                        Case 1
                            informacao.TipoPeriferico = leitores.Leitor1
                        Case 2
                            informacao.TipoPeriferico = leitores.Leitor2
                        Case 3
                            informacao.TipoPeriferico = leitores.Leitor3
                    End Select

                    Select Case informacoes(5)
                        Case "E" : informacao.TipoRegistro = TiposRegistroAcesso.Entrada
                        Case "S" : informacao.TipoRegistro = TiposRegistroAcesso.Saida
                        Case Else
                            informacao.TipoRegistro = TiposRegistroAcesso.Registro
                    End Select

                    informacao.Confirmado = True

                    If CInt(informacoes(6)) = 0 OrElse CInt(informacoes(6)) = 11 Then
                        informacao.Funcao = 255

                        If CInt(informacoes(6)) = 11 AndAlso dadosEquip.ControlarGiro = True Then
                            informacao.Confirmado = False
                        End If
                    Else
                        informacao.Funcao = CInt(informacoes(6))
                    End If

                    informacao.TipoEvento = TiposEventoRegsOffline.RegistroOffline

                    ' The fourth argument is True only for exit records; every record goes both to
                    ' the batch file and to _registrosOffLine.
                    arquivoBatidas.InsereRegistro(informacao.Matricula, informacao.Data, informacao.Hora, (informacao.TipoRegistro = TiposRegistroAcesso.Saida), informacao.EquipamentoID, informacao.Funcao, False, False, True, Nothing)

                    _registrosOffLine.Add(informacao)
                End While
            End Using

            ' The batch file is saved only once, after every line has been parsed.
            arquivoBatidas.SalvarArquivo()

        Catch ex As Exception
            GravaErro(_sessao, ex)

            resposta.ErroComunicacao = True
        Finally
            ' Registros.txt is deleted once its records are saved, so a later download never
            ' re-reads them; after an error it stays to be read again.
            If Not resposta.ErroComunicacao Then File.Delete(_sessao.CaminhoApp & "Vetronic\Registros.txt")
        End Try

        Return resposta
    End Function

#Region "RetornarTipoLeitora"

    ''' <summary>
    ''' Sends "computer;equipment;0;7;CODE;" plus a carriage return for each of the three channels
    ''' and takes the reader type from field 5 of each reply. Channels 1 and 2 map 0, 1, 2 and 7 to
    ''' Teclado, Barras, Proximidade and Mifare. Channel 3 maps 3, 5 and 6 to Biometria and 7 to
    ''' Mifare, and any other code keeps the default. It needs an open connection and replaces
    ''' _configuracoesLeitor before it sends anything.
    ''' </summary>
    Private Sub LerConfiguracoesTipoDeLeitora()
        _configuracoesLeitor = New Vetronic.ConfiguracoesLeitores()

        Dim stringBuilderEnviar = New StringBuilder()

        With stringBuilderEnviar
            .Append(_configuracoes.CodigoComputador)
            .Append(";")
            .Append(_configuracoes.CodigoEquipamento)
            .Append(";")
            .Append(CMD_TIPO_MSG_ONLINE)
            .Append(";")
            .Append(Vetronic.CMD_LEITURA_PARAMETRO)
            .Append(";")
        End With

        Dim cabecalhoMensagem = stringBuilderEnviar.ToString()
        Dim respostaTcp As String

        stringBuilderEnviar.Append(Vetronic.CMD_LEITURA_TIPO_LEITOR_1)
        stringBuilderEnviar.Append(";")
        stringBuilderEnviar.Append(vbCr)

        EnviarMensagem(stringBuilderEnviar.ToString())

        ' Waits up to 5 seconds for each reply; a reader that does not answer keeps its default.
        Dim limite = Date.Now.AddSeconds(5)
        While ChegouDadosTcp() = False AndAlso Date.Now < limite
            Threading.Thread.Sleep(50)
        End While

        ' Called even when nothing arrived in time, in which case the read waits up to the
        ' stream's five-second timeout and returns what it got.
        respostaTcp = ReceberMensagem()
        Dim mensagemTratada = Split(respostaTcp, ";")

        If mensagemTratada.Count > 5 Then
            Select Case CInt(mensagemTratada(5))
                Case 0
                    _configuracoesLeitor.Leitor1 = TiposPerifericos.Teclado
                Case 1
                    _configuracoesLeitor.Leitor1 = TiposPerifericos.Barras
                Case 2
                    _configuracoesLeitor.Leitor1 = TiposPerifericos.Proximidade
                Case 7
                    _configuracoesLeitor.Leitor1 = TiposPerifericos.Mifare
            End Select
        End If

        stringBuilderEnviar.Clear()
        stringBuilderEnviar.Append(cabecalhoMensagem)
        stringBuilderEnviar.Append(Vetronic.CMD_LEITURA_TIPO_LEITOR_2)
        stringBuilderEnviar.Append(";")
        stringBuilderEnviar.Append(vbCr)

        EnviarMensagem(stringBuilderEnviar.ToString())

        limite = Date.Now.AddSeconds(5)
        While ChegouDadosTcp() = False AndAlso Date.Now < limite
            Threading.Thread.Sleep(50)
        End While

        respostaTcp = ReceberMensagem()
        mensagemTratada = Split(respostaTcp, ";")

        If mensagemTratada.Count > 5 Then
            Select Case CInt(mensagemTratada(5))
                Case 0
                    _configuracoesLeitor.Leitor2 = TiposPerifericos.Teclado
                Case 1
                    _configuracoesLeitor.Leitor2 = TiposPerifericos.Barras
                Case 2
                    _configuracoesLeitor.Leitor2 = TiposPerifericos.Proximidade
                Case 7
                    _configuracoesLeitor.Leitor2 = TiposPerifericos.Mifare
            End Select
        End If

        stringBuilderEnviar.Clear()
        stringBuilderEnviar.Append(cabecalhoMensagem)
        stringBuilderEnviar.Append(Vetronic.CMD_LEITURA_TIPO_LEITOR_3)
        stringBuilderEnviar.Append(";")
        stringBuilderEnviar.Append(vbCr)

        EnviarMensagem(stringBuilderEnviar.ToString())

        limite = Date.Now.AddSeconds(5)
        While ChegouDadosTcp() = False AndAlso Date.Now < limite
            Threading.Thread.Sleep(50)
        End While

        respostaTcp = ReceberMensagem()
        mensagemTratada = Split(respostaTcp, ";")

        If mensagemTratada.Count > 5 Then
            Select Case CInt(mensagemTratada(5))
                Case 3, 5, 6
                    _configuracoesLeitor.Leitor3 = TiposPerifericos.Biometria
                Case 7
                    _configuracoesLeitor.Leitor3 = TiposPerifericos.Mifare
            End Select
        End If
    End Sub

#End Region

#Region "Online"
    ''' <summary>
    ''' Each pass pings the device three times, so even while connected, every socket check costs up
    ''' to three ping timeouts. Any exception in a pass marks the connection lost and pauses for
    ''' PING_TIMEOUT. The next pass reconnects, because Conectar closes any old client first.
    ''' </summary>
    Private Sub FazerPoolingOnline()
        Dim primeiraVezConectado = True

        _estaConectado = False
        _estaPingando = False

        While _pararOnline = False
            Try
                'Testa se o equipamento responde ao ping. Quando responde, _estaPingando será True
                TestarConexao()

                'Verificação de conexão, conecta caso esteja desconectado e respondendo ping
                If _estaConectado = False AndAlso _estaPingando = True Then
                    Conectar()

                    ' The reader types are read after the first connection attempt only, whether
                    ' or not it succeeded.
                    If primeiraVezConectado = True Then
                        LerConfiguracoesTipoDeLeitora()

                        primeiraVezConectado = False
                    End If

                    _ultimaDataTesteConexao = Date.Now
                End If

                'Se passaram mais de 10 seg. desde a última conexão e não está conectado, sinaliza a desconexão e tenta novamente
                If (Date.Now - _ultimaDataTesteConexao).TotalSeconds > 10 Then
                    If _estaConectado = False Then
                        DispararEventoTrocaConexao(False)
                        Continue While
                    End If
                End If

                If ChegouDadosTcp() = False Then
                    Threading.Thread.Sleep(50)
                    Continue While
                End If

                ' One message is handled per pass, and messages are read up to the carriage
                ' return.
                TratarMensagemRecebida(ReceberMensagem())
            Catch ex As Exception
                DispararEventoTrocaConexao(False)
                Threading.Thread.Sleep(PING_TIMEOUT)
            End Try
        End While

        Desconectar()
        DispararEventoTrocaConexao(False)
    End Sub

    ''' <summary>
    ''' Channel 0 is the keypad and any channel above 2 uses Leitor3. _configuracoesLeitor must
    ''' already be set, which the first connection in the online loop does.
    ''' </summary>
    Private Function RetornarTipoPeriferico(numeroCanal As Integer) As TiposPerifericos
        Select Case numeroCanal
            Case 0
                Return TiposPerifericos.Teclado
            Case 1
                Return _configuracoesLeitor.Leitor1
            Case 2
                Return _configuracoesLeitor.Leitor2
            Case Else
                Return _configuracoesLeitor.Leitor3
        End Select
    End Function

    ''' <summary>
    ''' Splits an online message on semicolons and switches on field 3. For an access request, field
    ''' 4 is the identifier, field 5 the direction and field 6 the channel. For an arm turn, field 4
    ''' is the direction and field 5 the identifier. Other command codes are ignored. A message with
    ''' fewer fields throws into the polling loop, which then marks the connection lost.
    ''' </summary>
    Private Sub TratarMensagemRecebida(mensagem As String)
        Dim informacoesEquipamento As String() = mensagem.Split(";"c)
        ' The Trim makes a field holding only the trailing carriage return count as missing, and
        ' the peripheral then stays at its default.
        Dim temTipoPeriferico = If(informacoesEquipamento.Count > 6 AndAlso Not String.IsNullOrEmpty(informacoesEquipamento(6).Trim()), True, False)
        Dim tipoPeriferico As TiposPerifericos

        If temTipoPeriferico = True Then tipoPeriferico = RetornarTipoPeriferico(CInt(informacoesEquipamento(6)))

        Select Case informacoesEquipamento(3)
            Case CMD_SOLICITACAO_ACESSO
                ' A direction other than I, E or S keeps the value from the previous request.
                Select Case informacoesEquipamento(5)
                    Case "I"
                        _ultimoSentidoSolicitacaoAcesso = TiposRespostaOnline.AmbosOsLados
                    Case "E"
                        _ultimoSentidoSolicitacaoAcesso = TiposRespostaOnline.Entrada
                    Case "S"
                        _ultimoSentidoSolicitacaoAcesso = TiposRespostaOnline.Saida
                End Select

                Dim dadosAcesso = New DadosAcesso With {
                    .NIdentificador = informacoesEquipamento(4),
                    .Saida = (_ultimoSentidoSolicitacaoAcesso = TiposRespostaOnline.Saida),
                    .DataHora = Now.Date,
                    .Periferico = tipoPeriferico
                }

                RaiseEvent RegistroOnline(_dadosEquip, dadosAcesso)
            Case CMD_GIROU_BRACO
                Dim dadosGiro = New DadosGiro With {
                    .Sentido = CChar(informacoesEquipamento(4)),
                    .NIdentificador = informacoesEquipamento(5),
                    .EquipamentoId = _dadosEquip.ID
                }

                RaiseEvent GirouBraco(dadosGiro)
            Case CMD_EXISTEM_REGISTROS_OFF
                ' The socket is closed while megacomm downloads the records and reopened
                ' afterwards. The list is cleared right after the event, so a handler that keeps
                ' the reference later finds it empty.
                Desconectar()
                DispararEventoTrocaConexao(False)

                ReceberRegistros(_dadosEquip)

                RaiseEvent ReceberRegistrosOff(_registrosOffLine)

                ApagaListaDadosOffline()

                Conectar()
        End Select
    End Sub

    ''' <summary>
    ''' Raises MudouEstadoConexao only when the state actually changes, so repeated calls with the
    ''' same value are silent.
    ''' </summary>
    Private Sub DispararEventoTrocaConexao(conectado As Boolean)
        If _estaConectado = conectado Then Return

        _estaConectado = conectado
        RaiseEvent MudouEstadoConexao(_dadosEquip, conectado)
    End Sub

    ''' <summary>
    ''' Always replaces any existing client and connects synchronously with a five-second read
    ''' timeout and a four-second write timeout. Only socket errors are logged and returned as a
    ''' failure; other exceptions reach the caller.
    ''' </summary>
    Private Function Conectar() As stuRESPOSTA_OFFLINE
        Dim resposta = New stuRESPOSTA_OFFLINE()

        resposta.ErroComunicacao = False

        Try
            If _clienteTCP IsNot Nothing Then
                Desconectar()
            End If

            _clienteTCP = New TcpClient(_configuracoes.IPEquipamento, _configuracoes.PortaEquipamento)
            _streamTcp = _clienteTCP.GetStream()

            _streamTcp.ReadTimeout = 5000
            _streamTcp.WriteTimeout = 4000

            DispararEventoTrocaConexao(True)
        Catch ex As Net.Sockets.SocketException
            GravaErro(_sessao, ex)

            resposta.ErroComunicacao = True
            resposta.MensagemErro = _sessao.TraduzPalavra("Não foi possível conectar com o equipamento")
        End Try

        Return resposta
    End Function

    ''' <summary>
    ''' Closes the stream and then the client. If either is already Nothing or closing fails, it
    ''' logs the error, returns False and leaves the fields as they were.
    ''' </summary>
    Private Function Desconectar() As Boolean
        Try
            _streamTcp.Close()
            _clienteTCP.Close()

            _streamTcp = Nothing
            _clienteTCP = Nothing
        Catch ex As Exception
            GravaErro(_sessao, ex)

            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Only an address that parses as an IP is pinged; otherwise _estaPingando keeps its last
    ''' value, which starts as False in the online loop. Any failed ping raises a disconnection,
    ''' even when a later ping in the same call succeeds.
    ''' </summary>
    Private Sub TestarConexao()
        Dim ipadress As New IPAddress(0)

        If IPAddress.TryParse(_configuracoes.IPEquipamento, ipadress) = True Then
            For i = 1 To PING_N_VEZES
                If My.Computer.Network.Ping(ipadress.ToString(), PING_TIMEOUT) = True Then
                    _estaPingando = True
                Else
                    _estaPingando = False
                    DispararEventoTrocaConexao(False)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns False when there is no open stream, so it is safe to poll while disconnected.
    ''' </summary>
    Private Function ChegouDadosTcp() As Boolean
        If (_streamTcp IsNot Nothing) AndAlso (_streamTcp.DataAvailable = True) Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Encodes as ASCII, so a character outside that range is sent as "?". Write timeouts and other
    ''' IO errors are logged and not rethrown.
    ''' </summary>
    Private Sub EnviarMensagem(mensagem As String)
        Try
            Dim buffer() As Byte = Encoding.ASCII.GetBytes(mensagem)

            _streamTcp.Write(buffer, 0, buffer.Length)
        Catch ex As IO.IOException
            GravaErro(_sessao, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads one byte at a time up to and including byte 13, so the returned text ends with the
    ''' carriage return. A read timeout is logged and the partial text returned. At end of stream,
    ''' ReadByte returns -1, which CByte rejects, and that exception reaches the caller.
    ''' </summary>
    Private Function ReceberMensagem() As String
        Dim listaBytes = New List(Of Byte)

        Try
            Dim byteRecebido As Integer

            Do
                byteRecebido = _streamTcp.ReadByte()
                listaBytes.Add(CByte(byteRecebido))
            Loop While byteRecebido <> 13
        Catch ex As IO.IOException
            GravaErro(_sessao, ex)
        End Try

        Return Encoding.ASCII.GetString(listaBytes.ToArray())
    End Function

#End Region

#End Region

    ''' <summary>
    ''' Filled by RetornarConfiguracoes from fields 0 to 8 of the stored string, in the order these
    ''' properties are declared.
    ''' </summary>
    Public Class ConfiguracoesVetronic
        Public Property CodigoEquipamento As Integer
        Public Property CodigoComputador As Integer
        Public Property Modelo As Integer
        Public Property IPEquipamento As String
        Public Property PortaEquipamento As Integer
        Public Property Gateway As String
        Public Property MascaraSubRede As String
        Public Property IPServidor As String
        Public Property PortaComputador As Integer
    End Class

    ''' <summary>
    ''' Reader type per device channel 1 to 3, indexed by the channel field of downloaded records
    ''' and online messages.
    ''' </summary>
    Public Class ConfiguracoesLeitores
        Public Property Leitor1 As TiposPerifericos
        Public Property Leitor2 As TiposPerifericos
        Public Property Leitor3 As TiposPerifericos
    End Class

    ''' <summary>
    ''' Payload of the RegistroOnline event; Saida is True only when the request came in with
    ''' direction "S".
    ''' </summary>
    Public Class DadosAcesso
        Public Property NIdentificador As String
        Public Property Saida As Boolean
        Public Property Periferico As TiposPerifericos
        Public Property DataHora As Date
    End Class

    ''' <summary>
    ''' Payload of the GirouBraco event; Sentido is the first character of the direction field in
    ''' the device's message.
    ''' </summary>
    Public Class DadosGiro
        Public Property EquipamentoId As Integer
        Public Property NIdentificador As String
        Public Property Sentido As Char
    End Class

End Class
