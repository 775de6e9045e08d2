Option Strict On
Imports DigiconMcaNet.Enumeradores
Imports DigiconMcaNet
''' <summary>
''' Interface padrão para todos equipamentos online
''' </summary>
Public Interface IEquipamentoOnline

    ''' <summary>
    ''' Delegate ao receber resposta online
    ''' </summary>
    Delegate Sub RegistroOnlineEventHandler(equipamento As Equipamentos.stuEQUIPAMENTO, dados As DadosRegistroOnline)

    ''' <summary>
    ''' Handlers get the device structure, so one handler serving several devices can tell which arm
    ''' turned.
    ''' </summary>
    Delegate Sub GirouBracoEventHandler(equipamento As Equipamentos.stuEQUIPAMENTO, dados As DadosRegistroGiro)
    ''' <summary>
    ''' Carries the device structure too, so status changes stay tied to a single device.
    ''' </summary>
    Delegate Sub EstadoComunicacaoOnlineEventHandler(equipamento As Equipamentos.stuEQUIPAMENTO, conectado As Boolean)

    ''' <summary>
    ''' Ao receber uma resposta online
    ''' </summary>
    Event RegistroOnline As RegistroOnlineEventHandler

    ''' <summary>
    ''' Ao girar o braço onde foi detectado funcionando ou não funcionando
    ''' </summary>
    Event GirouBraco As GirouBracoEventHandler

    ''' <summary>
    ''' Evento disparado quando alterar o status do equipamento
    ''' </summary>
    Event EstadoComunicacaoOnline As EstadoComunicacaoOnlineEventHandler

    ''' <summary>
    ''' Responder
    ''' </summary>
    Sub ResponderOnline(resposta As stuRESPOSTA_ONLINE)

    ''' <summary>
    ''' Iniciar o modo online, deverá ser chamado no monento de fazer a conexão e inicialização de todas as listas 
    ''' e afins para começar a receber comandos online.
    ''' </summary>
    Sub IniciarOnline(dadosEquipamento As Equipamentos.stuEQUIPAMENTO)

    ''' <summary>
    ''' Finaliza a conexão do equipamento
    ''' </summary>
    Sub Finalizar()

    ''' <summary>
    ''' Id do Equipamento
    ''' </summary>
    Property EquipamentoId As Integer

End Interface
