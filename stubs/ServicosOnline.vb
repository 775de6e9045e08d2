' STAND-IN for the client of the product's online licence service, which can't be had here. It
' always refuses: every company counts as de-registered, so Sessao.TestaRegistroSistema removes
' the stored keys when it checks online.
Public Class ServicosOnline

    Public Sub New(ByVal Sessao As Sessao)
    End Sub

    Public Function VerificaTabelaDesregistro(ByVal Cnpj As String) As Boolean
        Return True
    End Function

End Class
