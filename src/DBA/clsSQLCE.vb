Imports System.Data.Common
Imports System.Data.SqlServerCe

Namespace Global.Galnelia.DBA

    ''' <summary>
    ''' Microsoft SQL Server Compact (a local .sdf file). Booleans (bit) are 1/0 and dates
    ''' 'yyyy-MM-dd HH:mm:ss'. Like the other engines, each operation opens and closes its own
    ''' connection, whatever AbrirConexaoAoCriar says, so the file is never held between calls.
    ''' </summary>
    Public Class clsSQLCE
        Inherits clsBancoDados

        ''' <summary>
        ''' AbrirConexaoAoCriar is kept for the callers; connections are opened per operation.
        ''' </summary>
        Public Sub New(ByVal TextoConexao As String, ByVal AbrirConexaoAoCriar As Boolean)
            MyBase.New(TextoConexao)
        End Sub

        ''' <summary>
        ''' Compacts the database file of TextoConexao in place (no other connection may be open on
        ''' it).
        ''' </summary>
        Public Shared Sub CompactaBancoDados(ByVal TextoConexao As String)
            Using motor As New SqlCeEngine(TextoConexao)
                motor.Compact(Nothing)
            End Using
        End Sub

        Protected Overrides ReadOnly Property Fabrica As DbProviderFactory
            Get
                Return SqlCeProviderFactory.Instance
            End Get
        End Property

        ''' <summary>
        ''' The text goes through the provider's connection-string builder, which normalises it.
        ''' </summary>
        Protected Overrides Function PreparaTextoConexao(ByVal Texto As String) As String
            Dim construtor As DbConnectionStringBuilder = Fabrica.CreateConnectionStringBuilder()
            construtor.ConnectionString = Texto
            Return construtor.ConnectionString
        End Function

    End Class

End Namespace
