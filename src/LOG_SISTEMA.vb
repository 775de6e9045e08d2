''' <summary>
''' Actions of the licence register, as logs_acoes ids for GeraLog.
''' </summary>
Public Enum LOG_SISTEMA
    ConfiguracaoRegistroSistema = 4
    RegistroDoSistemaAlterado = 5
End Enum
