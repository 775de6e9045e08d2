Imports Galnelia.DBA

''' <summary>
''' Holidays, kept in the feriados table. A row with no company (empresa_id NULL or 0) holds for
''' every company.
''' </summary>
Public Class Feriados

    Private minhaSESSAO As Sessao

    Public Sub New(ByVal Sessao As Sessao)
        minhaSESSAO = Sessao
    End Sub

    Public Function EFeriado(ByVal Data As Date, ByVal EmpresaID As Integer) As Boolean
        Dim mDatabase As IDBConnection = Cria_Database(minhaSESSAO)

        mDatabase.PreparaSelectComando("SELECT id FROM feriados WHERE data = @data AND (empresa_id IS NULL OR empresa_id = 0 OR empresa_id = @empresa)", 1)
        mDatabase.Insere_Parametro("@data", Data.Date, TiposCampos.DataHora)
        mDatabase.Insere_Parametro("@empresa", EmpresaID, TiposCampos.Int)

        Using dtFeriados As DataTable = mDatabase.RetornaSelectComando()
            Return dtFeriados.Rows.Count <> 0
        End Using
    End Function

End Class
