' STAND-IN for the vendor tools megacomm (sends to and receives from the device) and megaconfig2
' (device set-up), which Vetronic runs as programs in CaminhoApp\Vetronic. One program: copied
' under both names, it acts by its own file name. Each run opens TCP to the device (the stand-in
' EquipamentoVetronic), sends one command line, the lines of the file it was given and a "." line,
' and reads the lines the device hands back up to "." and its "OK"/"ERRO" line. megacomm leaves
' that last line in Vetronic\info.txt; megaconfig2 writes the device's set-up back into the .cfg.
Imports System.Net.Sockets

Module Ferramentas

    Sub Main(argumentos As String())
        If Path.GetFileNameWithoutExtension(Reflection.Assembly.GetEntryAssembly().Location).ToLower() = "megaconfig2" Then
            Configurar(argumentos(1).Replace("\"c, Path.DirectorySeparatorChar))
        Else
            Comunicar(argumentos)
        End If
    End Sub

    ''' <summary>
    ''' megacomm /eth ip porta /comando pc equip [data hora | "Arquivo.txt"] /ns [/bh].
    ''' </summary>
    Private Sub Comunicar(argumentos As String())
        Dim comando = argumentos(3), linhas As New List(Of String), arquivo = ""
        If comando = "/edh" Then
            comando &= " " & argumentos(4) & " " & argumentos(5) & " " & argumentos(6) & " " & argumentos(7)
        Else
            comando &= " " & argumentos(4) & " " & argumentos(5)
            arquivo = Path.Combine("Vetronic", argumentos(6))
            If argumentos(3) <> "/rdd" Then linhas.AddRange(File.ReadAllLines(arquivo))
        End If

        Dim resposta As String
        Try
            resposta = Conversar(argumentos(1), CInt(argumentos(2)), comando, linhas)
        Catch ex As Exception
            resposta = "ERRO " & ex.Message
        End Try

        If argumentos(3) = "/rdd" AndAlso resposta = "OK" AndAlso linhas.Count > 0 Then File.WriteAllLines(arquivo, linhas)
        File.WriteAllText(Path.Combine("Vetronic", "info.txt"), resposta & vbCrLf)
    End Sub

    ''' <summary>
    ''' megaconfig2 id "Vetronic\ConfiguracaoN.cfg" /i: the set-up line (pc and equipment codes,
    ''' model, IP, port, ...) goes to the device, and the device's answer replaces it.
    ''' </summary>
    Private Sub Configurar(arquivo As String)
        If Not File.Exists(arquivo) Then Return
        Dim campos = File.ReadAllLines(arquivo)(0).Split(";"c)
        Dim linhas As New List(Of String) From {String.Join(";", campos)}
        If Conversar(campos(3), CInt(campos(4)), "/cfg " & campos(1) & " " & campos(0), linhas) = "OK" Then File.WriteAllLines(arquivo, linhas)
    End Sub

    ''' <summary>
    ''' Sends the command and the lines, and leaves in linhas what the device hands back.
    ''' </summary>
    Private Function Conversar(ip As String, porta As Integer, comando As String, linhas As List(Of String)) As String
        Using cliente As New TcpClient(ip, porta), leitor As New StreamReader(cliente.GetStream()),
              escritor As New StreamWriter(cliente.GetStream()) With {.AutoFlush = True, .NewLine = vbLf}
            escritor.WriteLine(comando)
            linhas.ForEach(AddressOf escritor.WriteLine)
            escritor.WriteLine(".")
            linhas.Clear()
            Dim linha = leitor.ReadLine()
            Do While linha IsNot Nothing AndAlso linha <> "."
                linhas.Add(linha)
                linha = leitor.ReadLine()
            Loop
            Return leitor.ReadLine()
        End Using
    End Function

End Module
