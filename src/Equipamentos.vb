' Reads and writes equipment records in the equipamentos table, plus their consistency links,
' time-between-accesses rules and per-device flags such as the communicating timestamp and the
' station. Database methods get a connection from Cria_Database or Consultas using the session
' kept since construction, so calls share only that session. Inclusion and alteration first run
' Checa_Dados, which normalizes and validates the structure. They then check descricao and IP for
' duplicates, and only then write every column, storing zero-valued optional numbers as NULL;
' LoadData reverses that mapping. Columns written and read depend on EhEstacionamentoNet and
' EhAcessoNet, and models 22 and 24 keep their configuration in config_ext.
Imports System.Text
Imports Galnelia.DBA

Public Class Equipamentos

#Region "Sessão"

    ''' <summary>
    ''' Session passed to every helper. Its DadosUsuario.ID stamps the creation and alteration
    ''' columns and feeds the restriction and user checks. Its TipoSistema and product flags decide
    ''' which checks run and which columns are written and read.
    ''' </summary>
    Private minhaSESSAO As Sessao

    ''' <summary>
    ''' Only stores the session; no connection is opened here, since each database method creates
    ''' its own from this field.
    ''' </summary>
    Sub New(ByRef SessaoAtual As Sessao)
        minhaSESSAO = SessaoAtual
    End Sub

#End Region

#Region "Enumeradores"

    ''' <summary>
    ''' Zero is never written as a number: the save methods store NULL for Nenhum, and LoadData
    ''' turns a NULL ignorar_registro or ignorar_cobranca_ref back into Nenhum.
    ''' </summary>
    Public Enum TiposIgnorarRegistro As Byte
        Nenhum = 0
        Entrada = 1
        Saida = 2
    End Enum

    ''' <summary>
    ''' Saved as its byte value in integracao_config. A NULL column leaves IntegracaoConfig
    ''' unchanged in LoadData, which for a fresh structure is AcessoEPonto.
    ''' </summary>
    Public Enum TipoIntegracaoEquip As Byte
        AcessoEPonto = 0
        Ponto = 1
        Acesso = 2
    End Enum

    ''' <summary>
    ''' Model numbers (equipamentos.tipo) the drivers test by name.
    ''' </summary>
    Public Enum TipoEquipamento As Byte
        Card_V = 3
        ControlID = 26
        McaNet = 22
        Mca = 24
    End Enum

#End Region

#Region "Constantes Para Config do Equipamento"

    Public Structure stuCONFIG
        Public MensagemPadrao As String
        Public SenhaTecnica As String
        Public ComunicacaoOnline As Boolean
        Public Teclado As Byte
        Public TipoLeitor2 As Byte
        Public Leitor2 As Byte
        Public Modo1N As Boolean
        Public Barras As Byte
        Public PadraoBarras As Byte
        Public Magnetico As Byte
        Public PadraoMagnetico As Byte
        Public Sensor1 As Byte
        Public Sensor2 As Byte
    End Structure

#End Region

    ''' <summary>
    ''' One equipamentos row as the save and load methods see it. For most optional integer fields
    ''' (Velocidade, PortaCOM, TempoAcionamento, ControladorID, the Processo ids and others), zero
    ''' means unset: the saves write NULL for zero, and LoadData leaves the field untouched for
    ''' NULL. Config carries config_ext for models 22 and 24 and config otherwise.
    ''' AcessoSomenteEmGrupo has no column of its own; it is stored as whether acesso_grupo_pessoas
    ''' is NULL.
    ''' </summary>
    Public Structure stuEQUIPAMENTO
        Public ID As Integer
        Public Codigo As String
        Public Descricao As String
        Public Tipo As Byte
        Public Online As Boolean
        Public Velocidade As Integer
        Public PortaCOM As Short
        Public TipoComunicacao As TipoComunicacao
        Public IP As String
        Public TempoAcionamento As Integer
        Public Catraca As Boolean
        Public IgnorarRegistro As TiposIgnorarRegistro
        Public LadoAutomatico As Boolean
        Public ControlarGiro As Boolean
        Public SolicitarSenha As Boolean
        Public Config As String
        Public ControlarUrna As Boolean
        Public DesativarVisitantes As Boolean
        Public UsarDescriptografia As Boolean
        Public ControlarEstacionamento As Boolean
        Public ControlarClaviculario As Boolean
        Public VersaoEpron As Integer
        Public TempoMsg As Integer
        Public RevistaAcessos As Integer
        Public AmbienteID As Integer
        Public ControladorID As Integer
        Public ControlarRefeitorio As Boolean
        Public CameraID As Integer
        Public IntegracaoConfig As TipoIntegracaoEquip
        ''' <summary>
        ''' Filled only by LoadData from the creation and alteration columns; the save methods
        ''' ignore it and stamp those columns from the session user and Now instead.
        ''' </summary>
        Public ControleReg As ControleDeRegistro
        Public IgnorarCobranca As TiposIgnorarRegistro
        Public ProcessoLiberadoID As Integer
        Public ProcessoNegadoID As Integer
        Public ProcessoConectadoID As Integer
        Public ProcessoDesconectadoID As Integer
        Public AcessoAEmpresa As Boolean
        Public ConsultaSaldo As Boolean
        Public ControlarVisitas As Boolean
        Public CatracaSaidaID As Integer
        Public ComunicarServidor As Boolean
        Public AcessoSomenteEmGrupo As Boolean
        Public AcessoGrupoPessoas As Byte
        Public AcessoGrupoSegundos As Short
        ''' <summary>
        ''' Nullable so that "no value" stays apart from zero. No value is saved as NULL while 0 is
        ''' saved as 0, and RetornaTabelaEspecificaRefeicao reports those two cases differently.
        ''' </summary>
        Public TabelaEspecificaRefeicao As Integer?
        Public ControlarTicketsEstacionamento As Boolean
        Public ConsistirSomenteVisitantes As Boolean
        ''' <summary>
        ''' Written and read only when EhEstacionamentoNet is true; zero is saved as NULL.
        ''' </summary>
        Public TipoVeiculoId As Integer
    End Structure

    ''' <summary>
    ''' Returned by IncluirEquipamento and AlterarEquipamento. Checa_Dados produces the validation
    ''' values, and the duplicate and existence checks produce DescricaoJaExistente, IPJaExistente
    ''' and RegistroNaoEncontrado. OK is also returned, with nothing written, when
    ''' VerificaRestricaoCadastro returns True.
    ''' </summary>
    Public Enum ResultadoGravacaoEquipamento As Byte
        OK = 0
        CodigoVazio = 1
        CodigoCaracsInvalidos = 2
        DescricaoVazia = 3
        DescricaoJaExistente = 4
        DescricaoCaracsInvalidos = 5
        TipoVazio = 6
        IPCaracsInvalidos = 7
        ConfigCaracsInvalidos = 8
        IPVazio = 9
        IPJaExistente = 10
        PortaComVazia = 11
        VelocidadeVazia = 12
        PortaLPTVazia = 13
        CodigoDeveSerNumerico = 14
        AcessoGrupoPessoasInvalido = 15
        AcessoGrupoSegundosInvalido = 16
        RegistroNaoEncontrado = 17
        UsuarioNaoEncontrado = 18
    End Enum

    ''' <summary>
    ''' Returned by ExcluirEquipamento, which stops at the first blocking reference it finds.
    ''' RegistrosEmAcessos covers both eventos_acessos and eventos_registros, depending on the
    ''' product.
    ''' </summary>
    Public Enum ResultadoExclusaoEquipamento As Byte
        OK = 0
        RegistrosEmAcessos = 1
        RegistrosEmEquipamentosConsistencia = 2
        RegistrosEmControladorID = 3
        RegistrosEmNiveis = 4
        RegistrosEmTempoEntreAcessos = 5
        RegistrosEmRestricoesUsuarios = 6
        RegistroNaoEncontrado = 7
        UsuarioNaoEncontrado = 8
    End Enum

    ''' <summary>
    ''' True when at least one row has acesso_empresa set; the boolean literal is formatted for the
    ''' current database by BooleanSQL.
    ''' </summary>
    Public Function TemEquipamentoControlaEmpresa() As Boolean
        Dim DBA As IDBConnection = Cria_Database(minhaSESSAO)
        Dim DT As DataTable = DBA.RetornaTabela("select id from equipamentos where acesso_empresa = " & DBA.BooleanSQL(True))
        Return DT.Rows.Count > 0
    End Function

    ''' <summary>
    ''' Validates, checks for duplicates and then inserts one row. DadosEquipamento is a by-value
    ''' copy handed ByRef to Checa_Dados, so the normalized values it sets (trimmed code and
    ''' description, cleared IP, port and speed per communication type) are the ones inserted. The
    ''' caller's own structure stays as passed.
    ''' </summary>
    Public Function IncluirEquipamento(DadosEquipamento As stuEQUIPAMENTO) As ResultadoGravacaoEquipamento
        Dim DBA As IDBConnection
        Dim Resultado As ResultadoGravacaoEquipamento

        Try

            'Verifica se usuário tem permissão de acesso a essa tela de cadastro
            Dim oRestricoes As New RestricoesCadastros(minhaSESSAO)

            ' When VerificaRestricaoCadastro returns True the method returns OK immediately, so OK
            ' alone does not tell a caller that a row was inserted.
            If oRestricoes.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Equipamentos, RestricoesCadastros.TiposAcao.Incluir) Then Return Equipamentos.ResultadoGravacaoEquipamento.OK

            DBA = Cria_Database(minhaSESSAO)

            '//
            '//  Checa os parâmetros de inclusão
            '//
            Resultado = Checa_Dados(DadosEquipamento, DBA)
            ' Any validation failure returns before the duplicate queries run; a structure with an
            ' empty description and a repeated IP reports DescricaoVazia.
            If Resultado <> ResultadoGravacaoEquipamento.OK Then
                Return Resultado
            End If

            '//
            '//  Checa se registro está duplicado na gravação de um novo registro
            '//
            DBA.PreparaSelectComando("SELECT ID FROM equipamentos WHERE descricao = @descricao")
            ' Both duplicate checks run and each may overwrite Resultado. When the description and
            ' the IP are both already used, the later IP check wins and IPJaExistente is returned.
            ' An empty or whitespace-only IP skips the IP check, so devices may share a blank IP.
            DBA.Insere_Parametro("@descricao", DadosEquipamento.Descricao, TiposCampos.String)
            If DBA.RetornaSelectComando.Rows.Count > 0 Then
                Resultado = ResultadoGravacaoEquipamento.DescricaoJaExistente
            End If

            If Not String.IsNullOrEmpty(DadosEquipamento.IP) AndAlso Not DadosEquipamento.IP.Trim.Equals("") Then
                DBA.PreparaSelectComando("select id from equipamentos where ip = @ip")
                DBA.Insere_Parametro("@ip", DadosEquipamento.IP, TiposCampos.String)
                If DBA.RetornaSelectComando.Rows.Count > 0 Then
                    Resultado = ResultadoGravacaoEquipamento.IPJaExistente
                End If
            End If

            '//
            '//  Inclui registro após as checagens
            '//
            If Resultado = ResultadoGravacaoEquipamento.OK Then

                ' The insert collects columns until Atualiza at the end. Optional numeric fields
                ' follow one rule throughout: zero is stored as DBNull, and LoadData leaves the
                ' field untouched for NULL, so a Velocidade of 0 round-trips as 0 through a NULL
                ' column.
                DBA.Inicia_Insert("equipamentos")

                DBA.Insere_Campo("codigo", DadosEquipamento.Codigo, TiposCampos.String)
                DBA.Insere_Campo("descricao", DadosEquipamento.Descricao, TiposCampos.String)
                DBA.Insere_Campo("tipo", DadosEquipamento.Tipo, TiposCampos.Int)
                DBA.Insere_Campo("on_line", DadosEquipamento.Online, TiposCampos.Boolean)
                If DadosEquipamento.Velocidade = 0 Then
                    DBA.Insere_Campo("velocidade", DBNull.Value, TiposCampos.Int)
                Else
                    DBA.Insere_Campo("velocidade", DadosEquipamento.Velocidade, TiposCampos.Int)
                End If
                If DadosEquipamento.PortaCOM = 0 Then
                    DBA.Insere_Campo("porta_com", DBNull.Value, TiposCampos.Int)
                Else
                    DBA.Insere_Campo("porta_com", DadosEquipamento.PortaCOM, TiposCampos.Int)
                End If
                ' TipoComunicacao is stored as its integer value. The IP string is written as is,
                ' including the empty string Checa_Dados sets for Serial, Paralela and USB.
                DBA.Insere_Campo("tipo_com", CInt(DadosEquipamento.TipoComunicacao), TiposCampos.Int)
                DBA.Insere_Campo("ip", DadosEquipamento.IP, TiposCampos.String)
                If DadosEquipamento.TempoAcionamento = 0 Then
                    DBA.Insere_Campo("tempo_acionamento", DBNull.Value, TiposCampos.Int)
                Else
                    DBA.Insere_Campo("tempo_acionamento", DadosEquipamento.TempoAcionamento, TiposCampos.Int)
                End If
                DBA.Insere_Campo("catraca", DadosEquipamento.Catraca, TiposCampos.Boolean)
                ' Nenhum (0) is written as NULL; Entrada and Saida are written as 1 and 2.
                If DadosEquipamento.IgnorarRegistro = 0 Then
                    DBA.Insere_Campo("ignorar_registro", DBNull.Value, TiposCampos.Int)
                Else
                    DBA.Insere_Campo("ignorar_registro", CInt(DadosEquipamento.IgnorarRegistro), TiposCampos.Int)
                End If
                DBA.Insere_Campo("lado_automatico", DadosEquipamento.LadoAutomatico, TiposCampos.Boolean)
                DBA.Insere_Campo("controlar_giro", DadosEquipamento.ControlarGiro, TiposCampos.Boolean)
                DBA.Insere_Campo("solicita_senha", DadosEquipamento.SolicitarSenha, TiposCampos.Boolean)
                ' Models 22 and 24 write their configuration into config_ext and leave config
                ' unset; every other model does the reverse. RetornaConfig, SalvaConfig and
                ' LoadData rely on the same split.
                If DadosEquipamento.Tipo = 22 Or DadosEquipamento.Tipo = 24 Then
                    DBA.Insere_Campo("config_ext", DadosEquipamento.Config, TiposCampos.String)
                Else
                    DBA.Insere_Campo("config", DadosEquipamento.Config, TiposCampos.String)
                End If

                ' Parking installations write only the ticket and vehicle-type columns, and all
                ' other installations write the access-control group instead. LoadData and
                ' LocalizarEquipamento by id read back the same groups under the same test.
                If modPUBLICO.EhEstacionamentoNet(minhaSESSAO) Then
                    DBA.Insere_Campo("controlar_tickets", DadosEquipamento.ControlarTicketsEstacionamento, TiposCampos.Boolean)
                    ' Nothing converts to 0 for an Integer, so both comparisons test the same
                    ' value; an unset vehicle type is saved as NULL.
                    If DadosEquipamento.TipoVeiculoId = Nothing Or DadosEquipamento.TipoVeiculoId = 0 Then
                        DBA.Insere_Campo("tipo_veiculo_id", DBNull.Value, TiposCampos.Int)
                    Else
                        DBA.Insere_Campo("tipo_veiculo_id", DadosEquipamento.TipoVeiculoId, TiposCampos.Int)
                    End If
                Else
                    DBA.Insere_Campo("controlar_urna", DadosEquipamento.ControlarUrna, TiposCampos.Boolean)
                    DBA.Insere_Campo("desativar_visitantes", DadosEquipamento.DesativarVisitantes, TiposCampos.Boolean)
                    DBA.Insere_Campo("usar_descripto", DadosEquipamento.UsarDescriptografia, TiposCampos.Boolean)
                    DBA.Insere_Campo("controlar_estacionamento", DadosEquipamento.ControlarEstacionamento, TiposCampos.Boolean)
                    DBA.Insere_Campo("controlar_claviculario", DadosEquipamento.ControlarClaviculario, TiposCampos.Boolean)
                    If DadosEquipamento.RevistaAcessos = 0 Then
                        DBA.Insere_Campo("revista_acessos", DBNull.Value, TiposCampos.Int)
                    Else
                        DBA.Insere_Campo("revista_acessos", DadosEquipamento.RevistaAcessos, TiposCampos.Int)
                    End If
                    If DadosEquipamento.ControladorID = 0 Then
                        DBA.Insere_Campo("controlador_id", DBNull.Value, TiposCampos.Int)
                    Else
                        DBA.Insere_Campo("controlador_id", DadosEquipamento.ControladorID, TiposCampos.Int)
                    End If
                    DBA.Insere_Campo("controlar_refeitorio", DadosEquipamento.ControlarRefeitorio, TiposCampos.Boolean)
                    ' The enum is narrowed to a byte before being stored, and AcessoEPonto is kept
                    ' as 0 rather than turned into NULL as the optional ids are.
                    DBA.Insere_Campo("integracao_config", CByte(DadosEquipamento.IntegracaoConfig), TiposCampos.Int)
                    If DadosEquipamento.IgnorarCobranca = 0 Then
                        DBA.Insere_Campo("ignorar_cobranca_ref", DBNull.Value, TiposCampos.Int)
                    Else
                        DBA.Insere_Campo("ignorar_cobranca_ref", CInt(DadosEquipamento.IgnorarCobranca), TiposCampos.Int)
                    End If
                    DBA.Insere_Campo("acesso_empresa", DadosEquipamento.AcessoAEmpresa, TiposCampos.Boolean)
                    DBA.Insere_Campo("consulta_saldo", DadosEquipamento.ConsultaSaldo, TiposCampos.Boolean)
                    DBA.Insere_Campo("controlar_visitas", DadosEquipamento.ControlarVisitas, TiposCampos.Boolean)
                    If DadosEquipamento.CatracaSaidaID = 0 Then
                        DBA.Insere_Campo("catraca_saida_id", DBNull.Value, TiposCampos.Int)
                    Else
                        DBA.Insere_Campo("catraca_saida_id", DadosEquipamento.CatracaSaidaID, TiposCampos.Int)
                    End If
                End If

                If DadosEquipamento.VersaoEpron = 0 Then
                    DBA.Insere_Campo("versao_epron", DBNull.Value, TiposCampos.Int)
                Else
                    DBA.Insere_Campo("versao_epron", CInt(DadosEquipamento.VersaoEpron), TiposCampos.Int)
                End If

                If DadosEquipamento.TempoMsg = 0 Then
                    DBA.Insere_Campo("tempo_msg", DBNull.Value, TiposCampos.Int)
                Else
                    DBA.Insere_Campo("tempo_msg", CInt(DadosEquipamento.TempoMsg), TiposCampos.Int)
                End If

                If DadosEquipamento.AmbienteID = 0 Then
                    DBA.Insere_Campo("ambiente_id", DBNull.Value, TiposCampos.Int)
                Else
                    DBA.Insere_Campo("ambiente_id", CInt(DadosEquipamento.AmbienteID), TiposCampos.Int)
                End If

                ' Unlike the neighbouring fields, this test is > 0, so a negative CameraID is
                ' stored as NULL, just as zero is.
                If DadosEquipamento.CameraID > 0 Then
                    DBA.Insere_Campo("camera_id", CInt(DadosEquipamento.CameraID), TiposCampos.Int)
                Else
                    DBA.Insere_Campo("camera_id", DBNull.Value, TiposCampos.Int)
                End If

                If DadosEquipamento.ProcessoLiberadoID = 0 Then
                    DBA.Insere_Campo("processo_id_liberado", DBNull.Value, TiposCampos.Int)
                Else
                    DBA.Insere_Campo("processo_id_liberado", CInt(DadosEquipamento.ProcessoLiberadoID), TiposCampos.Int)
                End If

                If DadosEquipamento.ProcessoNegadoID = 0 Then
                    DBA.Insere_Campo("processo_id_negado", DBNull.Value, TiposCampos.Int)
                Else
                    DBA.Insere_Campo("processo_id_negado", CInt(DadosEquipamento.ProcessoNegadoID), TiposCampos.Int)
                End If

                If DadosEquipamento.ProcessoConectadoID = 0 Then
                    DBA.Insere_Campo("processo_id_conectado", DBNull.Value, TiposCampos.Int)
                Else
                    DBA.Insere_Campo("processo_id_conectado", CInt(DadosEquipamento.ProcessoConectadoID), TiposCampos.Int)
                End If

                If DadosEquipamento.ProcessoDesconectadoID = 0 Then
                    DBA.Insere_Campo("processo_id_desconectado", DBNull.Value, TiposCampos.Int)
                Else
                    DBA.Insere_Campo("processo_id_desconectado", CInt(DadosEquipamento.ProcessoDesconectadoID), TiposCampos.Int)
                End If

                DBA.Insere_Campo("comunicar_servidor", DadosEquipamento.ComunicarServidor, TiposCampos.Boolean)

                ' Group-access and meal-table columns are written only for EhAcessoNet
                ' installations. The group limits are written only when AcessoSomenteEmGrupo is
                ' set; otherwise both are NULL, and LoadData reads that NULL in
                ' acesso_grupo_pessoas back as AcessoSomenteEmGrupo = False.
                If modPUBLICO.EhAcessoNet(minhaSESSAO) Then
                    If DadosEquipamento.AcessoSomenteEmGrupo Then
                        DBA.Insere_Campo("acesso_grupo_pessoas", DadosEquipamento.AcessoGrupoPessoas, TiposCampos.Int)
                        DBA.Insere_Campo("acesso_grupo_segundos", DadosEquipamento.AcessoGrupoSegundos, TiposCampos.Int)
                    Else
                        DBA.Insere_Campo("acesso_grupo_pessoas", DBNull.Value, TiposCampos.Int)
                        DBA.Insere_Campo("acesso_grupo_segundos", DBNull.Value, TiposCampos.Int)
                    End If

                    ' A TabelaEspecificaRefeicao without a value becomes NULL; a value of 0 is
                    ' kept as 0.
                    If Not DadosEquipamento.TabelaEspecificaRefeicao.HasValue Then
                        DBA.Insere_Campo("tabela_especifica_refeicao", DBNull.Value, TiposCampos.Int)
                    Else
                        DBA.Insere_Campo("tabela_especifica_refeicao", DadosEquipamento.TabelaEspecificaRefeicao, TiposCampos.Int)
                    End If

                    DBA.Insere_Campo("consistir_somente_visitantes", DadosEquipamento.ConsistirSomenteVisitantes, TiposCampos.Boolean)
                End If

                ' Creation columns come from the session user and the local clock, never from the
                ' passed structure.
                DBA.Insere_Campo("criacao_usu_id", minhaSESSAO.DadosUsuario.ID, TiposCampos.Int)
                DBA.Insere_Campo("criacao_data", Now, TiposCampos.DateTime)

                DBA.Atualiza()

                Resultado = ResultadoGravacaoEquipamento.OK

                ' The insert does not return the new id, so RetornaID looks it up again by
                ' description for the log entry; this depends on descriptions being unique, which
                ' the check above enforces for rows added here. Code 52 is used only here, 53 by
                ' the alteration paths and 54 by deletion.
                modPUBLICO.GeraLog(minhaSESSAO, 52, "ID " & RetornaID(DadosEquipamento.Descricao))
            End If

            Return Resultado

        Catch ex As Exception
            ' The catch rethrows unchanged, so database exceptions reach the caller with their
            ' original stack and no result is returned.
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Same flow as IncluirEquipamento but against an existing row: validation, existence,
    ''' duplicate checks that ignore this id, then an update. Unlike inclusion, each later check
    ''' runs only while Resultado is still OK, so the first failure found is the one returned.
    ''' </summary>
    Public Function AlterarEquipamento(EquipamentoID As Integer, DadosEquipamento As stuEQUIPAMENTO) As ResultadoGravacaoEquipamento
        Dim DBA As IDBConnection
        Dim Resultado As ResultadoGravacaoEquipamento

        Try

            'Verifica se usuário tem permissão de acesso a essa tela de cadastro
            Dim oRestricoes As New RestricoesCadastros(minhaSESSAO)

            ' As in inclusion, a restricted user gets OK back with nothing updated.
            If oRestricoes.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Equipamentos, RestricoesCadastros.TiposAcao.Alterar) Then Return Equipamentos.ResultadoGravacaoEquipamento.OK

            Dim DadosEquipamentoANT As stuEQUIPAMENTO
            DBA = Cria_Database(minhaSESSAO)

            '//
            '//  Checa os parâmetros de inclusão
            '//
            Resultado = Checa_Dados(DadosEquipamento, DBA)
            ' A validation failure returns before the existence check, so an invalid structure for
            ' a missing id reports the validation error, not RegistroNaoEncontrado.
            If Resultado <> ResultadoGravacaoEquipamento.OK Then
                Return Resultado
            End If

            '//
            '//  Checa se o registro existe para alterações
            '//
            If Not DBA.TemRegistros("SELECT ID FROM equipamentos WHERE ID = " & EquipamentoID) Then
                ' Once this is set, the duplicate checks below are skipped, nothing is written and
                ' RegistroNaoEncontrado is returned.
                Resultado = ResultadoGravacaoEquipamento.RegistroNaoEncontrado
            End If

            '//
            '//  Checa se registro está duplicado com outro registro
            '//
            If Resultado = ResultadoGravacaoEquipamento.OK Then
                ' Excluding the row's own id lets a device keep its current description. For
                ' example, saving id 7 with the description already on id 7 passes, while using
                ' the description of id 9 returns DescricaoJaExistente.
                DBA.PreparaSelectComando("SELECT ID FROM equipamentos WHERE ID <> @id AND descricao = @descricao")
                DBA.Insere_Parametro("@id", EquipamentoID, TiposCampos.Int)
                DBA.Insere_Parametro("@descricao", DadosEquipamento.Descricao, TiposCampos.String)
                If DBA.RetornaSelectComando.Rows.Count > 0 Then
                    Resultado = ResultadoGravacaoEquipamento.DescricaoJaExistente
                End If
            End If

            If Resultado = ResultadoGravacaoEquipamento.OK Then
                ' Runs only if the description check passed. A blank IP again skips the check, and
                ' the row's own IP is excluded through id <> @id.
                If Not String.IsNullOrEmpty(DadosEquipamento.IP) AndAlso Not DadosEquipamento.IP.Trim.Equals("") Then
                    DBA.PreparaSelectComando("select id from equipamentos where ip = @ip and id <> @id")
                    DBA.Insere_Parametro("@ip", DadosEquipamento.IP, TiposCampos.String)
                    DBA.Insere_Parametro("@id", EquipamentoID, TiposCampos.Int)
                    If DBA.RetornaSelectComando.Rows.Count > 0 Then
                        Resultado = ResultadoGravacaoEquipamento.IPJaExistente
                    End If
                End If
            End If

            '//
            '//  Inclui registro após as checagens
            '//
            If Resultado = ResultadoGravacaoEquipamento.OK Then

                ' The update sets every column below whether or not the caller changed it. The
                ' structure should therefore be fully loaded, for example through
                ' LocalizarEquipamento, before being passed here: a field left at its default
                ' overwrites the stored value, and zero-valued optional ids are cleared to NULL.
                DBA.Inicia_Update("equipamentos")

                DBA.Insere_Campo("codigo", DadosEquipamento.Codigo, TiposCampos.String)
                DBA.Insere_Campo("descricao", DadosEquipamento.Descricao, TiposCampos.String)
                DBA.Insere_Campo("tipo", DadosEquipamento.Tipo, TiposCampos.Int)
                DBA.Insere_Campo("on_line", DadosEquipamento.Online, TiposCampos.Boolean)
                If DadosEquipamento.Velocidade = 0 Then
                    DBA.Insere_Campo("velocidade", DBNull.Value, TiposCampos.Int)
                Else
                    DBA.Insere_Campo("velocidade", DadosEquipamento.Velocidade, TiposCampos.Int)
                End If

                If DadosEquipamento.PortaCOM = 0 Then
                    DBA.Insere_Campo("porta_com", DBNull.Value, TiposCampos.Int)
                Else
                    DBA.Insere_Campo("porta_com", DadosEquipamento.PortaCOM, TiposCampos.Int)
                End If

                DBA.Insere_Campo("tipo_com", CInt(DadosEquipamento.TipoComunicacao), TiposCampos.Int)
                DBA.Insere_Campo("ip", DadosEquipamento.IP, TiposCampos.String)

                If DadosEquipamento.TempoAcionamento = 0 Then
                    DBA.Insere_Campo("tempo_acionamento", DBNull.Value, TiposCampos.Int)
                Else
                    DBA.Insere_Campo("tempo_acionamento", DadosEquipamento.TempoAcionamento, TiposCampos.Int)
                End If

                DBA.Insere_Campo("catraca", DadosEquipamento.Catraca, TiposCampos.Boolean)

                If DadosEquipamento.IgnorarRegistro = 0 Then
                    DBA.Insere_Campo("ignorar_registro", DBNull.Value, TiposCampos.Int)
                Else
                    DBA.Insere_Campo("ignorar_registro", CInt(DadosEquipamento.IgnorarRegistro), TiposCampos.Int)
                End If

                DBA.Insere_Campo("lado_automatico", DadosEquipamento.LadoAutomatico, TiposCampos.Boolean)
                DBA.Insere_Campo("controlar_giro", DadosEquipamento.ControlarGiro, TiposCampos.Boolean)
                DBA.Insere_Campo("solicita_senha", DadosEquipamento.SolicitarSenha, TiposCampos.Boolean)

                ' The stored model is read through LocalizarEquipamento by id and compared with
                ' the new Tipo before the configuration column is chosen.
                LocalizarEquipamento(EquipamentoID, DadosEquipamentoANT)
                ' When the model changes, config and config_ext are both written with Nothing, and
                ' the Config passed in is not saved on this call. For example, changing a device
                ' from model 3 to model 22 does not carry its old configuration into the other
                ' column. With the same model, only that model's column is written and the other
                ' keeps its stored value.
                If DadosEquipamentoANT.Tipo <> DadosEquipamento.Tipo Then
                    DBA.Insere_Campo("config", Nothing, TiposCampos.String)
                    DBA.Insere_Campo("config_ext", Nothing, TiposCampos.String)
                Else
                    If DadosEquipamento.Tipo = 22 Or DadosEquipamento.Tipo = 24 Then
                        DBA.Insere_Campo("config_ext", DadosEquipamento.Config, TiposCampos.String)
                    Else
                        DBA.Insere_Campo("config", DadosEquipamento.Config, TiposCampos.String)
                    End If
                End If

                ' Same product split as inclusion; columns of the other product are left untouched
                ' by this update.
                If modPUBLICO.EhEstacionamentoNet(minhaSESSAO) Then
                    DBA.Insere_Campo("controlar_tickets", DadosEquipamento.ControlarTicketsEstacionamento, TiposCampos.Boolean)
                    If DadosEquipamento.TipoVeiculoId = Nothing Or DadosEquipamento.TipoVeiculoId = 0 Then
                        DBA.Insere_Campo("tipo_veiculo_id", DBNull.Value, TiposCampos.Int)
                    Else
                        DBA.Insere_Campo("tipo_veiculo_id", DadosEquipamento.TipoVeiculoId, TiposCampos.Int)
                    End If
                Else
                    DBA.Insere_Campo("controlar_urna", DadosEquipamento.ControlarUrna, TiposCampos.Boolean)
                    DBA.Insere_Campo("desativar_visitantes", DadosEquipamento.DesativarVisitantes, TiposCampos.Boolean)
                    DBA.Insere_Campo("usar_descripto", DadosEquipamento.UsarDescriptografia, TiposCampos.Boolean)
                    DBA.Insere_Campo("controlar_estacionamento", DadosEquipamento.ControlarEstacionamento, TiposCampos.Boolean)
                    DBA.Insere_Campo("controlar_claviculario", DadosEquipamento.ControlarClaviculario, TiposCampos.Boolean)

                    If DadosEquipamento.RevistaAcessos = 0 Then
                        DBA.Insere_Campo("revista_acessos", DBNull.Value, TiposCampos.Int)
                    Else
                        DBA.Insere_Campo("revista_acessos", DadosEquipamento.RevistaAcessos, TiposCampos.Int)
                    End If

                    If DadosEquipamento.ControladorID = 0 Then
                        DBA.Insere_Campo("controlador_id", DBNull.Value, TiposCampos.Int)
                    Else
                        DBA.Insere_Campo("controlador_id", DadosEquipamento.ControladorID, TiposCampos.Int)
                    End If

                    DBA.Insere_Campo("controlar_refeitorio", DadosEquipamento.ControlarRefeitorio, TiposCampos.Boolean)
                    DBA.Insere_Campo("integracao_config", CByte(DadosEquipamento.IntegracaoConfig), TiposCampos.Int)

                    If DadosEquipamento.IgnorarCobranca = 0 Then
                        DBA.Insere_Campo("ignorar_cobranca_ref", DBNull.Value, TiposCampos.Int)
                    Else
                        DBA.Insere_Campo("ignorar_cobranca_ref", CInt(DadosEquipamento.IgnorarCobranca), TiposCampos.Int)
                    End If

                    DBA.Insere_Campo("acesso_empresa", DadosEquipamento.AcessoAEmpresa, TiposCampos.Boolean)
                    DBA.Insere_Campo("consulta_saldo", DadosEquipamento.ConsultaSaldo, TiposCampos.Boolean)
                    DBA.Insere_Campo("controlar_visitas", DadosEquipamento.ControlarVisitas, TiposCampos.Boolean)
                    If DadosEquipamento.CatracaSaidaID = 0 Then
                        DBA.Insere_Campo("catraca_saida_id", DBNull.Value, TiposCampos.Int)
                    Else
                        DBA.Insere_Campo("catraca_saida_id", DadosEquipamento.CatracaSaidaID, TiposCampos.Int)
                    End If
                End If

                If DadosEquipamento.VersaoEpron = 0 Then
                    DBA.Insere_Campo("versao_epron", DBNull.Value, TiposCampos.Int)
                Else
                    DBA.Insere_Campo("versao_epron", CInt(DadosEquipamento.VersaoEpron), TiposCampos.Int)
                End If

                If DadosEquipamento.TempoMsg = 0 Then
                    DBA.Insere_Campo("tempo_msg", DBNull.Value, TiposCampos.Int)
                Else
                    DBA.Insere_Campo("tempo_msg", CInt(DadosEquipamento.TempoMsg), TiposCampos.Int)
                End If

                If DadosEquipamento.AmbienteID = 0 Then
                    DBA.Insere_Campo("ambiente_id", DBNull.Value, TiposCampos.Int)
                Else
                    DBA.Insere_Campo("ambiente_id", CInt(DadosEquipamento.AmbienteID), TiposCampos.Int)
                End If

                If DadosEquipamento.CameraID > 0 Then
                    DBA.Insere_Campo("camera_id", CInt(DadosEquipamento.CameraID), TiposCampos.Int)
                Else
                    DBA.Insere_Campo("camera_id", DBNull.Value, TiposCampos.Int)
                End If

                If DadosEquipamento.ProcessoLiberadoID = 0 Then
                    DBA.Insere_Campo("processo_id_liberado", DBNull.Value, TiposCampos.Int)
                Else
                    DBA.Insere_Campo("processo_id_liberado", CInt(DadosEquipamento.ProcessoLiberadoID), TiposCampos.Int)
                End If

                If DadosEquipamento.ProcessoNegadoID = 0 Then
                    DBA.Insere_Campo("processo_id_negado", DBNull.Value, TiposCampos.Int)
                Else
                    DBA.Insere_Campo("processo_id_negado", CInt(DadosEquipamento.ProcessoNegadoID), TiposCampos.Int)
                End If

                If DadosEquipamento.ProcessoConectadoID = 0 Then
                    DBA.Insere_Campo("processo_id_conectado", DBNull.Value, TiposCampos.Int)
                Else
                    DBA.Insere_Campo("processo_id_conectado", CInt(DadosEquipamento.ProcessoConectadoID), TiposCampos.Int)
                End If

                If DadosEquipamento.ProcessoDesconectadoID = 0 Then
                    DBA.Insere_Campo("processo_id_desconectado", DBNull.Value, TiposCampos.Int)
                Else
                    DBA.Insere_Campo("processo_id_desconectado", CInt(DadosEquipamento.ProcessoDesconectadoID), TiposCampos.Int)
                End If

                DBA.Insere_Campo("comunicar_servidor", DadosEquipamento.ComunicarServidor, TiposCampos.Boolean)

                If modPUBLICO.EhAcessoNet(minhaSESSAO) Then
                    If DadosEquipamento.AcessoSomenteEmGrupo Then
                        DBA.Insere_Campo("acesso_grupo_pessoas", DadosEquipamento.AcessoGrupoPessoas, TiposCampos.Int)
                        DBA.Insere_Campo("acesso_grupo_segundos", DadosEquipamento.AcessoGrupoSegundos, TiposCampos.Int)
                    Else
                        DBA.Insere_Campo("acesso_grupo_pessoas", DBNull.Value, TiposCampos.Int)
                        DBA.Insere_Campo("acesso_grupo_segundos", DBNull.Value, TiposCampos.Int)
                    End If

                    If Not DadosEquipamento.TabelaEspecificaRefeicao.HasValue Then
                        DBA.Insere_Campo("tabela_especifica_refeicao", DBNull.Value, TiposCampos.Int)
                    Else
                        DBA.Insere_Campo("tabela_especifica_refeicao", DadosEquipamento.TabelaEspecificaRefeicao, TiposCampos.Int)
                    End If

                    DBA.Insere_Campo("consistir_somente_visitantes", DadosEquipamento.ConsistirSomenteVisitantes, TiposCampos.Boolean)
                End If

                ' Only the alteration columns are stamped; the creation columns keep the values
                ' set at inclusion.
                DBA.Insere_Campo("alteracao_usu_id", minhaSESSAO.DadosUsuario.ID, TiposCampos.Int)
                DBA.Insere_Campo("alteracao_data", Now, TiposCampos.DateTime)

                ' Limits the update to the one id whose existence was checked above.
                DBA.Insere_Where("id", EquipamentoID, TiposCampos.Int)

                DBA.Atualiza()
                modPUBLICO.GeraLog(minhaSESSAO, 53, "ID " & EquipamentoID)

                Resultado = ResultadoGravacaoEquipamento.OK

            End If

            Return Resultado

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Refuses deletion while the device is referenced by events, other devices, consistency links,
    ''' levels, user restrictions or related time rules, returning the first such reason. Otherwise
    ''' it removes the dependent rows listed below and then the device itself. The checks run in a
    ''' fixed order, so a device with both access events and level entries reports
    ''' RegistrosEmAcessos.
    ''' </summary>
    Public Function ExcluirEquipamento(EquipamentoID As Integer) As ResultadoExclusaoEquipamento

        Try

            'Verifica se usuário tem permissão de acesso a essa tela de cadastro
            Dim oRestricoes As New RestricoesCadastros(minhaSESSAO)

            ' A restricted user gets OK with nothing deleted.
            If oRestricoes.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Equipamentos, RestricoesCadastros.TiposAcao.Excluir) Then Return Equipamentos.ResultadoExclusaoEquipamento.OK

            Dim DBA = Cria_Database(minhaSESSAO)
            ' A session without a user id is refused before any reference check runs.
            If minhaSESSAO.DadosUsuario.ID = 0 Then Return Equipamentos.ResultadoExclusaoEquipamento.UsuarioNaoEncontrado

            '//
            '//  Verifica se existem acesso gravados no equipamento para ser excluído
            '//
            If Not modPUBLICO.EhEstacionamentoNet(minhaSESSAO) Then
                ' Outside parking installations, recorded access events and any device naming this
                ' one as its controlador_id block deletion. Parking installations check
                ' eventos_registros instead and do not look at controlador_id.
                If DBA.TemRegistros("select id from eventos_acessos where equipamento_id = " & EquipamentoID) Then
                    Return Equipamentos.ResultadoExclusaoEquipamento.RegistrosEmAcessos
                End If
                If DBA.TemRegistros("select controlador_id from equipamentos where controlador_id = " & EquipamentoID) Then
                    Return Equipamentos.ResultadoExclusaoEquipamento.RegistrosEmControladorID
                End If
            Else
                If DBA.TemRegistros("select id from eventos_registros where equipamento_id = " & EquipamentoID) Then
                    Return Equipamentos.ResultadoExclusaoEquipamento.RegistrosEmAcessos
                End If
            End If

            ' The lookup is by consistencia_id, so it blocks deletion of a device that other
            ' devices list as a consistency, not one that merely has consistencies of its own.
            If DBA.TemRegistros("select consistencia_id from equipamentos_consistencia where consistencia_id = " & EquipamentoID) Then
                Return Equipamentos.ResultadoExclusaoEquipamento.RegistrosEmEquipamentosConsistencia
            End If

            ' Level items and user device restrictions that point to this device also block
            ' deletion; they are not removed by this method.
            If DBA.TemRegistros("select equipamento_id from niveis_itens where equipamento_id = " & EquipamentoID) Then
                Return Equipamentos.ResultadoExclusaoEquipamento.RegistrosEmNiveis
            End If

            If DBA.TemRegistros("select equipamento_id from usuarios_restricoes_equips where equipamento_id = " & EquipamentoID) Then
                Return Equipamentos.ResultadoExclusaoEquipamento.RegistrosEmRestricoesUsuarios
            End If

            ' In the main system and the online communication service, deletion is blocked while
            ' another rule names this device as equip_relacionado_id, and the device's own rules
            ' (equipamento_id) are deleted here. Other system types neither check nor delete
            ' tempo_entre_acessos.
            If minhaSESSAO.TipoSistema = TiposSistema.SistemaPrincipal Or minhaSESSAO.TipoSistema = TiposSistema.ServicodeComunicacaoOnline Then
                If DBA.TemRegistros("select equip_relacionado_id from tempo_entre_acessos where equip_relacionado_id = " & EquipamentoID.ToString) Then
                    Return Equipamentos.ResultadoExclusaoEquipamento.RegistrosEmTempoEntreAcessos
                End If

                DBA.Inicia_Delete("tempo_entre_acessos")
                DBA.Insere_Where("equipamento_id", EquipamentoID, TiposCampos.Int)
                DBA.Atualiza()
            End If

            ' Rows of pessoas_digitais_envios for the device are deleted in every system type and
            ' product.
            DBA.Inicia_Delete("pessoas_digitais_envios")
            DBA.Insere_Where("equipamento_id", EquipamentoID, TiposCampos.Int)
            DBA.Atualiza()

            If Not modPUBLICO.EhEstacionamentoNet(minhaSESSAO) Then
                ' Outside parking installations, eventos_registros rows are deleted rather than
                ' checked, while in parking installations any such row blocks deletion above.
                ' horarios_itens_equips_t_min rows are removed in the same branch.
                DBA.Inicia_Delete("eventos_registros")
                DBA.Insere_Where("equipamento_id", EquipamentoID, TiposCampos.Int)
                DBA.Atualiza()

                DBA.Inicia_Delete("horarios_itens_equips_t_min")
                DBA.Insere_Where("equipamento_id", EquipamentoID, TiposCampos.Int)
                Dim linhasAfetadas = DBA.Atualiza()
            End If

            'Exclui o equipamento
            DBA.Inicia_Delete("equipamentos")
            ' Dependent rows are deleted before the device itself, and each delete is a separate
            ' Atualiza call.
            DBA.Insere_Where("id", EquipamentoID, TiposCampos.Int)
            Dim retorno = DBA.Atualiza

            ' Zero affected rows means no device had this id; the dependent deletes above have
            ' already run by then.
            If retorno = 0 Then
                Return Equipamentos.ResultadoExclusaoEquipamento.RegistroNaoEncontrado
            End If

            ' Deletion is logged only after the device row has been removed.
            modPUBLICO.GeraLog(minhaSESSAO, 54, "ID " & EquipamentoID)

            Return Equipamentos.ResultadoExclusaoEquipamento.OK

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Loads the first row whose description matches exactly, using SELECT * so that every column
    ''' LoadData may read is present. Returns False both when AntiSQLIn rejects the description and
    ''' when nothing matches, leaving DadosEquipamento as passed.
    ''' </summary>
    Public Function LocalizarEquipamento(Descricao As String, ByRef DadosEquipamento As stuEQUIPAMENTO) As Boolean

        Try

            Dim DT As DataTable
            Dim DBA As IDBConnection
            Dim Retorno As Boolean

            DBA = Cria_Database(minhaSESSAO)

            If DBA.AntiSQLIn(Descricao) Then
                Return False
            End If

            DBA.PreparaSelectComando("SELECT * FROM equipamentos WHERE descricao = @descricao")
            DBA.Insere_Parametro("@descricao", Descricao, TiposCampos.String)
            DT = DBA.RetornaSelectComando

            ' LoadData reads only Rows(0), so if descriptions repeat, the first row the database
            ' returns is loaded.
            If Not DT.Rows.Count = 0 Then
                LoadData(DT, DadosEquipamento)
                Retorno = True

                DT.Dispose()
            Else
                Retorno = False
            End If

            Return Retorno

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns the id of the device with this exact description. It returns 0 when AntiSQLIn
    ''' rejects the description (Nothing becomes 0 for an Integer) or no row matches.
    ''' IncluirEquipamento uses it to find the id it just inserted.
    ''' </summary>
    Public Function RetornaID(Descricao As String) As Integer

        Try

            Dim ID As Integer = 0
            Dim DT As DataTable
            Dim DBA As IDBConnection

            DBA = Cria_Database(minhaSESSAO)

            If DBA.AntiSQLIn(Descricao) Then
                Return Nothing
            End If

            DBA.PreparaSelectComando("SELECT ID FROM equipamentos WHERE descricao = @descricao")
            DBA.Insere_Parametro("@descricao", Descricao, TiposCampos.String)
            DT = DBA.RetornaSelectComando

            If Not DT.Rows.Count = 0 Then
                ID = CInt(DT.Rows(0)(0))
            End If

            DT.Dispose()

            Return ID

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns the description for the id, or an empty string when no row exists.
    ''' </summary>
    Public Function RetornaDescricao(EquipamentoID As Integer) As String

        Try

            Dim Descricao As String = ""
            Dim DT As DataTable
            Dim DBA As IDBConnection

            DBA = Cria_Database(minhaSESSAO)

            DT = DBA.RetornaTabela("SELECT Descricao FROM equipamentos WHERE id = " & EquipamentoID)

            If Not DT.Rows.Count = 0 Then
                Descricao = CStr(DT.Rows(0)(0))
            End If

            DT.Dispose()

            Return Descricao

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Like the description overload, but selects an explicit column list. The list must contain
    ''' every column LoadData reads under the same EhEstacionamentoNet and EhAcessoNet tests,
    ''' because a column read by LoadData but missing here makes the DataRow indexer throw on lookup
    ''' by id.
    ''' </summary>
    Public Function LocalizarEquipamento(EquipamentoID As Integer, ByRef DadosEquipamento As stuEQUIPAMENTO) As Boolean

        Try

            Dim sbSQL As New StringBuilder
            Dim DT As DataTable
            Dim DBA As IDBConnection

            DBA = Cria_Database(minhaSESSAO)

            With sbSQL
                .Append("select id, codigo, descricao, tipo, on_line, velocidade, porta_com, tipo_com, ip, tempo_acionamento ")
                .Append(", catraca, ignorar_registro, lado_automatico, controlar_giro, solicita_senha, config, config_ext ")
                .Append(", versao_epron, tempo_msg, ambiente_id ")
                .Append(", criacao_usu_id, criacao_data, alteracao_usu_id, alteracao_data, DVR_n_camera  ")
                .Append(", processo_id_liberado, processo_id_negado, processo_id_conectado, processo_id_desconectado  ")
                .Append(", camera_id, comunicando, comunicar_servidor ")
                If modPUBLICO.EhEstacionamentoNet(minhaSESSAO) Then
                    .Append(", controlar_tickets ")
                    .Append(", tipo_veiculo_id ")
                Else
                    .Append(", controlar_visitas, catraca_saida_id, controlar_urna , desativar_visitantes, usar_descripto ")
                    .Append(", controlar_estacionamento, controlar_claviculario, revista_acessos, controlador_id, controlar_refeitorio ")
                    .Append(", integracao_config, ignorar_cobranca_ref, acesso_empresa, consulta_saldo ")
                End If
                ' These columns are added only for EhAcessoNet, matching the block in LoadData
                ' that reads them.
                If modPUBLICO.EhAcessoNet(minhaSESSAO) Then
                    .Append(", acesso_grupo_pessoas, acesso_grupo_segundos, tabela_especifica_refeicao ")
                    .Append(", consistir_somente_visitantes ")
                End If
                .Append(" FROM equipamentos WHERE id = @id")
            End With

            DBA.PreparaSelectComando(sbSQL.ToString)
            DBA.Insere_Parametro("@id", EquipamentoID, TiposCampos.Int)
            DT = DBA.RetornaSelectComando

            Dim Retorno As Boolean

            ' As in the other overload, no matching row returns False and leaves the structure
            ' untouched.
            If Not DT.Rows.Count = 0 Then
                LoadData(DT, DadosEquipamento)
                Retorno = True

                DT.Dispose()
            Else
                Retorno = False
            End If

            Return Retorno

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns the stored configuration string, read from config_ext for models 22 and 24 and from
    ''' config otherwise. An unknown id gives model 0, so config is read, no row is found and an
    ''' empty string is returned.
    ''' </summary>
    Public Function RetornaConfig(EquipamentoID As Integer) As String

        Try

            Dim TipoEquipamento As Integer
            Dim Config As String = ""
            Dim DT As DataTable
            Dim Tabela As String
            Dim DBA As IDBConnection

            ' The model is read in its own query before the column is chosen.
            TipoEquipamento = RetornarModeloEquipamento(EquipamentoID)

            DBA = Cria_Database(minhaSESSAO)

            'CONTROL iD iDFace.
            ' Pode utilizar o config e o config_ext
            Select Case TipoEquipamento
                Case 22, 24 'Control iD iDFace
                    Tabela = "config_ext"
                Case Else
                    Tabela = "config"
            End Select

            DT = DBA.RetornaTabela("SELECT " & Tabela & " FROM equipamentos WHERE id = " & EquipamentoID)

            ' A NULL column also returns an empty string, so callers cannot tell an empty
            ' configuration from a missing one.
            If Not DT.Rows.Count = 0 Then
                If Not IsDBNull(DT.Rows(0)(0)) Then
                    Config = CStr(DT.Rows(0)(0))
                End If
            End If

            DT.Dispose()

            Return Config

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Writes Config into the column matching the device's model and stamps the alteration columns.
    ''' Returns False without writing when AntiSQLIn rejects the string, and True otherwise, since
    ''' the affected-row count is not checked.
    ''' </summary>
    Public Function SalvaConfig(EquipamentoID As Integer, Config As String) As Boolean

        Try

            Dim TipoEquipamento As Integer
            Dim DBA As IDBConnection

            TipoEquipamento = RetornarModeloEquipamento(EquipamentoID)

            DBA = Cria_Database(minhaSESSAO)

            ' The check runs before the update starts, so a rejected string leaves both the
            ' configuration and the alteration stamp unchanged.
            If DBA.AntiSQLIn(Config) Then
                Return False
            End If

            DBA.Inicia_Update("equipamentos")

            'CONTROL iD iDFace.
            ' Pode utilizar o config e o config_ext
            Select Case TipoEquipamento
                Case 22, 24 'Control iD iDFace
                    DBA.Insere_Campo("config_ext", Config, TiposCampos.String)
                Case Else
                    DBA.Insere_Campo("Config", Config, TiposCampos.String)
            End Select

            DBA.Insere_Campo("alteracao_usu_id", minhaSESSAO.DadosUsuario.ID, TiposCampos.Int)
            DBA.Insere_Campo("alteracao_data", Now, TiposCampos.DateTime)

            DBA.Insere_Where("id", EquipamentoID, TiposCampos.Int)

            DBA.Atualiza()
            ' Logged with the same code 53 as AlterarEquipamento.
            modPUBLICO.GeraLog(minhaSESSAO, 53, "ID " & EquipamentoID)

            Return True

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Inserts one device-consistency link without first checking for an existing pair. Returns
    ''' True only when Atualiza reports zero rows and False for any other count.
    ''' </summary>
    Public Function IncluiConsistencia(EquipamentoID As Integer, ConsistenciaID As Integer) As Boolean

        Dim DBA = Cria_Database(minhaSESSAO)

        DBA.Inicia_Insert("equipamentos_consistencia")

        DBA.Insere_Campo("equipamento_id", EquipamentoID, TiposCampos.Int)
        DBA.Insere_Campo("consistencia_id", ConsistenciaID, TiposCampos.Int)

        Dim Ret As Integer

        Ret = DBA.Atualiza()

        If Ret = 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Deletes the single pair; the return follows the same mapping as IncluiConsistencia, True
    ''' only for a zero row count.
    ''' </summary>
    Public Function ApagaConsistencia(EquipamentoID As Integer, ConsistenciaID As Integer) As Boolean

        Dim DBA = Cria_Database(minhaSESSAO)

        DBA.Inicia_Delete("equipamentos_consistencia")

        DBA.Insere_Where("equipamento_id", EquipamentoID, TiposCampos.Int)
        DBA.Insere_Where("consistencia_id", ConsistenciaID, TiposCampos.Int)

        Dim Ret As Integer

        Ret = DBA.Atualiza()

        If Ret = 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Deletes every link where the device is equipamento_id; links where it appears as
    ''' consistencia_id are kept. Same True-on-zero return mapping.
    ''' </summary>
    Public Function ApagaConsistencia(EquipamentoID As Integer) As Boolean

        Dim DBA = Cria_Database(minhaSESSAO)

        DBA.Inicia_Delete("equipamentos_consistencia")

        DBA.Insere_Where("equipamento_id", EquipamentoID, TiposCampos.Int)

        Dim Ret As Integer

        Ret = DBA.Atualiza()

        If Ret = 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Joins the consistency ids into a parenthesized, comma-separated list: rows 4 and 7 give "(4,
    ''' 7)", and a single row 4 gives "(4)". With no rows it returns an empty string rather than
    ''' "()".
    ''' </summary>
    Public Function RetornaConsistencias(EquipamentoID As Integer) As String

        Dim sbSQL As New StringBuilder
        Dim DT As DataTable
        Dim DBA = Cria_Database(minhaSESSAO)

        DBA.PreparaSelectComando("SELECT consistencia_id FROM equipamentos_consistencia WHERE equipamento_id = @id")
        DBA.Insere_Parametro("@id", EquipamentoID, TiposCampos.Int)
        DT = DBA.RetornaSelectComando

        If Not DT.Rows.Count = 0 Then
            sbSQL.Append("(")

            ' The separator is skipped after the last index, so no trailing comma is produced.
            For i As Integer = 0 To DT.Rows.Count - 1
                sbSQL.Append(CStr(DT.Rows(i)(0)))
                If Not i = DT.Rows.Count - 1 Then
                    sbSQL.Append(", ")
                End If
            Next

            sbSQL.Append(")")
        End If

        Return sbSQL.ToString

    End Function

    ''' <summary>
    ''' Adds one rule row; no check for an existing pair or for a positive Segundos is made here.
    ''' </summary>
    Public Sub IncluirTempoEntreAcessos(EquipamentoID As Integer, EquipamentoRelacionadoID As Integer, Segundos As Integer)
        Dim DBA = Cria_Database(minhaSESSAO)

        DBA.Inicia_Insert("tempo_entre_acessos")
        DBA.Insere_Campo("equipamento_id", EquipamentoID, TiposCampos.Int)
        DBA.Insere_Campo("equip_relacionado_id", EquipamentoRelacionadoID, TiposCampos.Int)
        DBA.Insere_Campo("tempo", Segundos, TiposCampos.Int)

        DBA.Atualiza()
    End Sub

    ''' <summary>
    ''' Integer.MinValue fails the &gt; 0 test below, so this overload deletes every rule of the
    ''' device, whatever the related device.
    ''' </summary>
    Public Sub ApagarTempoEntreAcessos(EquipamentoID As Integer)
        ApagarTempoEntreAcessos(EquipamentoID, Integer.MinValue)
    End Sub

    Public Sub ApagarTempoEntreAcessos(EquipamentoID As Integer, EquipamentoRelacionadoID As Integer)
        Dim DBA = Cria_Database(minhaSESSAO)

        DBA.Inicia_Delete("tempo_entre_acessos")
        DBA.Insere_Where("equipamento_id", EquipamentoID, TiposCampos.Int)

        ' A related id of 0 or less means no filter. For example, ApagarTempoEntreAcessos(5, 0)
        ' deletes all rules of device 5, while (5, 8) deletes only the rule toward device 8.
        If EquipamentoRelacionadoID > 0 Then
            DBA.Insere_Where("equip_relacionado_id", EquipamentoRelacionadoID, TiposCampos.Int)
        End If

        DBA.Atualiza()
    End Sub

    ''' <summary>
    ''' Lists the device's rules, labelling each related device as code, " - " and description (code
    ''' 10 with description Gate gives "10 - Gate"), ordered by code and description. The inner join
    ''' drops rules whose related device no longer exists.
    ''' </summary>
    Public Function RetornaTabelaTempoEntreAcesso(EquipamentoID As Integer) As DataTable
        Dim DAconsultas As New Consultas(minhaSESSAO)
        Dim dtTempoEntreAcesso As DataTable
        Dim sbSQL As New StringBuilder

        sbSQL.Append("select tea.equip_relacionado_id, e.codigo + ' - ' + e.descricao as equip_relacionado, tea.tempo ")
        sbSQL.Append("from tempo_entre_acessos tea ")
        sbSQL.Append("inner join equipamentos e on tea.equip_relacionado_id = e.id ")
        sbSQL.Append("where tea.equipamento_id = ")
        sbSQL.Append(EquipamentoID)
        sbSQL.Append(" order by e.codigo, e.descricao")

        dtTempoEntreAcesso = DAconsultas.RetornaTabela(sbSQL.ToString)

        Return dtTempoEntreAcesso
    End Function

    ''' <summary>
    ''' True only when RetornaMarca gives "henry" in any letter case and VersaoEpron is 7 and
    ''' TipoCom is 3; every other combination returns False.
    ''' </summary>
    Public Function RequerDesconectar(Tipo As Integer, VersaoEpron As Integer, TipoCom As Integer) As Boolean
        Dim Retorno As Boolean = False

        Dim Marca As String

        Dim ListaModelos As New ListaEquipamentosDisponiveis(minhaSESSAO)
        Marca = ListaModelos.RetornaMarca(Tipo)

        If Marca.Equals("henry", StringComparison.CurrentCultureIgnoreCase) Then
            If VersaoEpron = 7 And TipoCom = 3 Then
                Retorno = True
            End If
        End If

        Return Retorno
    End Function

    ''' <summary>
    ''' Loads tipo, versao_epron and tipo_com for the id and applies the overload above. A NULL
    ''' versao_epron counts as 0, and a missing row returns False.
    ''' </summary>
    Public Function RequerDesconectar(ID As Integer) As Boolean
        Dim DBA As IDBConnection
        Dim DT As DataTable
        Dim Retorno As Boolean = False

        DBA = Cria_Database(minhaSESSAO)
        DT = DBA.RetornaTabela("SELECT tipo, versao_epron, tipo_com FROM equipamentos  WHERE id = " & ID)

        With DT
            If Not .Rows.Count = 0 Then
                Retorno = RequerDesconectar(CType(.Rows(0)(0), Integer), If(IsDBNull(.Rows(0)(1)), 0, CType(.Rows(0)(1), Integer)), CType(.Rows(0)(2), Integer))
            End If
        End With

        Return Retorno
    End Function

    ''' <summary>
    ''' Returns the catraca flag of the device, or False when the id is not found.
    ''' </summary>
    Public Function ECatraca(IDEquipamento As Integer) As Boolean
        Dim DBA As IDBConnection
        Dim DT As DataTable
        Dim Retorno As Boolean = False

        DBA = Cria_Database(minhaSESSAO)
        DT = DBA.RetornaTabela("SELECT catraca FROM equipamentos  WHERE id = " & IDEquipamento)

        With DT
            If Not .Rows.Count = 0 Then
                Retorno = CBool(.Rows(0)(0))
            End If
        End With

        Return Retorno
    End Function

    ''' <summary>
    ''' Shared form of the instance overload for callers that hold only a session; the query and the
    ''' result are the same.
    ''' </summary>
    Public Shared Function ECatraca(ByRef SessaoAtual As Sessao, IDEquipamento As Integer) As Boolean
        Dim DBA As IDBConnection
        Dim DT As DataTable
        Dim Retorno As Boolean = False

        DBA = Cria_Database(SessaoAtual)
        DT = DBA.RetornaTabela("SELECT catraca FROM equipamentos  WHERE id = " & IDEquipamento)

        With DT
            If Not .Rows.Count = 0 Then
                Retorno = CBool(.Rows(0)(0))
            End If
        End With

        Return Retorno
    End Function

    ''' <summary>
    ''' With Marcar True, it sets comunicando to Now only if the stored timestamp is more than two
    ''' hours old, returning True when it marked and False when a recent mark already exists. With
    ''' Marcar False it clears the timestamp and returns True.
    ''' </summary>
    Public Function MarcaComunicando(EquipamentoID As Integer, Marcar As Boolean) As Boolean
        Dim DBA As IDBConnection
        Dim Marcou As Boolean
        Dim DT As DataTable

        ' Nothing is Date.MinValue, so a NULL or missing comunicando makes the difference below
        ' span thousands of years and the mark is always taken.
        Dim DataComunicando As Date = Nothing

        DBA = Cria_Database(minhaSESSAO)
        If Marcar Then
            DT = DBA.RetornaTabela("SELECT comunicando FROM equipamentos WHERE id = " & EquipamentoID)
            With DT
                If .Rows.Count > 0 AndAlso Not IsDBNull(.Rows(0)(0)) Then DataComunicando = CDate(.Rows(0)(0))
                .Dispose()
            End With

            Dim STimeDiff As TimeSpan

            ' Example: a mark made 30 minutes ago gives 0.5 hours, so nothing is written and False
            ' is returned; a mark made 3 hours ago gives 3.0, so it is replaced.
            STimeDiff = Now.Subtract(DataComunicando)

            'Por Segurança esse Flag é limpo depois de 2 horas
            If STimeDiff.TotalHours > 2 Then
                Marcou = True

                DBA.Inicia_Update("equipamentos")
                DBA.Insere_Campo("comunicando", Now, TiposCampos.DateTime)

                ' For an EquipamentoID of 0 or less, no Insere_Where is added, so the update
                ' carries no id filter.
                If EquipamentoID > 0 Then
                    DBA.Insere_Where("id", EquipamentoID, TiposCampos.Int)
                End If

                DBA.Atualiza()
            Else
                Marcou = False
            End If
        Else
            ' Same rule when clearing: an id of 0 or less adds no filter to the update.
            DBA.Inicia_Update("equipamentos")
            DBA.Insere_Campo("comunicando", DBNull.Value, TiposCampos.DateTime)

            If EquipamentoID > 0 Then
                DBA.Insere_Where("id", EquipamentoID, TiposCampos.Int)
            End If

            DBA.Atualiza()
            Marcou = True
        End If

        Return Marcou

    End Function

    ''' <summary>
    ''' Gives the station to device xID alone: first every device holding this station has it
    ''' cleared, then xID receives it. Returns True when the second update changed at least one row,
    ''' so an unknown xID returns False after the clearing has already happened.
    ''' </summary>
    Public Function AlteraEstacao(xID As Integer, Estacao As String) As Boolean
        Dim DBA As IDBConnection
        DBA = Cria_Database(minhaSESSAO)

        DBA.Inicia_Update("equipamentos")
        DBA.Insere_Campo("estacao", Nothing, TiposCampos.String)
        DBA.Insere_Where("estacao", Estacao, TiposCampos.String)
        DBA.Atualiza()

        DBA.Inicia_Update("equipamentos")
        DBA.Insere_Campo("estacao", Estacao, TiposCampos.String)
        DBA.Insere_Where("id", xID, TiposCampos.Int)

        Return (DBA.Atualiza > 0)
    End Function

    ''' <summary>
    ''' Maps the stored model number to a biometric type. Models 3 and 4 share one type, 21 and 26
    ''' share ZK, and 22 and 24 map to the same type as 8. Any other model, and a missing id, give
    ''' NaoInformado.
    ''' </summary>
    Public Function RetornaTipoBiometria(EquipamentoID As Integer) As ScannersDigitais.TiposBiometrias
        Dim DAconsultas As New Consultas(minhaSESSAO)
        Dim DT As DataTable
        Dim TipoEquip As Integer

        DT = DAconsultas.RetornaTabela("select tipo from equipamentos where id = " & EquipamentoID)
        If DT.Rows.Count > 0 Then
            TipoEquip = CInt(DT.Rows(0)("tipo").ToString)

            'Leitor de mão HandKey
            If TipoEquip = 14 Then
                Return ScannersDigitais.TiposBiometrias.HandKey
            ElseIf TipoEquip = 3 Or TipoEquip = 4 Then 'Henry Ponto Prox ou Acesso Prox
                Return ScannersDigitais.TiposBiometrias.Henry7x
            ElseIf TipoEquip = 5 Then
                Return ScannersDigitais.TiposBiometrias.Topdata
            ElseIf TipoEquip = 8 Then 'Digicon
                Return ScannersDigitais.TiposBiometrias.DigiconSagem
            ElseIf TipoEquip = 12 Then 'Tecnibra IHM
                Return ScannersDigitais.TiposBiometrias.TecnibraIhm
            ElseIf TipoEquip = 11 Then
                Return ScannersDigitais.TiposBiometrias.TrixXTM
            ElseIf TipoEquip = 17 Then
                Return ScannersDigitais.TiposBiometrias.PrimmeArgos
            ElseIf TipoEquip = 18 Then
                Return ScannersDigitais.TiposBiometrias.Virdi
            ElseIf TipoEquip = 20 Then
                Return ScannersDigitais.TiposBiometrias.Anviz
            ElseIf TipoEquip = 21 Or TipoEquip = 26 Then 'ZK ou SourceTek
                Return ScannersDigitais.TiposBiometrias.ZK
            ElseIf TipoEquip = 22 Or TipoEquip = 24 Then 'iDFace
                Return ScannersDigitais.TiposBiometrias.DigiconSagem
            Else
                Return ScannersDigitais.TiposBiometrias.NaoInformado
            End If
        Else
            Return ScannersDigitais.TiposBiometrias.NaoInformado
        End If
    End Function

    ''' <summary>
    ''' Returns the ambiente_id of the device. When the row is missing or the column is NULL, the
    ''' function ends without Return and yields 0, the Integer default.
    ''' </summary>
    Public Function RetornaAmbienteId(equipamentoId As Integer) As Integer
        Dim DBA As IDBConnection
        Dim dtEquipamentos As DataTable

        Try
            DBA = Cria_Database(minhaSESSAO)
            dtEquipamentos = DBA.RetornaTabela("SELECT ambiente_id FROM equipamentos WHERE id = " & equipamentoId)

            Using dtEquipamentos
                If dtEquipamentos.Rows.Count > 0 AndAlso Not IsDBNull(dtEquipamentos.Rows(0)("ambiente_id")) Then
                    Return CInt(dtEquipamentos.Rows(0)("ambiente_id"))
                End If
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads tabela_especifica_refeicao into the two ByRef outputs. Returns False, leaving both
    ''' untouched, when the row is missing or the column is NULL. A stored 0 sets both outputs to 0;
    ''' any other value, such as 12, sets RefeicaoControle to 3 and GrupoRefeicaoID to 12; both
    ''' cases return True.
    ''' </summary>
    Public Function RetornaTabelaEspecificaRefeicao(equipamentoId As Integer, ByRef RefeicaoControle As Byte, ByRef GrupoRefeicaoID As Integer) As Boolean
        Dim consultas As New Consultas(minhaSESSAO)
        Dim dtTabelasEquipamento As DataTable
        Dim tabelaId As Integer

        dtTabelasEquipamento = consultas.RetornaTabela("select tabela_especifica_refeicao from equipamentos where id = " & equipamentoId.ToString)
        Using dtTabelasEquipamento
            If dtTabelasEquipamento.Rows.Count > 0 AndAlso dtTabelasEquipamento.Rows(0)("tabela_especifica_refeicao") IsNot DBNull.Value Then
                tabelaId = CInt(dtTabelasEquipamento.Rows(0)("tabela_especifica_refeicao"))

                If tabelaId = 0 Then
                    RefeicaoControle = 0
                    GrupoRefeicaoID = 0
                Else
                    RefeicaoControle = 3
                    GrupoRefeicaoID = tabelaId
                End If

                Return True
            End If
        End Using

        Return False
    End Function

    ''' <summary>
    ''' Returns tipo_veiculo_id for the device, or 0 when the row is missing or the column is NULL;
    ''' the id is placed in the query inside quotes.
    ''' </summary>
    Public Function RetornarTipoVeiculoID(equipamentoId As Integer) As Integer
        Try
            Dim DBA As IDBConnection
            Dim DT As DataTable
            Dim tipoVeiculoId As Integer = 0

            DBA = Cria_Database(minhaSESSAO)
            DT = DBA.RetornaTabela("SELECT tipo_veiculo_id FROM equipamentos WHERE id = '" & equipamentoId & "'")

            If Not DT.Rows.Count = 0 AndAlso Not IsDBNull(DT.Rows(0)(0)) Then
                tipoVeiculoId = CInt(DT.Rows(0)(0))
            End If

            DT.Dispose()

            Return tipoVeiculoId
        Catch ex As Exception
            Throw
        End Try
    End Function

#Region "Métodos Privados"

    ''' <summary>
    ''' Copies Rows(0) of the table into Data. NULL columns leave the matching field as it was, so
    ''' callers should pass a fresh structure; one reused from another device would keep that
    ''' device's values for those fields. The table must hold every column read under the current
    ''' EhEstacionamentoNet and EhAcessoNet flags, or the DataRow indexer throws.
    ''' </summary>
    Private Sub LoadData(ByRef xDT As DataTable, ByRef Data As stuEQUIPAMENTO)

        With xDT
            ' Required columns such as id, descricao, tipo, on_line, tipo_com, catraca and the
            ' boolean flags are converted directly, so they must not be NULL.
            Data.ID = CInt(.Rows(0)("id"))
            If IsDBNull(.Rows(0)("codigo")) Then
                Data.Codigo = ""
            Else
                Data.Codigo = CStr(.Rows(0)("codigo"))
            End If
            Data.Descricao = CStr(.Rows(0)("descricao"))
            Data.Tipo = CByte(.Rows(0)("tipo"))
            Data.Online = CBool(.Rows(0)("on_line"))
            If Not IsDBNull(.Rows(0)("velocidade")) Then
                Data.Velocidade = CInt(.Rows(0)("velocidade"))
            End If
            If Not IsDBNull(.Rows(0)("porta_com")) Then
                Data.PortaCOM = CShort(.Rows(0)("porta_com"))
            End If
            Data.TipoComunicacao = CType(CInt(.Rows(0)("tipo_com")), TipoComunicacao)
            If IsDBNull(.Rows(0)("ip")) Then
                Data.IP = ""
            Else
                Data.IP = CStr(.Rows(0)("ip"))
            End If
            If Not IsDBNull(.Rows(0)("tempo_acionamento")) Then
                Data.TempoAcionamento = CInt(.Rows(0)("tempo_acionamento"))
            End If
            Data.Catraca = CBool(.Rows(0)("catraca"))
            If IsDBNull(.Rows(0)("ignorar_registro")) Then
                Data.IgnorarRegistro = TiposIgnorarRegistro.Nenhum
            Else
                Data.IgnorarRegistro = CType(.Rows(0)("ignorar_registro"), TiposIgnorarRegistro)
            End If
            Data.LadoAutomatico = CBool(.Rows(0)("lado_automatico"))
            Data.ControlarGiro = CBool(.Rows(0)("controlar_giro"))
            Data.SolicitarSenha = CBool(.Rows(0)("solicita_senha"))
            ' config_ext wins whenever it is not NULL, whatever the model. config is used only
            ' when config_ext is NULL, and an empty string when both are.
            If Not IsDBNull(.Rows(0)("config_ext")) Then
                Data.Config = CStr(.Rows(0)("config_ext"))
            ElseIf Not IsDBNull(.Rows(0)("config")) Then
                Data.Config = CStr(.Rows(0)("config"))
            Else
                Data.Config = ""
            End If

            ' This branch matches the product split used by the save methods and by the select in
            ' LocalizarEquipamento by id.
            If modPUBLICO.EhEstacionamentoNet(minhaSESSAO) Then
                Data.ControlarTicketsEstacionamento = CBool(.Rows(0)("controlar_tickets"))

                If Not IsDBNull(.Rows(0)("tipo_veiculo_id")) Then
                    Data.TipoVeiculoId = CInt(.Rows(0)("tipo_veiculo_id"))
                End If
            Else
                Data.ControlarUrna = CBool(.Rows(0)("controlar_urna"))
                Data.DesativarVisitantes = CBool(.Rows(0)("desativar_visitantes"))
                Data.UsarDescriptografia = CBool(.Rows(0)("usar_descripto"))
                Data.ControlarEstacionamento = CBool(.Rows(0)("controlar_estacionamento"))
                Data.ControlarClaviculario = CBool(.Rows(0)("controlar_claviculario"))
                If Not IsDBNull(.Rows(0)("revista_acessos")) Then
                    Data.RevistaAcessos = CInt(.Rows(0)("revista_acessos"))
                End If
                If Not IsDBNull(.Rows(0)("controlador_id")) Then
                    Data.ControladorID = CInt(.Rows(0)("controlador_id"))
                End If
                Data.ControlarRefeitorio = CBool(.Rows(0)("controlar_refeitorio"))
                If Not IsDBNull(.Rows(0)("integracao_config")) Then
                    Data.IntegracaoConfig = CType(.Rows(0)("integracao_config"), TipoIntegracaoEquip)
                End If
                If IsDBNull(.Rows(0)("ignorar_cobranca_ref")) Then
                    Data.IgnorarCobranca = TiposIgnorarRegistro.Nenhum
                Else
                    Data.IgnorarCobranca = CType(.Rows(0)("ignorar_cobranca_ref"), TiposIgnorarRegistro)
                End If
                Data.AcessoAEmpresa = CBool(.Rows(0)("acesso_empresa"))
                Data.ConsultaSaldo = CBool(.Rows(0)("consulta_saldo"))
                Data.ControlarVisitas = CBool(.Rows(0)("controlar_visitas"))
                If Not IsDBNull(.Rows(0)("catraca_saida_id")) Then
                    Data.CatracaSaidaID = CInt(.Rows(0)("catraca_saida_id"))
                End If
            End If

            If Not IsDBNull(.Rows(0)("versao_epron")) Then
                Data.VersaoEpron = CInt(.Rows(0)("versao_epron"))
            End If

            If Not IsDBNull(.Rows(0)("tempo_msg")) Then
                Data.TempoMsg = CInt(.Rows(0)("tempo_msg"))
            End If

            If Not IsDBNull(.Rows(0)("ambiente_id")) Then
                Data.AmbienteID = CInt(.Rows(0)("ambiente_id"))
            End If

            If Not .Rows(0)("camera_id") Is DBNull.Value Then
                Data.CameraID = CInt(.Rows(0)("camera_id"))
            End If

            If Not IsDBNull(.Rows(0)("processo_id_liberado")) Then
                Data.ProcessoLiberadoID = CInt(.Rows(0)("processo_id_liberado"))
            End If

            If Not IsDBNull(.Rows(0)("processo_id_negado")) Then
                Data.ProcessoNegadoID = CInt(.Rows(0)("processo_id_negado"))
            End If

            If Not IsDBNull(.Rows(0)("processo_id_conectado")) Then
                Data.ProcessoConectadoID = CInt(.Rows(0)("processo_id_conectado"))
            End If

            If Not IsDBNull(.Rows(0)("processo_id_desconectado")) Then
                Data.ProcessoDesconectadoID = CInt(.Rows(0)("processo_id_desconectado"))
            End If

            ' Creation and alteration data go only into ControleReg; NULL columns leave its fields
            ' unset.
            If Not IsDBNull(.Rows(0)("criacao_usu_id")) Then Data.ControleReg.CriacaoIDUsuario = CInt(.Rows(0)("criacao_usu_id"))
            If Not IsDBNull(.Rows(0)("criacao_data")) Then Data.ControleReg.CriacaoData = CDate(.Rows(0)("criacao_data"))
            If Not IsDBNull(.Rows(0)("alteracao_usu_id")) Then Data.ControleReg.AlteracaoIDUsuario = CInt(.Rows(0)("alteracao_usu_id"))
            If Not IsDBNull(.Rows(0)("alteracao_data")) Then Data.ControleReg.AlteracaoData = CDate(.Rows(0)("alteracao_data"))

            Data.ComunicarServidor = CBool(.Rows(0)("comunicar_servidor"))

            If modPUBLICO.EhAcessoNet(minhaSESSAO) Then
                ' AcessoSomenteEmGrupo is derived from whether acesso_grupo_pessoas is NULL. When
                ' it is not NULL, acesso_grupo_segundos is converted directly, matching the saves
                ' that write both columns together.
                If Not .Rows(0)("acesso_grupo_pessoas") Is DBNull.Value Then
                    Data.AcessoSomenteEmGrupo = True
                    Data.AcessoGrupoPessoas = CByte(.Rows(0)("acesso_grupo_pessoas"))
                    Data.AcessoGrupoSegundos = CShort(.Rows(0)("acesso_grupo_segundos"))
                Else
                    Data.AcessoSomenteEmGrupo = False
                End If

                ' NULL maps to a nullable with no value, not to 0, so 0 and NULL stay distinct.
                If IsDBNull(.Rows(0)("tabela_especifica_refeicao")) Then
                    Data.TabelaEspecificaRefeicao = Nothing
                Else
                    Data.TabelaEspecificaRefeicao = CInt(.Rows(0)("tabela_especifica_refeicao"))
                End If

                If Not .Rows(0)("consistir_somente_visitantes") Is DBNull.Value Then
                    Data.ConsistirSomenteVisitantes = CBool(.Rows(0)("consistir_somente_visitantes"))
                End If
            End If
        End With

    End Sub

    ''' <summary>
    ''' Normalizes DadosEquipamento in place (ByRef) and returns the first rule it breaks, or OK.
    ''' Order: code and description cleanup, description, code, type, IP and Config text, session
    ''' user, group limits, communication-specific fields, then whether the model allows letters in
    ''' the code. xDB is used only for AntiSQLIn checks.
    ''' </summary>
    Private Function Checa_Dados(ByRef DadosEquipamento As stuEQUIPAMENTO, ByRef xDB As IDBConnection) As ResultadoGravacaoEquipamento
        Dim List As ListaEquipamentosDisponiveis
        Dim SDADOS As Usuarios.stuUSUARIOS

        ' Codigo takes the TiraZerosEsquerda result only when that result is not empty; otherwise
        ' the original text is kept and only trimmed below.
        If Not String.IsNullOrEmpty(modPUBLICO.TiraZerosEsquerda(DadosEquipamento.Codigo)) Then
            DadosEquipamento.Codigo = modPUBLICO.TiraZerosEsquerda(DadosEquipamento.Codigo)
        End If

        If Not String.IsNullOrEmpty(DadosEquipamento.Codigo) Then
            DadosEquipamento.Codigo = DadosEquipamento.Codigo.Trim
        End If

        If Not String.IsNullOrEmpty(DadosEquipamento.Descricao) Then
            DadosEquipamento.Descricao = DadosEquipamento.Descricao.Trim
        End If

        ' Emptiness is tested after trimming, so a description of only spaces returns
        ' DescricaoVazia.
        If String.IsNullOrEmpty(DadosEquipamento.Descricao) Then
            Return ResultadoGravacaoEquipamento.DescricaoVazia
        End If
        If xDB.AntiSQLIn(DadosEquipamento.Descricao) Then
            Return ResultadoGravacaoEquipamento.DescricaoCaracsInvalidos
        End If

        If String.IsNullOrEmpty(DadosEquipamento.Codigo) Then
            Return ResultadoGravacaoEquipamento.CodigoVazio
        End If
        If xDB.AntiSQLIn(DadosEquipamento.Codigo) Then
            Return ResultadoGravacaoEquipamento.CodigoCaracsInvalidos
        End If

        If DadosEquipamento.Tipo < 0 Then
            Return ResultadoGravacaoEquipamento.TipoVazio
        End If
        ' IP and Config are only checked by AntiSQLIn here; whether an IP is required depends on
        ' the communication type below.
        If xDB.AntiSQLIn(DadosEquipamento.IP) Then
            Return ResultadoGravacaoEquipamento.IPCaracsInvalidos
        End If

        If xDB.AntiSQLIn(DadosEquipamento.Config) Then
            Return ResultadoGravacaoEquipamento.ConfigCaracsInvalidos
        End If

        ' A session without a user id returns UsuarioNaoEncontrado, but only after the text checks
        ' above have passed.
        SDADOS = minhaSESSAO.DadosUsuario
        If SDADOS.ID = 0 Then
            Return ResultadoGravacaoEquipamento.UsuarioNaoEncontrado
        End If

        ' Group limits are validated only in the main system and the online communication service.
        ' AcessoGrupoPessoas is a Byte, so <= 0 catches only 0; for example, a group of 3 people
        ' with 0 seconds returns AcessoGrupoSegundosInvalido.
        If minhaSESSAO.TipoSistema = TiposSistema.SistemaPrincipal Or minhaSESSAO.TipoSistema = TiposSistema.ServicodeComunicacaoOnline Then
            If DadosEquipamento.AcessoSomenteEmGrupo Then
                If DadosEquipamento.AcessoGrupoPessoas <= 0 Then
                    Return ResultadoGravacaoEquipamento.AcessoGrupoPessoasInvalido
                End If

                If DadosEquipamento.AcessoGrupoSegundos <= 0 Then
                    Return ResultadoGravacaoEquipamento.AcessoGrupoSegundosInvalido
                End If
            End If
        End If

        ' Each communication type requires its own fields and overwrites the ones it does not use,
        ' with an empty IP or with Short.MinValue and Integer.MinValue for port and speed. A type
        ' not listed here passes unchanged.
        Select Case DadosEquipamento.TipoComunicacao
            Case TipoComunicacao.TcpIP
                ' TcpIP needs a non-blank IP, except for model 5, which may be saved without one.
                If (String.IsNullOrEmpty(DadosEquipamento.IP) OrElse DadosEquipamento.IP.Trim.Equals("")) And Not DadosEquipamento.Tipo = 5 Then Return ResultadoGravacaoEquipamento.IPVazio
                DadosEquipamento.PortaCOM = -32768
                DadosEquipamento.Velocidade = Integer.MinValue
            ' Serial needs both a port and a speed and drops any IP.
            Case TipoComunicacao.Serial
                If DadosEquipamento.PortaCOM = 0 Then Return ResultadoGravacaoEquipamento.PortaComVazia
                If DadosEquipamento.Velocidade = 0 Then Return ResultadoGravacaoEquipamento.VelocidadeVazia
                DadosEquipamento.IP = ""
            ' Paralela needs a port and drops any IP; the speed is kept as passed.
            Case TipoComunicacao.Paralela
                If DadosEquipamento.PortaCOM = 0 Then Return ResultadoGravacaoEquipamento.PortaLPTVazia
                DadosEquipamento.IP = ""
            ' EthernetRS232 needs both an IP and a port; the speed is replaced.
            Case TipoComunicacao.EthernetRS232
                If String.IsNullOrEmpty(DadosEquipamento.IP) OrElse DadosEquipamento.IP.Trim.Equals("") Then Return ResultadoGravacaoEquipamento.IPVazio
                If DadosEquipamento.PortaCOM = 0 Then Return ResultadoGravacaoEquipamento.PortaComVazia
                DadosEquipamento.Velocidade = Integer.MinValue
            ' USB requires nothing and resets IP, port and speed.
            Case TipoComunicacao.USB
                DadosEquipamento.IP = ""
                DadosEquipamento.PortaCOM = -32768
                DadosEquipamento.Velocidade = Integer.MinValue
        End Select

        ' The code must pass IsNumeric only for models where UsaCodigoEquipamentoComLetras returns
        ' False; for such a model, code "A1" returns CodigoDeveSerNumerico.
        List = New ListaEquipamentosDisponiveis(minhaSESSAO)
        If Not List.UsaCodigoEquipamentoComLetras(DadosEquipamento.Tipo) Then
            If Not IsNumeric(DadosEquipamento.Codigo) Then
                Return ResultadoGravacaoEquipamento.CodigoDeveSerNumerico
            End If
        End If

        Return ResultadoGravacaoEquipamento.OK

    End Function

    ''' <summary>
    ''' Returns the tipo of the device, or 0 when the row is missing or tipo is NULL; RetornaConfig
    ''' and SalvaConfig then fall back to the config column.
    ''' </summary>
    Private Function RetornarModeloEquipamento(EquipamentoID As Integer) As Integer
        Dim consultas As New Consultas(minhaSESSAO)
        Dim dtEquipamentos As DataTable

        dtEquipamentos = consultas.RetornaTabela("select tipo from equipamentos where id = " & EquipamentoID)

        Using dtEquipamentos
            If dtEquipamentos.Rows.Count > 0 AndAlso Not IsDBNull(dtEquipamentos.Rows(0)("tipo")) Then
                Return CInt(dtEquipamentos.Rows(0)("tipo"))
            End If
        End Using

        Return 0
    End Function

#End Region

End Class
