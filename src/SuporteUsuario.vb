Imports System.Text

Public Class SuporteUsuario
    Private _sessao As Sessao

    Sub New(ByVal sessao As Sessao)
        _sessao = sessao
    End Sub

    Public Function DeveExibirAvisoSuporte() As Boolean
        ' Once this config reads exactly "True", the notice is never shown again.
        If _sessao.LerConfig("UsuarioObteveSuporte").Equals("True") Then
            Return False
        End If

        Dim dataRegistroSistema As String = _sessao.LerConfig("DataRegistroSistema")

        ' A registered system with no valid date gets today's date saved. dataRegistroSistema
        ' still holds the old value, though, so this call returns False and the 30-day count only
        ' takes effect on later calls.
        If _sessao.EhSistemaRegistrado() AndAlso Not IsDate(dataRegistroSistema) Then
            _sessao.SalvarConfig("DataRegistroSistema", DateTime.Now.ToShortDateString)
        End If

        If IsDate(dataRegistroSistema) Then
            Dim diferencaDias As TimeSpan = DateTime.Now.Subtract(CDate(dataRegistroSistema))

            ' Days counts whole days only. A date 29 days and 23 hours ago gives 29, so no notice;
            ' exactly 30 or more gives True.
            If diferencaDias.Days >= 30 Then
                Return True
            End If
        End If

        Return False
    End Function

    Public Sub ObterSuporte()
        Dim url = New StringBuilder("https://www.galnelia.example/como-obter-suporte")

        url.Append("?")
        url.Append("revenda=")
        url.Append(ObterParametrosUrlCriptografados)

        ' Hands the address to the shell, which opens it with the default handler for https links.
        Process.Start(url.ToString)
    End Sub

    Private Function ObterParametrosUrlCriptografados() As String
        Dim cnpj As String = ObterCnpjEmpresaPrincipal()
        Dim codigoSistema As String = ObterCodigoSistema()
        Dim parametros As New StringBuilder

        parametros.Append("EmpresaCNPJ=")
        parametros.Append(cnpj)
        parametros.Append(",CodigoSistema=")
        parametros.Append(codigoSistema)

        ' The text before encoding has the form "EmpresaCNPJ=" followed by the CNPJ, then
        ' ",CodigoSistema=" followed by the code. Base64 only encodes it, so anyone can decode it.
        Return ConverterParaBase64(parametros.ToString)
    End Function

    Private Function ObterCnpjEmpresaPrincipal() As String
        Dim cnpjEmpresaPrincipal As String = String.Empty

        ' The row with the lowest id is taken as the main company. With no companies, the method
        ' returns an empty string.
        Using tabela As DataTable = New Consultas(_sessao).RetornaTabela("select cnpj from empresas order by id", 1, False)

            If tabela.Rows.Count > 0 Then
                cnpjEmpresaPrincipal = Somente_Numeros(tabela.Rows(0)(0))
            End If

        End Using

        Return cnpjEmpresaPrincipal
    End Function

    Private Function ObterCodigoSistema() As String
        ' Any TipoSistema not listed here falls through to "1891".
        Select Case _sessao.TipoSistema
            Case TiposSistema.CentralBancoHoras
                Return "2158"
            Case TiposSistema.ConsultORH
                Return "2082"
            Case TiposSistema.ImportadorPlenoPro
                Return "2488"
            Case Else
                Return "1891"
        End Select
    End Function

    Private Function ConverterParaBase64(dados As String) As String
        ' On .NET Framework, Encoding.Default is the machine's ANSI code page, so non-ASCII
        ' characters can produce different bytes on different machines.
        Dim bytesParaEncriptar = System.Text.Encoding.Default.GetBytes(dados)

        Return Convert.ToBase64String(bytesParaEncriptar)
    End Function

End Class
