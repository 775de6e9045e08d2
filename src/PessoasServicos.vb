''' <summary>
''' The services given to people (table pessoas_servicos).
''' </summary>
Public Class PessoasServicos

    ''' <summary>
    ''' One service of one person. With UsaValoresEspeciais the person's Valor, DiaVencimento and
    ''' blocking rules replace the service's own.
    ''' </summary>
    Public Structure stuPESSOAS_SERVICOS
        Public PessoaID As Integer
        Public ServicoID As Integer
        Public UsaValoresEspeciais As Boolean
        Public DataInicio As Date
        Public Valor As Double
        Public DiaVencimento As Byte
        Public BloquearAcesso As Boolean
        Public BloquearTolerancia As Byte
    End Structure

End Class
