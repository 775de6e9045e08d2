' WCF service contract for a camera endpoint: one operation returns a captured image as bytes, the
' other reports whether the given address and credentials connect.
Imports System.ServiceModel

Imports DigiconMcaNet.Enumeradores
Imports DigiconMcaNet

<ServiceContract()>
Public Interface IWCFAlfaDigi


    <OperationContract>
    Function CapturaImagemAlphaDigi(Ip As String, Porta As Integer, Usuario As String, Senha As String, Camera As Integer) As Byte()

    <OperationContract>
    Function TestaConexao(Ip As String, Porta As Integer, Usuario As String, Senha As String, Camera As Integer) As Boolean

End Interface
