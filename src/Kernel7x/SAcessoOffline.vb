' Offline access result codes with explicit values 126, 127, 2, 128 and 96.
Imports Galnelia.Comum
Namespace Global.Kernel7x
Public Enum SAcessoOffline
    cafLiberado = 126 ' &H7E
    cafNegado = 127 ' &H7F
    cafHorario = &H2
    cafEscala = &H80
    cafFaixa = &H60
End Enum

End Namespace
