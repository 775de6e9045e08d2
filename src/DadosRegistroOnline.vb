''' <summary>
''' An access asked for online by a device (IEquipamentoOnline.RegistroOnline): the host answers
''' through ResponderOnline.
''' </summary>
Public Class DadosRegistroOnline
    Public Matricula As String
    Public DataHora As Date
    Public EhSaida As Boolean
    Public Periferico As TiposPerifericos
    Public EhMaster As Boolean
End Class

''' <summary>
''' A turn of the arm reported by a device (IEquipamentoOnline.GirouBraco).
''' </summary>
Public Class DadosRegistroGiro
    Public Matricula As String
    Public EhSaida As Boolean
End Class
