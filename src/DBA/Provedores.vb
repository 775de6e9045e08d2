Imports System.Data.Common
Imports System.Text.RegularExpressions

Namespace Global.Galnelia.DBA

    ''' <summary>
    ''' Microsoft Access through OLE DB. Parameters are positional ("?"), so the named parameters
    ''' of a prepared SELECT must be given in the order they appear in the SQL. Booleans are
    ''' True/False and dates #yyyy-MM-dd HH:mm:ss#.
    ''' </summary>
    Public Class clsACCESS
        Inherits clsBancoDados

        Public Sub New(ByVal TextoConexao As String)
            MyBase.New(TextoConexao)
        End Sub

        Protected Overrides ReadOnly Property Fabrica As DbProviderFactory
            Get
                Return OleDb.OleDbFactory.Instance
            End Get
        End Property

        Protected Overrides Function MarcadorParametro(ByVal Nome As String) As String
            Return "?"
        End Function

        Public Overrides Function BooleanSQL(ByVal Valor As Boolean) As String
            Return If(Valor, "True", "False")
        End Function

        Public Overrides Function DataSQL(ByVal Data As Date) As String
            Return FormataData(Data, "\#yyyy-MM-dd HH:mm:ss\#")
        End Function

    End Class

    ''' <summary>
    ''' Microsoft SQL Server through SqlClient. Booleans (bit) are 1/0 and dates
    ''' 'yyyyMMdd HH:mm:ss', which SQL Server reads the same whatever its language.
    ''' </summary>
    Public Class clsSQLSERVER
        Inherits clsBancoDados

        Public Sub New(ByVal TextoConexao As String)
            MyBase.New(TextoConexao)
        End Sub

        Protected Overrides ReadOnly Property Fabrica As DbProviderFactory
            Get
                Return SqlClient.SqlClientFactory.Instance
            End Get
        End Property

        Public Overrides Function DataSQL(ByVal Data As Date) As String
            Return FormataData(Data, "\'yyyyMMdd HH:mm:ss\'")
        End Function

    End Class

    ''' <summary>
    ''' Oracle through System.Data.OracleClient. The callers' "@nome" parameters are written
    ''' ":nome" in the SQL and named "nome". Oracle has no boolean type: booleans are NUMBER 1/0,
    ''' as literals and as parameters. Dates are TO_DATE('yyyy-MM-dd HH:mm:ss', ...).
    ''' </summary>
    Public Class clsORACLE
        Inherits clsBancoDados

        Private Shared ReadOnly mParametroArroba As New Regex("(?<![@\w])@(\w+)")

        Public Sub New(ByVal TextoConexao As String)
            MyBase.New(TextoConexao)
        End Sub

        Protected Overrides ReadOnly Property Fabrica As DbProviderFactory
            Get
                Return OracleClient.OracleClientFactory.Instance
            End Get
        End Property

        Protected Overrides Function MarcadorParametro(ByVal Nome As String) As String
            Return ":" & Nome
        End Function

        Protected Overrides Function NomeParametro(ByVal Nome As String) As String
            Return Nome.TrimStart("@"c, ":"c)
        End Function

        Protected Overrides Function AjustaSQL(ByVal SQL As String) As String
            Return mParametroArroba.Replace(SQL, ":$1")
        End Function

        Protected Overrides ReadOnly Property BooleanoComoNumero As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Function DataSQL(ByVal Data As Date) As String
            Return "TO_DATE('" & FormataData(Data, "yyyy-MM-dd HH:mm:ss") & "', 'YYYY-MM-DD HH24:MI:SS')"
        End Function

    End Class

    ''' <summary>
    ''' Oracle through Microsoft's provider: the same as clsORACLE.
    ''' </summary>
    Public Class clsMS_ORACLE
        Inherits clsORACLE

        Public Sub New(ByVal TextoConexao As String)
            MyBase.New(TextoConexao)
        End Sub

    End Class

    ''' <summary>
    ''' Firebird through FirebirdSql.Data.FirebirdClient. Booleans are SMALLINT 1/0, as literals
    ''' and as parameters, and dates are 'yyyy-MM-dd HH:mm:ss', which Firebird converts to
    ''' TIMESTAMP when compared.
    ''' </summary>
    Public Class clsFIREBIRD
        Inherits clsBancoDados

        Public Sub New(ByVal TextoConexao As String)
            MyBase.New(TextoConexao)
        End Sub

        Protected Overrides ReadOnly Property BooleanoComoNumero As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides ReadOnly Property Fabrica As DbProviderFactory
            Get
                Return FirebirdSql.Data.FirebirdClient.FirebirdClientFactory.Instance
            End Get
        End Property

    End Class

End Namespace
