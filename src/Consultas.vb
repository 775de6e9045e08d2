Imports Galnelia.DBA

''' <summary>
''' Read-only queries for the screens, over the session's database (Cria_Database). Each call opens
''' its own connection object, except the PreparaSelectComando / Insere_Parametro /
''' RetornaSelectComando sequence, which shares one.
''' </summary>
Public Class Consultas

    Private minhaSESSAO As Sessao
    Private mComando As IDBConnection

    Public Sub New(ByVal Sessao As Sessao)
        minhaSESSAO = Sessao
    End Sub

    Public Function RetornaTabela(ByVal SQL As String, Optional ByVal MaximoRegistros As Integer = 0, Optional ByVal AbrirConexaoAoCriar As Boolean = True) As DataTable
        Return Cria_Database(minhaSESSAO, AbrirConexaoAoCriar).RetornaTabela(SQL, MaximoRegistros)
    End Function

    Public Function TemRegistros(ByVal SQL As String, Optional ByVal MaximoRegistros As Integer = 0) As Boolean
        Return Cria_Database(minhaSESSAO).TemRegistros(SQL, MaximoRegistros)
    End Function

    Public Sub PreparaSelectComando(ByVal SQL As String, Optional ByVal MaximoRegistros As Integer = 0)
        mComando = Cria_Database(minhaSESSAO)
        mComando.PreparaSelectComando(SQL, MaximoRegistros)
    End Sub

    Public Sub Insere_Parametro(ByVal Nome As String, ByVal Valor As Object, ByVal Tipo As TiposCampos)
        mComando.Insere_Parametro(Nome, Valor, Tipo)
    End Sub

    Public Function RetornaSelectComando() As DataTable
        Return mComando.RetornaSelectComando()
    End Function

    Public Function DataSQL(ByVal Data As Date) As String
        Return Cria_Database(minhaSESSAO).DataSQL(Data)
    End Function

    Public Function BooleanSQL(ByVal Valor As Boolean) As String
        Return Cria_Database(minhaSESSAO).BooleanSQL(Valor)
    End Function

    ''' <summary>
    ''' True when the text is unsafe to place in SQL.
    ''' </summary>
    Public Function TestaAntiSQLInjection(ByVal Texto As String) As Boolean
        Return Cria_Database(minhaSESSAO).AntiSQLIn(Texto)
    End Function

End Class
