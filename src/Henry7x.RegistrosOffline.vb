' Reads the access records stored on a device through mKernel, turning each one into a
' stuDADOSOFFLINE entry appended to ListaDadosOffline and into a line written through
' ArquivoDeBatidas, which is saved at the end. RecebeRegistrosOffline first connects and
' synchronises unless NaoConectar is set, asks for the record count, and then loops packet by
' packet: receive a packet, read how many records it holds, read each record, then delete the last
' packet on the device. Each kernel call sits in a loop that resets tentativas_gprs and
' _Ultimo_Erro_Kernel and stops when ContinuarTentando returns False. ListaDadosOffline keeps
' growing across calls until ApagaListaDadosOffline clears it, and RetornaListaDadosOffline hands
' it to callers.
Partial Public Class Henry7x
    Implements IEquipamentoOffline, System.IDisposable

    ''' <summary>
    ''' The return value only reports failure through ErroComunicacao and MensagemErro; the records
    ''' themselves go to ListaDadosOffline. With NaoConectar True the method neither connects nor
    ''' disconnects.
    ''' </summary>
    Public Function RecebeRegistrosOffline(DadosEquip As Equipamentos.stuEQUIPAMENTO, Optional NaoConectar As Boolean = False) As stuRESPOSTA_OFFLINE Implements IEquipamentoOffline.RecebeRegistrosOffline
        Dim REtorno As New stuRESPOSTA_OFFLINE
        Dim Matricula As String = ""
        Dim NegadoI As Boolean
        Dim Dispositivo As Byte
        Dim FlagDispositivo As Boolean
        Dim MaoDupla As Boolean
        Dim Recebidos As Integer
        Dim SentidoGiro As Boolean
        Dim TipoNegado As Kernel7x.STipoNegado
        Dim DadosOffline As New stuDADOSOFFLINE
        Dim NSR As New ArquivoDeBatidas(minhaSESSAO)
        Dim Consultas As New Consultas(minhaSESSAO)
        Dim tabelaAux As DataTable
        Dim CodigoMVS As Byte
        Dim NumeroRelogio As Byte = 0
        Dim EventoMRP As Byte
        Dim NumeroEquip As Integer
        Dim Data As DateTime
        Dim FlagRegistro As Kernel7x.SFlagRegistro
        Dim PacoteRecebido As Boolean
        ' Both labels are translated once here and used as the event text for button records in
        ' the loop.
        Dim dtConfirm As String = minhaSESSAO.TraduzPalavra("Confirmacao Giro Online", False, False)
        Dim dtEventoBotao As String = minhaSESSAO.TraduzPalavra("Evento Botao", False, False)
        Dim TipoDado As String

        ' From here on the method reads the equipment through the field stuEQUIP, except for the
        ' Tipo 4/7 check, which reads DadosEquip (same value).
        stuEQUIP = DadosEquip


        If Not NaoConectar Then
            If Not Conectar() Then
                REtorno.ErroComunicacao = True
                If versao_incorreta Then
                    REtorno.MensagemErro = minhaSESSAO.TraduzPalavra("O sistema teve que configurar o Windows para poder comunicar com o equipamento. Reinicie o sistema para que seja possível fazer a comunicação.", False, False)
                Else
                    REtorno.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível conectar com o equipamento", False, False)
                End If
                Return REtorno
            End If

            If Not AguardaSincronia() Then
                REtorno.ErroComunicacao = True
                REtorno.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível sincronizar comunicação GPRS", False, False)
                Return REtorno
            End If
        Else
            ' Without connecting, only stuC7X is rebuilt from the stored configuration, because
            ' Leitor1 and Leitor3 are read while converting records.
            stuC7X = RetornaConfigEquipamento(stuEQUIP.Config)
        End If


        Dim QTRegs As Integer
        Dim FonteEntrada As Kernel7x.SFonteEntrada

        ' Paired with EndLargeTransfer after the Try block, so the transfer is closed even when an
        ' exception was caught.
        mKernel.BeginLargeTransfer(H7xThread)
        Try

            tentativas_gprs = 0
            Do
                _Ultimo_Erro_Kernel = 0
                QTRegs = mKernel.RecebeQtRegistros(H7xThread)
                ' A count of 0 or less is asked again as long as ContinuarTentando allows.
                If QTRegs > 0 Then Exit Do
                If Not ContinuarTentando() Then Exit Do
            Loop

            If QTRegs > 0 Then

                RaiseEvent Mensagem(QTRegs.ToString & " " & minhaSESSAO.TraduzPalavra("registros", False, False).ToLower & " " & minhaSESSAO.TraduzPalavra("para receber", False, False))

                Do

                    tentativas_gprs = 0
                    Do
                        _Ultimo_Erro_Kernel = 0
                        PacoteRecebido = mKernel.RecebePacote(H7xThread)
                        If Not ContinuarTentando() Then Exit Do
                        ' A kernel error code of 12 also ends the retries, and PacoteRecebido
                        ' keeps the result of the last attempt.
                        If _Ultimo_Erro_Kernel = 12 Then Exit Do
                    Loop

                    ' No packet ends the outer loop; this is the normal way out once the device
                    ' has nothing left.
                    If Not PacoteRecebido Then Exit Do

                    ' Lets the UI process pending messages between packets.
                    System.Windows.Forms.Application.DoEvents()

                    ' Recebidos counts only the records of the current packet.
                    Recebidos = 0

                    tentativas_gprs = 0
                    Do
                        _Ultimo_Erro_Kernel = 0
                        QTRegs = mKernel.QuantRegsColetados(H7xThread)
                        If QTRegs > 0 Then Exit Do
                        If Not ContinuarTentando() Then Exit Do
                    Loop

                    ' If the count stayed at 0 or below, no record is read, but the packet is
                    ' still deleted further down.
                    Do While Recebidos < QTRegs

                        ' Tipo 9 uses the extended read, which also fills NumeroRelogio and
                        ' EventoMRP; other types leave NumeroRelogio at its previous value.
                        If stuEQUIP.Tipo = 9 Then
                            mKernel.RegistroOffExt(H7xThread, CodigoMVS, Dispositivo, Matricula, Data, FlagRegistro, SentidoGiro, MaoDupla, FonteEntrada, FlagDispositivo, NegadoI, TipoNegado, NumeroRelogio, EventoMRP)
                        Else
                            mKernel.RegistroOff(H7xThread, CodigoMVS, Dispositivo, Matricula, Data, FlagRegistro, SentidoGiro, MaoDupla, FlagDispositivo, NegadoI, FonteEntrada, TipoNegado)
                        End If

                        ' For Tipo 4 or 7 a reader configured as 3 forces the exit direction: a
                        ' badge read with Leitor1 = 3 sets SentidoGiro True, so the record becomes
                        ' Saida whatever the device reported.
                        If DadosEquip.Tipo = 4 Or DadosEquip.Tipo = 7 Then
                            If FonteEntrada = Kernel7x.SFonteEntrada.cfeCracha Then
                                If stuC7X.Leitor1 = 3 Then
                                    SentidoGiro = True
                                End If
                            ElseIf FonteEntrada = Kernel7x.SFonteEntrada.cfeDigital11 Or FonteEntrada = Kernel7x.SFonteEntrada.cfeDigital1N Then
                                If stuC7X.Leitor3 = 3 Then
                                    SentidoGiro = True
                                End If
                            End If
                        End If

                        With DadosOffline
                            .Data = Data.Date
                            .Funcao = Dispositivo
                            ' The timestamp is split, with Data keeping only the date and Hora a
                            ' 24-hour string such as 14:05:09.
                            .Hora = Data.ToString("HH:mm:ss")
                            If stuEQUIP.Tipo = 9 Then
                                ' For Tipo 9 the record's equipment is found among those under
                                ' this controller whose codigo equals NumeroRelogio, e.g. 3
                                ' matches codigo '3'. With no match the ID is 0, the code is empty
                                ' and NumeroEquip is 0.
                                tabelaAux = Consultas.RetornaTabela("select id, codigo from equipamentos where controlador_id = " & stuEQUIP.ID.ToString & " and codigo = '" & NumeroRelogio.ToString & "'", 0, False)
                                If tabelaAux.Rows.Count <> 0 Then
                                    .EquipamentoID = CInt(tabelaAux.Rows(0)("id"))
                                    .EquipamentoCodigo = tabelaAux.Rows(0)("codigo").ToString
                                    NumeroEquip = NumeroRelogio
                                Else
                                    .EquipamentoID = 0
                                    .EquipamentoCodigo = ""
                                    NumeroEquip = 0
                                End If
                                tabelaAux.Dispose()
                            Else
                                .EquipamentoID = stuEQUIP.ID
                                .EquipamentoCodigo = stuEQUIP.Codigo
                                ' A non-numeric Codigo makes CInt throw, which ends the transfer
                                ' through the Catch block.
                                NumeroEquip = CInt(stuEQUIP.Codigo)
                            End If
                            .Matricula = Matricula
                            If SentidoGiro Then
                                .TipoRegistro = TiposRegistroAcesso.Saida
                            Else
                                .TipoRegistro = TiposRegistroAcesso.Entrada
                            End If
                            .Negado = NegadoI

                            Dim GirarEmEntrada As Integer = 0

                            ' The turnstile confirmation is only demanded when both Catraca and
                            ' ControlarGiro are set. Then Confirmado is True only for sfrGirou;
                            ' otherwise every record counts as confirmed.
                            If stuEQUIP.Catraca = True AndAlso stuEQUIP.ControlarGiro = True Then
                                GirarEmEntrada = 1
                            End If

                            If GirarEmEntrada Then
                                .Confirmado = If(FlagRegistro = Kernel7x.SFlagRegistro.sfrGirou, True, False)
                            Else
                                .Confirmado = True
                            End If

                            Dim TipoPeriferico As TiposPerifericos

                            ' Both biometric modes map to Biometria, and any source not listed
                            ' becomes Outros.
                            Select Case FonteEntrada
                                Case Kernel7x.SFonteEntrada.cfeCracha
                                    TipoPeriferico = TiposPerifericos.Barras
                                Case Kernel7x.SFonteEntrada.cfeDigital11
                                    TipoPeriferico = TiposPerifericos.Biometria
                                Case Kernel7x.SFonteEntrada.cfeDigital1N
                                    TipoPeriferico = TiposPerifericos.Biometria
                                Case Kernel7x.SFonteEntrada.cfeTeclado
                                    TipoPeriferico = TiposPerifericos.Teclado
                                Case Else
                                    TipoPeriferico = TiposPerifericos.Outros
                            End Select

                            .TipoPeriferico = TipoPeriferico
                            TipoPeriferico = TiposPerifericos.NaoInformado

                            ' Button records use the shorter InsereRegistro call, which carries a
                            ' translated text instead of the device and flag values. The text is
                            ' the online confirmation label on a turnstile and the button label
                            ' otherwise.
                            If FlagRegistro = Kernel7x.SFlagRegistro.sfrBotao Then
                                If stuEQUIP.Catraca Then
                                    TipoDado = dtConfirm
                                    DadosOffline.TipoEvento = TiposEventoRegsOffline.ConfirmacaoOnline
                                Else
                                    TipoDado = dtEventoBotao
                                    DadosOffline.TipoEvento = TiposEventoRegsOffline.Botoeira
                                End If
                                NSR.InsereRegistro(Matricula, DadosOffline.Data, DadosOffline.Hora, SentidoGiro, NumeroEquip, TipoDado)
                            Else
                                DadosOffline.TipoEvento = TiposEventoRegsOffline.RegistroOffline
                                NSR.InsereRegistro(Matricula, DadosOffline.Data, DadosOffline.Hora, SentidoGiro, NumeroEquip, Dispositivo, MaoDupla, NegadoI, DadosOffline.Confirmado, DadosOffline.TipoPeriferico)
                            End If

                        End With

                        ' The list is shared across calls, so entries from earlier runs stay ahead
                        ' of these ones.
                        ListaDadosOffline.Add(DadosOffline)
                        Recebidos = Recebidos + 1
                    Loop

                    If QTRegs > 0 Then
                        ' The count shown is the running size of ListaDadosOffline, not just this
                        ' packet's records.
                        RaiseEvent Mensagem(ListaDadosOffline.Count.ToString & " " & minhaSESSAO.TraduzPalavra("recebidos", False, False).ToLower)
                    End If

                    tentativas_gprs = 0
                    Do
                        _Ultimo_Erro_Kernel = 0
                        ' Deleting the packet is retried until ContinuarTentando returns False,
                        ' and then the next packet is requested.
                        Dim PacoteApagado As Boolean = mKernel.ApagaUltimoPacote(H7xThread)
                        If Not ContinuarTentando() Then Exit Do
                    Loop

                Loop

            ElseIf QTRegs <> 0 Then
                ' Reached only for a negative count; a count of 0 returns with no error and no
                ' records.
                REtorno.MensagemErro = minhaSESSAO.TraduzPalavra("Não foi possível conectar com o equipamento", False, False)
                REtorno.ErroComunicacao = True
            End If
        Catch ex As Exception
            ' Records read before the exception stay in ListaDadosOffline and in NSR, and NSR is
            ' still saved below.
            GravaErro(minhaSESSAO, ex)
            REtorno.ErroComunicacao = True
            REtorno.MensagemErro = minhaSESSAO.TraduzPalavra("Houve um erro inesperado", False, False) & " " &
                        minhaSESSAO.TraduzPalavra("na comunicação", False, False) & ": " & ex.Message
        End Try

        mKernel.EndLargeTransfer(H7xThread)

        ' The collected lines are written out after every outcome, including errors.
        NSR.SalvarArquivo()

        ' Disconnects only when this call opened the connection.
        If Not NaoConectar Then Desconectar(False)

        Return REtorno
    End Function

    Public Sub ApagaListaDadosOffline() Implements IEquipamentoOffline.ApagaListaDadosOffline
        ' Without this call, each RecebeRegistrosOffline run appends to the records already held.
        ListaDadosOffline.Clear()
    End Sub

    Public Function RetornaListaDadosOffline() As List(Of stuDADOSOFFLINE) Implements IEquipamentoOffline.RetornaListaDadosOffline
        ' Returns the field itself, so changes the caller makes to the list affect
        ' ListaDadosOffline.
        Return ListaDadosOffline
    End Function
End Class
