Imports Galnelia.DBA

''' <summary>
''' The services charged to people (table servicos): value, due day, how charges are generated and
''' the access-blocking rules for overdue charges.
''' </summary>
Public Class Servicos

    Private minhaSESSAO As Sessao

    ''' <summary>
    ''' Stored in servicos.geracao. Periodica charges are made by the bulk generation of every
    ''' month; AoIncluirNaPessoa charges when the service is given to a person.
    ''' </summary>
    Public Enum TipoGeracao As Byte
        Periodica = 0
        AoIncluirNaPessoa = 1
    End Enum

    ''' <summary>
    ''' One service. Intervalo is the number of months between charges (0 or 1 every month). The
    ''' Ignorar flags name the weekdays and holidays a due date may not fall on; IgnorarAntes moves
    ''' it back to the previous allowed day instead of forward.
    ''' </summary>
    Public Structure stuSERVICO
        Public ID As Integer
        Public Valor As Double
        Public DiaVencimento As Byte
        Public BloquearAcesso As Boolean
        Public BloquearTolerancia As Byte
        Public Geracao As TipoGeracao
        Public Intervalo As Integer
        Public IgnorarAntes As Boolean
        Public IgnorarSeg As Boolean
        Public IgnorarTer As Boolean
        Public IgnorarQua As Boolean
        Public IgnorarQui As Boolean
        Public IgnorarSex As Boolean
        Public IgnorarSab As Boolean
        Public IgnorarDom As Boolean
        Public IgnorarFer As Boolean
    End Structure

    Public Sub New(ByVal DLLSessao As Sessao)
        minhaSESSAO = DLLSessao
    End Sub

    ''' <summary>
    ''' Fills Dados from the service with this id; a null column reads as 0 or False. Returns False
    ''' and leaves Dados as it was when there is no such service.
    ''' </summary>
    Public Function LocalizarServico(ByVal xID As Integer, ByRef Dados As stuSERVICO) As Boolean
        Dim DB As IDBConnection = Cria_Database(minhaSESSAO)

        DB.PreparaSelectComando("select * from servicos where id = @id")
        DB.Insere_Parametro("@id", xID, TiposCampos.Int)

        Using dt As DataTable = DB.RetornaSelectComando()
            If dt.Rows.Count = 0 Then Return False

            Dim dr As DataRow = dt.Rows(0)
            Dim Valor = Function(Campo As String) IIf(dr(Campo) Is DBNull.Value, 0, dr(Campo))

            Dados.ID = CInt(dr("id"))
            Dados.Valor = CDbl(Valor("valor"))
            Dados.DiaVencimento = CByte(Valor("dia_vencimento"))
            Dados.BloquearAcesso = CBool(Valor("bloquear_acesso"))
            Dados.BloquearTolerancia = CByte(Valor("bloquear_tolerancia"))
            Dados.Geracao = CType(CByte(Valor("geracao")), TipoGeracao)
            Dados.Intervalo = CInt(Valor("intervalo"))
            Dados.IgnorarAntes = CBool(Valor("ignorar_antes"))
            Dados.IgnorarSeg = CBool(Valor("ignorar_seg"))
            Dados.IgnorarTer = CBool(Valor("ignorar_ter"))
            Dados.IgnorarQua = CBool(Valor("ignorar_qua"))
            Dados.IgnorarQui = CBool(Valor("ignorar_qui"))
            Dados.IgnorarSex = CBool(Valor("ignorar_sex"))
            Dados.IgnorarSab = CBool(Valor("ignorar_sab"))
            Dados.IgnorarDom = CBool(Valor("ignorar_dom"))
            Dados.IgnorarFer = CBool(Valor("ignorar_fer"))
            Return True
        End Using
    End Function

End Class
