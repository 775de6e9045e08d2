''' <summary>
''' The punch file: the access records collected from the devices are buffered here and written by
''' SalvarArquivo to Batidas.txt under CaminhoApp, one line a record, appended, for the program to
''' import. Fields are separated by ";": number, date (dd/MM/yyyy), time, E or S, device, then
''' either function, two-handed, denied, confirmed (0 or 1) and peripheral number, or a text label.
''' </summary>
Public Class ArquivoDeBatidas

    Private minhaSESSAO As Sessao
    Private mLinhas As New List(Of String)

    Sub New(ByVal SessaoAtual As Sessao)
        minhaSESSAO = SessaoAtual
    End Sub

    Public Sub InsereRegistro(ByVal Matricula As String, ByVal Data As Date, ByVal Hora As String, ByVal Saida As Boolean,
                              ByVal Equipamento As Integer, ByVal Funcao As Integer, ByVal MaoDupla As Boolean, ByVal Negado As Boolean,
                              ByVal Confirmado As Boolean, ByVal Periferico As TiposPerifericos)
        InsereLinha(Matricula, Data, Hora, Saida, Equipamento, Funcao.ToString & ";" & Bit(MaoDupla) & ";" & Bit(Negado) & ";" & Bit(Confirmado) & ";" & CInt(Periferico).ToString)
    End Sub

    ''' <summary>
    ''' A record that is an event rather than an access: Texto names it.
    ''' </summary>
    Public Sub InsereRegistro(ByVal Matricula As String, ByVal Data As Date, ByVal Hora As String, ByVal Saida As Boolean,
                              ByVal Equipamento As Integer, ByVal Texto As String)
        InsereLinha(Matricula, Data, Hora, Saida, Equipamento, Texto.Replace(";", ","))
    End Sub

    ''' <summary>
    ''' Appends the buffered records to the file and empties the buffer.
    ''' </summary>
    Public Sub SalvarArquivo()
        If mLinhas.Count = 0 Then Exit Sub
        IO.File.AppendAllLines(IO.Path.Combine(minhaSESSAO.CaminhoApp, "Batidas.txt"), mLinhas, ENCODING_WINDOWS_1252)
        mLinhas.Clear()
    End Sub

    Private Sub InsereLinha(Matricula As String, Data As Date, Hora As String, Saida As Boolean, Equipamento As Integer, Resto As String)
        mLinhas.Add(Matricula & ";" & Data.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & ";" & Hora & ";" &
                    If(Saida, "S", "E") & ";" & Equipamento.ToString & ";" & Resto)
    End Sub

    Private Function Bit(Valor As Boolean) As String
        Return If(Valor, "1", "0")
    End Function

End Class
