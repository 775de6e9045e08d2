' Holds the connection state for one controller driven through a Kernel7x.Alternativo object, and
' converts its settings between backslash-delimited strings and configuration structures. The
' three parsers read their fields by position and the matching RetornaString overloads write them
' back in the same order, so a string built by one can be read back by the other.
' RetornaUltimoErro asks the kernel for the error of the thread held in H7xThread, so mKernel must
' be set, for example through UsarKernelInstanciado, before it is called. AbortarOperacao only
' raises a flag, and the other members read or change the shared fields directly.
Imports System.ServiceModel.Channels

Partial Public Class Henry7x
    Implements IEquipamentoOffline
    Implements IDisposable

    Private mHamSuprema As Suprema.UFScanner
    Private manSuprema As Suprema.UFScannerManager = Nothing
    Private mMatcher As Suprema.UFMatcher

    Public Const UF_TEMPLATE_SIZE As Integer = 384

    ''' <summary>
    ''' Declared WithEvents, so any Handles clauses bound to this field are re-attached each time a
    ''' new kernel object is assigned to it.
    ''' </summary>
    Private WithEvents mKernel As Kernel7x.Alternativo
    ''' <summary>
    ''' Thread id passed to the kernel when asking for its last error. It stays at -1 until
    ''' something assigns a real thread.
    ''' </summary>
    Public H7xThread As Integer = -1

    Private stuC7X As ConfigHenry7x
    Private stuEQUIP As Equipamentos.stuEQUIPAMENTO
    ''' <summary>
    ''' Created with the instance, so this list is never Nothing, even before any offline data is
    ''' loaded.
    ''' </summary>
    Private ListaDadosOffline As New List(Of stuDADOSOFFLINE)

    'Controla processos
    Private usou_ja_instanciado As Boolean
    Private versao_incorreta As Boolean

    Const N_TENTATIVAS As Integer = 5
    Public Const CARD7X_ERRO_BIO_KEY_OVERLIMIT As Integer = 601

    Private minhaSESSAO As Sessao
    Dim mCancelar_Leitura_Continua As Boolean
    Private trdCAPTURA_CONTINUA As Threading.Thread

    Public Event Mensagem As IEquipamentoOffline.MensagemEventHandler Implements IEquipamentoOffline.Mensagem
    Public Event TemplateInserida As TemplateInseridaEventHandler

    Private _sincronizado As Boolean
    Public Event SincroniaGPRS As SincroniaGPRSEventHandler

    'Controle de envio de mensagem em caso de erro
    Private _cancelar_op As Boolean
    Private tentativas_gprs As Integer
    Private _Ultimo_Erro_Kernel As Integer

    Private disposedValue As Boolean

    ''' <summary>
    ''' Keeps the caller's session so that GravaErro can log conversion failures against it. Only
    ''' the reference is stored.
    ''' </summary>
    Public Sub New(ByRef SessaoAtual As Sessao)
        minhaSESSAO = SessaoAtual
    End Sub

#Region "Propriedades"
    ''' <summary>
    ''' Returns the first nonzero kernel error and keeps it. While the cached value is 0 it asks
    ''' mKernel about H7xThread each time. Once a nonzero code is stored, later kernel errors are
    ''' never read, because nothing shown resets _Ultimo_Erro_Kernel. If mKernel is Nothing the call
    ''' throws a NullReferenceException.
    ''' </summary>
    Public Function RetornaUltimoErro() As Integer
        If (_Ultimo_Erro_Kernel = 0) Then
            Dim Ultimo_erro As Integer = mKernel.ThreadLastError(H7xThread)
            If Ultimo_erro <> 0 Then
                _Ultimo_Erro_Kernel = Ultimo_erro
            End If
        End If
        Return _Ultimo_Erro_Kernel
    End Function
    ''' <summary>
    ''' Only sets the cancellation flag. Nothing in this class clears it, so it stays set for the
    ''' life of the instance.
    ''' </summary>
    Public Sub AbortarOperacao()
        _cancelar_op = True
    End Sub
#End Region

#Region "Conversões de configurações"

#Region "Configura(Controladora)"
    ''' <summary>
    ''' Nothing, DBNull or an empty value returns a default structure. Otherwise the text is split
    ''' on backslashes and the first three parts fill Rele1 to Rele3, so "1\0\1" gives "1", "0" and
    ''' "1". Any parts after the third are ignored. With fewer than three parts the indexing throws,
    ''' and no handler catches it here.
    ''' </summary>
    Public Function RetornaConfig7xControladora(ByVal Config As Object) As Config7xControladora
        Dim CONFIGURACAO As New Config7xControladora
        If IsNothing(Config) OrElse IsDBNull(Config) OrElse Config.ToString.Length = 0 Then
            Return CONFIGURACAO
        End If

        ' In Visual Basic "\" is a plain backslash and not an escape character, so this splits on
        ' the same separator that RetornaString joins with.
        Dim ARRAY_CONFIG() As String = Config.ToString.Split("\")

        Dim IND As Byte = 0
        CONFIGURACAO.Rele1 = ARRAY_CONFIG(IND) : IND += 1
        CONFIGURACAO.Rele2 = ARRAY_CONFIG(IND) : IND += 1
        CONFIGURACAO.Rele3 = ARRAY_CONFIG(IND) : IND += 1

        Return CONFIGURACAO
    End Function
    ''' <summary>
    ''' The array bound of 2 gives three elements, so the result always has exactly three parts,
    ''' such as "1\0\1", which RetornaConfig7xControladora reads back in the same order. A relay
    ''' value that itself contains a backslash would shift the parts when the string is parsed
    ''' again.
    ''' </summary>
    Public Function RetornaString(ByVal stuCONFIG As Config7xControladora) As String
        Dim ARRAY_CONFIG(2) As String

        Dim IND As Byte = 0
        ARRAY_CONFIG(IND) = stuCONFIG.Rele1 : IND += 1
        ARRAY_CONFIG(IND) = stuCONFIG.Rele2 : IND += 1
        ARRAY_CONFIG(IND) = stuCONFIG.Rele3 : IND += 1

        Return String.Join("\", ARRAY_CONFIG)
    End Function
#End Region

#Region "Configura(Pessoa)"
    ''' <summary>
    ''' Works the same way as the controller parser: empty or missing input gives defaults, the
    ''' first three backslash-separated parts fill the relays in order, and fewer than three parts
    ''' throw uncaught.
    ''' </summary>
    Public Function RetornaConfig7xPessoa(ByVal Config As Object) As Config7xPessoa
        Dim CONFIGURACAO As New Config7xPessoa
        If IsNothing(Config) OrElse IsDBNull(Config) OrElse Config.ToString.Length = 0 Then
            Return CONFIGURACAO
        End If

        Dim ARRAY_CONFIG() As String = Config.ToString.Split("\")

        Dim IND As Byte = 0
        CONFIGURACAO.Rele1 = ARRAY_CONFIG(IND) : IND += 1
        CONFIGURACAO.Rele2 = ARRAY_CONFIG(IND) : IND += 1
        CONFIGURACAO.Rele3 = ARRAY_CONFIG(IND) : IND += 1

        Return CONFIGURACAO
    End Function
    ''' <summary>
    ''' Writes the three relay values as three backslash-separated parts, in the order
    ''' RetornaConfig7xPessoa reads them.
    ''' </summary>
    Public Function RetornaString(ByVal stuCONFIG As Config7xPessoa) As String
        Dim ARRAY_CONFIG(2) As String

        Dim IND As Byte = 0
        ARRAY_CONFIG(IND) = stuCONFIG.Rele1 : IND += 1
        ARRAY_CONFIG(IND) = stuCONFIG.Rele2 : IND += 1
        ARRAY_CONFIG(IND) = stuCONFIG.Rele3 : IND += 1

        Return String.Join("\", ARRAY_CONFIG)
    End Function
#End Region

#Region "ConfigEquipamento"
    ''' <summary>
    ''' All defaults are assigned before the input is checked, so an empty or Nothing string returns
    ''' a fully defaulted configuration. Fields that the parser does not set keep these values when
    ''' the string is short.
    ''' </summary>
    Public Function RetornaConfigEquipamento(ByVal Config As String) As ConfigHenry7x
        Dim CONFIGURACAO As New ConfigHenry7x

        CONFIGURACAO.ModoComunicacao = ModoCom7x.Offline
        CONFIGURACAO.PortaTCPIP = 3000
        CONFIGURACAO.Digitos = 8
        CONFIGURACAO.Selecionados = ""
        CONFIGURACAO.EntradaViaTeclado = 2
        CONFIGURACAO.Sensor1Reles = ""
        CONFIGURACAO.Sensor2Reles = ""
        CONFIGURACAO.Leitor1 = 1
        CONFIGURACAO.Leitor3 = 1
        CONFIGURACAO.ControleAcesso = ControleAcesso7x.LivreparaTodos
        CONFIGURACAO.Senha = ""
        CONFIGURACAO.ModoGravacao = ModoGravacao7x.GravarLiberados
        CONFIGURACAO.MSGPadraoLinha1 = ""
        CONFIGURACAO.MSGPadraoLinha2 = ""
        CONFIGURACAO.MSGEntradaLinha1 = ""
        CONFIGURACAO.MSGEntradaLinha2 = ""
        CONFIGURACAO.MSGSaidaLinha1 = ""
        CONFIGURACAO.MSGSaidaLinha2 = ""
        CONFIGURACAO.LatenciaOffline = 1
        CONFIGURACAO.TimeoutProcessamento = 10
        CONFIGURACAO.GPRSTimeoutSincronizacao = 10

        If IsNothing(Config) OrElse Config.Length = 0 Then
            Return CONFIGURACAO
        End If

        ' Fields are assigned in order inside the Try block. If the string runs out or a part
        ' cannot be converted to its field's type, the fields already read keep their parsed
        ' values, the rest keep the defaults above, and the error is logged instead of being
        ' thrown.
        Try
            Dim ARRAY_CONFIG() As String = Config.Split("\")

            Dim Index As Integer = 0
            ' Indexes 0 to 66 (67 fields) are read without a length check, so a string with fewer
            ' than 67 parts ends in the Catch block. In that case the defaults survive only for
            ' the fields after the failing position.
            CONFIGURACAO.ModoComunicacao = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.Serial485 = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.PortaTCPIP = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.Digitos = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.DigitosAutomaticos = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.Selecionados = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.LetrasCrachas = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.PadraoD = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.PadraoT = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.EntradaViaTeclado = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.Rele1Acionamento = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.Rele1NA = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.Rele1Tempo = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.Rele2Acionamento = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.Rele2NA = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.Rele2Tempo = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.Rele3Acionamento = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.Rele3NA = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.Rele3Tempo = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.Rele4Acionamento = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.Rele4NA = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.Rele4Tempo = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.Rele5Acionamento = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.Rele5NA = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.Rele5Tempo = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.Sensor1Ativar = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.Sensor1Porta = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.Sensor1Reles = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.Sensor2Ativar = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.Sensor2Porta = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.Sensor2Reles = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.Leitor1 = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.Leitor2 = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.Leitor3 = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.RevistaTipo = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.RevistaPercentual = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.ControleAcesso = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.Master = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.Senha = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.OcultarDigitos = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.Sinalizar50 = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.CatracaInvertida = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.CatracaDuploAc = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.BiometriaOnline = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.Digitais1p1 = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.LeitorasNDigitais = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.Visitantes = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.Funcoes = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.LiberarAmbos = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.TratarPeriodoBloqueio = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.AutoOn = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.AntiPassBack = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.AntiModoEntSai = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.AntiTempoBloqueio = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.ModoGravacao = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.HibernarTempo = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.MSGPadraoEstilo = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.MSGPadraoLinha1 = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.MSGPadraoLinha2 = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.MSGEntradaEstilo = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.MSGEntradaLinha1 = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.MSGEntradaLinha2 = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.MSGEntradaTempo = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.MSGSaidaEstilo = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.MSGSaidaLinha1 = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.MSGSaidaLinha2 = ARRAY_CONFIG(Index) : Index += 1
            CONFIGURACAO.MSGSaidaTempo = ARRAY_CONFIG(Index) : Index += 1

            'Novas configurações.....
            If ARRAY_CONFIG.Length >= 68 Then
                CONFIGURACAO.DesativarICMP = ARRAY_CONFIG(Index)
            End If
            Index += 1

            If ARRAY_CONFIG.Length >= 69 Then
                CONFIGURACAO.AmbosLadosExcetoVisitantes = ARRAY_CONFIG(Index)
            End If
            Index += 1

            'Acrescentadas em: 7.2.21
            If ARRAY_CONFIG.Length >= 70 Then
                CONFIGURACAO.AmbosLadosLeitoras = ARRAY_CONFIG(Index)
            End If
            Index += 1

            If ARRAY_CONFIG.Length >= 71 Then
                CONFIGURACAO.ProcessoPortaAbertaID = ARRAY_CONFIG(Index)
            End If
            Index += 1

            If ARRAY_CONFIG.Length >= 72 Then
                CONFIGURACAO.ProcessoPortaArrombadaID = ARRAY_CONFIG(Index)
            End If
            Index += 1

            If ARRAY_CONFIG.Length >= 73 Then
                CONFIGURACAO.ProcessoBotoeiraID = ARRAY_CONFIG(Index)
            End If
            Index += 1

            If ARRAY_CONFIG.Length >= 74 Then
                CONFIGURACAO.ProcessoPortaForcadaID = ARRAY_CONFIG(Index)
            End If
            Index += 1

            ' For example, a 70-part string fills everything up to AmbosLadosLeitoras and leaves
            ' TimeoutProcessamento at 10, LatenciaOffline at 1 and GPRSTimeoutSincronizacao at 10,
            ' because those need 75, 76 and 78 parts.
            If ARRAY_CONFIG.Length >= 75 Then
                CONFIGURACAO.TimeoutProcessamento = ARRAY_CONFIG(Index)
            End If
            Index += 1

            If ARRAY_CONFIG.Length >= 76 Then
                CONFIGURACAO.LatenciaOffline = ARRAY_CONFIG(Index)
            End If
            Index += 1

            'Acrescentado em: 7.2.27
            If ARRAY_CONFIG.Length >= 77 Then
                CONFIGURACAO.SomAoDigitar = ARRAY_CONFIG(Index)
            End If
            Index += 1

            'Acrescentado em: 7.2.40
            If ARRAY_CONFIG.Length >= 78 Then
                CONFIGURACAO.GPRSTimeoutSincronizacao = ARRAY_CONFIG(Index)
            End If
            Index += 1

            'Acrescentado em: 7.2.41
            If ARRAY_CONFIG.Length >= 79 Then
                CONFIGURACAO.GPRSResetConexao = ARRAY_CONFIG(Index)
            End If
            Index += 1

            'Acrescentado em: 7.2.47
            If ARRAY_CONFIG.Length >= 80 Then
                CONFIGURACAO.TipoLiberacaoBraco = ARRAY_CONFIG(Index)
            End If
            Index += 1

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
        End Try

        Return CONFIGURACAO
    End Function
    ''' <summary>
    ''' The array bound of 79 gives 80 elements, so every string built here passes all of the
    ''' parser's length checks. The write order must match RetornaConfigEquipamento exactly. To add
    ''' a field, raise this bound by one, append the field last, and give the parser a matching read
    ''' that needs one more part.
    ''' </summary>
    Public Function RetornaString(ByVal stuCONFIG As ConfigHenry7x) As String
        Dim ARRAY_CONFIG(79) As String

        Dim Index As Integer = 0
        ' Each value is converted to text when it is stored in the string array. Enum and numeric
        ' fields are therefore written as their underlying values, which the parser converts back
        ' when assigning to the structure.
        ARRAY_CONFIG(Index) = stuCONFIG.ModoComunicacao : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.Serial485 : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.PortaTCPIP : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.Digitos : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.DigitosAutomaticos : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.Selecionados : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.LetrasCrachas : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.PadraoD : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.PadraoT : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.EntradaViaTeclado : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.Rele1Acionamento : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.Rele1NA : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.Rele1Tempo : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.Rele2Acionamento : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.Rele2NA : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.Rele2Tempo : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.Rele3Acionamento : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.Rele3NA : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.Rele3Tempo : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.Rele4Acionamento : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.Rele4NA : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.Rele4Tempo : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.Rele5Acionamento : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.Rele5NA : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.Rele5Tempo : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.Sensor1Ativar : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.Sensor1Porta : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.Sensor1Reles : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.Sensor2Ativar : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.Sensor2Porta : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.Sensor2Reles : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.Leitor1 : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.Leitor2 : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.Leitor3 : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.RevistaTipo : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.RevistaPercentual : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.ControleAcesso : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.Master : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.Senha : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.OcultarDigitos : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.Sinalizar50 : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.CatracaInvertida : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.CatracaDuploAc : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.BiometriaOnline : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.Digitais1p1 : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.LeitorasNDigitais : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.Visitantes : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.Funcoes : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.LiberarAmbos : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.TratarPeriodoBloqueio : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.AutoOn : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.AntiPassBack : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.AntiModoEntSai : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.AntiTempoBloqueio : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.ModoGravacao : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.HibernarTempo : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.MSGPadraoEstilo : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.MSGPadraoLinha1 : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.MSGPadraoLinha2 : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.MSGEntradaEstilo : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.MSGEntradaLinha1 : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.MSGEntradaLinha2 : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.MSGEntradaTempo : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.MSGSaidaEstilo : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.MSGSaidaLinha1 : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.MSGSaidaLinha2 : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.MSGSaidaTempo : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.DesativarICMP : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.AmbosLadosExcetoVisitantes : Index += 1

        'Acrescentadas em: 7.2.21
        ARRAY_CONFIG(Index) = stuCONFIG.AmbosLadosLeitoras : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.ProcessoPortaAbertaID : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.ProcessoPortaArrombadaID : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.ProcessoBotoeiraID : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.ProcessoPortaForcadaID : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.TimeoutProcessamento : Index += 1
        ARRAY_CONFIG(Index) = stuCONFIG.LatenciaOffline : Index += 1

        'Acrescentado em: 7.2.27
        ARRAY_CONFIG(Index) = stuCONFIG.SomAoDigitar : Index += 1

        'Acrescentado em: 7.2.40
        ARRAY_CONFIG(Index) = stuCONFIG.GPRSTimeoutSincronizacao : Index += 1

        'Acrescentado em: 7.2.41
        ARRAY_CONFIG(Index) = stuCONFIG.GPRSResetConexao : Index += 1

        'Acrescentado em: 7.2.47
        ARRAY_CONFIG(Index) = stuCONFIG.TipoLiberacaoBraco : Index += 1

        ' The result joins 80 parts with 79 backslashes. As with the smaller overloads, a value
        ' that contains a backslash, such as a message line or the password, would shift every
        ' later field when the string is parsed again.
        Return String.Join("\", ARRAY_CONFIG)
    End Function
#End Region

#End Region

#Region "Criação do Kernel"
    'Controla processos
    Public Sub UsarKernelInstanciado(ByRef NovoKernel As Kernel7x.Alternativo)
        ' The flag records that the kernel came from the caller rather than being created by this
        ' instance. The reference is stored as given, so both sides share the same object.
        usou_ja_instanciado = True
        mKernel = NovoKernel
    End Sub
#End Region

#Region "Multicast"
    Private _ComunicandoServidor As Boolean
    Property ComunicandoServidor() As Boolean
        Get
            Return _ComunicandoServidor
        End Get
        Set(ByVal value As Boolean)
            _ComunicandoServidor = value
        End Set
    End Property
#End Region

End Class
