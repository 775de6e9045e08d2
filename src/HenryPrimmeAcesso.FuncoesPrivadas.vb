' Reads access schedules from the database and sends framed commands to the controller, reading
' and checking its replies. It also derives the next free user index on the device and turns
' device event codes and direction settings into record flags and one-letter codes. The schedule
' builder numbers identical periods once across all schedules, so schedules that share a period
' point to the same index. EnviaComandoPadrao depends on `_comunicandoServidor` and the current
' connection. ObterProximoIndice fills `_listaPessoasNoEquipamento`, which keeps its contents
' between calls. The nested structures convert relay, digital input, reader and keypad settings to
' and from the device's "letter}value" text format.
Imports System.IO.Ports
Imports System.Text
Imports Galnelia.Comum.FuncoesBasicas
Imports Galnelia.DBA
Imports Galnelia.Comum.Acesso

Partial Public Class HenryPrimmeAcesso
    Implements IEquipamentoOffline

    ''' <summary>
    ''' Returns one entry per schedule, each with a 1-based position and its periods. Each period
    ''' gets an index that is unique across all schedules, so one period definition can be shared by
    ''' several schedules.
    ''' </summary>
    Private Function RetornaListaHorariosPeriodos() As List(Of sDadosHorario)
        Dim listaHorariosPeriodo = New List(Of HenryPrimmeAcesso.sDadosHorario)
        Dim posArray As Integer

        Dim consulta As New Consultas(_sessao)
        Dim Tabela As DataTable

        ' ClubeNet and AcademiaNet systems skip schedule ids 1 and 2. Every other system skips
        ' only id 1.
        If _sessao.TipoSistema = TiposSistema.ServicodeComunicacaoOnlineClubeNet Or
            _sessao.TipoSistema = TiposSistema.ClubeNet Or
            _sessao.TipoSistema = TiposSistema.ServicodeComunicacaoOnlineAcademiaNet Or
            _sessao.TipoSistema = TiposSistema.AcademiaNet Then

            Tabela = consulta.RetornaTabela("select id, nome from horarios where id > 2 order by id", 0, False)
        Else
            Tabela = consulta.RetornaTabela("select id, nome from horarios where id <> 1 order by id", 0, False)
        End If

        Dim periodoFinal As New List(Of sDadosPeriodo)
        Dim sqlHorariosPeriodos As New Text.StringBuilder
        ' All period rows are loaded once and then narrowed per schedule through the DefaultView
        ' filter, which avoids one query per schedule.
        Dim tabelaPeriodos As DataTable = consulta.RetornaTabela("select horario_id, inicio, fim, seg, ter, qua, qui, sex, sab,  dom, fer from horarios_itens order by horario_id, inicio", 0, False)
        Dim sql As New Text.StringBuilder

        For Each registro As DataRow In Tabela.Rows

            Dim dadosHorario As New HenryPrimmeAcesso.sDadosHorario

            ' RemoveCaracteresReservados swaps characters one for one with spaces, so checking the
            ' raw name's length below gives the same result as checking the cleaned title. Titles
            ' are cut to 8 characters.
            dadosHorario.Titulo = RemoveCaracteresReservados(registro("nome").ToString)

            If registro("nome").ToString.Length > 8 Then
                dadosHorario.Titulo = dadosHorario.Titulo.Substring(0, 8)
            End If

            Dim listaDadosPeriodo As New List(Of sDadosPeriodo)
            Dim dadosPeriodo As sDadosPeriodo

            With tabelaPeriodos
                ' The filter is replaced on every pass, so the view only shows the periods of the
                ' current schedule.
                .DefaultView.RowFilter = "horario_id = " & registro("id")
            End With
            For i As Int32 = 0 To tabelaPeriodos.DefaultView.Count - 1
                dadosPeriodo = New sDadosPeriodo
                dadosPeriodo.Acao = TipoAcao.Inclusao
                dadosPeriodo.Dias.Segunda = tabelaPeriodos.DefaultView(i)("seg")
                dadosPeriodo.Dias.Terca = tabelaPeriodos.DefaultView(i)("ter")
                dadosPeriodo.Dias.Quarta = tabelaPeriodos.DefaultView(i)("qua")
                dadosPeriodo.Dias.Quinta = tabelaPeriodos.DefaultView(i)("qui")
                dadosPeriodo.Dias.Sexta = tabelaPeriodos.DefaultView(i)("sex")
                dadosPeriodo.Dias.Sabado = tabelaPeriodos.DefaultView(i)("sab")
                dadosPeriodo.Dias.Domingo = tabelaPeriodos.DefaultView(i)("dom")
                dadosPeriodo.Dias.Feriado = tabelaPeriodos.DefaultView(i)("fer")
                dadosPeriodo.HoraInicial = tabelaPeriodos.DefaultView(i)("inicio")
                dadosPeriodo.HoraFinal = tabelaPeriodos.DefaultView(i)("fim")

                ' Indices start at 1, so 0 means that no earlier period with the same start, end
                ' and day flags was found. Example: schedule A has 08:00-12:00 Mon-Fri and gets
                ' index 1. Schedule B with the same period reuses 1, and a new 13:00-18:00 period
                ' becomes 2.
                Dim indice As UInt32 = 0
                Dim j As Integer
                For j = 0 To periodoFinal.Count - 1
                    If periodoFinal(j).HoraInicial = dadosPeriodo.HoraInicial And
                        periodoFinal(j).HoraFinal = dadosPeriodo.HoraFinal And
                        Object.Equals(periodoFinal(j).Dias, dadosPeriodo.Dias) Then
                        indice = periodoFinal(j).Indice
                        Exit For
                    End If
                Next

                If indice = 0 Then
                    indice = periodoFinal.Count + 1
                    ' The index is set before the period is stored in periodoFinal, so later
                    ' schedules that match this entry read the right index from it.
                    dadosPeriodo.Indice = indice
                    periodoFinal.Add(dadosPeriodo)
                End If
                dadosPeriodo.Indice = indice
                listaDadosPeriodo.Add(dadosPeriodo)

            Next
            dadosHorario.Periodos = listaDadosPeriodo
            dadosHorario.QtdePeriodos = listaDadosPeriodo.Count


            dadosHorario.ID_Interno = registro("id")

            ' posArray starts at 0, so schedules are numbered 1..n in id order.
            posArray += 1
            dadosHorario.Indice = posArray

            listaHorariosPeriodo.Add(dadosHorario)
        Next
        tabelaPeriodos.Dispose()
        Return listaHorariosPeriodo
    End Function
#Region "Privadas"
    ''' <summary>
    ''' Builds a frame from the command, optional payload and version, sends it, and waits for a
    ''' reply that carries the expected message marker. It checks that the reply echoes the command
    ''' and returns only the payload in dResposta. When forcarConexao is set and no server session
    ''' is active, it opens its own connection and closes it at the end. Otherwise it needs a
    ''' connection that is already open.
    ''' </summary>
    Private Function EnviaComandoPadrao(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO, ByVal buffer As String, ByVal comando As String, ByRef dResposta As sDadosLeitura, ByVal forcarConexao As Boolean, Optional ByVal VersaoComando As String = "00") As stuRESPOSTA_OFFLINE
        Dim BufferEnviar As New List(Of Byte), cont As Int32, ResultadoComu As ResultadosComunicacao, retorno As stuRESPOSTA_OFFLINE
        retorno = New stuRESPOSTA_OFFLINE

        If forcarConexao And _comunicandoServidor = False Then
            Dim resConectar = Conectar(DadosEquip)
            If resConectar <> ResultadoConectar.OK Then
                retorno.ErroComunicacao = True
                retorno.MensagemErro = RetornaMensagemErro(resConectar)
                Return retorno
            End If
        End If

        If Not IsConnected Then
            retorno.ErroComunicacao = True
            retorno.MensagemErro = RetornaMensagemErro(ResultadosComunicacao.NaoConectado)
            Return retorno
        End If

        MontaInicioBuffer(BufferEnviar, comando, "", VersaoComando)

        ' A non-empty payload is separated from the command by '+' (0x2B). Each character is sent
        ' as its single-byte Asc code.
        If buffer.Length <> 0 Then
            BufferEnviar.Add(&H2B)
            For cont = 0 To buffer.Length - 1
                BufferEnviar.Add(Asc(buffer.Chars(cont)))
            Next
        End If

        MontaFimBuffer(BufferEnviar)

        If Not SendData(BufferEnviar.ToArray()) Then
            retorno.ErroComunicacao = True
            retorno.MensagemErro = RetornaMensagemErro(ResultadosComunicacao.FalhaAoEnviarDados)
            Return retorno
        End If

        ' Replies whose first two bytes are not the expected marker are skipped, and the loop
        ' reads again. Only a read error or a matching reply ends the loop.
        While True
            dResposta = ReadData()


            If dResposta.Erro Then
                retorno.ErroComunicacao = True
                retorno.MensagemErro = RetornaMensagemErro(ResultadosComunicacao.FalhaAoReceberDados)
                Return retorno
            End If

            ' This check reads the first two bytes, so the reply buffer must hold at least two
            ' bytes.
            If Chr(dResposta.BufferComu(0)) & Chr(dResposta.BufferComu(1)) = PC_INDICE_MSG_GALNELIA Then
                Exit While
            Else
                retorno.MensagemErro = "teste"
            End If
        End While

        ResultadoComu = ConfereRetornoComunicacao(dResposta.BufferComu)

        If ResultadoComu <> ResultadosComunicacao.OK Then
            retorno.ErroComunicacao = True
            retorno.MensagemErro = RetornaMensagemErro(ResultadoComu)
            Return retorno
        End If

        ' The reply must repeat the command text starting at byte offset 3. Any mismatched
        ' character marks the exchange as invalid.
        If Not retorno.ErroComunicacao Then
            'conferindo o comando

            For cont = 0 To comando.Length - 1
                If Not dResposta.BufferComu(3 + cont) = Asc(comando.Chars(cont)) Then
                    retorno.ErroComunicacao = True
                    retorno.MensagemErro = RetornaMensagemErro(ResultadosComunicacao.RespostaNaComunicacaoInvalida)
                End If
            Next
        End If

        If Not retorno.ErroComunicacao Then
            ' The header is removed only from a valid reply, so callers get the bare payload.
            dResposta.BufferComu = LimpaBufferResposta(dResposta.BufferComu)
        End If

        If forcarConexao And _comunicandoServidor = False Then
            Desconectar()
        End If

        Return retorno
    End Function

    ''' <summary>
    ''' Returns the bytes after the third '+' (43) in the reply. If fewer than three are found, it
    ''' returns an empty array. Example: for "a+b+c+XY" (8 bytes), the third '+' is at 5, cont
    ''' becomes 6, and the 2 bytes "XY" are returned.
    ''' </summary>
    Private Function LimpaBufferResposta(bufferComu As Byte()) As Byte()
        Dim buffer(0) As Byte, cont, i As Integer

        i = 0
        ' The scan stops at Length-3, so a '+' in the last two bytes is never counted.
        For cont = 0 To bufferComu.Length - 3
            If bufferComu(cont) = 43 Then
                i += 1
                ' Exit For leaves cont on the third '+'. The increment below moves the copy start
                ' just past it.
                If i = 3 Then
                    Exit For
                End If
            End If
        Next

        If i <> 3 Then
            Array.Resize(buffer, 0)
        Else
            cont += 1
            Array.Resize(buffer, bufferComu.Length - cont)
            Array.Copy(bufferComu, cont, buffer, 0, bufferComu.Length - cont)
        End If

        Return buffer
    End Function

    ''' <summary>
    ''' Pings up to nVezes times and stops at the first success. Returns False when every attempt
    ''' fails, when nVezes is 0 or less, or when the ping throws.
    ''' </summary>
    Private Function FazPing(ByVal IP As String, ByVal nVezes As Integer, ByVal pingTimeout As Integer) As Boolean
        Try
            For i As Integer = 1 To nVezes
                If My.Computer.Network.Ping(IP, pingTimeout) Then

                    Return True
                End If

            Next
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when tipoEvento is an access event for this kind of device, and sets the
    ''' record's flags for it. Unknown codes return False and leave the record unchanged.
    ''' </summary>
    Private Function VerificaCodigoEvento(ByRef dadosRegistro As stuDADOSOFFLINE, ByVal dadosEquipamento As Equipamentos.stuEQUIPAMENTO, ByVal tipoEvento As Integer) As Boolean
        ' For turnstiles, 30-36 are denials and 81 is a granted passage. Code 82 counts as granted
        ' when turn control is off. When turn control is on, 82 only clears Confirmado and leaves
        ' Negado as it was.
        If dadosEquipamento.Catraca Then
            If tipoEvento >= 30 And tipoEvento <= 36 Then
                dadosRegistro.Negado = True
            ElseIf tipoEvento = 81 Or (tipoEvento = 82 And dadosEquipamento.ControlarGiro = False) Then
                dadosRegistro.Negado = False
            ElseIf tipoEvento = 82 And dadosEquipamento.ControlarGiro = True Then
                dadosRegistro.Confirmado = False
            Else
                Return False
            End If
        Else
            ' For other devices, 30-36 are denials and codes 1, 3, 5 and 6 are granted accesses.
            If tipoEvento >= 30 And tipoEvento <= 36 Then
                dadosRegistro.Negado = True
            ElseIf tipoEvento = 1 Or tipoEvento = 3 Or tipoEvento = 5 Or tipoEvento = 6 Then
                dadosRegistro.Negado = False
            Else
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Maps the release mode to the device's one-letter code: B, E, S or A. An inverted turnstile
    ''' swaps E and S, while B and A stay the same. A value outside the four cases gives an empty
    ''' string.
    ''' </summary>
    Private Function RetornarLiberacaoSentidoCatraca(ByVal liberacao As TipoLiberacaoCatraca, ByVal catracaInvertida As Boolean) As String
        Dim sentido As String = ""

        Select Case liberacao
            Case TipoLiberacaoCatraca.Bloqueado
                sentido = "B"
            Case TipoLiberacaoCatraca.Entrada
                sentido = "E"
            Case TipoLiberacaoCatraca.Saida
                sentido = "S"
            Case TipoLiberacaoCatraca.Ambos
                sentido = "A"
        End Select

        If catracaInvertida Then
            If liberacao = TipoLiberacaoCatraca.Entrada Then
                sentido = "S"
            End If

            If liberacao = TipoLiberacaoCatraca.Saida Then
                sentido = "E"
            End If
        End If

        Return sentido

    End Function

    ''' <summary>
    ''' Finds the lowest positive index not used by any person on the device and returns it through
    ''' indice. It first downloads the device's user list in chunks until the local list holds as
    ''' many entries as the device reports.
    ''' </summary>
    Private Function ObterProximoIndice(ByRef indice As Long, dadosEquipamento As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE
        Dim dadosConfigs As HenryPrimmeAcesso.sDadosConfigs = RetornaConfig(dadosEquipamento.Config)

        ' ARGOS and PRIMMESF use their own chunk size and report card counts instead of user
        ' counts.
        Dim tamanho As Integer = If(dadosConfigs.Modelo = TiposModelo.ARGOS OrElse dadosConfigs.Modelo = TiposModelo.PRIMMESF, DIVISAO_PACOTE_ENVIO_ARGOS, DIVISAO_PACOTE_ENVIO_PRIMME)

        Dim retornos As New stuRESPOSTA_OFFLINE
        Dim qtdePessoasCadastradas As String = ""

        If dadosConfigs.Modelo = TiposModelo.ARGOS OrElse dadosConfigs.Modelo = TiposModelo.PRIMMESF Then
            retornos = RecebeStatusInterno(False, dadosEquipamento, TiposStatus.QtdeCartoesCadastrados, qtdePessoasCadastradas)
            If retornos.ErroComunicacao Then
                Return retornos
            End If
        Else

            retornos = RecebeStatusInterno(False, dadosEquipamento, TiposStatus.QtdeUsuarios, qtdePessoasCadastradas)
            If retornos.ErroComunicacao Then
                Return retornos
            End If
        End If

        Dim qtdePessoas As Integer
        ' A count that can't be parsed stays 0, which skips the download.
        Integer.TryParse(qtdePessoasCadastradas, qtdePessoas)

        ' The local list persists between calls, so a list that already holds the reported count
        ' skips the download.
        If qtdePessoas <> 0 Then
            ' The loop ends only when the list reaches the reported count, so each receive call
            ' has to add entries to `_listaPessoasNoEquipamento`.
            While (qtdePessoas > _listaPessoasNoEquipamento.Count())

                If _listaPessoasNoEquipamento.Count = 0 Then
                    ' The variable now holds the number of entries already in the list, as text,
                    ' and is passed on to the receive call.
                    qtdePessoasCadastradas = "0"
                Else
                    qtdePessoasCadastradas = _listaPessoasNoEquipamento.Count.ToString()
                End If
                Dim auxQtdeCartoes As Integer

                ' The last chunk is cut to what remains. Example: 250 reported, 200 held, chunk
                ' 100 gives 50.
                If _listaPessoasNoEquipamento.Count + tamanho > qtdePessoas Then
                    auxQtdeCartoes = qtdePessoas - _listaPessoasNoEquipamento.Count
                Else
                    auxQtdeCartoes = tamanho
                End If

                ' Only ARGOS downloads cards here. PRIMMESF reports a card count but downloads
                ' through RecebePessoas.
                If dadosConfigs.Modelo = TiposModelo.ARGOS Then
                    retornos = RecebeCartoes(_listaPessoasNoEquipamento, auxQtdeCartoes, qtdePessoasCadastradas)
                Else
                    retornos = RecebePessoas(_listaPessoasNoEquipamento, auxQtdeCartoes, qtdePessoasCadastradas)
                End If

                If retornos.ErroComunicacao Then
                    Return retornos
                End If
            End While
        End If
        indice = 1
        ' Indices that aren't numeric become -1, which can never match the 1-based range below.
        Dim nDisp As IEnumerable(Of Int32) = _listaPessoasNoEquipamento.Select(Of Integer)(Function(x)
                                                                                              Dim retorno As Int32
                                                                                              If Int32.TryParse(x.Indice, retorno) Then
                                                                                                  Return retorno
                                                                                              Else
                                                                                                  Return -1
                                                                                              End If
                                                                                          End Function)

        ' Except and First are lazy, so the range stops at the first gap instead of being built in
        ' full. Example: indices 1, 2 and 4 give 3.
        indice = Enumerable.Range(1, Int32.MaxValue).Except(nDisp).First

        Return retornos
    End Function

    ''' <summary>
    ''' A person counts as blocked only when a row with this identifier exists and its estado is 1.
    ''' A missing row gives False.
    ''' </summary>
    Private Function EhPessoaBloqueada(ByVal numeroIdentificador As String) As Boolean
        Dim consulta As New Consultas(_sessao)
        Dim sql As New StringBuilder
        Dim resultado As DataTable

        sql.Append("select estado from pessoas where n_identificador = '")
        ' Single quotes are doubled so the identifier stays inside the SQL string literal.
        sql.Append(Replace(numeroIdentificador, "'", "''"))
        sql.Append("'")

        resultado = consulta.RetornaTabela(sql.ToString, 0, False)

        Try
            If resultado.Rows.Count > 0 Then
                If CByte(resultado.Rows(0)("estado")) = 1 Then
                    Return True
                End If
            End If

        Finally
            ' The table is disposed on every path, including the early return inside Try.
            If resultado IsNot Nothing Then resultado.Dispose()
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Replaces '+', '[', ']' and '/' with spaces and keeps the length unchanged. '+' is the field
    ''' separator that EnviaComandoPadrao puts into frames.
    ''' </summary>
    Public Function RemoveCaracteresReservados(texto As String) As String

        Dim CaracteresParaRemover As Char() = {"+"c, "["c, "]"c, "/"c}
        For Each c As Char In CaracteresParaRemover
            If texto.Contains(c) Then
                texto = texto.Replace(c, " "c)
            End If
        Next
        Return texto

    End Function
#End Region
#Region "Structs"
    ''' <summary>
    ''' Relay setting in "mode}time" form. For example, SomenteSaida with Tempo 5 becomes "S}5".
    ''' </summary>
    Structure sConfigRele
        Public Configuracao As ConfiguracoesRele
        Public Tempo As Byte

        Public Overrides Function ToString() As String
            Dim saida As String = String.Empty

            ' A zero time is written as disabled, so "D}1" stands for both Desativado and any mode
            ' with Tempo 0.
            If Me.Configuracao = ConfiguracoesRele.Desativado OrElse Me.Tempo = 0 Then
                Return "D}1"
            End If

            Select Case Me.Configuracao
                Case ConfiguracoesRele.SomenteEntrada
                    saida += "E}"
                Case ConfiguracoesRele.SomenteSaida
                    saida += "S}"
                Case ConfiguracoesRele.ConformeLista
                    saida += "L}"
                Case ConfiguracoesRele.ConformeEntradaDigital
                    saida += "R}"
                Case ConfiguracoesRele.AmbosOsLados
                    saida += "A}"
            End Select

            saida &= Me.Tempo

            Return saida
        End Function

        ''' <summary>
        ''' Starts from Desativado with time 1, which is what an empty string or "D" produces.
        ''' Otherwise it maps the letter and parses the second field as a Byte. An unknown letter
        ''' leaves Desativado but still reads the time.
        ''' </summary>
        Shared Function Parse(ByVal s As String) As sConfigRele
            Dim config As New sConfigRele
            Dim conteudo() As String = s.Split("}")

            config.Configuracao = ConfiguracoesRele.Desativado
            config.Tempo = 1

            If Not String.IsNullOrEmpty(s) AndAlso conteudo(0) <> "D" Then
                Select Case conteudo(0)
                    Case "E"
                        config.Configuracao = ConfiguracoesRele.SomenteEntrada
                    Case "S"
                        config.Configuracao = ConfiguracoesRele.SomenteSaida
                    Case "L"
                        config.Configuracao = ConfiguracoesRele.ConformeLista
                    Case "R"
                        config.Configuracao = ConfiguracoesRele.ConformeEntradaDigital
                    Case "A"
                        config.Configuracao = ConfiguracoesRele.AmbosOsLados
                End Select
                config.Tempo = Byte.Parse(conteudo(1))
            End If

            Return config
        End Function
    End Structure

    ''' <summary>
    ''' Digital input setting in "type}relays" form. For example, Botao linked to relays 1 and 3
    ''' becomes "B}13".
    ''' </summary>
    Structure sConfigEntradaDig
        Public Configuracao As ConfiguracoesEntradasDig
        Public Rele1 As Boolean
        Public Rele2 As Boolean
        Public Rele3 As Boolean

        Public Overrides Function ToString() As String
            Dim saida As String = String.Empty

            ' An input with no linked relay is written as disabled, whatever its type.
            If Configuracao = ConfiguracoesEntradasDig.Desabilitado OrElse (Rele1 = False AndAlso Rele2 = False AndAlso Rele3 = False) Then
                Return "D}"
            End If

            Select Case Configuracao
                Case ConfiguracoesEntradasDig.Alarme
                    saida += "A}"
                Case ConfiguracoesEntradasDig.Botao
                    saida += "B}"
                Case ConfiguracoesEntradasDig.Porta
                    saida += "P}"
            End Select

            If Rele1 Then
                saida += "1"
            End If

            If Rele2 Then
                saida += "2"
            End If

            If Rele3 Then
                saida += "3"
            End If

            Return saida
        End Function

        ''' <summary>
        ''' After the type letter, each digit 1, 2 or 3 in the second field turns on that relay.
        ''' Other characters are ignored. An unknown letter keeps Desabilitado but still reads the
        ''' relays.
        ''' </summary>
        Shared Function Parse(ByVal s As String) As sConfigEntradaDig
            Dim config As New sConfigEntradaDig
            Dim conteudo() As String = s.Split("}")

            config.Configuracao = ConfiguracoesEntradasDig.Desabilitado
            If conteudo(0) <> "D" Then
                Select Case conteudo(0)
                    Case "A"
                        config.Configuracao = ConfiguracoesEntradasDig.Alarme
                    Case "B"
                        config.Configuracao = ConfiguracoesEntradasDig.Botao
                    Case "P"
                        config.Configuracao = ConfiguracoesEntradasDig.Porta
                End Select
                For Each c As Char In conteudo(1).ToCharArray
                    If c = "1"c Then
                        config.Rele1 = True
                    End If
                    If c = "2"c Then
                        config.Rele2 = True
                    End If
                    If c = "3"c Then
                        config.Rele3 = True
                    End If
                Next
            End If

            Return config
        End Function
    End Structure
    ''' <summary>
    ''' Biometric reader setting: "M}" plus a direction letter, or "D}" when there is no module.
    ''' </summary>
    Public Structure sConfigLeitorBio
        Public ModuloBiometrico As Boolean
        Public Direcao As TiposDirecoes

        Public Overrides Function ToString() As String
            If Me.ModuloBiometrico Then
                Dim b As String = String.Empty
                b += "M}"
                Select Case Me.Direcao
                    Case TiposDirecoes.Entrada
                        b += "E"
                    Case TiposDirecoes.Saida
                        b += "S"
                    Case TiposDirecoes.Bloqueado
                        b += "B"
                    Case TiposDirecoes.Ambos
                        ' ModeloEquipamento and Catraca are read from outside the structure, so
                        ' the same value can produce "P" or "A" depending on them.
                        If ModeloEquipamento = TiposModelo.PRIMMESF And Catraca = False Then
                            b += "P"
                        Else
                            b += "A"
                        End If
                End Select
                Return b
            Else
                Return "D}"
            End If
        End Function

        ''' <summary>
        ''' Both "A" and "P" read back as Ambos, so which letter was used is not kept. ToString
        ''' chooses it again from the model. ModuloBiometrico is True only for "M", but the
        ''' direction is read for any letter other than "D".
        ''' </summary>
        Shared Function Parse(ByVal s As String) As sConfigLeitorBio
            Dim b As New sConfigLeitorBio
            Dim conteudo() As String = s.Split("}")

            If conteudo(0) <> "D" And conteudo(0).Length <> 0 Then
                b.ModuloBiometrico = conteudo(0) = "M"
                Select Case conteudo(1)
                    Case "E"
                        b.Direcao = TiposDirecoes.Entrada
                    Case "S"
                        b.Direcao = TiposDirecoes.Saida
                    Case "A"
                        b.Direcao = TiposDirecoes.Ambos
                    Case "B"
                        b.Direcao = TiposDirecoes.Bloqueado
                    Case "P"
                        b.Direcao = TiposDirecoes.Ambos
                End Select
            End If

            Return b
        End Function
    End Structure
    ''' <summary>
    ''' Keypad direction setting: "K}" plus a direction letter, or "D}" when disabled. It uses the
    ''' same direction letters as the biometric reader.
    ''' </summary>
    Structure sConfigDirecaoTeclado
        Public Habilitado As Boolean
        Public Direcao As TiposDirecoes

        Public Overrides Function ToString() As String
            If Me.Habilitado Then
                Dim b As String = String.Empty
                b += "K}"
                Select Case Me.Direcao
                    Case TiposDirecoes.Entrada
                        b += "E"
                    Case TiposDirecoes.Saida
                        b += "S"
                    Case TiposDirecoes.Bloqueado
                        b += "B"
                    Case TiposDirecoes.Ambos
                        ' Ambos is written as "P" only for a PRIMMESF that is not a turnstile.
                        If ModeloEquipamento = TiposModelo.PRIMMESF AndAlso Catraca = False Then
                            b += "P"
                        Else
                            b += "A"
                        End If
                End Select
                Return b
            Else
                Return "D}"
            End If
        End Function

        ''' <summary>
        ''' As with the reader, "A" and "P" both become Ambos. Habilitado is True only for "K", and
        ''' any other letter except "D" still sets the direction.
        ''' </summary>
        Shared Function Parse(ByVal s As String) As sConfigDirecaoTeclado
            Dim b As New sConfigDirecaoTeclado
            Dim conteudo() As String = s.Split("}")

            If conteudo(0) <> "D" And conteudo(0).Length <> 0 Then
                b.Habilitado = conteudo(0) = "K"
                Select Case conteudo(1)
                    Case "E"
                        b.Direcao = TiposDirecoes.Entrada
                    Case "S"
                        b.Direcao = TiposDirecoes.Saida
                    Case "A"
                        b.Direcao = TiposDirecoes.Ambos
                    Case "B"
                        b.Direcao = TiposDirecoes.Bloqueado
                    Case "P"
                        b.Direcao = TiposDirecoes.Ambos
                End Select
            End If

            Return b
        End Function
    End Structure

    Partial Public Structure sConfigLeitor
        Public Configuracao As ConfiguracoesLeitores
        Public Direcao As TiposDirecoes
    End Structure
#End Region
End Class
