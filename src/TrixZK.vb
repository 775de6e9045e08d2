' Drives an attendance terminal through the zkemkeeper SDK object: it sends and reads settings,
' sets the clock, sends people and special numbers, sends, reads and deletes templates, pulls the
' punch log and listens for live punches. Most operations follow one path: Conectar checks the SDK
' version, stores the equipment record in sMEquip and opens a TCP/IP or serial link, the work
' runs, and Desconectar re-enables the device, closes the link and clears _deveComunicar on the
' way out. sMEquip is shared state read by VerificarBioface, EstaPingando, the live-punch handler
' and the connection-change event, so Conectar must run before any of them. RecebeListaDigitais
' fills ListaDigitaisRecebidas, which RecebeDigitais and RetornaDadosPessoa read afterwards, so on
' one instance that call must come first. Templates are keyed by codes of the form
' prefix-matrícula-index-flags, built in RecebeListaDigitais and split apart in EnviaDigitais,
' RecebeDigitais and RetornaDadosPessoa.
Partial Public Class TrixZK
    Implements IEquipamentoOffline

#Region "Declarações"

    ''' <summary>
    ''' Session used for translating messages, logging errors and building Consultas and
    ''' PessoasDigitais objects.
    ''' </summary>
    Private minhaSESSAO As Sessao
    ''' <summary>
    ''' Declared WithEvents so objTrixZK_OnAttTransactionEx receives live punches; one SDK object
    ''' serves every operation of this instance, so all its operations share one link.
    ''' </summary>
    Private WithEvents objTrixZK As zkemkeeper.CZKEM
    ''' <summary>
    ''' Conectar refuses to connect unless GetSDKVersion reports exactly this text.
    ''' </summary>
    Private Const VERSAO_SDK As String = "6.2.4.0"

    ''' <summary>
    ''' Device settings stored in the equipment's Config text as eight backslash-separated fields in
    ''' this order; RetornaConfig parses that text and RetornaString rebuilds it.
    ''' </summary>
    Public Structure stuCONFIG_TRIXZK
        Dim ModoSensor As Byte
        Dim AtrasoSensor As Integer
        Dim AlarmeSensor As Integer
        Dim NumErrosAlarme As Integer
        Dim Rele As Integer
        Dim Porta As Integer
        Dim ChaveComunicacao As String
        ''' <summary>
        ''' When not empty, EnviaConfiguracoes writes it as the device's new communication password;
        ''' ChaveComunicacao is the password Conectar sends before connecting.
        ''' </summary>
        Dim NovaChaveComunicacao As String
    End Structure

    ''' <summary>
    ''' One user read from the device by PreencheListaPessoasCadastradas; Matricula is text in both
    ''' device modes.
    ''' </summary>
    Structure stuDADOSPESSOASCADASTRADAS
        Dim Matricula As String
        Dim Nome As String
    End Structure

    ''' <summary>
    ''' One template read from the device and cached in ListaDigitaisRecebidas; IndiceTemplate runs
    ''' 0 to 9 and maps to finger letters A to J.
    ''' </summary>
    Structure stuRECEBEDIGITAIS
        Dim Matricula As String
        Dim Template As Byte()
        Dim IndiceTemplate As Integer
    End Structure

    ''' <summary>
    ''' Settings parsed from sMEquip.Config by the last Conectar; its Porta and ChaveComunicacao
    ''' drive the connection.
    ''' </summary>
    Dim sMConfig As stuCONFIG_TRIXZK
    ''' <summary>
    ''' Equipment record stored by the last Conectar; Desconectar, VerificarBioface, EstaPingando
    ''' and the live-punch handler read its Codigo, IP and ID.
    ''' </summary>
    Dim sMEquip As Equipamentos.stuEQUIPAMENTO
    ''' <summary>
    ''' Punches from RecebeRegistrosOffline pile up here across calls until ApagaListaDadosOffline
    ''' clears them.
    ''' </summary>
    Dim ListaDadosOffline As New List(Of stuDADOSOFFLINE)
    ''' <summary>
    ''' Filled by PreencheListaPessoasCadastradas and walked by RecebeListaDigitais to ask for each
    ''' user's templates.
    ''' </summary>
    Dim ListaDadosPessoasRecebidas As New List(Of stuDADOSPESSOASCADASTRADAS)
    ''' <summary>
    ''' Template cache filled by RecebeListaDigitais; RecebeDigitais and RetornaDadosPessoa look
    ''' codes up here.
    ''' </summary>
    Dim ListaDigitaisRecebidas As New List(Of stuRECEBEDIGITAIS)
    ''' <summary>
    ''' Keeps the online listening loop running; Conectar sets it for equipment marked Online and
    ''' Desconectar clears it.
    ''' </summary>
    Private _deveComunicar As Boolean
    ''' <summary>
    ''' Last state passed to MudouEstadoConexao; starts False, so the first report of a live link
    ''' raises the event.
    ''' </summary>
    Private _conectado As Boolean

    ''' <summary>
    ''' Codes passed to GetDeviceStatus, and for DataFabricacao to GetDeviceStrInfo, to choose which
    ''' counter or text the device returns.
    ''' </summary>
    Enum TipoStatus As Integer
        NumeroUsuarios = 2
        NumeroDigitais = 3
        NumeroFaces = 21
        DataFabricacao = 1
        CapacidadeUsuarios = 8
        CapacidadeRegistros = 9
        CapacidadeDigitais = 7
        CapacidadeFaces = 22
    End Enum

#End Region

    Public Sub New(ByRef sessao As Sessao)
        Me.objTrixZK = New zkemkeeper.CZKEM
        Me.minhaSESSAO = sessao
    End Sub

    ''' <summary>
    ''' Starts from defaults (sensor mode 2, port 4370, other numbers 0, empty keys) and overwrites
    ''' them field by field from the backslash-split text, so a bad field leaves the fields after it
    ''' at their defaults.
    ''' </summary>
    Function RetornaConfig(ByVal config As String) As stuCONFIG_TRIXZK

        Dim sCONFIG As New stuCONFIG_TRIXZK

        sCONFIG.ModoSensor = CByte(2)
        sCONFIG.AtrasoSensor = 0
        sCONFIG.AlarmeSensor = 0
        sCONFIG.NumErrosAlarme = 0
        sCONFIG.Rele = 0
        sCONFIG.Porta = 4370
        sCONFIG.ChaveComunicacao = ""
        sCONFIG.NovaChaveComunicacao = ""

        ' Null or empty config returns the defaults untouched.
        If String.IsNullOrEmpty(config) Then Return sCONFIG

        Try

            ' For example "1\5\10\3\2\4371\12\34" gives ModoSensor 1, AtrasoSensor 5, AlarmeSensor
            ' 10, NumErrosAlarme 3, Rele 2, Porta 4371, ChaveComunicacao "12" and
            ' NovaChaveComunicacao "34".
            Dim p() As String = config.Split("\")

            sCONFIG.ModoSensor = CByte(p(0))
            sCONFIG.AtrasoSensor = CInt(p(1))
            sCONFIG.AlarmeSensor = CInt(p(2))
            sCONFIG.NumErrosAlarme = CInt(p(3))
            sCONFIG.Rele = CInt(p(4))
            sCONFIG.Porta = CInt(p(5))
            sCONFIG.ChaveComunicacao = p(6)
            sCONFIG.NovaChaveComunicacao = p(7)

        Catch ex As Exception
            ' A short or non-numeric text is logged, not raised: with "1\5" the first two fields
            ' are set, reading p(2) throws, and the rest keep their defaults.
            GravaErro(minhaSESSAO, ex)
        End Try

        Return sCONFIG

    End Function

    ''' <summary>
    ''' Inverse of RetornaConfig: joins the eight fields with backslashes in the order RetornaConfig
    ''' reads them, so the output parses back to the same values.
    ''' </summary>
    Function RetornaString(ByVal s As stuCONFIG_TRIXZK) As String

        Return String.Join("\", {CStr(s.ModoSensor), CStr(s.AtrasoSensor),
                                 CStr(s.AlarmeSensor), CStr(s.NumErrosAlarme),
                                 CStr(s.Rele), CStr(s.Porta),
                                 s.ChaveComunicacao, s.NovaChaveComunicacao})

    End Function

#Region "Funções de comunicação"

    ''' <summary>
    ''' versaoSDK is the output; when GetSDKVersion fails it keeps whatever text it came in with,
    ''' which Conectar starts as "" so the version check there fails too.
    ''' </summary>
    Function RetornaVersaoSDK(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO, ByRef versaoSDK As String) As stuRESPOSTA_OFFLINE

        Dim sRET As New stuRESPOSTA_OFFLINE

        Try

            If objTrixZK.GetSDKVersion(versaoSDK) = False Then
                sRET.ErroComunicacao = True
                sRET.MensagemErro = minhaSESSAO.TraduzPalavra("Falha ao receber versão do SDK")
                Return sRET
            End If

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            sRET.ErroComunicacao = True
            sRET.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " &
                minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try

        Return sRET

    End Function

    ''' <summary>
    ''' Writes the stored settings to the device one option at a time; on success and after a caught
    ''' exception the device is restarted before disconnecting, while a refused option skips the
    ''' restart.
    ''' </summary>
    Function EnviaConfiguracoes(ByVal DadosEquip As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE Implements IEquipamentoOffline.EnviaConfiguracoes

        Dim sRET As New stuRESPOSTA_OFFLINE,
            CONFIG As New stuCONFIG_TRIXZK

        ' Conectar also disables the device for equipment not marked Online; Desconectar turns it
        ' back on.
        sRET = Conectar(DadosEquip)
        If sRET.ErroComunicacao Then Return sRET

        ' Parsed from the caller's record, the same text Conectar just parsed into sMConfig.
        CONFIG = RetornaConfig(DadosEquip.Config)

        Try
            ' The options go in this order and the first one the device refuses jumps to
            ' falhaConfig; options written before it stay on the device.
            If objTrixZK.SetSysOption(DadosEquip.Codigo, "DSM", CONFIG.ModoSensor) = False Then GoTo falhaConfig
            If objTrixZK.SetSysOption(DadosEquip.Codigo, "ODD", CONFIG.AtrasoSensor) = False Then GoTo falhaConfig
            If objTrixZK.SetSysOption(DadosEquip.Codigo, "DoorSensorTimeout", CONFIG.AlarmeSensor) = False Then GoTo falhaConfig
            If objTrixZK.SetSysOption(DadosEquip.Codigo, "ERRTimes", CONFIG.NumErrosAlarme) = False Then GoTo falhaConfig
            If objTrixZK.SetSysOption(DadosEquip.Codigo, "LockOn", CONFIG.Rele) = False Then GoTo falhaConfig
            If objTrixZK.SetSysOption(DadosEquip.Codigo, "WorkCode", CONFIG.ChaveComunicacao) = False Then GoTo falhaConfig
            ' The password change runs last and only when a new key was given.
            If CONFIG.NovaChaveComunicacao <> "" Then
                If objTrixZK.SetDeviceCommPwd(DadosEquip.Codigo, CONFIG.NovaChaveComunicacao) = False Then GoTo falhaConfig
            End If

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            sRET.ErroComunicacao = True
            sRET.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " &
                minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try

        ' Also reached after a caught exception, so the device restarts even when a write threw.
        objTrixZK.RestartDevice(DadosEquip.Codigo)
        Desconectar()
        Return sRET

falhaConfig:
        sRET.ErroComunicacao = True
        sRET.MensagemErro = minhaSESSAO.TraduzPalavra("Falha ao enviar configuração")
        Desconectar()
        Return sRET

    End Function

    ''' <summary>
    ''' Reads five options back and rewrites DadosEquip.Config through ByRef; Porta and both keys
    ''' are not read from the device and keep the values already stored in Config.
    ''' </summary>
    Function RecebeConfiguracoes(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE Implements IEquipamentoOffline.RecebeConfiguracoes

        Dim sRET As New stuRESPOSTA_OFFLINE,
            CONFIG As New stuCONFIG_TRIXZK,
            modoSensor As String = "", atraso As String = "", alarmeSensor As String = "",
            numAlarmes As String = "", rele As String = "", chave As String = ""

        sRET = Conectar(DadosEquip)
        If sRET.ErroComunicacao Then Return sRET

        ' Seeds the fields that are not read back with the stored values, so RetornaString keeps
        ' them.
        CONFIG = RetornaConfig(DadosEquip.Config)

        Try
            ' The first option the device refuses jumps to falhaConfig and Config is left
            ' unchanged.
            If objTrixZK.GetSysOption(DadosEquip.Codigo, "DSM", modoSensor) = False Then GoTo falhaConfig
            If objTrixZK.GetSysOption(DadosEquip.Codigo, "ODD", atraso) = False Then GoTo falhaConfig
            If objTrixZK.GetSysOption(DadosEquip.Codigo, "DoorSensorTimeout", alarmeSensor) = False Then GoTo falhaConfig
            If objTrixZK.GetSysOption(DadosEquip.Codigo, "ERRTimes", numAlarmes) = False Then GoTo falhaConfig
            If objTrixZK.GetSysOption(DadosEquip.Codigo, "LockOn", rele) = False Then GoTo falhaConfig

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            sRET.ErroComunicacao = True
            sRET.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " &
                minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
            Desconectar()
            Return sRET
        End Try

        ' The device returns text; for example "2" becomes ModoSensor 2. These conversions run
        ' after the Try, outside its handler.
        CONFIG.ModoSensor = CByte(modoSensor)
        CONFIG.AtrasoSensor = CInt(atraso)
        CONFIG.AlarmeSensor = CInt(alarmeSensor)
        CONFIG.NumErrosAlarme = CInt(numAlarmes)
        CONFIG.Rele = CInt(rele)

        ' Written back into the caller's record only after all five reads succeeded.
        DadosEquip.Config = RetornaString(CONFIG)
        Desconectar()
        Return sRET

falhaConfig:
        sRET.ErroComunicacao = True
        sRET.MensagemErro = minhaSESSAO.TraduzPalavra("Falha ao receber configuração")
        Desconectar()
        Return sRET

    End Function

    Function EnviaDataHora(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE Implements IEquipamentoOffline.EnviaDataHora

        Dim sRET As New stuRESPOSTA_OFFLINE

        sRET = Conectar(DadosEquip)
        If sRET.ErroComunicacao Then Return sRET

        Try
            ' Only the machine number is passed; no time value is supplied from here.
            If objTrixZK.SetDeviceTime(DadosEquip.Codigo) = False Then
                sRET.ErroComunicacao = True
                sRET.MensagemErro = "Falha ao enviar data e hora"
                Desconectar()
                Return sRET
            End If

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            sRET.ErroComunicacao = True
            sRET.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " &
                minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try

        Desconectar()
        Return sRET

    End Function

    ''' <summary>
    ''' Fills InformacoesRecebidas with one Informação/Valor row per status item read from the
    ''' device.
    ''' </summary>
    Function RecebeStatusEquipamento(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO, ByRef InformacoesRecebidas As DataTable) As stuRESPOSTA_OFFLINE

        Dim sRET As New stuRESPOSTA_OFFLINE

        ' Columns are added before connecting, so the caller's table has them even when the
        ' connection fails; a table that already holds these column names makes Add throw.
        InformacoesRecebidas.Columns.Add("Informação", GetType(String))
        InformacoesRecebidas.Columns.Add("Valor", GetType(String))

        sRET = Conectar(DadosEquip)
        If sRET.ErroComunicacao Then Return sRET

        Try
            ' A false result ends with one generic message; rows added before the failing read
            ' stay in the table.
            If PegaInformacoesDoEquipamento(DadosEquip, InformacoesRecebidas) = False Then
                sRET.ErroComunicacao = True
                sRET.MensagemErro = minhaSESSAO.TraduzPalavra("Falha ao receber status do equipamento")
                Desconectar()
                Return sRET
            End If

        Catch ex As Exception
            GravaErro(Me.minhaSESSAO, ex)
            sRET.ErroComunicacao = True
            sRET.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " &
                minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try

        Desconectar()
        Return sRET

    End Function

    ''' <summary>
    ''' Sends every selected person, then the special numbers, after checking identifier length,
    ''' device capacity and that each identifier is numeric.
    ''' </summary>
    Function EnviarPessoas(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO,
                           ByVal SomenteSemDigital As Boolean,
                           ByVal IgnorarBloqueados As Boolean) As stuRESPOSTA_OFFLINE

        Dim sRET As New stuRESPOSTA_OFFLINE,
            dtPessoas As DataTable,
            i As Integer, maximoPessoas As Integer,
            possuiBioFace As Boolean

        sRET = Conectar(DadosEquip)
        If sRET.ErroComunicacao Then Return sRET

        ' Bioface devices take text user IDs through the SSR_ calls, so the mode is read once and
        ' passed to each send.
        If VerificarBioface(possuiBioFace) = False Then
            sRET.ErroComunicacao = True
            sRET.MensagemErro = minhaSESSAO.TraduzPalavra("Falha ao receber status do equipamento")
            Desconectar()
            Return sRET
        End If

        dtPessoas = RetornaDtPessoas(SomenteSemDigital, IgnorarBloqueados)
        ' Identifiers become Integer with CInt, and nine digits top out at 999,999,999, below the
        ' Integer limit of 2,147,483,647; a ten-digit value could overflow, so any longer entry
        ' stops the whole send.
        dtPessoas.DefaultView.RowFilter = "LEN(n_identificador) > 9"
        If dtPessoas.DefaultView.Count > 0 Then
            sRET.ErroComunicacao = True
            sRET.MensagemErro = minhaSESSAO.TraduzPalavra("O campo N° Identificador deve possuir no máximo 9 dígitos")
            Desconectar()
            Return sRET
        Else
            ' Restores the unfiltered view, because EnviaNumerosEspeciais sets its own filters on
            ' this table's DefaultView.
            dtPessoas.DefaultView.RowFilter = ""
        End If

        RaiseEvent Mensagem(minhaSESSAO.TraduzPalavra("Enviando") & " " & dtPessoas.Rows.Count & " " & minhaSESSAO.TraduzPalavra("pessoas").ToLower & "...")

        Try
            ' The capacity read here is compared with the whole list; users already on the device
            ' are not counted.
            If objTrixZK.GetDeviceStatus(DadosEquip.Codigo, TipoStatus.CapacidadeUsuarios, maximoPessoas) = False Then
                sRET.ErroComunicacao = True
                sRET.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível verificar Status do Equipamento")
                Desconectar()
                Return sRET
            End If

            ' With a capacity of 3000 and 3001 selected people, nothing is sent.
            If dtPessoas.Rows.Count > maximoPessoas Then
                sRET.ErroComunicacao = True
                sRET.MensagemErro = minhaSESSAO.TraduzPalavra("Não é possível enviar lista de pessoas pois supera o limite máximo do equipamento")
                Desconectar()
                Return sRET
            End If

            For i = 0 To dtPessoas.Rows.Count - 1

                ' Progress every hundred people: when i is 99 the message reads "...100".
                If (i + 1) Mod 100 = 0 Then
                    RaiseEvent Mensagem("..." & (i + 1).ToString & " " & minhaSESSAO.TraduzPalavra("pessoas enviadas").ToLower & "...")
                End If

                ' One non-numeric identifier stops the send at that person; everyone sent before
                ' it stays on the device.
                If Not IsNumeric(dtPessoas.Rows(i).Item("n_identificador")) Then
                    sRET.ErroComunicacao = True
                    sRET.MensagemErro = String.Format(minhaSESSAO.TraduzPalavra("Não é possível enviar pessoa '{0}' pois há letras no campo"), dtPessoas.Rows(i).Item("nome").ToString) & " " & minhaSESSAO.RetornaNomeCampo("CONFIG_Nome_Pessoas_NIdentificador", "Nº Provisório")
                    Desconectar()
                    Return sRET
                End If

                sRET = EnviaPessoasParaEquipamento(DadosEquip, CInt(dtPessoas.Rows(i).Item("n_identificador")), dtPessoas.Rows(i).Item("nome").ToString, dtPessoas.Rows(i).Item("estado"), possuiBioFace)
                If sRET.ErroComunicacao Then
                    Desconectar()
                    Return sRET
                End If

            Next

            RaiseEvent Mensagem("..." & dtPessoas.Rows.Count.ToString & " " & minhaSESSAO.TraduzPalavra("pessoas enviadas").ToLower & ".")

            ' Special numbers go after the people because EnviaNumerosEspeciais skips numbers that
            ' match an identifier in this same table.
            sRET = EnviaNumerosEspeciais(DadosEquip, dtPessoas, possuiBioFace)
            If sRET.ErroComunicacao Then
                Desconectar()
                Return sRET
            End If

            dtPessoas.Dispose()

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            sRET.ErroComunicacao = True
            sRET.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " &
                minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try

        Desconectar()
        Return sRET

    End Function

    ''' <summary>
    ''' Pulls the whole punch log, adds each record to the batch file and to ListaDadosOffline,
    ''' clears the log on the device, then saves the file.
    ''' </summary>
    Function RecebeRegistrosOffline(ByVal DadosEquip As Equipamentos.stuEQUIPAMENTO, Optional ByVal NaoConectar As Boolean = False) As stuRESPOSTA_OFFLINE Implements IEquipamentoOffline.RecebeRegistrosOffline

        Dim sRET As New stuRESPOSTA_OFFLINE,
            sDADOSOFFLINE As New stuDADOSOFFLINE,
            dataAcesso As Date,
            matricula, horaAcesso As String,
            arquivoBatidas As New ArquivoDeBatidas(minhaSESSAO), saida, eBioface As Boolean,
            quantPegou As Integer,
            possuiBioFace As Boolean

        ' VB does not treat these as initialised, so they are set before being passed ByRef.
        matricula = "" : horaAcesso = "" : quantPegou = 0

        sRET = Conectar(DadosEquip)
        If sRET.ErroComunicacao Then Return sRET

        ' The bioface mode is passed to ReceberRegistroEquipamento for reading each record.
        If VerificarBioface(possuiBioFace) = False Then
            sRET.ErroComunicacao = True
            sRET.MensagemErro = minhaSESSAO.TraduzPalavra("Falha ao receber status do equipamento")
            Desconectar()
            Return sRET
        End If

        Try

            ' sMEquip.Codigo here equals DadosEquip.Codigo because Conectar has just stored the
            ' record.
            objTrixZK.ReadAllGLogData(sMEquip.Codigo)

            ' ReceberRegistroEquipamento returns True while a record was read and fills the ByRef
            ' values, which are reused for each record.
            While ReceberRegistroEquipamento(possuiBioFace, matricula, dataAcesso, horaAcesso, saida, eBioface)
                ' The batch file gets each record as TiposRegistroAcesso.Registro, while the list
                ' below keeps Entrada or Saida from the saida flag.
                arquivoBatidas.InsereRegistro(matricula, dataAcesso, horaAcesso, saida, DadosEquip.ID, TiposRegistroAcesso.Registro, False, False, False, If(eBioface, TiposPerifericos.Biometria, TiposPerifericos.Teclado))

                sDADOSOFFLINE.Matricula = matricula
                sDADOSOFFLINE.Data = dataAcesso
                sDADOSOFFLINE.Hora = horaAcesso
                sDADOSOFFLINE.EquipamentoID = DadosEquip.ID
                sDADOSOFFLINE.EquipamentoCodigo = DadosEquip.Codigo
                sDADOSOFFLINE.Confirmado = True
                sDADOSOFFLINE.Funcao = 255
                sDADOSOFFLINE.TipoRegistro = If(saida, TiposRegistroAcesso.Saida, TiposRegistroAcesso.Entrada)
                sDADOSOFFLINE.TipoPeriferico = If(eBioface, TiposPerifericos.Biometria, TiposPerifericos.Teclado)
                ListaDadosOffline.Add(sDADOSOFFLINE)

                quantPegou += 1

            End While

            ' With no records the method returns success without clearing the device log.
            If quantPegou = 0 Then
                RaiseEvent Mensagem("Não há registros a receber")
                Desconectar()
                Return sRET
            Else
                RaiseEvent Mensagem(quantPegou.ToString & " " & minhaSESSAO.TraduzPalavra("registros").ToLower & " " & minhaSESSAO.TraduzPalavra("recebidos"))
            End If

            ' The log is cleared only after every record was read; if clearing fails the file is
            ' not saved, though ListaDadosOffline already holds the records.
            If objTrixZK.ClearGLog(DadosEquip.Codigo) = False Then
                sRET.ErroComunicacao = True
                sRET.MensagemErro = "Falha ao apagar registros"
                Desconectar()
                Return sRET
            End If

            arquivoBatidas.SalvarArquivo()

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            sRET.ErroComunicacao = True
            sRET.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " &
                minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try

        Desconectar()
        Return sRET

    End Function

    ''' <summary>
    ''' Returns the list itself, not a copy, so changes made by the caller show up here.
    ''' </summary>
    Function RetornaListaDadosOffline() As List(Of stuDADOSOFFLINE) Implements IEquipamentoOffline.RetornaListaDadosOffline
        Return Me.ListaDadosOffline
    End Function

    Sub ApagaListaDadosOffline() Implements IEquipamentoOffline.ApagaListaDadosOffline
        Me.ListaDadosOffline.Clear()
    End Sub

    ''' <summary>
    ''' For each row of the list, sorted by identifier and finger, looks up the stored template,
    ''' sends the person and then the template with up to three attempts, and finally refreshes the
    ''' device data once.
    ''' </summary>
    Function EnviaDigitais(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO, ByRef Lista As DataTableListaDigitais) As stuRESPOSTA_OFFLINE

        Dim sRET As New stuRESPOSTA_OFFLINE,
            cons As New Consultas(minhaSESSAO),
            i As Integer, dtDig As DataTable,
            template As String, tipoPessoa As TipoEstadoPessoa,
            ok As Boolean, split As String(), indiceTemplate, tipoTemplate, rep As Integer,
            codigoBiometria As String,
            possuiBioFace As Boolean

        template = ""

        sRET = Conectar(DadosEquip)
        If sRET.ErroComunicacao Then Return sRET

        If VerificarBioface(possuiBioFace) = False Then
            sRET.ErroComunicacao = True
            sRET.MensagemErro = minhaSESSAO.TraduzPalavra("Falha ao receber status do equipamento")
            Desconectar()
            Return sRET
        End If

        Try

            Dim dv As DataView = Lista.DefaultView
            ' Sorting groups each person's fingers together in finger order.
            dv.Sort = "n_identificador, dedo"

            For i = 0 To dv.Count - 1

                RaiseEvent Mensagem(minhaSESSAO.TraduzPalavra("Enviando") & " " & (i + 1).ToString & " " & minhaSESSAO.TraduzPalavra("de") & " " & dv.Count.ToString)

                ' Only the first matching row is used; single quotes in the code are doubled, and
                ' when no row comes back Rows(0) throws and the catch reports a generic error.
                dtDig = cons.RetornaTabela("select pd.template, p.nome, p.estado, pd.template_codigo from pessoas_digitais pd LEFT JOIN PESSOAS p ON pd.matricula_digital = p.n_identificador where pd.template_codigo = '" & dv.Item(i)("template_codigo").ToString.Replace("'", "''") & "'", 0, False)
                ' The stored bytes become a Windows-1252 string because the template is sent with
                ' a string call; RecebeListaDigitais turns received strings back into bytes with
                ' the same encoding.
                template = modPUBLICO.ENCODING_WINDOWS_1252.GetString(dtDig.Rows(0).Item("template"))

                ' A template with no matching person has a null estado and is sent as Ativo.
                If Not IsDBNull(dtDig.Rows(0).Item("estado")) Then
                    tipoPessoa = CByte(dtDig.Rows(0).Item("estado"))
                Else
                    tipoPessoa = TipoEstadoPessoa.Ativo
                End If

                ' The person is written before the template so the device has a user to attach it
                ' to.
                sRET = EnviaPessoasParaEquipamento(DadosEquip, dv.Item(i).Item("n_identificador"), dtDig.Rows(0).Item("nome").ToString, tipoPessoa, possuiBioFace)
                If sRET.ErroComunicacao Then
                    sRET.MensagemErro = minhaSESSAO.TraduzPalavra("Falha ao enviar pessoa para o equipamento.")
                    Desconectar()
                    Return sRET
                End If

                ' The code "TrixZK-57-1-1" gives user "57", template index 1 and type 1; a
                ' three-part code such as "TrixZK-57-1" gives type 0.
                split = dtDig.Rows(0).Item("template_codigo").ToString.Split("-")
                codigoBiometria = split(1)
                indiceTemplate = CInt(split(2))
                tipoTemplate = If(split.Length = 4, CInt(split(3)), 0)

                ' Up to three attempts: rep 0, 1 and 2; a failure with rep at 2 returns the error,
                ' and any success leaves the loop.
                rep = 0
                Do
                    If objTrixZK.SetUserTmpExStr(DadosEquip.Codigo, codigoBiometria, indiceTemplate, tipoTemplate, template) = False Then
                        If rep = 2 Then
                            sRET.ErroComunicacao = True
                            sRET.MensagemErro = minhaSESSAO.TraduzPalavra("Falha ao enviar digital")
                            Desconectar()
                            Return sRET
                        End If
                    Else
                        Exit Do
                    End If
                    rep += 1
                Loop While rep <= 2

                dtDig.Dispose()

            Next

            dv = Nothing

            ' Runs once after all templates, and a false result fails the whole call even though
            ' every template was accepted.
            ok = objTrixZK.RefreshData(DadosEquip.Codigo)
            If ok = False Then
                sRET.ErroComunicacao = True
                sRET.MensagemErro = minhaSESSAO.TraduzPalavra("Falha ao enviar digital")
                Desconectar()
                Return sRET
            End If

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            sRET.ErroComunicacao = True
            sRET.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " &
                minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try

        Desconectar()
        Return sRET

    End Function

    ''' <summary>
    ''' Saves into the database each template in the list, taking it from the cache that
    ''' RecebeListaDigitais filled on this instance; it opens no connection of its own and ends with
    ''' Desconectar.
    ''' </summary>
    Function RecebeDigitais(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO, ByRef Lista As DataTableListaDigitais) As stuRESPOSTA_OFFLINE

        Dim sRET As New stuRESPOSTA_OFFLINE, i As Integer,
            PessoasDigitais As New PessoasDigitais(minhaSESSAO),
            DadosDigitais As PessoasDigitais.stuDIGITAL,
            dadosRecebidos As stuRECEBEDIGITAIS, template As String

        Try
            For i = 0 To Lista.Rows.Count - 1

                RaiseEvent Mensagem(minhaSESSAO.TraduzPalavra("Recebendo") & " " & (i + 1).ToString & " " & minhaSESSAO.TraduzPalavra("de") & " " & Lista.Rows.Count.ToString)

                ' The finger letter becomes an index by its character code: "C" is 67, minus 65
                ' gives 2.
                dadosRecebidos = RetornaTemplatePessoa(CInt(Lista.Rows(i).Item("n_identificador")), Asc(Lista.DefaultView(i).Item("dedo").ToString) - 65)

                ' A Nothing template means the cache had no entry for this user and finger;
                ' templates saved on earlier rows stay saved.
                If IsNothing(dadosRecebidos.Template) Then
                    sRET.ErroComunicacao = True
                    sRET.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro ao receber a digital") & " '" & Lista.Rows(i).Item("template_codigo").ToString & "'. " & minhaSESSAO.TraduzPalavra("O recebimento foi cancelado")
                    Desconectar()
                    Return sRET
                End If

                ' Both the full code and the code without its last part are deleted,
                ' "TrixZK-57-1-1" and "TrixZK-57-1", so an entry stored under either form is
                ' replaced.
                template = Lista.Rows(i).Item("template_codigo").ToString
                PessoasDigitais.ExcluirDigital(template)
                template = template.Substring(0, template.LastIndexOf("-"))
                PessoasDigitais.ExcluirDigital(template)

                ' Reset per row so a PessoaID from the previous row is not kept when this row's
                ' pessoa_id is null.
                DadosDigitais = Nothing
                If Not IsDBNull(Lista.Rows(i).Item("pessoa_id")) Then DadosDigitais.PessoaID = Lista.Rows(i).Item("pessoa_id")
                DadosDigitais.MatriculaDigital = Lista.Rows(i).Item("n_identificador").ToString
                DadosDigitais.TemplateCodigo = Lista.Rows.Item(i).Item("template_codigo").ToString
                DadosDigitais.Master = Lista.Rows(i).Item("master")
                DadosDigitais.Panico = Lista.Rows(i).Item("panico")
                DadosDigitais.Dedo = Asc(Lista.DefaultView(i).Item("dedo").ToString) - 65
                DadosDigitais.Template = dadosRecebidos.Template
                DadosDigitais.TipoBiometria = Lista.Rows(i).Item("tipo_biometria")

                PessoasDigitais.IncluirDigital(DadosDigitais)

            Next

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            sRET.ErroComunicacao = True
            sRET.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " &
                minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try

        Desconectar()
        Return sRET

    End Function

    ''' <summary>
    ''' Deletes each given template from the device, resolving every code to a user and index
    ''' through RetornaDadosPessoa and stopping at the first delete the device refuses.
    ''' </summary>
    Function ApagarDigitais(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO, ByRef ArrayDigitais() As String) As stuRESPOSTA_OFFLINE

        Dim sRET As New stuRESPOSTA_OFFLINE,
           dadosPessoa As New stuRECEBEDIGITAIS,
           i As Integer,
           ok As Boolean, possuiBioFace As Boolean

        sRET = Conectar(DadosEquip)
        If sRET.ErroComunicacao Then Return sRET

        If VerificarBioface(possuiBioFace) = False Then
            sRET.ErroComunicacao = True
            sRET.MensagemErro = minhaSESSAO.TraduzPalavra("Falha ao receber status do equipamento")
            Desconectar()
            Return sRET
        End If

        Try

            For i = 0 To ArrayDigitais.Length - 1

                ' Taken from the cache when RecebeListaDigitais ran earlier, otherwise straight
                ' from the code's parts.
                dadosPessoa = RetornaDadosPessoa(ArrayDigitais(i))

                ' Bioface devices use the SSR_ call, which takes the user as text.
                If possuiBioFace Then
                    ok = objTrixZK.SSR_DelUserTmp(DadosEquip.Codigo, dadosPessoa.Matricula, dadosPessoa.IndiceTemplate)
                Else
                    ok = objTrixZK.DelUserTmp(DadosEquip.Codigo, dadosPessoa.Matricula, dadosPessoa.IndiceTemplate)
                End If

                If ok = False Then
                    sRET.ErroComunicacao = True
                    sRET.MensagemErro = minhaSESSAO.TraduzPalavra("Falha ao apagar digital")
                    Desconectar()
                    Return sRET
                End If

            Next

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            sRET.ErroComunicacao = True
            sRET.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " &
                minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try

        Desconectar()
        Return sRET

    End Function

    ''' <summary>
    ''' One ClearData call on the whole device with data kind 2; unlike the other template calls it
    ''' does not check the bioface mode.
    ''' </summary>
    Function ApagarTodasDigitais(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE

        Dim sRET As New stuRESPOSTA_OFFLINE

        sRET = Conectar(DadosEquip)
        If sRET.ErroComunicacao Then Return sRET

        Try

            If objTrixZK.ClearData(DadosEquip.Codigo, 2) = False Then
                sRET.ErroComunicacao = True
                sRET.MensagemErro = minhaSESSAO.TraduzPalavra("Falha ao apagar digital")
                Desconectar()
                Return sRET
            End If

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            sRET.ErroComunicacao = True
            sRET.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " &
                minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try

        Desconectar()
        Return sRET

    End Function

    ''' <summary>
    ''' Lists every template on the device: reads all users, then asks each user for template
    ''' indices 0 to 9, caching each one found and adding a row to Lista.
    ''' </summary>
    Function RecebeListaDigitais(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO, ByRef Lista As DataTableListaDigitais) As stuRESPOSTA_OFFLINE

        Dim sRET As New stuRESPOSTA_OFFLINE,
            dadosPessoas As stuRECEBEDIGITAIS,
            i, j As Integer

        i = 0

        sRET = Conectar(DadosEquip)
        If sRET.ErroComunicacao Then Return sRET

        'Pegando todas as pessoas cadastradas no equipamento
        sRET = PreencheListaPessoasCadastradas(DadosEquip)

        If sRET.ErroComunicacao Then
            Desconectar()
            Return sRET
        End If

        ' The cache is emptied so it holds only what this read finds.
        ListaDigitaisRecebidas.Clear()

        Try

            ' Called once before the per-user template reads below.
            objTrixZK.ReadAllTemplate(DadosEquip.Codigo)
            For j = 0 To ListaDadosPessoasRecebidas.Count - 1
                ' Ten indices per user, the same 0 to 9 range the finger letters A to J cover.
                For i = 0 To 9

                    Dim tamTemplate As Integer = 0, template As String = "", flags As Integer = 0

                    ' False here means no template at that index; the index is skipped without
                    ' error.
                    If objTrixZK.GetUserTmpExStr(DadosEquip.Codigo, ListaDadosPessoasRecebidas(j).Matricula, i, flags, template, tamTemplate) Then

                        dadosPessoas.Matricula = ListaDadosPessoasRecebidas(j).Matricula
                        dadosPessoas.IndiceTemplate = i
                        dadosPessoas.Template = modPUBLICO.ENCODING_WINDOWS_1252.GetBytes(template)
                        ListaDigitaisRecebidas.Add(dadosPessoas)
                        ' User "57", index 1 and flags 1 on a TrixZK device give finger "B" and
                        ' code "TrixZK-57-1-1"; rows added before an exception stay in Lista.
                        Lista.IncluirLinha(ListaDadosPessoasRecebidas(j).Matricula, Chr(65 + i), False, False, IdentificarTemplateCodigo(DadosEquip.Tipo) & "-" & ListaDadosPessoasRecebidas(j).Matricula & "-" & i.ToString & "-" & CStr(flags), ScannersDigitais.TiposBiometrias.ZK)

                    End If

                Next
            Next

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            sRET.ErroComunicacao = True
            sRET.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " &
                minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try

        Desconectar()
        Return sRET

    End Function

    ''' <summary>
    ''' Starts a background thread that loads the equipment by ID, connects and, while
    ''' _deveComunicar stays True, pings the device, reconnects after an outage and reports
    ''' connection changes.
    ''' </summary>
    Sub AdcicionarEquipamentoReceberEventosOnline(equipamentoId As Integer)

        Dim thr As New System.Threading.Thread(Sub()
                                                   Dim disparado As Boolean
                                                   Dim dadosEquip As New Equipamentos.stuEQUIPAMENTO
                                                   Dim Equip As New Equipamentos(minhaSESSAO)
                                                   Equip.LocalizarEquipamento(equipamentoId, dadosEquip)
                                                   ' The result is not checked; for equipment not
                                                   ' marked Online, Conectar does not set
                                                   ' _deveComunicar, so the loop runs only if it was
                                                   ' already True.
                                                   Conectar(dadosEquip)

                                                   While _deveComunicar

                                                       ' After the device comes back from a failed ping,
                                                       ' the thread reconnects and clears the flag once
                                                       ' the reconnect succeeds.
                                                       If EstaPingando() Then
                                                           If disparado Then
                                                               ' A failed Conectar calls Desconectar, which clears
                                                               ' _deveComunicar; setting it back to True keeps the
                                                               ' loop retrying.
                                                               If Conectar(dadosEquip).ErroComunicacao Then
                                                                   _deveComunicar = True
                                                               Else
                                                                   disparado = False
                                                               End If
                                                           End If
                                                       Else
                                                           ' Set on every failed ping, so the next successful
                                                           ' ping triggers a reconnect.
                                                           disparado = True
                                                       End If

                                                       Windows.Forms.Application.DoEvents()

                                                       ' Reports connected while pings succeed and no
                                                       ' reconnect is pending; DispararEventoTrocaConexao
                                                       ' raises the event only when this value changes.
                                                       DispararEventoTrocaConexao(Not disparado)

                                                       ' Short pause between rounds; with the device down,
                                                       ' each round also waits for three ping timeouts.
                                                       Threading.Thread.Sleep(50)
                                                   End While

                                               End Sub)

        thr.Start()

    End Sub

    ''' <summary>
    ''' A punch made while online, which the SDK reports once RegEvent has run: it is raised as
    ''' ReportarRegistroOff, filled as RecebeRegistrosOffline fills a record of the log.
    ''' </summary>
    Private Sub objTrixZK_OnAttTransactionEx(ByVal EnrollNumber As String, ByVal IsInValid As Integer, ByVal AttState As Integer, ByVal VerifyMethod As Integer,
                                             ByVal Year As Integer, ByVal Month As Integer, ByVal Day As Integer, ByVal Hour As Integer, ByVal Minute As Integer,
                                             ByVal Second As Integer, ByVal WorkCode As Integer) Handles objTrixZK.OnAttTransactionEx
        Dim sDADOSOFFLINE As New stuDADOSOFFLINE
        ' RetornarTipoRegistro maps AttState 1, 3 and 5 to Saida and 0, 2 and 4 to Entrada; any
        ' other value maps to Registro, which is not Saida and so is stored as Entrada.
        Dim saida As Boolean = RetornarTipoRegistro(AttState) = TiposRegistroAcesso.Saida
        ' Only Biometria counts; VerifyMethod 2 maps to Proximidade and is stored as Teclado.
        Dim eBioface As Boolean = RetornarTipoPeriferico(VerifyMethod) = TiposPerifericos.Biometria

        sDADOSOFFLINE.Matricula = EnrollNumber
        sDADOSOFFLINE.Data = New Date(Year, Month, Day)
        ' Hour 8, minute 5 and second 3 give "08:05:03".
        sDADOSOFFLINE.Hora = New TimeSpan(Hour, Minute, Second).ToString
        ' Taken from the record the last Conectar stored, which for the listening thread is the
        ' equipment it loaded.
        sDADOSOFFLINE.EquipamentoID = sMEquip.ID
        sDADOSOFFLINE.EquipamentoCodigo = sMEquip.Codigo
        sDADOSOFFLINE.Confirmado = True
        sDADOSOFFLINE.Funcao = 255
        sDADOSOFFLINE.TipoRegistro = If(saida, TiposRegistroAcesso.Saida, TiposRegistroAcesso.Entrada)
        sDADOSOFFLINE.TipoPeriferico = If(eBioface, TiposPerifericos.Biometria, TiposPerifericos.Teclado)

        RaiseEvent ReportarRegistroOff(sDADOSOFFLINE)
    End Sub

    ''' <summary>
    ''' Called on the way out of most operations and by Conectar after a failed connect, so it runs
    ''' even when no link was opened.
    ''' </summary>
    Sub Desconectar()

        ' Undoes the EnableDevice False that Conectar sends for equipment not marked Online.
        Me.objTrixZK.EnableDevice(sMEquip.Codigo, True)
        Me.objTrixZK.Disconnect()
        ' Clearing this ends the online listening loop at its next check.
        Me._deveComunicar = False

    End Sub

    ''' <summary>
    ''' Returns True as soon as one of up to three pings to sMEquip.IP answers, each waiting up to
    ''' 1000 ms, so a device that is down takes about three seconds to report False.
    ''' </summary>
    Private Function EstaPingando() As Boolean

        Try
            Dim start As Integer = 1
            Do
                If My.Computer.Network.Ping(sMEquip.IP, 1000) Then
                    Return True
                End If
                start += 1
            Loop While start <= 3

            Return False

        Catch ex As Exception
            ' A ping that throws, for example on an address that cannot be resolved, counts as no
            ' answer.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Raises MudouEstadoConexao only on a change: two calls in a row with True raise it once.
    ''' </summary>
    Private Sub DispararEventoTrocaConexao(conectado As Boolean)

        If _conectado = conectado Then
            Exit Sub
        End If

        _conectado = conectado

        RaiseEvent MudouEstadoConexao(sMEquip, conectado)

    End Sub

#Region "Funções Privadas"

    ''' <summary>
    ''' Checks the SDK version, stores the record and its parsed settings, sets the password, opens
    ''' the link by the record's communication type, then either registers for live events or
    ''' disables the device.
    ''' </summary>
    Private Function Conectar(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE

        Dim sRET As New stuRESPOSTA_OFFLINE, conectou As Boolean

        Dim versao As String = ""
        ' The version is read before any link is opened, and a mismatch returns before sMEquip is
        ' replaced.
        RetornaVersaoSDK(DadosEquip, versao)
        If versao <> VERSAO_SDK Then
            sRET.ErroComunicacao = True
            sRET.MensagemErro = "Não foi possível conectar com o equipamento, feche o sistema e execute o arquivo RegistraDll presente na pasta ZKTrix, que se encontra dentro do diretório do sistema"
            Return sRET
        End If

        ' Everything after this point reads sMEquip and sMConfig.
        sMEquip = DadosEquip
        sMConfig = RetornaConfig(sMEquip.Config)

        If sMConfig.ChaveComunicacao <> "" Then
            ' The key goes through CInt, so it must be numeric text.
            objTrixZK.SetCommPassword(CInt(sMConfig.ChaveComunicacao))
        End If

        ' A communication type that is neither TcpIP nor Serial leaves conectou False and is
        ' reported as a failed connection.
        If Me.sMEquip.TipoComunicacao = TipoComunicacao.TcpIP Then
            conectou = objTrixZK.Connect_Net(DadosEquip.IP, sMConfig.Porta)
        ElseIf Me.sMEquip.TipoComunicacao = TipoComunicacao.Serial Then
            conectou = objTrixZK.Connect_Com(DadosEquip.PortaCOM, DadosEquip.Codigo, DadosEquip.Velocidade)
        End If

        If conectou = False Then
            sRET.ErroComunicacao = True
            sRET.MensagemErro = "Falha ao conectar com o equipamento"
            ' Besides closing, this clears _deveComunicar, which the listening thread sets back to
            ' True.
            Desconectar()
        Else
            ' Online equipment gets event registration for the live-punch handler and turns on the
            ' listening flag; other equipment is disabled for the length of the transfer.
            If DadosEquip.Online Then
                objTrixZK.RegEvent(DadosEquip.Codigo, 32767)
                _deveComunicar = True
            Else
                objTrixZK.EnableDevice(DadosEquip.Codigo, False)
            End If
        End If

        Return sRET

    End Function

    ''' <summary>
    ''' Reads the counters, texts and capacities in a fixed order, adding one row per item; the
    ''' first failed read returns False and leaves the rows added so far.
    ''' </summary>
    Private Function PegaInformacoesDoEquipamento(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO, ByRef dtEquipInfo As DataTable) As Boolean

        Dim valor As Integer, msg As String = String.Empty

        Try
            If objTrixZK.GetDeviceStatus(DadosEquip.Codigo, TipoStatus.NumeroUsuarios, valor) = False Then
                Return False
            End If
            AdicionaLinhaDataTableStatus(minhaSESSAO.TraduzPalavra("No. de Usuários cadastrados"), valor.ToString, dtEquipInfo)

            If objTrixZK.GetDeviceStatus(DadosEquip.Codigo, TipoStatus.NumeroDigitais, valor) = False Then
                Return False
            End If
            AdicionaLinhaDataTableStatus(minhaSESSAO.TraduzPalavra("No. de Digitais cadastradas"), valor.ToString, dtEquipInfo)

            If objTrixZK.GetDeviceStatus(DadosEquip.Codigo, TipoStatus.NumeroFaces, valor) = False Then
                Return False
            End If
            ' Face counts outside 0 to 1,000,000 are shown as 0.
            If Not (valor <= 1000000 AndAlso valor >= 0) Then
                valor = 0
            End If
            AdicionaLinhaDataTableStatus(minhaSESSAO.TraduzPalavra("No. de Faces cadastradas"), valor.ToString, dtEquipInfo)

            If objTrixZK.GetDeviceStrInfo(DadosEquip.Codigo, TipoStatus.DataFabricacao, msg) = False Then
                Return False
            End If
            ' A date that FormatarDataHoraFabricacao cannot split throws and is caught below, so
            ' the method returns False.
            AdicionaLinhaDataTableStatus(minhaSESSAO.TraduzPalavra("Data de fabricação"), Me.FormatarDataHoraFabricacao(msg), dtEquipInfo)

            If objTrixZK.GetSerialNumber(DadosEquip.Codigo, msg) = False Then
                Return False
            End If
            AdicionaLinhaDataTableStatus(minhaSESSAO.TraduzPalavra("No. serial"), msg, dtEquipInfo)

            If objTrixZK.GetFirmwareVersion(DadosEquip.Codigo, msg) = False Then
                Return False
            End If
            AdicionaLinhaDataTableStatus(minhaSESSAO.TraduzPalavra("Versão do Firmware"), msg, dtEquipInfo)

            If objTrixZK.GetDeviceStatus(DadosEquip.Codigo, TipoStatus.CapacidadeUsuarios, valor) = False Then
                Return False
            End If
            AdicionaLinhaDataTableStatus(minhaSESSAO.TraduzPalavra("Capacidade de Usuários"), valor.ToString, dtEquipInfo)

            If objTrixZK.GetDeviceStatus(DadosEquip.Codigo, TipoStatus.CapacidadeRegistros, valor) = False Then
                Return False
            End If
            AdicionaLinhaDataTableStatus(minhaSESSAO.TraduzPalavra("Capacidade de Registros"), valor.ToString, dtEquipInfo)

            If objTrixZK.GetDeviceStatus(DadosEquip.Codigo, TipoStatus.CapacidadeDigitais, valor) = False Then
                Return False
            End If
            AdicionaLinhaDataTableStatus(minhaSESSAO.TraduzPalavra("Capacidade de Digitais"), valor.ToString, dtEquipInfo)

            If objTrixZK.GetDeviceStatus(DadosEquip.Codigo, TipoStatus.CapacidadeFaces, valor) = False Then
                Return False
            End If
            If Not (valor <= 1000000 AndAlso valor >= 0) Then
                valor = 0
            End If
            AdicionaLinhaDataTableStatus(minhaSESSAO.TraduzPalavra("Capacidade de Faces"), valor.ToString, dtEquipInfo)
        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Column names must match those RecebeStatusEquipamento adds.
    ''' </summary>
    Sub AdicionaLinhaDataTableStatus(ByVal descricaoStatus As String, ByVal ValorStatus As String, ByRef dt As DataTable)

        Dim dr As DataRow = dt.NewRow()
        dr("Informação") = descricaoStatus.ToString
        dr("Valor") = ValorStatus.ToString
        dt.Rows.Add(dr)

    End Sub

    ''' <summary>
    ''' Reorders a text of the form "Y-M-D T" into "D/M/Y T"; only the part after the first space is
    ''' kept as the time, and a text without a space or two dashes throws IndexOutOfRangeException.
    ''' </summary>
    Private Function FormatarDataHoraFabricacao(ByVal dataHora As String) As String

        Dim dt() As String = dataHora.Split(" ")
        Dim dia As String = dt(0).Split("-")(2)
        Dim mes As String = dt(0).Split("-")(1)
        Dim ano As String = dt(0).Split("-")(0)

        Dim str As New Text.StringBuilder
        str.Append(dia)
        str.Append("/")
        str.Append(mes)
        str.Append("/")
        str.Append(ano)
        str.Append(" ")
        str.Append(dt(1))

        Return str.ToString

    End Function

    ''' <summary>
    ''' Selects people with an identifier, optionally only those marked sem_digital and optionally
    ''' without blocked ones, and warns when any selected person is marked sem_digital.
    ''' </summary>
    Private Function RetornaDtPessoas(ByVal SomenteSemDigital As Boolean, ByVal IgnorarBloqueados As Boolean) As DataTable

        Dim sSQL As New Text.StringBuilder, cons As New Consultas(minhaSESSAO)
        sSQL.Append("SELECT n_identificador, nome, sem_digital, estado, ")
        sSQL.Append("master, id FROM pessoas ")
        sSQL.Append("WHERE n_identificador is not null")

        If SomenteSemDigital Then
            sSQL.Append(" AND sem_digital = ")
            sSQL.Append(cons.BooleanSQL(True))
        End If

        If IgnorarBloqueados Then
            sSQL.Append(" AND estado <> ")
            sSQL.Append(Global.Galnelia.Comum.TipoEstadoPessoa.Bloqueado)
        End If

        RetornaDtPessoas = cons.RetornaTabela(sSQL.ToString, 0, False)

        ' The view filter only detects sem_digital people for the warning; those people are still
        ' sent.
        RetornaDtPessoas.DefaultView.RowFilter = "sem_digital = " & cons.BooleanSQL(True)
        If RetornaDtPessoas.DefaultView.Count > 0 Then
            RaiseEvent Mensagem(minhaSESSAO.TraduzPalavra("ATENÇÃO: Este equipamento não suporta função ‘Não verificar biometria’"))
        End If

        ' Cleared so callers see every row through DefaultView.
        RetornaDtPessoas.DefaultView.RowFilter = ""

    End Function

    ''' <summary>
    ''' Writes one user to the device; Ativo and Livre people are sent enabled, every other state
    ''' disabled, always with an empty password and privilege 0.
    ''' </summary>
    Private Function EnviaPessoasParaEquipamento(ByVal DadosEquip As Equipamentos.stuEQUIPAMENTO, ByVal N_Identificador As Integer, ByVal Nome As String, ByVal estado As Galnelia.Comum.TipoEstadoPessoa, ByVal ehBioFace As Boolean) As stuRESPOSTA_OFFLINE

        Dim sRET As New stuRESPOSTA_OFFLINE, Liberado As Boolean

        If estado = TipoEstadoPessoa.Ativo Or estado = TipoEstadoPessoa.Livre Then
            Liberado = True
        Else
            Liberado = False
        End If

        Try

            ' The card number is set on the SDK object before the user record is written.
            If objTrixZK.SetStrCardNumber(N_Identificador.ToString) = False Then
                sRET.ErroComunicacao = True
                sRET.MensagemErro = minhaSESSAO.TraduzPalavra("Falha ao número do cartão")
                Return sRET
            End If

            Dim ok As Boolean
            ' Bioface devices take the identifier as text through SSR_SetUserInfo; others take the
            ' Integer.
            If ehBioFace Then
                ok = objTrixZK.SSR_SetUserInfo(DadosEquip.Codigo, N_Identificador.ToString, Nome, "", 0, Liberado)
            Else
                ok = objTrixZK.SetUserInfo(DadosEquip.Codigo, N_Identificador, Nome, "", 0, Liberado)
            End If

            If ok = False Then
                sRET.ErroComunicacao = True
                sRET.MensagemErro = minhaSESSAO.TraduzPalavra("Falha ao enviar funcionário")
                Return sRET
            End If

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            sRET.ErroComunicacao = True
            sRET.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " &
                minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try

        Return sRET

    End Function

    ''' <summary>
    ''' Sends each special number as an enabled user named after its own number, skipping numbers
    ''' already used by a person in dtPES.
    ''' </summary>
    Private Function EnviaNumerosEspeciais(ByVal DadosEquip As Equipamentos.stuEQUIPAMENTO, ByVal dtPES As DataTable, ByVal ehBioFace As Boolean) As stuRESPOSTA_OFFLINE

        Dim sRET As New stuRESPOSTA_OFFLINE
        Dim cons As New Consultas(minhaSESSAO)

        Using dtNE As DataTable = cons.RetornaTabela("select numero from numeros_especiais")

            RaiseEvent Mensagem(minhaSESSAO.TraduzPalavra("Enviando") & " " & dtNE.Rows.Count.ToString & " " & minhaSESSAO.TraduzPalavra("números especiais").ToLower & "...")
            ' Same nine-character limit as person identifiers, since each number also goes through
            ' CInt.
            dtNE.DefaultView.RowFilter = "LEN(numero) > 9"
            If dtNE.DefaultView.Count > 0 Then
                sRET.ErroComunicacao = True
                sRET.MensagemErro = minhaSESSAO.TraduzPalavra("O campo N° Especial deve possuir no máximo 9 dígitos")
                Desconectar()
                Return sRET
            Else
                dtNE.DefaultView.RowFilter = ""
            End If

            For Each DR As DataRow In dtNE.Rows

                ' Skips a number when a person in dtPES has the same identifier, so the person's
                ' record is not overwritten by a special number.
                dtPES.DefaultView.RowFilter = "n_identificador = '" & DR.Item("numero").ToString & "'" ' Tratando inconsistencia onde pode haver PES e NE com mesmo numero

                If dtPES.DefaultView.Count = 0 Then
                    sRET = EnviaPessoasParaEquipamento(DadosEquip, CInt(DR.Item("numero")), DR.Item("numero").ToString, TipoEstadoPessoa.Ativo, ehBioFace)
                    If sRET.ErroComunicacao Then
                        Return sRET
                    End If
                End If

            Next

        End Using

        Return sRET

    End Function

    ''' <summary>
    ''' Rebuilds ListaDadosPessoasRecebidas from the device's user list, reading text IDs on bioface
    ''' devices and Integer IDs otherwise.
    ''' </summary>
    Private Function PreencheListaPessoasCadastradas(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE

        Dim sRET As New stuRESPOSTA_OFFLINE, dadosPessoaEquip As stuDADOSPESSOASCADASTRADAS,
            matricula As String = "", nMatricula As Integer = 0, nome As String = "",
            senha As String = "", privilegio As Integer = 0, ok As Boolean, ehBioFace As Boolean

        Try

            If VerificarBioface(ehBioFace) = False Then
                sRET.ErroComunicacao = True
                sRET.MensagemErro = minhaSESSAO.TraduzPalavra("Falha ao receber status do equipamento")
                Desconectar()
                Return sRET
            End If

            ListaDadosPessoasRecebidas.Clear()

            objTrixZK.ReadAllUserID(DadosEquip.Codigo)

            ' The loop ends when the read call returns False; Integer IDs are turned into text so
            ' both modes fill Matricula the same way.
            While If(ehBioFace, objTrixZK.SSR_GetAllUserInfo(DadosEquip.Codigo, matricula, nome, senha, privilegio, ok),
                         objTrixZK.GetAllUserInfo(DadosEquip.Codigo, nMatricula, nome, senha, privilegio, ok))

                dadosPessoaEquip.Matricula = If(ehBioFace, matricula, nMatricula.ToString)
                dadosPessoaEquip.Nome = nome.ToString
                ListaDadosPessoasRecebidas.Add(dadosPessoaEquip)

            End While

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            sRET.ErroComunicacao = True
            sRET.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " &
                minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try

        Return sRET

    End Function

    ''' <summary>
    ''' Linear search of the cache for a matching user and index; without a match the returned value
    ''' has a Nothing Template, which RecebeDigitais treats as failure.
    ''' </summary>
    Private Function RetornaTemplatePessoa(ByVal n_Identificador As Integer, ByVal dedo As Integer) As stuRECEBEDIGITAIS

        Dim i As Integer

        For i = 0 To ListaDigitaisRecebidas.Count - 1
            ' Each cached Matricula goes through CInt, so the comparison is numeric: "057" matches
            ' 57.
            If n_Identificador = CInt(ListaDigitaisRecebidas(i).Matricula) And dedo = ListaDigitaisRecebidas(i).IndiceTemplate Then
                Return ListaDigitaisRecebidas(i)
            End If
        Next
        Return Nothing

    End Function

    Private Function RetornaDadosPessoa(ByVal templateCodigo As String) As stuRECEBEDIGITAIS

        Dim d As stuRECEBEDIGITAIS, teste As String(),
            cons As New Consultas(minhaSESSAO),
            sSQL As New Text.StringBuilder,
            i As Integer

        ' "TrixZK-57-1-1" splits into "TrixZK", "57", "1" and "1"; only the second and third parts
        ' are used.
        teste = templateCodigo.Split("-")

        ' With no received templates, or no match among them, the matrícula and index come
        ' straight from the code's second and third parts.
        If ListaDigitaisRecebidas.Count > 0 Then
            For i = 0 To ListaDigitaisRecebidas.Count - 1
                If CInt(teste(1)) = CInt(ListaDigitaisRecebidas(i).Matricula) And CInt(teste(2)) = ListaDigitaisRecebidas(i).IndiceTemplate Then
                    Return ListaDigitaisRecebidas(i)
                End If
            Next
        End If

        d = Nothing
        d.Matricula = CStr(teste(1))
        d.IndiceTemplate = CInt(teste(2))
        Return d

    End Function

    ''' <summary>
    ''' Reports bioface mode through ehBioFace from the face capacity of sMEquip; returns False only
    ''' when the status read fails.
    ''' </summary>
    Private Function VerificarBioface(ByRef ehBioFace As Boolean) As Boolean

        Dim valor As Integer

        If objTrixZK.GetDeviceStatus(sMEquip.Codigo, TipoStatus.CapacidadeFaces, valor) = False Then
            Return False
        End If

        ' Capacities over 1,000,000 count as 0.
        If valor > 1000000 Then
            valor = 0
        End If

        ' Zero or a negative capacity means not bioface; 1500 means bioface.
        ehBioFace = valor > 0

        Return True

    End Function

    ''' <summary>
    ''' Prefix for template codes: ControlID equipment gets "ControlID", any other type "TrixZK".
    ''' </summary>
    Private Function IdentificarTemplateCodigo(tipoEquip As Byte) As String
        Select Case tipoEquip
            Case Equipamentos.TipoEquipamento.ControlID
                Return "ControlID"
            Case Else
                Return "TrixZK"
        End Select
    End Function

    ''' <summary>
    ''' AttState 0, 2 and 4 count as entries and 1, 3 and 5 as exits; anything else becomes
    ''' Registro.
    ''' </summary>
    Private Function RetornarTipoRegistro(ByVal tipoRegistro As Integer) As TiposRegistroAcesso
        Select Case tipoRegistro
            Case 0, 2, 4
                Return TiposRegistroAcesso.Entrada
            Case 1, 3, 5
                Return TiposRegistroAcesso.Saida
            Case Else
                Return TiposRegistroAcesso.Registro
        End Select
    End Function

    ''' <summary>
    ''' VerifyMethod 0 is keypad, 1 biometrics, 2 proximity, anything else Outros.
    ''' </summary>
    Private Function RetornarTipoPeriferico(ByVal tipoPeriferico As Integer) As TiposPerifericos
        Select Case tipoPeriferico
            Case 0
                Return TiposPerifericos.Teclado
            Case 1
                Return TiposPerifericos.Biometria
            Case 2
                Return TiposPerifericos.Proximidade
            Case Else
                Return TiposPerifericos.Outros
        End Select
    End Function

#End Region

#End Region

#Region "Eventos"

    ''' <summary>
    ''' Progress and warning text raised during sends and receives for the caller to show.
    ''' </summary>
    Public Event Mensagem As IEquipamentoOffline.MensagemEventHandler Implements IEquipamentoOffline.Mensagem
    ''' <summary>
    ''' Raised by objTrixZK_OnAttTransactionEx for each live punch.
    ''' </summary>
    Public Event ReportarRegistroOff(ByVal dadosAcesso As stuDADOSOFFLINE)

    ''' <summary>
    ''' Raised by DispararEventoTrocaConexao when the listening thread's view of the link changes.
    ''' </summary>
    Public Event MudouEstadoConexao(dadosEquip As Equipamentos.stuEQUIPAMENTO, conectado As Boolean)

#End Region

End Class
