' Moves fingerprint templates between the equipment behind mKernel and the pessoas_digitais table,
' and checks or continuously captures fingerprints from a Suprema scanner. The four equipment
' operations share one shape. Unless ComunicandoServidor is set, they connect, refuse USB and wait
' for GPRS sync. They then run their kernel calls between BeginLargeTransfer and EndLargeTransfer
' on H7xThread, record any failure in a stuRESPOSTA_OFFLINE, and disconnect again. RecebeDigitais
' and EnviaDigitais walk the caller's list sorted by identifier and finger, retry each kernel call
' a few times with pauses, and cancel the rest of the batch at the first lasting failure. The
' Suprema methods share the manSuprema field: VerificaTemplateSuprema judges one template, while
' CapturaScannerSupremaContinuo starts a thread that raises TemplateInserida until
' mCancelar_Leitura_Continua is set.
Imports Galnelia.Comum.Equipamentos
Imports Galnelia.Comum.ScannersDigitais

Partial Public Class Henry7x
    Implements IEquipamentoOffline, IDisposable

#Region "Variáveis"

#End Region

#Region "Apagar Todas"
    ''' <summary>
    ''' Deletes every template on the equipment with one Bio_DelTemplateTodas call. DadosEquip is
    ''' copied into stuEQUIP first because the USB check below reads that field.
    ''' </summary>
    Public Function ApagarDigitaisTodas(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE
        Dim Resposta As New stuRESPOSTA_OFFLINE
        stuEQUIP = DadosEquip

        ' When ComunicandoServidor is set, this setup and the Desconectar at the end are both
        ' skipped, so the method neither opens nor closes the link itself.
        If Not Me.ComunicandoServidor Then
            If Me.Conectar() = False Then
                Resposta.ErroComunicacao = True

                ' versao_incorreta only chooses between a restart notice and the plain connection
                ' failure text; ErroComunicacao is already set either way.
                If Me.versao_incorreta Then
                    Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("O sistema teve que configurar o Windows para poder comunicar com o equipamento. Reinicie o sistema para que seja possível fazer a comunicação.")
                Else
                    Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível conectar com o equipamento")
                End If

                Return Resposta
            End If

            ' Templates are never handled over USB: the call ends here with an error before any
            ' kernel transfer starts.
            If stuEQUIP.TipoComunicacao = TipoComunicacao.USB Then
                Resposta.ErroComunicacao = True
                Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Não é possível manipular digitais via USB")
                Return Resposta
            End If

            ' A False from AguardaSincronia ends the call with a GPRS sync error before
            ' BeginLargeTransfer.
            If Me.AguardaSincronia = False Then
                Resposta.ErroComunicacao = True
                Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível sincronizar comunicação GPRS")
                Return Resposta
            End If
        End If

        Try
            Me.mKernel.BeginLargeTransfer(Me.H7xThread)

            ' On failure the kernel's last error code goes only to the log through GravaErro. The
            ' user message is assembled from separately translated words, each after the first
            ' lowercased.
            If Me.mKernel.Bio_DelTemplateTodas(Me.H7xThread) = False Then
                GravaErro(minhaSESSAO, New Exception("KernelLastError: " & Me.RetornaUltimoErro.ToString))
                Resposta.ErroComunicacao = True
                Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível apagar") & " " & minhaSESSAO.TraduzPalavra("todas").ToLower & " " & minhaSESSAO.TraduzPalavra("as").ToLower & " " & minhaSESSAO.TraduzPalavra("digitais").ToLower
            Else
                If ESPECIAL_PROC_SP = True Then
                End If
            End If

            Me.mKernel.EndLargeTransfer(Me.H7xThread)
        Catch ex As Exception
            ' Exceptions never reach the caller; they come back as ErroComunicacao with the
            ' exception text appended to a translated prefix.
            GravaErro(minhaSESSAO, ex)
            Resposta.ErroComunicacao = True
            Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " & minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try

        If Not Me.ComunicandoServidor Then
            Me.Desconectar()
        End If

        Return Resposta
    End Function
#End Region

#Region "Apagar Digitais"
    ''' <summary>
    ''' Deletes the templates whose codes are listed in ArrayDigitais, with one Bio_DelTemplate call
    ''' each. An empty array makes no kernel calls and returns a response with no error.
    ''' </summary>
    Public Function ApagarDigitais(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO, ByRef ArrayDigitais As String()) As stuRESPOSTA_OFFLINE
        Dim Resposta As New stuRESPOSTA_OFFLINE
        stuEQUIP = DadosEquip

        If Not Me.ComunicandoServidor Then
            If Me.Conectar() = False Then
                Resposta.ErroComunicacao = True

                If Me.versao_incorreta Then
                    Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("O sistema teve que configurar o Windows para poder comunicar com o equipamento. Reinicie o sistema para que seja possível fazer a comunicação.")
                Else
                    Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível conectar com o equipamento")
                End If

                Return Resposta
            End If

            If stuEQUIP.TipoComunicacao = TipoComunicacao.USB Then
                Resposta.ErroComunicacao = True
                Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Não é possível manipular digitais via USB")
                Return Resposta
            End If

            If Me.AguardaSincronia = False Then
                Resposta.ErroComunicacao = True
                Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível sincronizar comunicação GPRS")
                Return Resposta
            End If
        End If

        Try
            Me.mKernel.BeginLargeTransfer(Me.H7xThread)

            For ct As Integer = 0 To ArrayDigitais.Length - 1
                ' Codes containing a dash are skipped and are not reported as failures.
                If ArrayDigitais(ct).Contains("-") Then
                    Continue For
                End If
                ' The first code that fails to delete stops the loop. Codes before it stay
                ' deleted, later ones are not attempted, and the kernel text from RetornaErro is
                ' appended to the message.
                If Me.mKernel.Bio_DelTemplate(Me.H7xThread, ArrayDigitais(ct), True) = False Then
                    Resposta.ErroComunicacao = True
                    Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível apagar") & " " & minhaSESSAO.TraduzPalavra("as").ToLower & " " & minhaSESSAO.TraduzPalavra("digitais").ToLower
                    Resposta.MensagemErro &= vbCrLf & "Mensagem Kernel: " & Me.RetornaErro
                    Exit For
                End If

                If ESPECIAL_PROC_SP = True Then
                End If
            Next

            Me.mKernel.EndLargeTransfer(Me.H7xThread)

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            Resposta.ErroComunicacao = True
            Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " & minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try

        If Not Me.ComunicandoServidor Then
            Me.Desconectar()
        End If

        Return Resposta
    End Function
#End Region

#Region "RecebeDigitais"
    ''' <summary>
    ''' Reads each template listed in Lista from the equipment and stores it through
    ''' PessoasDigitais. Old records are removed either once per identifier or per row, as faxina
    ''' decides. The first template that cannot be read after five attempts cancels the remaining
    ''' rows, while rows already stored in this call are kept.
    ''' </summary>
    Public Function RecebeDigitais(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO, ByRef Lista As ScannersDigitais.DataTableListaDigitais) As stuRESPOSTA_OFFLINE
        Dim Resposta As New stuRESPOSTA_OFFLINE
        Dim Digitais As New PessoasDigitais(minhaSESSAO)
        Dim Consulta As New Consultas(minhaSESSAO)
        Dim MatIdentificador As String = ""
        Dim k As Integer
        Dim recebeuStr As String = Nothing
        Dim Digital As PessoasDigitais.stuDIGITAL
        Dim BinTemplate() As Byte
        Dim faxina As Boolean

        stuEQUIP = DadosEquip

        If Not Me.ComunicandoServidor Then
            If Me.Conectar() = False Then
                Resposta.ErroComunicacao = True

                If Me.versao_incorreta Then
                    Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("O sistema teve que configurar o Windows para poder comunicar com o equipamento. Reinicie o sistema para que seja possível fazer a comunicação.")
                Else
                    Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível conectar com o equipamento")
                End If

                Return Resposta
            End If

            If stuEQUIP.TipoComunicacao = TipoComunicacao.USB Then
                Resposta.ErroComunicacao = True
                Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Não é possível manipular digitais via USB")
                Return Resposta
            End If

            If Me.AguardaSincronia = False Then
                Resposta.ErroComunicacao = True
                Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível sincronizar comunicação GPRS")
                Return Resposta
            End If
        End If

        Try

            Me.mKernel.BeginLargeTransfer(Me.H7xThread)
            ' Sorting by n_identificador keeps each identifier's rows adjacent, which the change
            ' test below relies on. If one identifier's rows were split, its cleanup would run
            ' again and delete records stored earlier in this same call.
            Lista.DefaultView.Sort = "n_identificador, dedo"

            Dim i As Integer
            Dim j As Integer

            For i = 0 To Lista.DefaultView.Count - 1
                RaiseEvent Mensagem(minhaSESSAO.TraduzPalavra("Recebendo") & " " & (i + 1).ToString & " " & minhaSESSAO.TraduzPalavra("de") & " " & Lista.DefaultView.Count.ToString)

                ' Runs once per identifier group because MatIdentificador starts empty and changes
                ' only here; faxina keeps its value for the rest of the group.
                If MatIdentificador <> Lista.DefaultView.Item(i)("n_identificador").ToString Then
                    MatIdentificador = Lista.DefaultView.Item(i)("n_identificador").ToString

                    ' faxina is True when the identifier already has a Henry7x record. Then every
                    ' UniON or Henry7x record of that identifier is deleted once here, and the
                    ' per-row delete further down is skipped for the whole group.
                    If Consulta.TemRegistros("select id from pessoas_digitais where matricula_digital = '" & MatIdentificador.Replace("'", "''") & "' and tipo_biometria = " & CInt(TiposBiometrias.Henry7x), 1) Then
                        faxina = True
                    Else
                        faxina = False
                    End If

                    If faxina Then
                        Using RegistrosDigStr As DataTable = Consulta.RetornaTabela("select id from pessoas_digitais where matricula_digital = '" & MatIdentificador.Replace("'", "''") & "' and tipo_biometria in (" & CInt(TiposBiometrias.UniON) & ", " & CInt(TiposBiometrias.Henry7x) & ")", 0, False)
                            For Each regDigStr As DataRow In RegistrosDigStr.Rows
                                Digitais.ExcluirDigital(CInt(regDigStr("id")))
                            Next
                        End Using
                    End If
                End If

                ' Up to five reads, with a one-second pause after each empty reply; a nonempty
                ' string ends the retries, so the worst case adds about five seconds per template.
                For k = 1 To 5
                    recebeuStr = Me.mKernel.Bio_RecTemplate(Me.H7xThread, Lista.DefaultView.Item(i)("template_codigo").ToString)

                    If IsNothing(recebeuStr) OrElse recebeuStr.Length = 0 Then
                        Threading.Thread.Sleep(1000)
                    Else
                        Exit For
                    End If
                Next

                ' Still empty after the retries, the reply cancels every remaining row through
                ' Exit For.
                If IsNothing(recebeuStr) OrElse recebeuStr.Length = 0 Then
                    Resposta.ErroComunicacao = True
                    Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro ao receber a digital") & " '" & Lista.DefaultView.Item(i)("template_codigo").ToString & "'. " & minhaSESSAO.TraduzPalavra("O recebimento foi cancelado")
                    Resposta.MensagemErro &= vbCrLf & minhaSESSAO.TraduzPalavra("Mensagem") & " Kernel: " & Me.RetornaErro
                    Exit For
                Else
                    ' When the group had no up-front cleanup, each row's template code is passed
                    ' to ExcluirDigital before its IncluirDigital.
                    If faxina = False Then
                        Digitais.ExcluirDigital(Lista.DefaultView.Item(i)("template_codigo").ToString)
                    End If

                    Digital = New PessoasDigitais.stuDIGITAL
                    ' pessoa_id may be DBNull, in which case PessoaID keeps the structure's
                    ' default.
                    If Not IsDBNull(Lista.DefaultView.Item(i)("pessoa_id")) Then Digital.PessoaID = Lista.DefaultView.Item(i)("pessoa_id")
                    Digital.MatriculaDigital = Lista.DefaultView.Item(i)("n_identificador").ToString
                    Digital.TemplateCodigo = Lista.DefaultView.Item(i)("template_codigo").ToString
                    Digital.Master = Lista.DefaultView.Item(i)("master")
                    Digital.Panico = Lista.DefaultView.Item(i)("panico")
                    ' The finger column holds a letter, turned into a zero-based index by its
                    ' character code: 'A' (65) gives 0, 'C' (67) gives 2.
                    Digital.Dedo = Asc(Lista.DefaultView.Item(i)("dedo").ToString) - 65

                    ' The array gets length minus four elements and is filled from character 4 on,
                    ' dropping the first four characters. A 404-character reply therefore gives a
                    ' 400-byte template built from characters 4 to 403, each turned back into a
                    ' byte by Asc.
                    ReDim BinTemplate(recebeuStr.Length - 5)

                    For j = 0 To BinTemplate.Length - 1
                        BinTemplate(j) = Asc(recebeuStr.Chars(j + 4))
                    Next

                    Digital.Template = BinTemplate
                    Digital.TipoBiometria = CShort(Lista.DefaultView.Item(i)("tipo_biometria"))
                    Digitais.IncluirDigital(Digital)
                End If
            Next

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            Resposta.ErroComunicacao = True
            Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " & minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try

        ' This sits after the Try, so the large transfer is ended even when the loop threw.
        Me.mKernel.EndLargeTransfer(Me.H7xThread)

        If Not Me.ComunicandoServidor Then
            Me.Desconectar()
        End If

        Return Resposta
    End Function
#End Region

#Region "Enviar Digitais"
    ''' <summary>
    ''' Sends each template listed in Lista, loaded from pessoas_digitais by template code, to the
    ''' equipment. Before the first finger of each identifier and master combination, that user's
    ''' existing template is deleted from the equipment. Each row's template is then wrapped into a
    ''' send command by the Kernel7x.Hamster object and transmitted with retries, once the equipment
    ''' reports free space.
    ''' </summary>
    Public Function EnviaDigitais(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO, ByRef Lista As ScannersDigitais.DataTableListaDigitais) As stuRESPOSTA_OFFLINE
        Dim Resposta As New stuRESPOSTA_OFFLINE
        Dim k As Integer
        Dim templateCod As String
        Dim TemplateCodigo As String
        Dim dedo As Byte
        Dim EnvCom As String
        Dim n As Integer
        Dim template As Byte()
        Dim TemplateStr As String
        Dim tb As DataTable

        Dim strTemplate As New System.Text.StringBuilder
        Dim ObjKernel As Kernel7x.Hamster
        Dim ObjKernelCLSID As New Guid("59F7BAB9-F192-4681-A756-5C5D75B16410")

        Dim Consulta As New Consultas(minhaSESSAO)

        Dim Master As Boolean
        Dim ref_CID As String
        ' ObjKernel only builds the send command strings through EscreveComandoTemplate; every
        ' transfer goes through mKernel.
        ObjKernel = CreateObject("Kernel7x.Hamster")

        ' ref_CID and Master hold the previous row's identifier and master flag; starting at empty
        ' and False makes the first row count as a change for any nonempty identifier.
        ref_CID = ""
        Master = False
        stuEQUIP = DadosEquip
        Dim dv As DataView

        If Not Me.ComunicandoServidor Then
            If Me.Conectar() = False Then
                Resposta.ErroComunicacao = True

                If Me.versao_incorreta Then
                    Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("O sistema teve que configurar o Windows para poder comunicar com o equipamento. Reinicie o sistema para que seja possível fazer a comunicação.")
                Else
                    Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível conectar com o equipamento")
                End If

                Return Resposta
            End If

            If stuEQUIP.TipoComunicacao = TipoComunicacao.USB Then
                Resposta.ErroComunicacao = True
                Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Não é possível manipular digitais via USB")
                Return Resposta
            End If

            If Me.AguardaSincronia = False Then
                Resposta.ErroComunicacao = True
                Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível sincronizar comunicação GPRS")
                Return Resposta
            End If
        End If

        Try
            Me.mKernel.BeginLargeTransfer(Me.H7xThread)

            dv = Lista.DefaultView
            dv.Sort = "n_identificador, dedo"
            Dim Quant As Integer = dv.Count - 1
            Dim b As Integer = 0

            '___________________________________________________________________________________________VARRENDO OS REGISTROS______________________________________________
            While b <= Quant
                RaiseEvent Mensagem(minhaSESSAO.TraduzPalavra("Enviando") & " " & (b + 1).ToString & " " & minhaSESSAO.TraduzPalavra("de") & " " & dv.Count.ToString)

                'Pegando Template
                tb = Consulta.RetornaTabela("select template from pessoas_digitais where template_codigo = '" & dv.Item(b)("template_codigo").ToString.Replace("'", "''") & "' and (tipo_biometria is null or tipo_biometria in (" & CInt(TiposBiometrias.Henry7x) & ", " & CInt(TiposBiometrias.UniON) & "))", 0, False)

                ' Only the first matching row is used. If no stored template matches the code,
                ' Rows(0) throws and the Catch ends the whole batch with the unexpected-error
                ' message.
                template = tb.Rows(0).Item(0)
                ' The builder is reused for every row, so it is emptied before each template.
                strTemplate.Length = 0

                ' Each stored byte becomes one character through Chr, the reverse of the Asc step
                ' in RecebeDigitais, without re-adding the four leading characters that method
                ' drops.
                For f As Integer = 0 To template.Length - 1
                    strTemplate.Append(Chr(template(f)))
                Next

                TemplateStr = strTemplate.ToString

                tb.Dispose()

                ' Same letter-to-index conversion as in RecebeDigitais: 'B' gives 1.
                dedo = Asc(CStr(dv.Item(b)("dedo"))) - 65

                'Se o MatIdentificador ou Master da digital da vez, forem diferentes do da ultima digital.
                If ref_CID <> CStr(dv.Item(b)("n_identificador")) Or Master <> CBool(dv.Item(b)("master")) Then

                    ' The code to delete is derived from the identifier, the finger of the group's
                    ' first row and the master flag. Later rows of the same group skip this block,
                    ' so fingers just sent are not deleted again.
                    templateCod = RetornaTemplateCodigo7x(dv.Item(b)("n_identificador").ToString, dedo, CBool(dv.Item(b)("master")))

                    'DELETANDO PARCEIRA
                    If mKernel.Bio_UsuarioExiste(Me.H7xThread, templateCod) Then
                        k = 1

                        ' Deletion is tried at most five times with three-second pauses. k reaches
                        ' 6 only when all five fail, after up to fifteen seconds of waiting, and
                        ' that cancels the whole send.
                        Do While k <= 5
                            If Me.mKernel.Bio_DelTemplate(Me.H7xThread, templateCod, False) = True Then
                                If ESPECIAL_PROC_SP = True Then
                                End If

                                Exit Do
                            End If

                            System.Threading.Thread.Sleep(3000)
                            k += 1
                        Loop

                        If k = 6 Then
                            Resposta.ErroComunicacao = True
                            Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro ao apagar as digitais do") & " " & minhaSESSAO.RetornaNomeCampo("CONFIG_Nome_Pessoas_NIdentificador", "Nº Provisório") & " '" & CStr(dv.Item(b)("n_identificador")) & "'. " & minhaSESSAO.TraduzPalavra("O envio foi cancelado")
                            Resposta.MensagemErro &= vbCrLf & minhaSESSAO.TraduzPalavra("Mensagem") & " Kernel: " & Me.RetornaErro
                            Exit While
                        End If
                    End If

                    ' Reached after a successful delete or when no such user existed; the next row
                    ' of the same group then skips the delete.
                    ref_CID = dv.Item(b)("n_identificador")
                    Master = dv.Item(b)("master")

                End If

                ' With ESPECIAL_PROC_SP the identifier is converted by RetornaCIDProcSP before it
                ' goes into the send command; otherwise it is used as is.
                If ESPECIAL_PROC_SP = True Then
                    TemplateCodigo = Me.RetornaCIDProcSP(dv.Item(b)("n_identificador"))
                Else
                    TemplateCodigo = dv.Item(b)("n_identificador")
                End If

                'tem que enviar sempre, porque sao dedos diferentes
                'Montando String de Envio
                EnvCom = ObjKernel.EscreveComandoTemplate(TemplateStr, TemplateCodigo, CBool(dv.Item(b)("master")))

                n = 0

                ' Free capacity is polled up to five times with one-second pauses; n stays 0 only
                ' if all five reads return zero.
                For k = 1 To 5
                    n = Me.mKernel.Bio_UsuariosQuantLivre(Me.H7xThread)

                    If n = 0 Then
                        System.Threading.Thread.Sleep(1000)
                    Else
                        Exit For
                    End If
                Next

                'Se não tiver espaço, cancela o envio
                If n = 0 Then
                    Resposta.ErroComunicacao = True
                    Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Não há mais espaço no equipamento para enviar a digital") & " '" & dv.Item(b)("n_identificador").ToString & "'. " & minhaSESSAO.TraduzPalavra("O envio foi cancelado")
                    Resposta.MensagemErro &= vbCrLf & minhaSESSAO.TraduzPalavra("Mensagem") & " Kernel: " & Me.RetornaErro
                    Exit While
                End If


                If ESPECIAL_PROC_SP = True Then
                    'esta operação com o CID eh vazia, pois o CID na hora de enviar vai ser utilizado o CID convertido, que eh diferente do CID comum 
                    'de outras platafomas, para o henry 7x
                    'o conversor do CID convertido recupera o CID original a partir do CID convertido. do jeito que estava estava guardando o CID convertido na 
                    'tabela de identificador, por isso dava erro, dizendo que o CID ja existia no banco

                End If

                'Envia do vetor da vez
                For k = 1 To 5
                    ' When all five attempts fail, the For leaves k at 6, which the check below
                    ' tests; a success exits with k between 1 and 5.
                    If Me.mKernel.Bio_EnvTemplate(Me.H7xThread, EnvCom) = False Then
                        System.Threading.Thread.Sleep(1000)
                    Else
                        Exit For
                    End If
                Next

                If k = 6 Then
                    Resposta.ErroComunicacao = True
                    Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro ao enviar a digital") & " '" & dv.Item(b)("n_identificador").ToString & "'. " & minhaSESSAO.TraduzPalavra("O envio foi cancelado")
                    Resposta.MensagemErro &= vbCrLf & minhaSESSAO.TraduzPalavra("Mensagem") & " Kernel: " & Me.RetornaErro
                    Exit While
                End If

                ' b advances only after a row is sent. Every failure leaves through Exit While, so
                ' rows after the failing one are never sent.
                b += 1
            End While

            'Deletando a view
            dv = Nothing

        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
            Resposta.ErroComunicacao = True
            Resposta.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " & minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try

        ' As in RecebeDigitais, this sits after the Try and also runs after an exception.
        Me.mKernel.EndLargeTransfer(Me.H7xThread)

        If Not Me.ComunicandoServidor Then
            Me.Desconectar()
        End If

        ObjKernel = Nothing
        Return Resposta
    End Function
#End Region

    ''' <summary>
    ''' Checks one captured template against a minimum quality and, when TemplateComparar is given,
    ''' against that earlier template through the Suprema matcher. Results reach the caller only
    ''' through Template.Falha and MensagemFalha, since Template is ByRef; nothing is set when every
    ''' check passes.
    ''' </summary>
    Public Sub VerificaTemplateSuprema(ByRef Template As ScannersDigitais.TemplateScanner, Optional ByVal TemplateComparar() As Byte = Nothing)
        Try
            Dim resultado As Boolean
            Dim _qualidade As Integer

            ' Manager and matcher are created on demand and set to Nothing at the end of every
            ' call.
            If IsNothing(manSuprema) Then manSuprema = New Suprema.UFScannerManager(Nothing)
            If IsNothing(mMatcher) Then mMatcher = New Suprema.UFMatcher

            If Me.manSuprema.Init() = Suprema.UFS_STATUS.UFS_OK Then
                'Antes de fazer qualquer coisa com a imagem, verifica a qualidade da digital
                Integer.TryParse(minhaSESSAO.LerConfig("Henry7x_Qualidade_Minima"), _qualidade)

                ' TryParse leaves 0 when the setting is missing or not a number, and 0 falls back
                ' to 70. A setting of "50" makes 50 the threshold, while "abc" or "0" both give
                ' 70.
                If _qualidade = 0 Then _qualidade = 70

                'Se a digital não tiver qualidade para ser verificada, marca a falha com a mensagem.
                If Template.Qualidade < _qualidade Then
                    Template.Falha = True
                    Template.MensagemFalha = minhaSESSAO.TraduzPalavra("A imagem capturada não é de boa qualidade. Por favor, tente posicionar o dedo no centro do scanner")
                ElseIf Template.Template Is Nothing Then
                    Template.Falha = True
                    Template.MensagemFalha = minhaSESSAO.TraduzPalavra("Houve um erro ao capturar a digital")
                ElseIf Not IsNothing(TemplateComparar) Then
                    ' Reached only when the quality passed and a template exists; a mismatch is
                    ' reported, while a match leaves Template unchanged.
                    mMatcher.Verify(TemplateComparar, TemplateComparar.Length, Template.Template, Template.Template.Length, resultado)

                    If Not resultado Then
                        Template.Falha = True
                        Template.MensagemFalha = minhaSESSAO.TraduzPalavra("Digital não é semelhante à última informada")
                    End If
                End If

                manSuprema.Uninit()
            Else
                Template.Falha = True
                Template.MensagemFalha = minhaSESSAO.TraduzPalavra("Não foi possível inicializar comunicação com o scanner")
            End If
        Catch ex As Exception
            Template.Falha = True
            Template.MensagemFalha = minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " & minhaSESSAO.TraduzPalavra("ao comunicar com o scanner")

            ' The Catch also calls Uninit so the scanner is uninitialised on the error path too; a
            ' failure there is ignored.
            Try
                manSuprema.Uninit()
            Catch ex2 As Exception

            End Try
        End Try

        Try
            mMatcher = Nothing
            manSuprema = Nothing
        Catch ex As Exception

        End Try

        ' The Suprema objects were just released, and GC.Collect runs a collection now instead of
        ' waiting for the runtime's next one.
        GC.Collect()
    End Sub

#Region "CapturaScannerSupremaContinuo"
    ''' <summary>
    ''' Returns True only after Init succeeds with at least one scanner attached and the capture
    ''' thread is started; any other outcome returns False and starts no thread.
    ''' </summary>
    Public Function CapturaScannerSupremaContinuo() As Boolean
        ' Cleared before the thread starts, so a cancel left from an earlier session does not stop
        ' the new loop at once.
        mCancelar_Leitura_Continua = False

        Try
            If manSuprema Is Nothing Then
                manSuprema = New Suprema.UFScannerManager(Nothing)
            End If

            If Me.manSuprema.Init() = Suprema.UFS_STATUS.UFS_OK And Me.manSuprema.Scanners.Count <> 0 Then
                trdCAPTURA_CONTINUA = New System.Threading.Thread(AddressOf ProcessaCapturaContinuoSuprema)
                trdCAPTURA_CONTINUA.Start()

                Return True
            End If
        Catch ex As Exception
            Try
                manSuprema.Uninit()
            Catch ex2 As Exception

            End Try
        End Try

        Return False
    End Function

    ''' <summary>
    ''' The capture thread: takes the first scanner and, until CancelaCapturaContinua, raises
    ''' TemplateInserida for every finger read, with its template and quality (Falha when no
    ''' template could be extracted). The scanner manager is uninitialised when it ends.
    ''' </summary>
    Private Sub ProcessaCapturaContinuoSuprema()
        ' The manager is copied to a local at the start, so the final Uninit acts on the manager
        ' this thread began with even if manSuprema is reassigned meanwhile.
        Dim gerenciador As Suprema.UFScannerManager = manSuprema
        Dim tamanho, qualidade As Integer

        Try
            mHamSuprema = gerenciador.Scanners(0)
            ' The flag is read only between captures, so a cancel takes effect after the current
            ' CaptureSingleImage returns.
            Do Until mCancelar_Leitura_Continua
                ' A failed capture raises no event; the loop simply tries again.
                If mHamSuprema.CaptureSingleImage() <> Suprema.UFS_STATUS.UFS_OK Then Continue Do

                Dim dados As New ScannersDigitais.TemplateScanner
                Dim template(UF_TEMPLATE_SIZE - 1) As Byte
                If mHamSuprema.Extract(template, tamanho, qualidade) = Suprema.UFS_STATUS.UFS_OK Then
                    ' The buffer is allocated at UF_TEMPLATE_SIZE and trimmed to the extracted
                    ' length, so a 384-byte extraction yields a 384-element array.
                    ReDim Preserve template(tamanho - 1)
                    dados.Template = template
                    dados.Qualidade = qualidade
                Else
                    dados.Falha = True
                    dados.MensagemFalha = minhaSESSAO.TraduzPalavra("Houve um erro ao capturar a digital")
                End If
                RaiseEvent TemplateInserida(dados)
            Loop
        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
        End Try

        Try
            gerenciador.Uninit()
        Catch ex As Exception

        End Try
    End Sub
#End Region
End Class
