' Declares the Henry7x device's shared types (memory and configuration structures, mode enums and
' event delegates) and the glue around the Kernel7x COM component. CriaKernel creates the kernel
' object on first use. After a kernel call, the last error code from RetornaUltimoErro is turned
' into a translated message by RetornaErro, and ContinuarTentando uses the same code to decide
' whether a GPRS call should be retried. Kernel status callbacks update a shared sync flag, which
' is then published through the SincroniaGPRS event on a separate thread. Dispose tears down the
' kernel connection and the biometric component, guarded by disposedValue.
Imports Kernel7x
Imports System.Drawing
Imports System.Threading
Imports System.Windows.Forms
Imports Galnelia.DBA
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports Galnelia.Comum.Biometria

Partial Public Class Henry7x
    Implements IEquipamentoOffline, IDisposable
#Region " IDisposable Support "

    ''' <summary>
    ''' The body runs only while disposedValue is False, and the flag is set at the end, so repeated
    ''' Dispose calls do no further work; the managed-resources branch is empty.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If

            ' The kernel is disconnected and released only when this instance did not reuse an
            ' already instantiated one and a kernel object exists; both operands of And are plain
            ' checks with no side effects.
            If Not usou_ja_instanciado And Not IsNothing(mKernel) Then
                Desconectar(True)
                Try
                    mKernel = Nothing
                Catch ex As Exception

                End Try
            End If

            ' Any exception from Uninit is swallowed, so the reference is still cleared and
            ' disposal still finishes.
            If Not IsNothing(mHamSuprema) Then
                Try
                    manSuprema.Uninit()
                Catch ex As Exception

                End Try
                manSuprema = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region "Biometria Henry Template Interface"
    ''' <summary>
    ''' Signature for handlers that receive the template data from a digital scanner when a template
    ''' is inserted.
    ''' </summary>
    Public Delegate Sub TemplateInseridaEventHandler(ByVal DadosTemplate As ScannersDigitais.TemplateScanner)
#End Region

    ''' <summary>
    ''' Integer figures for each data area the device stores, plus a total and several event-related
    ''' counts; every field defaults to 0 until assigned.
    ''' </summary>
    Public Structure MemoriaHenry7x

        Dim Funcoes As Integer
        Dim Feriados As Integer
        Dim Acionamentos As Integer
        Dim ListaAcesso As Integer
        Dim Periodos As Integer
        Dim Horarios As Integer
        Dim MsgEspecifica As Integer
        Dim Registros As Integer


        Dim TotalMemoria As Integer
        Dim EvPerHorario As Integer
        Dim EvEscalas As Integer
        Dim EvHorEscalas As Integer
        Dim EvMatPorMSG As Integer

    End Structure

    ''' <summary>
    ''' The whole device configuration is held in one value: relays 1 to 5 each have an activation,
    ''' an NA flag and a time, and sensors 1 and 2 each have an enable, a door flag and a relay
    ''' string. Because this is a Structure, assigning it copies the fields, so editing a copy
    ''' leaves the caller's value unchanged.
    ''' </summary>
    Public Structure ConfigHenry7x

        Dim ModoComunicacao As ModoCom7x
        Dim Serial485 As Boolean
        Dim PortaTCPIP As Integer
        Dim Digitos As Integer
        Dim DigitosAutomaticos As Boolean
        Dim Selecionados As String
        Dim LetrasCrachas As Boolean
        Dim PadraoD As Boolean
        Dim PadraoT As Boolean
        Dim EntradaViaTeclado As Integer

        Dim Rele1Acionamento As Integer
        Dim Rele1NA As Boolean
        Dim Rele1Tempo As Integer
        Dim Rele2Acionamento As Integer
        Dim Rele2NA As Boolean
        Dim Rele2Tempo As Integer
        Dim Rele3Acionamento As Integer
        Dim Rele3NA As Boolean
        Dim Rele3Tempo As Integer
        Dim Rele4Acionamento As Integer
        Dim Rele4NA As Boolean
        Dim Rele4Tempo As Integer
        Dim Rele5Acionamento As Integer
        Dim Rele5NA As Boolean
        Dim Rele5Tempo As Integer


        Dim Sensor1Ativar As Boolean
        Dim Sensor1Porta As Boolean
        Dim Sensor1Reles As String
        Dim Sensor2Ativar As Boolean
        Dim Sensor2Porta As Boolean
        Dim Sensor2Reles As String
        Dim Leitor1 As Integer
        Dim Leitor2 As Integer
        Dim Leitor3 As Integer
        Dim RevistaTipo As Integer
        Dim RevistaPercentual As Integer

        Dim ControleAcesso As ControleAcesso7x
        Dim Master As Boolean
        Dim Senha As String
        Dim OcultarDigitos As Boolean

        Dim Sinalizar50 As Boolean
        Dim CatracaInvertida As Boolean
        Dim CatracaDuploAc As Boolean
        Dim BiometriaOnline As Boolean
        Dim Digitais1p1 As Boolean
        Dim LeitorasNDigitais As Boolean
        Dim Visitantes As Boolean
        Dim Funcoes As Boolean
        Dim LiberarAmbos As Boolean
        Dim TratarPeriodoBloqueio As Boolean

        Dim AutoOn As Integer
        Dim AntiPassBack As Boolean
        Dim AntiModoEntSai As Boolean
        Dim AntiTempoBloqueio As Integer

        Dim ModoGravacao As ModoGravacao7x
        Dim HibernarTempo As Integer

        Dim MSGPadraoEstilo As Integer
        Dim MSGPadraoLinha1 As String
        Dim MSGPadraoLinha2 As String

        Dim MSGEntradaEstilo As Integer
        Dim MSGEntradaLinha1 As String
        Dim MSGEntradaLinha2 As String
        Dim MSGEntradaTempo As Integer

        Dim MSGSaidaEstilo As Integer
        Dim MSGSaidaLinha1 As String
        Dim MSGSaidaLinha2 As String
        Dim MSGSaidaTempo As Integer
        Dim DesativarICMP As Boolean
        Dim AmbosLadosExcetoVisitantes As Boolean
        Dim AmbosLadosLeitoras As Boolean
        Dim ProcessoPortaAbertaID As Integer
        Dim ProcessoPortaArrombadaID As Integer
        Dim ProcessoBotoeiraID As Integer
        Dim ProcessoPortaForcadaID As Integer
        Dim TimeoutProcessamento As Integer
        Dim LatenciaOffline As Integer
        Dim SomAoDigitar As Boolean

        Dim GPRSTimeoutSincronizacao As Integer
        Dim GPRSResetConexao As ResetConexaoGPRS7x

        Dim TipoLiberacaoBraco As TipoLiberacaoBraco

    End Structure

    ''' <summary>
    ''' Byte settings for three relays of the controller.
    ''' </summary>
    Public Structure Config7xControladora
        Dim Rele1 As Byte
        Dim Rele2 As Byte
        Dim Rele3 As Byte

    End Structure

    ''' <summary>
    ''' Per-person on/off flags for the same three relays.
    ''' </summary>
    Public Structure Config7xPessoa
        Dim Rele1 As Boolean
        Dim Rele2 As Boolean
        Dim Rele3 As Boolean

    End Structure

    ''' <summary>
    ''' The values 0 to 3 are explicit, so each mode's number stays fixed even if members are
    ''' reordered.
    ''' </summary>
    Public Enum ModoCom7x
        Offline = 0
        Online = 1
        OnOff = 2
        OnOffCtrl = 3
    End Enum

    ''' <summary>
    ''' The values are explicit and skip 1 to 3, so each mode is identified by its number and not by
    ''' its declaration order.
    ''' </summary>
    Public Enum TipoLiberacaoBraco
        BracosTravados = 0
        EntradaSempreLiberada = 4
        SaidaSempreLiberada = 5
    End Enum

    ''' <summary>
    ''' No values are given, so the members are 0, 1 and 2 in declaration order; reordering them
    ''' changes the number each one stands for.
    ''' </summary>
    Public Enum ControleAcesso7x
        LivreparaTodos
        Livreparanãocadastrados
        Bloquearnãocadastrados
    End Enum

    Public Structure ConfigBio
        Dim NivelSeguranca As Integer
        Dim Velocidade As Integer
        Dim Sensibilidade As Integer
        Dim QualidadeImagem As Integer
        Dim CondicaoIluminacao As Boolean
        Dim Status As Boolean
    End Structure

    ''' <summary>
    ''' NaoGravar has no explicit value and takes 3, one more than GravarLiberados.
    ''' </summary>
    Public Enum ModoGravacao7x
        GravarTodos = 0
        GravarBloqueados = 1
        GravarLiberados = 2
        NaoGravar
    End Enum
    ''' <summary>
    ''' The intervals run from 0 to 5, shortest to longest.
    ''' </summary>
    Public Enum ResetConexaoGPRS7x
        r10minutos = 0
        r30minutos = 1
        r1hora = 2
        r6horas = 3
        r12horas = 4
        r24horas = 5
    End Enum

    ''' <summary>
    ''' The handler receives True when the last kernel status for a GPRS device was 0, and False
    ''' otherwise.
    ''' </summary>
    Public Delegate Sub SincroniaGPRSEventHandler(ByVal sincronizado As Boolean)

#Region "Cartucho de desbloqueio"

#End Region

    ''' <summary>
    ''' Maps the kernel's last error code to a translated message, with codes grouped by hundreds:
    ''' general, communication (1xx), biometric module (2xx), partitioning (3xx), cartridge (4xx)
    ''' and clock (5xx). A code that matches no branch, such as 10, returns the generic text built
    ''' from two translated phrases joined by a space. A code of 0 yields the success text.
    ''' </summary>
    Private Function RetornaErro() As String

        Dim num_erro As Integer

        ' The code is read once, so every comparison below tests the same value.
        num_erro = RetornaUltimoErro()

        If num_erro = 0 Then
            Return minhaSESSAO.TraduzPalavra("Operação realizada com sucesso", False, False)
        End If

        If num_erro = 1 Then
            Return minhaSESSAO.TraduzPalavra("Ultrapassado tempo máximo de espera", False, False)
        End If

        If num_erro = 2 Then
            Return minhaSESSAO.TraduzPalavra("Firmware não suporta comando", False, False)
        End If

        If num_erro = 3 Then
            Return minhaSESSAO.TraduzPalavra("Cabeçalho do pacote inválido", False, False)
        End If

        If num_erro = 4 Then
            Return minhaSESSAO.TraduzPalavra("Dados do pacote inválido", False, False)
        End If

        If num_erro = 5 Then
            Return minhaSESSAO.TraduzPalavra("Operação abortada por solicitação online", False, False)
        End If

        If num_erro = 6 Then
            Return minhaSESSAO.TraduzPalavra("Não foi possível conectar com o equipamento", False, False)
        End If

        If num_erro = 7 Then
            Return minhaSESSAO.TraduzPalavra("Não foi possível receber todos os dados esperados", False, False)
        End If
        ' Code 8 returns the same text as code 3.
        If num_erro = 8 Then
            Return minhaSESSAO.TraduzPalavra("Cabeçalho do pacote inválido", False, False)
        End If
        If num_erro = 9 Then
            Return minhaSESSAO.TraduzPalavra("Particionamento não suporta quantidade de dados", False, False)
        End If
        If num_erro = 11 Then
            Return minhaSESSAO.TraduzPalavra("Tipo de comunicação não suporta comando", False, False)
        End If
        If num_erro = 12 Then
            Return minhaSESSAO.TraduzPalavra("Sem registros", False, False)
        End If
        If num_erro = 13 Then
            Return minhaSESSAO.TraduzPalavra("Quantidade de itens limite atingida", False, False)
        End If
        If num_erro = 14 Then
            Return minhaSESSAO.TraduzPalavra("Número/ID do equipamento inválido", False, False)
        End If
        If num_erro = 15 Then
            Return minhaSESSAO.TraduzPalavra("Item solicitado não existe", False, False)
        End If
        If num_erro = 16 Then
            Return minhaSESSAO.TraduzPalavra("Existem itens duplicados na lista", False, False)
        End If
        If num_erro = 17 Then
            Return minhaSESSAO.TraduzPalavra("Ping não foi realizado com sucesso", False, False)
        End If

        'Erros de Comunição
        If num_erro = 101 Then
            Return minhaSESSAO.TraduzPalavra("Não foi possível enviar os dados corretamente", False, False)
        End If
        If num_erro = 102 Then
            Return minhaSESSAO.TraduzPalavra("Não foi possível receber os dados corretamente", False, False)
        End If

        'Erros no Mod Biométrico
        If num_erro = 201 Then
            Return minhaSESSAO.TraduzPalavra("Módulo biométrico não aceitou o comando", False, False)
        End If

        If num_erro = 202 Then
            Return minhaSESSAO.TraduzPalavra("Módulo biométrico sem usuários", False, False)
        End If

        If num_erro = 203 Then
            Return minhaSESSAO.TraduzPalavra("Capacidade do buffer para módulo biométrico ultrapassada", False, False)
        End If

        'Erros no Particionamento
        If num_erro = 301 Then
            Return minhaSESSAO.TraduzPalavra("Porta serial inválida", False, False)
        End If
        If num_erro = 302 Then
            Return minhaSESSAO.TraduzPalavra("Comando inválido para a configuração atual", False, False)
        End If
        If num_erro = 303 Then
            Return minhaSESSAO.TraduzPalavra("Particionamento não é válido", False, False)
        End If

        If num_erro = 304 Then
            Return minhaSESSAO.TraduzPalavra("Thread não foi encontrada", False, False)
        End If

        If num_erro = 305 Then
            Return minhaSESSAO.TraduzPalavra("Erro de template inválida", False, False)
        End If

        If num_erro = 306 Then
            Return minhaSESSAO.TraduzPalavra("Facility code inválido", False, False)
        End If

        If num_erro = 307 Then
            Return minhaSESSAO.TraduzPalavra("ID do controlador inválido", False, False)
        End If

        If num_erro = 308 Then
            Return minhaSESSAO.TraduzPalavra("Quantidade de períodos no horário inválida", False, False)
        End If

        'Erros no CardDeskCop
        If num_erro = 401 Then
            ' Code 401 shares its text with code 14, and codes 402 to 404 share one text, so the
            ' message alone does not identify the code.
            Return minhaSESSAO.TraduzPalavra("Número/ID do equipamento inválido", False, False)
        End If

        If num_erro = 402 Then
            Return minhaSESSAO.TraduzPalavra("Dados do Cartucho USB inconsistentes", False, False)
        End If

        If num_erro = 403 Then
            Return minhaSESSAO.TraduzPalavra("Dados do Cartucho USB inconsistentes", False, False)
        End If

        If num_erro = 404 Then
            Return minhaSESSAO.TraduzPalavra("Dados do Cartucho USB inconsistentes", False, False)
        End If

        If num_erro = 405 Then
            Return minhaSESSAO.TraduzPalavra("Arquivo USB inválido para capacidade do cartucho", False, False)
        End If

        If num_erro = 406 Then
            Return minhaSESSAO.TraduzPalavra("Número de chips inválido", False, False)
        End If

        If num_erro = 407 Then
            Return minhaSESSAO.TraduzPalavra("Falha na montagem do protocolo USB", False, False)
        End If


        'Erros no Relógio
        If num_erro = 501 Then
            Return minhaSESSAO.TraduzPalavra("Comando inválido recebido pelo relógio", False, False)
        End If
        If num_erro = 502 Then
            Return minhaSESSAO.TraduzPalavra("Versão incompatível com o Relógio", False, False)
        End If
        If num_erro = 503 Then
            Return minhaSESSAO.TraduzPalavra("Status errado foi recebido pelo relógio", False, False)
        End If
        If num_erro = 504 Then
            Return minhaSESSAO.TraduzPalavra("Tamanho dos Reg. diferentes foi recebido pelo relógio", False, False)
        End If
        If num_erro = 505 Then
            Return minhaSESSAO.TraduzPalavra("Número dos Reg. inválido foi recebido pelo relógio", False, False)
        End If
        If num_erro = 506 Then
            Return minhaSESSAO.TraduzPalavra("Relógio recebeu cabeçalho com erro de check sum", False, False)
        End If

        ' This case compares against a named constant, while the cases around it compare against
        ' literal numbers.
        If num_erro = CARD7X_ERRO_BIO_KEY_OVERLIMIT Then
            Return minhaSESSAO.TraduzPalavra("Chave de biometria excedeu o limite", False, False)
        End If
        If num_erro = 602 Then
            Return minhaSESSAO.TraduzPalavra("Formato da template inválido", False, False)
        End If
        Return minhaSESSAO.TraduzPalavra("Houve um erro inesperado", False, False) & " " & minhaSESSAO.TraduzPalavra("na comunicação", False, False)

    End Function

    ''' <summary>
    ''' Returns True when a kernel object is available, either already held or newly created. On
    ''' failure it logs the exception and returns False, so callers should check the result before
    ''' using mKernel.
    ''' </summary>
    Private Function CriaKernel() As Boolean
        Const CLSID_KERNEL As String = "4B679698-5334-4849-A580-AFD8CA5B9EA4"
        Try
            ' An existing object is reused, so repeated calls create nothing new and return True.
            If mKernel Is Nothing Then
                ' The component is activated by its ProgId. If that class is not registered,
                ' CreateObject throws and the catch returns False.
                mKernel = CType(CreateObject("Kernel7x.Alternativo"), Kernel7x.Alternativo)
            End If
            Return True

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Decides whether the caller should repeat a kernel call. No error or a non-GPRS link gives
    ''' False. For GPRS, each True costs one attempt: with tentativas_gprs at 0, five calls return
    ''' True (the counter goes from 1 to 5), and the sixth returns False.
    ''' </summary>
    Private Function ContinuarTentando() As Boolean
        If RetornaUltimoErro() = 0 Then
            Return False
        ElseIf stuEQUIP.TipoComunicacao = TipoComunicacao.GPRS Then
            ' Nothing in this method resets the counter, so once it reaches 5, every later GPRS
            ' failure here returns False.
            If tentativas_gprs < 5 Then
                tentativas_gprs += 1

                ' Sleep blocks the calling thread for one second; DoEvents then lets the form's
                ' message queue run, so the UI stays responsive during the retry wait.
                Thread.Sleep(1000)
                Application.DoEvents()
            Else
                Return False
            End If

            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the card ID used for a person: n_provisorio when the person row has one, otherwise
    ''' the identifier itself, left-padded with zeros to 20 characters.
    ''' </summary>
    Private Function RetornaCIDProcSP(ByVal n_identificador As String) As String

        Dim dt As DataTable
        Dim cid As String = ""
        Dim cs As Consultas

        cs = New Consultas(minhaSESSAO)

        ' Single quotes in the identifier are doubled, so the value stays inside the SQL string
        ' literal.
        dt = cs.RetornaTabela("select n_provisorio from pessoas where n_identificador = '" & Replace(n_identificador, "'", "''") & "'", 0, False)

        ' No matching row, or a NULL n_provisorio, falls back to the identifier passed in.
        If dt.Rows.Count > 0 AndAlso IsDBNull(dt.Rows(0).Item(0)) = False Then
            cid = dt.Rows(0).Item(0).ToString
        Else
            cid = n_identificador
        End If

        dt.Dispose()

        ' For example, "1234" becomes "00000000000000001234"; a value already 20 characters or
        ' longer is returned unchanged by PadLeft.
        cid = cid.PadLeft(20, "0"c)

        Return cid

    End Function

#Region "Suprema"

    ''' <summary>
    ''' Kernel status callback; only GPRS devices react to it, and a status of 0 is treated as
    ''' synchronized while any other value is treated as not synchronized.
    ''' </summary>
    Private Sub mKernel_OnStatus(ByVal pThreadIndex As Integer, ByVal pDeviceID As Integer, ByVal pStatus As Integer) Handles mKernel.OnStatus
        If stuEQUIP.TipoComunicacao = TipoComunicacao.GPRS Then

            If pStatus = 0 Then ' Sincronizado
                _sincronizado = True
            Else
                _sincronizado = False
            End If

            ' The event is raised on a new thread, so the kernel callback returns at once;
            ' subscribers run off the UI thread and must marshal any form updates themselves.
            Dim ds As New ThreadStart(AddressOf DispararEventoSincroniaGPRS)
            Dim dst As New Thread(ds)
            dst.Start()

        End If
    End Sub

    ''' <summary>
    ''' The field is read when this thread runs, so a status that arrives before then determines the
    ''' value passed to subscribers.
    ''' </summary>
    Private Sub DispararEventoSincroniaGPRS()
        RaiseEvent SincroniaGPRS(Me._sincronizado)
    End Sub

#End Region

End Class
