' WCF service contract through which clients drive access-control equipment held by the server,
' mostly naming a device by its integer ID. Operations connect, stop and check devices, grant
' access once or continuously, push people, fingerprints, holidays, configuration and clock, and
' pull records, fingerprint lists and status tables. Most replies come back as
' stuRESPOSTA_OFFLINE. Fingerprint capture has a blocking operation, a Begin/End asynchronous pair
' and a cancel call keyed by scanner type.
Imports System.Runtime.InteropServices
Imports System.ServiceModel

Imports DigiconMcaNet.Enumeradores
Imports DigiconMcaNet

<ServiceContract()>
Public Interface IWCFServicoOnline


    <OperationContract>
    Function ConsultaTemplateServidor(DadosTemplate As ScannersDigitais.TemplateScanner, tipoDigital As ScannersDigitais.TiposBiometrias) As String

    <OperationContract>
    Function PararEquipamentoServidor(IDEquipamento As Integer) As Boolean

    <OperationContract>
    Function ConectarOnlineEquipamentoServidor(IDEquipamento As Integer) As Boolean

    <OperationContract>
    Function VerificaStatusEquipamentoServidor(IDEquipamento As Integer) As Boolean

    ''' <summary>
    ''' Takes a full stuRESPOSTA_ONLINE, the same type IEquipamentoOnline.ResponderOnline accepts,
    ''' so a response built by the client can be applied to the named device.
    ''' </summary>
    <OperationContract>
    Function LiberarAcesso(IDEquipamento As Integer, respostaOnline As stuRESPOSTA_ONLINE) As Boolean

    <OperationContract>
    Function LiberarAcessoContinuo(IDEquipamento As Integer) As Boolean

    <OperationContract>
    Function CancelarAcessoContinuo(IDEquipamento As Integer) As Boolean

    <OperationContract>
    Function ConsultaTemplateAcessoSuprema(Dados As stuACESSO_SUPREMA) As stuRESPOSTA_ACESSO_SUPREMA

    <OperationContract>
    Function EnviarDataHora(IDEquipamento As Integer) As stuRESPOSTA_OFFLINE

    <OperationContract>
    Function EnviarPessoas(IDEquipamento As Integer, SomenteSemDigital As Boolean, IgnorarBloqueados As Boolean, SomenteMasters As Boolean) As stuRESPOSTA_OFFLINE

    ''' <summary>
    ''' A ByRef parameter in a WCF contract is serialized in both the request and the reply, so the
    ''' rejected-records table the service fills reaches the caller.
    ''' </summary>
    <OperationContract>
    Function RecebeRegistros(IDEquipamento As Integer, Optional ByRef dtREJEITADOS As DataTableRejeitados = Nothing) As stuRESPOSTA_OFFLINE

    <OperationContract>
    Function ApagarDigitaisTodas(IDEquipamento As Integer) As stuRESPOSTA_OFFLINE

    ''' <summary>
    ''' ArrayDigitais is also ByRef, so after the reply the caller's variable holds the array the
    ''' service left behind.
    ''' </summary>
    <OperationContract>
    Function ApagarDigitais(IDEquipamento As Integer, ByRef ArrayDigitais As String()) As stuRESPOSTA_OFFLINE

    ''' <summary>
    ''' RecebeDigitais, EnviaDigitais and RecebeListaDigitais all take the table ByRef, so whether
    ''' sending or receiving, the caller's reference is replaced by the table read from the reply.
    ''' </summary>
    <OperationContract>
    Function RecebeDigitais(IDEquipamento As Integer, ByRef Lista As DataTableListaDigitais) As stuRESPOSTA_OFFLINE

    <OperationContract>
    Function EnviaDigitais(IDEquipamento As Integer, ByRef Lista As DataTableListaDigitais) As stuRESPOSTA_OFFLINE

    <OperationContract>
    Function EnviaMensagensEspeficicas(id_equip As Integer) As stuRESPOSTA_OFFLINE

    <OperationContract>
    Function RecebeListaDigitais(IDEquipamento As Integer, ByRef Lista As DataTableListaDigitais) As stuRESPOSTA_OFFLINE

    <OperationContract>
    Function ProcuraPessoaServidor(matricula As String, IDEquipamento As Integer) As stuRESPOSTA_ONLINE

    ''' <summary>
    ''' Faz a leitura de uma digital do leitor solicitado
    ''' Retorna a digital caso esteja cadastrada
    ''' </summary>
    ''' <param name="tipoScanner">Tipo do leitor a ser considerado</param>
    ''' <param name="fazerCadastramento">
    ''' Se a digital capturada deve ser cadastrada
    ''' ou apenas comparada com o conteúdo de templateComparar
    ''' </param>
    ''' <remarks>O equipamento de origem deve estar com o BeepOn ligado</remarks>
    <OperationContract>
    Function CapturarUmaDigital(tipoScanner As ScannersDigitais.TiposBiometrias,
                                templateComparar As Byte(),
                                fazerCadastramento As Boolean) As ScannersDigitais.TemplateScanner

    ''' <summary>
    ''' AsyncPattern True makes WCF pair this Begin method with EndCapturarUmaDigital and expose
    ''' them under the operation name CapturarUmaDigital, the same name as the blocking method
    ''' above.
    ''' </summary>
    <OperationContract(AsyncPattern:=True)>
    Function BeginCapturarUmaDigital(
                                tipoScanner As ScannersDigitais.TiposBiometrias,
                                templateComparar As Byte(),
                                fazerCadastramento As Boolean,
                                callback As AsyncCallback,
                                estado As Object) As IAsyncResult


    ''' <summary>
    ''' Carries no OperationContract: under the asynchronous pattern WCF finds it by name from the
    ''' Begin method and sends its return value as the reply.
    ''' </summary>
    Function EndCapturarUmaDigital(resultado As IAsyncResult) As ScannersDigitais.TemplateScanner


    <OperationContract>
    Sub CancelaCapturarUmaDigital(tipoScanner As ScannersDigitais.TiposBiometrias)


    <OperationContract>
    Function ConferirDigital(tipoScanner As ScannersDigitais.TiposBiometrias, template As Byte(), digitalId As Integer) As Boolean

    <OperationContract>
    Function EnviarConfiguracoes(IDEquipamento As Integer) As stuRESPOSTA_OFFLINE

    <OperationContract>
    Function EnviaComandoEquipamento(IDEquipamento As Integer, comando As DigiconMcaNet.TipoComando) As stuRESPOSTA_OFFLINE

    <OperationContract>
    Function AtualizarFirmware(IDEquipamento As Integer, caminho As String) As stuRESPOSTA_OFFLINE

    ''' <summary>
    ''' Unlike RecebeRegistros, the rejected table here is passed by value, so rows the service adds
    ''' to it are not sent back to the caller.
    ''' </summary>
    <OperationContract>
    Function SolicitarBackupDeAcessos(IDEquipamento As Integer, dataInicial As Date, dataFinal As Date, datatableRejeitados As DataTableRejeitados) As stuRESPOSTA_OFFLINE

    <OperationContract>
    Function EnviarListaFeriados(IDEquipamento As Integer) As stuRESPOSTA_OFFLINE

    <OperationContract>
    Function ReceberStatusEquipamento(IDEquipamento As Integer) As DataTable

    <OperationContract>
    Function RetornarListaEquipamento(IDEquipamento As Integer) As DataTable

    <OperationContract>
    Function ApagarLista(IDEquipamento As Integer, tipo As DigiconMcaNet.TipoLista) As stuRESPOSTA_OFFLINE

    ''' <summary>
    ''' Not marked IsOneWay, so the client still waits for the service to finish this call even
    ''' though nothing is returned.
    ''' </summary>
    <OperationContract>
    Sub CancelarComunicacaoOffline(IDEquipamento As Integer)
End Interface
