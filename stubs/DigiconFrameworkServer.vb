' STAND-IN for the vendor's server library DigiconFrameworkServer (dfs-10.4.1.0.dll), the server
' that commands the access controllers over the network, which can't be had here. It holds only the
' members DigiconMcaNet uses, and it is a plain in-process controller network: a test puts
' controllers in DigiconServer.Controladores; Start connects them (each announces itself and pushes
' its stored access events, kept until acknowledged), Execute hands each command to its controller,
' which keeps what it was sent (configuration, clock, lists, templates, emergency, firmware, online
' answers) and answers with the command's reply type. Messages reach the host through
' MessageManager.MessageReceivedChanged on one delivery thread, in order, a little later, as over
' the network.

Namespace Global.DigiconFrameworkServer

    Public Class DigiconServer

        ''' <summary>
        ''' The controllers on the network, by DeviceID.
        ''' </summary>
        Public Shared ReadOnly Controladores As New Concurrent.ConcurrentDictionary(Of Integer, Controlador)

        Private _rodando As Boolean

        ''' <summary>
        ''' 0 when listening; -1 for an address that is not an IP.
        ''' </summary>
        Public Function Start(ip As String, porta As Integer, conexoes As Integer) As Integer
            Dim endereco As Net.IPAddress = Nothing
            If Not Net.IPAddress.TryParse(ip, endereco) Then Return -1
            _rodando = True
            For Each controlador In Controladores.Values
                If controlador.Ligado Then controlador.Conectou()
            Next
            Return 0
        End Function

        Public Sub [Stop]()
            _rodando = False
        End Sub

        Public Function Execute(msg As Objects.MessageObjects.Message) As Objects.MessageObjects.ExecuteResult
            Dim controlador As Controlador = Nothing
            If Not _rodando OrElse Not Controladores.TryGetValue(msg.DeviceID, controlador) OrElse Not controlador.Ligado Then
                Return Objects.MessageObjects.ExecuteResult.Fail
            End If
            controlador.Receber(msg)
            Return Objects.MessageObjects.ExecuteResult.Success
        End Function

    End Class

    ''' <summary>
    ''' One controller of the stand-in network: what it was sent, and what a test makes it do.
    ''' </summary>
    Public Class Controlador
        Public ReadOnly DeviceID As Integer
        Public Ligado As Boolean = True
        ''' <summary>
        ''' False: the controller takes commands but sends no reply.
        ''' </summary>
        Public Responde As Boolean = True
        Public FirmwareVersion As Byte() = {0, 0, 0, 0}
        Public EntradasDigitais As Byte() = {0, 0, 0, 0}
        Public Configuracao As Objects.CommandObjects.ConfigFirmware
        Public UltimaConfiguracao As Date
        Public Relogio As Date
        Public Emergencia As Boolean
        Public Bloqueado As Boolean
        Public Firmware As Byte()
        Public UltimoFirmware As Date
        Public ReadOnly Listas As New Dictionary(Of Integer, Objects.MessageObjects.DFSListObject.DFSList)
        Public ReadOnly Biometrias As New Dictionary(Of String, Byte())
        Public ReadOnly Pessoas As New Dictionary(Of String, Byte())
        Public ReadOnly RespostasOnline As New List(Of Objects.MessageObjects.ResponseObjects.Response)
        Private ReadOnly _guardados As New List(Of Objects.MessageObjects.EventObjects.EventMessage)
        Private ReadOnly _historico As New List(Of Objects.MessageObjects.EventObjects.EventMessage)
        Private _sequencia As Integer

        Public Sub New(id As Integer)
            DeviceID = id
        End Sub

        ''' <summary>
        ''' An access the controller recorded on its own: kept until acknowledged, and in the backup.
        ''' </summary>
        Public Sub GuardarEvento(evento As Objects.MessageObjects.EventObjects.EventMessage)
            SyncLock _guardados
                _sequencia += 1
                evento.DeviceID = DeviceID
                evento.SeqCmd = _sequencia
                _guardados.Add(evento)
                _historico.Add(evento)
            End SyncLock
        End Sub

        Public ReadOnly Property EventosGuardados As Integer
            Get
                SyncLock _guardados
                    Return _guardados.Count
                End SyncLock
            End Get
        End Property

        Public Sub ApresentarCartao(cartao As Long, leitora As Integer)
            Control.MessageManager.Publicar(New Objects.MessageObjects.RequestObjects.AccessRequestCard With {
                .DeviceID = DeviceID, .ReaderId = leitora, .CardId = BitConverter.GetBytes(cartao).Take(5).Reverse().ToArray()})
        End Sub

        ''' <summary>
        ''' The arm turned after an access: a live event of type 1, direction 1 for entry.
        ''' </summary>
        Public Sub GirarBraco(leitora As Integer, entrada As Boolean)
            Control.MessageManager.Publicar(New Objects.MessageObjects.EventObjects.EventMessage With {
                .DeviceID = DeviceID, .EventType = 1, .EventID = Objects.MessageObjects.EventObjects.EventMessageType.AccessGranted, .ReaderID = leitora, .AcessDirection = If(entrada, 1, 2), .Timestamp = Date.UtcNow, .IdentificationData = New Byte(4) {}})
        End Sub

        Public Sub Desligar()
            Ligado = False
            Control.MessageManager.Publicar(New Objects.MessageObjects.EventObjects.EventConnChangeStatus With {.DeviceID = DeviceID, .CommStatus = 0})
        End Sub

        Friend Sub Conectou()
            Control.MessageManager.Publicar(New Objects.MessageObjects.EventObjects.EventConnChangeStatus With {.DeviceID = DeviceID, .CommStatus = 1})
            SyncLock _guardados
                For i = 0 To _guardados.Count - 1
                    Control.MessageManager.Publicar(_guardados(i), If(i = 0, 300, 20))
                Next
            End SyncLock
        End Sub

        Friend Sub Receber(msg As Objects.MessageObjects.Message)
            Dim resposta As Objects.MessageObjects.Message = Nothing
            Select Case True
                Case TypeOf msg Is Objects.MessageObjects.Ack
                    SyncLock _guardados
                        _guardados.RemoveAll(Function(e) e.SeqCmd = msg.SeqCmd)
                    End SyncLock
                Case TypeOf msg Is Objects.CommandObjects.ConfigFirmware
                    Configuracao = msg
                    UltimaConfiguracao = Date.UtcNow
                    resposta = New Objects.MessageObjects.AsyncObjects.ConfigFirmwareResp
                Case TypeOf msg Is Objects.CommandObjects.UpdateDateTime
                    Dim resp As New Objects.MessageObjects.AsyncObjects.UpdateDateTimeResp
                    If Not Date.TryParse(CType(msg, Objects.CommandObjects.UpdateDateTime).Time, Relogio) Then resp.Result = 1
                    resposta = resp
                Case TypeOf msg Is Objects.CommandObjects.LoadList
                    resposta = CarregarLista(msg)
                Case TypeOf msg Is Objects.CommandObjects.DeleteList
                    Listas.Remove(CType(msg, Objects.CommandObjects.DeleteList).ListType)
                    resposta = New Objects.MessageObjects.AsyncObjects.DeletListResp
                Case TypeOf msg Is Objects.CommandObjects.ListStatus
                    Dim lista As Objects.MessageObjects.DFSListObject.DFSList = Nothing
                    Listas.TryGetValue(CType(msg, Objects.CommandObjects.ListStatus).ListType, lista)
                    resposta = New Objects.MessageObjects.AsyncObjects.ListStatusResp With {.Count = If(lista Is Nothing, 0, lista.Quantidade)}
                Case TypeOf msg Is Objects.CommandObjects.DeviceStatus
                    resposta = Status()
                Case TypeOf msg Is Objects.CommandObjects.DigitalInStatus
                    resposta = New Objects.MessageObjects.AsyncObjects.DigitalInStatusResp With {.InStatus = EntradasDigitais.ToArray()}
                Case TypeOf msg Is Objects.CommandObjects.DigitalOutStatus
                    Dim saidas = If(Configuracao Is Nothing, New Byte(12) {}, Configuracao.StandardDigitalOut.Split(";"c).Select(Function(s) CByte(s)).ToArray())
                    resposta = New Objects.MessageObjects.AsyncObjects.DigitalOutStatusResp With {.OutStatus = saidas}
                Case TypeOf msg Is Objects.CommandObjects.EnableEmergency
                    Emergencia = True
                    resposta = New Objects.MessageObjects.AsyncObjects.EnableEmergencyResp
                Case TypeOf msg Is Objects.CommandObjects.DisableEmergency
                    Emergencia = False
                    resposta = New Objects.MessageObjects.AsyncObjects.DisableEmergencyResp
                Case TypeOf msg Is Objects.CommandObjects.BlockDevice
                    Bloqueado = True
                    resposta = New Objects.MessageObjects.AsyncObjects.BlockDeviceResp
                Case TypeOf msg Is Objects.CommandObjects.UnblockDevice
                    Bloqueado = False
                    resposta = New Objects.MessageObjects.AsyncObjects.UnblockDeviceResp
                Case TypeOf msg Is Objects.CommandObjects.UpdateFirmware
                    Firmware = CType(msg, Objects.CommandObjects.UpdateFirmware).Firmware
                    UltimoFirmware = Date.UtcNow
                    resposta = New Objects.MessageObjects.AsyncObjects.UpdateFirmwareResp
                Case TypeOf msg Is Objects.CommandObjects.IsAlive
                    resposta = New Objects.MessageObjects.AsyncObjects.IsAliveResp
                Case TypeOf msg Is Objects.CommandObjects.CheckBio
                    resposta = New Objects.MessageObjects.AsyncObjects.CheckBioResp With {.PersonIds = Biometrias.Keys.ToArray()}
                Case TypeOf msg Is Objects.CommandObjects.BackupAccess
                    Backup(msg)
                Case TypeOf msg Is Objects.MessageObjects.ResponseObjects.ResponseDataCard
                    Dim dados As Objects.MessageObjects.ResponseObjects.ResponseDataCard = msg
                    Pessoas(Text.Encoding.ASCII.GetString(dados.PersonId)) = dados.Card(0).CardID
                    resposta = New Objects.MessageObjects.AsyncObjects.UpdateBioResp
                Case TypeOf msg Is Objects.MessageObjects.ResponseObjects.Response
                    SyncLock RespostasOnline
                        RespostasOnline.Add(msg)
                    End SyncLock
            End Select
            If resposta IsNot Nothing AndAlso Responde Then
                resposta.DeviceID = DeviceID
                Control.MessageManager.Publicar(resposta)
            End If
        End Sub

        Private Function CarregarLista(comando As Objects.CommandObjects.LoadList) As Objects.MessageObjects.Message
            If TypeOf comando.List Is Objects.CommandObjects.TemplateList Then
                For Each pessoa In CType(comando.List, Objects.CommandObjects.TemplateList).Person
                    Dim codigo = Text.Encoding.ASCII.GetString(pessoa.PersonId)
                    If comando.OperationType = 2 Then Biometrias.Remove(codigo) Else Biometrias(codigo) = pessoa.Template
                Next
            Else
                Listas(comando.Type) = comando.List
            End If
            Return New Objects.MessageObjects.AsyncObjects.LoadListResp With {.Type = comando.Type}
        End Function

        ''' <summary>
        ''' Every recorded access whose local time falls in the period, one reply each.
        ''' </summary>
        Private Sub Backup(comando As Objects.CommandObjects.BackupAccess)
            Dim inicio = CDate(comando.EventInitDateTime)
            Dim fim = CDate(comando.EventEndDateTime)
            SyncLock _guardados
                For Each e In _historico
                    Dim local = e.Timestamp.AddMinutes(e.GMT1).AddHours(e.SummerTime)
                    If local < inicio OrElse local > fim Then Continue For
                    Control.MessageManager.Publicar(New Objects.MessageObjects.AsyncObjects.AccessBackupResp With {
                        .DeviceID = DeviceID, .EventID = e.EventID, .EventType = e.EventType, .ReaderID = e.ReaderID, .AcessDirection = e.AcessDirection,
                        .IdentificationData = e.IdentificationData, .Timestamp = e.Timestamp, .GMT1 = e.GMT1, .SummerTime = e.SummerTime})
                Next
            End SyncLock
        End Sub

        ''' <summary>
        ''' Summer time as days since 1/1/1970 (1461, 1/1/1974, for none); last configuration in UTC.
        ''' </summary>
        Private Function Status() As Objects.MessageObjects.AsyncObjects.DeviceStatusResp
            Dim resp As New Objects.MessageObjects.AsyncObjects.DeviceStatusResp With {
                .FirmwareVersion = FirmwareVersion, .LastFirmwareUpdate = UltimoFirmware, .LastConfUpdate = UltimaConfiguracao,
                .Emergency = If(Emergencia, 1, 0), .DeviceIP = New Byte(3) {}, .InitSummerTime = 1461, .EndSummerTime = 1461, .ReaderBlock = New Byte(21) {}}
            If Configuracao IsNot Nothing Then
                resp.DeviceIP = Net.IPAddress.Parse(Configuracao.NewDeviceIP).GetAddressBytes()
                resp.Gmt = Configuracao.Utc
                resp.InitSummerTime = (Date.ParseExact(Configuracao.InitSummerTime, "dd/MM/yyyy", Nothing) - #1/1/1970#).Days
                resp.EndSummerTime = (Date.ParseExact(Configuracao.EndSummerTime, "dd/MM/yyyy", Nothing) - #1/1/1970#).Days
                resp.ReaderBlock = Configuracao.Readers.Select(Function(l) CByte(l.Active)).ToArray()
            End If
            Return resp
        End Function
    End Class

End Namespace

Namespace Global.DigiconFrameworkServer.Control

    Public Class MessageReceivedArgs
        Inherits EventArgs
        Public Msg As Objects.MessageObjects.Message
    End Class

    Public Class MessageManager

        Public Shared Event MessageReceivedChanged As EventHandler(Of MessageReceivedArgs)

        Private Shared ReadOnly _fila As New Concurrent.BlockingCollection(Of Tuple(Of Objects.MessageObjects.Message, Integer))

        Shared Sub New()
            Dim entrega As New Threading.Thread(AddressOf Entregar) With {.IsBackground = True}
            entrega.Start()
        End Sub

        ''' <summary>
        ''' Queues a message for the host; it is delivered atraso ms after the one before it.
        ''' </summary>
        Friend Shared Sub Publicar(msg As Objects.MessageObjects.Message, Optional atraso As Integer = 50)
            _fila.Add(Tuple.Create(msg, atraso))
        End Sub

        Private Shared Sub Entregar()
            For Each item In _fila.GetConsumingEnumerable()
                Threading.Thread.Sleep(item.Item2)
                Try
                    RaiseEvent MessageReceivedChanged(Nothing, New MessageReceivedArgs With {.Msg = item.Item1})
                Catch
                End Try
            Next
        End Sub

    End Class

End Namespace

Namespace Global.DigiconFrameworkServer.Objects.App

    Public Enum ApplicationRunStatus
        Run
    End Enum

End Namespace

Namespace Global.DigiconFrameworkServer.Objects.MessageObjects

    Public Enum MessageType
        OTHER
        ACCESS_BACKUP_RESP
        ACCESS_REQUEST_CARD
        ACCESS_REQUEST_PERSON
        ACCESS_TRIGGER
        AUTO_PROCESS_RESP
        BLOCK_DEVICE_RESP
        CHECKBIO_RESP
        CONFIGFIRMWARE_RESP
        CONNCHANGESTATUS
        DELETE_LIST_RESP
        DATA_LOG_REQUEST
    End Enum

    Public Enum ExecuteResult
        Success
        Fail
    End Enum

    Public Class Message
        Public DeviceID As Integer
        Public SeqCmd As Integer
        Public MessageType As MessageType
    End Class

    ''' <summary>
    ''' Acknowledges the message with this SeqCmd; a controller then drops that stored event.
    ''' </summary>
    Public Class Ack
        Inherits Message
    End Class

End Namespace

Namespace Global.DigiconFrameworkServer.Objects.MessageObjects.EventObjects

    Public Enum EventMessageType
        AccessGranted = 10
        BreakInDoor = 30
        CrdWrtChg
        OverSpdCrd
        SysUnlkCrd
        FiftlContactCrd
        FiftlContactSup
        ManUnlkCrd
        SpvisedCrdAuth
        LessenManReq
        AccessDeniedCrdFwr
        AccessDeniedCrdOufW
        AccessDeniedInvalidSc
        AccessDeniedNoAuth
        AccessDeniedNotScdCrd
        AccessDeniedSchNAcc
        AccessDeniedSpvisedCr
        AccessDeniedSysLkdCrd
        AlineSensBlock
        AntiPassBack
        BiometricAlm
        CardNotReleased
        ForceAlarm
        Intrusion
        ManDisabledCrd
        SecCrdAuthFail
        SecCrdDifRdr
        SecCrdPswChgFail
        SuperTimeOut
        TamperAlarmStart
        TamperAlarmEnd
        FalseFinger
        VehicleNotReleased
    End Enum

    ''' <summary>
    ''' An access or turn (EventType 1). Timestamp is UTC; GMT1 minutes and SummerTime hours make it
    ''' local. IdentificationData is the card in 5 bytes, most significant first.
    ''' </summary>
    Public Class EventMessage
        Inherits Message
        Public EventID As Integer
        Public EventType As Integer
        Public ReaderID As Integer
        Public AcessDirection As Integer
        Public IdentificationData As Byte()
        Public Timestamp As Date
        Public GMT1 As Integer
        Public SummerTime As Integer
    End Class

    ''' <summary>
    ''' CommStatus 1 connected, 0 disconnected.
    ''' </summary>
    Public Class EventConnChangeStatus
        Inherits Message
        Public CommStatus As Integer
        Public Sub New()
            MessageType = MessageType.CONNCHANGESTATUS
        End Sub
    End Class

End Namespace

Namespace Global.DigiconFrameworkServer.Objects.MessageObjects.RequestObjects

    Public Class AccessRequestCard
        Inherits Message
        Public CardId As Byte()
        Public ReaderId As Integer
        Public Sub New()
            MessageType = MessageType.ACCESS_REQUEST_CARD
        End Sub
    End Class

    Public Class AccessRequestPerson
        Inherits Message
        Public PersonId As Byte()
        Public ReaderId As Integer
        Public Sub New()
            MessageType = MessageType.ACCESS_REQUEST_PERSON
        End Sub
    End Class

End Namespace

Namespace Global.DigiconFrameworkServer.Objects.MessageObjects.AsyncObjects

    ''' <summary>
    ''' A controller's reply; Result 0 is success.
    ''' </summary>
    Public Class Resp
        Inherits Message
        Public Result As Integer
    End Class

    ''' <summary>
    ''' One access of a requested backup.
    ''' </summary>
    Public Class AccessBackupResp
        Inherits EventObjects.EventMessage
        Public Sub New()
            MessageType = MessageType.ACCESS_BACKUP_RESP
        End Sub
    End Class

    Public Class ConfigFirmwareResp
        Inherits Resp
        Public Sub New()
            MessageType = MessageType.CONFIGFIRMWARE_RESP
        End Sub
    End Class

    Public Class DeletListResp
        Inherits Resp
        Public Sub New()
            MessageType = MessageType.DELETE_LIST_RESP
        End Sub
    End Class

    Public Class BlockDeviceResp
        Inherits Resp
        Public Sub New()
            MessageType = MessageType.BLOCK_DEVICE_RESP
        End Sub
    End Class

    ''' <summary>
    ''' The person ids whose templates the controller holds.
    ''' </summary>
    Public Class CheckBioResp
        Inherits Resp
        Public PersonIds As String()
        Public Sub New()
            MessageType = MessageType.CHECKBIO_RESP
        End Sub
    End Class

    Public Class AutoProcessResp
        Inherits Resp
        Public Sub New()
            MessageType = MessageType.AUTO_PROCESS_RESP
        End Sub
    End Class

    Public Class LoadListResp
        Inherits Resp
        Public Type As Integer
    End Class

    Public Class ListStatusResp
        Inherits Resp
        Public Count As Integer
    End Class

    Public Class DigitalInStatusResp
        Inherits Resp
        Public InStatus As Byte()
    End Class

    Public Class DigitalOutStatusResp
        Inherits Resp
        Public OutStatus As Byte()
    End Class

    Public Class DeviceStatusResp
        Inherits Resp
        Public FirmwareVersion As Byte()
        Public LastFirmwareUpdate As Date
        Public LastConfUpdate As Date
        Public Gmt As Integer
        Public InitSummerTime As Integer
        Public EndSummerTime As Integer
        Public DeviceIP As Byte()
        Public Emergency As Integer
        Public ReaderBlock As Byte()
    End Class

    Public Class UpdateDateTimeResp
        Inherits Resp
    End Class

    Public Class UpdateBioResp
        Inherits Resp
    End Class

    Public Class UpdateFirmwareResp
        Inherits Resp
    End Class

    Public Class IsAliveResp
        Inherits Resp
    End Class

    Public Class EnableEmergencyResp
        Inherits Resp
    End Class

    Public Class DisableEmergencyResp
        Inherits Resp
    End Class

    Public Class UnblockDeviceResp
        Inherits Resp
    End Class

    Public Class EnableDigitalOutResp
        Inherits Resp
    End Class

    Public Class DisableDigitalOutResp
        Inherits Resp
    End Class

    Public Class HandkeyCalibrateResp
        Inherits Resp
    End Class

    Public Class UpdateSummerTimeResp
        Inherits Resp
    End Class

    Public Class AlarmBackupResp
        Inherits Resp
    End Class

    Public Class LoadSmartMapResp
        Inherits Resp
    End Class

End Namespace

Namespace Global.DigiconFrameworkServer.Objects.MessageObjects.DFSListObject

    Public MustInherit Class DFSList
        Public DeviceID As Integer
        Friend MustOverride ReadOnly Property Quantidade As Integer
    End Class

    Public Class AccessListValues
        Public CardID As Byte()
        Public CardType As Integer
        Public ActivatedReaders As String
        Public DeviceID As Integer
    End Class

    Public Class AccessList
        Inherits DFSList
        Public Values As AccessListValues()
        Friend Overrides ReadOnly Property Quantidade As Integer
            Get
                Return Values.Length
            End Get
        End Property
    End Class

    Public Class BlockList
        Inherits AccessList
    End Class

    Public Class HolidayList
        Inherits DFSList
        Public Dates As Date()
        Friend Overrides ReadOnly Property Quantidade As Integer
            Get
                Return Dates.Length
            End Get
        End Property
    End Class

End Namespace

Namespace Global.DigiconFrameworkServer.Objects.MessageObjects.ResponseObjects

    ''' <summary>
    ''' The answer to an online access request.
    ''' </summary>
    Public Class ResponseEvent
        Public EventID As Integer
        Public ReaderId As Integer
        Public AccessDirection As Integer
        Public DisplayTime As Integer
    End Class

    Public Class PendingStructure
    End Class

    Public Class Response
        Inherits Message
        Public AppConnectionStatus As App.ApplicationRunStatus
    End Class

    Public Class ResponseTagStructure
        Inherits Response
        Public EventStructure As ResponseEvent
        Public UserMessage As Byte()
        Public PendingStructure As PendingStructure
        Public PersonId As Byte()
        Public PersonlogicalId As Byte()
    End Class

    Public Class ResponsePersonStructure
        Inherits Response
        Public EventStructure As ResponseEvent
        Public UserMessage As Byte()
    End Class

    Public Class ResponseDataCard
        Inherits Response
        Public ReturnType As CommandObjects.ReturnTypeEnum
        Public Card As CommandObjects.TemplateListPersonCard()
        Public PersonId As Byte()
    End Class

End Namespace

Namespace Global.DigiconFrameworkServer.Objects.CommandObjects

    Public Enum ReturnTypeEnum
        AllBiometricTemplates
    End Enum

    Public Class IsAlive
        Inherits MessageObjects.Message
        Public CommStatus As Integer
    End Class

    Public Class UpdateDateTime
        Inherits MessageObjects.Message
        Public Time As String
    End Class

    ''' <summary>
    ''' OperationType 0 replaces the list, 1 adds and 2 removes records (templates only).
    ''' </summary>
    Public Class LoadList
        Inherits MessageObjects.Message
        Public Type As Integer
        Public OperationType As Integer
        Public List As MessageObjects.DFSListObject.DFSList
    End Class

    Public Class DeleteList
        Inherits MessageObjects.Message
        Public ListType As Integer
    End Class

    Public Class ListStatus
        Inherits MessageObjects.Message
        Public ListType As Integer
    End Class

    Public Class BackupAccess
        Inherits MessageObjects.Message
        Public EventInitDateTime As String
        Public EventEndDateTime As String
    End Class

    Public Class UpdateFirmware
        Inherits MessageObjects.Message
        Public Firmware As Byte()
    End Class

    Public Class DeviceStatus
        Inherits MessageObjects.Message
    End Class

    Public Class DigitalInStatus
        Inherits MessageObjects.Message
    End Class

    Public Class DigitalOutStatus
        Inherits MessageObjects.Message
    End Class

    Public Class EnableEmergency
        Inherits MessageObjects.Message
    End Class

    Public Class DisableEmergency
        Inherits MessageObjects.Message
    End Class

    Public Class BlockDevice
        Inherits MessageObjects.Message
    End Class

    Public Class UnblockDevice
        Inherits MessageObjects.Message
    End Class

    ''' <summary>
    ''' Asks for the person ids whose templates the controller holds.
    ''' </summary>
    Public Class CheckBio
        Inherits MessageObjects.Message
    End Class

    Public Class EmployeeListPersonCard
        Public CardID As Byte()
        Public CardTec As Integer
        Public DeviceID As Integer
    End Class

    Public Class EmployeeListPerson
        Public PersonID As String
        Public DeviceID As Integer
        Public Card As EmployeeListPersonCard()
        Public BioConfLevel As Integer
    End Class

    Public Class EmployeeList
        Inherits MessageObjects.DFSListObject.DFSList
        Public Person As EmployeeListPerson()
        Friend Overrides ReadOnly Property Quantidade As Integer
            Get
                Return Person.Length
            End Get
        End Property
    End Class

    Public Class TemplateListPersonCard
        Public CardID As Byte()
        Public CardTec As Integer
        Public DeviceID As Integer
    End Class

    Public Class TemplateListPerson
        Public PersonId As Byte()
        Public Card As TemplateListPersonCard()
        Public Template As Byte()
    End Class

    Public Class TemplateList
        Inherits MessageObjects.DFSListObject.DFSList
        Public Person As TemplateListPerson()
        Friend Overrides ReadOnly Property Quantidade As Integer
            Get
                Return Person.Length
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The firmware settings. The addresses must be IPs: another text throws ArgumentException
    ''' naming the field.
    ''' </summary>
    Public Class ConfigFirmware
        Inherits MessageObjects.Message
        Private _ip, _mascara, _gateway, _servidor As String
        Public NewDeviceID, ConnMode, SubsidiaryID, ServerPort, Utc, KeyBlock, KeepAlive, CommTimeout As Integer
        Public AccessSendedFileLength, AlarmSendedFileLength, AccessFileLength, AlarmFileLength, LogFileLength As Integer
        Public SmartCardValidation, AuthorizerTimeout, UseDisplay, RfidType, RfidNumComp, BarcodeCripType, BarcodeCripSubtype As Integer
        Public StandardMsg, InitSummerTime, EndSummerTime, BarcodeMask, StandardDigitalOut As String
        Public BarcodeCripKey As Byte()
        Public Readers As Reader()
        Public AlarmActuactor As Actuate()
        Public Inputs As Input()
        Public Functions As [Function]()
        Public EventMessages As EventMessageScreen()
        Public EmergencyActuator As New Actuate

        Public Property NewDeviceIP As String
            Get
                Return _ip
            End Get
            Set(value As String)
                _ip = Endereco(value, NameOf(NewDeviceIP))
            End Set
        End Property

        Public Property NewNetMask As String
            Get
                Return _mascara
            End Get
            Set(value As String)
                _mascara = Endereco(value, NameOf(NewNetMask))
            End Set
        End Property

        Public Property NewNetGw As String
            Get
                Return _gateway
            End Get
            Set(value As String)
                _gateway = Endereco(value, NameOf(NewNetGw))
            End Set
        End Property

        Public Property ServerIP As String
            Get
                Return _servidor
            End Get
            Set(value As String)
                _servidor = Endereco(value, NameOf(ServerIP))
            End Set
        End Property

        Private Shared Function Endereco(valor As String, campo As String) As String
            Dim ip As Net.IPAddress = Nothing
            If Not Net.IPAddress.TryParse(valor, ip) Then Throw New ArgumentException("Invalid address: " & valor, campo)
            Return valor
        End Function
    End Class

    Public Class Signal
        Public Action, BuzzerTime, LedTime, EnterDependence As Integer
    End Class

    Public Class ConfAcionamento
        Public ExitAction, ActionTime, EnterDependence As Integer
    End Class

    Public Class ConfAcionamentoPictograma
        Public ExitAction As String
        Public ActionTime, EnterDependence As Integer
    End Class

    Public Class ConfAcionamentoCatraca
        Public ExitAction As String
        Public ActionTime, EnterDependence As Integer
    End Class

    Public Class Actuate
        Public EnterDependence As Integer
        Public Pictograma, PictogramaDir, PictogramaEsq As ConfAcionamentoPictograma
        Public Buzzer, Urna, Display As ConfAcionamento
        Public Solenoides(1) As ConfAcionamento
        Public Saidas(7) As ConfAcionamento
        Public Catraca As New ConfAcionamentoCatraca
        Public DisplayPrimeiraLinha, DisplaySegundaLinha As String
    End Class

    Public Class ReaderActuator
        Public Aciona As Actuate
        Public Signal As Signal
    End Class

    Public Class Reader
        Public Active, CheckLevel, UseDisplay, Level1, Level2, BioAssociated, MaxBioUser, BioTec, ReaderValidate, BioConfLevel As Integer
        Public AccessWay, PersonTypeDir1, PersonTypeDir2 As String
        Public ValidAccessActions, DenyAccessActions As ReaderActuator
    End Class

    Public Class [Function]
        Public Type As Integer
        Public ExeActuator, ActivationMsg, ConfirmationMsg, PersonalRecordMask As String
    End Class

    Public Class Input
        Public Monitored, StandardOn, Delay As Integer
    End Class

    Public Class EventMessageScreen
        Public CodEvento As Byte
        Public ExibTime, ConfExib1, ConfExib2 As Integer
        Public PersText1, PersText2 As String
    End Class

End Namespace
