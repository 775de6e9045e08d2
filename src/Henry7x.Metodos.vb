' Connects to the device through the Kernel7x component (mKernel), queues per-person display
' messages read from the database, sends them in a single batch, and then disconnects. It also
' finds the registered Kernel7x.dll through the registry, starts the License.exe next to it,
' builds biometric user IDs, and reads the device settings into a SConfiguracao. The methods share
' class state: stuEQUIP (the equipment record), stuC7X (its parsed config), H7xThread (the card
' handle, where -1 means no card), _sincronizado, _cancelar_op and versao_incorreta. The call
' order is Conectar, then AguardaSincronia for GPRS, then BeginLargeTransfer, the work,
' EndLargeTransfer, and finally Desconectar, which keeps a GPRS card open unless it is called with
' via_finalize.
Imports System.IO
Imports System.Threading

Partial Public Class Henry7x
    Implements IEquipamentoOffline, IDisposable

#Region "Campos Privados"
#End Region

#Region "Campos Públicos"

#End Region

#Region "Eventos"
#End Region

#Region "Propriedades"
#End Region

#Region "Métodos Públicos"

    ''' <summary>
    ''' Returns an empty string when the kernel cannot be created or Matricula is empty. Otherwise
    ''' it returns the ID generated by Bio_GeraUserID, with the character at index 11 replaced by
    ''' the finger number.
    ''' </summary>
    Public Function RetornaTemplateCodigo7x(ByVal Matricula As String, ByVal Dedo As Byte, ByVal Master As Boolean) As String
        Dim cid As String = ""

        If CriaKernel() And Not String.IsNullOrEmpty(Matricula) Then

            If ESPECIAL_PROC_SP Then
                ' When ESPECIAL_PROC_SP is set, the ID is generated from the value returned by
                ' RetornaCIDProcSP instead of the raw registration number.
                Matricula = RetornaCIDProcSP(Matricula)
            End If

            cid = mKernel.Bio_GeraUserID(Kernel7x.SBiometria.cb_S, Matricula, Dedo, Master)
            ' Dedo is written as decimal text. Dedo 3 replaces the twelfth character with "3",
            ' while Dedo 10 inserts two characters and makes the string one character longer. The
            ' generated ID must have at least 12 characters, or Substring throws.
            cid = cid.Substring(0, 11) & Dedo & cid.Substring(12)
        End If

        Return cid
    End Function

    ''' <summary>
    ''' Does nothing when mHamSuprema was never created. Otherwise it raises
    ''' mCancelar_Leitura_Continua before calling AbortCapturing.
    ''' </summary>
    Public Sub CancelaCapturaContinua()
        If Not IsNothing(mHamSuprema) Then
            mCancelar_Leitura_Continua = True
            mHamSuprema.AbortCapturing()
        End If
    End Sub

    ''' <summary>
    ''' Scans every HKEY_CLASSES_ROOT\TypeLib\{library}\{version}\0\win32 default value. It returns
    ''' the first path that contains "\kernel7x.dll" (compared in lower case), or Nothing if no
    ''' library matches.
    ''' </summary>
    Public Function RetornaCaminhoKernel7x(Optional ByVal SomenteDiretorio As Boolean = False) As String
        Dim chavesClasses As String()
        Dim registro As Microsoft.Win32.RegistryKey
        Dim listaClasses As Microsoft.Win32.RegistryKey
        Dim subChaves As String()
        Dim chave As Microsoft.Win32.RegistryKey
        Dim valor As Object

        registro = My.Computer.Registry.ClassesRoot.OpenSubKey("TypeLib")

        chavesClasses = registro.GetSubKeyNames()

        For Each classe As String In chavesClasses

            listaClasses = registro.OpenSubKey(classe)

            subChaves = listaClasses.GetSubKeyNames()
            For Each subchave As String In subChaves
                chave = listaClasses.OpenSubKey(subchave)

                ' chave is reassigned at each level. A version without a "0" or "win32" subkey is
                ' skipped.
                chave = chave.OpenSubKey("0")
                If chave Is Nothing Then Continue For

                chave = chave.OpenSubKey("win32")
                If chave Is Nothing Then Continue For

                valor = chave.GetValue("")
                If Not valor Is Nothing Then
                    If valor.ToString.ToLower.Contains("\kernel7x.dll") Then
                        If SomenteDiretorio Then
                            ' Cuts off the last 12 characters, the length of "Kernel7x.dll", so
                            ' "C:\App\h7x\Kernel7x.dll" becomes "C:\App\h7x\" and keeps the
                            ' trailing backslash.
                            valor = valor.ToString.Substring(0, valor.ToString.Length - 12)
                        End If
                        Return valor.ToString
                    End If
                End If
                chave.Close()
            Next
            listaClasses.Close()
        Next
        registro.Close()

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns False when the DLL is not registered or License.exe is missing beside it. Otherwise
    ''' Shell starts License.exe minimized without waiting for it, and the method returns True as
    ''' soon as it is launched.
    ''' </summary>
    Public Function RegistrarBiometriaOnline() As Boolean
        Dim Caminho As String = RetornaCaminhoKernel7x(True)

        If String.IsNullOrEmpty(Caminho) Then Return False

        ' The separator is only added when the directory text does not already end with one.
        If Not Caminho.EndsWith("\") Then Caminho &= "\"
        Caminho &= "License.exe"

        If File.Exists(Caminho) Then
            Shell(Caminho, AppWinStyle.MinimizedFocus)
            Return True
        End If

        Return False
    End Function


    ''' <summary>
    ''' Returns a stuRESPOSTA_OFFLINE whose ErroComunicacao and MensagemErro are set on any
    ''' connection, sending or unexpected failure. If everything succeeds, the default response is
    ''' returned.
    ''' </summary>
    Public Function EnviaMensagensEspecificas(ByVal DadosEquip As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE
        Dim pessoaID As Integer
        Dim n_identificador As String
        Dim retorno As New stuRESPOSTA_OFFLINE
        Dim resultado As Boolean
        Dim consulta As New Consultas(minhaSESSAO)

        n_identificador = String.Empty
        pessoaID = 0

        ' Conectar, AguardaSincronia and Desconectar all read stuEQUIP, so it must be stored
        ' before they are called.
        stuEQUIP = DadosEquip

        ' While ComunicandoServidor is set, this method neither connects here nor disconnects in
        ' Finally, and it uses the current H7xThread as it stands.
        If Not ComunicandoServidor Then
            ' Inicializa a comunicação com o equipamento
            If Not Conectar() Then
                retorno.ErroComunicacao = True
                ' versao_incorreta is left True by Conectar after it has re-registered the DLL, so
                ' the user is asked to restart instead of being given a generic failure.
                If versao_incorreta Then
                    retorno.MensagemErro = minhaSESSAO.TraduzPalavra("O sistema teve que configurar o Windows para poder comunicar com o equipamento. Reinicie o sistema para que seja possível fazer a comunicação.", False, False)
                Else
                    retorno.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível conectar com o equipamento", False, False)
                End If

                Return retorno
            End If

            ' For non-GPRS links AguardaSincronia returns True immediately.
            If Not AguardaSincronia() Then
                retorno.ErroComunicacao = True
                retorno.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível sincronizar comunicação GPRS", False, False)
                Return retorno
            End If
        End If

        Try
            ' Opened inside Try so that the matching EndLargeTransfer in Finally runs even when an
            ' exception is thrown.
            mKernel.BeginLargeTransfer(Me.H7xThread)

            Dim enviahoje As Boolean = False
            Dim exclusiva As Boolean

            ' Every row of mensagens is queued with Add_MsgEspec, and nothing is sent until
            ' EnviaMsgsEspecificas is called after the loop.
            Using mensagens As DataTable = consulta.RetornaTabela("select * from mensagens", 0, False)

                For Each dr As DataRow In mensagens.Rows

                    ' One lookup per message. A person who is missing or has a null
                    ' n_identificador leaves pessoaID at 0, and the message is skipped.
                    Dim Dados As DataTable = consulta.RetornaTabela("select id, n_identificador from pessoas where id = " & CInt(dr("pessoa_id")), 0, False)
                    If Dados.Rows.Count > 0 AndAlso Not IsDBNull(Dados.Rows(0)("n_identificador")) Then
                        n_identificador = Dados.Rows(0)("n_identificador").ToString
                        pessoaID = CInt(Dados.Rows(0)("id").ToString)
                    Else
                        n_identificador = String.Empty
                        pessoaID = 0
                    End If

                    If pessoaID > 0 Then

                        ' A null equipamentos column sends the message to every device. Otherwise
                        ' the semicolon-delimited list must contain ";ID;", so ";3;7;" matches ID
                        ' 7 but not ID 17.
                        enviahoje = True
                        If Not dr("equipamentos") Is DBNull.Value Then
                            enviahoje = dr("equipamentos").ToString.Contains(";" & stuEQUIP.ID.ToString & ";")
                        End If

                        If enviahoje Then

                            Dim datahora As DateTime
                            ' A dated message is queued as non-exclusive. A null date passes
                            ' Nothing (DateTime's default) with exclusiva True.
                            If Not dr("data") Is DBNull.Value Then
                                datahora = CDate(dr("data"))
                                exclusiva = False
                            Else
                                datahora = Nothing
                                exclusiva = True
                            End If

                            ' The first 16 characters fill the first display line and the rest
                            ' fill the second; a shorter message is padded with spaces. The
                            ' identifier is zero-padded to 20 characters, so "1234" becomes
                            ' sixteen zeros followed by "1234".
                            mKernel.Add_MsgEspec(Me.H7xThread, Kernel7x.SMsgEstilo.cmePersonalizada, 5, dr("mensagem").ToString.PadRight(16).Substring(0, 16), _
                                dr("mensagem").ToString.PadRight(16).Substring(16), n_identificador.PadLeft(20, "0"c), datahora, exclusiva)

                        End If
                    End If

                Next

            End Using

            ' Each attempt clears _Ultimo_Erro_Kernel, so RetornaErro reports the error from the
            ' last attempt. ContinuarTentando alone decides whether a failed send is retried, and
            ' tentativas_gprs is zeroed before the first attempt.
            tentativas_gprs = 0
            While True
                Me._Ultimo_Erro_Kernel = 0
                resultado = mKernel.EnviaMsgsEspecificas(Me.H7xThread)
                If resultado Then
                    Exit While
                Else
                    If Not Me.ContinuarTentando() Then
                        Exit While
                    End If
                End If
            End While

            ' Reached with resultado False only when ContinuarTentando stopped the retries.
            If Not resultado Then
                retorno.ErroComunicacao = True
                retorno.MensagemErro = RetornaErro()
            End If

        Catch ex As Exception
            ' The exception is logged and its message is appended to the translated text, so the
            ' caller gets a response instead of an exception.
            GravaErro(minhaSESSAO, ex)
            retorno.ErroComunicacao = True
            retorno.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado", False, False) & " " & minhaSESSAO.TraduzPalavra("na comunicação", False, False) & ": " & ex.Message
        Finally
            ' Runs before Desconectar, while H7xThread still refers to the card.
            mKernel.EndLargeTransfer(Me.H7xThread)

            ' Desconecta
            If Not Me.ComunicandoServidor Then
                Desconectar()
            End If
        End Try

        Return retorno
    End Function


#End Region

#Region "Métodos Privados"
    ''' <summary>
    ''' Returns True when a card handle above -1 was obtained and configured, or when a GPRS link is
    ''' already synchronized. It returns False when the kernel is unavailable, the DLL version is
    ''' wrong or adding the card fails.
    ''' </summary>
    Private Function Conectar() As Boolean
        Dim IPNumero As String
        Dim _Velocidade As Kernel7x.SVelocidade
        Dim TesteIP As Net.IPHostEntry
        Dim Valor As Boolean

        If Not CriaKernel() Then Return False

        ' stuC7X is reloaded on every connection from stuEQUIP.Config, and the later steps read
        ' its port, RS-485 and GPRS settings.
        stuC7X = RetornaConfigEquipamento(stuEQUIP.Config)

        _cancelar_op = False

        Me._Ultimo_Erro_Kernel = 0

        'Verifica se a versão do kernel é 7.2.0.47, caso contrário registra novamente o Kernel7x.dll porque ele pode estar desatualizado.
        If Not stuC7X.Serial485 Then
            If Not mKernel.Versao = "7.2.0.47" Then
                versao_incorreta = True
                mKernel = Nothing
                System.GC.Collect()

                Shell("regsvr32 /s """ & minhaSESSAO.CaminhoApp & "\h7x\Kernel7x.dll""", AppWinStyle.MinimizedFocus)
                Return False
            End If
        End If
        versao_incorreta = False

        ' If _sincronizado is True after SincroniaGPRS has been raised, the existing card is
        ' reused and none of the card setup below runs.
        If Me.stuEQUIP.TipoComunicacao = TipoComunicacao.GPRS Then
            RaiseEvent SincroniaGPRS(_sincronizado)
            If _sincronizado Then Return True
        End If

        ' Any speed other than these four leaves _Velocidade at the enum's zero default.
        Select Case Me.stuEQUIP.Velocidade
            Case 9600 : _Velocidade = Kernel7x.SVelocidade.cv9600
            Case 19200 : _Velocidade = Kernel7x.SVelocidade.cv19200
            Case 57600 : _Velocidade = Kernel7x.SVelocidade.cv57600
            Case 115200 : _Velocidade = Kernel7x.SVelocidade.cv115200
        End Select

        IPNumero = stuEQUIP.IP
        ' A TCP/IP address whose first character is not a digit is treated as a host name and
        ' resolved to its first DNS address. A failed lookup passes an empty string to
        ' AdicionaCardTcpIp.
        If Me.stuEQUIP.TipoComunicacao = TipoComunicacao.TcpIP And Not String.IsNullOrEmpty(IPNumero) Then
            If Not Char.IsNumber(IPNumero(0)) Then
                Try
                    TesteIP = Net.Dns.GetHostEntry(IPNumero)
                    IPNumero = TesteIP.AddressList(0).ToString

                Catch ex As Exception
                    IPNumero = ""
                End Try
            End If
        End If

        With stuEQUIP
            Select Case .TipoComunicacao
                ' Serial links use the equipment Codigo as the device number. CByte throws for
                ' values outside 0–255. A communication type not listed here leaves H7xThread
                ' unchanged.
                Case TipoComunicacao.TcpIP : H7xThread = mKernel.AdicionaCardTcpIp(IPNumero, "", stuC7X.PortaTCPIP, .Catraca, Kernel7x.SModoComunicacao.cmcOffline)
                Case TipoComunicacao.Serial
                    If stuC7X.Serial485 Then H7xThread = mKernel.AdicionaCardSerial485(CByte(.Codigo), "COM" & .PortaCOM, _Velocidade, .Catraca, Kernel7x.SModoComunicacao.cmcOffline) _
                    Else H7xThread = mKernel.AdicionaCardSerial(CByte(.Codigo), "COM" & .PortaCOM, _Velocidade, .Catraca, Kernel7x.SModoComunicacao.cmcOffline)

                Case TipoComunicacao.Usb : H7xThread = mKernel.AdicionaCardUsb(.Catraca)
                Case TipoComunicacao.Modem : H7xThread = mKernel.AdicionaCardModem("COM" & .PortaCOM, .IP, .Catraca)
                Case TipoComunicacao.GPRS : H7xThread = mKernel.AdicionaCardGprs(.Catraca, stuC7X.PortaTCPIP, Kernel7x.SModoComunicacao.cmcOffline)
            End Select
        End With

        ' A negative handle means the kernel did not add the card, so the method returns False.
        If H7xThread > -1 Then

            If stuC7X.DesativarICMP And stuEQUIP.TipoComunicacao = TipoComunicacao.TcpIP Then
                mKernel.SetICMPProtocol(H7xThread, False)
            End If

            ' The card is marked connected with synchronization turned off before the
            ' type-specific settings are applied.
            mKernel.SetSincronizar(H7xThread, False)
            mKernel.SetConectado(H7xThread, True)

            '---------------------------------------------------------------------------
            ' É um concentrador ...
            If stuEQUIP.Tipo = 9 Then
                mKernel.SetConcentrador(H7xThread, True)
            End If

            '---------------------------------------------------------------------------
            'Seta o codigo rs-485
            If stuEQUIP.TipoComunicacao = TipoComunicacao.Serial And stuC7X.Serial485 Then
                ' The RS-485 address is the same Codigo byte that was passed to
                ' AdicionaCardSerial485.
                Valor = mKernel.Set485OffNumber(H7xThread, CType(stuEQUIP.Codigo, Byte))
            End If

            '---------------------------------------------------------------------------
            'Seta o tempo de reset de conexão do GPRS
            If stuEQUIP.TipoComunicacao = TipoComunicacao.GPRS Then mKernel.setGPRSResetTimeout(H7xThread, CType(stuC7X.GPRSResetConexao, Kernel7x.SResetCon))

            Valor = True
        Else
            Valor = False
        End If

        Return Valor
    End Function


    ''' <summary>
    ''' Returns False when there is no card. Unless via_finalize is set, a GPRS card is left open
    ''' and the method returns True. In every other case the card is marked disconnected and
    ''' removed, and RemoveCard's result is returned.
    ''' </summary>
    Private Function Desconectar(Optional ByVal via_finalize As Boolean = False) As Boolean
        Dim _Resultado As Boolean

        If H7xThread = -1 Then Return _Resultado

        '---------------------------------------------------------------------------
        'Não desconecta se for GPRS, exceto quando chamado via finalize
        If stuEQUIP.TipoComunicacao = TipoComunicacao.GPRS And Not via_finalize Then Return True


        mKernel.SetConectado(H7xThread, False)
        _Resultado = mKernel.RemoveCard(H7xThread)
        ' Resetting the handle makes repeated calls return early, and clearing _sincronizado
        ' forces GPRS to synchronize again on the next connection.
        H7xThread = -1
        '---------------------------------------------------------------------------
        'Desconecta a venda se for GPRS
        _sincronizado = False
        If stuEQUIP.TipoComunicacao = TipoComunicacao.GPRS Then
            ' GPRS removal is followed by a fixed 500 ms pause before the method returns.
            Thread.Sleep(500)
        End If

        Return _Resultado
    End Function

    ''' <summary>
    ''' Non-GPRS links return True. For GPRS the method polls _sincronizado every 100 ms until it is
    ''' set, _cancelar_op is raised, or GPRSTimeoutSincronizacao minutes pass. A 2-minute timeout
    ''' allows about 1200 polls, and a timeout sets H7xThread to -1.
    ''' </summary>
    Private Function AguardaSincronia() As Boolean
        Dim inicio As Date
        Dim delta As TimeSpan

        If Not stuEQUIP.TipoComunicacao = TipoComunicacao.GPRS Then Return True

        inicio = Now
        Do Until _sincronizado
            delta = Now - inicio

            If delta.TotalMinutes >= stuC7X.GPRSTimeoutSincronizacao Then
                H7xThread = -1
                Exit Do
            End If

            ' Pumps the message queue so that pending window messages, and any handler that
            ' changes _sincronizado or _cancelar_op, can run during the wait.
            System.Windows.Forms.Application.DoEvents()
            Thread.Sleep(100)

            If Me._cancelar_op Then
                Exit Do
            End If
        Loop

        Return _sincronizado
    End Function

    ''' <summary>
    ''' Builds a new SConfiguracao from the kernel's cfg_get calls, which fill its fields through
    ''' ByRef arguments. Relay indexes 0 to 4 map to Rele1 to Rele5, and sensor indexes 0 and 1 map
    ''' to Sensor1 and Sensor2.
    ''' </summary>
    Private Function RecebeConfigDoAlternativo() As Kernel7x.SConfiguracao
        Dim Config As New Kernel7x.SConfiguracao

        mKernel.cfg_getInfo(Config.Versao, Config.PlacaCard, Config.Orion, Config.Expansao, Config.Biometria)

        mKernel.cfg_getReles(0, Config.Reles.Rele1.Status, Config.Reles.Rele1.TipoNANF, Config.Reles.Rele1.Tempo)
        mKernel.cfg_getReles(1, Config.Reles.Rele2.Status, Config.Reles.Rele2.TipoNANF, Config.Reles.Rele2.Tempo)
        mKernel.cfg_getReles(2, Config.Reles.Rele3.Status, Config.Reles.Rele3.TipoNANF, Config.Reles.Rele3.Tempo)
        mKernel.cfg_getReles(3, Config.Reles.Rele4.Status, Config.Reles.Rele4.TipoNANF, Config.Reles.Rele4.Tempo)
        mKernel.cfg_getReles(4, Config.Reles.Rele5.Status, Config.Reles.Rele5.TipoNANF, Config.Reles.Rele5.Tempo)

        ' A fifth relay reported as crsPictogramaCofre is stored as crsDesativado.
        If Config.Reles.Rele5.Status = Kernel7x.SReleStatus.crsPictogramaCofre Then Config.Reles.Rele5.Status = Kernel7x.SReleStatus.crsDesativado

        mKernel.cfg_getLeitores(Config.Leitores.Leitor1, Config.Leitores.Leitor2, Config.Leitores.Leitor3)

        mKernel.cfg_getCodigoBarras(Config.CodigoBarras.PadraoD, Config.CodigoBarras.Letras, _
                                    Config.CodigoBarras.PadraoLivre, Config.CodigoBarras.DigitosAutomatico, _
                                    Config.CodigoBarras.PadraoT, Config.CodigoBarras.OcultarDigitos)

        mKernel.cfg_getRevista(Config.Revista.Tipo, Config.Revista.PercentRevista)
        mKernel.cfg_getEmpresas(Config.Empresas.Empresa1, Config.Empresas.Empresa2, Config.Empresas.Empresa3, Config.Empresas.Empresa4, Config.Empresas.Empresa5)

        mKernel.cfg_getCtrlAcessoEx(Config.CtrlAcessoEx.Gravacao, Config.CtrlAcessoEx.AtivarMaster, Config.CtrlAcessoEx.Sinaliza50Percent, Config.CtrlAcessoEx.SenhaPadraoHenry, Config.CtrlAcessoEx.Catraca, Config.CtrlAcessoEx.CatracaInvertida, Config.CtrlAcessoEx.CatracaDupla)

        Dim digitaisControles As Boolean
        mKernel.cfg_getControles(Config.Controles.BloqueiaPeriodo, _
                                                Config.Controles.BiometriaOnline, _
                                                Config.Controles.FuncoesEspecificas, _
                                                Config.Controles.CatBioLiberaAmbos, _
                                                Config.Controles.Visitantes, _
                                                Config.Controles.Touch, _
                                                digitaisControles, _
                                                Config.Controles.AutoOn)

        Dim leitorDigitalFree As Boolean
        Dim digitais11 As Boolean
        mKernel.cfg_getControleLeitoras(leitorDigitalFree, digitais11)
        ' The kernel's flag is stored inverted, so a reported True becomes LeitorDigitalFree
        ' False.
        leitorDigitalFree = Not leitorDigitalFree
        Config.Controles.Digitais11 = digitais11
        Config.Controles.LeitorDigitalFree = leitorDigitalFree

        mKernel.cfg_getAntiPassBack(Config.AntiPassBack.Habilitado, Config.AntiPassBack.EntradaSaida, Config.AntiPassBack.Tempo)

        'Sensores
        mKernel.cfg_getSensores(0, Config.Sensores.Sensor1.Habilitado, Config.Sensores.Sensor1.Porta, _
                Config.Sensores.Sensor1.Botao, Config.Sensores.Sensor1.Rele1, Config.Sensores.Sensor1.Rele2, _
                Config.Sensores.Sensor1.Rele3, Config.Sensores.Sensor1.Rele4, Config.Sensores.Sensor1.Rele5)

        mKernel.cfg_getSensores(1, Config.Sensores.Sensor2.Habilitado, Config.Sensores.Sensor2.Porta, _
                Config.Sensores.Sensor2.Botao, Config.Sensores.Sensor2.Rele1, Config.Sensores.Sensor2.Rele2, _
                Config.Sensores.Sensor2.Rele3, Config.Sensores.Sensor2.Rele4, Config.Sensores.Sensor2.Rele5)

        mKernel.cfg_getConfig(Config.ModoComunicacao, Config.Teclado, Config.NumDigitos, Config.NivelAcesso, _
            Config.ToquesAtender, Config.DigitosSel, Config.SenhaMenu, Config.Senha, Config.CtrlAcesso)

        Dim consumo As Integer
        Dim Latencia As Integer
        ' The two timing values are copied into ControleTempos, consumo into ProcessamentoOnline
        ' and Latencia into LatenciaOffline.
        mKernel.cfg_getControleTempos(consumo, Latencia)
        Config.ControleTempos.ProcessamentoOnline = consumo
        Config.ControleTempos.LatenciaOffline = Latencia

        Return Config
    End Function

    ''' <summary>
    ''' Maps stored reader codes 0 to 7 to SLeitor, so 5 gives clAutomatico. Any other value falls
    ''' back to clDesativado.
    ''' </summary>
    Private Function RetornaSLeitor(ByVal CfgNumero As Integer) As Kernel7x.SLeitor
        Select Case CfgNumero
            Case 0 : Return Kernel7x.SLeitor.clDesativado
            Case 1 : Return Kernel7x.SLeitor.clEntradaSaida
            Case 2 : Return Kernel7x.SLeitor.clEntrada
            Case 3 : Return Kernel7x.SLeitor.clSaida
            Case 4 : Return Kernel7x.SLeitor.clSaidaEntrada
            Case 5 : Return Kernel7x.SLeitor.clAutomatico
            Case 6 : Return Kernel7x.SLeitor.clPerguntaES
            Case 7 : Return Kernel7x.SLeitor.clSensitivo
            Case Else : Return Kernel7x.SLeitor.clDesativado
        End Select
    End Function

    ''' <summary>
    ''' Maps stored relay codes 0 to 6 to SReleStatus, so 6 gives crsPictogramaCofre. Any other
    ''' value gives crsDesativado.
    ''' </summary>
    Private Function RetornaSReleStatus(ByVal CfgNumero As Integer) As Kernel7x.SReleStatus
        Select Case CfgNumero
            Case 0 : Return Kernel7x.SReleStatus.crsDesativado
            Case 1 : Return Kernel7x.SReleStatus.crsSirene
            Case 2 : Return Kernel7x.SReleStatus.crsSomenteEntrada
            Case 3 : Return Kernel7x.SReleStatus.crsSomenteSaida
            Case 4 : Return Kernel7x.SReleStatus.crsOutros
            Case 5 : Return Kernel7x.SReleStatus.crsListaAcesso
            Case 6 : Return Kernel7x.SReleStatus.crsPictogramaCofre
            Case Else : Return Kernel7x.SReleStatus.crsDesativado
        End Select
    End Function

    ''' <summary>
    ''' Returns -1 (True as a Short) when StringReles has "1" at Posicao, and 0 otherwise. Nothing
    ''' or a position past the end also gives 0, so for "0101" position 1 gives -1 and position 4
    ''' gives 0. A negative Posicao throws.
    ''' </summary>
    Private Function RetornaSensorRele(ByVal Posicao As Integer, ByVal StringReles As String) As Short
        If StringReles Is Nothing Then
            Return 0
        Else
            If Posicao >= StringReles.Length Then
                Return 0
            Else
                If StringReles.Chars(Posicao) = "1"c Then
                    Return -1
                Else
                    Return 0
                End If
            End If
        End If
    End Function

#End Region

End Class
