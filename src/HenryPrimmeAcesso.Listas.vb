' Builds and parses the text payloads exchanged with the access device for lists of users, cards,
' schedules and periods. Senders write a "count+record]record" string, with '[' between the fields
' of each record, and pass it to EnviaComandoPadrao with the matching command constant. Receivers
' send a "quantity]start index" request, turn the reply bytes into text, drop everything up to the
' first '+', split the rest into records and append them to the caller's list.
' RetornaListaDePessoas reads people and access levels from the database and builds the
' sDadosUsuario cards in the shape EnviaCartoes serializes. Its schedule references are the Indice
' values of the sDadosHorario items the caller passes in, the same type EnviaHorarios and
' EnviaPeriodos send.
Imports System.Text
Imports Galnelia.Comum.Equipamentos
Imports Galnelia.DBA.Firebird

Partial Public Class HenryPrimmeAcesso
    Implements IEquipamentoOffline

#Region " Constantes "

#End Region

#Region " Variaveis de uso interno "

#End Region

#Region " Funções privadas "

    ''' <summary>
    ''' Reads a list reply. If any item is exactly "00", it returns a result flagged ErroComunicacao
    ''' whose message lists the other returned items. Otherwise it returns the default value of
    ''' stuRESPOSTA_OFFLINE.
    ''' </summary>
    Private Function ProcessaRetornoDeLista(ByRef buffer() As Byte, ByVal pessoas() As sDadosUsuario) As stuRESPOSTA_OFFLINE

        ' If the buffer has no '+', inicio stays 0 and reading starts at the first byte.
        Dim inicio As Int32

        Dim delimitador As String = "+"
        For pos As Int32 = 0 To buffer.Length - 1
            If buffer(pos) = Asc(delimitador) Then
                inicio = pos + 1
                Exit For
            End If
        Next

        Dim dadosTemp As New StringBuilder

        ' The loop stops two bytes before the end, so the last two bytes of the frame never reach
        ' the data. It also stops at a second '+'.
        For pos As Int32 = inicio To buffer.Length - 3
            If buffer(pos) = Asc(delimitador) Then
                Exit For
            End If
            dadosTemp.Append(Chr(buffer(pos)))
        Next

        Dim retorno As stuRESPOSTA_OFFLINE = Nothing

        Dim dadosFinal As List(Of String)
        ' Records separated by ']' are split on that character. A reply with no ']' is split on
        ' '[' instead, so the fields of a single record become the items.
        If dadosTemp.ToString.Contains("]") Then
            dadosFinal = New List(Of String)(dadosTemp.ToString.Split("]"c))
        Else
            dadosFinal = New List(Of String)(dadosTemp.ToString.Split("["c))
        End If

        ' Example: data "00]0123]0456" splits into "00", "0123" and "0456". The "00" triggers the
        ' error branch, and the two other items are listed after going through
        ' modPUBLICO.TiraZerosEsquerda.
        If dadosFinal.Exists(Function(x) x = "00") Then

            retorno.ErroComunicacao = True
            retorno.MensagemErro = RetornaMensagemErro(ResultadosComunicacao.OK)
            retorno.MensagemErro &= ". "
            retorno.MensagemErro &= _sessao.TraduzPalavra("Pessoas não enviadas", False, False)
            retorno.MensagemErro &= ": "

            Dim contadorPessoas As Int32 = 0
            Dim pessoasNaoEnviadas As String = ""

            ' The lambda skips the "00" marker and the empty items left by leading, trailing or
            ' doubled delimiters. contadorPessoas decides when ", " is needed, so the list has no
            ' leading separator.
            dadosFinal.ForEach(
                Sub(numeroCartao)

                    If numeroCartao = "00" OrElse numeroCartao = "" Then Return

                    numeroCartao = modPUBLICO.TiraZerosEsquerda(numeroCartao)

                    If contadorPessoas > 0 Then pessoasNaoEnviadas &= ", "
                    pessoasNaoEnviadas &= numeroCartao
                    contadorPessoas += 1

                End Sub)

            retorno.MensagemErro &= pessoasNaoEnviadas

        End If

        Return retorno

    End Function
    ''' <summary>
    ''' Requests up to quantidade users starting at indice_inicial with the payload
    ''' "quantidade]indice_inicial", for example "10]1". Each parsed user is appended to lista, and
    ''' items already in the list are kept. Every added entry is marked Exclusao with empty
    ''' Referencias. An exception while parsing turns the result into ErroDesconhecido, and any
    ''' entries added before it stay in lista.
    ''' </summary>
    Private Function RecebePessoas(ByRef lista As List(Of sDadosUsuario), ByVal quantidade As Integer, ByVal indice_inicial As String) As stuRESPOSTA_OFFLINE

        Dim estruturaC5000 As stuEQUIPAMENTO
        Dim dadosLeituraUsuarioAtual As New sDadosLeitura

        Dim sb_dados As New StringBuilder
        Dim retorno As New stuRESPOSTA_OFFLINE

        sb_dados.Append(quantidade)
        sb_dados.Append("]")
        sb_dados.Append(indice_inicial)

        retorno = EnviaComandoPadrao(estruturaC5000,
                                     sb_dados.ToString,
                                     PC_CMD_RECEBER_USUARIO,
                                     dadosLeituraUsuarioAtual,
                                     False,
                                     PC_ERRO_VAZIO)

        ' Parsing happens only when EnviaComandoPadrao reported no communication error. Otherwise
        ' that result is returned and lista is not touched.
        If retorno.ErroComunicacao = False Then

            Try
                Dim indice As Int32
                sb_dados.Length = 0

                ' The last two bytes of the buffer are excluded here, the same as in
                ' ProcessaRetornoDeLista.
                For indice = 0 To dadosLeituraUsuarioAtual.BufferComu.Length - 3

                    sb_dados.Append(Chr(dadosLeituraUsuarioAtual.BufferComu(indice)))

                Next

                If sb_dados.Length <> 0 Then


                    indice = sb_dados.ToString.IndexOf("+")


                    ' Removes the header up to and including the first '+'. A '+' at position 0
                    ' (indice = 0) or no '+' at all (-1) leaves the text unchanged.
                    If indice > 0 Then
                        sb_dados.Remove(0, indice + 1)
                    End If

                    Dim arrayTemp As String() = sb_dados.ToString().Split("]"c)


                    For indice = 0 To arrayTemp.Length - 1

                        Dim dadosTemp As String() = arrayTemp(indice).Split("["c)

                        Dim sDadosUsuario As New sDadosUsuario

                        ' Records with fewer than five '['-separated fields are skipped, such as
                        ' the empty item after a trailing ']'. Field 0 is the index, field 1 the
                        ' name and field 4 the card number; fields 2 and 3 are not read.
                        If dadosTemp.Length >= 5 Then

                            sDadosUsuario.Indice = dadosTemp(0)
                            sDadosUsuario.Nome = dadosTemp(1)

                            With sDadosUsuario.Cartao
                                .NumeroCartao = modPUBLICO.TiraZerosEsquerda(dadosTemp(4))
                            End With

                            sDadosUsuario.Acao = TiposAcaoUsuario.Exclusao
                            sDadosUsuario.Referencias = ""

                            lista.Add(sDadosUsuario)

                        End If

                    Next

                End If

            Catch ex As Exception

                With retorno
                    .ErroComunicacao = True
                    .MensagemErro = RetornaMensagemErro(ResultadosComunicacao.ErroDesconhecido)
                End With

                Return retorno

            End Try

        End If

        Return retorno

    End Function
    ''' <summary>
    ''' Works like RecebePessoas but uses PC_CMD_RECEBER_CARTAO and appends an optional card filter
    ''' as a third field. Example: quantidade 10, indice_inicial "1" and cartao "555" send
    ''' "10]1]555"; an empty cartao sends "10]1".
    ''' </summary>
    Private Function RecebeCartoes(ByRef lista As List(Of sDadosUsuario),
                                   ByVal quantidade As Integer,
                                   ByVal indice_inicial As String,
                                   ByVal cartao As String) As stuRESPOSTA_OFFLINE

        Dim estruturaC5000 As stuEQUIPAMENTO
        Dim dadosLeituraUsuarioAtual As New sDadosLeitura

        Dim sb_dados As New StringBuilder
        Dim retorno As New stuRESPOSTA_OFFLINE

        sb_dados.Append(quantidade)
        sb_dados.Append("]")
        sb_dados.Append(indice_inicial)

        If cartao <> String.Empty Then
            sb_dados.Append("]")
            sb_dados.Append(cartao)
        End If

        retorno = EnviaComandoPadrao(estruturaC5000,
                                     sb_dados.ToString,
                                     PC_CMD_RECEBER_CARTAO,
                                     dadosLeituraUsuarioAtual,
                                     False,
                                     PC_ERRO_VAZIO)

        If retorno.ErroComunicacao = False Then

            Try
                Dim indice As Int32
                sb_dados.Length = 0

                For indice = 0 To dadosLeituraUsuarioAtual.BufferComu.Length - 3

                    sb_dados.Append(Chr(dadosLeituraUsuarioAtual.BufferComu(indice)))

                Next

                If sb_dados.Length <> 0 Then


                    indice = sb_dados.ToString.IndexOf("+")


                    If indice > 0 Then
                        sb_dados.Remove(0, indice + 1)
                    End If

                    Dim arrayTemp As String() = sb_dados.ToString().Split("]"c)


                    For indice = 0 To arrayTemp.Length - 1

                        Dim dadosTemp As String() = arrayTemp(indice).Split("["c)

                        Dim sDadosUsuario As New sDadosUsuario

                        ' There is no field-count check here. Field 1 feeds both Indice (after
                        ' TiraZerosEsquerda) and the raw Nome. A record with fewer than two
                        ' fields, such as the empty string after a trailing ']', throws
                        ' IndexOutOfRangeException. The Catch then returns ErroDesconhecido, with
                        ' earlier records already in lista.
                        sDadosUsuario.Indice = modPUBLICO.TiraZerosEsquerda(dadosTemp(1))
                        sDadosUsuario.Nome = dadosTemp(1)

                        With sDadosUsuario.Cartao
                            ' The card's number and index both copy the user's Indice, so all
                            ' three hold the same value.
                            .NumeroCartao = sDadosUsuario.Indice
                            .Indice = sDadosUsuario.Indice
                        End With

                        sDadosUsuario.Acao = TiposAcaoUsuario.Exclusao
                        sDadosUsuario.Referencias = ""

                        lista.Add(sDadosUsuario)

                    Next

                End If

            Catch ex As Exception

                With retorno
                    .ErroComunicacao = True
                    .MensagemErro = RetornaMensagemErro(ResultadosComunicacao.ErroDesconhecido)
                End With

                Return retorno

            End Try

        End If

        Return retorno

    End Function
    ''' <summary>
    ''' This overload has no card filter. Passing String.Empty makes the main overload leave out the
    ''' third field of the request.
    ''' </summary>
    Private Function RecebeCartoes(ByRef lista As List(Of sDadosUsuario),
                           ByVal quantidade As Integer,
                           ByVal indice_inicial As String) As stuRESPOSTA_OFFLINE

        Return RecebeCartoes(lista, quantidade, indice_inicial, String.Empty)

    End Function
    ''' <summary>
    ''' Serializes all cards into one PC_CMD_ENVIAR_CARTAO payload "count+record]record". Field
    ''' positions are fixed by the '[' delimiters, so fields a model does not use are sent empty
    ''' rather than dropped, and every record of a model has the same layout. ARGOS records take
    ''' their action letter from Acao; all other models always send "A".
    ''' </summary>
    Private Function EnviaCartoes(ByVal cartoes() As sDadosUsuario, ByVal modeloEquipamento As TiposModelo) As stuRESPOSTA_OFFLINE

        Dim estruturaC5000 As stuEQUIPAMENTO
        Dim DadosLeitura As New sDadosLeitura

        Dim sb_dados As New StringBuilder
        Dim retorno As New stuRESPOSTA_OFFLINE

        Dim ehArgos As Boolean = modeloEquipamento = TiposModelo.ARGOS

        With sb_dados

            .Length = 0
            .Append(cartoes.Length)
            .Append("+")

            For indice As Int32 = 0 To cartoes.Length - 1

                ' A ']' goes before every record except the first, so the payload has no trailing
                ' separator.
                If indice <> 0 Then .Append("]")

                ' For ARGOS, an Acao other than these three appends nothing here, not even the
                ' first '['.
                If ehArgos Then

                    If cartoes(indice).Acao = TiposAcaoUsuario.Inclusao Then
                        .Append("I[")
                    ElseIf cartoes(indice).Acao = TiposAcaoUsuario.Alteracao Then
                        .Append("A[")
                    ElseIf cartoes(indice).Acao = TiposAcaoUsuario.Exclusao Then
                        .Append("E[")
                    End If

                Else

                    .Append("A[")

                End If

                ' ARGOS leaves the card index empty, so its record begins like "I[[123".
                If Not ehArgos Then .Append(cartoes(indice).Cartao.Indice)
                .Append("[")
                .Append(cartoes(indice).Cartao.NumeroCartao)
                .Append("[")
                ' Dates are sent only when later than DateTime.MinValue; unset dates give an empty
                ' field. The value goes through DateTime's default ToString, so its text follows
                ' the current culture.
                If Not ehArgos AndAlso cartoes(indice).Cartao.ValidadeInicio > DateTime.MinValue Then .Append(cartoes(indice).Cartao.ValidadeInicio)
                .Append("[")
                If Not ehArgos AndAlso cartoes(indice).Cartao.ValidadeFim > DateTime.MinValue Then .Append(cartoes(indice).Cartao.ValidadeFim)
                .Append("[")

                ' Ativo is sent as "1" on PRIMMESF and "4" on other models. A state not listed
                ' leaves the field empty.
                Select Case cartoes(indice).Cartao.Estado
                    Case TipoEstadoCartao.Ativo
                        .Append(If(modeloEquipamento = TiposModelo.PRIMMESF, "1", "4"))
                    Case TipoEstadoCartao.Bloqueado
                        .Append("0")
                    Case TipoEstadoCartao.Livre
                        .Append("2")
                End Select

                .Append("[")

                ' Card types map to two-digit codes "01" through "07". An unlisted type leaves the
                ' field empty.
                Select Case cartoes(indice).Cartao.Tipo
                    Case TipoCartao.Empregado
                        .Append("01")
                    Case TipoCartao.CrachMestre
                        .Append("02")
                    Case TipoCartao.Administrador
                        .Append("03")
                    Case TipoCartao.SuperMaster
                        .Append("04")
                    Case TipoCartao.Visitante
                        .Append("05")
                    Case TipoCartao.Moderador
                        .Append("06")
                    Case TipoCartao.BloqueioTotal
                        .Append("07")
                End Select

                .Append("[")
                .Append(If(cartoes(indice).Cartao.VerificaDigital, "1", "0"))
                .Append("[")
                If Not ehArgos Then .Append(cartoes(indice).Cartao.Senha)
                .Append("[")
                If Not ehArgos Then .Append(cartoes(indice).Cartao.SenhaPanico)
                .Append("[")

                ' Enabled relays are concatenated as digits, so Rele1 and Rele3 give "13". No
                ' enabled relay gives an empty field.
                If Not ehArgos Then
                    If cartoes(indice).Cartao.Rele1 Then .Append("1")
                    If cartoes(indice).Cartao.Rele2 Then .Append("2")
                    If cartoes(indice).Cartao.Rele3 Then .Append("3")
                End If

                .Append("[")
                If Not ehArgos Then .Append(cartoes(indice).Cartao.SequenciaDeAcesso)
                .Append("[")

                If Not ehArgos Then
                    Select Case cartoes(indice).Cartao.Posicao
                        Case PosicaoCartao.Fora
                            .Append("0")
                        Case PosicaoCartao.Dentro
                            .Append("1")
                        Case PosicaoCartao.MantemUltimoEstado
                            .Append("2")
                    End Select
                End If

                .Append("[")
                If Not ehArgos Then .Append(cartoes(indice).Cartao.QuantidadesDeHorariosExistentesNoCartao)
                .Append("[")
                If Not ehArgos Then .Append(cartoes(indice).Cartao.ReferenciasDeHorarios)
                .Append("[")

                ' Non-ARGOS records end with "0", an empty field and the SenhaSegura flag. ARGOS
                ' records end at the '[' after ReferenciasDeHorarios, which leaves an empty last
                ' field.
                If Not ehArgos Then

                    .Append("0")
                    .Append("[")
                    .Append("[")
                    .Append(If(cartoes(indice).Cartao.SenhaSegura, "1", "0"))

                End If

                ' Only PRIMMESF gets an extra trailing field holding the name after
                ' modPUBLICO.Tira_Acentos.
                If modeloEquipamento = TiposModelo.PRIMMESF Then

                    .Append("[")
                    .Append(modPUBLICO.Tira_Acentos(cartoes(indice).Nome))

                End If

            Next

        End With

        retorno = EnviaComandoPadrao(estruturaC5000,
                                     sb_dados.ToString,
                                     PC_CMD_ENVIAR_CARTAO,
                                     DadosLeitura,
                                     False,
                                     PC_ERRO_VAZIO)

        Return retorno

    End Function
    ''' <summary>
    ''' Serializes schedules for PC_CMD_ENVIAR_HORARIO as "count+" followed by records of the form
    ''' "action[Indice[Titulo[QtdePeriodos[period list". QtdePeriodos is sent as stored and is not
    ''' checked against Periodos.Count. An Acao outside the four cases appends no prefix.
    ''' </summary>
    Private Function EnviaHorarios(ByVal horarios As List(Of sDadosHorario)) As stuRESPOSTA_OFFLINE

        Dim estruturaC5000 As stuEQUIPAMENTO
        Dim DadosLeitura As New sDadosLeitura

        Dim sb_dados As New StringBuilder
        Dim retorno As New stuRESPOSTA_OFFLINE

        With sb_dados

            .Length = 0
            .Append(horarios.Count)
            .Append("+")

            For indice As Int32 = 0 To horarios.Count - 1

                If indice <> 0 Then .Append("]")

                Select Case horarios(indice).Acao

                    Case HenryPrimmeAcesso.TipoAcao.Inclusao
                        .Append("I[")

                    Case HenryPrimmeAcesso.TipoAcao.Alteracao
                        .Append("A[")

                    Case HenryPrimmeAcesso.TipoAcao.Exclusao
                        .Append("E[")

                    Case HenryPrimmeAcesso.TipoAcao.LimparLista
                        .Append("L[")

                End Select

                .Append(horarios(indice).Indice)
                .Append("[")
                .Append(horarios(indice).Titulo)
                .Append("[")
                .Append(horarios(indice).QtdePeriodos)
                .Append("[")

                ' Period indices are joined with '}', so periods 3 and 7 give "3}7".
                For Each periodo As sDadosPeriodo In horarios(indice).Periodos
                    .Append(periodo.Indice)
                    .Append("}") 'Delimitador
                Next

                ' Removes only the trailing '}'. For a schedule with no periods the last character
                ' is '[', so nothing is removed and the period field stays empty.
                If .ToString(.Length - 1, 1) = "}" Then .Remove(.Length - 1, 1)

            Next

        End With

        retorno = EnviaComandoPadrao(estruturaC5000,
                                     sb_dados.ToString,
                                     PC_CMD_ENVIAR_HORARIO,
                                     DadosLeitura,
                                     False,
                                     PC_ERRO_VAZIO)

        Return retorno

    End Function
    ''' <summary>
    ''' Sends the periods of all the given schedules as one flat PC_CMD_ENVIAR_PERIODO list. The
    ''' header count is the sum of Periodos.Count, which matches the number of records written. A
    ''' period listed in two schedules is written twice.
    ''' </summary>
    Private Function EnviaPeriodos(ByVal horarios As List(Of sDadosHorario)) As stuRESPOSTA_OFFLINE

        Dim estruturaC5000 As stuEQUIPAMENTO
        Dim DadosLeitura As New sDadosLeitura

        Dim sb_dados As New StringBuilder
        Dim retorno As New stuRESPOSTA_OFFLINE

        Dim quantidadePeriodos As Int32

        For Each horario As sDadosHorario In horarios
            quantidadePeriodos += horario.Periodos.Count
        Next

        ' estadoIncial is true only until the first period is written, which suppresses the ']'
        ' before it. It runs across schedule boundaries, so the separator pattern ignores which
        ' schedule a period came from.
        Dim estadoIncial As Boolean = True

        With sb_dados

            .Length = 0
            .Append(quantidadePeriodos)
            .Append("+")

            For Each horarioAtual As sDadosHorario In horarios

                For Each periodo As sDadosPeriodo In horarioAtual.Periodos

                    If Not estadoIncial Then
                        .Append("]")
                    End If

                    If estadoIncial Then
                        estadoIncial = Not estadoIncial
                    End If

                    If periodo.Acao = TipoAcao.Inclusao Then
                        .Append("I[")
                    ElseIf periodo.Acao = TipoAcao.Alteracao Then
                        .Append("A[")
                    ElseIf periodo.Acao = TipoAcao.Exclusao Then
                        .Append("E[")
                    ElseIf periodo.Acao = TipoAcao.LimparLista Then
                        .Append("L[")
                    End If

                    .Append(periodo.Indice)
                    .Append("[")
                    ' Times are written in 24-hour HH:mm:ss form, for example 08:00:00 and
                    ' 18:30:00.
                    .Append(periodo.HoraInicial.ToString("HH:mm:ss"))
                    .Append("[")
                    .Append(periodo.HoraFinal.ToString("HH:mm:ss"))
                    .Append("[")

                    ' Days are concatenated digits: Sunday 1 through Saturday 7, holiday 8. Monday
                    ' to Friday gives "23456". This is the last field, so no '[' follows it.
                    If periodo.Dias.Domingo Then .Append("1")
                    If periodo.Dias.Segunda Then .Append("2")
                    If periodo.Dias.Terca Then .Append("3")
                    If periodo.Dias.Quarta Then .Append("4")
                    If periodo.Dias.Quinta Then .Append("5")
                    If periodo.Dias.Sexta Then .Append("6")
                    If periodo.Dias.Sabado Then .Append("7")
                    If periodo.Dias.Feriado Then .Append("8")

                Next

            Next

        End With

        retorno = EnviaComandoPadrao(estruturaC5000,
                                     sb_dados.ToString,
                                     PC_CMD_ENVIAR_PERIODO,
                                     DadosLeitura,
                                     False,
                                     PC_ERRO_VAZIO)

        Return retorno

    End Function
    ''' <summary>
    ''' Loads every person with an n_identificador, applies the optional filters, and maps each
    ''' person to an sDadosUsuario card for equipment EquipamentoID. Card state comes from the
    ''' person's estado and schedule. Results follow the numeric order of the identifier.
    ''' </summary>
    Private Function RetornaListaDePessoas(ByVal EquipamentoID As Int32,
                                           ByVal SomenteSemDigital As Boolean,
                                           ByVal IgnorarBloqueados As Boolean,
                                           ByVal Horarios As List(Of sDadosHorario),
                                           ByVal EhArgos As Boolean,
                                           ByVal SomenteMasters As Boolean,
                                           Optional ByVal NumeroIdentificador As String = "") As List(Of sDadosUsuario)

        Dim nIgnorados As Int32

        Dim consultas As New Consultas(_sessao)

        ' The equipment's level table is loaded once for all people. Its DefaultView filter is
        ' reset for each person that needs it below.
        Dim tabelaNiveis As DataTable =
            consultas.RetornaTabela("select nivel_id, horario_id from niveis_itens where equipamento_id = " & EquipamentoID.ToString, 0, False)

        Dim sb_dados As New StringBuilder
        Dim listaRetorno As New List(Of sDadosUsuario)

        sb_dados.Append("SELECT n_identificador, nome, sem_digital, horario_id, estado, classificacao_id, ")
        sb_dados.Append("master, id FROM pessoas ")
        sb_dados.Append("WHERE n_identificador IS NOT NULL")

        If SomenteSemDigital Then
            sb_dados.Append(" AND sem_digital = ")
            sb_dados.Append(consultas.BooleanSQL(True))
        End If

        ' ARGOS always excludes blocked people in the SQL, even when IgnorarBloqueados is False.
        If EhArgos Or IgnorarBloqueados Then
            sb_dados.Append(" AND estado <> ")
            sb_dados.Append(TipoEstadoPessoa.Bloqueado)
        End If

        If SomenteMasters Then
            sb_dados.Append(" AND master = ")
            sb_dados.Append(consultas.BooleanSQL(True))
        End If

        If Not String.IsNullOrEmpty(NumeroIdentificador) Then
            sb_dados.Append(" AND n_identificador = '")
            ' Single quotes are doubled so the identifier stays a single SQL string literal.
            sb_dados.Append(NumeroIdentificador.Replace("'", "''"))
            sb_dados.Append("'")
        End If

        ' Casting to bigint sorts "9" before "10". A non-numeric identifier among the selected
        ' rows makes the cast fail.
        sb_dados.Append(" ORDER BY cast(n_identificador as bigint)")

        Dim tabelaPessoas As DataTable = consultas.RetornaTabela(sb_dados.ToString, 0, False)

        For Each linha As DataRow In tabelaPessoas.Rows

            Dim sDadosUsuario As New sDadosUsuario

            sDadosUsuario.Cartao.ValidadeInicio = Nothing
            sDadosUsuario.Cartao.ValidadeFim = Nothing

            Select Case CType(linha("estado"), Byte)

                Case TipoEstadoPessoa.Ativo

                    sDadosUsuario.Cartao.Estado = TipoEstadoCartao.Ativo

                    ' Schedule 1 marks an always-released person. The effective rule then comes
                    ' from the level RetornaNivelIDPorPessoaEquipamento returns for this person
                    ' and equipment.
                    If CType(linha("horario_id"), Integer) = 1 Then 'Sempre Liberado

                        'Verifica a configuração de primme acesso
                        tabelaNiveis.DefaultView.RowFilter =
                            "nivel_id = " & RetornaNivelIDPorPessoaEquipamento(
                                CType(linha("id"), Int32),
                                EquipamentoID,
                                _sessao
                            )

                        If tabelaNiveis.DefaultView.Count = 0 Then 'Caso não existir o nível, considera como "Não autorizado"
                            sDadosUsuario.Cartao.Estado = TipoEstadoCartao.Bloqueado
                        Else
                            ' If the level's schedule is 1, the card becomes Livre. Otherwise it
                            ' stays Ativo and references the Indice of the Horarios item with that
                            ' ID_Interno. If no item matches, ReferenciasDeHorarios stays unset.
                            If CType(tabelaNiveis.DefaultView(0)("horario_id"), Integer) = 1 Then
                                sDadosUsuario.Cartao.Estado = TipoEstadoCartao.Livre
                            Else
                                For Each horario As sDadosHorario In Horarios
                                    If CType(tabelaNiveis.DefaultView(0)("horario_id"), Integer) = horario.ID_Interno Then

                                        sDadosUsuario.Cartao.ReferenciasDeHorarios = horario.Indice.ToString

                                        Exit For
                                    End If
                                Next
                            End If
                        End If

                    Else

                        ' For other schedules the person's own horario_id is matched against
                        ' ID_Interno, under the same unset-on-no-match rule.
                        For Each horario As sDadosHorario In Horarios
                            If CType(linha("horario_id"), Integer) = horario.ID_Interno Then

                                sDadosUsuario.Cartao.ReferenciasDeHorarios = horario.Indice.ToString

                                Exit For
                            End If
                        Next

                    End If

                Case TipoEstadoPessoa.Livre
                    sDadosUsuario.Cartao.Estado = TipoEstadoCartao.Livre

                Case Else
                    sDadosUsuario.Cartao.Estado = TipoEstadoCartao.Bloqueado

            End Select

            ' The value is the negation of sem_digital, so it is true when the person does use a
            ' fingerprint. It drives VerificaDigital below.
            Dim clientSemDigital As Boolean = Not CType(linha("sem_digital"), Boolean)
            Dim clientMaster As Boolean = CType(linha("master"), Boolean)
            Dim clientCrachaPorVisitante As Boolean = CType(linha("classificacao_id"), Integer) = 1
            ' Only cards that ended up Bloqueado are dropped, and only when IgnorarBloqueados is
            ' set. This includes active people with no level on this equipment, whom the SQL
            ' filter let through.
            Dim clientBloqueado As Boolean = IgnorarBloqueados And sDadosUsuario.Cartao.Estado = TipoEstadoCartao.Bloqueado
            Dim clientBloqueadoTotal As Boolean

            If clientBloqueado Then
                clientBloqueadoTotal = True
            Else
                clientBloqueadoTotal = False
            End If

            If clientBloqueadoTotal Then
                nIgnorados += 1
            Else

                ' On ARGOS, active cards become Livre, so they also get
                ' QuantidadesDeHorariosExistentesNoCartao "0" below.
                If EhArgos And sDadosUsuario.Cartao.Estado = TipoEstadoCartao.Ativo Then
                    sDadosUsuario.Cartao.Estado = TipoEstadoCartao.Livre
                End If

                sDadosUsuario.Indice = RemoveCaracteresReservados(linha("n_identificador").ToString)
                sDadosUsuario.Cartao.Indice = RemoveCaracteresReservados(linha("n_identificador").ToString)
                sDadosUsuario.Cartao.QuantidadesDeHorariosExistentesNoCartao = "0"

                ' The value is "1" only for cards still Ativo, which carry a schedule reference;
                ' Livre and Bloqueado cards send "0".
                If sDadosUsuario.Cartao.Estado = TipoEstadoCartao.Ativo Then
                    sDadosUsuario.Cartao.QuantidadesDeHorariosExistentesNoCartao = "1"
                End If

                ' Master takes precedence over visitor (classificacao_id 1). Everyone else is
                ' Empregado.
                If clientMaster Then
                    sDadosUsuario.Cartao.Tipo = TipoCartao.CrachMestre
                Else
                    If clientCrachaPorVisitante Then
                        sDadosUsuario.Cartao.Tipo = TipoCartao.Visitante
                    Else
                        sDadosUsuario.Cartao.Tipo = TipoCartao.Empregado
                    End If
                End If

                ' VerificaDigital is set only when the value is True; otherwise the card keeps its
                ' default.
                If clientSemDigital Then sDadosUsuario.Cartao.VerificaDigital = clientSemDigital

                sDadosUsuario.Nome = linha("nome").ToString

                ' The name is cut to 52 characters before RemoveCaracteresReservados runs, so the
                ' final name can be shorter than 52.
                If linha("nome").ToString.Length > 52 Then
                    sDadosUsuario.Nome = sDadosUsuario.Nome.Substring(0, 52)
                End If

                sDadosUsuario.Nome = RemoveCaracteresReservados(sDadosUsuario.Nome)
                sDadosUsuario.QuantReferencias = 1
                ' The card number and Referencias both equal the cleaned identifier, and
                ' QuantReferencias is fixed at 1.
                sDadosUsuario.Cartao.NumeroCartao = RemoveCaracteresReservados(linha("n_identificador").ToString)
                sDadosUsuario.Referencias = sDadosUsuario.Cartao.NumeroCartao

                listaRetorno.Add(sDadosUsuario)
            End If
        Next

        Return listaRetorno
    End Function

#End Region

End Class
