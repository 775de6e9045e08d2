Imports Galnelia.DBA

''' <summary>
''' Bank slips (table boletos) issued for charges, each on the current account that collects it.
''' </summary>
Public Class Boletos

    Private minhaSESSAO As Sessao

    ' logs_acoes id of a slip inclusion (assumed: the files name none).
    Private Const LOG_INCLUSAO_BOLETO As Integer = 158

    ''' <summary>
    ''' Stored in boletos.status.
    ''' </summary>
    Public Enum TipoStatus As Byte
        AEnviar = 0
    End Enum

    Public Enum ResultadoGravacaoBoleto
        OK
    End Enum

    Public Structure stuBoleto
        Public Data As Date
        Public Valor As Double
        Public ContaCorrenteID As Integer
        Public Status As TipoStatus
    End Structure

    Public Sub New(ByVal DLLSessao As Sessao)
        minhaSESSAO = DLLSessao
    End Sub

    ''' <summary>
    ''' Saves a new slip; ComLog also writes the inclusion to the log.
    ''' </summary>
    Public Function IncluirBoleto(ByVal Dados As stuBoleto, ByVal ComLog As Boolean) As ResultadoGravacaoBoleto
        Dim DB As IDBConnection = Cria_Database(minhaSESSAO)

        DB.Inicia_Insert("boletos")
        DB.Insere_Campo("data", Dados.Data, TiposCampos.Data)
        DB.Insere_Campo("valor", Dados.Valor, TiposCampos.Flutuante)
        DB.Insere_Campo("conta_corrente_id", Dados.ContaCorrenteID, TiposCampos.Int)
        DB.Insere_Campo("status", CByte(Dados.Status), TiposCampos.Int)
        DB.Atualiza()

        If ComLog Then GeraLog(minhaSESSAO, LOG_INCLUSAO_BOLETO, "ID " & RetornaUltimoID().ToString)
        Return ResultadoGravacaoBoleto.OK
    End Function

    Public Function RetornaUltimoID() As Integer
        Return Cria_Database(minhaSESSAO).RetornaUltimoID("boletos")
    End Function

End Class
