' STAND-IN for the vendor's web sites, which can't be reached here: the usage-statistics collector
' (ws_so/GravaDC.aspx, answers "0" to a record whose tipo is 0, 1 or 2 and whose software is set,
' "1" otherwise) and any other page (as the internet test asks for one), which answers a short page.
' It keeps every record posted and every page asked for.
Public Class SiteGalnelia
    Inherits ServidorHttpLocal

    Public ReadOnly Registros As New List(Of Dictionary(Of String, String))
    Public ReadOnly Paginas As New List(Of String)

    Protected Overrides Function Responder(ByVal Metodo As String, ByVal Caminho As String, ByVal Campos As Dictionary(Of String, String)) As String
        If Metodo = "POST" AndAlso Caminho.StartsWith("/ws_so/GravaDC.aspx") Then
            Registros.Add(Campos)
            If {"0", "1", "2"}.Contains(If(Campos.ContainsKey("tipo"), Campos("tipo"), "")) AndAlso
               Campos.ContainsKey("software") AndAlso Campos("software") <> "" Then Return "0"
            Return "1"
        End If
        Paginas.Add(Caminho)
        Return "<html><body>" & Caminho & "</body></html>"
    End Function

End Class
