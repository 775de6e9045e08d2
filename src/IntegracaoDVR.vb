' Contract for a video-recorder link: set address, credentials, camera and timeout, then fetch one
' still image or start monitoring, which delivers images through RecebeuImagem until cancelled.
Imports System.Drawing

Public Interface IntegracaoDVR
    Delegate Sub RecebeuImagemEventHandler(Camera As String, Imagem As System.Drawing.Image)

    Event RecebeuImagem As RecebeuImagemEventHandler

    Property IP As String
    Property Porta As Integer
    Property Usuario As String
    Property Senha As String
    Property Camera As String
    Property TimeOut As Integer

    Function RetornaUnicaImagem() As Image
    Sub IniciaMonitoramento()
    Sub CancelarMonitoramento()

End Interface
