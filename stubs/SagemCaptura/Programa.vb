' STAND-IN for SagemCaptura.exe, the capture program of the terminal's USB fingerprint scanner that
' SecMCANet.CapturarDigital runs from the application folder, which can't be had here. The finger on
' the sensor is the image dedo.bmp in its own folder, put there by a test. With a finger it writes the
' image as digital.bmp and a template taken from it (its SHA-256) as digital.bin; without one it
' writes why in erro.txt (Windows-1252), which is what CapturarDigital reads back.
Module Programa

    Sub Main()
        Dim pasta = AppDomain.CurrentDomain.BaseDirectory
        Dim dedo = IO.Path.Combine(pasta, "dedo.bmp")

        If Not IO.File.Exists(dedo) Then
            IO.File.WriteAllText(IO.Path.Combine(pasta, "erro.txt"), "Nenhum dedo no leitor" & vbCrLf, Text.Encoding.GetEncoding(1252))
            Return
        End If

        Dim imagem = IO.File.ReadAllBytes(dedo)
        IO.File.WriteAllBytes(IO.Path.Combine(pasta, "digital.bmp"), imagem)
        Using sha = Security.Cryptography.SHA256.Create()
            IO.File.WriteAllBytes(IO.Path.Combine(pasta, "digital.bin"), sha.ComputeHash(imagem))
        End Using
    End Sub

End Module
