' Reads a bank return file using a named layout of fixed-width field positions. It turns each
' detail line into a row of a DataTable whose data columns are all strings, then settles the
' matching receivable accounts from that table. ProcessarArquivo must run first: it loads the
' layout, builds the table and fills it through ProcessarLinha, which reads fields from the shared
' current line via RetornaInformacaoCampo. ImportarRetornos then walks the valid rows, records a
' payment and settles each open account, and writes a history record. Both loops poll the shared
' cancel flag that Cancelar sets.
Imports System.IO
Imports Galnelia.DBA
Imports System.Globalization
Imports Galnelia.Comum.BoletosRetornosLayouts
Imports Galnelia.Comum.ContasReceberPagamento

Public Class BoletosRetornos

    Private minhaSessao As Sessao
    ''' <summary>
    ''' Filled ByRef by BoletosRetornosLayouts.Localizar in ProcessarArquivo; every later field
    ''' position and size is read from it.
    ''' </summary>
    Private dadosLayout As stuBoletoRetornoLayout
    ''' <summary>
    ''' Line being parsed. RetornaInformacaoCampo reads only from here, so it must be assigned
    ''' before any field is extracted.
    ''' </summary>
    Private linhaCorrente As String
    Private caminhoArquivo As String
    ''' <summary>
    ''' Stays Nothing until ProcessarArquivo runs, which is how ImportarRetornos tells that no file
    ''' was processed.
    ''' </summary>
    Private tabelaDadosArquivo As DataTable
    Private cancelou As Boolean

    Sub New(ByVal DLLSessao As Sessao)
        minhaSessao = DLLSessao
    End Sub

    Public Function ProcessarArquivo(ByVal NomeLayout As String, ByVal CaminhoArquivo As String) As ResultadoProcessamentoArquivo
        Dim cBoletosRetornosLayout As New BoletosRetornosLayouts(minhaSessao)
        Dim numRet As String

        If Not File.Exists(CaminhoArquivo) Then Return ResultadoProcessamentoArquivo.ArquivoNaoEncontrado
        If Not cBoletosRetornosLayout.Localizar(NomeLayout, dadosLayout) Then Return ResultadoProcessamentoArquivo.LayoutNaoEncontrado

        ' Cleared at the start of each run, so a Cancelar call made before the run begins is
        ' discarded.
        cancelou = False
        Me.caminhoArquivo = CaminhoArquivo

        ' Replaces any earlier table, so calling this again drops the rows of the previous file.
        CriaTabelaDadosArquivo()

        Using MeuArquivo As New StreamReader(CaminhoArquivo, ENCODING_WINDOWS_1252)

            While Not MeuArquivo.EndOfStream

                ' Checked once per line, so a cancel stops before the next read and keeps the rows
                ' already added.
                If cancelou Then Exit While

                linhaCorrente = MeuArquivo.ReadLine

                ' A line too short to hold the identifier field yields Nothing. Any line whose
                ' identifier differs from the layout's detail identifier is skipped and adds no
                ' row.
                numRet = RetornaInformacaoCampo(dadosLayout.IdentificacaoDetalheInicio, dadosLayout.IdentificacaoDetalheTamanho)

                If numRet <> dadosLayout.IdentificacaoDetalhe Then Continue While

                ProcessarLinha()

            End While

        End Using

        ' A cancelled run still leaves its partial table in place for RetornaTabelaDadosArquivo.
        If (cancelou) Then
            Return ResultadoProcessamentoArquivo.Cancelado
        Else
            Return ResultadoProcessamentoArquivo.OK
        End If

    End Function

    Public Function RetornaTabelaDadosArquivo() As DataTable
        Return tabelaDadosArquivo
    End Function

    Public Function ImportarRetornos(ByVal ContaCorrenteId As Integer) As ResultadoImportacaoRetornos
        If tabelaDadosArquivo Is Nothing Then Return ResultadoImportacaoRetornos.ArquivoNaoProcessado

        Dim cContasReceber As New ContasReceber(minhaSessao)
        Dim cContasReceberPagamento As New ContasReceberPagamento(minhaSessao)
        Dim ContaReceberJaQuitada As Boolean
        Dim qtdeQuitados As Integer

        ContaReceberJaQuitada = False
        qtdeQuitados = 0
        ' Reuses the same flag as file processing, so a cancel left over from ProcessarArquivo
        ' does not stop the import.
        cancelou = False

        For Each Registro As DataRow In tabelaDadosArquivo.Rows

            If cancelou Then Exit For

            ' Invalid rows are never imported, but they still count toward quantidade_boletos in
            ' the history record.
            If Not CBool(Registro("linha_valida")) Then Continue For

            Dim numeroConta As Integer = CInt(Registro("numero_conta"))
            ' An already settled account is skipped and only flagged, and the remaining rows are
            ' still imported.
            If cContasReceber.ContaReceberQuitada(numeroConta) Then
                ContaReceberJaQuitada = True
                Continue For
            End If

            Dim sContaReceberPagamento As New stuCONTA_RECEBER_PAGAMENTO
            sContaReceberPagamento.ContaCorrenteID = ContaCorrenteId
            sContaReceberPagamento.ContaReceberID = numeroConta
            sContaReceberPagamento.PagtoData = CDate(Registro("data_pagamento"))
            sContaReceberPagamento.PagtoValor = CDbl(Registro("valor_pagamento"))
            sContaReceberPagamento.PagtoTipo = TipoPagto.Outro
            ' The account is settled and counted only when the payment insert reports OK. A failed
            ' insert leaves the account open and uncounted.
            If cContasReceberPagamento.IncluirContaReceberPagamento(sContaReceberPagamento) = ResultadoGravacaoContaReceberPagamento.OK Then
                cContasReceber.QuitarConta(numeroConta)
                qtdeQuitados += 1
            End If

        Next

        ' The history record is written even after a cancel, with the count reached so far.
        SalvarHistorico(qtdeQuitados)

        ' Cancellation takes precedence over the already-settled warning when both occur.
        If cancelou Then
            Return ResultadoImportacaoRetornos.Cancelado
        Else
            If ContaReceberJaQuitada Then
                Return ResultadoImportacaoRetornos.ExistemContasJaQuitadas
            Else
                Return ResultadoImportacaoRetornos.OK
            End If
        End If

    End Function

    ''' <summary>
    ''' Seta a variável de controle de cancelar para true, assim, atingido o próximo teste da variável, o processamento será interrompido
    ''' </summary>
    Public Sub Cancelar()
        cancelou = True
    End Sub

    ''' <summary>
    ''' Insere um registro no histórico de Retornos de Boletos (tabela boletos_retornos_historico).
    ''' </summary>
    ''' <param name="dataHora">Data e Hora de processamento do Retorno.</param>
    ''' <param name="usuarioId">Id do Usuário que importou o arquivo de Retorno.</param>
    ''' <param name="quantidadeBoletos">Quantidade de Boletos presentes no Arquivo de Retorno.</param>
    ''' <param name="quantidadeQuitacoes">Quantidade de Contas a Receber quitadas pelo Arquivo de Retorno.</param>
    ''' <param name="localArquivo">Caminho do Arquivo de Retorno</param>
    Public Sub SalvarHistorico(ByVal dataHora As Date, ByVal usuarioId As Integer, ByVal quantidadeBoletos As Integer, ByVal quantidadeQuitacoes As Integer, ByVal localArquivo As String)
        ' Unlike the private overload, every value here comes from the caller. Atualiza performs
        ' the insert built by the preceding calls.
        Dim cDataBase As IDBConnection = Cria_Database(minhaSessao)
        cDataBase.Inicia_Insert("boletos_retornos_historico")
        cDataBase.Insere_Campo("data_hora", dataHora, TiposCampos.Data_Hora)
        cDataBase.Insere_Campo("usuario_id", usuarioId, TiposCampos.Inteiro)
        cDataBase.Insere_Campo("quantidade_boletos", quantidadeBoletos, TiposCampos.Inteiro)
        cDataBase.Insere_Campo("quantidade_quitacoes", quantidadeQuitacoes, TiposCampos.Inteiro)
        cDataBase.Insere_Campo("local_arquivo", localArquivo, TiposCampos.Texto)
        cDataBase.Atualiza()
    End Sub

#Region "Rotinas Particulares"

    Private Sub CriaTabelaDadosArquivo()

        tabelaDadosArquivo = New DataTable

        tabelaDadosArquivo.Columns.Add("numero_conta", GetType(String))
        tabelaDadosArquivo.Columns.Add("data_pagamento", GetType(String))
        tabelaDadosArquivo.Columns.Add("valor_pagamento", GetType(String))
        tabelaDadosArquivo.Columns.Add("nome_pessoa", GetType(String))
        tabelaDadosArquivo.Columns.Add("data_vencimento", GetType(String))
        tabelaDadosArquivo.Columns.Add("valor", GetType(String))
        tabelaDadosArquivo.Columns.Add("linha_valida", GetType(Boolean))

    End Sub

    Private Sub ProcessarLinha()

        ' The seven slots map by position to the seven columns created in CriaTabelaDadosArquivo,
        ' so their index order must match the column order.
        Dim Registro(6) As Object

        Dim sInformacao As String
        Dim sInformacaoDecimal As String
        Dim iDecimal As Integer
        Dim iInteiro As Integer
        Dim dData As Date
        Dim linhaValida As Boolean

        linhaValida = True
        Array.Clear(Registro, 0, Registro.Length)

        sInformacao = RetornaInformacaoCampo(dadosLayout.ContaReceberNumeroInicio, dadosLayout.ContaReceberNumeroTamanho)
        Registro(0) = sInformacao
        ' On failure slot 0 keeps the raw text for display. On success it holds the parsed number,
        ' so " 0042" becomes "42".
        If String.IsNullOrEmpty(sInformacao) OrElse Not Integer.TryParse(sInformacao.Trim, iInteiro) Then
            linhaValida = False
        Else

            Dim cONTA_RECEBER As ContasReceber.stuCONTA_RECEBER
            Dim cCONTAS_RECEBER As ContasReceber

            Registro(0) = iInteiro.ToString

            cCONTAS_RECEBER = New ContasReceber(minhaSessao)
            cONTA_RECEBER = New ContasReceber.stuCONTA_RECEBER

            ' If no account is found, the row is invalid, and the name, due date and value slots
            ' stay empty.
            If cCONTAS_RECEBER.LocalizarContaReceber(iInteiro, cONTA_RECEBER) Then

                Dim cConsultas As New Consultas(minhaSessao)
                Dim tabelaNome As DataTable = cConsultas.RetornaTabela("select nome from pessoas where id = " & cONTA_RECEBER.PessoaID, 0, False)
                Using tabelaNome
                    ' A missing person row leaves the name empty but does not make the line
                    ' invalid.
                    If tabelaNome.Rows.Count > 0 Then
                        Registro(3) = tabelaNome.Rows(0)("nome").ToString
                    End If
                End Using

                Registro(4) = cONTA_RECEBER.Vencimento.ToString("dd/MM/yyyy")
                Registro(5) = AcertaSeparador(cONTA_RECEBER.Valor)

            Else
                linhaValida = False
            End If

        End If

        sInformacao = RetornaInformacaoCampo(dadosLayout.ContaReceberDataInicio, dadosLayout.ContaReceberDataTamanho)
        Registro(1) = sInformacao

        ' Slot 1 keeps the raw text unless parsing succeeds, in which case it is normalized to
        ' dd/MM/yyyy.
        If Not String.IsNullOrEmpty(sInformacao) Then
            sInformacao = sInformacao.Trim
            Dim dataFormato As String = ""
            If Not String.IsNullOrEmpty(dadosLayout.ContaReceberDataFormato) Then
                ' Maps the layout's notation to .NET tokens. For example, "ddmmaaaa" uppercases to
                ' "DDMMAAAA", A becomes y and D becomes d, giving "ddMMyyyy". Uppercasing turns
                ' any m into the month token.
                dataFormato = dadosLayout.ContaReceberDataFormato.ToUpper
                dataFormato = dataFormato.Replace("A", "y")
                dataFormato = dataFormato.Replace("Y", "y")
                dataFormato = dataFormato.Replace("D", "d")
            Else
                dataFormato = "dd/MM/yyyy"
            End If

            ' Passing Nothing as the provider makes the parse use the current culture.
            Dim resultado As Boolean = Date.TryParseExact(sInformacao, dataFormato, Nothing, DateTimeStyles.None, dData)
            If Not resultado Then
                linhaValida = False
            Else
                Registro(1) = dData.ToString("dd/MM/yyyy")
            End If

        Else
            linhaValida = False
        End If

        sInformacao = RetornaInformacaoCampo(dadosLayout.ContaReceberValorInteiroInicio, dadosLayout.ContaReceberValorInteiroTamanho)
        sInformacaoDecimal = RetornaInformacaoCampo(dadosLayout.ContaReceberValorDecimalInicio, dadosLayout.ContaReceberValorDecimalTamanho)
        Registro(2) = sInformacao & "," & sInformacaoDecimal
        ' Both parts must parse as non-negative integers. Integer field "00150" with decimal field
        ' "07" gives 150 + 7/100 = 150.07. On failure slot 2 shows the raw parts joined by a
        ' comma.
        If String.IsNullOrEmpty(sInformacao) OrElse String.IsNullOrEmpty(sInformacaoDecimal) OrElse Not Integer.TryParse(sInformacao.Trim, iInteiro) OrElse Not Integer.TryParse(sInformacaoDecimal.Trim, iDecimal) OrElse iInteiro < 0 OrElse iDecimal < 0 Then
            linhaValida = False
        Else
            Registro(2) = AcertaSeparador(iInteiro + iDecimal / 100)
        End If

        Registro(6) = linhaValida

        ' Every detail line adds exactly one row, valid or not, so the table mirrors the detail
        ' lines in file order.
        tabelaDadosArquivo.Rows.Add(Registro)

    End Sub

    Private Function RetornaInformacaoCampo(ByVal inicio As Integer, ByVal tamanho As Integer) As String
        ' Positions are 1-based. With inicio 5 and tamanho 3, characters 5 to 7 are read as
        ' Substring(4, 3), which needs a length of at least 7; shorter lines return Nothing.
        If linhaCorrente.Length < inicio + tamanho - 1 Then Return Nothing
        Return linhaCorrente.Substring(inicio - 1, tamanho)
    End Function

    ''' <summary>
    ''' Método que insere um registro de importação no histórico de retornos de boletos (tabela boletos_retornos_historico)
    ''' </summary>
    ''' <param name="quantidadeQuitacoes">Quantidade de quitações feitas na importação.</param>
    ''' <remarks>Método Obsoleto. Usar o SalvarHistorico() com parâmetros.</remarks>
    Private Sub SalvarHistorico(ByVal quantidadeQuitacoes As Integer)
        ' Stamps the current time and the session user. The boleto count is every table row,
        ' including invalid ones.
        Dim cDataBase As IDBConnection = Cria_Database(minhaSessao)
        cDataBase.Inicia_Insert("boletos_retornos_historico")
        cDataBase.Insere_Campo("data_hora", Now, TiposCampos.Data_Hora)
        cDataBase.Insere_Campo("usuario_id", minhaSessao.DadosUsuario.ID, TiposCampos.Inteiro)
        cDataBase.Insere_Campo("quantidade_boletos", CInt(tabelaDadosArquivo.Rows.Count), TiposCampos.Inteiro)
        cDataBase.Insere_Campo("quantidade_quitacoes", quantidadeQuitacoes, TiposCampos.Inteiro)
        cDataBase.Insere_Campo("local_arquivo", caminhoArquivo, TiposCampos.Texto)
        cDataBase.Atualiza()
    End Sub

#End Region

#Region "[ Enumerações ]"

    ''' <summary>
    ''' Returned by ImportarRetornos. ArquivoNaoProcessado means ProcessarArquivo has not filled the
    ''' table.
    ''' </summary>
    Public Enum ResultadoImportacaoRetornos As Integer
        OK
        ArquivoNaoProcessado
        ExistemContasJaQuitadas
        Cancelado
    End Enum

    ''' <summary>
    ''' Returned by ProcessarArquivo. The file's existence is checked before the layout lookup, so a
    ''' missing file is reported first.
    ''' </summary>
    Public Enum ResultadoProcessamentoArquivo As Integer
        OK
        LayoutNaoEncontrado
        ArquivoNaoEncontrado
        Cancelado
    End Enum

#End Region

End Class
