' Stores and reads one meal-reservation configuration and answers, for a person at a device,
' whether a meal reservation exists for the current time. AlterarConfigReservaRefeicao validates
' the settings, upserts them with their time ranges and copies them into the shared session.
' TemReservaRefeicao and the other checks read their settings from that session copy, not from the
' database. The check then goes either to the external database built from the saved connection
' settings (TemReservaPonto4) or to this application's own access events and ranges
' (TemReservaAcessoNet).
Imports System.Text

Public Class ReservasRefeicoes

#Region "Enumerados"
    ''' <summary>
    ''' Selects which check TemReservaRefeicao runs; any value other than PontoGalnelia4 goes to
    ''' TemReservaAcessoNet.
    ''' </summary>
    Public Enum TiposSistemaReserva As Byte
        PontoGalnelia4 = 0
        AcessoNet = 1
    End Enum

    ''' <summary>
    ''' Result of a save; ConsistirDados returns the first failing check, and only Ok lets
    ''' AlterarConfigReservaRefeicao write anything.
    ''' </summary>
    Public Enum ResultadoGravacaoReserva As Byte
        Ok = 0
        BancoServidorCaracsInvalidos = 1
        BancoNomeCaracsInvalidos = 2
        BancoUsuarioCaracsInvalidos = 3
        BancoSenhaCaracsInvalidos = 4
        ConfigCaracsInvalidos = 5
        UsuarioNaoEncontrado = 6
        SemFaixas = 7
    End Enum

    ''' <summary>
    ''' Decides how TemReservaPonto4 finds the employee in the external database: IdInterno uses the
    ''' external id directly, NumeroFolha looks it up by n_folha.
    ''' </summary>
    Public Enum TiposCampoIntegracao As Byte
        NumeroFolha = 0
        IdInterno = 1
    End Enum

    ''' <summary>
    ''' Only TemReservaPonto4 reads this; without ranges, HaReservaNoDia reads the reserva_refeicao
    ''' flag and every other value scans the punch columns.
    ''' </summary>
    Public Enum TiposTestesReserva As Byte
        HaReservaNoDia = 0
        HaMarcacaoNoDia = 1
        HaAcessoNoDia = 2
    End Enum
#End Region

#Region "Structs"
    ''' <summary>
    ''' Mirrors one row of importar_reservas plus the Faixas table; Faixas is only written on save
    ''' and is never filled by RecebeConfigReserva.
    ''' </summary>
    Public Structure stuRESERVA_REF
        Public Ativar As Boolean
        Public Sistema As TiposSistemaReserva
        Public BancoTipo As TiposBancoDeDados
        Public BancoServidor As String
        Public BancoNome As String
        Public BancoUsuario As String
        Public BancoSenha As String
        Public AtualizarPessoas As Boolean
        Public TipoTeste As TiposTestesReserva
        Public Config As String
        Public CampoIntegracao As TiposCampoIntegracao
        Public UsaFaixas As Boolean
        ''' <summary>
        ''' Rows must carry the columns ReservaInicio, ReservaFim, LiberacaoInicio, LiberacaoFim,
        ''' ProximoUtil, IdEquipamentosReserva and IdEquipamentosLiberacao, which
        ''' IncluirFaixasReservas reads by name.
        ''' </summary>
        Public Faixas As DataTable
    End Structure
#End Region

#Region "Variaveis Locais"
    ''' <summary>
    ''' Shared session; its DadosReservaRefeicoes must already hold the configuration before any
    ''' check or connection method runs, since none of them reloads it from the database.
    ''' </summary>
    Private _sessao As Sessao
#End Region

#Region "Construtor"
    ''' <summary>
    ''' ByRef only affects the caller's variable; the session object itself is shared with the
    ''' caller either way.
    ''' </summary>
    Public Sub New(ByRef sessaoAtual As Sessao)
        _sessao = sessaoAtual
    End Sub
#End Region

#Region "Altera / Trás Config Reserva Refeição"
    Public Function AlterarConfigReservaRefeicao(dados As stuRESERVA_REF) As ResultadoGravacaoReserva
        ' Validation runs before any database access, so a rejected configuration leaves both the
        ' table and the session unchanged.
        Dim resultadoGravacao As ResultadoGravacaoReserva = ConsistirDados(dados)

        If resultadoGravacao <> ResultadoGravacaoReserva.Ok Then
            Return resultadoGravacao
        Else
            Dim objDatabase As Galnelia.DBA.IDBConnection = modPUBLICO.Cria_Database(_sessao)

            ' The table is kept at a single row: when it is empty the row is inserted with id 1,
            ' otherwise the update has no where clause and rewrites every existing row.
            If objDatabase.TemRegistros("select sistema from importar_reservas") = False Then
                objDatabase.Inicia_Insert("importar_reservas")
                objDatabase.Insere_Campo("id", 1, Galnelia.DBA.TiposCampos.Inteiro)
            Else
                objDatabase.Inicia_Update("importar_reservas")
            End If

            objDatabase.Insere_Campo("ativar", dados.Ativar, Galnelia.DBA.TiposCampos.Boleano)
            objDatabase.Insere_Campo("sistema", CInt(dados.Sistema), Galnelia.DBA.TiposCampos.Inteiro)
            objDatabase.Insere_Campo("banco_tipo", CInt(dados.BancoTipo), Galnelia.DBA.TiposCampos.Inteiro)
            objDatabase.Insere_Campo("banco_servidor", dados.BancoServidor, Galnelia.DBA.TiposCampos.Texto)
            objDatabase.Insere_Campo("banco_nome", dados.BancoNome, Galnelia.DBA.TiposCampos.Texto)
            objDatabase.Insere_Campo("banco_usuario", dados.BancoUsuario, Galnelia.DBA.TiposCampos.Texto)
            objDatabase.Insere_Campo("banco_senha", dados.BancoSenha, Galnelia.DBA.TiposCampos.Texto)
            objDatabase.Insere_Campo("atualizar_pessoas", dados.AtualizarPessoas, Galnelia.DBA.TiposCampos.Boleano)
            objDatabase.Insere_Campo("tipo_teste", CInt(dados.TipoTeste), Galnelia.DBA.TiposCampos.Inteiro)
            objDatabase.Insere_Campo("config", dados.Config, Galnelia.DBA.TiposCampos.Texto)
            objDatabase.Insere_Campo("campo_ligacao", CInt(dados.CampoIntegracao), Galnelia.DBA.TiposCampos.Inteiro)
            objDatabase.Insere_Campo("usa_faixas", dados.UsaFaixas, Galnelia.DBA.TiposCampos.Boleano)

            ' Ranges are deleted and rewritten only when the config write reports affected rows;
            ' with UsaFaixas off, the old ranges are removed and none are added.
            If objDatabase.Atualiza() > 0 Then
                ApagarFaixasReservas()

                If dados.UsaFaixas Then
                    IncluirFaixasReservas(dados.Faixas)
                End If
            End If
            modPUBLICO.GeraLog(_sessao, 119)

            'Atualiza dados na sessao
            _sessao.DadosReservaRefeicoes = dados

            ' This must follow the session update, because AtualizarDadosIntegracaoPonto4 builds
            ' its connection string from the session copy rather than from its argument.
            If dados.Sistema = TiposSistemaReserva.PontoGalnelia4 Then
                AtualizarDadosIntegracaoPonto4(dados.Ativar)
            End If

            Return resultadoGravacao
        End If
    End Function

    ''' <summary>
    ''' Reads only the first row; with no row the defaults are returned (Ativar False, Sistema
    ''' PontoGalnelia4, strings Nothing).
    ''' </summary>
    Public Function RecebeConfigReserva() As stuRESERVA_REF
        Dim dados As New stuRESERVA_REF
        Dim objDatabase As Galnelia.DBA.IDBConnection = modPUBLICO.Cria_Database(_sessao)

        Using dataTable As DataTable = objDatabase.RetornaTabela("select * from importar_reservas")
            With dataTable
                If .Rows.Count <> 0 Then
                    ' Ativar, sistema, banco_tipo, atualizar_pessoas, tipo_teste, campo_ligacao
                    ' and usa_faixas are cast without a DBNull check, so each must be non-null in
                    ' the stored row.
                    dados.Ativar = CBool(.Rows(0)("ativar"))
                    dados.Sistema = CType(CByte(.Rows(0)("sistema")), TiposSistemaReserva)
                    dados.BancoTipo = CType(CByte(.Rows(0)("banco_tipo")), TiposBancoDeDados)

                    If Not IsDBNull(.Rows(0)("banco_servidor")) Then
                        dados.BancoServidor = CStr(.Rows(0)("banco_servidor"))
                    End If

                    If Not IsDBNull(.Rows(0)("banco_nome")) Then
                        dados.BancoNome = CStr(.Rows(0)("banco_nome"))
                    End If

                    If Not IsDBNull(.Rows(0)("banco_usuario")) Then
                        dados.BancoUsuario = CStr(.Rows(0)("banco_usuario"))
                    End If

                    If Not IsDBNull(.Rows(0)("banco_senha")) Then
                        dados.BancoSenha = CStr(.Rows(0)("banco_senha"))
                    End If

                    dados.AtualizarPessoas = CBool(.Rows(0)("atualizar_pessoas"))
                    dados.TipoTeste = CType(CByte(.Rows(0)("tipo_teste")), TiposTestesReserva)

                    If Not IsDBNull(.Rows(0)("config")) Then
                        dados.Config = CStr(.Rows(0)("config"))
                    End If

                    dados.CampoIntegracao = CType(CByte(.Rows(0)("campo_ligacao")), TiposCampoIntegracao)
                    dados.UsaFaixas = CBool(.Rows(0)("usa_faixas"))
                End If
            End With
        End Using

        Return dados
    End Function

    ''' <summary>
    ''' Tests the settings held in the session, not unsaved values from a form, so the configuration
    ''' must be saved (or loaded into the session) first.
    ''' </summary>
    Public Function TestarConexao() As Boolean
        Dim objDatabase As Galnelia.DBA.IDBConnection = Nothing
        Dim config As stuRESERVA_REF = _sessao.DadosReservaRefeicoes

        If config.BancoTipo = TiposBancoDeDados.SQLServer Then
            objDatabase = New Galnelia.DBA.clsSQLSERVER(RetornarConnectionString())
        Else
            objDatabase = New Galnelia.DBA.clsACCESS(RetornarConnectionString())
        End If

        'Tenta abrir conexão com banco
        Try
            ' Any query forces a connection; this one also requires the ultimo_acesso table to
            ' exist, so a reachable database without that table also yields False.
            Using rst As DataTable = objDatabase.RetornaTabela("select id from ultimo_acesso")
            End Using
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' The person identifiers are Object so DBNull can be passed; TemReservaPonto4 treats DBNull as
    ''' an empty folha number or id 0.
    ''' </summary>
    Public Function TemReservaRefeicao(idPessoa As Integer, idEquipamento As Integer, numeroFolhaPessoa As Object, idExternoPessoa As Object) As Boolean
        Dim config As stuRESERVA_REF = _sessao.DadosReservaRefeicoes

        If config.Ativar = False Then
            Return False
        Else
            config = _sessao.DadosReservaRefeicoes

            If config.Sistema = TiposSistemaReserva.PontoGalnelia4 Then
                Return TemReservaPonto4(numeroFolhaPessoa, idExternoPessoa)
            Else
                Return TemReservaAcessoNet(idPessoa, idEquipamento)
            End If
        End If
    End Function
#End Region

#Region "Classes Privadas"
    ''' <summary>
    ''' Checks run in a fixed order and the first failure is returned; for example, a session user
    ''' with ID 0 and a flagged server name yields UsuarioNaoEncontrado.
    ''' </summary>
    Private Function ConsistirDados(dados As stuRESERVA_REF) As ResultadoGravacaoReserva
        Dim clsConsultas As New Consultas(_sessao)
        Dim usuario As Usuarios.stuUSUARIOS = _sessao.DadosUsuario

        ' The session user must be loaded; an ID of 0 means no user is logged in for the audit log
        ' written after saving.
        If usuario.ID = 0 Then
            Return ResultadoGravacaoReserva.UsuarioNaoEncontrado
        ElseIf clsConsultas.TestaAntiSQLInjection(dados.BancoServidor) Then
            Return ResultadoGravacaoReserva.BancoServidorCaracsInvalidos
        ElseIf clsConsultas.TestaAntiSQLInjection(dados.BancoNome) Then
            Return ResultadoGravacaoReserva.BancoNomeCaracsInvalidos
        ElseIf clsConsultas.TestaAntiSQLInjection(dados.BancoUsuario) Then
            Return ResultadoGravacaoReserva.BancoUsuarioCaracsInvalidos
        ElseIf clsConsultas.TestaAntiSQLInjection(dados.BancoSenha) Then
            Return ResultadoGravacaoReserva.BancoSenhaCaracsInvalidos
        ElseIf dados.UsaFaixas AndAlso (dados.Faixas Is Nothing OrElse dados.Faixas.Rows.Count = 0) Then
            Return ResultadoGravacaoReserva.SemFaixas
        Else
            Return ResultadoGravacaoReserva.Ok
        End If
    End Function

    ''' <summary>
    ''' Deletes with no condition, so all ranges are removed; the return value is True only when
    ''' Atualiza reports zero rows, and the caller ignores it.
    ''' </summary>
    Private Function ApagarFaixasReservas() As Boolean
        Dim objDatabase As Galnelia.DBA.IDBConnection = modPUBLICO.Cria_Database(_sessao)

        objDatabase.Inicia_Delete("reservas_faixas")

        If objDatabase.Atualiza() = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' One connection object is reused; each row starts a new insert, so the fields of one range
    ''' never leak into the next.
    ''' </summary>
    Private Sub IncluirFaixasReservas(dataTableFaixas As DataTable)
        Dim dataRowFaixa As DataRow
        Dim objDatabase As Galnelia.DBA.IDBConnection = modPUBLICO.Cria_Database(_sessao)

        For Each dataRowFaixa In dataTableFaixas.Rows
            objDatabase.Inicia_Insert("reservas_faixas")
            objDatabase.Insere_Campo("reserva_inicio", dataRowFaixa("ReservaInicio").ToString, Galnelia.DBA.TiposCampos.Texto)
            objDatabase.Insere_Campo("reserva_fim", dataRowFaixa("ReservaFim").ToString(), Galnelia.DBA.TiposCampos.Texto)
            objDatabase.Insere_Campo("liberacao_inicio", dataRowFaixa("LiberacaoInicio").ToString, Galnelia.DBA.TiposCampos.Texto)
            objDatabase.Insere_Campo("liberacao_fim", dataRowFaixa("LiberacaoFim").ToString, Galnelia.DBA.TiposCampos.Texto)
            objDatabase.Insere_Campo("proximo_util", CBool(dataRowFaixa("ProximoUtil")), Galnelia.DBA.TiposCampos.Boleano)

            ' An empty equipment list leaves the column out of the insert, so that range has no
            ' list for TemReservaAcessoNet to match against.
            If dataRowFaixa("IdEquipamentosReserva").ToString <> String.Empty Then
                objDatabase.Insere_Campo("equipamentos_reserva", MontarCampoEquipamentos(dataRowFaixa("IdEquipamentosReserva").ToString), Galnelia.DBA.TiposCampos.Texto)
            End If

            If dataRowFaixa("IdEquipamentosLiberacao").ToString <> String.Empty Then
                objDatabase.Insere_Campo("equipamentos_liberacao", MontarCampoEquipamentos(dataRowFaixa("IdEquipamentosLiberacao").ToString), Galnelia.DBA.TiposCampos.Texto)
            End If

            objDatabase.Atualiza()
        Next
    End Sub

    ''' <summary>
    ''' Wraps the list in semicolons: "5" becomes ";5;", which the LIKE '%;5;%' pattern in
    ''' TemReservaAcessoNet matches; ids inside a longer list match only if the list itself
    ''' separates them with semicolons.
    ''' </summary>
    Private Function MontarCampoEquipamentos(listaEquipamentos As String) As String
        Dim listaBuilder As New StringBuilder

        listaBuilder.Append(";")
        listaBuilder.Append(listaEquipamentos)
        listaBuilder.Append(";")

        Return listaBuilder.ToString
    End Function

#Region "Verificação com o banco"
    ''' <summary>
    ''' Finds the ranges whose release device list contains the given device, keeps those whose
    ''' release window contains the current time, and returns True on the first range in which the
    ''' person has a confirmed, non-denied access event.
    ''' </summary>
    Private Function TemReservaAcessoNet(idPessoa As Integer, idEquipamento As Integer) As Boolean
        Dim variasSql As New StringBuilder
        Dim variasSql2 As New StringBuilder
        Dim clsConsultas As New Consultas(_sessao)
        ' The time is captured once, so every range is judged against the same instant.
        Dim agora As Date = Now

        Try
            variasSql.Append("SELECT * FROM reservas_faixas ")
            variasSql.Append("WHERE equipamentos_liberacao like '%;")
            variasSql.Append(idEquipamento)
            variasSql.Append(";%'")

            Using tabela As DataTable = clsConsultas.RetornaTabela(variasSql.ToString, , False)
                For Each dr As DataRow In tabela.Rows
                    ' The window bounds are inclusive; a range whose release times are outside the
                    ' current time is skipped without querying events.
                    If Segundos(agora.ToString("HH:mm")) < Segundos(dr("liberacao_inicio")) OrElse Segundos(agora.ToString("HH:mm")) > Segundos(dr("liberacao_fim")) Then
                        Continue For
                    End If

                    variasSql2.Length = 0
                    variasSql2.Append("SELECT * FROM eventos_acessos WHERE pessoa_id = ")
                    variasSql2.Append(idPessoa)
                    variasSql2.Append(" AND hora BETWEEN ")
                    ' The hora column is compared against Segundos values, so it must be stored in
                    ' the same unit as Segundos returns.
                    variasSql2.Append(Segundos(dr("reserva_inicio")))
                    variasSql2.Append(" AND ")
                    variasSql2.Append(Segundos(dr("reserva_fim")))
                    variasSql2.Append(" AND data = ")

                    ' With proximo_util set, the access must fall on the person's previous working
                    ' day instead of today.
                    If dr("proximo_util") Then
                        variasSql2.Append(clsConsultas.DataSQL(BuscarDiaUtilAnterior(idPessoa)))
                    Else
                        variasSql2.Append(clsConsultas.DataSQL(agora.Date))
                    End If

                    'Apenas acesso concluido e permitido
                    variasSql2.Append(" and negado = ")
                    variasSql2.Append(clsConsultas.BooleanSQL(False))
                    variasSql2.Append(" and confirmado = ")
                    variasSql2.Append(clsConsultas.BooleanSQL(True))

                    Using tabela2 As DataTable = clsConsultas.RetornaTabela(variasSql2.ToString, , False)
                        If tabela2.Rows.Count > 0 Then
                            Return True
                        End If
                    End Using
                Next
            End Using
        Catch ex As Exception
            ' Errors are logged and the method falls through to False, so a failed query reads as
            ' no reservation.
            GravaErro(_sessao, ex)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Walks back from today through the week flags of the person's schedule (dom to sab, matching
    ''' DayOfWeek 0 to 6) and returns the first earlier day marked true.
    ''' </summary>
    Private Function BuscarDiaUtilAnterior(idPessoa As Integer) As Date
        Dim clsConsultas As New Consultas(_sessao)
        Dim variasSql As New StringBuilder
        Dim diaSemana As Integer = CInt(Now.DayOfWeek)
        Dim diaVerificado As Date = Now.Date

        variasSql.Append("SELECT hi.dom, hi.seg, hi.ter, hi.qua, hi.qui, hi.sex, hi.sab ")
        variasSql.Append("FROM horarios_itens hi ")
        variasSql.Append("INNER JOIN pessoas p ON p.horario_id = hi.horario_id ")
        variasSql.Append("WHERE p.id = ")
        variasSql.Append(idPessoa)

        Using tabelaHorario As DataTable = clsConsultas.RetornaTabela(variasSql.ToString, , False)
            If tabelaHorario.Rows.Count > 0 Then
                ' Looks back at most six days: on a Monday it checks Sunday (column 0), then
                ' Saturday (wrap from -1 to 6), and so on; if no flag is true, the result is six
                ' days ago.
                For i As Integer = 0 To 5
                    diaVerificado = diaVerificado.AddDays(-1)
                    diaSemana -= 1

                    If diaSemana = -1 Then
                        diaSemana = 6
                    End If

                    ' Only the first schedule row is read when the join returns several.
                    If tabelaHorario.Rows(0).Item(diaSemana) Then
                        Exit For
                    End If
                Next
            Else
                ' Without a schedule for the person, the previous calendar day is used.
                diaVerificado = diaVerificado.AddDays(-1)
            End If
        End Using

        Return diaVerificado
    End Function

    ''' <summary>
    ''' Any exception is logged and swallowed, and the result is whatever temReserva held at that moment,
    ''' normally False.
    ''' </summary>
    Private Function TemReservaPonto4(numeroFolhaPessoa As Object, idExternoPessoa As Object) As Boolean
        Dim bem As String = ""
        Dim variasSql As New StringBuilder
        Dim tabelaReservaFaixa As New DataTable
        Dim objDatabaseIntegra As Galnelia.DBA.IDBConnection = Nothing
        Dim idFuncionario As Integer
        Dim temReserva As Boolean
        Dim numeroHorario As Integer
        Dim folgadoCalculo As Boolean
        Dim tabelaAuxiliar As DataTable

        ' DBNull leaves the folha number empty and the employee id 0.
        If Not IsDBNull(numeroFolhaPessoa) Then
            bem = CStr(numeroFolhaPessoa)
        End If

        If Not IsDBNull(idExternoPessoa) Then
            idFuncionario = CInt(idExternoPessoa)
        End If

        ' This connection is the local database and is only used to read the ranges; every punch
        ' and employee query goes to objDatabaseIntegra.
        Dim objDatabasePonto4 As Galnelia.DBA.IDBConnection = modPUBLICO.Cria_Database(_sessao)

        Try
            Dim config As stuRESERVA_REF = _sessao.DadosReservaRefeicoes

            If config.BancoTipo = TiposBancoDeDados.SQLServer Then
                objDatabaseIntegra = New Galnelia.DBA.clsSQLSERVER(RetornarConnectionString())
            Else
                objDatabaseIntegra = New Galnelia.DBA.clsACCESS(RetornarConnectionString())
            End If

            Dim idFuncionarioIntegra As Integer = 0

            config = _sessao.DadosReservaRefeicoes
            ' With IdInterno the external id is used as is; otherwise the employee is looked up by
            ' n_folha, and a miss leaves id 0 so the later punch queries return no employee's
            ' rows.
            If config.CampoIntegracao = TiposCampoIntegracao.IdInterno Then
                idFuncionarioIntegra = idFuncionario
            Else
                variasSql.Length = 0
                variasSql.Append("select id from funcionarios where n_folha = '")
                variasSql.Append(Replace(bem, "'", "''"))
                variasSql.Append("'")

                tabelaAuxiliar = objDatabaseIntegra.RetornaTabela(variasSql.ToString)
                If tabelaAuxiliar.Rows.Count <> 0 Then
                    idFuncionarioIntegra = CInt(tabelaAuxiliar.Rows(0)(0))
                End If
                tabelaAuxiliar.Dispose()
            End If

            Dim idColeta As Integer = 0
            config = _sessao.DadosReservaRefeicoes

            ' An empty Config means punches from any device count; otherwise the code is turned
            ' into a device id, which stays 0 when the code is not found.
            If String.IsNullOrEmpty(config.Config) = False Then
                variasSql.Length = 0
                variasSql.Append("select id from equipamentos where codigo = '")
                config = _sessao.DadosReservaRefeicoes
                variasSql.Append(Replace(config.Config, "'", "''"))
                variasSql.Append("'")

                Dim tabelaEquip As DataTable = objDatabaseIntegra.RetornaTabela(variasSql.ToString)
                If tabelaEquip.Rows.Count <> 0 Then
                    idColeta = CInt(tabelaEquip.Rows(0)(0))
                End If
                tabelaEquip.Dispose()
            End If

            config = _sessao.DadosReservaRefeicoes
            ' Range checks are used only when ranges are on and the test is HaMarcacaoNoDia; every
            ' other combination goes to the day-wide check below.
            If config.UsaFaixas And config.TipoTeste = TiposTestesReserva.HaMarcacaoNoDia Then
                tabelaReservaFaixa = objDatabasePonto4.RetornaTabela("select * from reservas_faixas")
                Dim nowDate As Date

                For i As Integer = 0 To tabelaReservaFaixa.Rows.Count - 1
                    Dim dentroHorario As Boolean = False

                    ' Release bounds are inclusive and compared through Minutos; ranges outside
                    ' the current time are skipped.
                    If Minutos(tabelaReservaFaixa.Rows(i)("liberacao_inicio")) <= Minutos(Now.ToString("HH:mm")) AndAlso Minutos(tabelaReservaFaixa.Rows(i)("liberacao_fim")) >= Minutos(Now.ToString("HH:mm")) Then
                        dentroHorario = True
                    End If

                    If dentroHorario Then
                        variasSql.Length = 0
                        variasSql.Append("select * from batidas where funcionario_id = ")
                        variasSql.Append(idFuncionarioIntegra)
                        variasSql.Append(" AND data = ")

                        ' For proximo_util ranges the punches are taken from the employee's
                        ' previous working day in the external schedule.
                        If CBool(tabelaReservaFaixa.Rows(i)("proximo_util")) Then
                            'Então vai buscar qual foi o dia util a partir de hoje
                            tabelaAuxiliar = objDatabaseIntegra.RetornaTabela("SELECT horario_num from funcionarios WHERE id = " & idFuncionarioIntegra)
                            If tabelaAuxiliar.Rows.Count <> 0 Then
                                numeroHorario = CInt(tabelaAuxiliar.Rows(0)(0))
                            End If
                            tabelaAuxiliar.Dispose()

                            Dim diaVerificado As Integer = CInt(Now.DayOfWeek)
                            nowDate = Now.Date

                            tabelaAuxiliar = objDatabaseIntegra.RetornaTabela("SELECT * from horarios WHERE numero = " & numeroHorario & " order by dia_semana")
                            If tabelaAuxiliar.Rows.Count <> 0 Then
                                ' diaVerificado stays in 1..7, so row index diaVerificado - 1 puts
                                ' Monday at 0 and Sunday at 6; for example on a Monday the first
                                ' step wraps 0 to 7 and reads row 6 for Sunday. The schedule must
                                ' therefore hold seven rows in that order.
                                For x As Integer = 1 To 6
                                    diaVerificado -= 1
                                    If diaVerificado <= 0 Then
                                        diaVerificado += 7
                                    End If

                                    nowDate = nowDate.AddDays(-1)
                                    folgadoCalculo = CBool(tabelaAuxiliar.Rows(diaVerificado - 1)("extra")) Or CBool(tabelaAuxiliar.Rows(diaVerificado - 1)("folga"))

                                    ' A day counts as working when it is neither extra nor folga
                                    ' and has an entrada1 value; if none qualifies within six
                                    ' steps, nowDate ends six days back.
                                    If folgadoCalculo = False Then
                                        If Not IsDBNull(tabelaAuxiliar.Rows(diaVerificado - 1)("entrada1")) Then
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                            tabelaAuxiliar.Dispose()

                            variasSql.Append(objDatabaseIntegra.DataSQL(nowDate))
                        Else
                            variasSql.Append(objDatabaseIntegra.DataSQL(Now.Date))
                        End If

                        tabelaAuxiliar = objDatabaseIntegra.RetornaTabela(variasSql.ToString)
                        If tabelaAuxiliar.Rows.Count <> 0 Then
                            ' Only the first punch row is read; by position, the b-th punch time
                            ' is at column 2 + b and the device id paired with it at column 57 +
                            ' b, for b from 1 to 10.
                            For b As Integer = 1 To 10
                                temReserva = False
                                Dim verificaConfig As Boolean = False

                                config = _sessao.DadosReservaRefeicoes

                                If String.IsNullOrEmpty(config.Config) Then
                                    verificaConfig = True
                                ElseIf Not IsDBNull(tabelaAuxiliar.Rows(0)(57 + b)) AndAlso CInt(tabelaAuxiliar.Rows(0)(57 + b)) = idColeta Then
                                    verificaConfig = True
                                End If

                                If verificaConfig AndAlso EhBatidaValida(tabelaAuxiliar.Rows(0)(2 + b)) Then
                                    ' The punch must also fall inside the range's reservation
                                    ' window, bounds included, for the range to count.
                                    If Minutos(tabelaReservaFaixa.Rows(i)("reserva_inicio")) <= Minutos(tabelaAuxiliar.Rows(0)(2 + b)) AndAlso Minutos(tabelaReservaFaixa.Rows(i)("reserva_fim")) >= Minutos(tabelaAuxiliar.Rows(0)(2 + b)) Then
                                        temReserva = True
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                        tabelaAuxiliar.Dispose()
                    End If

                    ' The first range with a matching punch ends the search; otherwise temReserva
                    ' stays False from the last punch checked.
                    If temReserva Then
                        Exit For
                    End If
                Next

                tabelaReservaFaixa.Dispose()
            Else
                variasSql.Length = 0
                variasSql.Append("select * from batidas where funcionario_id = ")
                variasSql.Append(idFuncionarioIntegra)
                variasSql.Append(" AND data = ")
                variasSql.Append(objDatabaseIntegra.DataSQL(Now.Date))

                tabelaAuxiliar = objDatabaseIntegra.RetornaTabela(variasSql.ToString)
                If tabelaAuxiliar.Rows.Count <> 0 Then
                    config = _sessao.DadosReservaRefeicoes
                    ' HaReservaNoDia relies only on the reserva_refeicao flag of today's first
                    ' punch row; other test types accept any valid punch from the configured
                    ' device today.
                    If config.TipoTeste = TiposTestesReserva.HaReservaNoDia Then
                        If CBool(tabelaAuxiliar.Rows(0)("reserva_refeicao")) = True Then
                            temReserva = True
                        End If
                    Else
                        For b As Integer = 1 To 10
                            temReserva = False
                            Dim verificaConfig As Boolean = False

                            config = _sessao.DadosReservaRefeicoes

                            If String.IsNullOrEmpty(config.Config) Then
                                verificaConfig = True
                            ElseIf Not IsDBNull(tabelaAuxiliar.Rows(0)(57 + b)) AndAlso CInt(tabelaAuxiliar.Rows(0)(57 + b)) = idColeta Then
                                verificaConfig = True
                            End If

                            If verificaConfig AndAlso EhBatidaValida(tabelaAuxiliar.Rows(0)(2 + b)) Then
                                temReserva = True
                                Exit For
                            End If
                        Next
                    End If
                End If
                tabelaAuxiliar.Dispose()
            End If
        Catch ex As Exception
            GravaErro(_sessao, ex)
        End Try

        Return temReserva
    End Function

    ''' <summary>
    ''' Accepts a value only when it is non-null, non-empty and starts with a digit: "08:15" passes,
    ''' while "" or a value starting with a letter fails.
    ''' </summary>
    Private Function EhBatidaValida(campo As Object) As Boolean
        If Not IsDBNull(campo) AndAlso Len(CStr(campo)) > 0 AndAlso Char.IsNumber(CStr(campo).Chars(0)) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Keeps a single named row in the external configs table whose value is "True" or "False" from
    ''' Boolean.ToString.
    ''' </summary>
    Private Sub AtualizarDadosIntegracaoPonto4(ativarIntegracao As Boolean)
        'Para a ponto 4 esta solução irá garantir que a aplicação sempre estará ligada a equipamentos para estar sempre querendo ler o banco.

        Try
            Dim configIntegracao As stuRESERVA_REF = _sessao.DadosReservaRefeicoes
            Dim objDatabaseIntegra As Galnelia.DBA.IDBConnection

            If configIntegracao.BancoTipo = TiposBancoDeDados.SQLServer Then
                objDatabaseIntegra = New Galnelia.DBA.clsSQLSERVER(RetornarConnectionString())
            Else
                objDatabaseIntegra = New Galnelia.DBA.clsACCESS(RetornarConnectionString())
            End If

            ' Updates the row by name when it exists and inserts it otherwise, so repeated saves
            ' never add a second row.
            If objDatabaseIntegra.TemRegistros("select * from configs where nome = 'Integracao_Reserva_Refeicao'") Then
                objDatabaseIntegra.Inicia_Update("configs")
                objDatabaseIntegra.Insere_Where("nome", "Integracao_Reserva_Refeicao", Galnelia.DBA.TiposCampos.Texto)
            Else
                objDatabaseIntegra.Inicia_Insert("configs")
                objDatabaseIntegra.Insere_Campo("nome", "Integracao_Reserva_Refeicao", Galnelia.DBA.TiposCampos.Texto)
            End If

            objDatabaseIntegra.Insere_Campo("valor", ativarIntegracao.ToString(), Galnelia.DBA.TiposCampos.Texto)
            objDatabaseIntegra.Atualiza()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds the connection string from the session settings; any database type other than
    ''' SQLServer and ADONet returns an empty string.
    ''' </summary>
    Private Function RetornarConnectionString() As String
        Dim connBuilder As New StringBuilder
        Dim configIntegracao As stuRESERVA_REF = _sessao.DadosReservaRefeicoes

        Select Case configIntegracao.BancoTipo
            Case TiposBancoDeDados.SQLServer
                connBuilder.Append("Data Source=")
                connBuilder.Append(configIntegracao.BancoServidor)
                connBuilder.Append(";User ID=")
                connBuilder.Append(configIntegracao.BancoUsuario)
                connBuilder.Append(";Password=")
                connBuilder.Append(configIntegracao.BancoSenha)
                connBuilder.Append(";Initial Catalog=")
                connBuilder.Append(configIntegracao.BancoNome)
            ' For this type BancoServidor is used as the path given to the Jet OLE DB provider,
            ' and the callers pick clsACCESS for every type that is not SQLServer.
            Case TiposBancoDeDados.ADONet
                connBuilder.Append("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=")
                connBuilder.Append(configIntegracao.BancoServidor)
        End Select

        Return connBuilder.ToString
    End Function
#End Region
#End Region

End Class
