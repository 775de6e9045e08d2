' Exchanges fingerprint data and terminal settings with the access terminal: it deletes, downloads
' and uploads fingerprint templates, and reads or writes the display messages and the clock. Each
' fingerprint method opens a session with Conectar, loops over its entries sending text commands
' through EnviaComandoPadrao, and calls Desconectar before its normal return. The message and
' clock methods send a single command without calling Conectar or Desconectar themselves. Template
' codes are built as identifier, dash, finger in RecebeDigitais, which is the shape ApagarDigitais
' cuts at '-'. Every loop stops early on a communication error or when _op_cancelada is set.
Imports System.Windows.Forms
Imports Galnelia.Comum.HenryPrimmeAcesso

Partial Public Class HenryPrimmeAcesso
    Implements IEquipamentoOffline

#Region "Constantes"

#End Region

#Region "Atributos"

#End Region

#Region "Implementação do IEquipamentoOffline"

    ''' <summary>
    ''' Deletes fingerprints on the terminal with one "E]" command per identifier. Each entry is cut
    ''' at its first '-' and leading zeros are stripped, so "00123-1" followed by "00123-2" sends a
    ''' single "E]123". Entries of exactly 20 characters are passed over. The result of the last
    ''' command sent is returned, or a default result with no error flag when nothing was sent.
    ''' </summary>
    Function ApagarDigitais(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO, ByRef ArrayDigitais() As String) As stuRESPOSTA_OFFLINE

        Dim DadosLeitura As sDadosLeitura
        Dim Resultado As stuRESPOSTA_OFFLINE
        Dim rRes As ResultadoConectar
        Dim i As Integer
        Dim MatriculaAnterior As String

        Dim sComando As System.Text.StringBuilder

        Resultado = Nothing
        DadosLeitura = Nothing
        i = 0
        MatriculaAnterior = ""

        sComando = New System.Text.StringBuilder

        'Conecta no equipamento
        rRes = Me.Conectar(DadosEquip)

        If rRes <> ResultadoConectar.OK Then

            'Erro de comunicação
            Resultado.ErroComunicacao = True
            Resultado.MensagemErro = Me.RetornaMensagemErro(rRes)

        Else

            If IsConnected = False Then

                Resultado.ErroComunicacao = True
                Resultado.MensagemErro = Me.RetornaMensagemErro(ResultadosComunicacao.NaoConectado)

            Else

                ' i is advanced on every path through the body, including the skip branches, so
                ' each entry is visited at most once.
                While i < ArrayDigitais.Length

                    If ArrayDigitais(i).Length = 20 Then
                        i = i + 1
                        Continue While
                    End If

                    sComando.Length = 0

                    sComando.Append("E]")

                    Dim MatriculaAtual As String

                    If ArrayDigitais(i).Contains("-") Then
                        MatriculaAtual = ArrayDigitais(i).Substring(0, ArrayDigitais(i).IndexOf("-"c))
                    Else
                        MatriculaAtual = ArrayDigitais(i)
                    End If

                    ' The comparison is only against the entry just handled, so duplicates are
                    ' collapsed only when they sit next to each other in the array.
                    If MatriculaAtual = MatriculaAnterior Then
                        i = i + 1
                        Continue While
                    Else
                        MatriculaAnterior = MatriculaAtual
                    End If

                    sComando.Append(TiraZerosEsquerda(MatriculaAtual))
                    i = i + 1

                    Resultado = Me.EnviaComandoPadrao(DadosEquip, sComando.ToString, PC_CMD_ENVIAR_BIOMETRIA, DadosLeitura, False, PC_ERRO_VAZIO)

                    If Resultado.ErroComunicacao Then

                        ' Terminal error code 26 swaps in the generic unknown-error message. Any
                        ' error leaves the loop, so the identifiers after it are not deleted.
                        If TiraZerosEsquerda(myUltimoCodigoErro) = "26" Then

                            Resultado.MensagemErro = Me.RetornaMensagemErro(ResultadosComunicacao.ErroDesconhecido)

                        End If

                        Exit While
                    End If

                    If i = ArrayDigitais.Length Then
                        Exit While
                    End If

                    If _op_cancelada Then
                        Exit While
                    End If

                End While

            End If 'Conectado

        End If

        ' Desconectar also runs after a failed connection and after an error or cancel inside the
        ' loop.
        Desconectar()

        Return Resultado

    End Function

    ''' <summary>
    ''' Downloads templates from the terminal for each row of Lista and stores them through
    ''' PessoasDigitais. Each row sends "D]" plus the identifier without leading zeros. The reply is
    ''' split into 384-byte templates, and each one is saved under the code identifier-dash-finger
    ''' with the row's pessoa_id, master and panico values and the PrimmeArgos biometric type.
    ''' </summary>
    Function RecebeDigitais(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO, ByRef Lista As DataTableListaDigitais) As stuRESPOSTA_OFFLINE

        Dim DadosLeitura As sDadosLeitura
        Dim Resultado As stuRESPOSTA_OFFLINE = Nothing
        Dim rRes As ResultadoConectar
        Dim i As Integer
        Dim x As Integer
        Dim sTamResposta As String = Nothing
        Dim Template() As Byte
        Dim DedoStr As String
        Dim TemplateCodigo As String
        Dim Consultor As New PessoasDigitais(_sessao)
        Dim TemDigital As Boolean
        Dim DadosDigital As PessoasDigitais.stuDIGITAL
        Dim sDedos As New System.Text.StringBuilder
        Dim sLeituraEquip As String = ""

        Dim Consultas As New Consultas(_sessao)

        'Conecta no equipamento
        rRes = Me.Conectar(DadosEquip)

        If rRes <> ResultadoConectar.OK Then

            'Erro de comunicação
            Resultado.ErroComunicacao = True
            Resultado.MensagemErro = Me.RetornaMensagemErro(rRes)

        Else

            If IsConnected = False Then

                Resultado.ErroComunicacao = True
                Resultado.MensagemErro = Me.RetornaMensagemErro(ResultadosComunicacao.NaoConectado)

            Else
                Try

                    ' Sorting by n_identificador keeps each identifier's rows next to each other,
                    ' which the sLeituraEquip comparison below relies on.
                    Lista.DefaultView.Sort = "n_identificador, dedo"

                    For i = 0 To Lista.DefaultView.Count - 1

                        RaiseEvent Mensagem(_sessao.TraduzPalavra("Recebendo", False, False) & " " & (i + 1).ToString & " " & _sessao.TraduzPalavra("de", False, False) & " " & Lista.DefaultView.Count.ToString)

                        ' TemDigital is computed on an identifier's first row; its remaining
                        ' rows download the same templates again and replace them by code.
                        If sLeituraEquip <> Lista.DefaultView(i)("n_identificador").ToString Then

                            sLeituraEquip = Lista.DefaultView(i)("n_identificador").ToString

                            ' If the identifier already holds a PrimmeArgos template, every
                            ' PrimmeArgos and WmdAcesso row for it is deleted by id before the new
                            ' templates are inserted.
                            If Consultas.TemRegistros("select id from pessoas_digitais where matricula_digital = '" & sLeituraEquip.Replace("'", "''") & "' and tipo_biometria = " & CInt(ScannersDigitais.TiposBiometrias.PrimmeArgos), 1) Then
                                TemDigital = True
                            Else
                                TemDigital = False
                            End If

                            If TemDigital Then

                                'Se a digital já for do Argos, exclui pra poder trocar caso a master tenha sido reconfigurada
                                Using dtDigital As DataTable = Consultas.RetornaTabela("select id from pessoas_digitais where matricula_digital = '" & sLeituraEquip.Replace("'", "''") & "' and tipo_biometria in (" & CInt(ScannersDigitais.TiposBiometrias.PrimmeArgos) & ", " & CInt(ScannersDigitais.TiposBiometrias.WmdAcesso) & ")", 0, False)
                                    For Each Linha As DataRow In dtDigital.Rows
                                        Consultor.ExcluirDigital(CInt(Linha("id")))
                                    Next
                                End Using

                            End If

                        Else
                            TemDigital = False
                        End If

                        DadosLeitura = Nothing

                        Try

                            ' Resultado is overwritten by every command, so an error reported for
                            ' one row is cleared by a later successful row.
                            Resultado = EnviaComandoPadrao(DadosEquip, "D]" & TiraZerosEsquerda(Lista.DefaultView(i)("n_identificador").ToString), PC_CMD_RECEBER_BIOMETRIA, DadosLeitura, False, PC_ERRO_VAZIO)

                            If Resultado.ErroComunicacao Then
                                Exit For
                            End If

                        Catch tex As Exception
                            GravaErro(_sessao, tex)
                            Resultado.ErroComunicacao = True
                            Resultado.MensagemErro = Me.RetornaMensagemErro(ResultadosComunicacao.FalhaAoReceberDados) & " " & tex.Message
                        End Try

                        Try

                            sDedos.Length = 0

                            ' Every byte of the reply except the final two is copied into sDedos
                            ' as one character each.
                            For x = 0 To DadosLeitura.BufferComu.Length - 3
                                sDedos.Append(Chr(DadosLeitura.BufferComu(x)))
                            Next

                            If sDedos.Length <> 0 Then

                                ' The reply is consumed from its end in 386-character blocks.
                                ' Character 0 is the finger digit, character 1 is skipped, and
                                ' characters 2 to 385 are the 384 template bytes. For example, a
                                ' 772-character reply yields two fingers, the last block first.
                                ' The loop ends once 384 or fewer characters remain.
                                While sDedos.Length > 384

                                    'Identifica o tamanho da resposta com cada dedo
                                    x = 386
                                    sTamResposta = sDedos.ToString.Substring(sDedos.Length - x, x)

                                    sDedos = sDedos.Remove(sDedos.Length - x, x)

                                    Template = New Byte(383) {}

                                    For x = 0 To Template.Length - 1
                                        Template(x) = CByte(Asc(sTamResposta(x + 2)))
                                    Next

                                    DedoStr = sTamResposta.Substring(0, 1)

                                    TemplateCodigo = Lista.DefaultView(i)("n_identificador").ToString & "-" & DedoStr

                                    ' Without the whole-identifier purge above, only the template
                                    ' with this exact code is deleted first, so downloading again
                                    ' replaces it instead of adding a second copy.
                                    If TemDigital = False Then
                                        Consultor.ExcluirDigital(TemplateCodigo)
                                    End If

                                    DadosDigital = Nothing

                                    If IsDBNull(Lista.DefaultView(i)("pessoa_id")) = False Then
                                        DadosDigital.PessoaID = CInt(Lista.DefaultView(i)("pessoa_id"))
                                    End If

                                    DadosDigital.MatriculaDigital = Lista.DefaultView(i)("n_identificador").ToString
                                    DadosDigital.TemplateCodigo = TemplateCodigo
                                    DadosDigital.Master = CBool(Lista.DefaultView(i)("master"))
                                    DadosDigital.Panico = CBool(Lista.DefaultView(i)("panico"))
                                    ' The single finger digit string is converted to TiposDeDedos
                                    ' by its numeric value.
                                    DadosDigital.Dedo = CType(DedoStr, TiposDeDedos)
                                    DadosDigital.Template = Template
                                    DadosDigital.TipoBiometria = Galnelia.Comum.ScannersDigitais.TiposBiometrias.PrimmeArgos

                                    Consultor.IncluirDigital(DadosDigital)

                                    ' A cancel stops the current reply's remaining fingers; the
                                    ' check after the Try also stops the outer row loop.
                                    If _op_cancelada Then
                                        Exit While
                                    End If

                                End While

                            End If

                        Catch ex As Exception
                            ' Any parse or save failure ends the whole download at once with the
                            ' decode error. Templates already saved by IncluirDigital are not
                            ' removed here.
                            Resultado.ErroComunicacao = True
                            Resultado.MensagemErro = Me.RetornaMensagemErro(ResultadosComunicacao.HouveErroDecodificar)
                            Desconectar()
                            Return Resultado
                        End Try

                        If _op_cancelada Then
                            Exit For
                        End If

                    Next

                Catch ex As Exception
                    Resultado.ErroComunicacao = True
                    Resultado.MensagemErro = Me.RetornaMensagemErro(ResultadosComunicacao.FalhaAoReceberDados) & " " & ex.Message
                    Desconectar()
                    Return Resultado
                End Try

            End If

        End If

        Desconectar()

        Return Resultado

    End Function

    ''' <summary>
    ''' Uploads stored templates to the terminal, one identifier at a time. The person and card are
    ''' registered on the terminal first when the terminal does not report them. Identifiers of
    ''' blocked people are collected and reported together at the end instead of being sent.
    ''' </summary>
    Function EnviaDigitais(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO, ByRef Lista As DataTableListaDigitais) As stuRESPOSTA_OFFLINE

        Dim DadosLeitura As sDadosLeitura
        Dim Resultado As stuRESPOSTA_OFFLINE
        Dim rRes As ResultadoConectar
        Dim e As DataTable
        Dim z, i As Integer
        Dim sBufferEnvio As New System.Text.StringBuilder
        Dim Template() As Byte
        Dim ListaHorariosPeriodos As List(Of sDadosHorario)
        Dim Total As Integer
        Dim sBlacklisted As New System.Text.StringBuilder
        Dim Consultas As New Consultas(_sessao)
        Dim LeituraEquip As String = ""
        Dim Bloqueados As New List(Of String)

        Resultado = Nothing
        DadosLeitura = Nothing
        Total = 0

        ' The schedule list is loaded once, before connecting, and reused for every person built
        ' during the upload.
        ListaHorariosPeriodos = RetornaListaHorariosPeriodos()

        'Conecta no equipamento
        rRes = Me.Conectar(DadosEquip)

        If rRes <> ResultadoConectar.OK Then

            'Erro de comunicação
            Resultado.ErroComunicacao = True
            Resultado.MensagemErro = Me.RetornaMensagemErro(rRes)

        Else

            If IsConnected = False Then

                Resultado.ErroComunicacao = True
                Resultado.MensagemErro = Me.RetornaMensagemErro(ResultadosComunicacao.NaoConectado)

            Else

                ' Reset on each call, then filled with the users sent during this upload so
                ' repeated card numbers can be detected.
                _listaPessoasNoEquipamento = New List(Of sDadosUsuario)

                Try

                    ' Any identifier longer than 8 characters aborts the upload before anything is
                    ' sent to the terminal.
                    Lista.DefaultView.RowFilter = "LEN(n_identificador) > 8"

                    If Lista.DefaultView.Count > 0 Then
                        Resultado.ErroComunicacao = True
                        Resultado.MensagemErro = _sessao.TraduzPalavra("O campo", False, False) & " " & _sessao.RetornaNomeCampo("CONFIG_Nome_Pessoas_NIdentificador", "Nº Provisório") & " " & _sessao.TraduzPalavra("deve possuir no máximo", False, False) & " 8 " & _sessao.TraduzPalavra("dígitos", False, False)
                        Desconectar()
                        Return Resultado
                    End If

                    Lista.DefaultView.RowFilter = ""

                    With Lista.DefaultView

                        'A lista tem que estar convertida com valor 15 pros relógios, nos campos dedo
                        .Sort = "n_identificador"

                        ' LeituraEquip holds the last identifier handled. Only the first row of
                        ' each identifier checks registration and raises the progress message.
                        For i = 0 To Lista.DefaultView.Count - 1

                            If LeituraEquip <> CStr(.Item(i)("n_identificador")) Then
                                Dim EnvioRespostaAoPing As stuRESPOSTA_OFFLINE
                                Dim listaPessoas As List(Of sDadosUsuario) = New List(Of sDadosUsuario)

                                ' RecebeCartoes fills listaPessoas for this identifier. When it
                                ' comes back empty, the person is built from the database and sent
                                ' before the templates.
                                EnvioRespostaAoPing = Me.RecebeCartoes(listaPessoas, 1, "-1", CStr(.Item(i)("n_identificador")))

                                If listaPessoas.Count < 1 Then
                                    Dim config As sDadosConfigs = RetornaConfig(DadosEquip.Config)

                                    listaPessoas = RetornaListaDePessoas(DadosEquip.ID, False, False, ListaHorariosPeriodos, (config.Modelo = TiposModelo.ARGOS), False, CStr(.Item(i)("n_identificador")))

                                    For Each usuario As sDadosUsuario In listaPessoas
                                        usuario.Acao = TiposAcaoUsuario.Inclusao
                                        Dim indice As Long
                                        ' A new index is fetched for every user but applied only
                                        ' when a user with the same card number was already sent
                                        ' in this call.
                                        Me.ObterProximoIndice(indice, DadosEquip)
                                        'da ultima pessoa incluida , para evitar conflitos de indice
                                        If _listaPessoasNoEquipamento.Exists(Function(user As sDadosUsuario) user.Cartao.NumeroCartao = usuario.Cartao.NumeroCartao) Then
                                            usuario.Cartao.Indice = indice.ToString
                                            usuario.Indice = indice.ToString
                                        End If

                                        ' The whole listaPessoas array is sent on each pass. The
                                        ' ARGOS model receives only cards, while other models
                                        ' receive persons first and then cards.
                                        If config.Modelo = TiposModelo.ARGOS Then
                                            EnvioRespostaAoPing = Me.EnviaCartoes(listaPessoas.ToArray, config.Modelo)
                                            If EnvioRespostaAoPing.ErroComunicacao Then
                                                Exit For
                                            End If
                                        Else
                                            EnvioRespostaAoPing = Me.EnviaPessoas(listaPessoas.ToArray)

                                            If EnvioRespostaAoPing.ErroComunicacao Then
                                                Exit For
                                            End If

                                            EnvioRespostaAoPing = Me.EnviaCartoes(listaPessoas.ToArray, config.Modelo)

                                            If EnvioRespostaAoPing.ErroComunicacao Then
                                                Exit For
                                            End If

                                        End If

                                        _listaPessoasNoEquipamento.Add(usuario)

                                    Next

                                    ' A person or card the terminal refused stops the upload with
                                    ' its error, before any template is sent for it.
                                    If listaPessoas.Count > 0 AndAlso EnvioRespostaAoPing.ErroComunicacao Then
                                        Resultado = EnvioRespostaAoPing
                                        Exit For
                                    End If

                                    ' An identifier with no person either belongs to a blocked
                                    ' person, which is recorded and skipped, or aborts the whole
                                    ' upload with an error.
                                    If listaPessoas.Count = 0 Then

                                        If EhPessoaBloqueada(.Item(i)("n_identificador").ToString()) Then
                                            ' Names are added while Total is at most
                                            ' DIVISAO_PACOTE_ENVIO_ARGOS. Beyond that Total stops
                                            ' growing, and when it is 11 or more each further
                                            ' blocked identifier appends the "Entre outros..."
                                            ' line.
                                            If Total = 0 Then
                                                sBlacklisted.AppendLine(_sessao.TraduzPalavra("As digitais não foram enviadas, pois existem pessoas bloqueadas na lista de envio:", False, False))
                                                sBlacklisted.Append(vbNewLine)
                                                sBlacklisted.Append(.Item(i)("nome").ToString)
                                                Total = Total + 1
                                            ElseIf Total <= DIVISAO_PACOTE_ENVIO_ARGOS Then
                                                sBlacklisted.Append(", ")
                                                sBlacklisted.Append(vbNewLine)
                                                sBlacklisted.Append(.Item(i)("nome").ToString)
                                                Total = Total + 1
                                            ElseIf Total >= 11 Then
                                                sBlacklisted.Append("Entre outros...")
                                                sBlacklisted.Append(vbNewLine)
                                            End If
                                            ' Marks the identifier as handled and blocked so later
                                            ' rows with the same identifier are skipped too.
                                            LeituraEquip = CStr(.Item(i)("n_identificador"))
                                            Bloqueados.Add(LeituraEquip)
                                            Continue For
                                        Else
                                            Resultado.ErroComunicacao = True
                                            Resultado.MensagemErro = _sessao.TraduzPalavra("Não é possível enviar a biometria pois não há pessoa associada a ela", False, False)
                                            Desconectar()
                                            Return Resultado
                                        End If

                                    End If

                                End If

                                RaiseEvent Mensagem(_sessao.TraduzPalavra("Enviando", False, False) & " " & (i + 1).ToString & " " & _sessao.TraduzPalavra("de", False, False) & " " & .Count.ToString)

                            ElseIf Bloqueados.Contains(LeituraEquip) Then
                                Continue For
                            End If

                            ' Selects every template for the identifier whose type is null,
                            ' PrimmeArgos or WmdAcesso, ordered by finger.
                            e = Consultas.RetornaTabela("select template, dedo from pessoas_digitais where matricula_digital = '" & CStr(.Item(i)("n_identificador")).Replace("'", "''") & "' and (tipo_biometria is null or tipo_biometria in(" & CInt(ScannersDigitais.TiposBiometrias.PrimmeArgos) & ", " & CInt(ScannersDigitais.TiposBiometrias.WmdAcesso) & ")) order by dedo", 0, False)

                            ' For identifier "00000123" with two templates, the payload is
                            ' "D]123}2}0{" followed by template 0's characters, then "1{" followed
                            ' by template 1's. Here z is the template's position, not its finger
                            ' value.
                            sBufferEnvio.Length = 0
                            sBufferEnvio.Append("D]")
                            sBufferEnvio.Append(TiraZerosEsquerda(CStr(.Item(i)("n_identificador"))))
                            sBufferEnvio.Append("}" & e.Rows.Count & "}")

                            For z = 0 To e.Rows.Count - 1

                                sBufferEnvio.Append(z)
                                sBufferEnvio.Append("{")

                                Template = CType(e.Rows(z)("template"), Byte())
                                ' Each template byte becomes one character through
                                ' ENCODING_WINDOWS_1252, so a template's byte count equals its
                                ' character count in the payload.
                                sBufferEnvio.Append(ENCODING_WINDOWS_1252.GetChars(Template))

                            Next

                            Try
                                ' Makes up to three attempts. Error 29 waits PING_TIMEOUT and
                                ' retries. Error 27 sets the biometric-limit message and stops.
                                ' Any other error stops at once, and a success leaves the loop.
                                For index As Integer = 1 To 3
                                    Resultado = EnviaComandoPadrao(DadosEquip, sBufferEnvio.ToString, PC_CMD_ENVIAR_BIOMETRIA, DadosLeitura, False, PC_ERRO_VAZIO)

                                    If Resultado.ErroComunicacao Then

                                        If TiraZerosEsquerda(myUltimoCodigoErro) = "29" Then
                                            System.Threading.Thread.Sleep(PING_TIMEOUT)
                                        ElseIf TiraZerosEsquerda(myUltimoCodigoErro) = "27" Then
                                            'numero de usuarios por maquina excedido
                                            Resultado.MensagemErro = _sessao.TraduzPalavra("O limite de biometrias foi atingido", False, False)
                                            ' Exit Try leaves the retry loop with the error still
                                            ' set, so the check after e.Dispose ends the upload.
                                            Exit Try
                                        Else
                                            Exit Try
                                        End If

                                    Else
                                        Exit For
                                    End If
                                Next

                            Catch ex As Exception When Resultado.ErroComunicacao = False
                                GravaErro(_sessao, ex)
                                Resultado.ErroComunicacao = True
                                Resultado.MensagemErro = Me.RetornaMensagemErro(ResultadosComunicacao.FalhaAoReceberDados) & " " & ex.Message
                            End Try

                            e.Dispose()
                            LeituraEquip = CStr(.Item(i)("n_identificador"))

                            If _op_cancelada OrElse Resultado.ErroComunicacao Then
                                Exit For
                            End If

                        Next

                        ' The blocked-person summary replaces the last result as an error, even
                        ' when templates for other identifiers were sent successfully.
                        If Total > 0 Then
                            sBlacklisted.Append(vbNewLine)
                            sBlacklisted.Append(vbNewLine)
                            sBlacklisted.Append(_sessao.TraduzPalavra("Não é possível enviar pessoas com estado bloqueado para o equipamento", False, False))
                            sBlacklisted.Append(" Argos")
                            Resultado.ErroComunicacao = True
                            Resultado.MensagemErro = sBlacklisted.ToString
                        End If

                    End With

                Catch ex As Exception
                    ' An unexpected exception anywhere in the loop is logged and reported as a
                    ' communication failure with its message.
                    GravaErro(_sessao, ex)
                    Resultado.ErroComunicacao = True
                    Resultado.MensagemErro = _sessao.TraduzPalavra("Houve um erro inesperado", False, False) & " " & _sessao.TraduzPalavra("na comunicação", False, False) & ": " & ex.Message
                End Try

            End If

        End If

        Desconectar()

        Return Resultado

    End Function

    Function EnviaMensagensPadrao(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE

        Dim Config As New sDadosConfigs
        Dim DadosLeitura As sDadosLeitura
        Dim Resultado As stuRESPOSTA_OFFLINE = Nothing

        Config = RetornaConfig(DadosEquip.Config)

        Dim sComando As New System.Text.StringBuilder

        sComando.Length = 0
        sComando.Append(CInt(Config.MensagemEntradaLinha1))
        sComando.Append("[")
        sComando.Append(RemoveCaracteresReservados(Config.MensagemEntradaLinha1Personalizada))
        sComando.Append("[")
        sComando.Append(CInt(Config.MensagemEntradaLinha2))
        sComando.Append("[")
        sComando.Append(RemoveCaracteresReservados(Config.MensagemEntradaLinha2Personalizada))
        sComando.Append("[")
        sComando.Append(CInt(Config.MensagemSaidaLinha1))
        sComando.Append("[")
        sComando.Append(RemoveCaracteresReservados(Config.MensagemSaidaLinha1Personalizada))
        sComando.Append("[")
        sComando.Append(CInt(Config.MensagemSaidaLinha2))
        sComando.Append("[")
        sComando.Append(RemoveCaracteresReservados(Config.MensagemSaidaLinha2Personalizada))
        sComando.Append("[")

        'Manda o comando
        DadosLeitura = Nothing
        ' Unlike the fingerprint methods, this call passes True as the fifth argument, and there
        ' is no Conectar or Desconectar around it.
        Resultado = Me.EnviaComandoPadrao(DadosEquip, sComando.ToString, PC_CMD_ENVIAR_MENSAGEM, DadosLeitura, True, PC_ERRO_VAZIO)

        Return Resultado

    End Function

    ''' <summary>
    ''' Reads the terminal's display messages and writes them into DadosEquip.Config, using the same
    ''' eight-field '[' layout that EnviaMensagensPadrao sends.
    ''' </summary>
    Function RecebeMensagensPadrao(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE

        Dim Config As New sDadosConfigs
        Dim DadosLeitura As sDadosLeitura
        Dim Resultado As stuRESPOSTA_OFFLINE = Nothing

        Dim sResposta As New System.Text.StringBuilder

        'Busca a config atual do equipamento
        Config = RetornaConfig(DadosEquip.Config)

        'Puxa mensagem
        DadosLeitura = Nothing
        Resultado = Me.EnviaComandoPadrao(DadosEquip, "", PC_CMD_RECEBER_MENSAGEM, DadosLeitura, True, PC_ERRO_VAZIO)

        If Resultado.ErroComunicacao Then

            'Erro de comunicação
            Return Resultado

        Else

            Try

                sResposta.Length = 0

                ' As in RecebeDigitais, the reply's final two bytes are left out of the text.
                For x As Integer = 0 To DadosLeitura.BufferComu.Length - 3
                    sResposta.Append(Chr(DadosLeitura.BufferComu(x)))
                Next

                If sResposta.Length <> 0 Then

                    ' The trailing '[' produces a ninth, empty part, which is ignored. Fewer than
                    ' eight parts or a non-numeric code throws, is reported as a decode error, and
                    ' leaves DadosEquip.Config unchanged. An empty reply still rewrites the config
                    ' string from its own parsed values.
                    Dim Partes As String() = sResposta.ToString.Split(New Char() {"["c})

                    Config.MensagemEntradaLinha1 = CInt(Partes(0))
                    Config.MensagemEntradaLinha1Personalizada = Partes(1)
                    Config.MensagemEntradaLinha2 = CInt(Partes(2))
                    Config.MensagemEntradaLinha2Personalizada = Partes(3)
                    Config.MensagemSaidaLinha1 = CInt(Partes(4))
                    Config.MensagemSaidaLinha1Personalizada = Partes(5)
                    Config.MensagemSaidaLinha2 = CInt(Partes(6))
                    Config.MensagemSaidaLinha2Personalizada = Partes(7)

                End If

            Catch ex As Exception
                Resultado.ErroComunicacao = True
                Resultado.MensagemErro = Me.RetornaMensagemErro(ResultadosComunicacao.HouveErroDecodificar)
                Return Resultado
            End Try

            'Retorna config completa
            DadosEquip.Config = RetornaStringConfig(Config)

        End If

        Return Resultado

    End Function

    ''' <summary>
    ''' Sends the computer's current time together with the daylight-saving start and end dates from
    ''' the equipment config, as three fields separated by ']'.
    ''' </summary>
    Function EnviaDataHora(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE Implements IEquipamentoOffline.EnviaDataHora

        Dim Config As sDadosConfigs
        Dim DadosData As New sDadosDataHora
        Dim DadosLeitura As sDadosLeitura
        Dim Resultado As stuRESPOSTA_OFFLINE = Nothing

        Config = RetornaConfig(DadosEquip.Config)

        DadosData.VeraoInicio = Config.HorariosVerao.VeraoInicio
        DadosData.VeraoFim = Config.HorariosVerao.VeraoFim
        DadosData.DataHora = Now

        Dim sHora As New System.Text.StringBuilder

        sHora.Length = 0
        ' Payload is "dd/MM/yy HH:mm:ss]dd/MM/yy]dd/MM/yy", with "/" and ":" whatever this
        ' computer's culture.
        sHora.Append(DadosData.DataHora.ToString("dd/MM/yy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
        sHora.Append("]")

        ' Comparing a Date with Nothing tests for its default value, so an unset start or end is
        ' sent as the fixed text "00/01/01".
        If DadosData.VeraoInicio = Nothing Then
            sHora.Append("00/01/01")
        Else
            sHora.Append(DadosData.VeraoInicio.ToString("dd/MM/yy", System.Globalization.CultureInfo.InvariantCulture))
        End If

        sHora.Append("]")

        If DadosData.VeraoFim = Nothing Then
            sHora.Append("00/01/01")
        Else
            sHora.Append(DadosData.VeraoFim.ToString("dd/MM/yy", System.Globalization.CultureInfo.InvariantCulture))
        End If

        DadosLeitura = Nothing
        ' A single command with no reply parsing. The result from EnviaComandoPadrao is returned
        ' as it comes.
        Resultado = Me.EnviaComandoPadrao(DadosEquip, sHora.ToString, PC_CMD_ENVIAR_DATA_HORA, DadosLeitura, True, PC_ERRO_VAZIO)

        Return Resultado

    End Function

#End Region

End Class
