' Keeps, per user, which registration screens and actions are restricted in the
' restricoes_cadastros table, and builds the list of screens a restriction can target. A screen is
' stored as an integer: either a TiposTelasCadastro value or a classification id shifted by
' ADD_CLASSIFICACAO. Each public overload pair therefore converts its input to that integer and
' hands it to one private method, so that reads and writes use the same encoding.
' RetornaDtTelasCadastro produces id/path pairs whose ids are these same integers, chosen by the
' session's system type, configuration flags and filter names. The session given to the
' constructor backs every query, configuration read, translation and error log.
Imports Galnelia.DBA
Public Class RestricoesCadastros
    ''' <summary>
    ''' ByRef only affects the parameter variable; the field keeps the session object as it was at
    ''' construction, so if the caller later assigns a different session to its variable, this
    ''' instance does not see it.
    ''' </summary>
    Sub New(ByRef DLLSessao As Sessao)
        _sessao = DLLSessao
    End Sub

    ''' <summary>
    ''' Shared by every member: it supplies the system type, configuration values, word translation
    ''' and error logging, and it is passed to Cria_Database for each command.
    ''' </summary>
    Private _sessao As Sessao

    ''' <summary>
    ''' These numbers are what the tela column stores, and RetornaDtTelasCadastro writes them as
    ''' literal integers (for example 60 for FichaTreino), so renumbering a member changes the
    ''' meaning of rows already saved and breaks that list. All values lie from 0 to 68, well below
    ''' ADD_CLASSIFICACAO, so they cannot collide with classification-based screen ids.
    ''' </summary>
    Public Enum TiposTelasCadastro
        Empresas = 0
        Pessoas = 1
        Classificacoes = 2
        Horarios = 3
        NiveisDeAcesso = 4
        LiberacoesExtras = 5
        BloqueiosExtras = 6
        Ambientes = 7
        Servicos = 8
        ContasCorrentes = 9
        Bancos = 10
        TiposDeServico = 11
        Filtro1 = 12
        Filtro2 = 13
        Filtro3 = 14
        Filtro4 = 15
        Filtro5 = 16
        EstadosCivis = 17
        GrausDeParentesco = 18
        Turmas = 19
        Feriados = 20
        Veiculos = 21
        Usuarios = 22
        Equipamentos = 23
        AgendamentoDeComunicacao = 24
        FuncoesDoEquipamento = 25
        MensagensEspecificas = 26
        EquipamentosEspeciais = 27
        Cameras = 28
        AgendamentoAtualizacaoAutomatica = 29
        Processos = 30
        AgendamentoLimpezaBancoDeDados = 31
        AgendamentoDeImportacaoDePessoas = 32
        NumerosEspeciais = 33
        PerguntasAdicionais = 34
        TiposFotosCadastro = 35
        AgendamentoCopiaSeguranca = 36
        AgendamentoGerarContasReceber = 37
        FichaAnamnese = 38
        Estrutura = 39
        PlantasBaixas = 40
        TabelasRefeicoesEspeciais = 41
        TabelasRefeicoesPadrao = 42
        MovimentacaoObjetos = 43
        MovimentacaoNotasFiscais = 44
        ConsumoTiposProdutos = 45
        ConsumoProdutos = 46
        Agenda = 47
        TiposDocumentos = 48
        Exercicios = 49
        TiposOcorrencias = 50
        Locais = 51
        Ocorrencias = 52
        FichaAvaliacao = 53
        Grupos = 54
        TabelaDePreco = 55
        TiposVeiculos = 56
        Estacoes = 57
        AgendamentoReceberBatidasArquivoTexto = 58
        Chaves = 59
        FichaTreino = 60
        Apartamentos = 61
        Bloco = 62
        Box = 63
        Deposito = 64
        RelatoriosPersonalizados = 65
        Convenios = 66
        Impostos = 67
        FichaTreinoPadrao = 68
    End Enum
    ''' <summary>
    ''' Stored through CInt in the acao column as 0, 1 or 2, so these numbers must stay fixed for
    ''' existing rows to keep their meaning.
    ''' </summary>
    Public Enum TiposAcao
        Incluir = 0
        Alterar = 1
        Excluir = 2
    End Enum
    ''' <summary>
    ''' True means a row exists for this user, screen and action, so the action is restricted. False
    ''' means no row exists, or the system type is not one of the five checked in
    ''' _VerificaRestricaoCadastro.
    ''' </summary>
    Public Function VerificaRestricaoCadastro(UsuarioID As Integer, Tela As TiposTelasCadastro, Acao As TiposAcao) As Boolean
        Return _VerificaRestricaoCadastro(UsuarioID, Tela, Acao)
    End Function
    ''' <summary>
    ''' Classification screens are keyed by the offset id, so ClassificacaoID 7 is checked as tela
    ''' 10007. An argument typed as Integer binds to this overload rather than the enum one, so a
    ''' raw screen number passed as Integer is shifted as well; cast it to TiposTelasCadastro to
    ''' target a fixed screen.
    ''' </summary>
    Public Function VerificaRestricaoCadastro(UsuarioID As Integer, ClassificacaoID As Integer, Acao As TiposAcao) As Boolean
        Return _VerificaRestricaoCadastro(UsuarioID, ClassificacaoID + ADD_CLASSIFICACAO, Acao)
    End Function
    ''' <summary>
    ''' Removes every row for the user across all screens and actions. No member shown here deletes
    ''' a single restriction, so narrowing a user's restrictions means clearing them with this call
    ''' and inserting the remaining ones again.
    ''' </summary>
    Public Sub ExcluirRestricoes(UsuarioID As Integer)
        ' The command builder accumulates the table and a where clause, then Atualiza runs the
        ' resulting delete.
        Dim dbComando As IDBConnection = Cria_Database(_sessao)
        dbComando.Inicia_Delete("restricoes_cadastros")
        dbComando.Insere_Where("usuario_id", UsuarioID, TiposCampos.Int32, "=")
        dbComando.Atualiza()
    End Sub
    ''' <summary>
    ''' Inserts without checking for an existing row, so whether a repeated triple is rejected
    ''' depends on the table. The check method only tests Rows.Count &gt; 0, so a duplicate does not
    ''' change its answer.
    ''' </summary>
    Public Sub IncluirRestricao(UsuarioID As Integer, Tela As TiposTelasCadastro, Acao As TiposAcao)
        _IncluirRestricao(UsuarioID, Tela, Acao)
    End Sub
    Public Sub IncluirRestricao(UsuarioID As Integer, ClassificacaoID As Integer, Acao As TiposAcao)
        ' Uses the same ADD_CLASSIFICACAO shift as the matching check overload, so a restriction
        ' written here is found there. For example, classification 12 is stored as tela 10012.
        _IncluirRestricao(UsuarioID, ClassificacaoID + ADD_CLASSIFICACAO, Acao)
    End Sub
    ''' <summary>
    ''' Returns a table with an integer id and a "|"-joined path of translated menu labels, with one
    ''' row per restrictable screen in menu order. Which rows appear depends on TipoSistema and on
    ''' several configuration values. EstacionamentoNet gets a separate fixed list. If an exception
    ''' occurs, the rows added before it are returned; if it happens before the columns are added,
    ''' the table has no columns.
    ''' </summary>
    Public Function RetornaDtTelasCadastro() As DataTable
        If _sessao.TipoSistema = TiposSistema.EstacionamentoNet Then Return RetornaDtTelasCadastroEstacionamento()

        Dim dt As New DataTable
        Try
            Dim cnsult = New Consultas(_sessao)
            ' Each filter screen (ids 12 to 16) is listed only when its configured plural name is
            ' non-empty, and that name becomes the last path segment without translation.
            Dim nome_filtro1_plural As String = _sessao.LerConfig("Nome_Filtro1_Plural")
            Dim nome_filtro2_plural As String = _sessao.LerConfig("Nome_Filtro2_Plural")
            Dim nome_filtro3_plural As String = _sessao.LerConfig("Nome_Filtro3_Plural")
            Dim nome_filtro4_plural As String = _sessao.LerConfig("Nome_Filtro4_Plural")
            Dim nome_filtro5_plural As String = _sessao.LerConfig("Nome_Filtro5_Plural")

            ' The column order matters because every Rows.Add below passes the values positionally
            ' as id, then path.
            dt.Columns.Add("id", GetType(Integer))
            dt.Columns.Add("caminho", GetType(String))

            dt.Rows.Add(0, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Empresas")}))
            dt.Rows.Add(1, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Pessoas")}))
            ' The training sheet screen (60) sits right after Pessoas, and only for AcademiaNet
            ' when UsaMiniAcesso is false. The same flag also gates ids 53 and 68 further down.
            If _sessao.TipoSistema = TiposSistema.AcademiaNet AndAlso (Not UsaMiniAcesso) Then
                dt.Rows.Add(60, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Pessoas / Fichas de Treino")}))
            End If
            dt.Rows.Add(2, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Classificações")}))

            'Telas Pessoa.
            Using dt_telas_pessoas As DataTable = cnsult.RetornaTabela($"select c.id, c.descricao as classificacao from classificacoes c inner join telas_pessoas tp on tp.classificacao_id = c.id order by tp.classificacao_id")
                ' One row per classification joined to telas_pessoas, with the id shifted by
                ' ADD_CLASSIFICACAO (classification 3 becomes 10003). The inner join leaves out
                ' classifications without a telas_pessoas row. The description is used
                ' untranslated as the last segment, and a classification with several
                ' telas_pessoas rows is listed once per row.
                For Each drw As DataRow In dt_telas_pessoas.Rows
                    dt.Rows.Add(CInt(drw("id")) + ADD_CLASSIFICACAO, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Telas de Pessoas"), drw("classificacao").ToString}))
                Next
            End Using

            ' SistemaPrincipal places Horários and Níveis directly under Cadastros and adds 5, 6
            ' and 7 later as top-level entries. Every other system nests 3 to 7 under Controle de
            ' Acesso and also gets the Financeiro screens 8 to 11 here.
            If _sessao.TipoSistema = TiposSistema.SistemaPrincipal Then
                dt.Rows.Add(3, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Horários")}))
                dt.Rows.Add(4, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Níveis")}))
            Else
                dt.Rows.Add(3, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Controle de Acesso"), _sessao.TraduzPalavra("Horários")}))
                dt.Rows.Add(4, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Controle de Acesso"), _sessao.TraduzPalavra("Níveis")}))
                dt.Rows.Add(5, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Controle de Acesso"), _sessao.TraduzPalavra("Liberações Extras")}))
                dt.Rows.Add(6, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Controle de Acesso"), _sessao.TraduzPalavra("Bloqueios Extras")}))
                dt.Rows.Add(7, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Controle de Acesso"), _sessao.TraduzPalavra("Ambientes")}))
                dt.Rows.Add(8, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Financeiro"), _sessao.TraduzPalavra("Serviços")}))
                dt.Rows.Add(9, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Financeiro"), _sessao.TraduzPalavra("Contas Correntes")}))
                dt.Rows.Add(10, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Financeiro"), _sessao.TraduzPalavra("Bancos")}))
                dt.Rows.Add(11, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Financeiro"), _sessao.TraduzPalavra("Tipos de Serviços")}))
                ' Inside the non-SistemaPrincipal branch, AcademiaNet and ClubeNet list products
                ' (46, then 45) under Financeiro. SistemaPrincipal instead lists the same ids
                ' under Consumo, in the order 45 then 46, when UsaControleDeContaCorrente is set.
                If _sessao.TipoSistema = TiposSistema.AcademiaNet OrElse _sessao.TipoSistema = TiposSistema.ClubeNet Then
                    dt.Rows.Add(46, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Financeiro"), _sessao.TraduzPalavra("Produtos")}))
                    dt.Rows.Add(45, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Financeiro"), _sessao.TraduzPalavra("Tipos de Produtos")}))
                End If
            End If

            ' The five filter checks are independent, so any subset can appear. For example, if
            ' only filters 1 and 3 have names, ids 12 and 14 are listed.
            If nome_filtro1_plural.Length > 0 Then
                dt.Rows.Add(12, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Filtro de Pessoas"), nome_filtro1_plural}))
            End If

            If nome_filtro2_plural.Length > 0 Then
                dt.Rows.Add(13, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Filtro de Pessoas"), nome_filtro2_plural}))
            End If

            If nome_filtro3_plural.Length > 0 Then
                dt.Rows.Add(14, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Filtro de Pessoas"), nome_filtro3_plural}))
            End If

            If nome_filtro4_plural.Length > 0 Then
                dt.Rows.Add(15, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Filtro de Pessoas"), nome_filtro4_plural}))
            End If

            If nome_filtro5_plural.Length > 0 Then
                dt.Rows.Add(16, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Filtro de Pessoas"), nome_filtro5_plural}))
            End If

            If _sessao.TipoSistema = TiposSistema.SistemaPrincipal Then dt.Rows.Add(39, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Estruturas")}))

            dt.Rows.Add(17, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Estados Civis")}))
            ' ClubeNet always lists Graus de Parentescos (18). SistemaPrincipal lists it only when
            ' HabilitarDependentes equals exactly "True", a case-sensitive comparison. Because And
            ' does not short-circuit, that setting is read even for other system types.
            If _sessao.TipoSistema = TiposSistema.ClubeNet Then
                dt.Rows.Add(18, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Graus de Parentescos")}))
            Else
                If _sessao.TipoSistema = TiposSistema.SistemaPrincipal And _sessao.LerConfig("HabilitarDependentes").Equals("True") Then dt.Rows.Add(18, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Graus de Parentescos")}))
            End If

            ' Screens specific to SistemaPrincipal: the meal tables (42, 41) need
            ' UsaControleRefeitorio, the consumption screens need UsaControleDeContaCorrente, and
            ' 5 and 6 are always added here as top-level Cadastros entries.
            If _sessao.TipoSistema = TiposSistema.SistemaPrincipal Then
                If _sessao.UsaControleRefeitorio Then
                    dt.Rows.Add(42, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Tabelas de Refeições"), _sessao.TraduzPalavra("Tabela Padrão")}))
                    dt.Rows.Add(41, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Tabelas de Refeições"), _sessao.TraduzPalavra("Tabelas Especiais")}))
                End If

                If _sessao.UsaControleDeContaCorrente Then
                    dt.Rows.Add(45, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Consumo"), _sessao.TraduzPalavra("Tipos de Produtos")}))
                    dt.Rows.Add(46, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Consumo"), _sessao.TraduzPalavra("Produtos")}))
                End If

                dt.Rows.Add(5, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Liberações Extras")}))
                dt.Rows.Add(6, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Bloqueios Extras")}))
            End If

            ' Turmas (19) appears for every system except SistemaPrincipal, while Exercícios (49)
            ' appears only for AcademiaNet.
            If _sessao.TipoSistema <> TiposSistema.SistemaPrincipal Then dt.Rows.Add(19, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Turmas")}))
            If _sessao.TipoSistema = TiposSistema.AcademiaNet Then dt.Rows.Add(49, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Exercícios")}))
            dt.Rows.Add(20, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Feriados")}))
            If _sessao.TipoSistema = TiposSistema.SistemaPrincipal Then dt.Rows.Add(7, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Ambientes")}))
            ' The vehicle flag must be exactly "True", whereas the key-control and condominium
            ' flags below are upper-cased first, so "true" or "TRUE" also enable those.
            If _sessao.LerConfig("UsarControleVeiculos").Equals("True") Then dt.Rows.Add(21, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Veículos")}))
            If _sessao.LerConfig("ControleDeClaviculario").ToUpper.Equals("TRUE") Then dt.Rows.Add(59, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Chaves")}))
            ' The condominium setting is read once per line, and each line adds one of ids 61 to
            ' 64, so all four appear together or none do.
            If _sessao.LerConfig("Ativar_Condominio").ToUpper.Equals("TRUE") Then dt.Rows.Add(61, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Condomínios"), _sessao.TraduzPalavra("Apartamentos")}))
            If _sessao.LerConfig("Ativar_Condominio").ToUpper.Equals("TRUE") Then dt.Rows.Add(62, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Condomínios"), _sessao.TraduzPalavra("Blocos")}))
            If _sessao.LerConfig("Ativar_Condominio").ToUpper.Equals("TRUE") Then dt.Rows.Add(63, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Condomínios"), _sessao.TraduzPalavra("Box")}))
            If _sessao.LerConfig("Ativar_Condominio").ToUpper.Equals("TRUE") Then dt.Rows.Add(64, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Condomínios"), _sessao.TraduzPalavra("Depósitos")}))
            If _sessao.TipoSistema = TiposSistema.SistemaPrincipal Then
                dt.Rows.Add(50, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Ocorrências"), _sessao.TraduzPalavra("Tipos de Ocorrências")}))
                dt.Rows.Add(51, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Ocorrências"), _sessao.TraduzPalavra("Locais")}))
            End If


            ' Start of the Movimentações section. Gerar Contas a Receber (37) and Ocorrências (52)
            ' are mutually exclusive on SistemaPrincipal, and the import schedule (58) is listed
            ' for every system.
            If _sessao.TipoSistema <> TiposSistema.SistemaPrincipal Then dt.Rows.Add(37, RetornaCaminho({_sessao.TraduzPalavra("Movimentações"), _sessao.TraduzPalavra("Gerar Contas a Receber") & " (" & _sessao.TraduzPalavra("Agendamento") & ")"}))
            If _sessao.TipoSistema = TiposSistema.SistemaPrincipal Then dt.Rows.Add(52, RetornaCaminho({_sessao.TraduzPalavra("Movimentações"), _sessao.TraduzPalavra("Ocorrências")}))
            If _sessao.TipoSistema = TiposSistema.AcademiaNet Or _sessao.TipoSistema = TiposSistema.ClubeNet Then dt.Rows.Add(47, RetornaCaminho({_sessao.TraduzPalavra("Movimentações"), _sessao.TraduzPalavra("Agenda")}))
            dt.Rows.Add(58, RetornaCaminho({_sessao.TraduzPalavra("Movimentações"), _sessao.TraduzPalavra("Controle de Acesso"), _sessao.TraduzPalavra("Receber de Arquivo") & " (" & _sessao.TraduzPalavra("Agendamento") & ")"}))
            ' Start of the Manutenções section. The user registration screen (22) is always
            ' listed, while Grupos (54) is limited to SistemaPrincipal, ModuloRecepcao and
            ' ServicodeComunicacaoOnline.
            dt.Rows.Add(22, RetornaCaminho({_sessao.TraduzPalavra("Manutenções"), _sessao.TraduzPalavra("Usuários"), _sessao.TraduzPalavra("Cadastro")}))
            If _sessao.TipoSistema = TiposSistema.SistemaPrincipal Or _sessao.TipoSistema = TiposSistema.ModuloRecepcao Or _sessao.TipoSistema = TiposSistema.ServicodeComunicacaoOnline Then dt.Rows.Add(54, RetornaCaminho({_sessao.TraduzPalavra("Manutenções"), _sessao.TraduzPalavra("Usuários"), _sessao.TraduzPalavra("Grupos")}))
            ' Ids 23 to 36 are added unconditionally. Schedule entries carry the translated word
            ' Agendamento in parentheses inside the same path segment, not as an extra level.
            dt.Rows.Add(23, RetornaCaminho({_sessao.TraduzPalavra("Manutenções"), _sessao.TraduzPalavra("Equipamentos"), _sessao.TraduzPalavra("Controladores de Acessos"), _sessao.TraduzPalavra("Cadastro")}))
            dt.Rows.Add(24, RetornaCaminho({_sessao.TraduzPalavra("Manutenções"), _sessao.TraduzPalavra("Equipamentos"), _sessao.TraduzPalavra("Controladores de Acessos"), _sessao.TraduzPalavra("Agendamento de Comunicação")}))
            dt.Rows.Add(25, RetornaCaminho({_sessao.TraduzPalavra("Manutenções"), _sessao.TraduzPalavra("Equipamentos"), _sessao.TraduzPalavra("Controladores de Acessos"), _sessao.TraduzPalavra("Funções")}))
            dt.Rows.Add(26, RetornaCaminho({_sessao.TraduzPalavra("Manutenções"), _sessao.TraduzPalavra("Equipamentos"), _sessao.TraduzPalavra("Controladores de Acessos"), _sessao.TraduzPalavra("Mensagens Específicas")}))
            dt.Rows.Add(27, RetornaCaminho({_sessao.TraduzPalavra("Manutenções"), _sessao.TraduzPalavra("Equipamentos"), _sessao.TraduzPalavra("Equipamentos Especiais")}))
            dt.Rows.Add(28, RetornaCaminho({_sessao.TraduzPalavra("Manutenções"), _sessao.TraduzPalavra("Equipamentos"), _sessao.TraduzPalavra("Câmeras")}))
            dt.Rows.Add(29, RetornaCaminho({_sessao.TraduzPalavra("Manutenções"), _sessao.TraduzPalavra("Serviços Online"), _sessao.TraduzPalavra("Atualizações Automáticas") & " (" & _sessao.TraduzPalavra("Agendamento") & ")"}))
            dt.Rows.Add(30, RetornaCaminho({_sessao.TraduzPalavra("Manutenções"), _sessao.TraduzPalavra("Processos")}))
            dt.Rows.Add(36, RetornaCaminho({_sessao.TraduzPalavra("Manutenções"), _sessao.TraduzPalavra("Banco de Dados"), _sessao.TraduzPalavra("Cópia de Segurança") & " (" & _sessao.TraduzPalavra("Agendamento") & ")"}))
            dt.Rows.Add(31, RetornaCaminho({_sessao.TraduzPalavra("Manutenções"), _sessao.TraduzPalavra("Banco de Dados"), _sessao.TraduzPalavra("Opções de Limpeza") & " (" & _sessao.TraduzPalavra("Agendamento") & ")"}))
            dt.Rows.Add(32, RetornaCaminho({_sessao.TraduzPalavra("Manutenções"), _sessao.TraduzPalavra("Importação de Pessoas") & " (" & _sessao.TraduzPalavra("Agendamento") & ")"}))
            dt.Rows.Add(33, RetornaCaminho({_sessao.TraduzPalavra("Manutenções"), _sessao.TraduzPalavra("Números Especiais")}))
            dt.Rows.Add(34, RetornaCaminho({_sessao.TraduzPalavra("Manutenções"), _sessao.TraduzPalavra("Perguntas Adicionais")}))
            dt.Rows.Add(35, RetornaCaminho({_sessao.TraduzPalavra("Manutenções"), _sessao.TraduzPalavra("Tipos de Fotos de Cadastro")}))
            ' The Fichas group exists only for AcademiaNet. Anamnese (38) is always present there,
            ' while Avaliação (53) and Treino Padrão (68) also need UsaMiniAcesso to be false.
            If _sessao.TipoSistema = TiposSistema.AcademiaNet Then
                dt.Rows.Add(38, RetornaCaminho({_sessao.TraduzPalavra("Manutenções"), _sessao.TraduzPalavra("Fichas"), _sessao.TraduzPalavra("Fichas de Anamnese")}))

                If Not UsaMiniAcesso Then
                    dt.Rows.Add(53, RetornaCaminho({_sessao.TraduzPalavra("Manutenções"), _sessao.TraduzPalavra("Fichas"), _sessao.TraduzPalavra("Fichas de Avaliação")}))
                    dt.Rows.Add(68, RetornaCaminho({_sessao.TraduzPalavra("Manutenções"), _sessao.TraduzPalavra("Fichas"), _sessao.TraduzPalavra("Fichas de Treino Padrão")}))
                End If
            End If

            ' Plantas Baixas and the two Recepção screens (43, 44) are listed only for
            ' SistemaPrincipal, under their own top-level menus.
            If _sessao.TipoSistema = TiposSistema.SistemaPrincipal Then
                dt.Rows.Add(40, RetornaCaminho({_sessao.TraduzPalavra("Relatórios"), _sessao.TraduzPalavra("Plantas Baixas")}))
                dt.Rows.Add(43, RetornaCaminho({_sessao.TraduzPalavra("Recepção"), _sessao.TraduzPalavra("Movimentação de Objetos")}))
                dt.Rows.Add(44, RetornaCaminho({_sessao.TraduzPalavra("Recepção"), _sessao.TraduzPalavra("Movimentação de Notas Fiscais")}))
            End If

            ' Custom reports (65) are listed last for every system type that reaches this method.
            dt.Rows.Add(65, RetornaCaminho({_sessao.TraduzPalavra("Relatórios"), _sessao.TraduzPalavra("Personalizados"), _sessao.TraduzPalavra("Cadastros")}))
        Catch er As Exception
            ' The error is logged and execution continues to the return, so callers receive a
            ' partial table rather than an exception.
            GravaErro(_sessao, er)
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Offset that separates classification screen ids from TiposTelasCadastro values. It must stay
    ''' above the largest enum value (68) so the two ranges do not overlap. Changing it would orphan
    ''' every classification restriction already stored. A classification id within 10000 of
    ''' Integer.MaxValue overflows the addition, which VB's default checked arithmetic reports as an
    ''' OverflowException.
    ''' </summary>
    Public Const ADD_CLASSIFICACAO As Integer = 10000
    ''' <summary>
    ''' Fixed list for EstacionamentoNet, with no classification screens and no branching on other
    ''' system types; only the filter names remain conditional. Unlike the main list, it includes
    ''' Tarifas (55), Convênios (66), Impostos (67), Estações (57) and Tipos de Veículos (56). It
    ''' omits Funções (25) and Opções de Limpeza (31).
    ''' </summary>
    Private Function RetornaDtTelasCadastroEstacionamento() As DataTable
        Dim dt As New DataTable
        Try
            Dim cnsult = New Consultas(_sessao)
            Dim nome_filtro1_plural As String = _sessao.LerConfig("Nome_Filtro1_Plural")
            Dim nome_filtro2_plural As String = _sessao.LerConfig("Nome_Filtro2_Plural")
            Dim nome_filtro3_plural As String = _sessao.LerConfig("Nome_Filtro3_Plural")
            Dim nome_filtro4_plural As String = _sessao.LerConfig("Nome_Filtro4_Plural")
            Dim nome_filtro5_plural As String = _sessao.LerConfig("Nome_Filtro5_Plural")

            dt.Columns.Add("id", GetType(Integer))
            dt.Columns.Add("caminho", GetType(String))

            dt.Rows.Add(0, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Empresas")}))
            dt.Rows.Add(1, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Pessoas")}))
            dt.Rows.Add(2, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Classificações")}))

            If nome_filtro1_plural.Length > 0 Then dt.Rows.Add(12, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Filtro de Pessoas"), nome_filtro1_plural}))
            If nome_filtro2_plural.Length > 0 Then dt.Rows.Add(13, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Filtro de Pessoas"), nome_filtro2_plural}))
            If nome_filtro3_plural.Length > 0 Then dt.Rows.Add(14, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Filtro de Pessoas"), nome_filtro3_plural}))
            If nome_filtro4_plural.Length > 0 Then dt.Rows.Add(15, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Filtro de Pessoas"), nome_filtro4_plural}))
            If nome_filtro5_plural.Length > 0 Then dt.Rows.Add(16, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Filtro de Pessoas"), nome_filtro5_plural}))

            dt.Rows.Add(3, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Controle de Acesso"), _sessao.TraduzPalavra("Horários")}))
            dt.Rows.Add(4, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Controle de Acesso"), _sessao.TraduzPalavra("Níveis")}))
            dt.Rows.Add(5, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Controle de Acesso"), _sessao.TraduzPalavra("Liberações Extras")}))
            dt.Rows.Add(6, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Controle de Acesso"), _sessao.TraduzPalavra("Bloqueios Extras")}))
            dt.Rows.Add(7, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Controle de Acesso"), _sessao.TraduzPalavra("Ambientes")}))

            ' Id 55 is the TabelaDePreco enum value, shown here under the label Tarifas.
            dt.Rows.Add(55, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Financeiro"), _sessao.TraduzPalavra("Tarifas")}))
            dt.Rows.Add(66, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Financeiro"), _sessao.TraduzPalavra("Convênios")}))
            dt.Rows.Add(67, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Financeiro"), _sessao.TraduzPalavra("Impostos")}))
            dt.Rows.Add(8, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Financeiro"), _sessao.TraduzPalavra("Serviços")}))
            dt.Rows.Add(9, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Financeiro"), _sessao.TraduzPalavra("Contas Correntes")}))
            dt.Rows.Add(10, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Financeiro"), _sessao.TraduzPalavra("Bancos")}))
            dt.Rows.Add(11, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Financeiro"), _sessao.TraduzPalavra("Tipos de Serviços")}))

            dt.Rows.Add(57, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Estações")}))
            ' Veículos is unconditional here, while the main list requires UsarControleVeiculos.
            dt.Rows.Add(21, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Veículos")}))
            dt.Rows.Add(56, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Tipos de Veículos")}))
            dt.Rows.Add(20, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Feriados")}))
            dt.Rows.Add(17, RetornaCaminho({_sessao.TraduzPalavra("Cadastros"), _sessao.TraduzPalavra("Estados Civis")}))

            dt.Rows.Add(37, RetornaCaminho({_sessao.TraduzPalavra("Movimentações"), _sessao.TraduzPalavra("Gerar Contas a Receber") & " (" & _sessao.TraduzPalavra("Agendamento") & ")"}))
            dt.Rows.Add(58, RetornaCaminho({_sessao.TraduzPalavra("Movimentações"), _sessao.TraduzPalavra("Controle de Acesso"), _sessao.TraduzPalavra("Receber de Arquivo") & " (" & _sessao.TraduzPalavra("Agendamento") & ")"}))
            dt.Rows.Add(22, RetornaCaminho({_sessao.TraduzPalavra("Manutenções"), _sessao.TraduzPalavra("Usuários"), _sessao.TraduzPalavra("Cadastro")}))
            dt.Rows.Add(23, RetornaCaminho({_sessao.TraduzPalavra("Manutenções"), _sessao.TraduzPalavra("Equipamentos"), _sessao.TraduzPalavra("Controladores de Acessos"), _sessao.TraduzPalavra("Cadastro")}))
            dt.Rows.Add(24, RetornaCaminho({_sessao.TraduzPalavra("Manutenções"), _sessao.TraduzPalavra("Equipamentos"), _sessao.TraduzPalavra("Controladores de Acessos"), _sessao.TraduzPalavra("Agendamento de Comunicação")}))
            dt.Rows.Add(26, RetornaCaminho({_sessao.TraduzPalavra("Manutenções"), _sessao.TraduzPalavra("Equipamentos"), _sessao.TraduzPalavra("Controladores de Acessos"), _sessao.TraduzPalavra("Mensagens Específicas")}))
            dt.Rows.Add(27, RetornaCaminho({_sessao.TraduzPalavra("Manutenções"), _sessao.TraduzPalavra("Equipamentos"), _sessao.TraduzPalavra("Equipamentos Especiais")}))
            dt.Rows.Add(28, RetornaCaminho({_sessao.TraduzPalavra("Manutenções"), _sessao.TraduzPalavra("Equipamentos"), _sessao.TraduzPalavra("Câmeras")}))
            ' Processos (30) comes before Atualizações Automáticas (29) here, the reverse of the
            ' main list. Row order only affects display order, not the ids.
            dt.Rows.Add(30, RetornaCaminho({_sessao.TraduzPalavra("Manutenções"), _sessao.TraduzPalavra("Processos")}))
            dt.Rows.Add(29, RetornaCaminho({_sessao.TraduzPalavra("Manutenções"), _sessao.TraduzPalavra("Serviços Online"), _sessao.TraduzPalavra("Atualizações Automáticas") & " (" & _sessao.TraduzPalavra("Agendamento") & ")"}))
            dt.Rows.Add(36, RetornaCaminho({_sessao.TraduzPalavra("Manutenções"), _sessao.TraduzPalavra("Banco de Dados"), _sessao.TraduzPalavra("Cópia de Segurança") & " (" & _sessao.TraduzPalavra("Agendamento") & ")"}))
            dt.Rows.Add(32, RetornaCaminho({_sessao.TraduzPalavra("Manutenções"), _sessao.TraduzPalavra("Importação de Pessoas") & " (" & _sessao.TraduzPalavra("Agendamento") & ")"}))
            dt.Rows.Add(33, RetornaCaminho({_sessao.TraduzPalavra("Manutenções"), _sessao.TraduzPalavra("Números Especiais")}))
            dt.Rows.Add(34, RetornaCaminho({_sessao.TraduzPalavra("Manutenções"), _sessao.TraduzPalavra("Perguntas Adicionais")}))
            dt.Rows.Add(35, RetornaCaminho({_sessao.TraduzPalavra("Manutenções"), _sessao.TraduzPalavra("Tipos de Fotos de Cadastro")}))

            dt.Rows.Add(65, RetornaCaminho({_sessao.TraduzPalavra("Relatórios"), _sessao.TraduzPalavra("Personalizados"), _sessao.TraduzPalavra("Cadastros")}))
        Catch er As Exception
            ' As in the main list, the error is logged and the rows built so far are returned.
            GravaErro(_sessao, er)
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Joins already-translated segments with "|", so {"Cadastros","Empresas"} becomes
    ''' "Cadastros|Empresas". A segment that itself contains "|", such as a configured filter name,
    ''' adds an extra apparent level.
    ''' </summary>
    Private Function RetornaCaminho(locais() As String) As String
        Return String.Join("|", locais)
    End Function
    ''' <summary>
    ''' Shared by both check overloads and given the already-encoded screen integer. For any system
    ''' type other than ClubeNet, AcademiaNet, SistemaPrincipal, ModuloRecepcao or
    ''' EstacionamentoNet, it returns False without touching the database, so no restriction ever
    ''' applies there.
    ''' </summary>
    Private Function _VerificaRestricaoCadastro(UsuarioID As Integer, Tela As Integer, Acao As TiposAcao) As Boolean
        If _sessao.TipoSistema <> TiposSistema.ClubeNet AndAlso _sessao.TipoSistema <> TiposSistema.AcademiaNet AndAlso _sessao.TipoSistema <> TiposSistema.SistemaPrincipal AndAlso _sessao.TipoSistema <> TiposSistema.ModuloRecepcao AndAlso _sessao.TipoSistema <> TiposSistema.EstacionamentoNet Then Return False

        Dim dbComando As IDBConnection = Cria_Database(_sessao)
        ' Values go in as typed parameters rather than concatenated text. Only the existence of a
        ' matching row matters, not its content.
        Dim Selcom As String = "select usuario_id from restricoes_cadastros where usuario_id = @usuario_id and tela = @tela and acao = @acao"
        dbComando.PreparaSelectComando(Selcom)
        dbComando.Insere_Parametro("@usuario_id", UsuarioID, TiposCampos.Int32)
        dbComando.Insere_Parametro("@tela", Tela, TiposCampos.Int32)
        dbComando.Insere_Parametro("@acao", CInt(Acao), TiposCampos.Int32)
        ' The Using block disposes the result table even though both paths return from inside it.
        ' The method returns True for one or more matching rows and False for none.
        Using Dt As DataTable = dbComando.RetornaSelectComando
            If Dt.Rows.Count > 0 Then Return True
            Return False
        End Using
    End Function
    ''' <summary>
    ''' Shared by both insert overloads and given the already-encoded screen integer. Unlike the
    ''' check, it applies no system-type filter, so rows can be written that
    ''' _VerificaRestricaoCadastro ignores for unsupported system types.
    ''' </summary>
    Private Sub _IncluirRestricao(UsuarioID As Integer, Tela As Integer, Acao As TiposAcao)
        Dim dbComando As IDBConnection = Cria_Database(_sessao)
        dbComando.Inicia_Insert("restricoes_cadastros")
        dbComando.Insere_Campo("usuario_id", UsuarioID, TiposCampos.Int32)
        dbComando.Insere_Campo("tela", Tela, TiposCampos.Int32)
        ' The enum is stored as its number (Incluir 0, Alterar 1, Excluir 2), matching the CInt
        ' used by the check query.
        dbComando.Insere_Campo("acao", CInt(Acao), TiposCampos.Int32)
        dbComando.Atualiza()
    End Sub

End Class
