''' <summary>
''' The Tecnibra TCA IHM terminal: what TecnibraIHMSocket reports for a command it sent.
''' </summary>
Public Class TecnibraTCAIHM

    Public Enum ResultadoComando
        Ok = 0
    End Enum

End Class
