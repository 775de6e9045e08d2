Imports System.Data.Common
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Global.Galnelia.DBA

    ''' <summary>
    ''' The one ADO.NET implementation of IDBConnection, over System.Data.Common. Each engine only
    ''' gives its provider factory and its literal formats (and, where it differs, how a parameter
    ''' is written in SQL). Every operation opens its own connection and closes it before
    ''' returning, so nothing stays open (or locked) between calls.
    ''' </summary>
    Public MustInherit Class clsBancoDados
        Implements IDBConnection

        ''' <summary>
        ''' A value waiting to become a parameter: a field, a WHERE condition or a named parameter.
        ''' </summary>
        Private Class ValorComando
            Public Campo As String
            Public Valor As Object
            Public Tipo As TiposCampos
            Public Operador As String
        End Class

        Private Enum TiposComando As Byte
            Nenhum
            Selecao
            Insercao
            Atualizacao
            Exclusao
            Procedimento
        End Enum

        Private ReadOnly mTextoConexaoOriginal As String
        Private mTextoConexao As String
        Private mTimeOut As Integer = 30

        Private mTipoComando As TiposComando = TiposComando.Nenhum
        Private mAlvo As String = ""
        Private mMaximoRegistros As Integer
        Private ReadOnly mCampos As New List(Of ValorComando)
        Private ReadOnly mCondicoes As New List(Of ValorComando)
        Private ReadOnly mParametros As New List(Of ValorComando)

        Private Shared ReadOnly mPadroesInjecao As New Regex(
            "--|/\*|\*/|;\s*(select|insert|update|delete|drop|alter|create|exec|truncate)\b|\bxp_|\bsp_executesql\b|\bexec(ute)?\s*\(|" &
            "'\s*(or|and)\s+'?[\w ]*'?\s*(=|<|>|like\b)|" &
            "\b(drop|alter|create|truncate)\s+(table|database|view|procedure|index)\b|" &
            "\bdelete\s+from\b|\binsert\s+into\b|\bupdate\s+\w+\s+set\b|\bunion(\s+all)?\s+select\b",
            RegexOptions.IgnoreCase Or RegexOptions.Compiled)

        Protected Sub New(ByVal TextoConexao As String)
            mTextoConexaoOriginal = TextoConexao
        End Sub

#Region " What each engine gives "

        ''' <summary>
        ''' The engine's ADO.NET provider.
        ''' </summary>
        Protected MustOverride ReadOnly Property Fabrica As DbProviderFactory

        Public MustOverride Function BooleanSQL(ByVal Valor As Boolean) As String Implements IDBConnection.BooleanSQL

        Public MustOverride Function DataSQL(ByVal Data As Date) As String Implements IDBConnection.DataSQL

        ''' <summary>
        ''' The connection string handed to the provider. As given, by default.
        ''' </summary>
        Protected Overridable Function PreparaTextoConexao(ByVal Texto As String) As String
            Return Texto
        End Function

        ''' <summary>
        ''' How the generated parameter Nome (letters and digits only) is written in SQL: "@nome" by
        ''' default.
        ''' </summary>
        Protected Overridable Function MarcadorParametro(ByVal Nome As String) As String
            Return "@" & Nome
        End Function

        ''' <summary>
        ''' The ParameterName for a name as the callers write it ("@nome" or "nome") or a
        ''' generated one ("c0"): "@nome" by default.
        ''' </summary>
        Protected Overridable Function NomeParametro(ByVal Nome As String) As String
            Return If(Nome.StartsWith("@"), Nome, "@" & Nome)
        End Function

        ''' <summary>
        ''' The caller's SQL as the engine takes it. As given, by default.
        ''' </summary>
        Protected Overridable Function AjustaSQL(ByVal SQL As String) As String
            Return SQL
        End Function

        ''' <summary>
        ''' True for an engine without a boolean type, whose booleans are numbers 1/0.
        ''' </summary>
        Protected Overridable ReadOnly Property BooleanoComoNumero As Boolean
            Get
                Return False
            End Get
        End Property

#End Region

#Region " Queries "

        Public Property TimeOutResposta As Integer Implements IDBConnection.TimeOutResposta
            Get
                Return mTimeOut
            End Get
            Set(ByVal value As Integer)
                mTimeOut = value
            End Set
        End Property

        Public Function RetornaTabela(ByVal SQL As String, Optional ByVal MaximoRegistros As Integer = 0) As DataTable Implements IDBConnection.RetornaTabela
            Return ExecutaConsulta(SQL, New List(Of ValorComando), MaximoRegistros)
        End Function

        Public Function TemRegistros(ByVal SQL As String, Optional ByVal MaximoRegistros As Integer = 0) As Boolean Implements IDBConnection.TemRegistros
            Using conexao As DbConnection = AbreConexao(),
                  comando As DbCommand = CriaComando(conexao, AjustaSQL(SQL), CommandType.Text),
                  leitor As DbDataReader = comando.ExecuteReader()
                Return leitor.Read()
            End Using
        End Function

        Public Sub PreparaSelectComando(ByVal SQL As String, Optional ByVal MaximoRegistros As Integer = 0) Implements IDBConnection.PreparaSelectComando
            Inicia(TiposComando.Selecao, SQL)
            mMaximoRegistros = MaximoRegistros
        End Sub

        Public Sub Insere_Parametro(ByVal Nome As String, ByVal Valor As Object, ByVal Tipo As TiposCampos) Implements IDBConnection.Insere_Parametro
            mParametros.Add(New ValorComando With {.Campo = Nome, .Valor = Valor, .Tipo = Tipo})
        End Sub

        Public Function RetornaSelectComando() As DataTable Implements IDBConnection.RetornaSelectComando
            Return ExecutaConsulta(mAlvo, mParametros, mMaximoRegistros)
        End Function

        Public Function RetornaUltimoID(ByVal Tabela As String, Optional ByVal Campo As String = "id") As Integer Implements IDBConnection.RetornaUltimoID
            If String.IsNullOrEmpty(Campo) Then Campo = "id"

            Using conexao As DbConnection = AbreConexao(),
                  comando As DbCommand = CriaComando(conexao, "SELECT MAX(" & Campo & ") FROM " & Tabela, CommandType.Text)
                Dim maior As Object = comando.ExecuteScalar()
                If maior Is Nothing OrElse IsDBNull(maior) Then Return 0
                Return CInt(maior)
            End Using
        End Function

#End Region

#Region " Commands "

        Public Sub Inicia_Insert(ByVal Tabela As String) Implements IDBConnection.Inicia_Insert
            Inicia(TiposComando.Insercao, Tabela)
        End Sub

        Public Sub Inicia_Update(ByVal Tabela As String) Implements IDBConnection.Inicia_Update
            Inicia(TiposComando.Atualizacao, Tabela)
        End Sub

        Public Sub Inicia_Delete(ByVal Tabela As String) Implements IDBConnection.Inicia_Delete
            Inicia(TiposComando.Exclusao, Tabela)
        End Sub

        Public Sub Inicia_StoredProcedure(ByVal Nome As String) Implements IDBConnection.Inicia_StoredProcedure
            Inicia(TiposComando.Procedimento, Nome)
        End Sub

        Public Sub Insere_Campo(ByVal Campo As String, ByVal Valor As Object, Optional ByVal Tipo As TiposCampos = TiposCampos.Texto) Implements IDBConnection.Insere_Campo
            mCampos.Add(New ValorComando With {.Campo = Campo, .Valor = Valor, .Tipo = Tipo})
        End Sub

        Public Sub Insere_Where(ByVal Campo As String, ByVal Valor As Object, ByVal Tipo As TiposCampos, Optional ByVal Operador As String = "=") Implements IDBConnection.Insere_Where
            mCondicoes.Add(New ValorComando With {.Campo = Campo, .Valor = Valor, .Tipo = Tipo, .Operador = Operador.Trim()})
        End Sub

        Public Function Atualiza() As Integer Implements IDBConnection.Atualiza
            Dim SQL As New StringBuilder
            Dim valores As New List(Of KeyValuePair(Of String, ValorComando))
            Dim tipoSQL As CommandType = CommandType.Text

            Select Case mTipoComando
                Case TiposComando.Insercao
                    Dim marcadores As New List(Of String)
                    For i As Integer = 0 To mCampos.Count - 1
                        valores.Add(New KeyValuePair(Of String, ValorComando)("c" & i, mCampos(i)))
                        marcadores.Add(MarcadorParametro("c" & i))
                    Next
                    SQL.Append("INSERT INTO ").Append(mAlvo).Append(" (")
                    SQL.Append(String.Join(", ", mCampos.Select(Function(c) c.Campo))).Append(") VALUES (")
                    SQL.Append(String.Join(", ", marcadores)).Append(")")

                Case TiposComando.Atualizacao
                    SQL.Append("UPDATE ").Append(mAlvo).Append(" SET ")
                    For i As Integer = 0 To mCampos.Count - 1
                        If i > 0 Then SQL.Append(", ")
                        SQL.Append(mCampos(i).Campo).Append(" = ").Append(MarcadorParametro("c" & i))
                        valores.Add(New KeyValuePair(Of String, ValorComando)("c" & i, mCampos(i)))
                    Next
                    AcrescentaWhere(SQL, valores)

                Case TiposComando.Exclusao
                    SQL.Append("DELETE FROM ").Append(mAlvo)
                    AcrescentaWhere(SQL, valores)

                Case TiposComando.Procedimento
                    tipoSQL = CommandType.StoredProcedure
                    SQL.Append(mAlvo)
                    For Each parametro As ValorComando In mParametros.Concat(mCampos)
                        valores.Add(New KeyValuePair(Of String, ValorComando)(Nothing, parametro))
                    Next

                Case Else
                    Throw New InvalidOperationException("Atualiza sem Inicia_Insert, Inicia_Update, Inicia_Delete ou Inicia_StoredProcedure.")
            End Select

            Using conexao As DbConnection = AbreConexao(),
                  comando As DbCommand = CriaComando(conexao, SQL.ToString(), tipoSQL)
                For Each item As KeyValuePair(Of String, ValorComando) In valores
                    ' Key is the generated name (c0, w0...); Nothing for the caller's own names.
                    Dim nome As String = NomeParametro(If(item.Key, item.Value.Campo))
                    comando.Parameters.Add(CriaParametro(nome, item.Value.Valor, item.Value.Tipo))
                Next
                Return comando.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>
        ''' Appends the WHERE of the conditions (joined with AND) and their parameters w0, w1...
        ''' </summary>
        Private Sub AcrescentaWhere(ByVal SQL As StringBuilder, ByVal valores As List(Of KeyValuePair(Of String, ValorComando)))
            For i As Integer = 0 To mCondicoes.Count - 1
                Dim condicao As ValorComando = mCondicoes(i)
                SQL.Append(If(i = 0, " WHERE ", " AND ")).Append(condicao.Campo)

                If condicao.Valor Is Nothing OrElse IsDBNull(condicao.Valor) Then
                    If condicao.Operador = "=" Then
                        SQL.Append(" IS NULL")
                        Continue For
                    ElseIf condicao.Operador = "<>" OrElse condicao.Operador = "!=" Then
                        SQL.Append(" IS NOT NULL")
                        Continue For
                    End If
                End If

                SQL.Append(" ").Append(condicao.Operador).Append(" ").Append(MarcadorParametro("w" & i))
                valores.Add(New KeyValuePair(Of String, ValorComando)("w" & i, condicao))
            Next
        End Sub

#End Region

#Region " Text helpers "

        Public Function AntiSQLIn(ByVal Texto As String) As Boolean Implements IDBConnection.AntiSQLIn
            If String.IsNullOrEmpty(Texto) Then Return False
            Return mPadroesInjecao.IsMatch(Texto)
        End Function

        Public Function CorrigeAspasSQL(ByVal Texto As String) As String Implements IDBConnection.CorrigeAspasSQL
            If Texto Is Nothing Then Return ""
            Return Texto.Replace("'", "''")
        End Function

        ''' <summary>
        ''' Data formatted with the invariant culture (so ":" and "-" stay as written), whole
        ''' seconds.
        ''' </summary>
        Protected Shared Function FormataData(ByVal Data As Date, ByVal Formato As String) As String
            Return Data.ToString(Formato, Globalization.CultureInfo.InvariantCulture)
        End Function

#End Region

#Region " Plumbing "

        Private Sub Inicia(ByVal Tipo As TiposComando, ByVal Alvo As String)
            mTipoComando = Tipo
            mAlvo = Alvo
            mMaximoRegistros = 0
            mCampos.Clear()
            mCondicoes.Clear()
            mParametros.Clear()
        End Sub

        ''' <summary>
        ''' Builds the provider parameter: Nothing, DBNull, and an empty text for a type other than
        ''' text, are NULL; dates lose their fraction of a second, so that a date written through a
        ''' parameter equals the DataSQL literal of the same date.
        ''' </summary>
        Private Function CriaParametro(ByVal Nome As String, ByVal Valor As Object, ByVal Tipo As TiposCampos) As DbParameter
            Dim parametro As DbParameter = Fabrica.CreateParameter()
            Dim nulo As Boolean = Valor Is Nothing OrElse IsDBNull(Valor) OrElse
                (Tipo <> TiposCampos.Texto AndAlso TypeOf Valor Is String AndAlso CStr(Valor) = "")

            parametro.ParameterName = Nome
            Select Case Tipo
                Case TiposCampos.Int
                    If nulo Then
                        parametro.DbType = DbType.Int32
                    Else
                        Dim numero As Long = CLng(Valor)
                        If numero >= Integer.MinValue AndAlso numero <= Integer.MaxValue Then
                            parametro.DbType = DbType.Int32
                            Valor = CInt(numero)
                        Else
                            parametro.DbType = DbType.Int64
                            Valor = numero
                        End If
                    End If
                Case TiposCampos.Boolean
                    If BooleanoComoNumero Then
                        parametro.DbType = DbType.Int16
                        If Not nulo Then Valor = If(CBool(Valor), 1S, 0S)
                    Else
                        parametro.DbType = DbType.Boolean
                        If Not nulo Then Valor = CBool(Valor)
                    End If
                Case TiposCampos.Data
                    parametro.DbType = DbType.DateTime
                    If Not nulo Then
                        Dim data As Date = CDate(Valor)
                        Valor = New Date(data.Ticks - data.Ticks Mod TimeSpan.TicksPerSecond, data.Kind)
                    End If
                Case TiposCampos.Flutuante
                    parametro.DbType = DbType.Double
                    If Not nulo Then Valor = CDbl(Valor)
                Case TiposCampos.Binario
                    parametro.DbType = DbType.Binary
                Case Else
                    parametro.DbType = DbType.String
                    If Not nulo Then Valor = CStr(Valor)
            End Select
            parametro.Value = If(nulo, DBNull.Value, Valor)

            Return parametro
        End Function

        Private Function AbreConexao() As DbConnection
            If mTextoConexao Is Nothing Then mTextoConexao = PreparaTextoConexao(mTextoConexaoOriginal)

            Dim conexao As DbConnection = Fabrica.CreateConnection()
            Try
                conexao.ConnectionString = mTextoConexao
                conexao.Open()
            Catch
                conexao.Dispose()
                Throw
            End Try
            Return conexao
        End Function

        Private Function CriaComando(ByVal Conexao As DbConnection, ByVal SQL As String, ByVal Tipo As CommandType) As DbCommand
            Dim comando As DbCommand = Fabrica.CreateCommand()
            comando.Connection = Conexao
            comando.CommandText = SQL
            comando.CommandType = Tipo
            comando.CommandTimeout = mTimeOut
            Return comando
        End Function

        ''' <summary>
        ''' Runs a SELECT with the caller's named parameters, reading at most MaximoRegistros rows
        ''' (all when 0).
        ''' </summary>
        Private Function ExecutaConsulta(ByVal SQL As String, ByVal Parametros As List(Of ValorComando), ByVal MaximoRegistros As Integer) As DataTable
            Dim tabela As New DataTable

            Using conexao As DbConnection = AbreConexao(),
                  comando As DbCommand = CriaComando(conexao, AjustaSQL(SQL), CommandType.Text),
                  adaptador As DbDataAdapter = Fabrica.CreateDataAdapter()
                For Each parametro As ValorComando In Parametros
                    comando.Parameters.Add(CriaParametro(NomeParametro(parametro.Campo), parametro.Valor, parametro.Tipo))
                Next
                adaptador.SelectCommand = comando
                adaptador.Fill(0, Math.Max(MaximoRegistros, 0), tabela)
            End Using

            Return tabela
        End Function

#End Region

    End Class

End Namespace
