''' <summary>
''' Fingerprint scanners and the template formats of the devices.
''' </summary>
Public Class ScannersDigitais

    ''' <summary>
    ''' Stored in pessoas_digitais.tipo_biometria, so the numbers must not change.
    ''' </summary>
    Public Enum TiposBiometrias
        NaoInformado
        HandKey
        Henry7x
        Henry
        Topdata
        DigiconSagem
        MCA_Sagem
        TecnibraIhm
        TrixXTM
        PrimmeArgos
        WmdAcesso
        Virdi
        Anviz
        ZK
        FingerMatch
        Online
        UniON
        Iso_19794_2_2005
    End Enum

End Class
