''' <summary>
''' System users (table usuarios). The session keeps the logged-in user in a stuUSUARIOS.
''' </summary>
Public Class Usuarios

    ''' <summary>
    ''' ID 0 means no user is logged in, and GeraLog then writes nothing.
    ''' </summary>
    Public Structure stuUSUARIOS
        Dim ID As Integer
        Dim Administrador As Boolean
        Dim BloquearEstadoPessoas As Boolean
        Dim BloquearPrincipal As Boolean
        Dim ContaCorrente As Integer
    End Structure

End Class
