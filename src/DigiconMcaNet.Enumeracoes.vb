Partial Public Class DigiconMcaNet
    Implements IEquipamentoOffline

#Region "ENUMS"

    ''' <summary>
    ''' Defines the numeric codes the Digicon device class uses for status requests, response kinds,
    ''' list operations, card technologies, device commands and list types. The values are set
    ''' explicitly, and the Byte-based enums keep each code within a single byte.
    ''' </summary>
    Enum TipoStatusReceber As Byte
        ''' <summary>
        ''' Comando de retorno de status do equipamento
        ''' </summary>
        StatusEquipamento = 0
        ''' <summary>
        ''' Comando de retorno de status da lista
        ''' </summary>
        StatusLista = 1
    End Enum

    Enum TipoResposta
        Cracha = 1
        Pessoa = 2
        Mensagem = 3
    End Enum

    Enum TipoOperacaoLista
        ''' <summary>
        ''' Zero matches the OperationType that EnviarPessoasParaEquipamento sets on its LoadList.
        ''' </summary>
        SobreporTudo = 0
        IncluirRegistro = 1
        ExcluirRegistro = 2
    End Enum

    ''' <summary>
    ''' Card technology (CardTec) of the cards sent with a person.
    ''' </summary>
    Public Enum TiposCartoes As Byte
        ASK = 0
    End Enum

    Public Enum TipoComando As Byte
        Bloquear = 0
        Desbloquear = 1
        AtivarEmergencia = 2
        DesativarEmergencia = 3
        StatusEntradaDigitais = 4
        StatusSaidasDigitais = 5
    End Enum

    Enum TipoLista As Byte
        <ComponentModel.Description("Todas as Listas")>
        Todas = 0
        <ComponentModel.Description("Lista de Permissoes")>
        ListaPermissoes = 1
        <ComponentModel.Description("Lista de Feriados")>
        ListaFeriados = 2
        ''' <summary>
        ''' ListaAcesso (3) and ListaBloqueios (5) match the loadList.Type values that
        ''' EnviarPessoasParaEquipamento chooses based on TipoListaAcesso.
        ''' </summary>
        <ComponentModel.Description("Lista de Acessos")>
        ListaAcesso = 3
        ''' <summary>
        ''' No member has the value 4, so casting 4 to TipoLista gives an unnamed value.
        ''' </summary>
        <ComponentModel.Description("Lista de Bloqueios")>
        ListaBloqueios = 5
        <ComponentModel.Description("Lista de Empregados")>
        ListaEmpregados = 6
        <ComponentModel.Description("Lista de Refeitorios")>
        ListaRefeitorio = 7
        <ComponentModel.Description("Lista de Senhas")>
        ListaSenhas = 8
    End Enum

#End Region

End Class
