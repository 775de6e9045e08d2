' Keeps boleto layouts in the boletos_layouts table, where a layout is every row sharing one nome
' and each row places one field kind (comando) in a section, with its valor, ordem and upper-case
' flag. Each database method creates its own connection from the session in minhaSESSAO. It drives
' that connection in the order Inicia_Insert, Inicia_Update or Inicia_Delete, then Insere_Campo
' and Insere_Where, then Atualiza, whose row count is what turns a missing id into
' RegistroNaoEncontrado. IncluirLayout and AlterarLayout validate through ChecaDados, which trims
' the caller's data before judging it, and they and both ExcluirLayout overloads write a GeraLog
' entry on success. CampoEnumToString and RetornaCampoPorNome map field kinds to and from labels
' passed through TraduzPalavra, which ImportarArquivoLayout depends on to read layout files, while
' ExemploLayout renders one section into matching lists of preview text and colors.
Imports System.Drawing
Imports Galnelia.DBA

''' <summary>
''' Holds no state beyond the session, so each method works on the database on its own and one
''' instance can serve any number of layouts.
''' </summary>
Public Class BoletosLayouts
    ''' <summary>
    ''' Session used throughout: it supplies the connection through Cria_Database, the user ID that
    ''' ChecaDados and both ExcluirLayout overloads require to be nonzero, TraduzPalavra for labels
    ''' and messages, and the target for GeraLog and GravaErro.
    ''' </summary>
    Private minhaSESSAO As Sessao

    ''' <summary>
    ''' Stores the session as given; nothing is opened here, since each method creates its own
    ''' connection when it is called.
    ''' </summary>
    Public Sub New(ByVal DLLSessao As Sessao)
        minhaSESSAO = DLLSessao
    End Sub

#Region "Enums"

    ''' <summary>
    ''' Section of a layout row, stored as a byte in the secao column and written as the leading
    ''' digit of each field line in an imported layout file; ExemploLayout previews one section at a
    ''' time.
    ''' </summary>
    Public Enum TSecaoLayout As Byte
        Cabecalho = 0
        Detalhe = 1
        Rodape = 2
    End Enum

    ''' <summary>
    ''' Result of IncluirLayout and AlterarLayout. The validation values come from ChecaDados in the
    ''' order its checks run; OrdemJaExiste is returned only by IncluirLayout and
    ''' RegistroNaoEncontrado only by AlterarLayout.
    ''' </summary>
    Public Enum ResultadoGravacaoLayout
        Ok
        NomeVazio
        NomeCaracteresInvalidos
        ValorVazio
        ValorCaracteresInvalidos
        OrdemJaExiste
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum

    ''' <summary>
    ''' Result of the two ExcluirLayout overloads; RegistrosEmContasCorrentes is returned only by
    ''' the overload that deletes a whole layout by name.
    ''' </summary>
    Public Enum ResultadoExclusaoLayout
        Ok
        RegistrosEmContasCorrentes
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum

    ''' <summary>
    ''' Kind of data a field carries, as classified by RetornaTipoCampo.
    ''' </summary>
    Public Enum TDadosCampo As Byte
        Texto = 0
        Numero = 1
        Data = 2
    End Enum

    ''' <summary>
    ''' Field kinds a layout row can place. Each member's integer value is what is stored in the
    ''' comando column and read back by LoadData and ExemploLayout, so inserting or reordering
    ''' members would change the meaning of rows already saved. Every member has a label in
    ''' CampoEnumToString, a data kind in RetornaTipoCampo, a preview in ExemploLayout and a match
    ''' in RetornaCampoPorNome, so a new member needs a case in all four.
    ''' </summary>
    Public Enum TCampoLayout
        GeralContador = 0
        GeralEspacos
        GeralTextoFixo
        ContaCorrenteAgencia
        ContaCorrenteAgenciaDigito
        ContaCorrenteNumeroConta
        ContaCorrenteNumeroContaDigito
        EmpresaNomeEmpresaPrincipal
        BancoNumeroBanco
        BancoNomeBanco
        GeralDataHora
        ContaCorrenteCodigoCedente
        ContaCorrenteCodigoCedenteDigito
        ContaCorrenteNumeroConvenio
        ContaReceberNumero
        ContaCorrenteVariacaoCarteira
        ContaCorrenteCarteira
        ContaReceberVencimentoTitulo
        ContaReceberValorInteiro
        ContaReceberValorDecimal
        PessoaCPF
        PessoaNome
        PessoaEndereco
        PessoaBairro
        PessoaCEP
        PessoaCidade
        PessoaUF
        ContaCorrenteInstrucoesBoleto
        GeralQuebraLinha
        PessoaNomeBanco
        PessoaNumeroBanco
        PessoaAgencia
        PessoaAgenciaDigito
        PessoaNumeroConta
        PessoaNumeroContaDigito
    End Enum

#End Region

    ''' <summary>
    ''' One row of boletos_layouts: Nome groups the rows of one layout, Campo maps to the comando
    ''' column, and Ordem sorts the rows within a layout. IncluirLayout, AlterarLayout and LoadData
    ''' are where members map to columns, so a new member has to be handled in all three.
    ''' </summary>
    Public Structure stuLAYOUT
        Public Nome As String
        Public Campo As TCampoLayout
        ''' <summary>
        ''' Its meaning depends on Campo: ExemploLayout uses it as fixed text, as a sample whose
        ''' length sets the preview width, or as a number giving that width. ChecaDados rejects it
        ''' when empty, whatever the field kind.
        ''' </summary>
        Public Valor As String
        Public Ordem As Integer
        Public Secao As TSecaoLayout
        ''' <summary>
        ''' Stored on each row, but AlteraTextosMaiusculo and ImportarArquivoLayout set it on all
        ''' rows of a layout at once.
        ''' </summary>
        Public TextosEmMaiusculo As Boolean
    End Structure

    ''' <summary>
    ''' Adds one field row to a layout. The steps run as ChecaDados, then a lookup for an existing
    ''' row with the same nome and ordem, then the insert; any failure returns before the insert, so
    ''' nothing is written or logged.
    ''' </summary>
    Public Function IncluirLayout(ByVal Dados As stuLAYOUT) As ResultadoGravacaoLayout
        Dim BANCO_DADOS As IDBConnection = modPUBLICO.Cria_Database(minhaSESSAO)
        ' ChecaDados takes Dados ByRef, so the Nome and Valor written below are the trimmed ones,
        ' for example "  Padrao  " is stored as "Padrao"; since Dados is itself a ByVal copy, the
        ' caller's struct keeps its spaces.
        Dim ResultadoChecagem As ResultadoGravacaoLayout = ChecaDados(Dados, BANCO_DADOS)

        If ResultadoChecagem = ResultadoGravacaoLayout.Ok Then
            ' Ordem must be unique within a layout: with rows at ordem 1 and 2 under the same
            ' name, a new row at ordem 2 returns OrdemJaExiste, while NovaOrdem would propose 3.
            If BANCO_DADOS.TemRegistros("select id from boletos_layouts where nome = '" & Dados.Nome & "' and ordem = " & Dados.Ordem.ToString, 0) Then
                Return ResultadoGravacaoLayout.OrdemJaExiste
            Else
                BANCO_DADOS.Inicia_Insert("boletos_layouts")
                BANCO_DADOS.Insere_Campo("nome", Dados.Nome, TiposCampos.Texto)
                BANCO_DADOS.Insere_Campo("comando", CInt(Dados.Campo), TiposCampos.Inteiro)
                BANCO_DADOS.Insere_Campo("valor", Dados.Valor, TiposCampos.Texto)
                BANCO_DADOS.Insere_Campo("ordem", Dados.Ordem, TiposCampos.Inteiro)
                BANCO_DADOS.Insere_Campo("secao", CByte(Dados.Secao), TiposCampos.Inteiro)
                BANCO_DADOS.Insere_Campo("textos_maiusculo", Dados.TextosEmMaiusculo, TiposCampos.Logico)
                BANCO_DADOS.Atualiza()

                ' The logged ID is read back with RetornaUltimoID, so this has to follow Atualiza.
                GeraLog(minhaSESSAO, 159, "ID: " & BANCO_DADOS.RetornaUltimoID("boletos_layouts", "").ToString)
            End If
        End If

        ' Holds Ok after a successful insert, or the first failure found by ChecaDados.
        Return ResultadoChecagem
    End Function

    ''' <summary>
    ''' Overwrites every column of the row with id xID, including nome and ordem, after the same
    ''' ChecaDados validation as IncluirLayout. Unlike IncluirLayout, it does not look for another
    ''' row with the same nome and ordem.
    ''' </summary>
    Public Function AlterarLayout(ByVal xID As Integer, ByVal Dados As stuLAYOUT) As ResultadoGravacaoLayout
        Dim BANCO_DADOS As IDBConnection = modPUBLICO.Cria_Database(minhaSESSAO)
        Dim ResultadoChecagem As ResultadoGravacaoLayout = ChecaDados(Dados, BANCO_DADOS)

        If ResultadoChecagem = ResultadoGravacaoLayout.Ok Then
            BANCO_DADOS.Inicia_Update("boletos_layouts")
            BANCO_DADOS.Insere_Campo("nome", Dados.Nome, TiposCampos.Texto)
            BANCO_DADOS.Insere_Campo("comando", CInt(Dados.Campo), TiposCampos.Inteiro)
            BANCO_DADOS.Insere_Campo("valor", Dados.Valor, TiposCampos.Texto)
            BANCO_DADOS.Insere_Campo("ordem", Dados.Ordem, TiposCampos.Inteiro)
            BANCO_DADOS.Insere_Campo("secao", CByte(Dados.Secao), TiposCampos.Inteiro)
            BANCO_DADOS.Insere_Campo("textos_maiusculo", Dados.TextosEmMaiusculo, TiposCampos.Logico)
            BANCO_DADOS.Insere_Where("id", xID, TiposCampos.Inteiro, "=")
            ' Atualiza's count tells whether the id existed; on zero the method returns before
            ' logging, so only updates that touched a row are logged.
            If BANCO_DADOS.Atualiza = 0 Then Return ResultadoGravacaoLayout.RegistroNaoEncontrado

            GeraLog(minhaSESSAO, 160, "ID: " & xID.ToString)
        End If

        Return ResultadoChecagem
    End Function

    ''' <summary>
    ''' Deletes a single field row by id. It does not consult contas_correntes; only the by-name
    ''' overload does.
    ''' </summary>
    Public Function ExcluirLayout(ByVal xID As Integer) As ResultadoExclusaoLayout
        Dim RESULTADO As ResultadoExclusaoLayout = ResultadoExclusaoLayout.Ok
        Dim BANCO_DADOS As IDBConnection

        ' A session whose user ID is 0 is refused before any connection is created.
        If minhaSESSAO.DadosUsuario.ID = 0 Then RESULTADO = ResultadoExclusaoLayout.UsuarioNaoEncontrado

        If RESULTADO = ResultadoExclusaoLayout.Ok Then
            BANCO_DADOS = modPUBLICO.Cria_Database(minhaSESSAO)
            BANCO_DADOS.Inicia_Delete("boletos_layouts")
            BANCO_DADOS.Insere_Where("id", xID, TiposCampos.Inteiro, "=")
            If BANCO_DADOS.Atualiza = 0 Then Return ResultadoExclusaoLayout.RegistroNaoEncontrado

            GeraLog(minhaSESSAO, 161, "ID: " & xID.ToString)
        End If

        Return RESULTADO
    End Function

    ''' <summary>
    ''' Deletes every row of the named layout at once, after the user check and a check that no
    ''' contas_correntes row names this layout in layout_boleto.
    ''' </summary>
    Public Function ExcluirLayout(ByVal Nome As String) As ResultadoExclusaoLayout
        Dim BANCO_DADOS As IDBConnection = modPUBLICO.Cria_Database(minhaSESSAO)
        Dim RESULTADO As ResultadoExclusaoLayout = ResultadoExclusaoLayout.Ok

        If minhaSESSAO.DadosUsuario.ID = 0 Then RESULTADO = ResultadoExclusaoLayout.UsuarioNaoEncontrado

        ' This lookup runs even when the user check above failed, and its result overwrites
        ' RESULTADO: with user ID 0 and a layout still in use, the method returns
        ' RegistrosEmContasCorrentes rather than UsuarioNaoEncontrado. Quotes in Nome are doubled
        ' for the string literal.
        If BANCO_DADOS.TemRegistros("select id from contas_correntes where layout_boleto = '" & Replace(Nome, "'", "''") & "'", 0) Then RESULTADO = ResultadoExclusaoLayout.RegistrosEmContasCorrentes

        If RESULTADO = ResultadoExclusaoLayout.Ok Then
            BANCO_DADOS.Inicia_Delete("boletos_layouts")
            ' Matches the exact stored name; when no row has it, Atualiza gives zero and the
            ' method returns RegistroNaoEncontrado without logging.
            BANCO_DADOS.Insere_Where("nome", Nome, TiposCampos.Texto, "=")
            If BANCO_DADOS.Atualiza = 0 Then Return ResultadoExclusaoLayout.RegistroNaoEncontrado

            GeraLog(minhaSESSAO, 161, "Nome: " & Nome)
        End If

        Return RESULTADO
    End Function

    ''' <summary>
    ''' Sets textos_maiusculo on every row of the named layout, so the flag stays the same across
    ''' the layout. It runs no user check, validation or log entry, and a name with no rows simply
    ''' updates nothing.
    ''' </summary>
    Public Sub AlteraTextosMaiusculo(ByVal NomeLayout As String, ByVal TextosMaiusculo As Boolean)
        Dim BANCO_DADOS As IDBConnection = modPUBLICO.Cria_Database(minhaSESSAO)

        BANCO_DADOS.Inicia_Update("boletos_layouts")
        BANCO_DADOS.Insere_Campo("textos_maiusculo", TextosMaiusculo, TiposCampos.Logico)
        BANCO_DADOS.Insere_Where("nome", NomeLayout, TiposCampos.Texto, "=")
        BANCO_DADOS.Atualiza()
    End Sub

    ''' <summary>
    ''' Renames a layout together with the references to it. contas_correntes is updated first and
    ''' boletos_layouts second, both matching the exact old name; neither step checks NovoNome or
    ''' logs, and the counts from Atualiza are not read, so an unknown NomeAntigo leaves both tables
    ''' as they were.
    ''' </summary>
    Public Sub AlteraNome(ByVal NomeAntigo As String, ByVal NovoNome As String)
        Dim BANCO_DADOS As IDBConnection = modPUBLICO.Cria_Database(minhaSESSAO)

        BANCO_DADOS.Inicia_Update("contas_correntes")
        BANCO_DADOS.Insere_Campo("layout_boleto", NovoNome, TiposCampos.Texto)
        BANCO_DADOS.Insere_Where("layout_boleto", NomeAntigo, TiposCampos.Texto, "=")
        BANCO_DADOS.Atualiza()

        BANCO_DADOS.Inicia_Update("boletos_layouts")
        BANCO_DADOS.Insere_Campo("nome", NovoNome, TiposCampos.Texto)
        BANCO_DADOS.Insere_Where("nome", NomeAntigo, TiposCampos.Texto, "=")
        BANCO_DADOS.Atualiza()
    End Sub

    ''' <summary>
    ''' Fills Dados from the row with id xID through LoadData and returns True; when no row has that
    ''' id it returns False and leaves Dados as the caller passed it.
    ''' </summary>
    Public Function LocalizarLayout(ByVal xID As Integer, ByRef Dados As stuLAYOUT) As Boolean
        Dim BANCO_DADOS As IDBConnection = modPUBLICO.Cria_Database(minhaSESSAO)

        LocalizarLayout = False

        Using DATATABLE As DataTable = BANCO_DADOS.RetornaTabela("select * from boletos_layouts where id = " & xID.ToString, 0)
            If DATATABLE.Rows.Count > 0 Then
                LoadData(DATATABLE.Rows(0), Dados)
                Return True
            End If
        End Using
    End Function

    ''' <summary>
    ''' Returns the ordem a new row of the layout should take: the highest stored ordem plus one, so
    ''' stored ordens 1, 2 and 5 give 6, and a layout with no rows gives 1. Gaps below the maximum
    ''' are not reused.
    ''' </summary>
    Public Function NovaOrdem(ByVal Nome As String) As Integer
        Dim BANCO_DADOS As IDBConnection = modPUBLICO.Cria_Database(minhaSESSAO)

        NovaOrdem = 1

        ' Only the first row of this descending sort is read, and it holds the maximum.
        Using DATATABLE As DataTable = BANCO_DADOS.RetornaTabela("select ordem from boletos_layouts where nome = '" & Replace(Nome, "'", "''") & "' order by ordem desc", 0)
            If DATATABLE.Rows.Count > 0 Then
                NovaOrdem = CInt(DATATABLE.Rows(0).Item("ordem")) + 1
            End If
        End Using
    End Function

    ''' <summary>
    ''' Gives the display label of a field kind, passed through TraduzPalavra with the session.
    ''' These labels are also what RetornaCampoPorNome matches, so an imported layout file names its
    ''' fields with them, and changing a label here changes which file lines match.
    ''' </summary>
    Public Function CampoEnumToString(ByVal Campo As TCampoLayout) As String
        ' A value outside TCampoLayout falls through the Select and returns this empty string.
        CampoEnumToString = ""

        Select Case Campo
            Case TCampoLayout.GeralContador : Return minhaSESSAO.TraduzPalavra("Geral - Contador", False, False)
            Case TCampoLayout.GeralEspacos : Return minhaSESSAO.TraduzPalavra("Geral - Espaços", False, False)
            Case TCampoLayout.GeralTextoFixo : Return minhaSESSAO.TraduzPalavra("Geral - Texto Fixo", False, False)
            Case TCampoLayout.ContaCorrenteAgencia : Return minhaSESSAO.TraduzPalavra("Conta Corrente - Agência", False, False)
            Case TCampoLayout.ContaCorrenteAgenciaDigito : Return minhaSESSAO.TraduzPalavra("Conta Corrente - Agência Dígito", False, False)
            Case TCampoLayout.ContaCorrenteNumeroConta : Return minhaSESSAO.TraduzPalavra("Conta Corrente - Número Conta", False, False)
            Case TCampoLayout.ContaCorrenteNumeroContaDigito : Return minhaSESSAO.TraduzPalavra("Conta Corrente - Número Conta Dígito", False, False)
            Case TCampoLayout.EmpresaNomeEmpresaPrincipal : Return minhaSESSAO.TraduzPalavra("Empresa - Nome da Empresa Principal", False, False)
            Case TCampoLayout.BancoNumeroBanco : Return minhaSESSAO.TraduzPalavra("Banco - Número do Banco", False, False)
            Case TCampoLayout.BancoNomeBanco : Return minhaSESSAO.TraduzPalavra("Banco - Nome do Banco", False, False)
            Case TCampoLayout.GeralDataHora : Return minhaSESSAO.TraduzPalavra("Geral - Data e Hora", False, False)
            Case TCampoLayout.ContaCorrenteCodigoCedente : Return minhaSESSAO.TraduzPalavra("Conta Corrente - Código do Cedente", False, False)
            Case TCampoLayout.ContaCorrenteCodigoCedenteDigito : Return minhaSESSAO.TraduzPalavra("Conta Corrente - Código do Cedente Dígito", False, False)
            Case TCampoLayout.ContaCorrenteNumeroConvenio : Return minhaSESSAO.TraduzPalavra("Conta Corrente - Número do Convênio", False, False)
            Case TCampoLayout.ContaReceberNumero : Return minhaSESSAO.TraduzPalavra("Conta a Receber - Número", False, False)
            Case TCampoLayout.ContaCorrenteVariacaoCarteira : Return minhaSESSAO.TraduzPalavra("Conta Corrente - Variação da Carteira", False, False)
            Case TCampoLayout.ContaCorrenteCarteira : Return minhaSESSAO.TraduzPalavra("Conta Corrente - Carteira", False, False)
            Case TCampoLayout.ContaReceberVencimentoTitulo : Return minhaSESSAO.TraduzPalavra("Conta a Receber - Vencimento Título", False, False)
            Case TCampoLayout.ContaReceberValorInteiro : Return minhaSESSAO.TraduzPalavra("Conta a Receber - Valor Inteiro", False, False)
            Case TCampoLayout.ContaReceberValorDecimal : Return minhaSESSAO.TraduzPalavra("Conta a Receber - Valor Decimal", False, False)
            Case TCampoLayout.PessoaCPF : Return minhaSESSAO.TraduzPalavra("Pessoa - CPF", False, False)
            Case TCampoLayout.PessoaNome : Return minhaSESSAO.TraduzPalavra("Pessoa - Nome", False, False)
            Case TCampoLayout.PessoaEndereco : Return minhaSESSAO.TraduzPalavra("Pessoa - Endereço", False, False)
            Case TCampoLayout.PessoaBairro : Return minhaSESSAO.TraduzPalavra("Pessoa - Bairro", False, False)
            Case TCampoLayout.PessoaCEP : Return minhaSESSAO.TraduzPalavra("Pessoa - CEP", False, False)
            Case TCampoLayout.PessoaCidade : Return minhaSESSAO.TraduzPalavra("Pessoa - Cidade", False, False)
            Case TCampoLayout.PessoaUF : Return minhaSESSAO.TraduzPalavra("Pessoa - UF", False, False)
            Case TCampoLayout.ContaCorrenteInstrucoesBoleto : Return minhaSESSAO.TraduzPalavra("Conta Corrente - Instruções Boleto", False, False)
            ' The six Pessoa bank fields join two separately passed words around " - ", so each
            ' part goes through TraduzPalavra on its own; "Pessoa" and "Agência" give "Pessoa -
            ' Agência" when both come back unchanged.
            Case TCampoLayout.PessoaNomeBanco : Return minhaSESSAO.TraduzPalavra("Pessoa", False, False) & " - " & minhaSESSAO.TraduzPalavra("Nome Banco", False, False)
            Case TCampoLayout.PessoaNumeroBanco : Return minhaSESSAO.TraduzPalavra("Pessoa", False, False) & " - " & minhaSESSAO.TraduzPalavra("Número Banco", False, False)
            Case TCampoLayout.PessoaAgencia : Return minhaSESSAO.TraduzPalavra("Pessoa", False, False) & " - " & minhaSESSAO.TraduzPalavra("Agência", False, False)
            Case TCampoLayout.PessoaAgenciaDigito : Return minhaSESSAO.TraduzPalavra("Pessoa", False, False) & " - " & minhaSESSAO.TraduzPalavra("Agência Dígito", False, False)
            Case TCampoLayout.PessoaNumeroConta : Return minhaSESSAO.TraduzPalavra("Pessoa", False, False) & " - " & minhaSESSAO.TraduzPalavra("Número Conta", False, False)
            Case TCampoLayout.PessoaNumeroContaDigito : Return minhaSESSAO.TraduzPalavra("Pessoa", False, False) & " - " & minhaSESSAO.TraduzPalavra("Número Conta Dígito", False, False)
            Case TCampoLayout.GeralQuebraLinha : Return minhaSESSAO.TraduzPalavra("Geral - Quebra de Linha", False, False)
        End Select
    End Function

    ''' <summary>
    ''' Appends a preview of one section of the named layout to Textos and Cores, which the caller
    ''' must pass already created. Each handled row adds exactly one string and one color, so
    ''' Textos(i) is drawn in Cores(i); the lists are appended to, not cleared, and data fields show
    ''' as runs of a placeholder letter in a color per kind.
    ''' </summary>
    Public Sub ExemploLayout(ByVal NomeLayout As String, ByVal Secao As TSecaoLayout, ByRef Textos As List(Of String), ByRef Cores As List(Of Color))
        Dim BANCO_DADOS As IDBConnection = modPUBLICO.Cria_Database(minhaSESSAO)
        Dim Tamanho As Int16
        Dim Valor As String

        ' Rows come back sorted by ordem so the preview follows the layout's order; the name is
        ' compared exactly, with quotes doubled.
        Using DATATABLE As DataTable = BANCO_DADOS.RetornaTabela("select comando, valor from boletos_layouts where nome = '" & Replace(NomeLayout, "'", "''") & _
                                                                                                                  "' and secao = " & CByte(Secao).ToString & _
                                                                                                                  " order by ordem", 0) 'Seleciona a seção = Cabeçalho, Detalhe, Rodapé 
            For Each DR As DataRow In DATATABLE.Rows
                ' Rows with a null valor add nothing to either list, so a row can be absent from
                ' the preview without shifting the pairing of text and color.
                If Not DR.Item("valor") Is DBNull.Value Then
                    Valor = DR("valor").ToString

                    ' comando is compared as an integer against the enum cases; a stored value
                    ' outside TCampoLayout matches no case and adds nothing.
                    Select Case CInt(DR.Item("comando"))

                        ' Cases like this one take the width from the length of Valor, used as a
                        ' sample of the field: a valor of "0000" gives "cccc".
                        Case TCampoLayout.GeralContador
                            Textos.Add(StrDup(Valor.Length, "c"))
                            Cores.Add(Color.Green)

                        Case TCampoLayout.GeralEspacos
                            ' Cases like this one read Valor as a count instead: "5" gives five
                            ' spaces, while text that is not an Int16, such as "abc" or "40000",
                            ' leaves Tamanho at 0 and adds an empty string. A negative count such
                            ' as "-3" makes StrDup raise an ArgumentException.
                            Tamanho = 0
                            Int16.TryParse(Valor, Tamanho)
                            Textos.Add(StrDup(Tamanho, " "))
                            Cores.Add(Color.Black)

                        ' Fixed text is previewed exactly as stored, as are GeralDataHora and
                        ' ContaReceberVencimentoTitulo below.
                        Case TCampoLayout.GeralTextoFixo
                            Textos.Add(Valor)
                            Cores.Add(Color.Black)

                        Case TCampoLayout.ContaCorrenteAgencia
                            Textos.Add(StrDup(Valor.Length, "a"))
                            Cores.Add(Color.Blue)

                        Case TCampoLayout.ContaCorrenteAgenciaDigito
                            Tamanho = 0
                            Int16.TryParse(Valor, Tamanho)
                            Textos.Add(StrDup(Tamanho, "a"))
                            Cores.Add(Color.Red)

                        Case TCampoLayout.ContaCorrenteNumeroConta
                            Textos.Add(StrDup(Valor.Length, "c"))
                            Cores.Add(Color.Blue)

                        Case TCampoLayout.ContaCorrenteNumeroContaDigito
                            Tamanho = 0
                            Int16.TryParse(Valor, Tamanho)
                            Textos.Add(StrDup(Tamanho, "c"))
                            Cores.Add(Color.Red)

                        Case TCampoLayout.EmpresaNomeEmpresaPrincipal
                            Tamanho = 0
                            Int16.TryParse(Valor, Tamanho)
                            Textos.Add(StrDup(Tamanho, "e"))
                            Cores.Add(Color.Blue)

                        Case TCampoLayout.BancoNumeroBanco
                            Textos.Add(StrDup(Valor.Length, "b"))
                            Cores.Add(Color.Red)

                        Case TCampoLayout.BancoNomeBanco
                            Tamanho = 0
                            Int16.TryParse(Valor, Tamanho)
                            Textos.Add(StrDup(Tamanho, "b"))
                            Cores.Add(Color.Blue)

                        ' The stored valor is shown verbatim, so a date or time field previews as
                        ' whatever sample text the row holds.
                        Case TCampoLayout.GeralDataHora
                            Textos.Add(Valor)
                            Cores.Add(Color.Green)

                        Case TCampoLayout.ContaCorrenteCodigoCedente
                            Textos.Add(StrDup(Valor.Length, "c"))
                            Cores.Add(Color.Orange)

                        Case TCampoLayout.ContaCorrenteCodigoCedenteDigito
                            Tamanho = 0
                            Int16.TryParse(Valor, Tamanho)
                            Textos.Add(StrDup(Tamanho, "c"))
                            Cores.Add(Color.Brown)

                        Case TCampoLayout.ContaCorrenteNumeroConvenio
                            Textos.Add(StrDup(Valor.Length, "n"))
                            Cores.Add(Color.Blue)

                        Case TCampoLayout.ContaReceberNumero
                            Textos.Add(StrDup(Valor.Length, "n"))
                            Cores.Add(Color.Green)

                        Case TCampoLayout.ContaCorrenteVariacaoCarteira
                            Textos.Add(StrDup(Valor.Length, "v"))
                            Cores.Add(Color.Blue)

                        Case TCampoLayout.ContaCorrenteCarteira
                            Textos.Add(StrDup(Valor.Length, "c"))
                            Cores.Add(Color.Purple)

                        Case TCampoLayout.ContaReceberVencimentoTitulo
                            Textos.Add(Valor)
                            Cores.Add(Color.Red)

                        Case TCampoLayout.ContaReceberValorInteiro
                            Textos.Add(StrDup(Valor.Length, "i"))
                            Cores.Add(Color.Blue)

                        Case TCampoLayout.ContaReceberValorDecimal
                            Textos.Add(StrDup(Valor.Length, "d"))
                            Cores.Add(Color.Red)

                        Case TCampoLayout.PessoaCPF
                            Textos.Add(StrDup(Valor.Length, "c"))
                            Cores.Add(Color.Black)

                        Case TCampoLayout.PessoaNome
                            Tamanho = 0
                            Int16.TryParse(Valor, Tamanho)
                            Textos.Add(StrDup(Tamanho, "n"))
                            Cores.Add(Color.Black)

                        Case TCampoLayout.PessoaEndereco
                            Tamanho = 0
                            Int16.TryParse(Valor, Tamanho)
                            Textos.Add(StrDup(Tamanho, "e"))
                            Cores.Add(Color.Green)

                        Case TCampoLayout.PessoaBairro
                            Tamanho = 0
                            Int16.TryParse(Valor, Tamanho)
                            Textos.Add(StrDup(Tamanho, "b"))
                            Cores.Add(Color.Green)

                        Case TCampoLayout.PessoaCEP
                            Textos.Add(StrDup(Valor.Length, "c"))
                            Cores.Add(Color.BlueViolet)

                        Case TCampoLayout.PessoaCidade
                            Tamanho = 0
                            Int16.TryParse(Valor, Tamanho)
                            Textos.Add(StrDup(Tamanho, "c"))
                            Cores.Add(Color.DarkBlue)

                        Case TCampoLayout.PessoaUF
                            Tamanho = 0
                            Int16.TryParse(Valor, Tamanho)
                            Textos.Add(StrDup(Tamanho, "u"))
                            Cores.Add(Color.Blue)

                        Case TCampoLayout.ContaCorrenteInstrucoesBoleto
                            Tamanho = 0
                            Int16.TryParse(Valor, Tamanho)
                            Textos.Add(StrDup(Tamanho, "i"))
                            Cores.Add(Color.Green)

                        Case TCampoLayout.PessoaNomeBanco
                            Tamanho = 0
                            Int16.TryParse(Valor, Tamanho)
                            Textos.Add(StrDup(Tamanho, "n"))
                            Cores.Add(Color.Maroon)

                        Case TCampoLayout.PessoaNumeroBanco
                            Textos.Add(StrDup(Valor.Length, "b"))
                            Cores.Add(Color.Red)

                        Case TCampoLayout.PessoaAgencia
                            Textos.Add(StrDup(Valor.Length, "a"))
                            Cores.Add(Color.Green)

                        Case TCampoLayout.PessoaAgenciaDigito
                            Tamanho = 0
                            Int16.TryParse(Valor, Tamanho)
                            Textos.Add(StrDup(Tamanho, "a"))
                            Cores.Add(Color.Gold)

                        Case TCampoLayout.PessoaNumeroConta
                            Textos.Add(StrDup(Valor.Length, "c"))
                            Cores.Add(Color.Blue)

                        Case TCampoLayout.PessoaNumeroContaDigito
                            Tamanho = 0
                            Int16.TryParse(Valor, Tamanho)
                            Textos.Add(StrDup(Tamanho, "n"))
                            Cores.Add(Color.Aquamarine)

                        Case TCampoLayout.GeralQuebraLinha
                            Tamanho = 0
                            Int16.TryParse(Valor, Tamanho)
                            ' Each counted CR is replaced by vbNewLine, so a valor of "2" adds two
                            ' line breaks to the preview text.
                            Textos.Add(StrDup(Tamanho, vbCr).Replace(vbCr, vbNewLine))
                            Cores.Add(Color.Black)

                    End Select
                End If
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Checks a proposed layout name and returns an empty string when it is acceptable, or a
    ''' message built from TraduzPalavra pieces for the first problem: a blank name, characters
    ''' rejected by Consultas.TestaAntiSQLInjection, or a name already used by another layout. Nome
    ''' must not be Nothing, since Trim is called on it directly.
    ''' </summary>
    Public Function TestaNomeLayout(ByVal NomeAntigo As String, ByVal Nome As String) As String
        Dim objCONSULTAS As New Consultas(minhaSESSAO)

        ' Only this emptiness test trims; the later checks and the lookup use Nome exactly as
        ' passed.
        If Nome.Trim.Length = 0 Then
            Return minhaSESSAO.TraduzPalavra("Preencha o campo", False, False) & " '" & minhaSESSAO.TraduzPalavra("Nome", False, False) & "' " & minhaSESSAO.TraduzPalavra("corretamente", False, False)
        End If

        If objCONSULTAS.TestaAntiSQLInjection(Nome) Then
            Return minhaSESSAO.TraduzPalavra("O campo", False, False) & " '" & minhaSESSAO.TraduzPalavra("Nome", False, False) & "' " & minhaSESSAO.TraduzPalavra("possui caracteres inválidos", False, False)
        End If

        ' When NomeAntigo is given and equals Nome, the layout is keeping its own name and the
        ' lookup is skipped; otherwise, including when NomeAntigo is Nothing or empty for a new
        ' layout, any row with that name counts as a clash.
        If Not String.IsNullOrEmpty(NomeAntigo) AndAlso NomeAntigo = Nome Then
        ElseIf objCONSULTAS.TemRegistros("select id from boletos_layouts where nome = '" & Nome & "'", 0) Then
            Return minhaSESSAO.TraduzPalavra("Já existe um", False, False) & " '" & minhaSESSAO.TraduzPalavra("Layout", False, False) & "' " & minhaSESSAO.TraduzPalavra("cadastrado com este nome", False, False)
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Classifies each field kind as Texto, Numero or Data. A value outside TCampoLayout matches no
    ''' case and the function returns its default, which is Texto (0).
    ''' </summary>
    Public Function RetornaTipoCampo(ByVal Campo As TCampoLayout) As TDadosCampo
        Select Case Campo
            Case TCampoLayout.GeralContador : Return TDadosCampo.Numero
            Case TCampoLayout.GeralEspacos : Return TDadosCampo.Texto
            Case TCampoLayout.GeralTextoFixo : Return TDadosCampo.Texto
            Case TCampoLayout.ContaCorrenteAgencia : Return TDadosCampo.Numero
            Case TCampoLayout.ContaCorrenteAgenciaDigito : Return TDadosCampo.Texto
            Case TCampoLayout.ContaCorrenteNumeroConta : Return TDadosCampo.Numero
            Case TCampoLayout.ContaCorrenteNumeroContaDigito : Return TDadosCampo.Texto
            Case TCampoLayout.EmpresaNomeEmpresaPrincipal : Return TDadosCampo.Texto
            Case TCampoLayout.BancoNumeroBanco : Return TDadosCampo.Numero
            Case TCampoLayout.BancoNomeBanco : Return TDadosCampo.Texto
            Case TCampoLayout.GeralDataHora : Return TDadosCampo.Data
            Case TCampoLayout.ContaCorrenteCodigoCedente : Return TDadosCampo.Numero
            Case TCampoLayout.ContaCorrenteCodigoCedenteDigito : Return TDadosCampo.Texto
            Case TCampoLayout.ContaCorrenteNumeroConvenio : Return TDadosCampo.Numero
            Case TCampoLayout.ContaReceberNumero : Return TDadosCampo.Numero
            Case TCampoLayout.ContaCorrenteVariacaoCarteira : Return TDadosCampo.Numero
            Case TCampoLayout.ContaCorrenteCarteira : Return TDadosCampo.Numero
            Case TCampoLayout.ContaReceberVencimentoTitulo : Return TDadosCampo.Data
            Case TCampoLayout.ContaReceberValorInteiro : Return TDadosCampo.Numero
            Case TCampoLayout.ContaReceberValorDecimal : Return TDadosCampo.Numero
            Case TCampoLayout.PessoaCPF : Return TDadosCampo.Numero
            Case TCampoLayout.PessoaNome : Return TDadosCampo.Texto
            Case TCampoLayout.PessoaEndereco : Return TDadosCampo.Texto
            Case TCampoLayout.PessoaBairro : Return TDadosCampo.Texto
            Case TCampoLayout.PessoaCEP : Return TDadosCampo.Numero
            Case TCampoLayout.PessoaCidade : Return TDadosCampo.Texto
            Case TCampoLayout.PessoaUF : Return TDadosCampo.Texto
            Case TCampoLayout.ContaCorrenteInstrucoesBoleto : Return TDadosCampo.Texto
            Case TCampoLayout.PessoaNomeBanco : Return TDadosCampo.Texto
            Case TCampoLayout.PessoaNumeroBanco : Return TDadosCampo.Numero
            Case TCampoLayout.PessoaAgencia : Return TDadosCampo.Numero
            Case TCampoLayout.PessoaAgenciaDigito : Return TDadosCampo.Texto
            Case TCampoLayout.PessoaNumeroConta : Return TDadosCampo.Numero
            Case TCampoLayout.PessoaNumeroContaDigito : Return TDadosCampo.Texto
            Case TCampoLayout.GeralQuebraLinha : Return TDadosCampo.Texto
        End Select
    End Function

    Public Function ImportarArquivoLayout(ByVal CaminhoArquivo As String, ByRef Nome As String, ByRef TextosMaiusculo As Boolean) As Boolean
        Try
            Dim BANCO_DADOS As IDBConnection = modPUBLICO.Cria_Database(minhaSESSAO)
            Dim STR_SECAO As String
            Dim DADOS() As String
            Dim Ordem As Integer = 1

            ' The whole file is validated before anything is deleted, so a malformed field line
            ' leaves the stored layout untouched. Both passes read with ENCODING_WINDOWS_1252, so
            ' they see the same text.
            Dim LINHAS() As String = IO.File.ReadAllLines(CaminhoArquivo, ENCODING_WINDOWS_1252)
            ' Starting at index 2 skips the name and flag lines, which are not validated; a file
            ' shorter than three lines passes with nothing to check.
            For I As Integer = 2 To LINHAS.Length - 1
                If Not String.IsNullOrEmpty(LINHAS(I)) AndAlso Not LinhaImportacaoValida(LINHAS(I)) Then Return False
            Next

            Using SR As New IO.StreamReader(CaminhoArquivo, ENCODING_WINDOWS_1252)
                ' The name is used as read, without trimming or ChecaDados, and every existing row
                ' under it is removed below.
                Nome = SR.ReadLine
                TextosMaiusculo = CBool(SR.ReadLine)

                ' Deleting by the exact name before the inserts is what makes the import a
                ' replacement rather than an append.
                BANCO_DADOS.Inicia_Delete("boletos_layouts")
                BANCO_DADOS.Insere_Where("nome", Nome, TiposCampos.Texto, "=")
                BANCO_DADOS.Atualiza()

                Do While Not SR.EndOfStream
                    STR_SECAO = SR.ReadLine
                    ' Blank lines are skipped here as in the validation pass, and they do not use
                    ' up an ordem.
                    If Not String.IsNullOrEmpty(STR_SECAO) Then
                        BANCO_DADOS.Inicia_Insert("boletos_layouts")
                        BANCO_DADOS.Insere_Campo("nome", Nome, TiposCampos.Texto)
                        BANCO_DADOS.Insere_Campo("textos_maiusculo", TextosMaiusculo, TiposCampos.Logico)
                        ' The first character of each line is the section number (0 header, 1
                        ' detail, 2 footer), and the rest is "label=value". For example, the
                        ' line "1Pessoa - Nome=40" stores secao 1, comando PessoaNome and
                        ' valor "40". The digit is not checked against TSecaoLayout, and a
                        ' first character that is not a digit ends the import before any
                        ' row is deleted.
                        BANCO_DADOS.Insere_Campo("secao", CByte(STR_SECAO.Substring(0, 1)), TiposCampos.Inteiro)
                        BANCO_DADOS.Insere_Campo("ordem", Ordem, TiposCampos.Inteiro)
                        STR_SECAO = STR_SECAO.Substring(1)
                        DADOS = STR_SECAO.Split("="c)
                        ' The label goes through TraduzPalavra and then RetornaCampoPorNome; a
                        ' label that matches no field is stored as GeralTextoFixo rather than
                        ' rejected.
                        BANCO_DADOS.Insere_Campo("comando", CInt(RetornaCampoPorNome(minhaSESSAO.TraduzPalavra(DADOS(0), False, False))), TiposCampos.Inteiro)
                        ' Only the text between the first and second '=' becomes the value. A
                        ' line with no '=' ends the import before any row is deleted.
                        BANCO_DADOS.Insere_Campo("valor", DADOS(1), TiposCampos.Texto)
                        BANCO_DADOS.Atualiza()
                        ' Ordem numbers the stored rows in file order from 1, so three field lines
                        ' with a blank line among them get ordens 1, 2 and 3, whatever their
                        ' section digits.
                        Ordem += 1
                    End If
                Loop
                SR.Close()
            End Using
            Return True
        Catch ex As Exception
            ' Any exception, from reading the file to a failed insert, is logged through
            ' GravaErro, and the method then returns False.
            GravaErro(minhaSESSAO, ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Tests one non-empty field line for the shape the import expects: a first character that
    ''' parses as a Byte and an '=' somewhere after it. "0Geral - Espaços=5" passes, while "0Geral -
    ''' Espaços" and "=5" fail. Linha must not be empty, which the caller ensures.
    ''' </summary>
    Private Shared Function LinhaImportacaoValida(ByVal Linha As String) As Boolean
        Dim Secao As Byte
        Return Byte.TryParse(Linha.Substring(0, 1), Secao) AndAlso Linha.IndexOf("="c, 1) >= 0
    End Function

    ''' <summary>
    ''' Copies one boletos_layouts row into the caller's struct through ByRef. A null valor becomes
    ''' an empty string, while nome, comando, ordem, secao and textos_maiusculo are converted
    ''' without a null check.
    ''' </summary>
    Private Sub LoadData(ByVal dr As DataRow, ByRef Dados As stuLAYOUT)
        Dados.Nome = dr("nome").ToString
        ' The integer is assigned to the enum without a range check, so a stored comando outside
        ' TCampoLayout is kept as that number.
        Dados.Campo = CInt(dr("comando"))
        If dr("valor") Is DBNull.Value Then
            Dados.Valor = String.Empty
        Else
            Dados.Valor = dr("valor").ToString
        End If
        Dados.Ordem = CInt(dr("ordem"))
        Dados.Secao = CByte(dr("secao"))
        Dados.TextosEmMaiusculo = CBool(dr("textos_maiusculo"))
    End Sub

    ''' <summary>
    ''' Validates a row before IncluirLayout or AlterarLayout writes it, returning the first failure
    ''' in this order: user ID 0, empty Nome, invalid Nome, empty Valor, invalid Valor. Dados is
    ''' ByRef, so the trimming below reaches the caller's copy.
    ''' </summary>
    Private Function ChecaDados(ByRef Dados As stuLAYOUT, ByVal xDB As IDBConnection) As ResultadoGravacaoLayout
        If minhaSESSAO.DadosUsuario.ID = 0 Then
            Return ResultadoGravacaoLayout.UsuarioNaoEncontrado
        End If

        ' Trimming happens before the emptiness tests, so a Nome of only spaces becomes empty and
        ' returns NomeVazio; the guards keep Trim from being called on Nothing.
        If Not String.IsNullOrEmpty(Dados.Nome) Then
            Dados.Nome = Dados.Nome.Trim
        End If
        If Not String.IsNullOrEmpty(Dados.Valor) Then
            Dados.Valor = Dados.Valor.Trim
        End If

        If String.IsNullOrEmpty(Dados.Nome) Then
            Return ResultadoGravacaoLayout.NomeVazio
        End If
        ' AntiSQLIn returning True means the text was rejected; Nome is checked before Valor, so
        ' when both are bad only NomeCaracteresInvalidos is reported.
        If xDB.AntiSQLIn(Dados.Nome) Then
            Return ResultadoGravacaoLayout.NomeCaracteresInvalidos
        End If
        If String.IsNullOrEmpty(Dados.Valor) Then
            Return ResultadoGravacaoLayout.ValorVazio
        End If
        If xDB.AntiSQLIn(Dados.Valor) Then
            Return ResultadoGravacaoLayout.ValorCaracteresInvalidos
        End If

        Return ResultadoGravacaoLayout.Ok
    End Function

    ''' <summary>
    ''' Turns a label back into a field kind by comparing it, upper-cased, with the
    ''' CampoEnumToString label of each member in enum order and returning the first match. Since
    ''' those labels pass through TraduzPalavra, the match depends on the session in the same way
    ''' the labels do.
    ''' </summary>
    Private Function RetornaCampoPorNome(ByVal NomeCampo As String) As TCampoLayout
        ' Case is ignored, so "pessoa - nome" matches PessoaNome. Each line makes a fresh
        ' CampoEnumToString call.
        If NomeCampo.ToUpper = CampoEnumToString(TCampoLayout.GeralContador).ToUpper Then Return TCampoLayout.GeralContador
        If NomeCampo.ToUpper = CampoEnumToString(TCampoLayout.GeralEspacos).ToUpper Then Return TCampoLayout.GeralEspacos
        If NomeCampo.ToUpper = CampoEnumToString(TCampoLayout.GeralTextoFixo).ToUpper Then Return TCampoLayout.GeralTextoFixo
        If NomeCampo.ToUpper = CampoEnumToString(TCampoLayout.ContaCorrenteAgencia).ToUpper Then Return TCampoLayout.ContaCorrenteAgencia
        If NomeCampo.ToUpper = CampoEnumToString(TCampoLayout.ContaCorrenteAgenciaDigito).ToUpper Then Return TCampoLayout.ContaCorrenteAgenciaDigito
        If NomeCampo.ToUpper = CampoEnumToString(TCampoLayout.ContaCorrenteNumeroConta).ToUpper Then Return TCampoLayout.ContaCorrenteNumeroConta
        If NomeCampo.ToUpper = CampoEnumToString(TCampoLayout.ContaCorrenteNumeroContaDigito).ToUpper Then Return TCampoLayout.ContaCorrenteNumeroContaDigito
        If NomeCampo.ToUpper = CampoEnumToString(TCampoLayout.EmpresaNomeEmpresaPrincipal).ToUpper Then Return TCampoLayout.EmpresaNomeEmpresaPrincipal
        If NomeCampo.ToUpper = CampoEnumToString(TCampoLayout.BancoNumeroBanco).ToUpper Then Return TCampoLayout.BancoNumeroBanco
        If NomeCampo.ToUpper = CampoEnumToString(TCampoLayout.BancoNomeBanco).ToUpper Then Return TCampoLayout.BancoNomeBanco
        If NomeCampo.ToUpper = CampoEnumToString(TCampoLayout.GeralDataHora).ToUpper Then Return TCampoLayout.GeralDataHora
        If NomeCampo.ToUpper = CampoEnumToString(TCampoLayout.ContaCorrenteCodigoCedente).ToUpper Then Return TCampoLayout.ContaCorrenteCodigoCedente
        If NomeCampo.ToUpper = CampoEnumToString(TCampoLayout.ContaCorrenteCodigoCedenteDigito).ToUpper Then Return TCampoLayout.ContaCorrenteCodigoCedenteDigito
        If NomeCampo.ToUpper = CampoEnumToString(TCampoLayout.ContaCorrenteNumeroConvenio).ToUpper Then Return TCampoLayout.ContaCorrenteNumeroConvenio
        If NomeCampo.ToUpper = CampoEnumToString(TCampoLayout.ContaReceberNumero).ToUpper Then Return TCampoLayout.ContaReceberNumero
        If NomeCampo.ToUpper = CampoEnumToString(TCampoLayout.ContaCorrenteVariacaoCarteira).ToUpper Then Return TCampoLayout.ContaCorrenteVariacaoCarteira
        If NomeCampo.ToUpper = CampoEnumToString(TCampoLayout.ContaCorrenteCarteira).ToUpper Then Return TCampoLayout.ContaCorrenteCarteira
        If NomeCampo.ToUpper = CampoEnumToString(TCampoLayout.ContaReceberVencimentoTitulo).ToUpper Then Return TCampoLayout.ContaReceberVencimentoTitulo
        If NomeCampo.ToUpper = CampoEnumToString(TCampoLayout.ContaReceberValorInteiro).ToUpper Then Return TCampoLayout.ContaReceberValorInteiro
        If NomeCampo.ToUpper = CampoEnumToString(TCampoLayout.ContaReceberValorDecimal).ToUpper Then Return TCampoLayout.ContaReceberValorDecimal
        If NomeCampo.ToUpper = CampoEnumToString(TCampoLayout.PessoaCPF).ToUpper Then Return TCampoLayout.PessoaCPF
        If NomeCampo.ToUpper = CampoEnumToString(TCampoLayout.PessoaNome).ToUpper Then Return TCampoLayout.PessoaNome
        If NomeCampo.ToUpper = CampoEnumToString(TCampoLayout.PessoaEndereco).ToUpper Then Return TCampoLayout.PessoaEndereco
        If NomeCampo.ToUpper = CampoEnumToString(TCampoLayout.PessoaBairro).ToUpper Then Return TCampoLayout.PessoaBairro
        If NomeCampo.ToUpper = CampoEnumToString(TCampoLayout.PessoaCEP).ToUpper Then Return TCampoLayout.PessoaCEP
        If NomeCampo.ToUpper = CampoEnumToString(TCampoLayout.PessoaCidade).ToUpper Then Return TCampoLayout.PessoaCidade
        If NomeCampo.ToUpper = CampoEnumToString(TCampoLayout.PessoaUF).ToUpper Then Return TCampoLayout.PessoaUF
        If NomeCampo.ToUpper = CampoEnumToString(TCampoLayout.ContaCorrenteInstrucoesBoleto).ToUpper Then Return TCampoLayout.ContaCorrenteInstrucoesBoleto
        If NomeCampo.ToUpper = CampoEnumToString(TCampoLayout.PessoaNomeBanco).ToUpper Then Return TCampoLayout.PessoaNomeBanco
        If NomeCampo.ToUpper = CampoEnumToString(TCampoLayout.PessoaNumeroBanco).ToUpper Then Return TCampoLayout.PessoaNumeroBanco
        If NomeCampo.ToUpper = CampoEnumToString(TCampoLayout.PessoaAgencia).ToUpper Then Return TCampoLayout.PessoaAgencia
        If NomeCampo.ToUpper = CampoEnumToString(TCampoLayout.PessoaAgenciaDigito).ToUpper Then Return TCampoLayout.PessoaAgenciaDigito
        If NomeCampo.ToUpper = CampoEnumToString(TCampoLayout.PessoaNumeroConta).ToUpper Then Return TCampoLayout.PessoaNumeroConta
        If NomeCampo.ToUpper = CampoEnumToString(TCampoLayout.PessoaNumeroContaDigito).ToUpper Then Return TCampoLayout.PessoaNumeroContaDigito
        If NomeCampo.ToUpper = CampoEnumToString(TCampoLayout.GeralQuebraLinha).ToUpper Then Return TCampoLayout.GeralQuebraLinha

        ' An unrecognised label falls back to GeralTextoFixo, so a misspelt field name in an
        ' imported file is stored as fixed text instead of failing.
        Return TCampoLayout.GeralTextoFixo
    End Function

End Class
