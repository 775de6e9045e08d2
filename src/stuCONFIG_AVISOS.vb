' Holds the five warning settings written by SalvarConfigAvisosVencimento and read back by
' RetornaConfigAvisosVencimento.
Partial Public Class AvisosVencimento

    Public Structure stuCONFIG_AVISOS

        Public ExibirDiasAntesVencimento As Integer
        Public MsgAntesVencimento As String
        Public ExibirDentroTolerancia As Boolean
        Public MsgDentroTolerancia As String
        Public NaoExibirDependentes As Boolean
    End Structure

End Class
