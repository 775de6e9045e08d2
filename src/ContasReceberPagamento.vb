Imports Galnelia.DBA

''' <summary>
''' Payments received against charges (table contas_receber_pagtos), each into a current account.
''' </summary>
Public Class ContasReceberPagamento

    ''' <summary>
    ''' Every inclusion hands this session to Cria_Database, so the insert runs against the database
    ''' that the session's settings describe at the time of the call.
    ''' </summary>
    Private minhaSESSAO As Sessao

    ''' <summary>
    ''' Stored in contas_receber_pagtos.pagto_tipo.
    ''' </summary>
    Public Enum TipoPagto As Byte
        ''' <summary>
        ''' CByte in IncluirContaReceberPagamento writes the member's number, so Outro reaches
        ''' pagto_tipo as 0.
        ''' </summary>
        Outro = 0
    End Enum

    Public Enum ResultadoGravacaoContaReceberPagamento
        OK
    End Enum

    Public Structure stuCONTA_RECEBER_PAGAMENTO
        Public ContaCorrenteID As Integer
        Public ContaReceberID As Integer
        Public PagtoData As Date
        Public PagtoValor As Double
        Public PagtoTipo As TipoPagto
    End Structure

    Public Sub New(ByVal DLLSessao As Sessao)
        minhaSESSAO = DLLSessao
    End Sub

    ''' <summary>
    ''' The row is built field by field and written by Atualiza. The rows-affected count is
    ''' discarded. An error from the database reaches the caller as an exception, and any call that
    ''' returns gives OK.
    ''' </summary>
    Public Function IncluirContaReceberPagamento(ByVal Dados As stuCONTA_RECEBER_PAGAMENTO) As ResultadoGravacaoContaReceberPagamento
        Dim DB As IDBConnection = Cria_Database(minhaSESSAO)

        DB.Inicia_Insert("contas_receber_pagtos")
        DB.Insere_Campo("conta_corrente_id", Dados.ContaCorrenteID, TiposCampos.Int)
        DB.Insere_Campo("conta_receber_id", Dados.ContaReceberID, TiposCampos.Int)
        DB.Insere_Campo("pagto_data", Dados.PagtoData, TiposCampos.Data)
        DB.Insere_Campo("pagto_valor", Dados.PagtoValor, TiposCampos.Flutuante)
        ' The enum goes in as a Byte typed Int, so the column receives its number rather than its
        ' name.
        DB.Insere_Campo("pagto_tipo", CByte(Dados.PagtoTipo), TiposCampos.Int)
        DB.Atualiza()

        Return ResultadoGravacaoContaReceberPagamento.OK
    End Function

End Class
