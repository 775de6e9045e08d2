''' <summary>
''' Actions of the event records and of the users, as logs_acoes ids for GeraLog (ids free in the
''' numbering the other registers use).
''' </summary>
Public Enum Log
    EventosDeRegistro = 64
    AlterarRegistrosDeEvento = 65
    ExcluirRegistroDeEvento = 66
    AlterarUsuario = 55
End Enum
