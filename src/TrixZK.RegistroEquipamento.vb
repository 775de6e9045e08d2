Partial Public Class TrixZK

    ''' <summary>
    ''' Reads the next record of the log that ReadAllGLogData loaded, and returns False when none is
    ''' left. BioFace units give string IDs and seconds; others give integer IDs and no seconds. An
    ''' in/out code of 1, 3 or 5 is an exit, and verify code 1 (fingerprint) counts as biometric.
    ''' </summary>
    Private Function ReceberRegistroEquipamento(ByVal possuiBioFace As Boolean, ByRef matricula As String, ByRef data As Date,
                                                ByRef hora As String, ByRef saida As Boolean, ByRef eBioface As Boolean) As Boolean

        Dim verificacao, entradaSaida, ano, mes, dia, horas, minutos, segundos, codigoTrabalho, nMatricula, maquina As Integer

        If possuiBioFace Then
            If Not objTrixZK.SSR_GetGeneralLogData(sMEquip.Codigo, matricula, verificacao, entradaSaida, ano, mes, dia, horas, minutos, segundos, codigoTrabalho) Then Return False
        Else
            If Not objTrixZK.GetGeneralLogData(sMEquip.Codigo, maquina, nMatricula, maquina, verificacao, entradaSaida, ano, mes, dia, horas, minutos) Then Return False
            matricula = nMatricula.ToString
        End If

        data = New Date(ano, mes, dia)
        hora = New TimeSpan(horas, minutos, segundos).ToString
        saida = RetornarTipoRegistro(entradaSaida) = TiposRegistroAcesso.Saida
        eBioface = RetornarTipoPeriferico(verificacao) = TiposPerifericos.Biometria

        Return True

    End Function

End Class
