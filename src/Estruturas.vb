' Declares value-type records for biometric access requests and answers, online and offline
' communication results, offline access records and integration settings. DataContract and
' DataMember names fix the serialized names apart from the .NET field names. Renaming a field
' keeps serialized data readable, but editing a Name string does not. As structures, they are
' copied on assignment, and every field defaults to zero, False or Nothing.
Imports System.Runtime.Serialization

''' <summary>
''' In a default instance Template is Nothing, EquipamentoID is 0 and Saida is False.
''' </summary>
<DataContract(Name:="DadosDeAcessoBiometrico")>
Public Structure stuACESSO_SUPREMA
    <DataMember(Name:="stuACESSO_SUPREMA.Template")> Public Template As Byte()
    <DataMember(Name:="stuACESSO_SUPREMA.EquipamentoID")> Public EquipamentoID As Integer
    <DataMember(Name:="stuACESSO_SUPREMA.Saida")> Public Saida As Boolean
End Structure

<DataContract(Name:="DadosDeRespostaDeAcessoBiometrico")>
Public Structure stuRESPOSTA_ACESSO_SUPREMA
    ''' <summary>
    ''' Dim fields in a structure are Public, so these members are as accessible as the Public ones
    ''' above.
    ''' </summary>
    <DataMember(Name:="stuRESPOSTA_ACESSO_SUPREMA.DataHora")> Dim DataHora As Date
    <DataMember(Name:="stuRESPOSTA_ACESSO_SUPREMA.PessoaID")> Dim PessoaID As Integer
    <DataMember(Name:="stuRESPOSTA_ACESSO_SUPREMA.Resposta")> Dim Resposta As String
    <DataMember(Name:="stuRESPOSTA_ACESSO_SUPREMA.Negado")> Dim Negado As Boolean
End Structure

''' <summary>
''' Carries no contract attributes, so no serialized names are fixed for it. Data holds the date,
''' and the time is kept separately as text in Hora.
''' </summary>
Public Structure stuDADOSOFFLINE
    Dim Matricula As String
    Dim Data As Date
    Dim Hora As String
    Dim EquipamentoID As Integer
    Dim EquipamentoCodigo As String
    Dim TipoRegistro As TiposRegistroAcesso
    Dim Funcao As Integer
    Dim Negado As Boolean
    Dim Confirmado As Boolean
    Dim TipoPeriferico As TiposPerifericos
    Dim TipoEvento As TiposEventoRegsOffline
End Structure

<DataContract(Name:="DadosDeRespostaOnline")>
Public Structure stuRESPOSTA_ONLINE
    ''' <summary>
    ''' A default instance has Liberacao = Negado and TipoAcessoNegado = AcessoLimitado, both value
    ''' 0, so an unfilled answer reads as a denial.
    ''' </summary>
    <DataMember(Name:="RespostaOnline.Liberacao")> Public Liberacao As TiposRespostaOnline
    <DataMember(Name:="RespostaOnline.Mensagem")> Public Mensagem As String
    ''' <summary>
    ''' Held as a Byte, which limits it to 0 through 255.
    ''' </summary>
    <DataMember(Name:="RespostaOnline.TempoMensagem")> Public TempoMensagem As Byte
    <DataMember(Name:="RespostaOnline.EhVisitante")> Public EhVisitante As Boolean
    <DataMember(Name:="RespostaOnline.TipoAcessoNegado")> Public TipoAcessoNegado As TipoAcessoNegado
    <DataMember(Name:="RespostaOnline.SemDigital")> Public SemDigital As Boolean
End Structure

<DataContract(Name:="DadosDeRespostaDeComunicacaoOffline")>
Public Structure stuRESPOSTA_OFFLINE
    ''' <summary>
    ''' A default instance reports ErroComunicacao False with RegistrosProcessados 0.
    ''' </summary>
    <DataMember(Name:="stuRESPOSTA_OFFLINE.ErroComunicacao")> Dim ErroComunicacao As Boolean
    <DataMember(Name:="stuRESPOSTA_OFFLINE.MensagemErro")> Dim MensagemErro As String
    <DataMember(Name:="stuRESPOSTA_OFFLINE.RegistrosProcessados")> Dim RegistrosProcessados As Integer
End Structure

''' <summary>
''' PessoasClassifs is Nothing until assigned. Sistema defaults to PontoGalnelia4, the only
''' member of its enum.
''' </summary>
Public Structure stuINTEGRACAO_CONFIG
    Public Sistema As TiposSistemaIntegracao
    ''' <summary>
    ''' Defaults to ADONet, the zero member of TiposBancoDeDados.
    ''' </summary>
    Public BancoTipo As TiposBancoDeDados
    Public BancoServidor As String
    Public BancoNome As String
    Public BancoUsuario As String
    Public BancoSenha As String
    Public PessoasExportacao As TiposExportacaoPessoas
    ''' <summary>
    ''' A default instance also has BancoServidor, BancoNome, BancoUsuario and BancoSenha as
    ''' Nothing.
    ''' </summary>
    Public PessoasClassifs() As String
    Public AcessosExportacao As TiposExportacaoAcessos
    Public AcessosFuncao As Integer
    Public AcessosEnquadramento As TiposEnquadramentos
    Public Ativar As Boolean
    Public CampoIntegracao As TipoCampoIntegracao
    Public SQLServerAutenticacaoWindows As Boolean
End Structure
