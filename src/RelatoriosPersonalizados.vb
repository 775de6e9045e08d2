Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.IO
Imports System.Text.RegularExpressions
Imports Galnelia.DBA
Imports Stimulsoft.Report
Imports Stimulsoft.Report.Dictionary

''' <summary>
''' Stores, loads and deletes user-defined reports, each made of a name, a SELECT command with its
''' named parameters, and a Stimulsoft layout kept as bytes. Salvar validates through
''' ConsistirDados, writes the report row, logs the action, then replaces the parameter rows.
''' Localizar reads the row back and rebuilds DadosSql, which re-parses the parameters and runs the
''' query to learn its columns; stored parameter types are then laid over it. EditarMrt opens the
''' Stimulsoft designer with a data source built from those columns and writes the edited layout
''' back into the same data object. All writes share one connection object, so each command must be
''' built with Inicia_*, then Insere_*, then Atualiza, before the next one starts.
''' </summary>
Public Class RelatoriosPersonalizados

    Private _sessao As Sessao
    ''' <summary>
    ''' Shared by every method here and holding the command being built, so two commands must never
    ''' be interleaved on it.
    ''' </summary>
    Private _conexao As DBA.IDBConnection

    ''' <summary>
    ''' Adicionar, Editar and Excluir are 0, 1 and 2, and RetornarIdLog adds these values to a
    ''' per-system base.
    ''' </summary>
    Private Enum TipoLogAcao As Byte
        Adicionar
        Editar
        Excluir
    End Enum

    Public Sub New(sessao As Sessao)
        _sessao = sessao
        _conexao = Cria_Database(_sessao)
    End Sub

    ''' <summary>
    ''' Returns the first failed validation code without touching the database; otherwise it saves,
    ''' logs and replaces the parameters, then returns OK. Exceptions are rethrown unchanged.
    ''' </summary>
    Public Function Salvar(dadosRelatorio As DadosRelatorioPersonalizado) As ResultadoGravacaoRelatorioPersonalizado
        Dim resultadoConsistencia = Me.ConsistirDados(dadosRelatorio)

        If resultadoConsistencia <> ResultadoGravacaoRelatorioPersonalizado.OK Then
            Return resultadoConsistencia
        End If

        Try
            ' An Id above zero means an existing record, so it becomes an UPDATE filtered by id;
            ' zero or less inserts a new row.
            If dadosRelatorio.Id > 0 Then
                _conexao.Inicia_Update("rel_personalizados")
                _conexao.Insere_Where("id", dadosRelatorio.Id, TiposCampos.Int, "=")
            Else
                _conexao.Inicia_Insert("rel_personalizados")
            End If

            _conexao.Insere_Campo("nome", dadosRelatorio.Nome.Trim(), TiposCampos.Varchar)
            _conexao.Insere_Campo("sql", dadosRelatorio.DadosSql.ComandoSql, TiposCampos.Varchar)
            _conexao.Insere_Campo("arquivo_mrt", dadosRelatorio.ArquivoMrt, TiposCampos.Binario)
            _conexao.Atualiza()

            If dadosRelatorio.Id > 0 Then
                GeraLog(_sessao, Me.RetornarIdLog(TipoLogAcao.Editar), "ID " & dadosRelatorio.Id)
            Else
                ' The new id is read back by name, which works because ConsistirDados has already
                ' rejected names used by another record.
                dadosRelatorio.Id = Me.RetornarId(dadosRelatorio.Nome)
                GeraLog(_sessao, Me.RetornarIdLog(TipoLogAcao.Adicionar), "ID " & dadosRelatorio.Id)
            End If

            ' Runs after the id is known, since the parameter rows are keyed by the report id.
            Me.AtualizarParametros(dadosRelatorio)

            Return resultadoConsistencia

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Checks that the id exists first, so a missing record gives RegistroNaoEncontrado instead of
    ''' a silent delete.
    ''' </summary>
    Public Function Excluir(relatorioId As Integer) As ResultadoExclusaoRelatorioPersonalizado
        Try
            If Not _conexao.TemRegistros("SELECT id FROM rel_personalizados where id = " & relatorioId.ToString(), 0) Then
                Return ResultadoExclusaoRelatorioPersonalizado.RegistroNaoEncontrado
            End If

            ' Parameter rows are removed before the report row, so no parameter row is left
            ' pointing at a deleted id.
            Me.ExcluirParametros(relatorioId)

            _conexao.Inicia_Delete("rel_personalizados")
            _conexao.Insere_Where("id", relatorioId, TiposCampos.Int, "=")
            _conexao.Atualiza()

            GeraLog(_sessao, Me.RetornarIdLog(TipoLogAcao.Excluir), "ID " & relatorioId)

            Return ResultadoExclusaoRelatorioPersonalizado.OK
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Fills the caller's object instead of returning a new one; on False, nothing in it has been
    ''' changed.
    ''' </summary>
    Public Function Localizar(id As Integer, dados As DadosRelatorioPersonalizado) As Boolean
        Try
            _conexao.PreparaSelectComando("select * from rel_personalizados where id = @id", 0)
            _conexao.Insere_Parametro("@id", id, TiposCampos.Int)

            Using dbResult = _conexao.RetornaSelectComando()
                If dbResult.Rows.Count > 0 Then
                    dados.Id = CInt(dbResult.Rows(0)("id"))
                    dados.Nome = dbResult.Rows(0)("nome").ToString()
                    dados.ArquivoMrt = DirectCast(dbResult.Rows(0)("arquivo_mrt"), Byte())

                    dados.DadosSql = New DadosSql(_sessao)
                    ' Re-parses the stored command, which also runs it to rebuild Colunas. Its
                    ' error text is not checked, and on failure the command, columns and
                    ' parameters are left empty.
                    dados.DadosSql.InformarComandoSql(dbResult.Rows(0)("sql").ToString())

                    ' Must come after InformarComandoSql, because it only updates types for
                    ' parameters that re-parsing produced.
                    Me.LocalizarParametros(dados)

                    Return True
                End If
            End Using

            Return False
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function RetornarId(nome As String) As Integer
        Try
            _conexao.PreparaSelectComando("select id from rel_personalizados where nome = @nome", 0)
            _conexao.Insere_Parametro("@nome", nome, TiposCampos.Varchar)

            Using dbResult = _conexao.RetornaSelectComando()
                If dbResult.Rows.Count > 0 Then
                    Return dbResult.Rows(0)("id")
                End If
            End Using

            ' Nothing converts to 0 for an Integer return, so a name that isn't found gives 0.
            Return Nothing
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty string on success, or a translated message when no SQL command is set, in
    ''' which case the designer never opens and ArquivoMrt is unchanged.
    ''' </summary>
    Public Function EditarMrt(dados As DadosRelatorioPersonalizado) As String
        If String.IsNullOrEmpty(dados.DadosSql.ComandoSql) Then
            Return _sessao.TraduzPalavra("Configure o", False, False) & " " & _sessao.TraduzPalavra("Comando SQL", False, False) & " " & _sessao.TraduzPalavra("corretamente", False, False)
        End If

        ' These are global Stimulsoft options, so they also affect any other designer opened later
        ' in the process.
        StiOptions.Designer.DontAskSaveReport = True
        StiOptions.Designer.PreviewReportVisible = False
        StiOptions.Designer.HtmlPreviewReportVisible = False
        StiOptions.Designer.CodeTabVisible = False

        Using report = New StiReport()
            ' Without a saved layout, the designer starts from an empty report.
            If dados.ArquivoMrt IsNot Nothing Then
                report.Load(dados.ArquivoMrt)
            End If

            Using stiData = New StiDataTableSource("FonteDeDados", "FonteDeDados")
                For Each coluna In dados.DadosSql.Colunas

                    Dim t As Type = Nothing

                    ' Maps each detected column type to a .NET type for the designer. Types not
                    ' listed here, such as Binario, leave t as Nothing.
                    Select Case coluna.Tipo
                        Case TiposCampos.Varchar
                            t = GetType(String)
                        Case TiposCampos.DataHora
                            t = GetType(DateTime)
                        Case TiposCampos.Int
                            t = GetType(Integer)
                        Case TiposCampos.Decimal
                            t = GetType(Double)
                        Case TiposCampos.Logico
                            t = GetType(Boolean)
                    End Select

                    stiData.Columns.Add(coluna.Nome, t)
                Next

                ' Removing existing sources means the layout always sees exactly one source,
                ' FonteDeDados, holding the current query's columns.
                report.Dictionary.DataSources.Clear()
                report.Dictionary.DataSources.Add(stiData)

                'Abre o Designer para edicao do Mrt
                report.Design(True)

                Using memoryStream = New MemoryStream()
                    report.Save(memoryStream)
                    ' Sizes the array to the stream length; for example, a 2048-byte stream gives
                    ' indexes 0 to 2047, and the position is reset to 0 before copying.
                    ReDim dados.ArquivoMrt(CInt(memoryStream.Length) - 1)
                    memoryStream.Position = 0
                    memoryStream.Read(dados.ArquivoMrt, 0, CInt(memoryStream.Length))
                End Using
            End Using
        End Using

        Return String.Empty
    End Function

    ''' <summary>
    ''' Checks run in order and the first failure wins: id exists, name present, name passes
    ''' AntiSQLIn, SQL present, layout present, name unused.
    ''' </summary>
    Private Function ConsistirDados(dados As DadosRelatorioPersonalizado) As ResultadoGravacaoRelatorioPersonalizado
        If dados.Id > 0 AndAlso _conexao.TemRegistros("SELECT id FROM rel_personalizados where id = " & dados.Id.ToString(), 0) = False Then
            Return ResultadoGravacaoRelatorioPersonalizado.RegistroNaoEncontrado
        End If

        If String.IsNullOrWhiteSpace(dados.Nome) Then
            Return ResultadoGravacaoRelatorioPersonalizado.NomeVazio
        End If

        If _conexao.AntiSQLIn(dados.Nome) = True Then
            Return ResultadoGravacaoRelatorioPersonalizado.NomeCaracteresInvalidos
        End If

        If dados.DadosSql Is Nothing OrElse String.IsNullOrWhiteSpace(dados.DadosSql.ComandoSql) Then
            Return ResultadoGravacaoRelatorioPersonalizado.SqlVazio
        End If

        If dados.ArquivoMrt Is Nothing Then
            Return ResultadoGravacaoRelatorioPersonalizado.LayoutRelatorioNaoConfigurado
        End If

        ' Excludes the record's own id so an update can keep its name. For a new record, Id is 0,
        ' so any existing row with that name counts.
        _conexao.PreparaSelectComando("select id from rel_personalizados where nome = @nome and id <> @id", 0)
        _conexao.Insere_Parametro("@nome", dados.Nome, TiposCampos.Varchar)
        _conexao.Insere_Parametro("@id", dados.Id, TiposCampos.Int)

        Using dbResult = _conexao.RetornaSelectComando()
            If dbResult.Rows.Count > 0 Then
                Return ResultadoGravacaoRelatorioPersonalizado.NomeJaExiste
            End If
        End Using

        Return ResultadoGravacaoRelatorioPersonalizado.OK
    End Function

    Private Sub LocalizarParametros(dados As DadosRelatorioPersonalizado)
        _conexao.PreparaSelectComando("select nome, tipo from rel_personalizados_parametros where rel_personalizado_id = @id", 0)
        _conexao.Insere_Parametro("@id", dados.Id, TiposCampos.Int)

        Using dbResult = _conexao.RetornaSelectComando()
            For Each row As DataRow In dbResult.Rows
                ' Matches by exact name. A stored parameter that no longer appears in the command
                ' is ignored.
                Dim localizado = dados.DadosSql.Parametros.FirstOrDefault(Function(x) x.Nome = row("nome").ToString())

                If localizado IsNot Nothing Then
                    localizado.Tipo = CByte(row("tipo"))
                End If
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Log id is the system base plus the action value; for example, Ponto with Editar gives 176 +
    ''' 1 = 177. Any system not listed gives 0.
    ''' </summary>
    Private Function RetornarIdLog(tipolog As TipoLogAcao) As Integer
        Dim logTipo As Integer = 0

        Select Case _sessao.TipoSistema
            Case TiposSistema.Ponto
                logTipo = 176 + tipolog
            Case TiposSistema.Academia
                logTipo = 204 + tipolog
            Case TiposSistema.Inner
                logTipo = 192 + tipolog
            Case TiposSistema.Frota
                logTipo = 207 + tipolog
        End Select

        Return logTipo
    End Function

    ''' <summary>
    ''' Replaces rather than merges: all parameter rows for the id are deleted and one row is
    ''' inserted per current parameter, so removed parameters disappear.
    ''' </summary>
    Private Sub AtualizarParametros(dadosRelatorio As DadosRelatorioPersonalizado)
        Me.ExcluirParametros(dadosRelatorio.Id)

        For Each parametro In dadosRelatorio.DadosSql.Parametros
            _conexao.Inicia_Insert("rel_personalizados_parametros")
            _conexao.Insere_Campo("rel_personalizado_id", dadosRelatorio.Id, TiposCampos.Int)
            _conexao.Insere_Campo("nome", parametro.Nome, TiposCampos.Varchar)
            ' The type is stored as its byte value in an Int field, and LocalizarParametros reads
            ' it back with CByte.
            _conexao.Insere_Campo("tipo", CByte(parametro.Tipo), TiposCampos.Int)
            _conexao.Atualiza()
        Next
    End Sub

    Private Sub ExcluirParametros(relatorioId As Integer)
        _conexao.Inicia_Delete("rel_personalizados_parametros")
        _conexao.Insere_Where("rel_personalizado_id", relatorioId, TiposCampos.Int, "=")
        _conexao.Atualiza()
    End Sub

#Region "Classes"
    Public Class DadosRelatorioPersonalizado

        Public Property Id As Integer

        Public Property Nome As String

        Public Property DadosSql As DadosSql

        Public Property ArquivoMrt As Byte()

    End Class

    ''' <summary>
    ''' Holds a SQL command together with the parameters and result columns derived from it. Both
    ''' lists are only rebuilt through InformarComandoSql.
    ''' </summary>
    Public Class DadosSql
        Private _sessao As Sessao
        Private _comandoSql As String
        Private _colunas As List(Of Coluna)
        Private _parametros As List(Of Coluna)

        Public ReadOnly Property ComandoSql As String
            Get
                Return Me._comandoSql
            End Get
        End Property

        Public ReadOnly Property Colunas As List(Of Coluna)
            Get
                Return Me._colunas
            End Get
        End Property

        Public ReadOnly Property Parametros As List(Of Coluna)
            Get
                Return Me._parametros
            End Get
        End Property

        Public Sub New(sessao As Sessao)
            Me._colunas = New List(Of Coluna)
            Me._parametros = New List(Of Coluna)
            Me._sessao = sessao
        End Sub

        ''' <summary>
        ''' Parameters are parsed first, then columns are detected only if that succeeded. Any error
        ''' clears the command and both lists and returns the translated message; success returns an
        ''' empty string.
        ''' </summary>
        Public Function InformarComandoSql(comandoSql As String) As String
            Me._comandoSql = comandoSql.Trim()

            Dim retorno = Me.PreencherParametros()

            If String.IsNullOrEmpty(retorno) Then
                retorno = Me.PreencherColunas()
            End If

            If Not String.IsNullOrEmpty(retorno) Then
                Me._comandoSql = Nothing
                Me._colunas.Clear()
                Me.Parametros.Clear()
            End If

            Return retorno
        End Function

        ''' <summary>
        ''' Changes only the first parameter with that name. PreencherParametros already rejects
        ''' duplicate names, so there is at most one.
        ''' </summary>
        Public Sub DefinirTipoParametro(nome As String, tipo As TiposCampos)
            For Each parametro In Me._parametros
                If parametro.Nome = nome Then
                    parametro.Tipo = tipo
                    Exit For
                End If
            Next
        End Sub

        ''' <summary>
        ''' The old list is kept aside so that parameters still present after re-parsing keep their
        ''' earlier type. New ones default to Varchar.
        ''' </summary>
        Private Function PreencherParametros() As String
            Dim parametros = Me._parametros
            ' Captures a word after @ that is followed by optional closing parentheses and then
            ' whitespace or the end of the text. For example, "where id = @id)" yields the name
            ' id.
            Dim look As Text.RegularExpressions.Regex = New Text.RegularExpressions.Regex("@(\w+)(\)*(\s|$))")
            Me._parametros = New List(Of Coluna)

            For Each parametro As Match In look.Matches(Me._comandoSql)
                ' Names longer than 100 characters are cut to their first 100.
                Dim coluna = New Coluna() With {.Nome = Left(parametro.Groups(1).Value, 100), .Tipo = TiposCampos.Varchar}

                Dim jaPreenchido = parametros.FirstOrDefault(Function(x) x.Nome = coluna.Nome)

                If jaPreenchido IsNot Nothing Then
                    coluna.Tipo = jaPreenchido.Tipo
                End If

                Me._parametros.Add(coluna)
            Next

            ' Each occurrence counts separately, so a command that uses the same @name twice is
            ' rejected.
            If Me._parametros.GroupBy(Function(x) x.Nome).Any(Function(x) x.Count > 1) Then
                Return Me._sessao.TraduzPalavra("Os parâmetros devem possuir nomes diferentes", False, False)
            End If

            Return String.Empty
        End Function

        ''' <summary>
        ''' Detects the result columns by running the command on a separate connection, with every
        ''' parameter bound to DBNull and typed as stored. Any exception is turned into the generic
        ''' invalid-command message.
        ''' </summary>
        Private Function PreencherColunas() As String
            Dim erroConsistencia As String = ConsistirComandoSql(Me._comandoSql)

            If Not (erroConsistencia = String.Empty) Then
                Return erroConsistencia
            End If

            Try
                Dim db As DBA.IDBConnection = modPUBLICO.Cria_Database(Me._sessao)

                db.PreparaSelectComando(Me._comandoSql, 1)
                Me._colunas = New List(Of Coluna)

                For Each parametro In Me._parametros
                    db.Insere_Parametro("@" & parametro.Nome, DBNull.Value, parametro.Tipo)
                Next

                Using result As DataTable = db.RetornaSelectComando()
                    For Each dbColumn As DataColumn In result.Columns
                        Dim coluna = New Coluna() With {.Nome = dbColumn.ColumnName}
                        ' Unlisted column types leave Tipo at the enum's default value.
                        Select Case dbColumn.DataType
                            Case GetType(String)
                                coluna.Tipo = TiposCampos.Varchar
                            Case GetType(Boolean)
                                coluna.Tipo = TiposCampos.Logico
                            Case GetType(DateTime)
                                coluna.Tipo = TiposCampos.DataHora
                            Case GetType(Byte())
                                coluna.Tipo = TiposCampos.Binario
                            Case GetType(Long), GetType(Integer), GetType(Short), GetType(Byte), GetType(ULong), GetType(UInteger), GetType(UShort), GetType(SByte)
                                coluna.Tipo = TiposCampos.Int
                            Case GetType(Decimal), GetType(Double), GetType(Single)
                                coluna.Tipo = TiposCampos.Decimal
                        End Select

                        Me._colunas.Add(coluna)
                    Next
                End Using
            Catch ex As Exception
                erroConsistencia = Me._sessao.TraduzPalavra("O comando SQL informado é inválido", False, False)
            End Try

            Return erroConsistencia
        End Function

        ''' <summary>
        ''' Checks each line separately. A line fails if it contains GO with whitespace on both
        ''' sides or contains a semicolon, and the whole command fails unless it starts with select,
        ''' ignoring case and leading spaces.
        ''' </summary>
        Private Function ConsistirComandoSql(comandoSql As String) As String
            Dim look As Text.RegularExpressions.Regex = New Text.RegularExpressions.Regex("\sGO\s", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' Splits only on Environment.NewLine, so lines separated by other line endings are
            ' checked as a single line.
            For Each linha As String In comandoSql.Split(New String() {Environment.NewLine}, StringSplitOptions.None)
                'se o comando conter GO então é inválido
                'se o comando não começar com SELECT então é inválido
                'se o comando conter ponto-e-vírgula então é inválido

                If Not look.Matches(linha).Count > 0 AndAlso comandoSql.Trim().ToLower().StartsWith("select") AndAlso Not linha.Contains(";") Then
                    'comando aceito
                    Continue For
                End If

                ' Reached as soon as any one line fails, so later lines are not checked.
                Return Me._sessao.TraduzPalavra("O comando SQL informado é inválido", False, False)
            Next

            Return String.Empty
        End Function

        Public Class Coluna
            Public Property Nome As String
            Public Property Tipo As TiposCampos

        End Class
    End Class
#End Region

    ''' <summary>
    ''' OK is the only value on which Salvar writes anything. Each other value names the first check
    ''' in ConsistirDados that failed.
    ''' </summary>
    Public Enum ResultadoGravacaoRelatorioPersonalizado
        OK
        NomeVazio
        NomeCaracteresInvalidos
        NomeJaExiste
        SqlVazio
        LayoutRelatorioNaoConfigurado
        RegistroNaoEncontrado
    End Enum

    Public Enum ResultadoExclusaoRelatorioPersonalizado
        OK
        RegistroNaoEncontrado
    End Enum
End Class
