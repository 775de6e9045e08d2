Namespace Global.Galnelia.DBA

    ''' <summary>
    ''' One database of the system, whatever its engine. Each call opens its own connection and
    ''' closes it before returning. A command is built in steps: Inicia_Insert, Inicia_Update,
    ''' Inicia_Delete or Inicia_StoredProcedure, then Insere_Campo / Insere_Where /
    ''' Insere_Parametro in any order, then Atualiza; or PreparaSelectComando, Insere_Parametro and
    ''' RetornaSelectComando. Values always travel as parameters.
    ''' </summary>
    Public Interface IDBConnection

        ''' <summary>
        ''' Command timeout, in seconds, of every command run from now on. 30 by default.
        ''' </summary>
        Property TimeOutResposta As Integer

        ''' <summary>
        ''' Runs SQL and returns its rows: all when MaximoRegistros is 0, at most MaximoRegistros
        ''' otherwise.
        ''' </summary>
        Function RetornaTabela(ByVal SQL As String, Optional ByVal MaximoRegistros As Integer = 0) As DataTable

        ''' <summary>
        ''' True when SQL returns at least one row. MaximoRegistros is accepted and not needed: only
        ''' the first row is read.
        ''' </summary>
        Function TemRegistros(ByVal SQL As String, Optional ByVal MaximoRegistros As Integer = 0) As Boolean

        ''' <summary>
        ''' Starts a SELECT with named parameters (@nome), given afterwards with Insere_Parametro.
        ''' MaximoRegistros as in RetornaTabela.
        ''' </summary>
        Sub PreparaSelectComando(ByVal SQL As String, Optional ByVal MaximoRegistros As Integer = 0)

        ''' <summary>
        ''' Adds a named parameter ("@nome") to the prepared SELECT or to the stored procedure.
        ''' Nothing or DBNull is NULL.
        ''' </summary>
        Sub Insere_Parametro(ByVal Nome As String, ByVal Valor As Object, ByVal Tipo As TiposCampos)

        ''' <summary>
        ''' Runs the SELECT of PreparaSelectComando with its parameters.
        ''' </summary>
        Function RetornaSelectComando() As DataTable

        ''' <summary>
        ''' Starts an INSERT into Tabela; fields are added with Insere_Campo.
        ''' </summary>
        Sub Inicia_Insert(ByVal Tabela As String)

        ''' <summary>
        ''' Starts an UPDATE of Tabela. Without Insere_Where it changes every row.
        ''' </summary>
        Sub Inicia_Update(ByVal Tabela As String)

        ''' <summary>
        ''' Starts a DELETE from Tabela. Without Insere_Where it deletes every row.
        ''' </summary>
        Sub Inicia_Delete(ByVal Tabela As String)

        ''' <summary>
        ''' Starts a call of the stored procedure Nome. Its arguments are the parameters of
        ''' Insere_Parametro and the fields of Insere_Campo (as "@campo").
        ''' </summary>
        Sub Inicia_StoredProcedure(ByVal Nome As String)

        ''' <summary>
        ''' Sets a field of the INSERT or UPDATE. Nothing or DBNull is NULL; an empty text is NULL
        ''' for every type but text. Without Tipo the value is text.
        ''' </summary>
        Sub Insere_Campo(ByVal Campo As String, ByVal Valor As Object, Optional ByVal Tipo As TiposCampos = TiposCampos.Texto)

        ''' <summary>
        ''' Adds "Campo Operador value" to the WHERE of the UPDATE or DELETE; several are joined
        ''' with AND. A NULL value with "=" or "&lt;&gt;" becomes IS NULL / IS NOT NULL.
        ''' </summary>
        Sub Insere_Where(ByVal Campo As String, ByVal Valor As Object, ByVal Tipo As TiposCampos, Optional ByVal Operador As String = "=")

        ''' <summary>
        ''' Runs the INSERT, UPDATE, DELETE or stored procedure and returns the rows affected. The
        ''' command is kept, so a second call runs it again.
        ''' </summary>
        Function Atualiza() As Integer

        ''' <summary>
        ''' True when Texto looks like SQL injection: a comment (--, /*), a statement separator
        ''' (;), an extended procedure (xp_), a quote followed by OR/AND and a comparison, or a
        ''' statement such as DROP TABLE, DELETE FROM, INSERT INTO, UNION SELECT. Nothing is safe.
        ''' </summary>
        Function AntiSQLIn(ByVal Texto As String) As Boolean

        ''' <summary>
        ''' The engine's literal for a boolean, to be written into SQL text.
        ''' </summary>
        Function BooleanSQL(ByVal Valor As Boolean) As String

        ''' <summary>
        ''' The engine's literal for a date and time (to the second), delimiters included.
        ''' </summary>
        Function DataSQL(ByVal Data As Date) As String

        ''' <summary>
        ''' Texto with each single quote doubled; Nothing gives "".
        ''' </summary>
        Function CorrigeAspasSQL(ByVal Texto As String) As String

        ''' <summary>
        ''' The largest Campo of Tabela ("id" when Campo is empty), 0 when the table is empty.
        ''' </summary>
        Function RetornaUltimoID(ByVal Tabela As String, Optional ByVal Campo As String = "id") As Integer

    End Interface

End Namespace
