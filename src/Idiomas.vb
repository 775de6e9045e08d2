''' <summary>
''' Interface languages stored in one byte: Portugues 0, Ingles 1, Espanhol 2.
''' </summary>
Public Enum Idiomas As System.Byte
    Portugues
    Ingles
    Espanhol
End Enum
