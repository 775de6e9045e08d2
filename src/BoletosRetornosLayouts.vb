' Stores, validates, reads and deletes named layouts in the table boletos_retornos_layouts. A
' layout is a set of start and length integers for a detail identification text, a receivable
' number, a date, and an integer and a decimal value. RetornaId turns a name into an id, and the
' save, delete and lookup paths all go through it, so the name is the key callers use.
' SalvarLayout runs ConsisteDados and then updates the row that has that name, or inserts a new
' one if none exists. ImportarArquivo builds a layout from a key=value text file and hands it to
' SalvarLayout. Every operation opens its own connection with Cria_Database, using the session
' given to the constructor.
Imports Galnelia.DBA

''' <summary>
''' Gerencia os Layouts de Retornos de Boletos
''' </summary>
Public Class BoletosRetornosLayouts

    ''' <summary>
    ''' ConsisteDados returns the first check that fails, in the order it tests them, so a call
    ''' reports only one problem even when several fields are wrong.
    ''' </summary>
    Public Enum ResultadoGravacaoLayout
        OK
        NomeVazio
        NomeCaracteresInvalidos
        NomeJaExiste

        IdentificacaoDetalheVazio
        IdentificacaoDetalheCaracteresInvalidos
        IdentificacaoDetalheInicioInvalido
        IdentificacaoDetalheTamanhoInvalido

        ContaReceberNumeroInicioInvalido
        ContaReceberNumeroTamanhoInvalido

        ContaReceberDataInicioInvalido
        ContaReceberDataTamanhoInvalido
        ContaReceberDataFormatoCaracteresInvalidos

        ContaReceberValorInteiroInicioInvalido
        ContaReceberValorInteiroTamanhoInvalido

        ContaReceberValorDecimalInicioInvalido
        ContaReceberValorDecimalTamanhoInvalido

        ''' <summary>
        ''' SalvarLayout returns RegistroNaoEncontrado whenever Atualiza reports zero, on inserts as
        ''' well as updates.
        ''' </summary>
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum

    Public Enum ResultadoExclusaoLayout
        OK
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum

    ''' <summary>
    ''' Holds one layout as read or written. Every integer is saved unchanged to its matching _ini
    ''' or _tam column, and ConsisteDados requires each one to be greater than zero.
    ''' </summary>
    Public Structure stuBoletoRetornoLayout
        ''' <summary>
        ''' SalvarLayout overwrites Id with the result of a lookup by name, so whatever the caller
        ''' puts here has no effect on whether the row is inserted or updated.
        ''' </summary>
        Friend Id As Integer
        Public Nome As String

        Public IdentificacaoDetalhe As String
        Public IdentificacaoDetalheInicio As Integer
        Public IdentificacaoDetalheTamanho As Integer

        Public ContaReceberNumeroInicio As Integer
        Public ContaReceberNumeroTamanho As Integer

        Public ContaReceberDataInicio As Integer
        Public ContaReceberDataTamanho As Integer
        Public ContaReceberDataFormato As String

        Public ContaReceberValorInteiroInicio As Integer
        Public ContaReceberValorInteiroTamanho As Integer

        Public ContaReceberValorDecimalInicio As Integer
        Public ContaReceberValorDecimalTamanho As Integer
    End Structure

    ''' <summary>
    ''' Used by every method to open connections, to read the current user and to pick log codes by
    ''' system type.
    ''' </summary>
    Dim minhaSessao As Sessao

    Public Sub New(DLLSessao As Sessao)
        minhaSessao = DLLSessao
    End Sub

    ''' <summary>
    ''' Salva as configurações do Layout no banco de dados
    ''' </summary>
    Public Function SalvarLayout(dados As stuBoletoRetornoLayout) As ResultadoGravacaoLayout

        ' This connection runs both the duplicate-name query in ConsisteDados and the final insert
        ' or update, while RetornaId opens a separate one.
        Dim xDB As IDBConnection = Cria_Database(minhaSessao)

        Dim LOG_BANCO_ENTIDADES_INCLUSAO As Integer
        Dim LOG_BANCO_ENTIDADES_ALTERACAO As Integer

        ' AcademiaNet and EstacionamentoNet sessions log with the pair 201/202, and every other
        ' system logs with 189/190.
        If minhaSessao.TipoSistema = TiposSistema.AcademiaNet OrElse EhEstacionamentoNet(minhaSessao) Then
            LOG_BANCO_ENTIDADES_INCLUSAO = 201
            LOG_BANCO_ENTIDADES_ALTERACAO = 202
        Else
            LOG_BANCO_ENTIDADES_INCLUSAO = 189
            LOG_BANCO_ENTIDADES_ALTERACAO = 190
        End If

        ' A null name becomes empty so Trim cannot throw, and ConsisteDados then rejects it as
        ' NomeVazio. Trimming before RetornaId makes " Banco " find a row stored as "Banco".
        If dados.Nome Is Nothing Then dados.Nome = ""
        dados.Nome = dados.Nome.Trim

        ' An existing name gives that row's id and leads to an update, while an unknown name gives
        ' 0 and leads to an insert. Because the id always belongs to the same name, the duplicate
        ' check in ConsisteDados finds no row other than this one.
        dados.Id = RetornaId(dados.Nome)
        Dim resultado = ConsisteDados(xDB, dados)
        If resultado <> ResultadoGravacaoLayout.OK Then Return resultado

        If dados.Id > 0 Then
            xDB.Inicia_Update("boletos_retornos_layouts")
            xDB.Insere_Where("id", dados.Id, TiposCampos.Int, "=")
        Else
            xDB.Inicia_Insert("boletos_retornos_layouts")
        End If

        xDB.Insere_Campo("nome", dados.Nome, TiposCampos.VChar)
        xDB.Insere_Campo("identificacao_detalhe", dados.IdentificacaoDetalhe, TiposCampos.VChar)
        xDB.Insere_Campo("identificacao_detalhe_ini", dados.IdentificacaoDetalheInicio, TiposCampos.Int)
        xDB.Insere_Campo("identificacao_detalhe_tam", dados.IdentificacaoDetalheTamanho, TiposCampos.Int)

        xDB.Insere_Campo("conta_numero_ini", dados.ContaReceberNumeroInicio, TiposCampos.Int)
        xDB.Insere_Campo("conta_numero_tam", dados.ContaReceberNumeroTamanho, TiposCampos.Int)

        xDB.Insere_Campo("conta_data_ini", dados.ContaReceberDataInicio, TiposCampos.Int)
        xDB.Insere_Campo("conta_data_tam", dados.ContaReceberDataTamanho, TiposCampos.Int)
        xDB.Insere_Campo("conta_data_formato", dados.ContaReceberDataFormato, TiposCampos.VChar)

        xDB.Insere_Campo("conta_valor_int_ini", dados.ContaReceberValorInteiroInicio, TiposCampos.Int)
        xDB.Insere_Campo("conta_valor_int_tam", dados.ContaReceberValorInteiroTamanho, TiposCampos.Int)

        xDB.Insere_Campo("conta_valor_dec_ini", dados.ContaReceberValorDecimalInicio, TiposCampos.Int)
        xDB.Insere_Campo("conta_valor_dec_tam", dados.ContaReceberValorDecimalTamanho, TiposCampos.Int)

        ' A non-zero result from Atualiza counts as success. An insert logs the id read back by
        ' RetornaUltimoID, and an update logs the known Id, for example "ID: 7".
        If xDB.Atualiza <> 0 Then
            If dados.Id = 0 Then
                GeraLog(minhaSessao, LOG_BANCO_ENTIDADES_INCLUSAO, "ID: " & xDB.RetornaUltimoID("boletos_retornos_layouts"))
            Else
                GeraLog(minhaSessao, LOG_BANCO_ENTIDADES_ALTERACAO, "ID: " & dados.Id)
            End If
            Return ResultadoGravacaoLayout.OK
        Else
            Return ResultadoGravacaoLayout.RegistroNaoEncontrado
        End If
    End Function

    ''' <summary>
    ''' Exclui as configurações do Layout do banco de dados
    ''' </summary>
    Public Function ExcluirLayout(nome As String) As ResultadoExclusaoLayout

        ' Deletion is refused only when the user ID is exactly 0, whereas ConsisteDados refuses
        ' any ID of 0 or less.
        Dim usuario = minhaSessao.DadosUsuario

        If usuario.ID = 0 Then
            Return ResultadoExclusaoLayout.UsuarioNaoEncontrado
        End If

        Dim xDB = Cria_Database(minhaSessao)
        ' An unknown name resolves to 0, which returns RegistroNaoEncontrado below before any
        ' delete is issued.
        Dim id = RetornaId(nome)

        Dim LOG_BANCO_ENTIDADES_EXCLUSAO As Integer
        If minhaSessao.TipoSistema = TiposSistema.AcademiaNet OrElse EhEstacionamentoNet(minhaSessao) Then
            LOG_BANCO_ENTIDADES_EXCLUSAO = 203
        Else
            LOG_BANCO_ENTIDADES_EXCLUSAO = 191
        End If

        If id = 0 Then
            Return ResultadoExclusaoLayout.RegistroNaoEncontrado
        End If

        xDB.Inicia_Delete("boletos_retornos_layouts")
        xDB.Insere_Where("id", id, TiposCampos.Int, "=")

        ' When no row is deleted, the method returns without writing a log entry.
        If xDB.Atualiza() = 0 Then
            Return ResultadoExclusaoLayout.RegistroNaoEncontrado
        End If

        GeraLog(minhaSessao, LOG_BANCO_ENTIDADES_EXCLUSAO, "ID: " & id)

        Return ResultadoExclusaoLayout.OK
    End Function

    ''' <summary>
    ''' Localiza as configurações do Layout do banco de dados
    ''' </summary>
    Public Function Localizar(nome As String, ByRef dados As stuBoletoRetornoLayout) As Boolean
        ' Resolves the name to an id and reads that row, so an unknown name passes 0 to the id
        ' overload.
        Return Localizar(RetornaId(nome), dados)
    End Function

    ''' <summary>
    ''' Updates every row whose name equals nomeAntigo. It does not call ConsisteDados, it does not
    ''' trim either name, and it ignores the result of Atualiza.
    ''' </summary>
    Public Sub AlterarNome(nomeAntigo As String, nome As String)
        Dim xDB As IDBConnection = Cria_Database(minhaSessao)
        xDB.Inicia_Update("boletos_retornos_layouts")
        xDB.Insere_Campo("nome", nome, TiposCampos.VChar)
        xDB.Insere_Where("nome", nomeAntigo, TiposCampos.VChar, "=")
        xDB.Atualiza()
    End Sub

    ''' <summary>
    ''' Reads the file as Windows-1252 text, one key=value pair per line. Keys are compared
    ''' case-insensitively, unknown keys are ignored, and a key that appears again overwrites the
    ''' earlier value.
    ''' </summary>
    Public Function ImportarArquivo(nomeArquivo As String) As ResultadoGravacaoLayout
        Dim dados As stuBoletoRetornoLayout = Nothing

        Using sr = New System.IO.StreamReader(nomeArquivo, ENCODING_WINDOWS_1252)

            While Not sr.EndOfStream

                Dim linha As String
                linha = sr.ReadLine()

                ' The split happens at the first '=', so the value can itself contain '='. For
                ' example, "Nome=A=B" gives the key "Nome" and the value "A=B". The key is not
                ' trimmed, so "NOME =x" matches no case.
                Dim idx = linha.IndexOf("="c)

                ' não é uma linha de configuração válida
                If idx = -1 Then Continue While

                Dim nomeChave, valor As String
                nomeChave = linha.Substring(0, idx)
                valor = linha.Substring(idx + 1)

                Select Case nomeChave.ToUpper

                    Case "NOME"
                        dados.Nome = valor
                        ' Text values longer than 50 characters are cut to their first 50.
                        If dados.Nome.Length > 50 Then
                            dados.Nome = dados.Nome.Substring(0, 50)
                        End If
                    Case "PALAVRAIDENTIFICACAO"
                        dados.IdentificacaoDetalhe = valor
                        If dados.IdentificacaoDetalhe.Length > 50 Then
                            dados.IdentificacaoDetalhe = dados.IdentificacaoDetalhe.Substring(0, 50)
                        End If
                    Case "IDENTIFICACAODETALHEINICIO"
                        ' A number is parsed only when the value has at most 3 characters: "12"
                        ' gives 12, while "1234" leaves the field as it was. When TryParse fails
                        ' it writes 0, so "ab" gives 0, and "-5" parses but is later rejected by
                        ' ConsisteDados.
                        If valor.Length <= 3 Then Integer.TryParse(valor, dados.IdentificacaoDetalheInicio)
                    Case "IDENTIFICACAODETALHETAMANHO"
                        If valor.Length <= 3 Then Integer.TryParse(valor, dados.IdentificacaoDetalheTamanho)

                    Case "CONTANUMEROINICIO"
                        If valor.Length <= 3 Then Integer.TryParse(valor, dados.ContaReceberNumeroInicio)
                    Case "CONTANUMEROTAMANHO"
                        If valor.Length <= 3 Then Integer.TryParse(valor, dados.ContaReceberNumeroTamanho)

                    Case "CONTADATAINICIO"
                        If valor.Length <= 3 Then Integer.TryParse(valor, dados.ContaReceberDataInicio)
                    Case "CONTADATATAMANHO"
                        If valor.Length <= 3 Then Integer.TryParse(valor, dados.ContaReceberDataTamanho)

                    Case "CONTAVALORINTEIROINICIO"
                        If valor.Length <= 3 Then Integer.TryParse(valor, dados.ContaReceberValorInteiroInicio)
                    Case "CONTAVALORINTEIROTAMANHO"
                        If valor.Length <= 3 Then Integer.TryParse(valor, dados.ContaReceberValorInteiroTamanho)

                    Case "CONTAVALORDECIMALINICIO"
                        If valor.Length <= 3 Then Integer.TryParse(valor, dados.ContaReceberValorDecimalInicio)
                    Case "CONTAVALORDECIMALTAMANHO"
                        If valor.Length <= 3 Then Integer.TryParse(valor, dados.ContaReceberValorDecimalTamanho)

                    Case "CONTADATAFORMATO"
                        dados.ContaReceberDataFormato = valor
                        If dados.ContaReceberDataFormato.Length > 50 Then
                            dados.ContaReceberDataFormato = dados.ContaReceberDataFormato.Substring(0, 50)
                        End If
                End Select

            End While

        End Using

        ' Keys missing from the file keep their defaults, which are Nothing for text and 0 for
        ' numbers. A file without NOME therefore fails with NomeVazio, and one without
        ' CONTANUMEROINICIO fails with ContaReceberNumeroInicioInvalido, provided the earlier
        ' checks pass.
        Return SalvarLayout(dados)
    End Function

    ''' <summary>
    ''' Localiza as configurações do Layout do banco de dados
    ''' </summary>
    Private Function Localizar(id As Integer, ByRef dados As stuBoletoRetornoLayout) As Boolean
        Dim xDB As IDBConnection = Cria_Database(minhaSessao)

        ' The id is an Integer, so the concatenated SQL can only contain its digits.
        Dim registros = xDB.RetornaTabela("select * from boletos_retornos_layouts where id = " & id)

        ' When no row is found, dados is left exactly as the caller passed it.
        If registros.Rows.Count = 0 Then
            Return False
        Else
            ' Text columns are read through ToString, so a database null becomes an empty string.
            ' Integer columns are converted implicitly from the row's Object values.
            dados.Id = registros.Rows(0)("id")
            dados.Nome = registros.Rows(0)("nome").ToString

            dados.IdentificacaoDetalhe = registros.Rows(0)("identificacao_detalhe").ToString
            dados.IdentificacaoDetalheInicio = registros.Rows(0)("identificacao_detalhe_ini")
            dados.IdentificacaoDetalheTamanho = registros.Rows(0)("identificacao_detalhe_tam")

            dados.ContaReceberNumeroInicio = registros.Rows(0)("conta_numero_ini")
            dados.ContaReceberNumeroTamanho = registros.Rows(0)("conta_numero_tam")

            dados.ContaReceberDataInicio = registros.Rows(0)("conta_data_ini")
            dados.ContaReceberDataTamanho = registros.Rows(0)("conta_data_tam")
            dados.ContaReceberDataFormato = registros.Rows(0)("conta_data_formato").ToString

            dados.ContaReceberValorInteiroInicio = registros.Rows(0)("conta_valor_int_ini")
            dados.ContaReceberValorInteiroTamanho = registros.Rows(0)("conta_valor_int_tam")

            dados.ContaReceberValorDecimalInicio = registros.Rows(0)("conta_valor_dec_ini")
            dados.ContaReceberValorDecimalTamanho = registros.Rows(0)("conta_valor_dec_tam")

            Return True
        End If
    End Function


    ''' <summary>
    ''' Runs in a fixed order: user, name, name uniqueness, identification text, then each position
    ''' pair. The date format is the only text that may be empty, since it is only screened with
    ''' AntiSQLIn. Positions are required to be positive, and nothing here bounds their size or
    ''' checks them against each other.
    ''' </summary>
    Private Function ConsisteDados(xDB As IDBConnection, dados As stuBoletoRetornoLayout) As ResultadoGravacaoLayout


        Dim usuario = minhaSessao.DadosUsuario

        ' Validation stops here when the session has no user with a positive ID.
        If usuario.ID <= 0 Then
            Return ResultadoGravacaoLayout.UsuarioNaoEncontrado
        End If

        If String.IsNullOrEmpty(dados.Nome) Then
            Return ResultadoGravacaoLayout.NomeVazio
        End If

        If xDB.AntiSQLIn(dados.Nome) Then
            Return ResultadoGravacaoLayout.NomeCaracteresInvalidos
        End If

        ' Excluding the layout's own id lets a save keep its current name while still refusing a
        ' name held by another row.
        xDB.PreparaSelectComando("select id from boletos_retornos_layouts where nome = @nome and id <> @id")
        xDB.Insere_Parametro("@nome", dados.Nome, TiposCampos.VChar)
        xDB.Insere_Parametro("@id", dados.Id, TiposCampos.Int)

        If xDB.RetornaSelectComando().Rows.Count > 0 Then
            Return ResultadoGravacaoLayout.NomeJaExiste
        End If

        If String.IsNullOrEmpty(dados.IdentificacaoDetalhe) Then
            Return ResultadoGravacaoLayout.IdentificacaoDetalheVazio
        End If

        If xDB.AntiSQLIn(dados.IdentificacaoDetalhe) Then
            Return ResultadoGravacaoLayout.IdentificacaoDetalheCaracteresInvalidos
        End If

        If dados.IdentificacaoDetalheInicio <= 0 Then
            Return ResultadoGravacaoLayout.IdentificacaoDetalheInicioInvalido
        End If

        If dados.IdentificacaoDetalheTamanho <= 0 Then
            Return ResultadoGravacaoLayout.IdentificacaoDetalheTamanhoInvalido
        End If

        If dados.ContaReceberNumeroInicio <= 0 Then
            Return ResultadoGravacaoLayout.ContaReceberNumeroInicioInvalido
        End If

        If dados.ContaReceberNumeroTamanho <= 0 Then
            Return ResultadoGravacaoLayout.ContaReceberNumeroTamanhoInvalido
        End If

        If xDB.AntiSQLIn(dados.ContaReceberDataFormato) Then
            Return ResultadoGravacaoLayout.ContaReceberDataFormatoCaracteresInvalidos
        End If

        If dados.ContaReceberDataInicio <= 0 Then
            Return ResultadoGravacaoLayout.ContaReceberDataInicioInvalido
        End If

        If dados.ContaReceberDataTamanho <= 0 Then
            Return ResultadoGravacaoLayout.ContaReceberDataTamanhoInvalido
        End If

        If dados.ContaReceberValorInteiroInicio <= 0 Then
            Return ResultadoGravacaoLayout.ContaReceberValorInteiroInicioInvalido
        End If

        If dados.ContaReceberValorInteiroTamanho <= 0 Then
            Return ResultadoGravacaoLayout.ContaReceberValorInteiroTamanhoInvalido
        End If

        If dados.ContaReceberValorDecimalInicio <= 0 Then
            Return ResultadoGravacaoLayout.ContaReceberValorDecimalInicioInvalido
        End If

        If dados.ContaReceberValorDecimalTamanho <= 0 Then
            Return ResultadoGravacaoLayout.ContaReceberValorDecimalTamanhoInvalido
        End If

        Return ResultadoGravacaoLayout.OK

    End Function

    ''' <summary>
    ''' Returns the id of the first row whose name matches, or 0 when none matches. Save, delete and
    ''' both lookups depend on 0 meaning "not found".
    ''' </summary>
    Private Function RetornaId(nome As String) As Integer
        Dim xDB As IDBConnection = Cria_Database(minhaSessao)

        xDB.PreparaSelectComando("select id from boletos_retornos_layouts where nome = @nome")
        xDB.Insere_Parametro("@nome", nome, TiposCampos.VChar)

        Dim dt = xDB.RetornaSelectComando()

        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)("id")
        Else
            Return 0
        End If
    End Function

End Class
