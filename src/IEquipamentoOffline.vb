' Contract for batch-mode device work: read or clear the offline data list, pull stored records,
' push or read configuration and set the clock, reporting progress through Mensagem.
Imports System.Collections.Generic

Public Interface IEquipamentoOffline

    Event Mensagem(Texto As String)

    Function RetornaListaDadosOffline() As List(Of stuDADOSOFFLINE)
    Sub ApagaListaDadosOffline()
    Function RecebeRegistrosOffline(DadosEquip As Equipamentos.stuEQUIPAMENTO, Optional NaoConectar As Boolean = False) As stuRESPOSTA_OFFLINE
    Function EnviaConfiguracoes(DadosEquip As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE
    ''' <summary>
    ''' The device data is passed ByRef here and in EnviaDataHora, so implementations may write into
    ''' the caller's structure.
    ''' </summary>
    Function RecebeConfiguracoes(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE
    Function EnviaDataHora(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE

End Interface
