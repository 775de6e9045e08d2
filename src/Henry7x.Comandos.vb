Imports System.Text
Imports Kernel7x

Partial Public Class Henry7x
    Implements IEquipamentoOffline, IDisposable

    ''' <summary>
    ''' Pushes the idle, entry and exit display messages held in stuC7X to the device in one kernel
    ''' call. It returns a stuRESPOSTA_OFFLINE whose ErroComunicacao and MensagemErro describe the
    ''' first failure. The equipment data is stored in stuEQUIP before any connection is attempted.
    ''' </summary>
    Public Function EnviaMsgPadrao(ByVal DadosEquip As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE

        Dim retorno As stuRESPOSTA_OFFLINE = New stuRESPOSTA_OFFLINE()
        stuEQUIP = DadosEquip

        ' When ComunicandoServidor is set, the method neither connects nor disconnects and uses
        ' the link as the caller left it. Otherwise it opens its own connection here and closes it
        ' at the end.
        If ComunicandoServidor = False Then
            If Not Conectar() Then
                retorno.ErroComunicacao = True
                ' versao_incorreta chooses between the restart message and the plain connection
                ' message. Either way the method returns before touching the kernel.
                If Me.versao_incorreta Then
                    retorno.MensagemErro = Me.minhaSESSAO.TraduzPalavra("O sistema teve que configurar o Windows para poder comunicar com o equipamento. Reinicie o sistema para que seja possível fazer a comunicação.")
                Else
                    retorno.MensagemErro = Me.minhaSESSAO.TraduzPalavra("Não foi possível conectar com o equipamento")
                End If

                Return retorno
            End If

            ' AguardaSincronia runs only after a successful Conectar, and a False result returns
            ' before any kernel call.
            If Not AguardaSincronia() Then
                retorno.ErroComunicacao = True
                retorno.MensagemErro = Me.minhaSESSAO.TraduzPalavra("Não foi possível sincronizar comunicação GPRS")
                Return retorno
            End If

        End If

        Dim bOk As Boolean

        ' The stored style numbers become kernel enum values. The idle message accepts 0 to 2,
        ' while entry and exit accept 0 to 4. A number outside its range matches no Case and
        ' leaves the variable at the enum's default value. Example: MSGEntradaEstilo 4 sends
        ' cmeSaudacao, but MSGPadraoEstilo 4 matches nothing.
        Dim padrao, entrada, saida As Kernel7x.SMsgEstilo
        Try
            Select Case stuC7X.MSGPadraoEstilo
                Case 0 : padrao = Kernel7x.SMsgEstilo.cmeDesativada
                Case 1 : padrao = Kernel7x.SMsgEstilo.cmeDataHora
                Case 2 : padrao = Kernel7x.SMsgEstilo.cmePersonalizada
            End Select
            Select Case stuC7X.MSGEntradaEstilo
                Case 0 : entrada = Kernel7x.SMsgEstilo.cmeDesativada
                Case 1 : entrada = Kernel7x.SMsgEstilo.cmeMatricula
                Case 2 : entrada = Kernel7x.SMsgEstilo.cmeDataHora
                Case 3 : entrada = Kernel7x.SMsgEstilo.cmePersonalizada
                Case 4 : entrada = Kernel7x.SMsgEstilo.cmeSaudacao
            End Select
            Select Case stuC7X.MSGSaidaEstilo
                Case 0 : saida = Kernel7x.SMsgEstilo.cmeDesativada
                Case 1 : saida = Kernel7x.SMsgEstilo.cmeMatricula
                Case 2 : saida = Kernel7x.SMsgEstilo.cmeDataHora
                Case 3 : saida = Kernel7x.SMsgEstilo.cmePersonalizada
                Case 4 : saida = Kernel7x.SMsgEstilo.cmeSaudacao
            End Select

            ' One call carries all six text lines, each passed through Tira_Acentos first,
            ' together with the entry and exit display times. A False result is turned into a
            ' message by RetornaErro.
            bOk = mKernel.EnviaMsgPadrao(H7xThread,
                                         padrao,
                                         entrada,
                                         saida,
                                         Tira_Acentos(stuC7X.MSGPadraoLinha1),
                                         Tira_Acentos(stuC7X.MSGPadraoLinha2),
                                         Tira_Acentos(stuC7X.MSGEntradaLinha1),
                                         Tira_Acentos(stuC7X.MSGEntradaLinha2),
                                         Tira_Acentos(stuC7X.MSGSaidaLinha1),
                                         Tira_Acentos(stuC7X.MSGSaidaLinha2),
                                         Kernel7x.SMsgVisor.cmvPadrao,
                                         stuC7X.MSGEntradaTempo,
                                         stuC7X.MSGSaidaTempo)
            If Not bOk Then
                retorno.ErroComunicacao = True
                retorno.MensagemErro = Me.RetornaErro()
            End If
        Catch ex As Exception
            ' An exception is logged through GravaErro and reported as the translated generic text
            ' plus ex.Message, so the caller gets a response instead of the exception.
            GravaErro(Me.minhaSESSAO, ex)
            retorno.ErroComunicacao = True
            retorno.MensagemErro = Me.minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " & Me.minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try

        ' Runs after success and failure alike, closing only a connection that this method opened
        ' itself.
        If Not ComunicandoServidor Then Desconectar(False)

        Return retorno
    End Function

    ''' <summary>
    ''' Connects regardless of ComunicandoServidor, asks the kernel to remove the USB cartridge,
    ''' then disconnects. True means only that Conectar succeeded and nothing threw. The Boolean
    ''' from USB_Remove is kept in bRet but does not change the result.
    ''' </summary>
    Public Function DesconectarCartucho(ByVal DadosEquip As Equipamentos.stuEQUIPAMENTO) As Boolean
        stuEQUIP = DadosEquip

        Try
            If Not Conectar() Then
                Return False
            End If

            Dim bRet As Boolean = mKernel.USB_Remove()

            Desconectar(False)

            Return True

        Catch ex As Exception
            ' Any exception, including one from Conectar, gives False and is not logged.
            Return False
        End Try

    End Function

    Public Function RetornaVersaoKernel() As String

        ' When CriaKernel fails, the literal text "Não instalado" is returned in place of a
        ' version, without going through TraduzPalavra.
        If Not CriaKernel() Then Return "Não instalado"

        Return mKernel.Versao

    End Function

    ''' <summary>
    ''' Sets the device clock to this computer's local time. Cartridge (USB) communication is
    ''' refused before any connection is tried, so that path has nothing to close.
    ''' </summary>
    Public Function EnviaDataHora(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO) As stuRESPOSTA_OFFLINE Implements IEquipamentoOffline.EnviaDataHora

        Dim retorno As stuRESPOSTA_OFFLINE = New stuRESPOSTA_OFFLINE()
        stuEQUIP = DadosEquip

        If stuEQUIP.TipoComunicacao = TipoComunicacao.USB Then
            retorno.ErroComunicacao = True
            retorno.MensagemErro = Me.minhaSESSAO.TraduzPalavra("Não é possível enviar data e hora quando comunicando via cartucho")
            Return retorno
        End If

        If Not ComunicandoServidor Then
            If Not Conectar() Then
                retorno.ErroComunicacao = True
                If Me.versao_incorreta Then
                    retorno.MensagemErro = Me.minhaSESSAO.TraduzPalavra("O sistema teve que configurar o Windows para poder comunicar com o equipamento. Reinicie o sistema para que seja possível fazer a comunicação.")
                Else
                    retorno.MensagemErro = Me.minhaSESSAO.TraduzPalavra("Não foi possível conectar com o equipamento")
                End If

                Return retorno
            End If

            If Not AguardaSincronia() Then
                retorno.ErroComunicacao = True
                retorno.MensagemErro = Me.minhaSESSAO.TraduzPalavra("Não foi possível sincronizar comunicação GPRS")
                Return retorno
            End If

        End If

        Dim bOk As Boolean

        Try
            ' This retry pattern is shared by every kernel send in this file. tentativas_gprs is
            ' reset before the loop and _Ultimo_Erro_Kernel before each attempt, and
            ' ContinuarTentando decides whether to send again. bOk keeps only the outcome of the
            ' last attempt.
            Me.tentativas_gprs = 0
            While True
                Me._Ultimo_Erro_Kernel = 0

                ' Now is read on each attempt, so a retry sends the time of that retry.
                bOk = mKernel.EnviaDataHora(H7xThread, Now)

                If Not ContinuarTentando() Then Exit While
            End While

            If bOk Then
                retorno.ErroComunicacao = False
            Else
                retorno.ErroComunicacao = True
                retorno.MensagemErro = RetornaErro()
            End If

        Catch ex As Exception
            GravaErro(Me.minhaSESSAO, ex)

            retorno.ErroComunicacao = True
            retorno.MensagemErro = Me.minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " & Me.minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try

        If Not ComunicandoServidor Then Desconectar(False)

        Return retorno

    End Function

    ''' <summary>
    ''' Sends the device's access data in three stages inside one large transfer: the person access
    ''' list, then the distinct time periods, then the schedules built from those periods. Each
    ''' stage queues items with Add_* calls and then sends them. A failed stage jumps to Fecha_GPRS,
    ''' so the later stages are skipped. SomenteSemDigital, IgnorarBloqueados and SomenteMasters
    ''' narrow the people selected.
    ''' </summary>
    Public Function EnviarPessoasHorarios(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO, SomenteSemDigital As Boolean, IgnorarBloqueados As Boolean, Optional SomenteMasters As Boolean = False) As stuRESPOSTA_OFFLINE
        Dim temp As stuRESPOSTA_OFFLINE = New stuRESPOSTA_OFFLINE()
        Dim consultasBD As Consultas = New Consultas(Me.minhaSESSAO)
        stuEQUIP = DadosEquip

        If Not ComunicandoServidor Then
            If Not Conectar() Then
                temp.ErroComunicacao = True
                If Me.versao_incorreta Then
                    temp.MensagemErro = Me.minhaSESSAO.TraduzPalavra("O sistema teve que configurar o Windows para poder comunicar com o equipamento. Reinicie o sistema para que seja possível fazer a comunicação.")
                Else
                    temp.MensagemErro = Me.minhaSESSAO.TraduzPalavra("Não foi possível conectar com o equipamento")
                End If

                Return temp
            End If

            If Not AguardaSincronia() Then
                temp.ErroComunicacao = True
                temp.MensagemErro = Me.minhaSESSAO.TraduzPalavra("Não foi possível sincronizar comunicação GPRS")
                Return temp
            End If

        End If

        ' Paired with the EndLargeTransfer at Fecha_GPRS, which both the normal end and every GoTo
        ' Fecha_GPRS reach.
        mKernel.BeginLargeTransfer(Me.H7xThread)

        ' Holds level-to-schedule links for this equipment only. It is later filtered by one
        ' person's level, and only the first matching row is read.
        Dim vinculosNiveis As DataTable = consultasBD.RetornaTabela("select nivel_id, horario_id from niveis_itens where equipamento_id = " & stuEQUIP.ID.ToString())
        Dim horarios As DataTable

        ' Builds the list of schedules the device receives. For the ClubeNet and AcademiaNet
        ' system types, ids up to 2 are left out; otherwise only id 1 is. Ordering by id fixes
        ' each schedule's position: a person's n5pin is the index of their schedule in this table,
        ' and the schedules are sent later in this same order. Example: ids 3, 5 and 8 give id 5
        ' the index 1.
        If Me.minhaSESSAO.TipoSistema = TiposSistema.ServicodeComunicacaoOnlineClubeNet _
            Or Me.minhaSESSAO.TipoSistema = TiposSistema.ClubeNet _
            Or Me.minhaSESSAO.TipoSistema = TiposSistema.ServicodeComunicacaoOnlineAcademiaNet _
            Or Me.minhaSESSAO.TipoSistema = TiposSistema.AcademiaNet Then
            horarios = consultasBD.RetornaTabela("select horario_id as id from horarios_itens where horario_id > 2 group by horario_id order by horario_id")
        Else
            horarios = consultasBD.RetornaTabela("select horario_id as id from horarios_itens where horario_id <> 1 group by horario_id order by horario_id")
        End If

        Dim sql As StringBuilder = New StringBuilder()

        sql.Append("SELECT n_identificador, sem_digital, horario_id, estado, classificacao_id, ")
        sql.Append("master, h7x_configs, id FROM pessoas ")
        sql.Append("WHERE n_identificador is not null")

        If SomenteSemDigital Then
            sql.Append(" AND sem_digital = ")
            sql.Append(consultasBD.BooleanSQL(True))
        End If

        If IgnorarBloqueados Then
            sql.Append(" AND estado <> ")
            sql.Append(CType(TipoEstadoPessoa.Bloqueado, Integer))
        End If

        If SomenteMasters Then
            sql.Append(" AND master = ")
            sql.Append(consultasBD.BooleanSQL(True))
        End If

        ' Identifiers are ordered as numbers rather than as text.
        sql.Append(" ORDER BY cast(n_identificador as bigint)")

        Dim tbl As DataTable
        Try
            ' A failed query is logged and reported as an error opening the people table. The jump
            ' still ends the large transfer and disconnects.
            tbl = consultasBD.RetornaTabela(sql.ToString())
        Catch ex As Exception
            GravaErro(Me.minhaSESSAO, ex)
            temp.ErroComunicacao = True
            temp.MensagemErro = Me.minhaSESSAO.TraduzPalavra("Erro ao abrir tabela") & " " & Me.minhaSESSAO.TraduzPalavra("de").ToLower() & " " & Me.minhaSESSAO.TraduzPalavra("pessoas").ToLower()
            GoTo Fecha_GPRS
        End Try

        Try

            Dim i, j As Integer
            Dim n5pin As Byte
            Dim Autorizado As Kernel7x.SAcessoOffline

            Dim sem_biometria, mastersBool As Boolean

            Dim TipoAbribrigadoSemDigital As Boolean

            Dim config7x As Henry7x.Config7xPessoa

            Dim pessoas_negadas As Integer
            Dim pessoa_nivel_id As Integer

            For i = 0 To tbl.Rows.Count - 1

                ' n5pin is reset for each person. If their schedule id is not in horarios, no loop
                ' pass matches and the person is sent with index 0, the first schedule in the
                ' list.
                n5pin = 0

                ' Access follows the person's state: an Ativo person follows a schedule, a Livre
                ' person is always let through, and every other state is denied.
                If CType(tbl.Rows(i).Item("estado"), Byte) = CType(TipoEstadoPessoa.Ativo, Byte) Then
                    Autorizado = Kernel7x.SAcessoOffline.cafHorario
                    ' Schedule id 1 on a person means their schedule comes from their access level
                    ' on this equipment. A level with no link here denies access. A link to
                    ' schedule 1 grants free access. Any other linked schedule is looked up in
                    ' horarios like a person's own.
                    If CType(tbl.Rows(i)("horario_id"), Integer) = 1 Then
                        pessoa_nivel_id = RetornaNivelIDPorPessoaEquipamento(CType(tbl.Rows(i)("id"), Integer), DadosEquip.ID, Me.minhaSESSAO)
                        vinculosNiveis.DefaultView.RowFilter = "nivel_id = " & pessoa_nivel_id.ToString()
                        If vinculosNiveis.DefaultView.Count = 0 Then
                            Autorizado = Kernel7x.SAcessoOffline.cafNegado
                        ElseIf CType(vinculosNiveis.DefaultView(0).Item("horario_id"), Integer) = 1 Then
                            Autorizado = Kernel7x.SAcessoOffline.cafLiberado
                        Else
                            For j = 0 To horarios.Rows.Count - 1
                                If CType(vinculosNiveis.DefaultView(0).Item("horario_id"), Integer) = CType(horarios.Rows(j)("id"), Integer) Then
                                    ' CType to Byte throws an OverflowException for an index above
                                    ' 255, which the outer Catch reports as an unexpected error.
                                    n5pin = CType(j, Byte)
                                    Exit For
                                End If
                            Next
                        End If
                    Else
                        For j = 0 To horarios.Rows.Count - 1
                            If CType(tbl.Rows(i)("horario_id"), Integer) = CType(horarios.Rows(j)("id"), Integer) Then
                                n5pin = CType(j, Byte)
                                Exit For
                            End If
                        Next
                    End If
                ElseIf CType(tbl.Rows(i).Item("estado"), Byte) = CType(TipoEstadoPessoa.Livre, Byte) Then
                    Autorizado = Kernel7x.SAcessoOffline.cafLiberado
                Else
                    Autorizado = Kernel7x.SAcessoOffline.cafNegado
                End If

                ' The value sent is the negation of the sem_digital column, so a True column sends
                ' False.
                sem_biometria = Not CType(tbl.Rows(i)("sem_digital"), Boolean)
                mastersBool = CType(tbl.Rows(i)("master"), Boolean)
                ' Only classificacao_id 1 sets the last Add_ItemAcesso flag.
                If CType(tbl.Rows(i).Item("classificacao_id"), Integer) = 1 Then
                    TipoAbribrigadoSemDigital = True
                Else
                    TipoAbribrigadoSemDigital = False
                End If

                ' With IgnorarBloqueados, every denied person is skipped, not only the Bloqueado
                ' ones the SQL already removed. This includes other non-active states and people
                ' whose level has no link here. Each one is counted so the announced total
                ' excludes them.
                If IgnorarBloqueados And Autorizado = Kernel7x.SAcessoOffline.cafNegado Then
                    pessoas_negadas += 1
                    Continue For
                End If

                config7x = RetornaConfig7xPessoa(tbl.Rows(i).Item("h7x_configs"))

                ' The identifier is left-padded with zeros to 20 characters. Both dates are
                ' Date.MinValue, and the three relay flags come from h7x_configs through
                ' RetornaConfig7xPessoa.
                mKernel.Add_ItemAcesso(Me.H7xThread,
                                       CType(tbl.Rows(i)("n_identificador"), String).PadLeft(20, "0"c),
                                       n5pin,
                                       Autorizado,
                                       Date.MinValue,
                                       Date.MinValue,
                                       False,
                                       config7x.Rele1, config7x.Rele2, config7x.Rele3,
                                       sem_biometria,
                                       mastersBool,
                                       TipoAbribrigadoSemDigital)

            Next

            ' Each number in numeros_especiais that matches no n_identificador in the selected
            ' people is added with free access, schedule index 0, no relays, and only the last
            ' flag set.
            Using pessoas_num_especiais As DataTable = consultasBD.RetornaTabela("select numero from numeros_especiais")

                Dim pessoa As DataRow

                For Each pessoa In pessoas_num_especiais.Rows

                    tbl.DefaultView.RowFilter = "n_identificador = '" & pessoa.Item("numero").ToString() & "'"

                    If tbl.DefaultView.Count > 0 Then
                        Continue For
                    End If

                    ' After the For loop, i equals the number of people rows, because a VB For
                    ' leaves its counter one past the end. Each special number added here raises
                    ' that count.
                    i += 1

                    mKernel.Add_ItemAcesso(Me.H7xThread,
                                           pessoa.Item("numero").ToString.PadLeft(20, "0"c),
                                           0,
                                           Kernel7x.SAcessoOffline.cafLiberado,
                                           Date.MinValue,
                                           Date.MinValue,
                                           False,
                                           False,
                                           False,
                                           False,
                                           False,
                                           False,
                                           True)

                Next

            End Using

            vinculosNiveis.Dispose()
            tbl.Dispose()
            ' The announced count is people rows plus added special numbers minus skipped denials.
            ' Example: 10 rows, 2 skipped as denied and 3 new special numbers give 10 + 3 - 2 =
            ' 11.
            i = i - pessoas_negadas

            RaiseEvent Mensagem(Me.minhaSESSAO.TraduzPalavra("Enviando") _
                                & " " _
                                & i.ToString() _
                                & " " _
                                & Me.minhaSESSAO.TraduzPalavra("pessoas").ToLower() _
                                & "...")

            Me.tentativas_gprs = 0
            While True
                Me._Ultimo_Erro_Kernel = 0

                ' ErroComunicacao reflects the last attempt. A failure is explained by RetornaErro
                ' and skips both the periods and the schedules.
                temp.ErroComunicacao = Not mKernel.EnviaListaAcesso(Me.H7xThread)

                If Not ContinuarTentando() Then Exit While
            End While

            If temp.ErroComunicacao Then
                temp.MensagemErro = RetornaErro()
                GoTo Fecha_GPRS
            End If

            RaiseEvent Mensagem(Me.minhaSESSAO.TraduzPalavra("concluído").ToLower())

            Dim listaPeriodos As New Generic.List(Of SPeriodo)
            Dim periodo As SPeriodo
            Dim strPeriodos As New StringBuilder()

            ' All schedule items are read once, ordered by schedule and start, and then filtered
            ' per schedule. vtbl refers to this same table, so setting its RowFilter changes
            ' tblHorario's view.
            Dim tblHorario As DataTable = consultasBD.RetornaTabela("select horario_id, inicio, fim, seg, ter, qua, qui, sex, sab,  dom, fer from horarios_itens order by horario_id, inicio")

            Dim vtbl As DataTable
            Dim tot, min As Integer

            For i = 0 To horarios.Rows.Count - 1
                vtbl = tblHorario
                vtbl.DefaultView.RowFilter = "horario_id = " & CType(horarios.Rows(i).Item("id"), String)
                For j = 0 To vtbl.DefaultView.Count - 1
                    ' The same periodo variable is reused for every item, and every field is
                    ' assigned again on each pass before it is compared or queued.
                    periodo.Dias.Segunda = CType(vtbl.DefaultView(j).Item("seg"), Int16)
                    periodo.Dias.Terca = CType(vtbl.DefaultView(j).Item("ter"), Int16)
                    periodo.Dias.Quarta = CType(vtbl.DefaultView(j).Item("qua"), Int16)
                    periodo.Dias.Quinta = CType(vtbl.DefaultView(j).Item("qui"), Int16)
                    periodo.Dias.Sexta = CType(vtbl.DefaultView(j).Item("sex"), Int16)
                    periodo.Dias.Sabado = CType(vtbl.DefaultView(j).Item("sab"), Int16)
                    periodo.Dias.Domingo = CType(vtbl.DefaultView(j).Item("dom"), Int16)
                    periodo.Dias.Feriado = CType(vtbl.DefaultView(j).Item("fer"), Int16)
                    periodo.Horario = CType(vtbl.DefaultView(j).Item("inicio"), Date)
                    ' The length is Minutos(fim) minus Minutos(inicio), clamped because Tolerancia
                    ' is a Byte. Example: 270 becomes 255. A negative difference makes CType to
                    ' Byte throw an OverflowException.
                    min = Minutos(CType(vtbl.DefaultView(j).Item("fim"), String)) - Minutos(CType(vtbl.DefaultView(j).Item("inicio"), String))
                    If min > 255 Then min = 255
                    periodo.Tolerancia = CType(min, Byte)
                    ' Searches linearly for an equal period already queued. When none matches, tot
                    ' ends at listaPeriodos.Count, the index where the new period is then appended
                    ' and sent to the kernel. Either way tot is the period's index, so a period
                    ' shared by several schedules is sent once.
                    For tot = 0 To listaPeriodos.Count - 1
                        If (listaPeriodos(tot).Equals(periodo)) Then Exit For
                    Next
                    If (tot = listaPeriodos.Count) Then
                        listaPeriodos.Add(periodo)
                        mKernel.Add_Periodo(Me.H7xThread,
                                            periodo.Horario,
                                            periodo.Tolerancia,
                                            periodo.Dias.Domingo <> 0,
                                            periodo.Dias.Segunda <> 0,
                                            periodo.Dias.Terca <> 0,
                                            periodo.Dias.Quarta <> 0,
                                            periodo.Dias.Quinta <> 0,
                                            periodo.Dias.Sexta <> 0,
                                            periodo.Dias.Sabado <> 0,
                                            periodo.Dias.Feriado <> 0)
                    End If
                    ' Each schedule's entry lists its periods' 1-based positions as three digits
                    ' and is closed by a semicolon. Example: with two periods queued, a repeat of
                    ' the first adds "001" and a new one adds "003". A schedule with no items
                    ' still adds an empty segment, which keeps later positions aligned with n5pin.
                    strPeriodos.Append((tot + 1).ToString("000"))
                Next
                vtbl = Nothing
                strPeriodos.Append(";"c)
            Next i

            tblHorario.Dispose()
            horarios.Dispose()

            RaiseEvent Mensagem(Me.minhaSESSAO.TraduzPalavra("Enviando") _
                                & " " _
                                & listaPeriodos.Count.ToString() _
                                & " " _
                                & Me.minhaSESSAO.TraduzPalavra("períodos").ToLower() _
                                & "...")

            Me.tentativas_gprs = 0
            While True
                Me._Ultimo_Erro_Kernel = 0

                ' A failure here leaves the people already sent but skips the schedules.
                temp.ErroComunicacao = Not mKernel.EnviaPeriodos(Me.H7xThread)

                If Not ContinuarTentando() Then Exit While
            End While

            If temp.ErroComunicacao Then
                temp.MensagemErro = RetornaErro()
                GoTo Fecha_GPRS
            End If

            RaiseEvent Mensagem(Me.minhaSESSAO.TraduzPalavra("concluído").ToLower())

            Dim strHorarios() As String
            Dim id_horario As Integer
            ' Split leaves an empty string after the final semicolon, and the bound Length - 2
            ' skips it. One Add_Horario is made per schedule in horarios order, and i ends equal
            ' to that count for the message.
            strHorarios = strPeriodos.ToString().Split(";"c)

            For i = 0 To strHorarios.Length - 2
                mKernel.Add_Horario(Me.H7xThread, strHorarios(i), id_horario)
            Next

            RaiseEvent Mensagem(Me.minhaSESSAO.TraduzPalavra("Enviando") _
                                & " " _
                                & i.ToString() _
                                & " " _
                                & Me.minhaSESSAO.TraduzPalavra("horários").ToLower() _
                                & "...")

            Me.tentativas_gprs = 0
            While True
                Me._Ultimo_Erro_Kernel = 0

                temp.ErroComunicacao = Not mKernel.EnviaHorarios(Me.H7xThread)

                If Not ContinuarTentando() Then Exit While
            End While

            If temp.ErroComunicacao Then
                temp.MensagemErro = RetornaErro()
                GoTo Fecha_GPRS
            End If

            RaiseEvent Mensagem(Me.minhaSESSAO.TraduzPalavra("concluído").ToLower())

        Catch ex As Exception
            GravaErro(Me.minhaSESSAO, ex)
            temp.ErroComunicacao = True
            temp.MensagemErro = Me.minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " & Me.minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try

' The normal end and each GoTo on failure meet here. The large transfer is ended, and a connection
' opened by this method is closed.
Fecha_GPRS:
        mKernel.EndLargeTransfer(Me.H7xThread)

        If Not ComunicandoServidor Then Desconectar(False)

        Return temp
    End Function

    ''' <summary>
    ''' Reads every fingerprint user stored in the device and appends one row per user to the
    ''' caller's Lista, which is not cleared first. No error is reported, and nothing is added, when
    ''' the device reports no users or when all five listing attempts fail.
    ''' </summary>
    Public Function RecebeListaDigitais(ByRef DadosEquip As Equipamentos.stuEQUIPAMENTO, ByRef Lista As DataTableListaDigitais) As stuRESPOSTA_OFFLINE

        Dim TipoTempData As Byte
        Dim MasterBool As Boolean

        Dim ListaPessoas As String = ""
        Dim TemplateString As String = ""

        Dim retorno As stuRESPOSTA_OFFLINE = New stuRESPOSTA_OFFLINE()
        stuEQUIP = DadosEquip

        If Not ComunicandoServidor Then
            If Not Conectar() Then
                retorno.ErroComunicacao = True
                If Me.versao_incorreta Then
                    retorno.MensagemErro = Me.minhaSESSAO.TraduzPalavra("O sistema teve que configurar o Windows para poder comunicar com o equipamento. Reinicie o sistema para que seja possível fazer a comunicação.")
                Else
                    retorno.MensagemErro = Me.minhaSESSAO.TraduzPalavra("Não foi possível conectar com o equipamento")
                End If

                Return retorno
            End If

            ' The USB refusal comes after a successful connect and is checked only when this
            ' method handles the connection itself.
            If stuEQUIP.TipoComunicacao = TipoComunicacao.USB Then
                retorno.ErroComunicacao = True
                retorno.MensagemErro = Me.minhaSESSAO.TraduzPalavra("Não é possível manipular digitais via USB")
                Return retorno
            End If

            If Not AguardaSincronia() Then
                retorno.ErroComunicacao = True
                retorno.MensagemErro = Me.minhaSESSAO.TraduzPalavra("Não foi possível sincronizar comunicação GPRS")
                Return retorno
            End If

        End If

        Try

            mKernel.BeginLargeTransfer(Me.H7xThread)

            Dim quant As Integer = mKernel.Bio_UsuariosQuant(Me.H7xThread)

            ' A count of zero or less jumps straight to ending the transfer, and this is the only
            ' use of quant.
            If quant <= 0 Then GoTo fecha_GPRS

            Dim t As Integer
            'ao ativar esta estrutura, o kernel pode ler as digitais que estão em buffer na placa de rede
            For t = 1 To 5
                ' The first successful listing is read to its end and then leaves the For. A
                ' failed attempt moves on to the next one immediately.
                If mKernel.Bio_RecListaUsuarios(Me.H7xThread) Then

                    While True

                        ' ListaPessoas, TemplateString, TipoTempData and MasterBool are filled by
                        ' the call. An empty ListaPessoas after the call marks the end of the
                        ' list.
                        mKernel.Bio_GetUsuario(Me.H7xThread, ListaPessoas, TemplateString, TipoTempData, MasterBool)

                        If (ListaPessoas <> "") Then
                            ' The template type byte is stored as a letter by adding 65, so 0
                            ' gives "A" and 1 gives "B". Every row is recorded as FingerMatch,
                            ' with False as the fourth argument.
                            Lista.IncluirLinha(ListaPessoas,
                                               Chr(TipoTempData + 65),
                                               MasterBool,
                                               False,
                                               TemplateString,
                                               ScannersDigitais.TiposBiometrias.FingerMatch)
                        Else
                            Exit While
                        End If

                    End While

                    Exit For
                End If
            Next

        Catch ex As Exception
            GravaErro(Me.minhaSESSAO, ex)
            retorno.ErroComunicacao = True
            retorno.MensagemErro = Me.minhaSESSAO.TraduzPalavra("Houve um erro inesperado") & " " & Me.minhaSESSAO.TraduzPalavra("na comunicação") & ": " & ex.Message
        End Try

fecha_GPRS:
        ' Reached both after reading and on the zero-count jump. It ends the large transfer and
        ' closes a connection that this method opened.
        mKernel.EndLargeTransfer(Me.H7xThread)

        If Not ComunicandoServidor Then Desconectar(False)

        Return retorno

    End Function

End Class
