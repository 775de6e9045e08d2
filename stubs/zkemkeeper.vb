' STAND-IN for the terminal SDK zkemkeeper (COM class zkemkeeper.CZKEM), which can't be had here.
' Only the members TrixZK calls. The terminals it reaches are kept in CZKEM.Terminais by
' "ip:porta" (or "COM" & port): users, templates, punch log, options and communication key, put
' there by a test; Connect_Net reaches only a terminal found there whose key matches. A punch a
' test makes with TerminalZK.Marcar goes into the log and, as OnAttTransactionEx, to each
' connection that registered for events.
Imports System.Runtime.InteropServices

Namespace Global.zkemkeeper

    Public Structure UsuarioZK
        Public Nome As String
        Public Habilitado As Boolean
        Public Cartao As String
    End Structure

    Public Structure RegistroZK
        Public Matricula As String
        Public Verificacao As Integer
        Public EntradaSaida As Integer
        Public DataHora As Date
    End Structure

    ''' <summary>
    ''' The memory of one terminal. Status holds the GetDeviceStatus values other than the user (2)
    ''' and template (3) counts, which are counted.
    ''' </summary>
    Public Class TerminalZK
        Public SenhaComunicacao As Integer
        Public Status As New Dictionary(Of Integer, Integer) From {{7, 3000}, {8, 3000}, {9, 100000}, {21, 0}, {22, 0}}
        Public DataFabricacao As String = "2015-03-02 10:20:30"
        Public NumeroSerie As String = "ZK0001"
        Public Firmware As String = "Ver 6.60"
        Public Opcoes As New Dictionary(Of String, String)
        Public Usuarios As New SortedDictionary(Of String, UsuarioZK)
        Public Digitais As New Dictionary(Of String, KeyValuePair(Of Integer, String))
        Public Registros As New List(Of RegistroZK)
        Public DataHora As Date
        Public Habilitado As Boolean = True
        Public Reinicios As Integer
        Public EventosRegistrados As Integer
        Friend ReadOnly Conexoes As New List(Of CZKEM)

        Public Sub Marcar(matricula As String, verificacao As Integer, entradaSaida As Integer, dataHora As Date)
            Dim registro As New RegistroZK With {.Matricula = matricula, .Verificacao = verificacao, .EntradaSaida = entradaSaida, .DataHora = dataHora}
            Registros.Add(registro)
            For Each conexao In Conexoes.ToArray()
                conexao.AvisarMarcacao(registro)
            Next
        End Sub
    End Class

    <ProgId("zkemkeeper.CZKEM")>
    Public Class CZKEM
        Public Shared Terminais As New Dictionary(Of String, TerminalZK)

        Private _terminal As TerminalZK
        Private _senha As Integer
        Private _cartao As String
        Private _log As New Queue(Of RegistroZK)
        Private _usuarios As New Queue(Of String)

        Public Function GetSDKVersion(ByRef versao As String) As Boolean
            ' A fixed version string in this stub, where the SDK reports the version actually
            ' installed.
            versao = "6.2.4.0"
            Return True
        End Function

        Public Function SetCommPassword(senha As Integer) As Boolean
            _senha = senha
            Return True
        End Function

        Public Function Connect_Net(ip As String, porta As Integer) As Boolean
            Return Conectar(ip & ":" & porta)
        End Function

        ''' <summary>
        ''' Only the port picks the terminal here; machine number and baud rate are ignored, while
        ''' the SDK opens the serial line with them.
        ''' </summary>
        Public Function Connect_Com(porta As Integer, maquina As Integer, velocidade As Integer) As Boolean
            Return Conectar("COM" & porta)
        End Function

        Private Function Conectar(endereco As String) As Boolean
            _terminal = Nothing
            SyncLock Terminais
                If Terminais.ContainsKey(endereco) AndAlso Terminais(endereco).SenhaComunicacao = _senha Then _terminal = Terminais(endereco)
            End SyncLock
            Return _terminal IsNot Nothing
        End Function

        Public Event OnAttTransactionEx(EnrollNumber As String, IsInValid As Integer, AttState As Integer, VerifyMethod As Integer, Year As Integer, Month As Integer,
                                        Day As Integer, Hour As Integer, Minute As Integer, Second As Integer, WorkCode As Integer)

        ''' <summary>
        ''' Invalid flag and work code are always 0 in this stub; the SDK passes the values the
        ''' terminal sent with the punch.
        ''' </summary>
        Friend Sub AvisarMarcacao(r As RegistroZK)
            RaiseEvent OnAttTransactionEx(r.Matricula, 0, r.EntradaSaida, r.Verificacao, r.DataHora.Year, r.DataHora.Month, r.DataHora.Day,
                                          r.DataHora.Hour, r.DataHora.Minute, r.DataHora.Second, 0)
        End Sub

        Public Sub Disconnect()
            If _terminal IsNot Nothing Then _terminal.Conexoes.Remove(Me)
            _terminal = Nothing
        End Sub

        Public Function EnableDevice(maquina As Integer, habilitar As Boolean) As Boolean
            If _terminal Is Nothing Then Return False
            _terminal.Habilitado = habilitar
            Return True
        End Function

        Public Function RegEvent(maquina As Integer, eventos As Integer) As Boolean
            If _terminal Is Nothing Then Return False
            _terminal.EventosRegistrados = eventos
            ' Bit 1 is the attendance event.
            If (eventos And 1) <> 0 AndAlso Not _terminal.Conexoes.Contains(Me) Then _terminal.Conexoes.Add(Me)
            Return True
        End Function

        ''' <summary>
        ''' Only counts the restart, and the connection stays usable, whereas a real terminal
        ''' reboots and drops it.
        ''' </summary>
        Public Function RestartDevice(maquina As Integer) As Boolean
            If _terminal Is Nothing Then Return False
            _terminal.Reinicios += 1
            Return True
        End Function

        Public Function SetSysOption(maquina As Integer, opcao As String, valor As String) As Boolean
            If _terminal Is Nothing Then Return False
            _terminal.Opcoes(opcao) = valor
            Return True
        End Function

        Public Function GetSysOption(maquina As Integer, opcao As String, ByRef valor As String) As Boolean
            Return _terminal IsNot Nothing AndAlso _terminal.Opcoes.TryGetValue(opcao, valor)
        End Function

        Public Function SetDeviceCommPwd(maquina As Integer, senha As Integer) As Boolean
            If _terminal Is Nothing Then Return False
            _terminal.SenhaComunicacao = senha
            Return True
        End Function

        Public Function SetDeviceTime(maquina As Integer) As Boolean
            If _terminal Is Nothing Then Return False
            _terminal.DataHora = Now
            Return True
        End Function

        ''' <summary>
        ''' Statuses other than 2 and 3 come only from the Status table, so a code not listed there
        ''' fails here instead of being read from the device.
        ''' </summary>
        Public Function GetDeviceStatus(maquina As Integer, status As Integer, ByRef valor As Integer) As Boolean
            If _terminal Is Nothing Then Return False
            If status = 2 Then valor = _terminal.Usuarios.Count : Return True
            If status = 3 Then valor = _terminal.Digitais.Count : Return True
            Return _terminal.Status.TryGetValue(status, valor)
        End Function

        ''' <summary>
        ''' Only code 1, the manufacture date, is answered here; the SDK also answers other
        ''' information codes.
        ''' </summary>
        Public Function GetDeviceStrInfo(maquina As Integer, informacao As Integer, ByRef valor As String) As Boolean
            If _terminal Is Nothing OrElse informacao <> 1 Then Return False
            valor = _terminal.DataFabricacao
            Return True
        End Function

        Public Function GetSerialNumber(maquina As Integer, ByRef valor As String) As Boolean
            If _terminal Is Nothing Then Return False
            valor = _terminal.NumeroSerie
            Return True
        End Function

        Public Function GetFirmwareVersion(maquina As Integer, ByRef valor As String) As Boolean
            If _terminal Is Nothing Then Return False
            valor = _terminal.Firmware
            Return True
        End Function

        ''' <summary>
        ''' The card number is kept for the next user written.
        ''' </summary>
        Public Function SetStrCardNumber(cartao As String) As Boolean
            _cartao = cartao
            Return True
        End Function

        ''' <summary>
        ''' Password and privilege are not stored in this stub, unlike the SDK, which writes both to
        ''' the terminal.
        ''' </summary>
        Public Function SSR_SetUserInfo(maquina As Integer, matricula As String, nome As String, senha As String, privilegio As Integer, habilitado As Boolean) As Boolean
            If _terminal Is Nothing Then Return False
            _terminal.Usuarios(matricula) = New UsuarioZK With {.Nome = nome, .Habilitado = habilitado, .Cartao = _cartao}
            Return True
        End Function

        Public Function SetUserInfo(maquina As Integer, matricula As Integer, nome As String, senha As String, privilegio As Integer, habilitado As Boolean) As Boolean
            Return SSR_SetUserInfo(maquina, matricula.ToString, nome, senha, privilegio, habilitado)
        End Function

        Public Function ReadAllUserID(maquina As Integer) As Boolean
            If _terminal Is Nothing Then Return False
            _usuarios = New Queue(Of String)(_terminal.Usuarios.Keys)
            Return True
        End Function

        ''' <summary>
        ''' Password and privilege keep whatever the caller passed in, where the SDK returns the
        ''' values stored on the terminal.
        ''' </summary>
        Public Function SSR_GetAllUserInfo(maquina As Integer, ByRef matricula As String, ByRef nome As String, ByRef senha As String, ByRef privilegio As Integer, ByRef habilitado As Boolean) As Boolean
            If _terminal Is Nothing OrElse _usuarios.Count = 0 Then Return False
            matricula = _usuarios.Dequeue()
            nome = _terminal.Usuarios(matricula).Nome
            habilitado = _terminal.Usuarios(matricula).Habilitado
            Return True
        End Function

        Public Function GetAllUserInfo(maquina As Integer, ByRef matricula As Integer, ByRef nome As String, ByRef senha As String, ByRef privilegio As Integer, ByRef habilitado As Boolean) As Boolean
            Dim texto As String = Nothing
            If Not SSR_GetAllUserInfo(maquina, texto, nome, senha, privilegio, habilitado) Then Return False
            matricula = CInt(texto)
            Return True
        End Function

        ''' <summary>
        ''' A template can be written only for a user the terminal holds.
        ''' </summary>
        Public Function SetUserTmpExStr(maquina As Integer, matricula As String, indice As Integer, flag As Integer, template As String) As Boolean
            If _terminal Is Nothing OrElse Not _terminal.Usuarios.ContainsKey(matricula) Then Return False
            _terminal.Digitais(matricula & "-" & indice) = New KeyValuePair(Of Integer, String)(flag, template)
            Return True
        End Function

        ''' <summary>
        ''' Does nothing beyond the connection check, because templates are read straight from the
        ''' shared TerminalZK; the SDK loads them into its PC-side buffer at this call.
        ''' </summary>
        Public Function ReadAllTemplate(maquina As Integer) As Boolean
            Return _terminal IsNot Nothing
        End Function

        Public Function GetUserTmpExStr(maquina As Integer, matricula As String, indice As Integer, ByRef flag As Integer, ByRef template As String, ByRef tamanho As Integer) As Boolean
            Dim digital As KeyValuePair(Of Integer, String)
            If _terminal Is Nothing OrElse Not _terminal.Digitais.TryGetValue(matricula & "-" & indice, digital) Then Return False
            flag = digital.Key
            template = digital.Value
            tamanho = template.Length
            Return True
        End Function

        Public Function SSR_DelUserTmp(maquina As Integer, matricula As String, indice As Integer) As Boolean
            Return _terminal IsNot Nothing AndAlso _terminal.Digitais.Remove(matricula & "-" & indice)
        End Function

        Public Function DelUserTmp(maquina As Integer, matricula As Integer, indice As Integer) As Boolean
            Return SSR_DelUserTmp(maquina, matricula.ToString, indice)
        End Function

        ''' <summary>
        ''' Only data kind 2 (templates) is kept here.
        ''' </summary>
        Public Function ClearData(maquina As Integer, tipoDados As Integer) As Boolean
            If _terminal Is Nothing OrElse tipoDados <> 2 Then Return False
            _terminal.Digitais.Clear()
            Return True
        End Function

        Public Function RefreshData(maquina As Integer) As Boolean
            Return _terminal IsNot Nothing
        End Function

        Public Function ReadAllGLogData(maquina As Integer) As Boolean
            If _terminal Is Nothing Then Return False
            _log = New Queue(Of RegistroZK)(_terminal.Registros)
            Return True
        End Function

        ''' <summary>
        ''' Work code is never set here and keeps the caller's value, whereas the SDK returns the
        ''' work code stored with the punch.
        ''' </summary>
        Public Function SSR_GetGeneralLogData(maquina As Integer, ByRef matricula As String, ByRef verificacao As Integer, ByRef entradaSaida As Integer,
                                              ByRef ano As Integer, ByRef mes As Integer, ByRef dia As Integer, ByRef hora As Integer, ByRef minuto As Integer,
                                              ByRef segundo As Integer, ByRef codigoTrabalho As Integer) As Boolean
            If _log.Count = 0 Then Return False
            Dim r = _log.Dequeue()
            matricula = r.Matricula : verificacao = r.Verificacao : entradaSaida = r.EntradaSaida
            ano = r.DataHora.Year : mes = r.DataHora.Month : dia = r.DataHora.Day
            hora = r.DataHora.Hour : minuto = r.DataHora.Minute : segundo = r.DataHora.Second
            Return True
        End Function

        ''' <summary>
        ''' The integer-ID form carries no seconds.
        ''' </summary>
        Public Function GetGeneralLogData(maquina As Integer, ByRef maquinaTerminal As Integer, ByRef matricula As Integer, ByRef maquinaRegistro As Integer,
                                          ByRef verificacao As Integer, ByRef entradaSaida As Integer, ByRef ano As Integer, ByRef mes As Integer,
                                          ByRef dia As Integer, ByRef hora As Integer, ByRef minuto As Integer) As Boolean
            Dim texto As String = Nothing, segundo, codigoTrabalho As Integer
            If Not SSR_GetGeneralLogData(maquina, texto, verificacao, entradaSaida, ano, mes, dia, hora, minuto, segundo, codigoTrabalho) Then Return False
            matricula = CInt(texto)
            Return True
        End Function

        Public Function ClearGLog(maquina As Integer) As Boolean
            If _terminal Is Nothing Then Return False
            _terminal.Registros.Clear()
            Return True
        End Function

    End Class

End Namespace
