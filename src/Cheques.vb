Imports Galnelia.DBA

''' <summary>
''' Cheques received in payment of charges (table cheques, referenced by
''' contas_receber_pagtos.cheque_id).
''' </summary>
Public Class Cheques

    Private minhaSESSAO As Sessao

    Public Sub New(ByVal DLLSessao As Sessao)
        minhaSESSAO = DLLSessao
    End Sub

    ''' <summary>
    ''' False when there is no cheque with this id.
    ''' </summary>
    Public Function ExcluirCheque(ByVal xID As Integer) As Boolean
        Dim DB As IDBConnection = Cria_Database(minhaSESSAO)

        DB.Inicia_Delete("cheques")
        DB.Insere_Where("id", xID, TiposCampos.Int, "=")
        Return DB.Atualiza() > 0
    End Function

End Class
