' Drives access-control terminals through the Comunicador library in two modes. In offline mode,
' each public operation calls Conectar, which leaves prvINDICE on the device. The operation then
' exchanges files in the session's application folder: Configuracao.ini, Usuarios.prv,
' Digitais.bin and a temporary coleta file. In online mode, LigaOnline adds devices to listaOnline
' and to a parallel ListaDadosOffline list at the same position, and one background thread,
' ReconectaOnline, logs in again to devices that OnDesconecta has flagged. Library events are
' relayed to this class's own events on new threads. Device settings are stored as a
' backslash-separated string written by RetornaString and read back by RetornaConfig.
Imports Proveu.Comunicador
Imports Galnelia.Comum.ArquivoDeBatidas
Imports Galnelia.Comum.Equipamentos
Imports System.IO
Imports System.Text
Imports UNIONCOMM.SDK.UCBioBSP

Public Class ProveuAcesso
    Implements IEquipamentoOffline
    ''' <summary>
    ''' Upper bound for the people list sent by EnviarPessoasConfiguracoes. The check adds one to
    ''' the list count, so 12,609 entries pass and 12,610 are refused.
    ''' </summary>
    Public Const LIMITE_LISTA_USUARIOS As Int32 = 12611

#Region "Online"
    ''' <summary>
    ''' Stop flag for the ReconectaOnline loop, set by FinalizaOnline when the last online device is
    ''' removed. The loop reads it only after a full pass, so a flag set during the 3-second sleep
    ''' takes effect after one more pass.
    ''' </summary>
    Private pararOnline As Boolean
    ''' <summary>
    ''' Single background thread running ReconectaOnline for all online devices. LigaOnline starts
    ''' it only when it is Nothing and a login has just succeeded. FinalizaOnline joins it for up to
    ''' 20 seconds and sets it back to Nothing once no devices remain.
    ''' </summary>
    Dim thrRECONECTAR As Threading.Thread
    ''' <summary>
    ''' When True, Conectar opens no session and only points prvINDICE at the device's entry in
    ''' listaOnline, and Desconectar returns without closing anything. This lets offline operations
    ''' reuse the connections held by online mode.
    ''' </summary>
    Public ComunicandoOffineDuranteOnline As Boolean

    ''' <summary>
    ''' One entry per device in online mode. It is a class, so changes made through
    ''' listaOnline.Item(i), such as clearing Reconectar inside a With block, act on the stored
    ''' object rather than on a copy. Indice is the device's position inside
    ''' objPROVEU.ListaEquipamentos, which differs from the entry's own position in listaOnline.
    ''' </summary>
    Private Class stuLISTA_EQUIPS
        Public stEquip As stuEQUIPAMENTO
        Public stConfig As stuCONFIG_PROVEU
        Public Indice As Integer
        ''' <summary>
        ''' Set by OnDesconecta and cleared by ReconectaOnline after a successful login; only
        ''' entries carrying this flag are retried.
        ''' </summary>
        Public Reconectar As Boolean
    End Class
    ''' <summary>
    ''' Collected records used when no device is online (listaOnline empty).
    ''' RetornaListaDadosOffline hands out this same list object, and the parameterless
    ''' ApagaListaDadosOffline empties it.
    ''' </summary>
    Private RegistrosOffline As List(Of stuDADOSOFFLINE) = New List(Of stuDADOSOFFLINE)
    ''' <summary>
    ''' Per-device collected records kept parallel to listaOnline. LigaOnline appends to both lists
    ''' and FinalizaOnline removes the same position from both, which keeps position i here matched
    ''' to listaOnline item i. Any new code that adds or removes entries must do so in both lists.
    ''' </summary>
    Private ListaDadosOffline As List(Of List(Of stuDADOSOFFLINE)) = New List(Of List(Of stuDADOSOFFLINE))
    ''' <summary>
    ''' Declared WithEvents so the objPROVEU_* handlers below receive the library's events. Conectar
    ''' and LigaOnline create it when it is Nothing. Desconectar sets it to Nothing, which makes
    ''' RecebeRegistrosOffline and ExecutaGerenciadorBiometrico open their own connection on their
    ''' next call.
    ''' </summary>
    Private WithEvents objPROVEU As Proveu.Comunicador.Comunicador
    Private minhaSESSAO As Sessao
    ''' <summary>
    ''' Index into objPROVEU.ListaEquipamentos used by every offline operation. Conectar fills it.
    ''' LigaOnline and ReconectaOnline set it just before calling RecebeRegistrosOffline, so the
    ''' collection reads from the device that has just logged in.
    ''' </summary>
    Private prvINDICE As Integer
    ''' <summary>
    ''' Filled by Conectar and EnviarPessoasConfiguracoes. SalvaArquivoConfiguracoes writes the ini
    ''' from it, and RecebeRegistrosOffline reads TipoLeitor from it.
    ''' </summary>
    Private sMConfig As stuCONFIG_PROVEU 'Guarda as configurações na memória para inicialização e seu uso nos métodos
    ''' <summary>
    ''' Read by LimparSenhaNova for the device ID and the stored config string it rewrites.
    ''' </summary>
    Private sMEquip As stuEQUIPAMENTO 'Equipamento armazenado na memória para uso nos métodos onde o mesmo é necessário
    Private estaOnline As Boolean = False
    ''' <summary>
    ''' Fingerprint matcher for online requests. CarregarListaDigitais creates and loads it, and
    ''' OnSolicitarAcesso calls it whenever a request carries a template, so it must be loaded
    ''' before online access begins.
    ''' </summary>
    Private _reconhecimentoOnline As VirdiFOH02.ReconhecimentoRemoto

    ''' <summary>
    ''' Progress text for the caller, such as how many people are being sent or how many records
    ''' arrived.
    ''' </summary>
    Public Event Mensagem As IEquipamentoOffline.MensagemEventHandler Implements IEquipamentoOffline.Mensagem

    ''' <summary>
    ''' Raised on a new thread for each access request. indiceProveu is the library-side index that
    ''' the handler passes back to RespondeOnline; idEquipamento is the database ID taken from
    ''' listaOnline.
    ''' </summary>
    Public Event RegistroOnline(indiceProveu As Integer, idEquipamento As Integer, numeroCracha As String, _
        periferico As TiposPerifericos, operacao As TipoSentidoProveu, dataHora As String, crachaMestre As String)
    ''' <summary>
    ''' Raised on a new thread with the raw status integer the device reported, converted to
    ''' TipoStatusProveu.
    ''' </summary>
    Public Event StatusOnline(EquipamentoID As Integer, status As TipoStatusProveu)
    ''' <summary>
    ''' Raised with True after a login in LigaOnline or ReconectaOnline and with False from
    ''' OnDesconecta, always on a separate thread.
    ''' </summary>
    Public Event MudouEstadoOnline(Conectado As Boolean, EquipamentoID As Integer)
    ''' <summary>
    ''' Raised after a login when the collection put at least one record in that device's
    ''' ListaDadosOffline list; handlers then read the records with RetornaListaDadosOffline(ID).
    ''' </summary>
    Public Event ExistemRegistrosOffline(EquipamentoID As Integer)

    ''' <summary>
    ''' Online devices in the order LigaOnline added them, searched linearly either by database ID
    ''' or by library index.
    ''' </summary>
    Dim listaOnline As List(Of stuLISTA_EQUIPS) = New List(Of stuLISTA_EQUIPS)
#End Region

    ''' <summary>
    ''' RetornaString stores the numeric values of these enums, and RetornaConfig reads them back
    ''' with CInt, so renumbering a member changes the meaning of configurations already saved.
    ''' </summary>
    Public Enum OpcoesTipoLeitor
        Infravermelho = 0
        Proximidade = 1
    End Enum

    ''' <summary>
    ''' Written to Configuracao.ini as NAO, LISTA or REMOTO.
    ''' </summary>
    Public Enum TipoExigeBiometria
        Desativado = 0
        Lista = 1
        Remoto = 2
    End Enum

    Public Enum TipoGravacaoRegistros
        Todos = 0
        Bloqueados = 1
        Liberados = 2
        NaoGravar = 3
    End Enum

    ''' <summary>
    ''' Written to Configuracao.ini as DESATIVADO, ENTRADA, SAIDA or ENTRADASAIDA.
    ''' </summary>
    Public Enum TipoManterBracoLiberado
        Desativado = 0
        Entrada = 1
        Saida = 2
        Entrada_e_Saida = 3
    End Enum

    ''' <summary>
    ''' Written to Configuracao.ini as NAOREGISTRAR, BLOQUEAR or SOBRESCREVER.
    ''' </summary>
    Public Enum TipoMemoriaCheia
        NaoRegistrar = 0
        Bloquear = 1
        Sobrescrever = 2
    End Enum

    ''' <summary>
    ''' Written to Configuracao.ini as the codes 25, 39, 25C, ABA and WI, in the same order as the
    ''' members.
    ''' </summary>
    Public Enum OpcoesTipoCodigoCracha
        Barras2de5Intercalado = 0
        Barras3de9 = 1
        Barras2de5Cripto = 2
        ProximidadeAbaTrack2 = 3
        ProximidadeWiegand = 4
    End Enum

    ''' <summary>
    ''' Written to Configuracao.ini as DESABILITADO, MODULO10, MODULO10-1, MODULO11 and MODULO11-1.
    ''' </summary>
    Public Enum TipoDigitoVerificador
        Desativado = 0
        Modulo10_Peso2 = 1
        Modulo10_Peso3 = 2
        Modulo11_Peso_sem_limite = 3
        Modulo11_Peso9 = 4
    End Enum

    ''' <summary>
    ''' StrTipoAcaoLeitor turns each member into its name in upper case without separators. Pergunta
    ''' and any value outside the list both become PERGUNTA.
    ''' </summary>
    Public Enum TipoAcaoLeitor
        Desativado = 0
        EntradaSaida = 1
        Entrada = 2
        Saida = 3
        SaidaEntrada = 4
        Automatico = 5
        Pergunta = 6
    End Enum

    Public Enum TipoPerifericoProveu
        Cracha = 1
        Teclado = 2
        Biometria = 3
        Cracha_Com_Biometria = 4
        Teclado_Com_Biometria = 5
    End Enum

    ''' <summary>
    ''' Values carried by StatusOnline; OnStatusAcesso forwards the device's integer without
    ''' checking it against this list.
    ''' </summary>
    Public Enum TipoStatusProveu
        FalhaValidacaoBiometrica = 0
        GirouEntrada = 1
        GirouSaida = 2
        NaoGirou = 3
        DesistenciaDeAcesso = 4
    End Enum

    ''' <summary>
    ''' Type of the operacao argument of RegistroOnline; the request's integer is passed through as
    ''' received.
    ''' </summary>
    Public Enum TipoSentidoProveu
        Automatico = 0
        Entrada = 1
        Saida = 2
    End Enum

    ''' <summary>
    ''' Passed to ResponderSolicitacaoAcesso by RespondeOnline to say which direction, if any, to
    ''' release.
    ''' </summary>
    Public Enum TipoAcaoAcesso
        Bloquear = 0
        LiberarEntrada = 1
        LiberarSaida = 2
        LiberarAmbos = 3
    End Enum

    Public Enum TipoAcaoBiometria
        NaoExige = 0
        Exige = 1
    End Enum

    ''' <summary>
    ''' Result codes compared directly with the integers the Comunicador library returns, so each
    ''' value must equal the library's code. RetornaMensagemErro turns them into text, and any code
    ''' it does not list, including RETORNO_OK, falls to a generic message.
    ''' </summary>
    Public Enum TipoErroFuncoes
        RETORNO_OK = 0
        ERRO_DLL_NAO_INICIALIZADA = 1
        ERRO = 2
        TIMEOUT = 3

        ERRO_INICIALIZADA = 4

        ERRO_LISTAR_EQUIPAMENTOS = 16
        ERRO_INICIAR_LOG = 18
        ERRO_NS_INVALIDO = 19
        ERRO_IP_INVALIDO = 20
        ERRO_ADICIONAR_EQUIPAMENTO = 21
        ERRO_EQUIPAMENTO_EXISTENTE = 22
        ERRO_REMOVER_EQUIPAMENTO = 23
        ERRO_EQUIPAMENTO_NAOLOCALIZADO = 24

        ERRO_EQUIPAMENTO_DUPLICADO = 48
        ERRO_CONECTAR_EQUIPAMENTO = 25

        ERRO_EQUIPAMENTO_CONECTADO = 32
        ERRO_EQUIPAMENTO_COMANDOINVALIDO = 33
        ERRO_EQUIPAMENTO_OCUPADO = 34
        ERRO_EQUIPAMENTO_NAOLOGADO = 35
        ERRO_EQUIPAMENTO_NAOCONECTADO = 36
        ERRO_EQUIPAMENTO_LAYOUTNAOSUPORTADO = 37
        ERRO_EQUIPAMENTO_VERSAOINCOMPATIVEL = 38
        ERRO_EQUIPAMENTO_SENHAINVALIDA = 39

        ERRO_DATAHORA_INVALIDA = 64

        ERRO_USR_ARQUIVODIRINEXISTENTE = 100
        ERRO_ARQUIVOINVALIDO = 101
        ERRO_ATUALIZACAO_EQUIPAMENTO = 102
        ''' <summary>
        ''' EnviarPessoasConfiguracoes treats this code as success, while
        ''' AtualizarDigitaisEquipamento reports it as an error.
        ''' </summary>
        SEM_ATUALIZACAO_EQUIPAMENTO = 103

        ERRO_GB_EMEXECUAO = 128 ' It is running.

        RET_COLETA_NENHUMREGISTRO = 144 ' no registers in the time period
        RET_COLETA_PERIODO_INICIO_INVALIDO = 145 ' it came before the equipment date
        RET_COLETA_PERIODO_FINAL_INVALIDO = 146 ' it came after the equipment date
        RET_COLETA_ERROARQUIVO = 147 ' WriteLine failed

        ''' <summary>
        ''' Not a library code: Conectar returns it when its connection steps throw.
        ''' </summary>
        ERRO_DESCONHECIDO = Integer.MaxValue
    End Enum

    ''' <summary>
    ''' The field order here differs from the storage order. What must stay fixed are the 30
    ''' positions used by RetornaString and RetornaConfig, for example SenhaNovaEquipamento at 28
    ''' and ReconhecimentoRemotoDigital at 29.
    ''' </summary>
    Public Structure stuCONFIG_PROVEU
        Public SenhaEquipamento As String
        ''' <summary>
        ''' When not empty, SalvaArquivoConfiguracoes sends this as the device password and Conectar
        ''' tries it after the current one is rejected. LimparSenhaNova promotes it to
        ''' SenhaEquipamento after a successful upload.
        ''' </summary>
        Public SenhaNovaEquipamento As String
        Public ListaCadastral As Boolean
        Public HabilitaDigitacao As Boolean
        Public ExigeBiometria As TipoExigeBiometria
        Public ModoBiometria1N As Boolean
        Public ReconhecimentoRemotoDigital As Boolean
        Public OcultaDigitosTeclado As Boolean
        Public SentidoEntradaHorario As Boolean
        Public LiberarUsuariosCadastrados As Boolean
        Public GravacaoRegistros As TipoGravacaoRegistros
        Public ManterBracoLiberado As TipoManterBracoLiberado
        Public MemoriaCheia As TipoMemoriaCheia
        Public TimeoutLiberacao As Byte
        Public AposTimeoutLiberar As Boolean
        Public TempoAcessoLiberado As Byte
        Public NumeroDigitosCracha As Byte
        Public TipoLeitor As OpcoesTipoLeitor
        Public TipoCodigoCracha As OpcoesTipoCodigoCracha
        Public DigitoVerificador As TipoDigitoVerificador
        Public ValidaQuantidadeDigitos As Boolean
        Public MascaraCracha As String
        Public InicioVerao As String
        Public FimVerao As String
        Public Leitor1 As TipoAcaoLeitor
        Public Leitor2 As TipoAcaoLeitor
        Public Biometria1 As TipoAcaoLeitor
        Public Biometria2 As TipoAcaoLeitor
        Public Teclado As TipoAcaoLeitor
        ''' <summary>
        ''' Used only when LigaOnline registers a device with its IP; Conectar registers by code
        ''' alone and never passes it.
        ''' </summary>
        Public PortaTCPIP As Short
    End Structure

    ''' <summary>
    ''' The session supplies database queries, translations, the application folder and error
    ''' logging. Every file path in this class is built as CaminhoApp &amp; name, so CaminhoApp has
    ''' to end with a path separator.
    ''' </summary>
    Sub New(ByRef sessao As Sessao)
        minhaSESSAO = sessao
    End Sub

    ''' <summary>
    ''' Starts from the default values below and then overwrites them field by field from the stored
    ''' string. An empty or Nothing string returns the defaults unchanged.
    ''' </summary>
    Public Function RetornaConfig(config As String) As stuCONFIG_PROVEU
        Dim stRetorno As stuCONFIG_PROVEU = New stuCONFIG_PROVEU

        stRetorno.SenhaEquipamento = "100001"
        stRetorno.ListaCadastral = False
        stRetorno.HabilitaDigitacao = False
        stRetorno.ExigeBiometria = TipoExigeBiometria.Lista
        stRetorno.ModoBiometria1N = True
        stRetorno.ReconhecimentoRemotoDigital = False
        stRetorno.OcultaDigitosTeclado = False
        stRetorno.SentidoEntradaHorario = False
        stRetorno.LiberarUsuariosCadastrados = True
        stRetorno.GravacaoRegistros = TipoGravacaoRegistros.Todos
        stRetorno.ManterBracoLiberado = TipoManterBracoLiberado.Desativado
        stRetorno.MemoriaCheia = TipoMemoriaCheia.Sobrescrever
        stRetorno.TimeoutLiberacao = 5
        stRetorno.AposTimeoutLiberar = True
        stRetorno.TempoAcessoLiberado = 5
        stRetorno.NumeroDigitosCracha = 10
        stRetorno.TipoLeitor = OpcoesTipoLeitor.Infravermelho
        stRetorno.TipoCodigoCracha = OpcoesTipoCodigoCracha.Barras2de5Intercalado
        stRetorno.DigitoVerificador = TipoDigitoVerificador.Desativado
        stRetorno.ValidaQuantidadeDigitos = False
        stRetorno.MascaraCracha = "D01D02D03D04D05D06D07D08D09D10D11D12D13D14D15D16"
        stRetorno.InicioVerao = ""
        stRetorno.FimVerao = ""
        stRetorno.Leitor1 = TipoAcaoLeitor.EntradaSaida
        stRetorno.Leitor2 = TipoAcaoLeitor.Desativado
        stRetorno.Biometria1 = TipoAcaoLeitor.EntradaSaida
        stRetorno.Biometria2 = TipoAcaoLeitor.Desativado
        stRetorno.Teclado = TipoAcaoLeitor.Pergunta
        stRetorno.PortaTCPIP = 5151
        stRetorno.SenhaNovaEquipamento = ""

        If String.IsNullOrEmpty(config) Then
            Return stRetorno
        Else
            Try
                ' Fields are separated by a single backslash, since VB strings have no escape
                ' sequences, so no stored value such as a password or badge mask may contain one,
                ' or every later field would shift. Parsing runs in index order and stops at the
                ' first failure, which is only logged. For example, a 29-field string fills
                ' positions 0 to 28, then throws at index 29, so ReconhecimentoRemotoDigital keeps
                ' its default False.
                Dim campos() As String = config.Split("\")

                stRetorno.SenhaEquipamento = campos(0)
                stRetorno.ListaCadastral = CBool(campos(1))
                stRetorno.HabilitaDigitacao = CBool(campos(2))
                ' The integer is assigned to the enum by implicit conversion; CBool accepts the
                ' True/False text that RetornaString writes.
                stRetorno.ExigeBiometria = CInt(campos(3))
                stRetorno.ModoBiometria1N = CBool(campos(4))
                stRetorno.OcultaDigitosTeclado = CBool(campos(5))
                stRetorno.SentidoEntradaHorario = CBool(campos(6))
                stRetorno.LiberarUsuariosCadastrados = CBool(campos(7))
                stRetorno.GravacaoRegistros = CInt(campos(8))
                stRetorno.ManterBracoLiberado = CInt(campos(9))
                stRetorno.MemoriaCheia = CInt(campos(10))
                ' CByte throws for text outside 0 to 255, which ends the parse at this field with
                ' later fields left at their defaults.
                stRetorno.TimeoutLiberacao = CByte(campos(11))
                stRetorno.AposTimeoutLiberar = CBool(campos(12))
                stRetorno.TempoAcessoLiberado = CByte(campos(13))
                stRetorno.NumeroDigitosCracha = CByte(campos(14))
                stRetorno.TipoLeitor = CInt(campos(15))
                stRetorno.TipoCodigoCracha = CInt(campos(16))
                stRetorno.DigitoVerificador = CInt(campos(17))
                stRetorno.ValidaQuantidadeDigitos = CBool(campos(18))
                stRetorno.MascaraCracha = campos(19)
                stRetorno.InicioVerao = campos(20)
                stRetorno.FimVerao = campos(21)
                stRetorno.Leitor1 = CInt(campos(22))
                stRetorno.Leitor2 = CInt(campos(23))
                stRetorno.Biometria1 = CInt(campos(24))
                stRetorno.Biometria2 = CInt(campos(25))
                stRetorno.Teclado = CInt(campos(26))
                ' CShort accepts at most 32767, so a larger port ends the parse here and the
                ' remaining fields keep their defaults.
                stRetorno.PortaTCPIP = CShort(campos(27))
                stRetorno.SenhaNovaEquipamento = CStr(campos(28))
                stRetorno.ReconhecimentoRemotoDigital = CBool(campos(29))

            Catch ex As Exception
                GravaErro(minhaSESSAO, ex)
            End Try

            Return stRetorno
        End If
    End Function

    ''' <summary>
    ''' Inverse of RetornaConfig, using the same 30 positions. Booleans and enums are converted
    ''' implicitly when assigned to the String array: Booleans become True or False and enums become
    ''' their number. With the defaults, position 3 holds 1 (ExigeBiometria Lista) and position 27
    ''' holds 5151.
    ''' </summary>
    Public Function RetornaString(s As stuCONFIG_PROVEU) As String
        Dim linha(29) As String

        linha(0) = s.SenhaEquipamento
        linha(1) = s.ListaCadastral
        linha(2) = s.HabilitaDigitacao
        linha(3) = s.ExigeBiometria
        linha(4) = s.ModoBiometria1N
        linha(5) = s.OcultaDigitosTeclado
        linha(6) = s.SentidoEntradaHorario
        linha(7) = s.LiberarUsuariosCadastrados
        linha(8) = s.GravacaoRegistros
        linha(9) = s.ManterBracoLiberado
        linha(10) = s.MemoriaCheia
        linha(11) = s.TimeoutLiberacao
        linha(12) = s.AposTimeoutLiberar
        linha(13) = s.TempoAcessoLiberado
        linha(14) = s.NumeroDigitosCracha
        linha(15) = s.TipoLeitor
        linha(16) = s.TipoCodigoCracha
        linha(17) = s.DigitoVerificador
        linha(18) = s.ValidaQuantidadeDigitos
        linha(19) = s.MascaraCracha
        linha(20) = s.InicioVerao
        linha(21) = s.FimVerao
        linha(22) = s.Leitor1
        linha(23) = s.Leitor2
        linha(24) = s.Biometria1
        linha(25) = s.Biometria2
        linha(26) = s.Teclado
        linha(27) = s.PortaTCPIP
        linha(28) = s.SenhaNovaEquipamento
        linha(29) = s.ReconhecimentoRemotoDigital

        ' The separator and the index order here must match RetornaConfig exactly.
        RetornaString = Join(linha, "\")
    End Function

    ''' <summary>
    ''' Connects through Conectar and sets the device clock from this computer's local time. A
    ''' failed connection or a nonzero library result is turned into the response text by
    ''' RetornaMensagemErro.
    ''' </summary>
    Public Function EnviaDataHora(ByRef DadosEquip As stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE Implements IEquipamentoOffline.EnviaDataHora

        EnviaDataHora = New stuRESPOSTA_OFFLINE
        Dim sErro As Integer = 0

        ' Offline commands are refused while the online service runs, unless the device is set to
        ' go through the server. And evaluates ServicoRodando even when the first test is already
        ' False.
        If Not DadosEquip.ComunicarServidor And ServicoRodando(minhaSESSAO) Then
            EnviaDataHora.ErroComunicacao = True
            EnviaDataHora.MensagemErro = minhaSESSAO.TraduzPalavra("Para comunicar offline com este equipamento enquanto o Serviço Online estiver em execução, deve-se utilizar a opção 'Comunicar somente atráves do Serviço Online'.")
            Return EnviaDataHora
        End If

        'Conecta
        sErro = Conectar(DadosEquip)
        If sErro = TipoErroFuncoes.RETORNO_OK Then
            Try
                sErro = objPROVEU.ListaEquipamentos.Item(prvINDICE).AjustarDataHora(Now.Day, Now.Month, Now.Year, Now.Hour, Now.Minute, Now.Second)

            Catch ex As Exception
                GravaErro(minhaSESSAO, ex)
                EnviaDataHora.ErroComunicacao = True
                EnviaDataHora.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " & minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
            End Try
        End If

        ' After an exception, sErro still holds the connection result, normally zero, so the
        ' exception message set in the Catch is kept.
        If sErro <> 0 Then
            EnviaDataHora.ErroComunicacao = True
            EnviaDataHora.MensagemErro = RetornaMensagemErro(sErro)
        End If
    End Function

    Public Function EnviaConfiguracoes(DadosEquip As stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE Implements IEquipamentoOffline.EnviaConfiguracoes
        '' Método não implementado para este equipamento
    End Function

    Public Function RecebeConfiguracoes(ByRef DadosEquip As stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE Implements IEquipamentoOffline.RecebeConfiguracoes
        '' Método não implementado para este equipamento
    End Function

    ''' <summary>
    ''' Builds the people list from the database, writes Configuracao.ini and Usuarios.prv to the
    ''' application folder, then asks the device to update itself from that folder. Each line has
    ''' five semicolon-separated fields: a 16-digit identifier, a 16-character name, the fingerprint
    ''' flag, the hidden-digit flag and the profile. SomenteSemDigital and SomenteMasters narrow the
    ''' query.
    ''' </summary>
    Public Function EnviarPessoasConfiguracoes(ByRef DadosEquip As stuEQUIPAMENTO, SomenteSemDigital As Boolean, IgnorarBloqueados As Boolean, Optional SomenteMasters As Boolean = False) As stuRESPOSTA_OFFLINE
        Dim sErro As Integer
        Dim stRetorno As New stuRESPOSTA_OFFLINE
        Dim ListaUserProveu As List(Of String) = New List(Of String)
        Dim consultas As New Consultas(minhaSESSAO)
        Dim comando As New Text.StringBuilder
        Dim oTabela As DataTable
        Dim oUsuariosNivelBloqAuto_Horario As DataTable
        Dim sPerfil As String
        Dim sSemDigital As Boolean
        ' Written as SIM in the fourth field for people and special numbers alike.
        Dim ocultaPass As Boolean = True

        If Not DadosEquip.ComunicarServidor And ServicoRodando(minhaSESSAO) Then
            stRetorno.ErroComunicacao = True
            stRetorno.MensagemErro = minhaSESSAO.TraduzPalavra("Para comunicar offline com este equipamento enquanto o Serviço Online estiver em execução, deve-se utilizar a opção 'Comunicar somente atráves do Serviço Online'.")
            Return stRetorno
        End If

        ' The config is reloaded here so that SalvaArquivoConfiguracoes, which runs before
        ' Conectar, writes this device's settings.
        Me.sMEquip = DadosEquip
        Me.sMConfig = RetornaConfig(Me.sMEquip.Config)

        'Preenchimento da lista de usuários
        oUsuariosNivelBloqAuto_Horario = consultas.RetornaTabela("select nivel_id, horario_id from niveis_itens where equipamento_id = " & Me.sMEquip.ID.ToString)

        comando.Length = 0
        comando.Append("SELECT nome, n_identificador, sem_digital, horario_id, estado, classificacao_id, ")
        comando.Append("master, h7x_configs, id FROM pessoas ")
        comando.Append("WHERE n_identificador is not null")
        If SomenteSemDigital Then
            comando.Append(" AND sem_digital = ")
            comando.Append(consultas.BooleanSQL(True))
        End If
        comando.Append(" AND estado <> ")
        ' People with estado 1 never reach the list; estado 3 is dropped in the loop below.
        comando.Append(1)

        If SomenteMasters Then
            comando.Append(" AND master = ")
            comando.Append(consultas.BooleanSQL(True))
        End If

        ' The cast needs every n_identificador to be numeric; otherwise the query fails and the
        ' method returns the table-opening error.
        comando.Append(" ORDER BY cast(n_identificador as bigint)")

        Try
            oTabela = consultas.RetornaTabela(comando.ToString)
        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            stRetorno.ErroComunicacao = True
            stRetorno.MensagemErro = _
                String.Concat(minhaSESSAO.TraduzPalavra("Erro ao abrir tabela"), " ", minhaSESSAO.TraduzPalavra("de").ToLower, " ", minhaSESSAO.TraduzPalavra("pessoas").ToLower)
            Return stRetorno
        End Try

        Try

            For linha As Integer = 0 To oTabela.Rows.Count - 1
                Dim bloq As Boolean = False
                Dim IdHorarioNivel As Integer
                ' A person with estado 0 and horario_id 1 stays only when the level returned for
                ' this person and equipment appears among this equipment's levels. For example,
                ' level 7 against levels 3 and 5 gives a filtered count of 0, so the person is
                ' left out. Estado 3 is always left out; other estado values pass.
                If CByte(oTabela.Rows(linha).Item("estado")) = 0 Then
                    If CInt(oTabela.Rows(linha).Item("horario_id")) = 1 Then 'Bloqueio Automático
                        'Consistir se o equipamento permite acesso neste horario
                        IdHorarioNivel = RetornaNivelIDPorPessoaEquipamento(CInt(oTabela.Rows(linha).Item("id")), DadosEquip.ID, minhaSESSAO)
                        oUsuariosNivelBloqAuto_Horario.DefaultView.RowFilter = "nivel_id = " & IdHorarioNivel.ToString
                        If oUsuariosNivelBloqAuto_Horario.DefaultView.Count = 0 Then
                            bloq = True
                        End If
                    End If
                ElseIf CByte(oTabela.Rows(linha).Item("estado")) = 3 Then
                    bloq = True
                End If

                ' Holds the inverse of sem_digital, so a person with registered fingerprints is
                ' written with SIM.
                sSemDigital = Not CBool(oTabela.Rows(linha).Item("sem_digital"))
                ' Masters get profile 7; everyone else gets 0.
                If CBool(oTabela.Rows(linha).Item("master")) Then
                    sPerfil = "7"
                Else
                    sPerfil = "0"
                End If

                If Not bloq Then
                    ' The identifier is zero-padded and cut to 16 characters: 12345 becomes
                    ' 0000000000012345, while a 17-digit value keeps only its first 16 digits. The
                    ' name is space-padded to 16 and stripped of accents, and any semicolon in it
                    ' becomes a space so the line keeps exactly five fields.
                    ListaUserProveu.Add( _
                        String.Concat( _
                            CStr(oTabela.Rows(linha).Item("n_identificador")).PadLeft(16, "0").Substring(0, 16), ";", _
                            Tira_Acentos(CStr(oTabela.Rows(linha).Item("nome")).PadRight(16).Substring(0, 16)).Replace(";", " "), ";", _
                            StrSimNao(sSemDigital), ";", _
                            StrSimNao(ocultaPass), ";", _
                            sPerfil))
                End If
            Next

            ' Fixed values for the special numbers: no fingerprint, hidden digits and profile 0.
            sSemDigital = False
            ocultaPass = True
            sPerfil = "0"

            ' Usuários Bloqueados
            Using numerosEspeciais As DataTable = consultas.RetornaTabela("select numero from numeros_especiais")

                For Each registro As DataRow In numerosEspeciais.Rows
                    ' Numbers already sent as people are skipped; the filter compares the text of
                    ' numero with n_identificador as stored.
                    oTabela.DefaultView.RowFilter = "n_identificador = '" & registro("numero").ToString & "'"

                    If oTabela.DefaultView.Count = 0 Then
                        ListaUserProveu.Add( _
                            String.Concat( _
                                registro("numero").ToString.PadLeft(16, "0").Substring(0, 16), ";", _
                                registro("numero").ToString.PadLeft(16).Substring(0, 16), ";", _
                                StrSimNao(sSemDigital), ";", _
                                StrSimNao(ocultaPass), ";", _
                                sPerfil))
                    End If
                Next
            End Using

            oUsuariosNivelBloqAuto_Horario.Dispose()
            oTabela.Dispose()

            RaiseEvent Mensagem(String.Concat(minhaSESSAO.TraduzPalavra("Enviando"), " ", ListaUserProveu.Count.ToString, " ", minhaSESSAO.TraduzPalavra("pessoas").ToLower, "..."))

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            stRetorno.ErroComunicacao = True
            stRetorno.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " & minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
            Return stRetorno
        End Try

        ' Checked only after the list is complete, so nothing is written or sent when it is too
        ' large.
        If 1 + ListaUserProveu.Count >= LIMITE_LISTA_USUARIOS Then
            stRetorno.ErroComunicacao = True
            stRetorno.MensagemErro = minhaSESSAO.TraduzPalavra("Limite de pessoas foi atingido") & ": " & LIMITE_LISTA_USUARIOS.ToString

            Return stRetorno
        End If

        'Prepara arquivo configuração e pessoas
        SalvaArquivoConfiguracoes()
        Try
            ' Usuarios.prv is overwritten each time and encoded as Windows-1252.
            Using arquivo As StreamWriter = New StreamWriter(minhaSESSAO.CaminhoApp & "Usuarios.prv", False, ENCODING_WINDOWS_1252)

                ' Adiciona o primeiro registro
                If ListaUserProveu.Count = 0 Then
                    ListaUserProveu.Add( _
                            String.Concat( _
                                CStr(9).PadLeft(16, "9").Substring(0, 16), ";", _
                                Tira_Acentos("BLOQUEADO".PadRight(16).Substring(0, 16)), ";", _
                                StrSimNao(False), ";", _
                                StrSimNao(False), ";", _
                                CStr(0)))
                    arquivo.WriteLine(ListaUserProveu(0))
                Else
                    For Each Linha As String In ListaUserProveu
                        arquivo.WriteLine(Linha)
                    Next
                End If

                arquivo.Close()
            End Using
        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            stRetorno.ErroComunicacao = True
            stRetorno.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " & minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
            Return stRetorno
        End Try


        'Envia configuracoes e pessoas

        'Conecta
        sErro = Conectar(DadosEquip)
        If sErro <> TipoErroFuncoes.RETORNO_OK Then GoTo FIM

        Try
            ' A SEM_ATUALIZACAO_EQUIPAMENTO result counts as success here and is reset to zero.
            sErro = objPROVEU.ListaEquipamentos.Item(prvINDICE).AtualizarEquipamento(minhaSESSAO.CaminhoApp, False)
            If sErro = TipoErroFuncoes.SEM_ATUALIZACAO_EQUIPAMENTO Then
                sErro = 0
            End If

            ' Once the terminal took the Configuracao.ini written above, which carries the new
            ' password, the stored config takes the new password as current and clears the new one.
            If sErro = 0 AndAlso Not (sMConfig.SenhaNovaEquipamento = "") Then
                'Limpar senha nova
                LimparSenhaNova()
            End If

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            stRetorno.ErroComunicacao = True
            stRetorno.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " & minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try
' Reached both after a failed connection and after the update; the session stays open in objPROVEU
' after this method returns.
FIM:

        If sErro <> 0 Then
            stRetorno.ErroComunicacao = True
            stRetorno.MensagemErro = RetornaMensagemErro(sErro)
        End If

        Return stRetorno
    End Function

    ''' <summary>
    ''' Online only: finds the device by database ID in listaOnline and sends a release for the
    ''' given direction, with a time of 5. The two display lines are padded to at least 15
    ''' characters; PadRight never cuts a longer translation. Returns False when the device is not
    ''' online or the library returns any nonzero code.
    ''' </summary>
    Public Function LiberarAcesso(idEquipamento As Integer, operacao As Integer) As Boolean
        Dim indiceOnline As Integer = RetornaEquipOnlinePorID(idEquipamento)

        If indiceOnline = -1 Then Return False

        Dim sErro As Integer = objPROVEU.ListaEquipamentos(listaOnline.Item(indiceOnline).Indice).LiberarAcesso( _
           operacao, _
          minhaSESSAO.TraduzPalavra("Acesso").PadRight(15, " "), _
          minhaSESSAO.TraduzPalavra("Liberado").PadRight(15, " "), 5)

        If sErro = TipoErroFuncoes.RETORNO_OK Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Opens a connection only when objPROVEU is Nothing; otherwise it uses the device at the
    ''' current prvINDICE. It disconnects afterwards unless the connection itself failed, and
    ''' Desconectar does nothing while ComunicandoOffineDuranteOnline is True.
    ''' </summary>
    Public Function ExecutaGerenciadorBiometrico(ByRef DadosEquip As stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE
        Dim retorno As Integer
        Dim respostaOffline As New stuRESPOSTA_OFFLINE

        If objPROVEU Is Nothing Then
            retorno = Conectar(DadosEquip)
            If retorno <> TipoErroFuncoes.RETORNO_OK Then GoTo FIM
        End If

        Try
            retorno = objPROVEU.ListaEquipamentos.Item(prvINDICE).GerenciadorBiometrico()

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            respostaOffline.ErroComunicacao = True
            respostaOffline.MensagemErro = _
                String.Concat(minhaSESSAO.TraduzPalavra("Houve um erro inesperado"), " ", minhaSESSAO.TraduzPalavra("na comunicação"), ": ", ex.Message)
        End Try

        Desconectar()
FIM:

        If retorno <> TipoErroFuncoes.RETORNO_OK Then
            respostaOffline.ErroComunicacao = True
            respostaOffline.MensagemErro = RetornaMensagemErro(retorno)
        End If

        Return respostaOffline
    End Function

    ''' <summary>
    ''' Clears only the shared list used when no device is online; per-device lists are cleared by
    ''' the overload that takes an ID.
    ''' </summary>
    Public Sub ApagaListaDadosOffline() Implements IEquipamentoOffline.ApagaListaDadosOffline
        RegistrosOffline.Clear()
    End Sub

    ''' <summary>
    ''' Finds the device's position in listaOnline and clears the list at that same position in
    ''' ListaDadosOffline; an unknown ID does nothing.
    ''' </summary>
    Public Sub ApagaListaDadosOffline(ByRef EquipamentoID As Integer)
        Dim indiceIndice As Integer = -1

        For i As Integer = 0 To listaOnline.Count - 1
            If listaOnline.Item(i).stEquip.ID = EquipamentoID Then
                indiceIndice = i
                Exit For
            End If
        Next

        If indiceIndice > -1 Then _
            ListaDadosOffline.Item(indiceIndice).Clear()
    End Sub

    ''' <summary>
    ''' Returns the internal list itself, so changes the caller makes appear here, and a later
    ''' ApagaListaDadosOffline also empties the caller's reference.
    ''' </summary>
    Public Function RetornaListaDadosOffline() As List(Of stuDADOSOFFLINE) Implements IEquipamentoOffline.RetornaListaDadosOffline
        Return RegistrosOffline
    End Function

    ''' <summary>
    ''' An unknown ID gets a new empty list that is not linked to any stored data.
    ''' </summary>
    Public Function RetornaListaDadosOffline(ByRef EquipamentoID As Integer) As List(Of stuDADOSOFFLINE)
        Dim indiceIndice As Integer = -1

        For i As Integer = 0 To listaOnline.Count - 1
            If listaOnline.Item(i).stEquip.ID = EquipamentoID Then
                indiceIndice = i
                Exit For
            End If
        Next

        If indiceIndice > -1 Then _
            Return ListaDadosOffline.Item(indiceIndice)

        Return New List(Of stuDADOSOFFLINE)
    End Function

    ''' <summary>
    ''' Collects the device's records into a temporary coleta file in the application folder, parses
    ''' each line, stores it through ArquivoDeBatidas and adds it to the in-memory lists. It
    ''' connects only when objPROVEU is Nothing; during online mode the caller sets prvINDICE first
    ''' and the open session is reused. The temporary file is removed on the way out through FIM.
    ''' </summary>
    Public Function RecebeRegistrosOffline(ByVal DadosEquip As stuEQUIPAMENTO, Optional ByVal NaoConectar As Boolean = False) As stuRESPOSTA_OFFLINE Implements IEquipamentoOffline.RecebeRegistrosOffline
        Dim retorno As Integer
        Dim respostaOffline As New stuRESPOSTA_OFFLINE
        Dim linha As String
        Dim campos() As String
        Dim pathARQ As String = ""

        Dim bRegistro As New stuDADOSOFFLINE

        Dim numero_equipamento As Integer
        Dim registros_recebidos As Integer = 0
        Dim oArquivoBatidas As New ArquivoDeBatidas(minhaSESSAO)

        If Not DadosEquip.ComunicarServidor And ServicoRodando(minhaSESSAO) Then
            respostaOffline.ErroComunicacao = True
            respostaOffline.MensagemErro = minhaSESSAO.TraduzPalavra("Para comunicar offline com este equipamento enquanto o Serviço Online estiver em execução, deve-se utilizar a opção 'Comunicar somente atráves do Serviço Online'.")
            Return respostaOffline
        End If

        ' Se não foi passada uma conexão aberta, tenta conectar
        If objPROVEU Is Nothing Then
            retorno = Conectar(DadosEquip)
            If retorno <> TipoErroFuncoes.RETORNO_OK Then GoTo FIM
        End If

        ' Traz os registros para a pasta, com o nome coleta.txt
        pathARQ = "coleta" & Now.ToString("dd-MM-yy-HH-mm-ss") & ".txt"
        Try
            retorno = objPROVEU.ListaEquipamentos.Item(prvINDICE).ColetarRegistros(minhaSESSAO.CaminhoApp, pathARQ, False)
            ' Only OK and "no records" continue; any other code jumps to FIM and is turned into a
            ' message there.
            If retorno <> TipoErroFuncoes.RETORNO_OK And retorno <> TipoErroFuncoes.RET_COLETA_NENHUMREGISTRO Then GoTo FIM

            ' Espera para evitar erro
            Threading.Thread.Sleep(100)
            ' "No records" counts as success with zero records, so retorno is reset to keep FIM
            ' from reporting it.
            If retorno = TipoErroFuncoes.RET_COLETA_NENHUMREGISTRO Then
                retorno = 0
                registros_recebidos = 0
            Else
                ' Grava os registros na ListaRegistros
                Using leitorArquivo As StreamReader = New StreamReader(minhaSESSAO.CaminhoApp & pathARQ)
                    While Not leitorArquivo.EndOfStream

                        linha = leitorArquivo.ReadLine()
                        campos = linha.Split(";"c)

                        ' Lines with fewer than 10 fields are skipped without being counted.
                        ' Fields used: 0 badge, 1 date, 2 time as HH:mm, 4 denied flag, 5
                        ' peripheral, 6 direction, 7 turn flag.
                        If campos.Length >= 10 Then

                            ' When the date does not parse, TryParse sets Data to
                            ' DateTime.MinValue instead of throwing.
                            DateTime.TryParse(campos(1), bRegistro.Data)
                            ' The device time has no seconds, so 08:15 becomes 08:15:00.
                            bRegistro.Hora = campos(2) & ":00"
                            bRegistro.Funcao = 255
                            bRegistro.EquipamentoID = DadosEquip.ID
                            bRegistro.EquipamentoCodigo = DadosEquip.Codigo
                            numero_equipamento = DadosEquip.Codigo
                            bRegistro.Matricula = campos(0)

                            ' S is an exit, D is a plain registration, and any other value, such
                            ' as E, is an entry.
                            If campos(6) = "S" Then
                                bRegistro.TipoRegistro = TiposRegistroAcesso.Saida
                            ElseIf campos(6) = "D" Then
                                bRegistro.TipoRegistro = TiposRegistroAcesso.Registro
                            Else
                                bRegistro.TipoRegistro = TiposRegistroAcesso.Entrada
                            End If

                            bRegistro.Negado = campos(4) = "1"
                            ' With a turnstile that controls rotation, a record is confirmed only
                            ' when field 7 is 0. A D record with rotation control but no turnstile
                            ' is unconfirmed. All other records are confirmed.
                            If DadosEquip.Catraca And DadosEquip.ControlarGiro Then
                                bRegistro.Confirmado = campos(7) = "0"
                            ElseIf campos(6) = "D" And DadosEquip.ControlarGiro Then
                                bRegistro.Confirmado = False
                            Else
                                bRegistro.Confirmado = True
                            End If

                            Dim tipoPeriferico As TiposPerifericos = 0

                            ' Same mapping as OnSolicitarAcesso. Code 1 is a badge reader,
                            ' reported as proximity or barcode according to TipoLeitor in
                            ' sMConfig; 2 is the keypad; 3, 4 and 5 are biometrics; anything else
                            ' is Outros.
                            Select Case campos(5)
                                Case "1"
                                    If Me.sMConfig.TipoLeitor = OpcoesTipoLeitor.Proximidade Then
                                        tipoPeriferico = TiposPerifericos.Proximidade
                                    Else
                                        tipoPeriferico = TiposPerifericos.Barras
                                    End If
                                Case "2" ' Digitação
                                    tipoPeriferico = TiposPerifericos.Teclado
                                Case "3" ' Bio em 1 OU N
                                    tipoPeriferico = TiposPerifericos.Biometria
                                Case "4" ' Bio em 1
                                    tipoPeriferico = TiposPerifericos.Biometria
                                Case "5" ' Bio em N
                                    tipoPeriferico = TiposPerifericos.Biometria
                                Case Else
                                    tipoPeriferico = TiposPerifericos.Outros
                            End Select

                            bRegistro.TipoPeriferico = tipoPeriferico
                            tipoPeriferico = TiposPerifericos.NaoInformado

                            bRegistro.TipoEvento = TiposEventoRegsOffline.RegistroOffline

                            ' Only Saida is passed as True for the exit flag, so D registrations
                            ' are stored as non-exits.
                            oArquivoBatidas.InsereRegistro(bRegistro.Matricula, bRegistro.Data, bRegistro.Hora, (bRegistro.TipoRegistro = TiposRegistroAcesso.Saida), numero_equipamento, bRegistro.Funcao, False, bRegistro.Negado, bRegistro.Confirmado, bRegistro.TipoPeriferico)

                            ' Records go to the shared list when nothing is online, otherwise to
                            ' the device's own list. When devices are online but this ID is not
                            ' among them, the method returns an error at once, before
                            ' SalvarArquivo runs.
                            Dim indiceIndice As Integer = -1

                            For j As Integer = 0 To listaOnline.Count - 1
                                If listaOnline.Item(j).stEquip.ID = DadosEquip.ID Then
                                    indiceIndice = j
                                    Exit For
                                End If
                            Next

                            If indiceIndice = -1 And listaOnline.Count > 0 Then
                                respostaOffline.ErroComunicacao = True
                                respostaOffline.MensagemErro = minhaSESSAO.TraduzPalavra("Equipamento") & " " & minhaSESSAO.TraduzPalavra("não encontrado")
                                Return respostaOffline
                            End If

                            If listaOnline.Count = 0 Then
                                RegistrosOffline.Add(bRegistro)
                            Else
                                ListaDadosOffline.Item(indiceIndice).Add(bRegistro)
                            End If

                            registros_recebidos += 1
                        End If
                    End While
                End Using
            End If

            ' Saves everything inserted above in one step, even when zero records arrived.
            oArquivoBatidas.SalvarArquivo()

            If registros_recebidos > 0 Then
                RaiseEvent Mensagem(String.Concat(registros_recebidos.ToString, " ", minhaSESSAO.TraduzPalavra("registros").ToLower, " ", minhaSESSAO.TraduzPalavra("recebidos")))
            Else
                RaiseEvent Mensagem("Não há registros a receber")
            End If
        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            respostaOffline.ErroComunicacao = True
            respostaOffline.MensagemErro = String.Concat(minhaSESSAO.TraduzPalavra("Houve um erro inesperado"), " ", minhaSESSAO.TraduzPalavra("na comunicação"), ": ", ex.Message)
        End Try
FIM:
        ' After an exception, retorno usually remains zero, so the message set in the Catch is
        ' kept.
        If retorno <> TipoErroFuncoes.RETORNO_OK Then
            respostaOffline.ErroComunicacao = True
            respostaOffline.MensagemErro = RetornaMensagemErro(retorno)
        End If

        ' When the connection failed, pathARQ is still empty and the path is the folder itself;
        ' File.Exists returns False for a directory, so nothing is deleted. Errors here are
        ' ignored.
        Try
            If System.IO.File.Exists(minhaSESSAO.CaminhoApp & pathARQ) Then System.IO.File.Delete(minhaSESSAO.CaminhoApp & pathARQ)
        Catch ex As Exception
        End Try

        Return respostaOffline

    End Function

    ''' <summary>
    ''' Any integer is accepted; codes without a Case below fall to the generic message.
    ''' </summary>
    Public Function RetornaMensagemErro(ByVal codigoErro As Integer) As String
        Return RetornaMensagemErro(CType(codigoErro, TipoErroFuncoes))
    End Function

    ''' <summary>
    ''' Messages are returned untranslated. RETORNO_OK and ERRO_DESCONHECIDO both land in Case Else,
    ''' and the two period errors share one text.
    ''' </summary>
    Public Function RetornaMensagemErro(erro As TipoErroFuncoes) As String
        Dim mensagemErro As String

        Select Case erro
            Case TipoErroFuncoes.ERRO
                mensagemErro = "Ocorreu um erro ao tentar realizar a operação desejada"
            Case TipoErroFuncoes.ERRO_ADICIONAR_EQUIPAMENTO
                mensagemErro = "Erro ao adicionar equipamento"
            Case TipoErroFuncoes.ERRO_USR_ARQUIVODIRINEXISTENTE
                mensagemErro = "Arquivo ou diretório inexistente"
            Case TipoErroFuncoes.ERRO_ATUALIZACAO_EQUIPAMENTO
                mensagemErro = "Erro na atualização do equipamento"
            Case TipoErroFuncoes.ERRO_CONECTAR_EQUIPAMENTO
                mensagemErro = "Erro ao conectar no Equipamento"
            Case TipoErroFuncoes.ERRO_DATAHORA_INVALIDA
                mensagemErro = "Data e hora informada esta inválida"
            Case TipoErroFuncoes.ERRO_DLL_NAO_INICIALIZADA
                mensagemErro = "A DLL não foi inicializada"
            Case TipoErroFuncoes.ERRO_EQUIPAMENTO_CONECTADO
                mensagemErro = "Equipamento já conectado"
            Case TipoErroFuncoes.ERRO_EQUIPAMENTO_COMANDOINVALIDO
                mensagemErro = "Comando enviado esta inválido"
            Case TipoErroFuncoes.ERRO_EQUIPAMENTO_DUPLICADO
                mensagemErro = "Existe mais de um equipamento com o mesmo número na rede"
            Case TipoErroFuncoes.ERRO_EQUIPAMENTO_EXISTENTE
                mensagemErro = "Equipamento já existente"
            Case TipoErroFuncoes.ERRO_EQUIPAMENTO_LAYOUTNAOSUPORTADO
                mensagemErro = "Layout do equipamento não suportado pela DLL"
            Case TipoErroFuncoes.ERRO_EQUIPAMENTO_NAOLOCALIZADO
                mensagemErro = "Equipamento não localizado"
            Case TipoErroFuncoes.ERRO_EQUIPAMENTO_NAOLOGADO
                mensagemErro = "Não foi efetuado o logon no equipamento"
            Case TipoErroFuncoes.ERRO_EQUIPAMENTO_NAOCONECTADO
                mensagemErro = "O equipamento não está conectado"
            Case TipoErroFuncoes.ERRO_EQUIPAMENTO_OCUPADO
                mensagemErro = "Equipamento ocupado"
            Case TipoErroFuncoes.ERRO_EQUIPAMENTO_VERSAOINCOMPATIVEL
                mensagemErro = "Versão do equipamento incopatível com a DLL"
            Case TipoErroFuncoes.ERRO_ARQUIVOINVALIDO
                mensagemErro = "Arquivo inválido"
            Case TipoErroFuncoes.ERRO_GB_EMEXECUAO
                mensagemErro = "O Gerenciador biométrico já esta em execução"
            Case TipoErroFuncoes.ERRO_IP_INVALIDO
                mensagemErro = "IP inválido"
            Case TipoErroFuncoes.ERRO_INICIALIZADA
                mensagemErro = "Erro ao inicializar a DLL"
            Case TipoErroFuncoes.ERRO_INICIAR_LOG
                mensagemErro = "Erro ao inicializar o LOG"
            Case TipoErroFuncoes.ERRO_LISTAR_EQUIPAMENTOS
                mensagemErro = "Erro ao listar equipamentos"
            Case TipoErroFuncoes.ERRO_NS_INVALIDO
                mensagemErro = "Número do equipamento invalido"
            Case TipoErroFuncoes.ERRO_REMOVER_EQUIPAMENTO
                mensagemErro = "Erro ao remover equipamento"
            Case TipoErroFuncoes.RET_COLETA_ERROARQUIVO
                mensagemErro = "Erro no arquivo de coleta"
            Case TipoErroFuncoes.RET_COLETA_NENHUMREGISTRO
                mensagemErro = "Coleta sem nenhum registro"
            Case TipoErroFuncoes.RET_COLETA_PERIODO_FINAL_INVALIDO
                mensagemErro = "Período inválido"
            Case TipoErroFuncoes.RET_COLETA_PERIODO_INICIO_INVALIDO
                mensagemErro = "Período inválido"
            Case TipoErroFuncoes.SEM_ATUALIZACAO_EQUIPAMENTO
                mensagemErro = "Sem atualização do equipamento"
            Case TipoErroFuncoes.TIMEOUT
                mensagemErro = "Estourou o tempo limite de espera da resposta da operação"
            Case TipoErroFuncoes.ERRO_EQUIPAMENTO_SENHAINVALIDA
                mensagemErro = "Senha inválida"
            Case Else
                mensagemErro = "Ocorreu um erro na operação desejada"
        End Select

        Return mensagemErro
    End Function

    ''' <summary>
    ''' Puts one device into online mode. It clears old Comunicador*.ini logs, creates the shared
    ''' communicator with a fresh log file on first use, registers the device with its IP and port,
    ''' and logs in. After a successful login it announces the connection, collects pending records
    ''' into the device's list, signals if any arrived, and starts the reconnect thread if it is not
    ''' running. Exceptions are only logged.
    ''' </summary>
    Public Sub LigaOnline(stEquip As stuEQUIPAMENTO)
        LimpaLogsEquipamento()
        Threading.Thread.Sleep(100)

        Dim nLOG As String = RetornarNomeArquivoLogDisponivel()
        Dim codEquip As String

        If objPROVEU Is Nothing Then
            objPROVEU = New Proveu.Comunicador.Comunicador()
            objPROVEU.Inicializar(nLOG)
        End If

        Try
            With listaOnline
                Dim novoEquip As New stuLISTA_EQUIPS

                novoEquip.stEquip = stEquip
                novoEquip.stConfig = RetornaConfig(stEquip.Config)
                .Add(novoEquip)
            End With

            ListaDadosOffline.Add(New List(Of stuDADOSOFFLINE))

            ' Codes are left-padded with zeros to four characters, so 12 becomes 0012; longer
            ' codes pass unchanged.
            codEquip = stEquip.Codigo.PadLeft(4, "0")

            ' The entry just appended is last in listaOnline, and its parallel list is last in
            ' ListaDadosOffline.
            With listaOnline.Item(listaOnline.Count - 1)
                objPROVEU.ListaEquipamentos.AdicionarEquipamento(codEquip, .stEquip.IP, .stConfig.PortaTCPIP, .Indice)


                If objPROVEU.ListaEquipamentos.Item(.Indice).Conectar(.stConfig.SenhaEquipamento) = TipoErroFuncoes.RETORNO_OK Then

                    ' Events are raised on new threads so that subscribers do not run inside this
                    ' call or inside the library's callbacks.
                    Dim thrCONECTOU As New Threading.Thread( _
                        Sub() _
                            RaiseEvent MudouEstadoOnline(True, .stEquip.ID))
                    thrCONECTOU.Start()

                    Me.prvINDICE = .Indice
                    ' objPROVEU is not Nothing here, so RecebeRegistrosOffline skips Conectar and
                    ' reads from the device at the prvINDICE just set.
                    Me.RecebeRegistrosOffline(.stEquip)

                    If ListaDadosOffline.Item(listaOnline.Count - 1).Count > 0 Then
                        Dim thrOFFLINE As New Threading.Thread( _
                            Sub() _
                                RaiseEvent ExistemRegistrosOffline(.stEquip.ID))
                        thrOFFLINE.Start()
                    End If

                    ' The thread is created only once and serves every online device.
                    If thrRECONECTAR Is Nothing Then
                        pararOnline = False
                        thrRECONECTAR = New Threading.Thread(AddressOf ReconectaOnline)
                        thrRECONECTAR.Start()
                    End If

                End If
            End With

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Runs on thrRECONECTAR. Every 3 seconds it walks listaOnline, logs in again to each entry
    ''' flagged by OnDesconecta, and on success repeats the steps LigaOnline performs after a login.
    ''' Exceptions in a pass are logged and the loop continues; it ends only when pararOnline is
    ''' True after a pass.
    ''' </summary>
    Public Sub ReconectaOnline()
        Do

            Try

                For i = 0 To listaOnline.Count - 1
                    With listaOnline.Item(i)

                        If .Reconectar Then

                            ' The values are copied into locals so the event thread started below
                            ' uses this pass's device ID.
                            Dim indice As Integer = .Indice
                            Dim senha As String = .stConfig.SenhaEquipamento
                            Dim EQM As stuEQUIPAMENTO = .stEquip

                            If objPROVEU.ListaEquipamentos.Item(indice).Conectar(senha) = TipoErroFuncoes.RETORNO_OK Then

                                .Reconectar = False

                                Dim thrCONECTOU As New Threading.Thread( _
                                    Sub() _
                                        RaiseEvent MudouEstadoOnline(True, EQM.ID))
                                thrCONECTOU.Start()

                                Me.prvINDICE = indice
                                Me.RecebeRegistrosOffline(EQM)

                                ' Position i in listaOnline matches position i in
                                ' ListaDadosOffline, so this is the list RecebeRegistrosOffline
                                ' just filled for this device.
                                If ListaDadosOffline.Item(i).Count > 0 Then
                                    Dim thrOFFLINE As New Threading.Thread( _
                                        Sub() _
                                            RaiseEvent ExistemRegistrosOffline(EQM.ID))
                                    thrOFFLINE.Start()
                                End If

                            End If
                        End If

                    End With
                Next

            Catch ex As Exception
                GravaErro(minhaSESSAO, ex)
            End Try

            If pararOnline Then Exit Do
            Threading.Thread.Sleep(3000)
        Loop

    End Sub

    ''' <summary>
    ''' Disconnects one online device and removes it from both parallel lists at the same position.
    ''' When none remain, it stops the reconnect loop by setting pararOnline and waiting up to 20
    ''' seconds for the thread. Any exception is discarded without logging, and objPROVEU itself is
    ''' kept.
    ''' </summary>
    Public Sub FinalizaOnline(EquipamentoID As Integer)
        Dim indiceIndice As Integer

        Try
            indiceIndice = RetornaEquipOnlinePorID(EquipamentoID)

            If indiceIndice <> -1 Then
                objPROVEU.ListaEquipamentos.Item(listaOnline.Item(indiceIndice).Indice).Desconectar()
                listaOnline.RemoveAt(indiceIndice)

                ListaDadosOffline.RemoveAt(indiceIndice)
            End If

            If thrRECONECTAR IsNot Nothing Then
                If listaOnline.Count = 0 Then
                    pararOnline = True
                    thrRECONECTAR.Join(20000)
                    thrRECONECTAR = Nothing
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Answers an access request raised through RegistroOnline, addressed by the library index that
    ''' came with it. The release time is clamped to 5..99, so 3 becomes 5 and 120 becomes 99.
    ''' Library results and exceptions are ignored.
    ''' </summary>
    Public Sub RespondeOnline(indiceProveu As Integer, acaoAcesso As TipoAcaoAcesso, exigeBiometria As TipoAcaoBiometria, textolinha1 As String, textolinha2 As String, tempoLiberacao As Integer)
        Dim sErro As Integer

        Try
            If tempoLiberacao < 5 Then tempoLiberacao = 5
            If tempoLiberacao > 99 Then tempoLiberacao = 99

            sErro = objPROVEU.ListaEquipamentos(indiceProveu).ResponderSolicitacaoAcesso(acaoAcesso, exigeBiometria, textolinha1, textolinha2, tempoLiberacao)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Creates the matcher on first use and reloads its fingerprints on every call.
    ''' </summary>
    Public Sub CarregarListaDigitais()
        If _reconhecimentoOnline Is Nothing Then _reconhecimentoOnline = New VirdiFOH02.ReconhecimentoRemoto(minhaSESSAO)
        _reconhecimentoOnline.CarregarDigitais()
    End Sub

    ''' <summary>
    ''' Groups the given fingerprints by identifier with their templates and sends them through
    ''' AtualizarDigitaisEquipamento; any exception becomes an error response.
    ''' </summary>
    Public Function EnviarDigitais(dadosEquipamento As stuEQUIPAMENTO, listaDigitais As DataTableListaDigitais) As stuRESPOSTA_OFFLINE
        Dim resposta As New stuRESPOSTA_OFFLINE

        Try
            resposta = Me.AtualizarDigitaisEquipamento(dadosEquipamento, Me.CriarDicionarioPessoasDigitaisInclusao(listaDigitais))
        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            resposta.ErroComunicacao = True
            resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " & minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try

        Return resposta
    End Function

    ''' <summary>
    ''' The codes are turned into a map of identifiers with empty template lists, so each person is
    ''' written to Digitais.bin with a template count of zero.
    ''' </summary>
    Public Function ApagarDigitais(dadosEquipamento As stuEQUIPAMENTO, listaDigitais() As String) As stuRESPOSTA_OFFLINE
        Dim resposta As New stuRESPOSTA_OFFLINE

        Try
            resposta = Me.AtualizarDigitaisEquipamento(dadosEquipamento, Me.CriarDicionarioPessoasDigitaisExclusao(listaDigitais))
        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            resposta.ErroComunicacao = True
            resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " & minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try

        Return resposta
    End Function

    ''' <summary>
    ''' Returns a map from identifier to template texts. The sort keeps each person's rows together,
    ''' which the key-change test relies on: a key is added only when the identifier differs from
    ''' the previous row. So rows (5, finger 1), (5, finger 2) and (8, finger 1) give 5 with two
    ''' templates and 8 with one. Without the sort, a repeated identifier would reach Dictionary.Add
    ''' twice and throw.
    ''' </summary>
    Private Function CriarDicionarioPessoasDigitaisInclusao(listaDigitais As DataTableListaDigitais) As Dictionary(Of String, List(Of String))
        Dim retorno As New Dictionary(Of String, List(Of String))
        Dim baseDados As New Consultas(minhaSESSAO)

        Dim identificadorAtual As String = String.Empty
        Dim comando As New System.Text.StringBuilder

        comando.Append("SELECT template FROM pessoas_digitais WHERE tipo_biometria = ")
        comando.Append(CShort(ScannersDigitais.TiposBiometrias.Virdi))
        ' String.Format fills {0} with the template code after its single quotes are doubled.
        comando.Append(" AND template_codigo = '{0}'")

        listaDigitais.DefaultView.Sort = "n_identificador, dedo"

        For Each registro As DataRowView In listaDigitais.DefaultView
            Dim identificadorRegistro As String = registro.Item("n_identificador").ToString

            If identificadorAtual <> identificadorRegistro Then
                retorno.Add(identificadorRegistro, New List(Of String))
                identificadorAtual = identificadorRegistro
            End If

            ' Runs one query per fingerprint row.
            Using templates As DataTable = baseDados.RetornaTabela(String.Format(comando.ToString, registro.Item("template_codigo").ToString.Replace("'", "''")))
                ' The stored bytes are decoded as UTF-16 to get the text form of the template that
                ' CriarArquivoDigitais later exports.
                Dim template As String = Encoding.Unicode.GetString(DirectCast(templates.Rows(0).Item("template"), Byte()))
                retorno.Item(identificadorRegistro).Add(template)
            End Using
        Next

        Return retorno
    End Function

    ''' <summary>
    ''' Returns the distinct matricula_digital values for the given codes, each with an empty list.
    ''' The codes are joined into an IN list with single quotes doubled and Nothing treated as empty
    ''' text, so A and B'C give IN ('A', 'B''C').
    ''' </summary>
    Private Function CriarDicionarioPessoasDigitaisExclusao(listaDigitais() As String) As Dictionary(Of String, List(Of String))
        Dim retorno As New Dictionary(Of String, List(Of String))
        Dim baseDados As New Consultas(minhaSESSAO)

        Dim sql As New System.Text.StringBuilder
        sql.Append("SELECT matricula_digital FROM pessoas_digitais WHERE tipo_biometria = ")
        sql.Append(CShort(ScannersDigitais.TiposBiometrias.Virdi))
        sql.Append(" AND template_codigo IN ('")
        sql.Append(Join(listaDigitais.Select(Function(codigo) If(codigo, "").Replace("'", "''")).ToArray(), "', '"))
        sql.Append("')")

        Using pessoasDigitais As DataTable = baseDados.RetornaTabela(sql.ToString)
            For Each registro As DataRow In pessoasDigitais.Rows
                If Not retorno.ContainsKey(registro.Item("matricula_digital").ToString) Then retorno.Add(registro.Item("matricula_digital").ToString, New List(Of String))
            Next
        End Using

        Return retorno
    End Function

    ''' <summary>
    ''' Checks every identifier first, so a bad key stops the operation before any connection. It
    ''' then connects, writes Digitais.bin and asks the device to update from the application
    ''' folder; here only RETORNO_OK counts as success.
    ''' </summary>
    Private Function AtualizarDigitaisEquipamento(dadosEquipamento As stuEQUIPAMENTO, dicionarioPessoasDigitais As Dictionary(Of String, List(Of String))) As stuRESPOSTA_OFFLINE
        Dim resposta As stuRESPOSTA_OFFLINE = Me.ConsistirNumeroIdentificador(dicionarioPessoasDigitais.Keys.ToArray())
        Dim codigoErro As Integer

        If resposta.ErroComunicacao Then Return resposta

        codigoErro = Conectar(dadosEquipamento)

        If codigoErro <> TipoErroFuncoes.RETORNO_OK Then
            resposta.ErroComunicacao = True
            resposta.MensagemErro = RetornaMensagemErro(codigoErro)
            Return resposta
        End If

        Me.CriarArquivoDigitais(dicionarioPessoasDigitais)
        codigoErro = Me.objPROVEU.ListaEquipamentos(Me.prvINDICE).AtualizarEquipamento(minhaSESSAO.CaminhoApp, False)
        If codigoErro <> TipoErroFuncoes.RETORNO_OK Then
            resposta.ErroComunicacao = True
            resposta.MensagemErro = RetornaMensagemErro(codigoErro)
        End If

        Return resposta
    End Function

    ''' <summary>
    ''' Works in two passes: first any identifier longer than 9 characters is rejected, then any
    ''' that is not a positive Int32. Nine digits at most (999,999,999) always fits an Int32, which
    ''' CriarArquivoDigitais needs for CInt. For example, 1234567890 fails the length test; 0, -5
    ''' and 12a fail the number test; an empty array passes.
    ''' </summary>
    Private Function ConsistirNumeroIdentificador(identificadores() As String) As stuRESPOSTA_OFFLINE
        Dim resposta As New stuRESPOSTA_OFFLINE
        Dim valor As Int32

        For Each identificador As String In identificadores
            If identificador.Length > 9 Then
                resposta.ErroComunicacao = True
                resposta.MensagemErro = minhaSESSAO.TraduzPalavra("O campo N° Identificador deve possuir no máximo 9 dígitos")
                Return resposta
            End If
        Next

        For Each valorTexto As String In identificadores
            If Not (Int32.TryParse(valorTexto, valor) AndAlso valor > 0) Then
                resposta.ErroComunicacao = True
                resposta.MensagemErro = minhaSESSAO.TraduzPalavra("O campo N° Identificador deve conter somente números")
                Return resposta
            End If
        Next

        Return resposta
    End Function

    ''' <summary>
    ''' Writes Digitais.bin, replacing any old file. Each person takes a 4-byte Int32 identifier, a
    ''' 1-byte template count and a 2-byte block size of 800, all little-endian from BinaryWriter,
    ''' then one 800-byte block per template. A person with two templates therefore takes 7 + 1600 =
    ''' 1607 bytes. CByte throws for a count above 255.
    ''' </summary>
    Private Sub CriarArquivoDigitais(dicionarioPessoasDigitais As Dictionary(Of String, List(Of String)))
        Using arquivoDigitais As New IO.BinaryWriter(New IO.FileStream(minhaSESSAO.CaminhoApp & "Digitais.bin", IO.FileMode.Create))
            For Each digital As KeyValuePair(Of String, List(Of String)) In dicionarioPessoasDigitais
                arquivoDigitais.Write(CInt(digital.Key))
                arquivoDigitais.Write(CByte(digital.Value.Count))
                arquivoDigitais.Write(CShort(800))

                For Each template As String In digital.Value
                    ' Exporta o template
                    Dim api As New UCBioAPI()
                    Dim export As New UCBioAPI.Export(api)
                    Dim expData As UCBioAPI.Export.EXPORT_DATA = New UCBioAPI.Export.EXPORT_DATA()
                    Dim firText As UCBioAPI.Type.FIR_TEXTENCODE = New UCBioAPI.Type.FIR_TEXTENCODE()
                    firText.IsWideChar = True
                    firText.TextFIR = template
                    export.FIRToTemplate(firText, expData, UCBioAPI.Type.TEMPLATE_TYPE.SIZE400)

                    Dim digitalBytes As Byte() = expData.FingerInfo(0).Template(0).Data

                    For Each bytes As Byte In digitalBytes
                        arquivoDigitais.Write(bytes)
                    Next

                    ' Zero-fills the block up to 800 bytes: for a 400-byte export the loop runs
                    ' from 401 to 800 and writes 400 zeros.
                    For contador As Integer = digitalBytes.Length + 1 To 800
                        arquivoDigitais.Write(CByte(0))
                    Next
                Next
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Returns the first CaminhoApp &amp; ComunicadorN.ini that does not exist, counting N from 1.
    ''' After LimpaLogsEquipamento this is usually Comunicador1.ini, unless a locked file could not
    ''' be deleted.
    ''' </summary>
    Private Function RetornarNomeArquivoLogDisponivel() As String
        Dim contador As Integer = 0

        Do
            contador += 1
            RetornarNomeArquivoLogDisponivel = minhaSESSAO.CaminhoApp & "Comunicador" & contador.ToString & ".ini"
            If Not IO.File.Exists(RetornarNomeArquivoLogDisponivel) Then Exit Function
        Loop
    End Function

    ''' <summary>
    ''' Deletes every Comunicador*.ini log in the application folder; a file that cannot be deleted
    ''' is skipped.
    ''' </summary>
    Private Sub LimpaLogsEquipamento()
        Dim arquivosLOG() As String = IO.Directory.GetFiles(minhaSESSAO.CaminhoApp, "Comunicador*.ini")

        For Each arquivo As String In arquivosLOG
            Try
                IO.File.Delete(arquivo)
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Opens a session for the offline operations and leaves prvINDICE on the device. Outside
    ''' online mode it stores the device and config in memory, starts the communicator with a new
    ''' log file, registers the device by its four-digit code and logs in with SenhaEquipamento. A
    ''' rejected password (ERRO_EQUIPAMENTO_SENHAINVALIDA, 39) triggers one retry with
    ''' SenhaNovaEquipamento after 4 seconds. Any exception becomes ERRO_DESCONHECIDO.
    ''' </summary>
    Private Function Conectar(ByRef DadosEquip As stuEQUIPAMENTO) As TipoErroFuncoes
        Dim nLOG As String
        Dim TEMP_ERRO As Integer
        Dim codEquip As String

        ' In online mode no login happens: prvINDICE is pointed at the device's Indice in
        ' listaOnline and RETORNO_OK is returned.
        If ComunicandoOffineDuranteOnline Then
            For i As Integer = 0 To listaOnline.Count - 1
                If listaOnline.Item(i).stEquip.ID = DadosEquip.ID Then
                    prvINDICE = listaOnline.Item(i).Indice
                    Exit For
                End If
            Next

            Return TipoErroFuncoes.RETORNO_OK
        End If

        Me.sMEquip = DadosEquip
        Me.sMConfig = RetornaConfig(Me.sMEquip.Config)

        LimpaLogsEquipamento()
        Threading.Thread.Sleep(100)
        nLOG = RetornarNomeArquivoLogDisponivel()

        Try
            If objPROVEU Is Nothing Then objPROVEU = New Proveu.Comunicador.Comunicador()
            ' Inicializar runs on every call, including on a communicator kept from an earlier
            ' call.
            TEMP_ERRO = objPROVEU.Inicializar(nLOG)
            If TEMP_ERRO <> TipoErroFuncoes.RETORNO_OK Then GoTo FIM

            codEquip = Me.sMEquip.Codigo.PadLeft(4, "0")
            Threading.Thread.Sleep(100)

            TEMP_ERRO = objPROVEU.ListaEquipamentos.AdicionarEquipamento(codEquip, prvINDICE)
            If TEMP_ERRO <> TipoErroFuncoes.RETORNO_OK Then GoTo FIM

            TEMP_ERRO = objPROVEU.ListaEquipamentos.Item(prvINDICE).Conectar(Me.sMConfig.SenhaEquipamento)
            ' Pairs with LimparSenhaNova: until the stored config promotes the new password, the
            ' device may already be using it.
            If TEMP_ERRO = TipoErroFuncoes.ERRO_EQUIPAMENTO_SENHAINVALIDA Then
                Threading.Thread.Sleep(4000)
                TEMP_ERRO = objPROVEU.ListaEquipamentos.Item(prvINDICE).Conectar(Me.sMConfig.SenhaNovaEquipamento)
            End If
            If TEMP_ERRO <> TipoErroFuncoes.RETORNO_OK Then GoTo FIM

        Catch ex As Exception
            TEMP_ERRO = TipoErroFuncoes.ERRO_DESCONHECIDO
        End Try
FIM:
        Return TEMP_ERRO
    End Function

    ''' <summary>
    ''' Logs out of the device at prvINDICE and drops the communicator, so the next Conectar,
    ''' RecebeRegistrosOffline or ExecutaGerenciadorBiometrico builds a new one.
    ''' </summary>
    Public Sub Desconectar()
        If ComunicandoOffineDuranteOnline Then Exit Sub 'Durante acesso online, não "derrubar" conexão

        If Not objPROVEU Is Nothing Then
            objPROVEU.ListaEquipamentos.Item(prvINDICE).Desconectar()
            objPROVEU = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Reads the config from sMEquip.Config, moves SenhaNovaEquipamento into SenhaEquipamento,
    ''' clears the new password and saves the string back under sMEquip.ID, so later logins use the
    ''' password the device has just received.
    ''' </summary>
    Private Sub LimparSenhaNova()
        Dim equip As New Equipamentos(minhaSESSAO)
        Dim ConfigEquip As stuCONFIG_PROVEU = RetornaConfig(sMEquip.Config)

        ConfigEquip.SenhaEquipamento = ConfigEquip.SenhaNovaEquipamento
        ConfigEquip.SenhaNovaEquipamento = ""
        equip.SalvaConfig(sMEquip.ID, RetornaString(ConfigEquip))
    End Sub

    ''' <summary>
    ''' Builds Configuracao.ini for the device from sMConfig in four sections: ParametrosGerais,
    ''' Cracha, HorarioVerao and Perifericos. Errors are swallowed, so callers cannot tell whether
    ''' the file was written.
    ''' </summary>
    Private Sub SalvaArquivoConfiguracoes()
        Try

            Dim cmd As Text.StringBuilder = New Text.StringBuilder
            With cmd
                .AppendLine("[ParametrosGerais]")
                ' The new password, when set, is the one sent to the device; Conectar's fallback
                ' and LimparSenhaNova follow from this.
                If sMConfig.SenhaNovaEquipamento = "" Then
                    ' Senha ainda não alterada
                    .Append("SenhaEquipamento=")
                    .AppendLine(sMConfig.SenhaEquipamento)
                Else
                    ' Senha já foi alterada
                    .Append("SenhaEquipamento=")
                    .AppendLine(sMConfig.SenhaNovaEquipamento)
                End If
                .Append("ListaCadastral=")
                .AppendLine(StrSimNao(sMConfig.ListaCadastral))
                .Append("HabilitaDigitacao=")
                .AppendLine(StrSimNao(sMConfig.HabilitaDigitacao))
                .Append("ExigeBiometria=")
                If sMConfig.ExigeBiometria = TipoExigeBiometria.Desativado Then
                    .AppendLine("NAO")
                ElseIf sMConfig.ExigeBiometria = TipoExigeBiometria.Lista Then
                    .AppendLine("LISTA")
                ElseIf sMConfig.ExigeBiometria = TipoExigeBiometria.Remoto Then
                    .AppendLine("REMOTO")
                End If
                .Append("ModoBiometria1N=")
                .AppendLine(StrSimNao(sMConfig.ModoBiometria1N))
                .Append("ReconhecimentoRemotoDigital=")
                .AppendLine(StrSimNao(sMConfig.ReconhecimentoRemotoDigital))
                .Append("OcultaDigitosTeclado=")
                .AppendLine(StrSimNao(sMConfig.OcultaDigitosTeclado))
                .Append("SentidoEntrada=")
                If sMConfig.SentidoEntradaHorario Then
                    .AppendLine("HORARIO")
                Else
                    .AppendLine("ANTIHORARIO")
                End If
                .Append("LiberarUsuarios=")
                If sMConfig.LiberarUsuariosCadastrados Then
                    .AppendLine("CADASTRADOS")
                Else
                    .AppendLine("NAOCADASTRADOS")
                End If
                .Append("GravacaoRegistros=")
                Select Case sMConfig.GravacaoRegistros
                    Case TipoGravacaoRegistros.Todos
                        .AppendLine("TODOS")
                    Case TipoGravacaoRegistros.Bloqueados
                        .AppendLine("BLOQUEADOS")
                    Case TipoGravacaoRegistros.Liberados
                        .AppendLine("LIBERADOS")
                    Case TipoGravacaoRegistros.NaoGravar
                        .AppendLine("NAOGRAVAR")
                End Select
                .Append("ManterBracoLiberado=")
                Select Case sMConfig.ManterBracoLiberado
                    Case TipoManterBracoLiberado.Desativado
                        .AppendLine("DESATIVADO")
                    Case TipoManterBracoLiberado.Entrada
                        .AppendLine("ENTRADA")
                    Case TipoManterBracoLiberado.Saida
                        .AppendLine("SAIDA")
                    Case TipoManterBracoLiberado.Entrada_e_Saida
                        .AppendLine("ENTRADASAIDA")
                End Select
                .Append("MemoriaCheia=")
                Select Case sMConfig.MemoriaCheia
                    Case TipoMemoriaCheia.Bloquear
                        .AppendLine("BLOQUEAR")
                    Case TipoMemoriaCheia.NaoRegistrar
                        .AppendLine("NAOREGISTRAR")
                    Case TipoMemoriaCheia.Sobrescrever
                        .AppendLine("SOBRESCREVER")
                End Select
                .Append("TimeOutRespostaSoftware=")
                ' Byte values use the format 00, so 5 is written as 05, while values of 100 or
                ' more keep all their digits.
                .AppendLine(sMConfig.TimeoutLiberacao.ToString("00"))
                .Append("AposTimeout=")
                If sMConfig.AposTimeoutLiberar Then
                    .AppendLine("LIBERAR")
                Else
                    .AppendLine("BLOQUEAR")
                End If
                .Append("TempoAcessoLiberado=")
                .AppendLine(sMConfig.TempoAcessoLiberado.ToString("00"))
                .AppendLine("[Cracha]")
                .Append("NumeroDigitosCracha=")
                .AppendLine(sMConfig.NumeroDigitosCracha.ToString("00"))
                .Append("TipoLeitor=")
                If sMConfig.TipoLeitor = OpcoesTipoLeitor.Infravermelho Then
                    .AppendLine("INFRAVERMELHO")
                Else
                    .AppendLine("PROXIMIDADE")
                End If
                .Append("TipoCodigoCracha=")
                Select Case sMConfig.TipoCodigoCracha
                    Case OpcoesTipoCodigoCracha.Barras2de5Intercalado
                        .AppendLine("25")
                    Case OpcoesTipoCodigoCracha.Barras3de9
                        .AppendLine("39")
                    Case OpcoesTipoCodigoCracha.Barras2de5Cripto
                        .AppendLine("25C")
                    Case OpcoesTipoCodigoCracha.ProximidadeAbaTrack2
                        .AppendLine("ABA")
                    Case OpcoesTipoCodigoCracha.ProximidadeWiegand
                        .AppendLine("WI")
                End Select
                .Append("DigitoVerificador=")
                Select Case sMConfig.DigitoVerificador
                    Case TipoDigitoVerificador.Desativado
                        .AppendLine("DESABILITADO")
                    Case TipoDigitoVerificador.Modulo10_Peso2
                        .AppendLine("MODULO10")
                    Case TipoDigitoVerificador.Modulo10_Peso3
                        .AppendLine("MODULO10-1")
                    Case TipoDigitoVerificador.Modulo11_Peso_sem_limite
                        .AppendLine("MODULO11")
                    Case TipoDigitoVerificador.Modulo11_Peso9
                        .AppendLine("MODULO11-1")
                End Select
                .Append("ValidaQuantidadeDigitos=")
                .AppendLine(StrSimNao(Me.sMConfig.ValidaQuantidadeDigitos))
                .Append("MascaraCracha=")
                .AppendLine(sMConfig.MascaraCracha)
                .AppendLine("[HorarioVerao]")
                .Append("InicioVerao=")
                ' An empty daylight-saving date is written as 00/00.
                If sMConfig.InicioVerao = "" Then
                    .AppendLine("00/00")
                Else
                    .AppendLine(sMConfig.InicioVerao)
                End If
                .Append("FimVerao=")
                If sMConfig.FimVerao = "" Then
                    .AppendLine("00/00")
                Else
                    .AppendLine(sMConfig.FimVerao)
                End If
                .AppendLine("[Perifericos]")
                .Append("Leitor1=")
                .AppendLine(StrTipoAcaoLeitor(sMConfig.Leitor1))
                .Append("Leitor2=")
                .AppendLine(StrTipoAcaoLeitor(sMConfig.Leitor2))
                .Append("Biometria1=")
                .AppendLine(StrTipoAcaoLeitor(sMConfig.Biometria1))
                .Append("Biometria2=")
                .AppendLine(StrTipoAcaoLeitor(sMConfig.Biometria2))
                .Append("Teclado=")
                .AppendLine(StrTipoAcaoLeitor(sMConfig.Teclado))
            End With

            ' Written in Windows-1252 and overwritten each time.
            Using leitorArquivo As StreamWriter = New StreamWriter(minhaSESSAO.CaminhoApp & "Configuracao.ini", False, ENCODING_WINDOWS_1252)
                leitorArquivo.Write(cmd.ToString)
                leitorArquivo.Close()
            End Using

        Catch ex As Exception
        End Try
    End Sub

    Private Function StrTipoAcaoLeitor(ByVal t As TipoAcaoLeitor) As String

        If t = TipoAcaoLeitor.Desativado Then
            Return "DESATIVADO"
        ElseIf t = TipoAcaoLeitor.EntradaSaida Then
            Return "ENTRADASAIDA"
        ElseIf t = TipoAcaoLeitor.Entrada Then
            Return "ENTRADA"
        ElseIf t = TipoAcaoLeitor.Saida Then
            Return "SAIDA"
        ElseIf t = TipoAcaoLeitor.SaidaEntrada Then
            Return "SAIDAENTRADA"
        ElseIf t = TipoAcaoLeitor.Automatico Then
            Return "AUTOMATICO"
        Else
            Return "PERGUNTA"
        End If
    End Function

    ''' <summary>
    ''' Produces the SIM/NAO words used by both Configuracao.ini and Usuarios.prv.
    ''' </summary>
    Private Function StrSimNao(b As Boolean) As String
        If b Then Return "SIM"
        Return "NAO"
    End Function

    ''' <summary>
    ''' Returns the position in listaOnline, which is also the position in ListaDadosOffline, for a
    ''' database equipment ID, or -1 when the device is not online.
    ''' </summary>
    Private Function RetornaEquipOnlinePorID(EquipamentoID As Integer) As Integer
        Dim indiceIndice As Integer = -1

        For i As Integer = 0 To listaOnline.Count - 1
            If listaOnline.Item(i).stEquip.ID = EquipamentoID Then
                indiceIndice = i
                Exit For
            End If
        Next

        Return indiceIndice
    End Function

    ''' <summary>
    ''' Same search, but by the library's index Indice, which is what the communicator events
    ''' report.
    ''' </summary>
    Private Function RetornaEquipOnlinePorIndice(indiceProveu As Integer) As Integer
        Dim indiceIndice As Integer = -1

        For i As Integer = 0 To listaOnline.Count - 1
            If listaOnline.Item(i).Indice = indiceProveu Then
                indiceIndice = i
                Exit For
            End If
        Next

        Return indiceIndice
    End Function

    ''' <summary>
    ''' Raises MudouEstadoOnline(False) on a new thread and flags the entry so ReconectaOnline
    ''' retries it on its next pass; events for devices not in listaOnline are ignored.
    ''' </summary>
    Private Sub objPROVEU_OnDesconecta(numeroEquipamento As String, indiceEquipamento As Integer) Handles objPROVEU.OnDesconecta
        Try
            Dim indice As Integer = RetornaEquipOnlinePorIndice(indiceEquipamento)

            If indice = -1 Then Exit Sub

            ' Read now, as FinalizaOnline may remove the entry before the thread runs.
            Dim equipamentoID As Integer = listaOnline.Item(indice).stEquip.ID
            Dim thrDESCONECTOU As New Threading.Thread( _
                    Sub() _
                        RaiseEvent MudouEstadoOnline(False, equipamentoID))
            thrDESCONECTOU.Start()

            listaOnline.Item(indice).Reconectar = True

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Library exceptions are only logged, with their message and class name; nothing is thrown
    ''' here.
    ''' </summary>
    Private Sub objPROVEU_OnExcecao(classeExcecao As String, msgExcecao As String) Handles objPROVEU.OnExcecao
        Dim ex As New Exception("Erro Comunicador Proveu: " & vbCrLf & msgExcecao & vbCrLf & classeExcecao)
        GravaErro(minhaSESSAO, ex)
    End Sub

    ''' <summary>
    ''' Handles an online access request. It maps the peripheral code the same way
    ''' RecebeRegistrosOffline does, but using this device's own TipoLeitor. When a template is
    ''' attached, the matcher's result replaces the badge number. Everything is then relayed through
    ''' RegistroOnline on a new thread, and the reply comes back through RespondeOnline with
    ''' indiceEquipamento.
    ''' </summary>
    Private Sub objPROVEU_OnSolicitarAcesso(
        numeroEquipamento As String, indiceEquipamento As Integer, numeroCracha As String, periferico As Integer,
        operacao As Integer, dataHora As String, crachaMestre As String, template As Byte()) Handles objPROVEU.OnSolicitarAcesso

        Try
            Dim indice As Integer = RetornaEquipOnlinePorIndice(indiceEquipamento)

            If indice = -1 Then Exit Sub

            Dim tPeriferico As TiposPerifericos

            Select Case periferico.ToString
                Case "1"
                    If listaOnline.Item(indice).stConfig.TipoLeitor = OpcoesTipoLeitor.Proximidade Then
                        tPeriferico = TiposPerifericos.Proximidade
                    Else
                        tPeriferico = TiposPerifericos.Barras
                    End If
                Case "2" ' Digitação
                    tPeriferico = TiposPerifericos.Teclado
                Case "3" ' Bio em 1 OU N
                    tPeriferico = TiposPerifericos.Biometria
                Case "4" ' Bio em 1
                    tPeriferico = TiposPerifericos.Biometria
                Case "5" ' Bio em N
                    tPeriferico = TiposPerifericos.Biometria
                Case Else
                    tPeriferico = TiposPerifericos.Outros
            End Select

            If Not template Is Nothing AndAlso template.Length > 0 Then
                ' The number the device sent is discarded, so the event reports the person the
                ' matcher identified.
                numeroCracha = _reconhecimentoOnline.VerificarTemplate(template)
            End If

            Dim thrEVENTOREGISTRO As New Threading.Thread( _
                    Sub() _
                        RaiseEvent RegistroOnline(indiceEquipamento, listaOnline.Item(indice).stEquip.ID, numeroCracha, tPeriferico, operacao, dataHora, crachaMestre))
            thrEVENTOREGISTRO.Start()

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Relays the device's status on a new thread, with the database ID in place of the library
    ''' index.
    ''' </summary>
    Private Sub objPROVEU_OnStatusAcesso(numeroEquipamento As String, indiceEquipamento As Integer, status As Integer) Handles objPROVEU.OnStatusAcesso
        Try
            Dim indice As Integer = RetornaEquipOnlinePorIndice(indiceEquipamento)

            If indice = -1 Then Exit Sub

            Dim thrEVENTOSTATUS As New Threading.Thread( _
                    Sub() _
                        RaiseEvent StatusOnline(listaOnline.Item(indice).stEquip.ID, status))
            thrEVENTOSTATUS.Start()

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
        End Try
    End Sub
End Class
