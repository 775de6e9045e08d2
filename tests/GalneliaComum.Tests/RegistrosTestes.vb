''' <summary>
''' The registers: groups and users, classifications, filters, screen restrictions,
''' event records, schedules, pending-task warnings, custom reports and meal reservations.
''' </summary>
Public Class RegistrosTestes

    ''' <summary>
    ''' Counts log rows whose action id is in Acoes. The text goes verbatim into the IN clause, so
    ''' callers pass a literal list such as "61, 62".
    ''' </summary>
    Private Shared Function Logs(ByVal s As Sessao, ByVal Acoes As String) As Long
        Return CLng(Valor(s, "SELECT count(*) FROM logs WHERE acao_id IN (" & Acoes & ")"))
    End Function

    <Fact>
    Public Sub Grupo_incluido_alterado_localizado_e_excluido_com_log()
        Dim s = NovaSessao()
        Dim g As New Grupos(s)
        ' The name is stored trimmed, so RetornaID finds it as "Portaria".
        Assert.Equal(Grupos.ResultadoGravacaoGrupo.OK, g.IncluirGrupo(New Grupos.stuGRUPOS With {.Nome = "  Portaria ", .Administrador = True}))
        Dim id = g.RetornaID("Portaria")
        Assert.Equal("Portaria", g.RetornaNome(id))

        ' AlterarGrupo overwrites every field from the new record. Administrador was left unset,
        ' so it reads back False.
        Assert.Equal(Grupos.ResultadoGravacaoGrupo.OK, g.AlterarGrupo(id, New Grupos.stuGRUPOS With {.Nome = "Recepção", .BloquearPrincipal = True}))
        Dim d As Grupos.stuGRUPOS
        Assert.True(g.LocalizarGrupo("Recepção", d))
        Assert.True(d.BloquearPrincipal)
        Assert.False(d.Administrador)

        Assert.Equal(Grupos.ResultadoExclusaoGrupo.OK, g.ExcluirGrupo(id))
        Assert.False(g.LocalizarGrupo(id, d))
        ' One log row each for inclusion, alteration and exclusion.
        Assert.Equal(3L, Logs(s, "155, 156, 157"))
    End Sub

    <Fact>
    Public Sub Grupo_passa_marcas_e_restricoes_aos_seus_usuarios()
        Dim s = NovaSessao()
        Dim g As New Grupos(s)
        g.IncluirGrupo(New Grupos.stuGRUPOS With {.Nome = "Operadores"})
        Dim id = g.RetornaID("Operadores")
        g.IncluiGruposEmpresas(id, 1)
        g.IncluiGruposClassificacoes(id, 4)
        g.IncluiGruposClassificacoes(id, 9)
        g.IncluiGruposEquipamentos(id, 2)
        g.IncluiGruposHorarios(id, 3)
        g.IncluiGruposNiveis(id, 5)
        ' Removing the equipment link leaves the group with no equipment restriction.
        ' RetornaRestricoesClassif gives the classifications as a parenthesised,
        ' comma-space-separated list.
        g.ApagaGruposEquipamentos(id)
        Assert.Equal("(4, 9)", g.RetornaRestricoesClassif(id))
        Executa(s, "INSERT INTO usuarios (id, nome, grupo_id, administrador) VALUES (7, 'Ana', " & id & ", 0)")
        Executa(s, "INSERT INTO usuarios_restricoes_equips (usuario_id, equipamento_id) VALUES (7, 8)")

        ' AlterarUsuarios copies the group's flags and restrictions onto user 7. It adds one row
        ' each for company, schedule and level, plus classifications 4 and 9. The user's own
        ' equipment row is dropped because the group now has none.
        Assert.Equal(Usuarios.ResultadoGravacaoUsuario.OK, g.AlterarUsuarios(id, New Grupos.stuGRUPOS With {.Administrador = True, .BloquearEstadoPessoas = True}))

        Assert.True(CBool(Valor(s, "SELECT administrador AND bloquear_estado_pessoas FROM usuarios WHERE id = 7")))
        Assert.Equal("4,9", Valor(s, "SELECT group_concat(classificacao_id) FROM (SELECT classificacao_id FROM usuarios_restricoes_classif WHERE usuario_id = 7 ORDER BY 1)"))
        Assert.Equal(3L, CLng(Valor(s, "SELECT (SELECT count(*) FROM usuarios_restricoes_empresa WHERE empresa_id = 1) + (SELECT count(*) FROM usuarios_restricoes_hor WHERE horario_id = 3) + (SELECT count(*) FROM usuarios_restricoes_niveis WHERE nivel_id = 5)")))
        Assert.Equal(0L, CLng(Valor(s, "SELECT count(*) FROM usuarios_restricoes_equips")))
        Assert.Equal(1L, Logs(s, CStr(CInt(Log.AlterarUsuario))))
        ' A group with no users yields UsuarioNaoEncontrado rather than OK.
        Assert.Equal(Usuarios.ResultadoGravacaoUsuario.UsuarioNaoEncontrado, g.AlterarUsuarios(id + 1, New Grupos.stuGRUPOS))
    End Sub

    <Fact>
    Public Sub Classificacao_incluida_alterada_verificada_e_excluida_com_log()
        Dim s = NovaSessao()
        s.TipoSistema = TiposSistema.ClubeNet
        Dim c As New Classificacoes(s)
        ' Visitantes is created first and so gets id 1. Deleting id 1 later is refused as
        ' ClassificacaoVisitante.
        c.IncluirClassificacao(New Classificacoes.stuCLASSIF With {.Descricao = "Visitantes"})
        Assert.Equal(Classificacoes.ResultadoGravacaoClassif.OK, c.IncluirClassificacao(New Classificacoes.stuCLASSIF With {.Descricao = "Sócios"}))
        Dim id = c.RetornaID("Sócios")
        Assert.Equal(Classificacoes.ResultadoGravacaoClassif.OK, c.AlterarClassificacao(id, New Classificacoes.stuCLASSIF With {.Descricao = "Sócios Titulares", .ExigirServicos = True, .UsarUrna = True}))

        Dim d As Classificacoes.stuCLASSIF
        Assert.True(c.LocalizarClassificacao("Sócios Titulares", d))
        Assert.True(d.UsarUrna)
        Assert.Equal("Sócios Titulares", c.RetornaDescricao(id))
        Assert.True(c.VerificarExigirServicos(id))
        Assert.True(c.VerificarClassificacao(id, "usar_urna"))
        ' A column name with an extra expression is not accepted as a flag check and returns
        ' False.
        Assert.False(c.VerificarClassificacao(id, "usar_urna = 1 or 1"))

        Assert.Equal(Classificacoes.ResultadoExclusaoClassif.OK, c.ExcluirClassificacao(id))
        Assert.False(c.LocalizarClassificacao(id, d))
        Assert.Equal(Classificacoes.ResultadoExclusaoClassif.ClassificacaoVisitante, c.ExcluirClassificacao(1))
        ' Four rows: two inclusions, one alteration and one exclusion. The refused exclusion of id
        ' 1 adds none.
        Assert.Equal(4L, Logs(s, "7, 8, 9"))
    End Sub

    <Fact>
    Public Sub Classificacao_incluida_numa_edicao_e_lida_em_outra()
        Dim s = NovaSessao()
        Dim c As New Classificacoes(s)
        ' Classifications are created under two system types. The BoxObrigatorio flag is absent
        ' from the one created first, and ExigirServicos stays off for the one that never set it.
        s.TipoSistema = TiposSistema.ModuloRecepcao
        Assert.Equal(Classificacoes.ResultadoGravacaoClassif.OK, c.IncluirClassificacao(New Classificacoes.stuCLASSIF With {.Descricao = "Recepção"}))
        s.TipoSistema = TiposSistema.SistemaPrincipal
        Assert.Equal(Classificacoes.ResultadoGravacaoClassif.OK, c.IncluirClassificacao(New Classificacoes.stuCLASSIF With {.Descricao = "Portaria", .BoxObrigatorio = True}))

        Dim d As Classificacoes.stuCLASSIF
        Assert.True(c.LocalizarClassificacao("Recepção", d))
        Assert.False(d.BoxObrigatorio)
        Assert.False(c.VerificarExigirServicos(c.RetornaID("Portaria")))
    End Sub

    <Fact>
    Public Sub Filtros_3_e_4_incluidos_alterados_localizados_e_excluidos_com_log()
        Dim s = NovaSessao()
        Dim f3 As New Filtro3(s)
        Assert.Equal(Filtro3.ResultadoGravacaoFiltro3.OK, f3.IncluirFiltro3(New Filtro3.stuFILTRO3 With {.Descricao = "Diretoria", .ProcessoLiberadoID = 4}))
        Dim id3 = f3.RetornaID("Diretoria")
        ' The alteration resets ProcessoLiberadoID to 0 because the new record leaves it unset.
        Assert.Equal(Filtro3.ResultadoGravacaoFiltro3.OK, f3.AlterarFiltro3(id3, New Filtro3.stuFILTRO3 With {.Descricao = "Gerência", .ProcessoNegadoID = 6}))
        Dim d3 As Filtro3.stuFILTRO3
        Assert.True(f3.LocalizarFiltro3("Gerência", d3))
        Assert.Equal(0, d3.ProcessoLiberadoID)
        Assert.Equal(6, d3.ProcessoNegadoID)
        Assert.Equal("Gerência", f3.RetornaDescricao(id3))
        Assert.Equal(Filtro3.ResultadoExclusaoFiltro3.OK, f3.ExcluirFiltro3(id3))
        Assert.False(f3.LocalizarFiltro3(id3, d3))

        Dim f4 As New Filtro4(s)
        Assert.Equal(Filtro4.ResultadoGravacaoFiltro4.OK, f4.IncluirFiltro4(New Filtro4.stuFILTRO4 With {.Descricao = "Turno A"}))
        Dim id4 = f4.RetornaID("Turno A")
        Assert.Equal(Filtro4.ResultadoGravacaoFiltro4.OK, f4.AlterarFiltro4(id4, New Filtro4.stuFILTRO4 With {.Descricao = "Turno B", .ProcessoLiberadoID = 2}))
        Dim d4 As Filtro4.stuFILTRO4
        Assert.True(f4.LocalizarFiltro4("Turno B", d4))
        Assert.Equal(2, d4.ProcessoLiberadoID)
        Assert.Equal("Turno B", f4.RetornaDescricao(id4))
        Assert.Equal(Filtro4.ResultadoExclusaoFiltro4.OK, f4.ExcluirFiltro4(id4))
        Assert.False(f4.LocalizarFiltro4(id4, d4))
        ' Three log rows per filter, for inclusion, alteration and exclusion.
        Assert.Equal(6L, Logs(s, "95, 96, 97, 98, 99, 100"))
    End Sub

    <Fact>
    Public Sub Restricoes_de_tela_e_de_classificacao_incluidas_verificadas_e_excluidas()
        Dim s = NovaSessao()
        Dim r As New RestricoesCadastros(s)
        r.IncluirRestricao(2, RestricoesCadastros.TiposTelasCadastro.Grupos, RestricoesCadastros.TiposAcao.Excluir)
        ' A numeric screen is a classification id. Classification 7 is stored as screen 10007, as
        ' the row with acao = 1 shows.
        r.IncluirRestricao(2, 7, RestricoesCadastros.TiposAcao.Alterar)

        Assert.True(r.VerificaRestricaoCadastro(2, RestricoesCadastros.TiposTelasCadastro.Grupos, RestricoesCadastros.TiposAcao.Excluir))
        Assert.False(r.VerificaRestricaoCadastro(2, RestricoesCadastros.TiposTelasCadastro.Grupos, RestricoesCadastros.TiposAcao.Incluir))
        Assert.True(r.VerificaRestricaoCadastro(2, 7, RestricoesCadastros.TiposAcao.Alterar))
        Assert.Equal(10007L, CLng(Valor(s, "SELECT tela FROM restricoes_cadastros WHERE acao = 1")))
        ' Under AcessoNet, the classification-based restriction is no longer reported.
        s.TipoSistema = TiposSistema.AcessoNet
        Assert.False(r.VerificaRestricaoCadastro(2, 7, RestricoesCadastros.TiposAcao.Alterar))

        ' ExcluirRestricoes removes every restriction of user 2, whether by screen or by
        ' classification.
        r.ExcluirRestricoes(2)
        Assert.Equal(0L, CLng(Valor(s, "SELECT count(*) FROM restricoes_cadastros")))
    End Sub

    <Fact>
    Public Sub Lista_de_telas_traz_telas_de_pessoas_e_filtros_nomeados()
        Dim s = NovaSessao()
        s.SalvarConfig("Nome_Filtro3_Plural", "Departamentos")
        Dim c As New Classificacoes(s)
        c.IncluirClassificacao(New Classificacoes.stuCLASSIF With {.Descricao = "Funcionários"})
        ' The people screen for classification 1 becomes id 10001 under Telas de Pessoas, with the
        ' classification name. Screen 14 takes its name from Nome_Filtro3_Plural, and this setup
        ' produces no row with id 15.
        Executa(s, "INSERT INTO telas_pessoas (classificacao_id) VALUES (1)")

        Dim dt = New RestricoesCadastros(s).RetornaDtTelasCadastro()

        Assert.Equal("Cadastros|Telas de Pessoas|Funcionários", dt.Select("id = 10001")(0)("caminho"))
        Assert.Equal("Cadastros|Filtro de Pessoas|Departamentos", dt.Select("id = 14")(0)("caminho"))
        Assert.Empty(dt.Select("id = 15"))
    End Sub

    <Fact>
    Public Sub Registro_de_evento_incluido_alterado_localizado_e_excluido_com_log()
        Dim s = NovaSessao()
        Dim e As New EventosRegistros(s)
        Dim hoje = Date.Today
        ' Hora is in seconds (3600). The description carries an apostrophe to show that quoted
        ' text round-trips intact.
        Assert.Equal(EventosRegistros.ResultadoGravacaoRegistro.OK, e.IncluirRegistro(New EventosRegistros.stuREGISTRO With {.Data = hoje, .Hora = 3600, .Descricao = "Porta d'água aberta", .PessoaID = 3}))
        Dim id = CInt(Valor(s, "SELECT max(id) FROM eventos_registros"))
        Dim d As EventosRegistros.stuREGISTRO
        Assert.True(e.LocalizarRegistro(id, d))
        Assert.Equal("Porta d'água aberta", d.Descricao)

        ' The alteration overwrites the whole record, so PessoaID falls back to 0 and Tipo becomes
        ' Urgente.
        Assert.Equal(EventosRegistros.ResultadoGravacaoRegistro.OK, e.AlterarRegistro(id, New EventosRegistros.stuREGISTRO With {.Data = hoje, .Hora = 7200, .Descricao = "Fechada", .Tipo = EventosRegistros.TipoEventoRegistro.Urgente}))
        Assert.True(e.LocalizarRegistro(id, d))
        Assert.Equal(7200, d.Hora)
        Assert.Equal(0, d.PessoaID)
        Assert.Equal(EventosRegistros.TipoEventoRegistro.Urgente, d.Tipo)

        Assert.Equal(EventosRegistros.ResultadoExclusaoRegistro.OK, e.ExcluirRegistro(id))
        Assert.False(e.LocalizarRegistro(id, d))
        ' Deleting the same id twice gives RegistroNaoEncontrado the second time.
        Assert.Equal(EventosRegistros.ResultadoExclusaoRegistro.RegistroNaoEncontrado, e.ExcluirRegistro(id))
        Assert.Equal(3L, Logs(s, "64, 65, 66"))
    End Sub

    <Fact>
    Public Sub Registro_offline_importado_e_reconhecido_como_duplicado()
        Dim s = NovaSessao()
        ' This instance takes the offline import path. IncluirRegistro takes an identifier, a
        ' description, a timestamp and an equipment id. The row is typed Urgente and is written
        ' without a log row.
        Dim e As New EventosRegistros(s, True)
        Dim quando = Date.Today.AddHours(9).AddMinutes(15).AddSeconds(30)
        Assert.Equal(EventosRegistros.ResultadoGravacaoRegistro.OK, e.IncluirRegistro("0042", "Botoeira", quando, 5))

        Dim d As EventosRegistros.stuREGISTRO
        Assert.True(e.LocalizarRegistro(CInt(Valor(s, "SELECT max(id) FROM eventos_registros")), d))
        Assert.Equal("0042", d.NIdentificador)
        Assert.Equal(EventosRegistros.TipoEventoRegistro.Urgente, d.Tipo)
        ' A duplicate needs the same date, the same hh:mm:ss and the same equipment. Changing only
        ' the equipment is enough to tell the rows apart.
        Assert.True(e.EhRegistroDuplicado(New stuDADOSOFFLINE With {.Data = Date.Today, .Hora = "09:15:30", .EquipamentoID = 5}))
        Assert.False(e.EhRegistroDuplicado(New stuDADOSOFFLINE With {.Data = Date.Today, .Hora = "09:15:30", .EquipamentoID = 6}))
        Assert.Equal(0L, Logs(s, "64"))
    End Sub

    <Fact>
    Public Sub Agenda_de_tarefas_incluida_executada_alterada_e_excluida()
        Dim s = NovaSessao()
        Dim a As New AgendaTarefas(s)
        ' A daily backup starting five days ago is listed as due today.
        Assert.Equal(AgendaTarefas.ResultadoGravacaoAgenda.OK, a.IncluirAgenda(New AgendaTarefas.stuAGENDA With {.TipoTarefa = AgendaTarefas.TipoTarefa.GerarBackup, .TipoMomento = AgendaTarefas.TipoMomento.Diariamente, .Data = Date.Today.AddDays(-5), .Hora = "02:00", .Obs = "/backup"}))
        Dim agendadas = a.RetornaTarefasAgendadas(Date.Today)
        Assert.Equal(1, agendadas.Rows.Count)
        Dim id = CInt(agendadas.Rows(0)("id"))

        ' The overdue message names the days late and ends with a trailing space, unlike the
        ' communication schedule's message.
        Assert.True(a.AtualizarTarefasNaoExecutadas())
        Assert.Equal("Tarefa não executada. Está atrasada 5 dias. ", Valor(s, "SELECT resultado_execucao FROM agenda_tarefas"))

        ' LocalizarAgenda loads Lido and the last run into d, so AlterarAgenda keeps them while
        ' changing only the hour.
        Assert.True(a.AtualizaUltimaExecucao(New AgendaTarefas.stuAVISOTAREFA With {.ID = id, .Lido = True, .ResultadoExecucao = "OK", .UltimaAtualizacao = Date.Today}))
        Dim d As New AgendaTarefas.stuAGENDA
        Assert.True(a.LocalizarAgenda(id, d))
        d.Hora = "03:00"
        Assert.Equal(AgendaTarefas.ResultadoGravacaoAgenda.OK, a.AlterarAgenda(id, d))
        Assert.True(a.LocalizarAgenda(id, d))
        Assert.True(d.Lido)
        Assert.Equal("03:00", d.Hora)
        Assert.Equal(Date.Today, d.UltimaExecucao)

        Assert.Equal(AgendaTarefas.ResultadoExclusaoAgenda.OK, a.ExcluirAgenda(id))
        Assert.Equal(AgendaTarefas.ResultadoExclusaoAgenda.RegistroNaoEncontrado, a.ExcluirAgenda(id))
    End Sub

    <Fact>
    Public Sub Agenda_de_comunicacao_com_equipamentos_executada_alterada_e_excluida_com_log()
        Dim s = NovaSessao()
        Dim a As New AgendaComunicacao(s)
        Assert.Equal(AgendaComunicacao.ResultadoGravacaoAgendaCom.OK, a.IncluirAgendaCom(New AgendaComunicacao.stuAGENDACOM With {.Tarefa = TipoAgendamentoCom.Diariamente, .Data = Date.Today.AddDays(-3), .Hora = "06:00", .ReceberRegistros = True}))
        Dim id = a.RetornarUltimoId()
        Assert.True(a.IncluiEquipamentoAgenda(id, 2))
        Assert.True(a.IncluiEquipamentoAgenda(id, 3))
        ' Removing a link that is already gone returns False. The overload without an equipment id
        ' removes every link of the schedule.
        Assert.True(a.ApagaEquipamentoAgenda(id, 2))
        Assert.False(a.ApagaEquipamentoAgenda(id, 2))
        Assert.Equal(3L, CLng(Valor(s, "SELECT equipamento_id FROM agenda_comunicacao_equips")))
        Assert.True(a.ApagaEquipamentoAgenda(id))
        Assert.Equal(0L, CLng(Valor(s, "SELECT count(*) FROM agenda_comunicacao_equips")))
        Assert.Equal(1, a.RetornaComunicacoesAgendadas(Date.Today).Rows.Count)

        ' Three days overdue. This message has no trailing space.
        Assert.True(a.AtualizarTarefasNaoExecutadas())
        Assert.Equal("Tarefa não executada. Está atrasada 3 dias.", Valor(s, "SELECT resultado_execucao FROM agenda_comunicacao"))

        Assert.Equal(AgendaComunicacao.ResultadoGravacaoAgendaCom.OK, a.AtualizaUltimaExecucao(New AgendaComunicacao.stuAVISOTAREFA With {.ID = id, .Lido = True, .ResultadoExecucao = "OK", .UltimaAtualizacao = Date.Today}))
        Dim d As New AgendaComunicacao.stuAGENDACOM
        Assert.True(a.LocalizarAgendaCom(id, d))
        d.EnviarPessoas = True
        Assert.Equal(AgendaComunicacao.ResultadoGravacaoAgendaCom.OK, a.AlterarAgendaCom(id, d))
        Assert.True(a.LocalizarAgendaCom(id, d))
        Assert.True(d.Lido)
        Assert.True(d.EnviarPessoas)
        ' The reloaded schedule records user 1 as the one who altered it.
        Assert.Equal(1, d.ControleReg.AlteracaoIDUsuario)

        Assert.Equal(AgendaComunicacao.ResultadoExclusaoAgendaCom.OK, a.ExcluirAgendaCom(id))
        ' One log row each for inclusion, alteration and exclusion.
        Assert.Equal(3L, Logs(s, "61, 62, 63"))
    End Sub

    <Fact>
    Public Sub Avisos_pendentes_listam_tarefa_e_comunicacao_que_falharam()
        Dim s = NovaSessao()
        Dim db = Cria_Database(s)
        ' Rows are inserted with raw codes, and the result shows readable task and timing labels.
        ' The third row, whose result is 'OK', is not listed, leaving only the two failures.
        Executa(s, "INSERT INTO agenda_tarefas (tipo_tarefa, tipo_momento, data, hora, lido, resultado_execucao, ultima_execucao) VALUES (1, 1, " & db.DataSQL(New Date(2024, 3, 4)) & ", '02:00', 0, 'Disco cheio', " & db.DataSQL(Date.Today.AddDays(-2)) & ")")
        Executa(s, "INSERT INTO agenda_comunicacao (tarefa, data, hora, lido, resultado_execucao) VALUES (3, " & db.DataSQL(New Date(2024, 5, 6)) & ", '07:30', 0, 'Sem resposta')")
        Executa(s, "INSERT INTO agenda_comunicacao (tarefa, data, hora, lido, resultado_execucao) VALUES (0, " & db.DataSQL(New Date(2024, 5, 6)) & ", '07:00', 0, 'OK')")

        Dim avisos = New AvisoTarefa(s).RetornarAvisosPendentes()

        Assert.Equal(2, avisos.Rows.Count)
        Assert.Equal("Gerar Backup", avisos.Rows(0)("tarefa"))
        Assert.Equal("Semanalmente, a partir de 04/03/2024 às 02:00", avisos.Rows(0)("momento"))
        Assert.Equal("Comunicação", avisos.Rows(1)("tarefa"))
        Assert.Equal("Ao Iniciar, a partir de 06/05/2024 às 07:30", avisos.Rows(1)("momento"))
        ' Without a date the ", a partir de" part is omitted. Without an hour the " às" part is
        ' omitted.
        Assert.Equal("Mensalmente às 10:00", New AvisoTarefa(s).RetornarDescricaoDataAgendada(AgendaTarefas.TipoMomento.Mensalmente, "", "10:00"))
        Assert.Equal("Semanalmente, a partir de 04/03/2024", New AvisoTarefa(s).RetornarDescricaoDataAgendada(AgendaTarefas.TipoMomento.Semanalmente, "04/03/2024", ""))
    End Sub

    <Fact>
    Public Sub Relatorio_personalizado_lido_do_sql_desenhado_salvo_localizado_e_excluido()
        Dim s = NovaSessao()
        s.TipoSistema = TiposSistema.Ponto
        Dim rel As New RelatoriosPersonalizados(s)
        Dim sql = "select nome, administrador" & Environment.NewLine & "from grupos" & Environment.NewLine & "where nome <> 'x' and id > @minimo"
        Dim dados As New RelatoriosPersonalizados.DadosRelatorioPersonalizado With {.Nome = "Grupos", .DadosSql = New RelatoriosPersonalizados.DadosSql(s)}
        ' An empty return means the SQL was accepted. The columns and their types are inferred
        ' from it, and @minimo becomes a parameter whose type is set afterwards.
        Assert.Equal("", dados.DadosSql.InformarComandoSql(sql))
        Assert.Equal({"nome", "administrador"}, dados.DadosSql.Colunas.Select(Function(c) c.Nome))
        Assert.Equal(New TiposCampos() {TiposCampos.Texto, TiposCampos.Boolean}, dados.DadosSql.Colunas.Select(Function(c) c.Tipo).ToArray())
        dados.DadosSql.DefinirTipoParametro("minimo", TiposCampos.Int)

        ' Calling EditarMrt twice still yields a single data-source line built from the column
        ' names and .NET types, UTF-8 encoded.
        Assert.Equal("", rel.EditarMrt(dados))
        Assert.Equal("", rel.EditarMrt(dados))
        Assert.Equal("FonteDeDados:nome=System.String;administrador=System.Boolean;" & vbLf, Text.Encoding.UTF8.GetString(dados.ArquivoMrt))
        Assert.Equal(RelatoriosPersonalizados.ResultadoGravacaoRelatorioPersonalizado.OK, rel.Salvar(dados))

        Dim lido As New RelatoriosPersonalizados.DadosRelatorioPersonalizado
        ' The reloaded report keeps the SQL with its line breaks, the parameter type and the
        ' identical layout bytes.
        Assert.True(rel.Localizar(rel.RetornarId("Grupos"), lido))
        Assert.Equal(sql, lido.DadosSql.ComandoSql)
        Assert.Equal(TiposCampos.Int, lido.DadosSql.Parametros.Single().Tipo)
        Assert.Equal(dados.ArquivoMrt, lido.ArquivoMrt)

        ' Deleting the report also removes its parameter rows. Only inclusion and exclusion are
        ' logged.
        Assert.Equal(RelatoriosPersonalizados.ResultadoExclusaoRelatorioPersonalizado.OK, rel.Excluir(lido.Id))
        Assert.False(rel.Localizar(lido.Id, lido))
        Assert.Equal(0L, CLng(Valor(s, "SELECT count(*) FROM rel_personalizados_parametros")))
        Assert.Equal(2L, Logs(s, "176, 178"))
    End Sub

    <Fact>
    Public Sub Comando_sql_do_relatorio_recusado_quando_nao_e_um_select()
        Dim s = NovaSessao()
        Dim dadosSql As New RelatoriosPersonalizados.DadosSql(s)
        ' Each case is refused with a message: a command that is not a select, a second statement,
        ' a repeated parameter name and an unknown column. ComandoSql stays Nothing after all of
        ' them.
        Assert.NotEqual("", dadosSql.InformarComandoSql("delete from grupos"))
        Assert.NotEqual("", dadosSql.InformarComandoSql("select id from grupos; delete from grupos"))
        Assert.NotEqual("", dadosSql.InformarComandoSql("select id from grupos where id = @a or id = @a"))
        Assert.NotEqual("", dadosSql.InformarComandoSql("select coluna_que_nao_existe from grupos"))
        Assert.Null(dadosSql.ComandoSql)
    End Sub

    <Fact>
    Public Sub Reserva_de_refeicao_configurada_e_verificada_pelos_acessos()
        Dim s = NovaSessao()
        Dim faixas As New DataTable
        For Each coluna In {"ReservaInicio", "ReservaFim", "LiberacaoInicio", "LiberacaoFim", "ProximoUtil", "IdEquipamentosReserva", "IdEquipamentosLiberacao"}
            faixas.Columns.Add(coluna)
        Next
        ' Both windows span the whole day. The "3;5" list of release equipment is stored wrapped
        ' as ";3;5;".
        faixas.Rows.Add("00:00", "23:59", "00:00", "23:59", False, "3", "3;5")
        Dim r As New ReservasRefeicoes(s)
        Assert.Equal(ReservasRefeicoes.ResultadoGravacaoReserva.Ok, r.AlterarConfigReservaRefeicao(New ReservasRefeicoes.stuRESERVA_REF With {.Ativar = True, .Sistema = ReservasRefeicoes.TiposSistemaReserva.AcessoNet, .UsaFaixas = True, .Faixas = faixas, .TipoTeste = ReservasRefeicoes.TiposTestesReserva.HaAcessoNoDia}))

        Dim lida = r.RecebeConfigReserva()
        Assert.True(lida.Ativar)
        Assert.True(lida.UsaFaixas)
        Assert.Equal(ReservasRefeicoes.TiposTestesReserva.HaAcessoNoDia, lida.TipoTeste)
        Assert.Equal(";3;5;", Valor(s, "SELECT equipamentos_liberacao FROM reservas_faixas"))
        Assert.Equal(1L, Logs(s, "119"))

        Dim db = Cria_Database(s)
        ' An access for person 10, at the current minute today, not denied and confirmed, counts
        ' as the reservation under HaAcessoNoDia. It applies only on equipment in the release list
        ' (5, not 15) and only for that person.
        Executa(s, "INSERT INTO eventos_acessos (pessoa_id, data, hora, negado, confirmado) VALUES (10, " & db.DataSQL(Date.Today) & ", " & Segundos(Now.ToString("HH:mm")) & ", 0, 1)")
        Assert.True(r.TemReservaRefeicao(10, 5, DBNull.Value, DBNull.Value))
        Assert.False(r.TemReservaRefeicao(10, 15, DBNull.Value, DBNull.Value))
        Assert.False(r.TemReservaRefeicao(11, 5, DBNull.Value, DBNull.Value))
    End Sub

    <Fact>
    Public Sub Reserva_de_refeicao_sem_faixas_ou_sem_usuario_recusada_e_banco_externo_inalcancavel()
        Dim s = NovaSessao()
        Dim r As New ReservasRefeicoes(s)
        ' Using windows without giving any is refused as SemFaixas. A database name containing ';'
        ' or spaces is refused before anything is saved.
        Assert.Equal(ReservasRefeicoes.ResultadoGravacaoReserva.SemFaixas, r.AlterarConfigReservaRefeicao(New ReservasRefeicoes.stuRESERVA_REF With {.UsaFaixas = True}))
        Assert.Equal(ReservasRefeicoes.ResultadoGravacaoReserva.BancoNomeCaracsInvalidos, r.AlterarConfigReservaRefeicao(New ReservasRefeicoes.stuRESERVA_REF With {.BancoNome = "x; drop table configs"}))
        Assert.False(r.TemReservaRefeicao(10, 5, DBNull.Value, DBNull.Value))

        ' An active configuration pointing at an unreachable database fails the connection test,
        ' and the reservation check then returns False.
        s.DadosReservaRefeicoes = New ReservasRefeicoes.stuRESERVA_REF With {.Ativar = True, .BancoTipo = TiposBancoDeDados.ADONet, .BancoServidor = Path.Combine(s.CaminhoApp, "ponto.mdb")}
        Assert.False(r.TestarConexao())
        Assert.False(r.TemReservaRefeicao(10, 5, "123", DBNull.Value))

        ' Without a user in the session, the save is refused and nothing reaches
        ' importar_reservas.
        s.DadosUsuario = New Usuarios.stuUSUARIOS
        Assert.Equal(ReservasRefeicoes.ResultadoGravacaoReserva.UsuarioNaoEncontrado, r.AlterarConfigReservaRefeicao(New ReservasRefeicoes.stuRESERVA_REF))
        Assert.Equal(0L, CLng(Valor(s, "SELECT count(*) FROM importar_reservas")))
    End Sub

    <Fact>
    Public Sub Usuario_restrito_nao_grava_nos_cadastros()
        Dim s = NovaSessao()
        Dim r As New RestricoesCadastros(s)
        ' User 1 gets one restriction on each screen used below.
        r.IncluirRestricao(1, RestricoesCadastros.TiposTelasCadastro.Grupos, RestricoesCadastros.TiposAcao.Incluir)
        r.IncluirRestricao(1, RestricoesCadastros.TiposTelasCadastro.Classificacoes, RestricoesCadastros.TiposAcao.Alterar)
        r.IncluirRestricao(1, RestricoesCadastros.TiposTelasCadastro.Filtro3, RestricoesCadastros.TiposAcao.Excluir)
        r.IncluirRestricao(1, RestricoesCadastros.TiposTelasCadastro.AgendamentoCopiaSeguranca, RestricoesCadastros.TiposAcao.Incluir)
        r.IncluirRestricao(1, RestricoesCadastros.TiposTelasCadastro.AgendamentoDeComunicacao, RestricoesCadastros.TiposAcao.Incluir)
        r.IncluirRestricao(1, RestricoesCadastros.TiposTelasCadastro.Usuarios, RestricoesCadastros.TiposAcao.Alterar)
        Executa(s, "INSERT INTO usuarios (id, nome, administrador) VALUES (9, 'Ana', 0)")
        Executa(s, "INSERT INTO classificacoes (id, descricao) VALUES (2, 'Alunos')")
        Executa(s, "INSERT INTO filtro3 (id, descricao) VALUES (1, 'Diretoria')")

        Assert.Equal(Grupos.ResultadoGravacaoGrupo.OK, New Grupos(s).IncluirGrupo(New Grupos.stuGRUPOS With {.Nome = "Portaria"}))
        Assert.Equal(Classificacoes.ResultadoGravacaoClassif.OK, New Classificacoes(s).AlterarClassificacao(2, New Classificacoes.stuCLASSIF With {.Descricao = "Sócios"}))
        Assert.Equal(Filtro3.ResultadoExclusaoFiltro3.OK, New Filtro3(s).ExcluirFiltro3(1))
        Assert.Equal(AgendaTarefas.ResultadoGravacaoAgenda.OK, New AgendaTarefas(s).IncluirAgenda(New AgendaTarefas.stuAGENDA With {.TipoTarefa = AgendaTarefas.TipoTarefa.GerarBackup, .Obs = "/b"}))
        Assert.Equal(AgendaComunicacao.ResultadoGravacaoAgendaCom.OK, New AgendaComunicacao(s).IncluirAgendaCom(New AgendaComunicacao.stuAGENDACOM With {.ReceberRegistros = True}))
        Assert.Equal(Usuarios.ResultadoGravacaoUsuario.OK, New Usuarios(s).AlterarUsuario(9, New Usuarios.stuUSUARIOS With {.Administrador = True}))

        ' Every write reports OK, yet none takes effect. The counts stay zero, the description is
        ' unchanged, the filter is not deleted, the user is still not an administrator and there
        ' are no logs.
        Assert.Equal("0 Alunos 1 0 0 0 0", Valor(s, "SELECT (SELECT count(*) FROM grupos) || ' ' || (SELECT descricao FROM classificacoes) || ' ' || (SELECT count(*) FROM filtro3) || ' ' || (SELECT count(*) FROM agenda_tarefas) || ' ' || (SELECT count(*) FROM agenda_comunicacao) || ' ' || (SELECT administrador FROM usuarios) || ' ' || (SELECT count(*) FROM logs)"))
    End Sub

    <Fact>
    Public Sub Nomes_repetidos_ou_vazios_recusados()
        Dim s = NovaSessao()
        Dim g As New Grupos(s)
        g.IncluirGrupo(New Grupos.stuGRUPOS With {.Nome = "Portaria"})
        g.IncluirGrupo(New Grupos.stuGRUPOS With {.Nome = "Recepção"})
        ' Duplicate names are compared case-insensitively. Renaming a group to its own name in
        ' another case is accepted.
        Assert.Equal(Grupos.ResultadoGravacaoGrupo.NomeJaExistente, g.IncluirGrupo(New Grupos.stuGRUPOS With {.Nome = "PORTARIA"}))
        Assert.Equal(Grupos.ResultadoGravacaoGrupo.NomeJaExistente, g.AlterarGrupo(g.RetornaID("Recepção"), New Grupos.stuGRUPOS With {.Nome = "portaria"}))
        Assert.Equal(Grupos.ResultadoGravacaoGrupo.OK, g.AlterarGrupo(g.RetornaID("Portaria"), New Grupos.stuGRUPOS With {.Nome = "PORTARIA"}))
        ' A name of only spaces counts as empty, and an unknown id gives RegistroNaoEncontrado.
        Assert.Equal(Grupos.ResultadoGravacaoGrupo.NomeVazio, g.IncluirGrupo(New Grupos.stuGRUPOS With {.Nome = "   "}))
        Assert.Equal(Grupos.ResultadoGravacaoGrupo.RegistroNaoEncontrado, g.AlterarGrupo(99, New Grupos.stuGRUPOS With {.Nome = "Outro"}))

        Dim c As New Classificacoes(s)
        c.IncluirClassificacao(New Classificacoes.stuCLASSIF With {.Descricao = "Alunos"})
        ' The description is trimmed before the duplicate check.
        Assert.Equal(Classificacoes.ResultadoGravacaoClassif.DescricaoJaExistente, c.IncluirClassificacao(New Classificacoes.stuCLASSIF With {.Descricao = " Alunos "}))
        Dim f4 As New Filtro4(s)
        f4.IncluirFiltro4(New Filtro4.stuFILTRO4 With {.Descricao = "Turno A"})
        Assert.Equal(Filtro4.ResultadoGravacaoFiltro4.DescricaoJaExistente, f4.IncluirFiltro4(New Filtro4.stuFILTRO4 With {.Descricao = "Turno A"}))
        ' A description with a quote is refused as DescricaoCaracsInvalidos.
        Assert.Equal(Filtro4.ResultadoGravacaoFiltro4.DescricaoCaracsInvalidos, f4.IncluirFiltro4(New Filtro4.stuFILTRO4 With {.Descricao = "x'; drop table filtro4 --"}))

        Dim rel As New RelatoriosPersonalizados(s)
        Dim dadosSql As New RelatoriosPersonalizados.DadosSql(s)
        dadosSql.InformarComandoSql("select id from grupos")
        rel.Salvar(New RelatoriosPersonalizados.DadosRelatorioPersonalizado With {.Nome = "Grupos", .DadosSql = dadosSql, .ArquivoMrt = {}})
        Assert.Equal(RelatoriosPersonalizados.ResultadoGravacaoRelatorioPersonalizado.NomeJaExiste, rel.Salvar(New RelatoriosPersonalizados.DadosRelatorioPersonalizado With {.Nome = "Grupos", .DadosSql = dadosSql, .ArquivoMrt = {}}))
        ' An empty layout array is accepted, while a missing layout gives
        ' LayoutRelatorioNaoConfigurado. Only the two valid groups remain.
        Assert.Equal(RelatoriosPersonalizados.ResultadoGravacaoRelatorioPersonalizado.LayoutRelatorioNaoConfigurado, rel.Salvar(New RelatoriosPersonalizados.DadosRelatorioPersonalizado With {.Nome = "Outro", .DadosSql = dadosSql}))
        Assert.Equal(2L, CLng(Valor(s, "SELECT count(*) FROM grupos")))
    End Sub

    <Fact>
    Public Sub Exclusao_bloqueada_por_registros_relacionados()
        Dim s = NovaSessao()
        Dim g As New Grupos(s)
        g.IncluirGrupo(New Grupos.stuGRUPOS With {.Nome = "Portaria"})
        Executa(s, "INSERT INTO usuarios (id, nome, grupo_id) VALUES (7, 'Ana', 1)")
        Executa(s, "INSERT INTO classificacoes (id, descricao) VALUES (2, 'Alunos')")
        Executa(s, "INSERT INTO classificacoes (id, descricao) VALUES (3, 'Sócios')")
        Executa(s, "INSERT INTO filtro3 (id, descricao) VALUES (4, 'Diretoria')")
        Executa(s, "INSERT INTO pessoas (id, nome, classificacao_id, filtro3_id) VALUES (1, 'Bia', 2, 4)")
        Executa(s, "INSERT INTO telas_pessoas (classificacao_id) VALUES (3)")

        ' Each refusal names what blocks it: users in the group, people or people screens using
        ' the classification, or people using the filter. Missing ids give the not-found results,
        ' and no refused exclusion is logged.
        Assert.Equal(Grupos.ResultadoExclusaoGrupo.UsuariosRelacionados, g.ExcluirGrupo(1))
        Assert.Equal(Grupos.ResultadoExclusaoGrupo.GrupoNaoEncontrado, g.ExcluirGrupo(0))
        Dim c As New Classificacoes(s)
        Assert.Equal(Classificacoes.ResultadoExclusaoClassif.RegistrosEmPessoas, c.ExcluirClassificacao(2))
        Assert.Equal(Classificacoes.ResultadoExclusaoClassif.RegistrosEmConfigTelas, c.ExcluirClassificacao(3))
        Assert.Equal(Filtro3.ResultadoExclusaoFiltro3.RegistrosEmPessoas, New Filtro3(s).ExcluirFiltro3(4))
        Assert.Equal(Filtro4.ResultadoExclusaoFiltro4.RegistroNaoEncontrado, New Filtro4(s).ExcluirFiltro4(4))
        Assert.Equal(0L, Logs(s, "157, 9, 97, 100"))
    End Sub

    <Fact>
    Public Sub Gravacoes_sem_usuario_na_sessao_recusadas()
        ' This session has no user, so the writes are refused with UsuarioNaoEncontrado.
        Dim s = NovaSessao(0)
        Assert.Equal(Classificacoes.ResultadoGravacaoClassif.UsuarioNaoEncontrado, New Classificacoes(s).IncluirClassificacao(New Classificacoes.stuCLASSIF With {.Descricao = "Alunos"}))
        Assert.Equal(EventosRegistros.ResultadoGravacaoRegistro.UsuarioNaoEncontrado, New EventosRegistros(s).IncluirRegistro(New EventosRegistros.stuREGISTRO With {.Data = Date.Today}))
        ' An event with no date returns DataVazia even without a user, so the date check runs
        ' before the user check.
        Assert.Equal(EventosRegistros.ResultadoGravacaoRegistro.DataVazia, New EventosRegistros(s).IncluirRegistro(New EventosRegistros.stuREGISTRO))
        Assert.Equal(AgendaTarefas.ResultadoGravacaoAgenda.UsuarioNaoEncontrado, New AgendaTarefas(s).IncluirAgenda(New AgendaTarefas.stuAGENDA With {.TipoTarefa = AgendaTarefas.TipoTarefa.EnvioAvisosEmail}))
        Assert.Equal(AgendaComunicacao.ResultadoExclusaoAgendaCom.UsuarioNaoEncontrado, New AgendaComunicacao(s).ExcluirAgendaCom(1))
        Dim s1 = NovaSessao()
        ' A communication schedule needs at least one direction selected. A backup path of only
        ' spaces counts as empty.
        Assert.Equal(AgendaComunicacao.ResultadoGravacaoAgendaCom.NenhumaComunicacaoSelecionada, New AgendaComunicacao(s1).IncluirAgendaCom(New AgendaComunicacao.stuAGENDACOM))
        Assert.Equal(AgendaComunicacao.ResultadoGravacaoAgendaCom.OK, New AgendaComunicacao(s1).IncluirAgendaCom(New AgendaComunicacao.stuAGENDACOM With {.EnviarAcionamentos = True}))
        Assert.Equal(AgendaTarefas.ResultadoGravacaoAgenda.CaminhoBackUpVazio, New AgendaTarefas(s1).IncluirAgenda(New AgendaTarefas.stuAGENDA With {.TipoTarefa = AgendaTarefas.TipoTarefa.GerarBackup, .Obs = " "}))
    End Sub

End Class
