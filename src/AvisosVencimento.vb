' Manages the due-date warning settings and builds the warning text for one person's receivables.
' The five settings are written and read as strings through the session's configuration store, and
' every message builder rereads them. VerificaMensagemVencimento first maps a dependent to the
' account holder, unless showing dependents is disabled. It then looks for an unpaid overdue
' account that is still within its blocking tolerance, and only if none is found does it look for
' an unpaid account due within the configured number of days. Accounts not yet generated are
' merged into each query result as synthetic rows. Message placeholders <data:format> and <dias>
' are substituted before the text is returned.
Imports Galnelia.DBA

Public Class AvisosVencimento

    Private minhaSESSAO As Sessao

    Private Const CONFIG_Mostrar_Antes_Vencimento As String = "Mostrar_Antes_Vencimento"
    Private Const CONFIG_Msg_Antes_Vencimento As String = "Msg_Antes_Vencimento"
    Private Const CONFIG_Mostrar_Dentro_Tolerancia As String = "Mostrar_Dentro_Tolerancia"
    Private Const CONFIG_Msg_Dentro_Tolerancia As String = "Msg_Dentro_Tolerancia"
    Private Const CONFIG_Nao_Exibir_Dependentes As String = "Nao_Exibir_Dependentes"

    Public Sub New(ByVal DLLSessao As Sessao)

        minhaSESSAO = DLLSessao

    End Sub

    Public Sub SalvarConfigAvisosVencimento(ByVal dados As AvisosVencimento.stuCONFIG_AVISOS)

        Dim Database As IDBConnection = modPUBLICO.Cria_Database(minhaSESSAO)

        ' A day count of zero or less is saved as an empty string. On reading, TryParse fails and
        ' leaves 0, which disables the upcoming-due warning.
        minhaSESSAO.SalvarConfig(CONFIG_Mostrar_Antes_Vencimento, IIf(dados.ExibirDiasAntesVencimento > 0, dados.ExibirDiasAntesVencimento, "").ToString)
        ' Both custom messages pass through the connection's quote correction before being stored.
        ' Reading them back applies no reverse step.
        minhaSESSAO.SalvarConfig(CONFIG_Msg_Antes_Vencimento, Database.CorrigeAspasSQL(dados.MsgAntesVencimento))
        minhaSESSAO.SalvarConfig(CONFIG_Mostrar_Dentro_Tolerancia, dados.ExibirDentroTolerancia.ToString)
        minhaSESSAO.SalvarConfig(CONFIG_Msg_Dentro_Tolerancia, Database.CorrigeAspasSQL(dados.MsgDentroTolerancia))
        minhaSESSAO.SalvarConfig(CONFIG_Nao_Exibir_Dependentes, dados.NaoExibirDependentes.ToString)

    End Sub

    Public Function RetornaConfigAvisosVencimento() As AvisosVencimento.stuCONFIG_AVISOS

        Dim dados As New AvisosVencimento.stuCONFIG_AVISOS

        Integer.TryParse(minhaSESSAO.LerConfig(CONFIG_Mostrar_Antes_Vencimento), dados.ExibirDiasAntesVencimento)
        dados.MsgAntesVencimento = minhaSESSAO.LerConfig(CONFIG_Msg_Antes_Vencimento)
        ' Booleans are saved with Boolean.ToString and recognised only by an exact match with
        ' "True". A missing or differently cased value reads as False.
        dados.ExibirDentroTolerancia = minhaSESSAO.LerConfig(CONFIG_Mostrar_Dentro_Tolerancia).Equals("True")
        dados.MsgDentroTolerancia = minhaSESSAO.LerConfig(CONFIG_Msg_Dentro_Tolerancia)
        dados.NaoExibirDependentes = minhaSESSAO.LerConfig(CONFIG_Nao_Exibir_Dependentes).Equals("True")

        Return dados

    End Function

    ''' <summary>
    ''' Uses the short text, because VisualizadorAcessos is False. The Verde result is discarded.
    ''' </summary>
    Public Function VerificaMensagemVencimento(ByVal PessoaID As Integer) As String

        Return VerificaMensagemVencimento(PessoaID, False, False)

    End Function

    ''' <summary>
    ''' Returns an empty string when nothing applies or when the person is a dependent and
    ''' dependents are hidden. Verde is written only when VisualizadorAcessos is True: False for an
    ''' overdue account and True for an upcoming one. The overdue check takes precedence, and the
    ''' first qualifying account ends the search.
    ''' </summary>
    Public Function VerificaMensagemVencimento(ByVal PessoaID As Integer, ByVal VisualizadorAcessos As Boolean, ByRef Verde As Boolean) As String

        Dim stuConfigAviso As AvisosVencimento.stuCONFIG_AVISOS = RetornaConfigAvisosVencimento()
        Dim Consultas As Comum.Consultas = New Galnelia.Comum.Consultas(minhaSESSAO)
        Dim quantidadeDiasTolerancia As Integer
        Dim contaReceber_Vencimento As Date
        Dim sBloquear_Tolerancia As Boolean
        Dim vminhaMSG As String = String.Empty

        Dim sql As New System.Text.StringBuilder

        'Verifica se há o vinculo de dependentes e se não a exibição de dependentes está desabilitado.
        If Not EhAcademiaOuEstacionamentoNet(minhaSESSAO) Then

            sql.Length = 0
            sql.Append("select pd.pessoa_id from pessoas_dependentes pd where pd.dependente_id = ")
            sql.Append(PessoaID.ToString)

            Using dtVinculo As DataTable = Consultas.RetornaTabela(sql.ToString, 0, False)

                If dtVinculo.Rows.Count > 0 Then

                    If stuConfigAviso.NaoExibirDependentes Then
                        Return String.Empty
                    Else
                        ' Only the first holder row is used. From here on PessoaID refers to that
                        ' holder, so both account queries look at the holder's receivables.
                        PessoaID = dtVinculo.Rows(0).Item("pessoa_id")
                    End If

                End If

            End Using

        End If

        ' Overdue phase: the query returns accounts due before today in ascending order, so the
        ' oldest qualifying account produces the message.
        If stuConfigAviso.ExibirDentroTolerancia Then

            sql.Length = 0
            sql.Append("select c.vencimento, s.bloquear_acesso as sbloquear_acesso, s.bloquear_tolerancia as sbloquear_tolerancia, ")
            sql.Append("ps.usa_valores_especiais, ps.bloquear_acesso, ps.bloquear_tolerancia, c.quitado from contas_receber c ")
            sql.Append("inner join servicos s on c.servico_id = s.id ")
            sql.Append("left join pessoas_servicos ps on ps.pessoa_id = c.pessoa_id and ps.servico_id = c.servico_id ")
            sql.Append("where c.pessoa_id = ")
            sql.Append(PessoaID.ToString)
            sql.Append(" and c.vencimento < ")
            sql.Append(Consultas.DataSQL(Date.Now.Date))
            sql.Append(" order by c.vencimento")

            Using dtContas = Consultas.RetornaTabela(sql.ToString, 0, False)

                'NOMEIA POR PERÍODO, PARA OS SERVICOS QUE NAO GERAM CONTAS NESTE PERIODO
                sql.Length = 0
                ' The largest tolerance defined in either services or per-person services sets how
                ' far back ungenerated accounts are looked for. Otherwise an account skipped by
                ' generation could still be within some tolerance.
                sql.Append("select max(t.bloquear_tolerancia) as maior_tolerancia from (select bloquear_tolerancia from servicos union all select bloquear_tolerancia from pessoas_servicos) t")
                Dim maiorTolerancia As Integer = 0
                Using dtTolerancia As DataTable = Consultas.RetornaTabela(sql.ToString, 0, False)
                    If dtTolerancia.Rows.Count > 0 AndAlso Not dtTolerancia.Rows(0).Item("maior_tolerancia") Is DBNull.Value Then
                        maiorTolerancia = CInt(dtTolerancia.Rows(0).Item("maior_tolerancia"))
                    End If
                End Using
                ' The negative count makes TestaContasNaoGeradas search backwards. For example, a
                ' maximum tolerance of 5 covers today minus 5 days through today.
                TestaContasNaoGeradas(PessoaID, -maiorTolerancia, dtContas)

                For Each linha As DataRow In dtContas.Rows

                    ' Synthetic rows can fall on today, so the strictly-before-today test is
                    ' repeated here. It also excludes paid accounts, which the query does not
                    ' filter.
                    If Not CBool(linha("quitado")) And CDate(linha("vencimento")) < Date.Now.Date Then

                        contaReceber_Vencimento = CDate(linha("vencimento"))

                        ' When the person's service uses special values, its own blocking flag and
                        ' tolerance override those of the service.
                        If Not linha("usa_valores_especiais") Is DBNull.Value AndAlso CBool(linha("usa_valores_especiais")) Then
                            sBloquear_Tolerancia = IIf(linha("bloquear_acesso") Is DBNull.Value, False, linha("bloquear_acesso"))
                            quantidadeDiasTolerancia = IIf(linha("bloquear_tolerancia") Is DBNull.Value, 0, linha("bloquear_tolerancia"))
                        Else
                            sBloquear_Tolerancia = IIf(linha("sbloquear_acesso") Is DBNull.Value, False, linha("sbloquear_acesso"))
                            quantidadeDiasTolerancia = IIf(linha("sbloquear_tolerancia") Is DBNull.Value, 0, linha("sbloquear_tolerancia"))
                        End If

                        ' Warns only when blocking is enabled and the tolerance has not run out.
                        ' For example, an account due 10 days ago with tolerance 15 gives due+15 =
                        ' today+5, which is shown. With tolerance 5 it gives today−5, which is
                        ' skipped, and the loop moves on to the next account.
                        If sBloquear_Tolerancia And contaReceber_Vencimento.AddDays(quantidadeDiasTolerancia) >= Date.Now.Date Then
                            vminhaMSG = RetornaMensagemVencida(VisualizadorAcessos, Verde, contaReceber_Vencimento)
                            CorrigeMensagem(vminhaMSG, contaReceber_Vencimento)
                            Return vminhaMSG
                        End If

                    End If

                Next

            End Using

        End If

        ' Reached only when the overdue phase returned nothing.
        If stuConfigAviso.ExibirDiasAntesVencimento > 0 Then

            ' For a setting of 7, the window is today through today+7, both ends included.
            Dim DataFuturo = Date.Now.Date.AddDays(stuConfigAviso.ExibirDiasAntesVencimento)

            sql.Length = 0
            sql.Append("select c.vencimento, s.bloquear_acesso as sbloquear_acesso, s.bloquear_tolerancia as sbloquear_tolerancia, ")
            sql.Append("ps.usa_valores_especiais, ps.bloquear_acesso, ps.bloquear_tolerancia, c.quitado ")
            sql.Append("from contas_receber c ")
            sql.Append("inner join servicos s on c.servico_id = s.id ")
            sql.Append("left join pessoas_servicos ps on ps.pessoa_id = c.pessoa_id and ps.servico_id = c.servico_id ")
            sql.Append("where c.pessoa_id = ")
            sql.Append(PessoaID.ToString)
            sql.Append(" and c.vencimento >= ")
            sql.Append(Consultas.DataSQL(Date.Now.Date))
            sql.Append(" and c.vencimento <= ")
            sql.Append(Consultas.DataSQL(DataFuturo))
            sql.Append(" order by c.vencimento")

            Using dtContas = Consultas.RetornaTabela(sql.ToString, 0, False)

                'NOMEIA POR PERÍODO, PARA OS SERVICOS QUE NAO GERAM CONTAS NESTE PERIODO
                TestaContasNaoGeradas(PessoaID, stuConfigAviso.ExibirDiasAntesVencimento, dtContas)

                For Each linha As DataRow In dtContas.Rows

                    ' Synthetic rows are filtered by the same unpaid status and date window as the
                    ' query rows.
                    If Not CBool(linha("quitado")) And CDate(linha("vencimento")) >= Date.Now.Date And CDate(linha("vencimento")) <= DataFuturo Then

                        contaReceber_Vencimento = CDate(linha("vencimento"))

                        If Not linha("usa_valores_especiais") Is DBNull.Value AndAlso CBool(linha("usa_valores_especiais")) Then
                            sBloquear_Tolerancia = IIf(linha("bloquear_acesso") Is DBNull.Value, False, linha("bloquear_acesso"))
                        Else
                            sBloquear_Tolerancia = IIf(linha("sbloquear_acesso") Is DBNull.Value, False, linha("sbloquear_acesso"))
                        End If

                        ' For upcoming accounts only the blocking flag matters. Tolerance is not
                        ' considered.
                        If sBloquear_Tolerancia Then
                            vminhaMSG = RetornaMensagemAVencer(VisualizadorAcessos, Verde, contaReceber_Vencimento)
                            Return vminhaMSG
                        End If

                    End If

                Next

            End Using

        End If

        ' Still empty here, because every message path returns directly.
        Return vminhaMSG
    End Function

    ''' <summary>
    ''' Access-viewer mode always uses a fixed translated text with the full date. Otherwise it uses
    ''' the custom in-tolerance message, or falls back to "Vencido em" followed by day/month.
    ''' </summary>
    Private Function RetornaMensagemVencida(ByVal VisualizadorAcessos As Boolean, ByRef Verde As Boolean, ByVal data_vencimento As Date) As String

        Dim stuConfigAviso As AvisosVencimento.stuCONFIG_AVISOS = RetornaConfigAvisosVencimento()
        Dim vMSG As String

        If VisualizadorAcessos Then
            Verde = False
            vMSG = minhaSESSAO.TraduzPalavra("Você possui contas em aberto desde <data:dd/mm/yyyy>, consulte o setor financeiro.", False, False)
        Else

            If String.IsNullOrEmpty(stuConfigAviso.MsgDentroTolerancia) Then
                vMSG = minhaSESSAO.TraduzPalavra("Vencido em", False, False) & " <data:dd/mm>"
            Else
                vMSG = stuConfigAviso.MsgDentroTolerancia
            End If

        End If

        CorrigeMensagem(vMSG, data_vencimento)
        Return vMSG
    End Function

    ''' <summary>
    ''' Mirrors RetornaMensagemVencida for upcoming accounts. The viewer text also carries the
    ''' &lt;dias&gt; count.
    ''' </summary>
    Private Function RetornaMensagemAVencer(ByVal VisualizadorAcessos As Boolean, ByRef Verde As Boolean, ByVal data_vencimento As Date) As String

        Dim stuConfigAviso As AvisosVencimento.stuCONFIG_AVISOS = RetornaConfigAvisosVencimento()
        Dim vMSG As String

        If VisualizadorAcessos Then
            Verde = True
            vMSG = minhaSESSAO.TraduzPalavra("Próximo vencimento em <dias> dias, em <data:dd/mm/yyyy>.", False, False)
        Else
            If String.IsNullOrEmpty(stuConfigAviso.MsgAntesVencimento) Then
                vMSG = minhaSESSAO.TraduzPalavra("Vencimento", False, False) & " <data:dd/mm>"
            Else
                vMSG = stuConfigAviso.MsgAntesVencimento
            End If

        End If

        CorrigeMensagem(vMSG, data_vencimento)
        Return vMSG
    End Function

    ''' <summary>
    ''' Replaces only the first &lt;data:…&gt; and the first &lt;dias&gt; placeholder. The tags are
    ''' found case-insensitively, but the format text is used as written.
    ''' </summary>
    Private Sub CorrigeMensagem(ByRef msg As String, ByVal data As Date)

        Dim ini As Integer = msg.ToLower.IndexOf("<data:")

        If ini <> -1 Then

            Dim fim As Integer = msg.Substring(ini).IndexOf(">")

            If fim <> -1 Then
                fim += ini
                Dim formato As String = msg.Substring(ini + "<data:".Length, fim - (ini + "<data:".Length))
                ' In .NET format strings "m" means minutes, so every lowercase m becomes month.
                ' For example, "dd/mm/yyyy" becomes "dd/MM/yyyy", and an intended minute specifier
                ' is turned into a month as well.
                formato = formato.Replace("m", "M")
                ' The end index is relative to the substring, so ini was added to it above to get
                ' the absolute position of ">".
                msg = msg.Substring(0, ini) & data.ToString(formato) & msg.Substring(fim + 1)
            End If

        End If
        ' Se a mensagem contém <dias> insere os dias
        ' de acordo com a data do vencimento
        ini = msg.ToLower.IndexOf("<dias>")
        If ini <> -1 Then
            Dim fim As Integer = ini + "<dias>".Length
            ' Absolute day distance, so it works both ways. For example, a due date 3 days ahead
            ' gives "3", and one 2 days past gives "2".
            msg = msg.Substring(0, ini) & Math.Abs(Date.Now.Date.Subtract(data).Days).ToString & msg.Substring(fim)
        End If

    End Sub

    ''' <summary>
    ''' A negative QuantidadeDias searches from that many days back up to today, and a positive one
    ''' from today forward. Each projected account is appended as an unpaid row carrying the
    ''' service-level blocking values, with the per-person override turned off. dtCONTAS must
    ''' already have the column names produced by the caller's query aliases.
    ''' </summary>
    Private Sub TestaContasNaoGeradas(ByVal PessoaID As Integer, ByVal QuantidadeDias As Integer, ByRef dtCONTAS As DataTable)

        Dim ContasReceber As New Galnelia.Comum.ContasReceber(minhaSESSAO)
        Dim DataInicio_Vencimento As Date
        Dim DataFim_Vencimento As Date

        If QuantidadeDias < 0 Then
            DataInicio_Vencimento = Date.Now.Date.AddDays(QuantidadeDias)
            DataFim_Vencimento = Date.Now.Date
        Else
            DataInicio_Vencimento = Date.Now.Date
            DataFim_Vencimento = Date.Now.Date.AddDays(QuantidadeDias)
        End If

        Dim dtRetornaContasGerar = ContasReceber.RetornaContasGerar(PessoaID, False, DataInicio_Vencimento, DataFim_Vencimento)

        For Each ContaGerar As ContasReceber.stuCONTA_GERAR In dtRetornaContasGerar
            Dim nRow As DataRow = dtCONTAS.NewRow

            nRow("vencimento") = ContaGerar.ContaReceber.Vencimento
            nRow("sbloquear_acesso") = ContaGerar.BloquearAcesso
            nRow("sbloquear_tolerancia") = ContaGerar.BloquearTolerancia
            nRow("usa_valores_especiais") = False
            nRow("bloquear_acesso") = False
            nRow("bloquear_tolerancia") = 0
            nRow("quitado") = False

            dtCONTAS.Rows.Add(nRow)

        Next

    End Sub

End Class
