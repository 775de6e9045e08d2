' STAND-IN for System.Data.SqlServerCe (SQL Server Compact), which can't be had on Linux. It holds
' only the members Galnelia.DBA.clsSQLCE calls, and hands them on to SQLite through Mono's
' Mono.Data.Sqlite: the file named by Data Source is opened as a SQLite 3 database (created when
' missing), every other key of the SQL CE connection string (Password, Max Database Size...) is
' dropped, the SQL function ucase is registered, and a + next to a quoted text literal is handed on
' as || (SQLite's text join), so the library's SQL runs unchanged.
' Types: columns declared BOOLEAN come back as Boolean and DATETIME as DateTime (Mono.Data.Sqlite
' maps by the declared type). Booleans are stored as 1/0; dates as text 'yyyy-MM-dd HH:mm:ss'
' (ISO8601, which Mono.Data.Sqlite writes as "yyyy-MM-dd HH:mm:ss.FFFFFFF", so whole seconds, as
' clsSQLCE sends them, are stored exactly as the literals of clsSQLCE.DataSQL and compare with them).
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.SqlServerCe

    ''' <summary>
    ''' Creates SQLite objects in place of the SQL CE ones. The first use registers ucase.
    ''' </summary>
    Public NotInheritable Class SqlCeProviderFactory
        Inherits DbProviderFactory

        Public Shared ReadOnly Instance As New SqlCeProviderFactory

        Shared Sub New()
            SqliteFunction.RegisterFunction(GetType(FuncaoUCase))
        End Sub

        Private Sub New()
        End Sub

        Public Overrides Function CreateConnection() As DbConnection
            Return New SqliteConnection
        End Function

        Public Overrides Function CreateCommand() As DbCommand
            Return New SqlCeCommand
        End Function

        Public Overrides Function CreateDataAdapter() As DbDataAdapter
            Return New SqliteDataAdapter
        End Function

        Public Overrides Function CreateParameter() As DbParameter
            Return New SqliteParameter
        End Function

        ''' <summary>
        ''' The builder turns a SQL CE connection string into a SQLite one: setting its
        ''' ConnectionString keeps only Data Source, and adds Version=3 and DateTimeFormat=ISO8601.
        ''' </summary>
        Public Overrides Function CreateConnectionStringBuilder() As DbConnectionStringBuilder
            Return New SqlCeConnectionStringBuilder
        End Function

    End Class

    ''' <summary>
    ''' Every keyword but Data Source (or DataSource) is dropped as it is set. On Linux the
    ''' backslashes of a Windows-style path become slashes.
    ''' </summary>
    Public NotInheritable Class SqlCeConnectionStringBuilder
        Inherits DbConnectionStringBuilder

        Default Public Overrides Property Item(ByVal keyword As String) As Object
            Get
                Return MyBase.Item(keyword)
            End Get
            Set(ByVal value As Object)
                Select Case keyword.Replace(" ", "").ToLowerInvariant()
                    Case "datasource"
                        Dim caminho As String = CStr(value)
                        If IO.Path.DirectorySeparatorChar = "/"c Then caminho = caminho.Replace("\"c, "/"c)
                        MyBase.Item("Data Source") = caminho
                        MyBase.Item("Version") = "3"
                        MyBase.Item("DateTimeFormat") = "ISO8601"
                    Case "version", "datetimeformat"
                        MyBase.Item(keyword) = value
                End Select
            End Set
        End Property

    End Class

    ''' <summary>
    ''' A SqliteCommand whose text is handed on with each + that stands next to a quoted text
    ''' literal written as || (text joined with + in SQL CE). Literals themselves are left as they are.
    ''' </summary>
    Public NotInheritable Class SqlCeCommand
        Inherits DbCommand

        Private Shared ReadOnly JuncaoTexto As New Regex("'(?:[^']|'')*'|\+(?=\s*')|(?<='\s*)\+")
        Private ReadOnly mComando As New SqliteCommand

        Public Overrides Property CommandText As String
            Get
                Return mComando.CommandText
            End Get
            Set(ByVal value As String)
                mComando.CommandText = If(value Is Nothing, Nothing, JuncaoTexto.Replace(value, Function(m) If(m.Value = "+", "||", m.Value)))
            End Set
        End Property

        Public Overrides Property CommandTimeout As Integer
            Get
                Return mComando.CommandTimeout
            End Get
            Set(ByVal value As Integer)
                mComando.CommandTimeout = value
            End Set
        End Property

        Public Overrides Property CommandType As CommandType
            Get
                Return mComando.CommandType
            End Get
            Set(ByVal value As CommandType)
                mComando.CommandType = value
            End Set
        End Property

        Public Overrides Property DesignTimeVisible As Boolean
            Get
                Return mComando.DesignTimeVisible
            End Get
            Set(ByVal value As Boolean)
                mComando.DesignTimeVisible = value
            End Set
        End Property

        Public Overrides Property UpdatedRowSource As UpdateRowSource
            Get
                Return mComando.UpdatedRowSource
            End Get
            Set(ByVal value As UpdateRowSource)
                mComando.UpdatedRowSource = value
            End Set
        End Property

        Protected Overrides Property DbConnection As DbConnection
            Get
                Return mComando.Connection
            End Get
            Set(ByVal value As DbConnection)
                mComando.Connection = CType(value, SqliteConnection)
            End Set
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return mComando.Parameters
            End Get
        End Property

        Protected Overrides Property DbTransaction As DbTransaction
            Get
                Return mComando.Transaction
            End Get
            Set(ByVal value As DbTransaction)
                mComando.Transaction = CType(value, SqliteTransaction)
            End Set
        End Property

        Public Overrides Sub Cancel()
            mComando.Cancel()
        End Sub

        Public Overrides Sub Prepare()
            mComando.Prepare()
        End Sub

        Public Overrides Function ExecuteNonQuery() As Integer
            Return mComando.ExecuteNonQuery()
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Return mComando.ExecuteScalar()
        End Function

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return mComando.CreateParameter()
        End Function

        Protected Overrides Function ExecuteDbDataReader(ByVal behavior As CommandBehavior) As DbDataReader
            Return mComando.ExecuteReader(behavior)
        End Function

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then mComando.Dispose()
            MyBase.Dispose(disposing)
        End Sub

    End Class

    ''' <summary>
    ''' Compact is VACUUM: in place when destination is empty, otherwise into the Data Source of
    ''' the destination connection string, which must not exist yet.
    ''' </summary>
    Public NotInheritable Class SqlCeEngine
        Implements IDisposable

        Private ReadOnly mTextoConexao As String

        Public Sub New(ByVal connectionString As String)
            mTextoConexao = connectionString
        End Sub

        Public Sub Compact(ByVal destination As String)
            Using conexao As DbConnection = SqlCeProviderFactory.Instance.CreateConnection(),
                  comando As DbCommand = SqlCeProviderFactory.Instance.CreateCommand()
                conexao.ConnectionString = TextoSQLite(mTextoConexao)
                conexao.Open()
                comando.Connection = conexao
                If String.IsNullOrEmpty(destination) Then
                    comando.CommandText = "VACUUM"
                Else
                    Dim destino As New SqlCeConnectionStringBuilder With {.ConnectionString = destination}
                    comando.CommandText = "VACUUM INTO '" & CStr(destino("Data Source")).Replace("'", "''") & "'"
                End If
                comando.ExecuteNonQuery()
            End Using
        End Sub

        Private Shared Function TextoSQLite(ByVal Texto As String) As String
            Dim construtor As DbConnectionStringBuilder = SqlCeProviderFactory.Instance.CreateConnectionStringBuilder()
            construtor.ConnectionString = Texto
            Return construtor.ConnectionString
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    ''' <summary>
    ''' ucase(x): x in upper case (current culture, as the callers' ToUpper); NULL stays NULL.
    ''' </summary>
    <SqliteFunction(Name:="ucase", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend NotInheritable Class FuncaoUCase
        Inherits SqliteFunction

        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If args(0) Is Nothing OrElse IsDBNull(args(0)) Then Return DBNull.Value
            Return Convert.ToString(args(0)).ToUpper()
        End Function

    End Class

End Namespace
