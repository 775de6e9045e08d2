-- Schema of the own database of the Galnelia.Comum library (every table the library code uses).
-- Built by the example and by the tests before they run the library against it.
-- SQLite dialect, as run by the SQL Server Compact stand-in (Mono.Data.Sqlite); text compares
-- without case, as in SQL Server Compact.

CREATE TABLE agenda_comunicacao (
  id INTEGER PRIMARY KEY AUTOINCREMENT,
  tarefa INTEGER,
  data DATETIME,
  hora VARCHAR(8) COLLATE NOCASE,
  enviar_data BOOLEAN,
  enviar_pessoas BOOLEAN,
  enviar_horarios BOOLEAN,
  enviar_acionamentos BOOLEAN,
  receber_registros BOOLEAN,
  enviar_digitais BOOLEAN,
  digitais_tipo_acao INTEGER,
  digitais_liberados BOOLEAN,
  receber_digitais BOOLEAN,
  somente_digitais_novas BOOLEAN,
  criacao_usu_id INTEGER,
  criacao_data DATETIME,
  alteracao_usu_id INTEGER,
  alteracao_data DATETIME,
  lido BOOLEAN,
  resultado_execucao TEXT COLLATE NOCASE,
  ultima_execucao DATETIME
);

CREATE TABLE agenda_comunicacao_equips (
  agenda_id INTEGER,
  equipamento_id INTEGER
);

CREATE TABLE agenda_tarefas (
  id INTEGER PRIMARY KEY AUTOINCREMENT,
  tipo_tarefa INTEGER,
  tipo_momento INTEGER,
  data DATETIME,
  hora VARCHAR(8) COLLATE NOCASE,
  obs VARCHAR(255) COLLATE NOCASE,
  backup_remoto BOOLEAN,
  lido BOOLEAN,
  resultado_execucao TEXT COLLATE NOCASE,
  ultima_execucao DATETIME
);

CREATE TABLE arquivo_fotos (
  chave VARCHAR(255) COLLATE NOCASE,
  dados BLOB
);

CREATE TABLE boletos (
  id INTEGER PRIMARY KEY AUTOINCREMENT,
  data DATETIME,
  valor DOUBLE,
  conta_corrente_id INTEGER,
  status INTEGER
);

CREATE TABLE boletos_layouts (
  id INTEGER PRIMARY KEY AUTOINCREMENT,
  nome VARCHAR(100) COLLATE NOCASE,
  comando INTEGER,
  valor VARCHAR(255) COLLATE NOCASE,
  ordem INTEGER,
  secao INTEGER,
  textos_maiusculo BOOLEAN
);

CREATE TABLE boletos_retornos_historico (
  id INTEGER PRIMARY KEY AUTOINCREMENT,
  data_hora DATETIME,
  usuario_id INTEGER,
  quantidade_boletos INTEGER,
  quantidade_quitacoes INTEGER,
  local_arquivo VARCHAR(255) COLLATE NOCASE
);

CREATE TABLE boletos_retornos_layouts (
  id INTEGER PRIMARY KEY AUTOINCREMENT,
  nome VARCHAR(100) COLLATE NOCASE,
  identificacao_detalhe VARCHAR(50) COLLATE NOCASE,
  identificacao_detalhe_ini INTEGER,
  identificacao_detalhe_tam INTEGER,
  conta_numero_ini INTEGER,
  conta_numero_tam INTEGER,
  conta_data_ini INTEGER,
  conta_data_tam INTEGER,
  conta_data_formato VARCHAR(20) COLLATE NOCASE,
  conta_valor_int_ini INTEGER,
  conta_valor_int_tam INTEGER,
  conta_valor_dec_ini INTEGER,
  conta_valor_dec_tam INTEGER
);

CREATE TABLE cameras (
  id INTEGER,
  configs TEXT COLLATE NOCASE
);

CREATE TABLE cheques (
  id INTEGER PRIMARY KEY AUTOINCREMENT
);

CREATE TABLE classificacao_historico (
  classificacao_id INTEGER
);

CREATE TABLE classificacoes (
  id INTEGER PRIMARY KEY AUTOINCREMENT,
  descricao VARCHAR(100) COLLATE NOCASE,
  usar_urna BOOLEAN NOT NULL DEFAULT 0,
  exigir_servico BOOLEAN NOT NULL DEFAULT 0,
  apartamento_obrigatorio BOOLEAN NOT NULL DEFAULT 0,
  box_obrigatorio BOOLEAN NOT NULL DEFAULT 0,
  deposito_obrigatorio BOOLEAN NOT NULL DEFAULT 0,
  estacionamento_vagas_maxima INTEGER,
  estacionamento_vagas_ocupadas INTEGER
);

CREATE TABLE configs (
  nome VARCHAR(100) COLLATE NOCASE,
  valor TEXT COLLATE NOCASE
);

CREATE TABLE contas_correntes (
  id INTEGER PRIMARY KEY AUTOINCREMENT,
  descricao VARCHAR(100) COLLATE NOCASE,
  layout_boleto VARCHAR(100) COLLATE NOCASE,
  gera_boletos BOOLEAN
);

CREATE TABLE contas_excluidas (
  pessoa_id INTEGER,
  servico_id INTEGER,
  data DATETIME
);

CREATE TABLE contas_receber (
  id INTEGER PRIMARY KEY AUTOINCREMENT,
  servico_id INTEGER,
  produto_id INTEGER,
  pessoa_id INTEGER,
  vencimento DATETIME,
  valor DOUBLE,
  valor_unitario DOUBLE,
  quantidade DOUBLE,
  observacao VARCHAR(255) COLLATE NOCASE,
  quitado BOOLEAN,
  boleto_id INTEGER,
  alteracao_usu_id INTEGER,
  alteracao_data DATETIME,
  numero_recibo INTEGER
);

CREATE TABLE contas_receber_pagtos (
  id INTEGER PRIMARY KEY AUTOINCREMENT,
  conta_receber_id INTEGER,
  cheque_id INTEGER,
  pagto_valor DOUBLE,
  conta_corrente_id INTEGER,
  pagto_data DATETIME,
  pagto_tipo INTEGER
);

CREATE TABLE empresas (
  id INTEGER,
  cnpj VARCHAR(20) COLLATE NOCASE,
  nome VARCHAR(100) COLLATE NOCASE,
  pais VARCHAR(50) COLLATE NOCASE,
  inscricao VARCHAR(30) COLLATE NOCASE,
  responsavel VARCHAR(100) COLLATE NOCASE,
  endereco VARCHAR(150) COLLATE NOCASE,
  bairro VARCHAR(60) COLLATE NOCASE,
  cidade VARCHAR(60) COLLATE NOCASE,
  cep VARCHAR(10) COLLATE NOCASE,
  uf VARCHAR(2) COLLATE NOCASE,
  telefone VARCHAR(20) COLLATE NOCASE,
  fax VARCHAR(20) COLLATE NOCASE
);

CREATE TABLE equipamentos (
  id INTEGER PRIMARY KEY AUTOINCREMENT,
  codigo VARCHAR(20) COLLATE NOCASE,
  descricao VARCHAR(100) COLLATE NOCASE,
  tipo INTEGER,
  on_line BOOLEAN,
  velocidade INTEGER,
  porta_com INTEGER,
  tipo_com INTEGER,
  ip VARCHAR(50) COLLATE NOCASE,
  tempo_acionamento INTEGER,
  catraca BOOLEAN,
  ignorar_registro INTEGER,
  lado_automatico BOOLEAN,
  controlar_giro BOOLEAN,
  solicita_senha BOOLEAN,
  config TEXT COLLATE NOCASE,
  config_ext TEXT COLLATE NOCASE,
  versao_epron INTEGER,
  tempo_msg INTEGER,
  ambiente_id INTEGER,
  criacao_usu_id INTEGER,
  criacao_data DATETIME,
  alteracao_usu_id INTEGER,
  alteracao_data DATETIME,
  dvr_n_camera INTEGER,
  processo_id_liberado INTEGER,
  processo_id_negado INTEGER,
  processo_id_conectado INTEGER,
  processo_id_desconectado INTEGER,
  camera_id INTEGER,
  comunicando DATETIME,
  comunicar_servidor BOOLEAN,
  controlar_tickets BOOLEAN,
  tipo_veiculo_id INTEGER,
  controlar_visitas BOOLEAN,
  catraca_saida_id INTEGER,
  controlar_urna BOOLEAN,
  desativar_visitantes BOOLEAN,
  usar_descripto BOOLEAN,
  controlar_estacionamento BOOLEAN,
  controlar_claviculario BOOLEAN,
  revista_acessos INTEGER,
  controlador_id INTEGER,
  controlar_refeitorio BOOLEAN,
  integracao_config INTEGER,
  ignorar_cobranca_ref INTEGER,
  acesso_empresa BOOLEAN,
  consulta_saldo BOOLEAN,
  acesso_grupo_pessoas INTEGER,
  acesso_grupo_segundos INTEGER,
  tabela_especifica_refeicao INTEGER,
  consistir_somente_visitantes BOOLEAN,
  estacao VARCHAR(100) COLLATE NOCASE
);

CREATE TABLE equipamentos_consistencia (
  equipamento_id INTEGER,
  consistencia_id INTEGER
);

CREATE TABLE equipamentos_modelos (
  id INTEGER,
  marca VARCHAR(50) COLLATE NOCASE,
  modelo VARCHAR(50) COLLATE NOCASE,
  prg_env_dados VARCHAR(100) COLLATE NOCASE,
  prg_configuracao VARCHAR(100) COLLATE NOCASE,
  usa_digitais BOOLEAN
);

CREATE TABLE estacoes (
  id INTEGER
);

CREATE TABLE eventos_acessos (
  id INTEGER,
  equipamento_id INTEGER,
  pessoa_id INTEGER,
  data DATETIME,
  hora INTEGER,
  negado BOOLEAN,
  confirmado BOOLEAN
);

CREATE TABLE eventos_registros (
  id INTEGER PRIMARY KEY AUTOINCREMENT,
  data DATETIME,
  hora INTEGER,
  descricao VARCHAR(255) COLLATE NOCASE,
  tipo INTEGER,
  processo_id INTEGER,
  pessoa_id INTEGER,
  n_identificador VARCHAR(20) COLLATE NOCASE,
  equipamento_id INTEGER
);

CREATE TABLE filtro3 (
  id INTEGER PRIMARY KEY AUTOINCREMENT,
  descricao VARCHAR(100) COLLATE NOCASE,
  codigo VARCHAR(20) COLLATE NOCASE,
  processo_id_liberado INTEGER,
  processo_id_negado INTEGER
);

CREATE TABLE filtro4 (
  id INTEGER PRIMARY KEY AUTOINCREMENT,
  descricao VARCHAR(100) COLLATE NOCASE,
  processo_id_liberado INTEGER,
  processo_id_negado INTEGER
);

CREATE TABLE grupos (
  id INTEGER PRIMARY KEY AUTOINCREMENT,
  nome VARCHAR(100) COLLATE NOCASE,
  administrador BOOLEAN,
  bloquear_estado_pessoas BOOLEAN,
  bloquear_principal BOOLEAN,
  criacao_usu_id INTEGER,
  criacao_data DATETIME,
  alteracao_usu_id INTEGER,
  alteracao_data DATETIME
);

CREATE TABLE grupos_restricoes_classif (
  grupo_id INTEGER,
  classificacao_id INTEGER
);

CREATE TABLE grupos_restricoes_empresa (
  grupo_id INTEGER,
  empresa_id INTEGER
);

CREATE TABLE grupos_restricoes_equips (
  grupo_id INTEGER,
  equipamento_id INTEGER
);

CREATE TABLE grupos_restricoes_hor (
  grupo_id INTEGER,
  horario_id INTEGER
);

CREATE TABLE grupos_restricoes_niveis (
  grupo_id INTEGER,
  nivel_id INTEGER
);

CREATE TABLE horarios (
  id INTEGER,
  nome VARCHAR(100) COLLATE NOCASE
);

CREATE TABLE horarios_itens (
  horario_id INTEGER,
  inicio VARCHAR(5) COLLATE NOCASE,
  fim VARCHAR(5) COLLATE NOCASE,
  seg BOOLEAN,
  ter BOOLEAN,
  qua BOOLEAN,
  qui BOOLEAN,
  sex BOOLEAN,
  sab BOOLEAN,
  dom BOOLEAN,
  fer BOOLEAN
);

CREATE TABLE horarios_itens_equips_t_min (
  equipamento_id INTEGER
);

CREATE TABLE importar_reservas (
  id INTEGER,
  ativar BOOLEAN,
  sistema INTEGER,
  banco_tipo INTEGER,
  banco_servidor VARCHAR(255) COLLATE NOCASE,
  banco_nome VARCHAR(100) COLLATE NOCASE,
  banco_usuario VARCHAR(100) COLLATE NOCASE,
  banco_senha VARCHAR(100) COLLATE NOCASE,
  atualizar_pessoas BOOLEAN,
  tipo_teste INTEGER,
  config VARCHAR(100) COLLATE NOCASE,
  campo_ligacao INTEGER,
  usa_faixas BOOLEAN
);

CREATE TABLE logs (
  id INTEGER PRIMARY KEY AUTOINCREMENT,
  usuario_id INTEGER,
  acao_id INTEGER,
  obs VARCHAR(255) COLLATE NOCASE,
  data_hora DATETIME DEFAULT (datetime('now','localtime'))
);

CREATE TABLE logs_acoes (
  id INTEGER,
  descricao VARCHAR(255) COLLATE NOCASE
);

-- The actions the library logs (GeraLog), each id as its writer names it.
INSERT INTO logs_acoes (id, descricao) VALUES
  (0, 'Relatório personalizado (inclusão, alteração ou exclusão)'),
  (2, 'Saída do sistema'),
  (3, 'Configuração alterada'),
  (4, 'Configuração do registro do sistema'),
  (5, 'Registro do sistema alterado'),
  (7, 'Inclusão de classificação'),
  (8, 'Alteração de classificação'),
  (9, 'Exclusão de classificação'),
  (52, 'Inclusão de equipamento'),
  (53, 'Alteração de equipamento'),
  (54, 'Exclusão de equipamento'),
  (55, 'Alteração de usuário'),
  (61, 'Inclusão de agenda de comunicação'),
  (62, 'Alteração de agenda de comunicação'),
  (63, 'Exclusão de agenda de comunicação'),
  (64, 'Inclusão de registro de evento'),
  (65, 'Alteração de registro de evento'),
  (66, 'Exclusão de registro de evento'),
  (95, 'Inclusão de filtro 3'),
  (96, 'Alteração de filtro 3'),
  (97, 'Exclusão de filtro 3'),
  (98, 'Inclusão de filtro 4'),
  (99, 'Alteração de filtro 4'),
  (100, 'Exclusão de filtro 4'),
  (119, 'Alteração de reservas de refeições'),
  (153, 'Inclusão de conta a receber'),
  (154, 'Alteração de conta a receber'),
  (155, 'Inclusão de grupo ou exclusão de conta a receber'),
  (156, 'Alteração de grupo'),
  (157, 'Exclusão de grupo'),
  (158, 'Inclusão de boleto'),
  (159, 'Inclusão de layout de boleto'),
  (160, 'Alteração de layout de boleto'),
  (161, 'Exclusão de layout de boleto'),
  (176, 'Inclusão de relatório personalizado'),
  (177, 'Alteração de relatório personalizado'),
  (178, 'Exclusão de relatório personalizado'),
  (189, 'Inclusão de layout de retorno de boletos'),
  (190, 'Alteração de layout de retorno de boletos'),
  (191, 'Exclusão de layout de retorno de boletos'),
  (192, 'Inclusão de relatório personalizado'),
  (193, 'Alteração de relatório personalizado'),
  (194, 'Exclusão de relatório personalizado'),
  (201, 'Inclusão de layout de retorno de boletos'),
  (202, 'Alteração de layout de retorno de boletos'),
  (203, 'Exclusão de layout de retorno de boletos'),
  (204, 'Inclusão de relatório personalizado'),
  (205, 'Alteração de relatório personalizado'),
  (206, 'Exclusão de relatório personalizado'),
  (207, 'Inclusão de relatório personalizado'),
  (208, 'Alteração de relatório personalizado'),
  (209, 'Exclusão de relatório personalizado');

CREATE TABLE mensagens (
  pessoa_id INTEGER,
  equipamentos VARCHAR(255) COLLATE NOCASE,
  data DATETIME,
  mensagem VARCHAR(32) COLLATE NOCASE
);

CREATE TABLE niveis_cargos (
  nivel_id INTEGER,
  cargo_descricao VARCHAR(100) COLLATE NOCASE
);

CREATE TABLE niveis_estruturas (
  nivel_id INTEGER,
  estrutura_id INTEGER
);

CREATE TABLE niveis_itens (
  id INTEGER,
  nivel_id INTEGER,
  horario_id INTEGER,
  equipamento_id INTEGER
);

CREATE TABLE numeros_especiais (
  numero VARCHAR(20) COLLATE NOCASE
);

CREATE TABLE pessoas (
  id INTEGER PRIMARY KEY,
  nome VARCHAR(100) COLLATE NOCASE,
  n_identificador VARCHAR(20) COLLATE NOCASE,
  n_provisorio VARCHAR(20) COLLATE NOCASE,
  sem_digital BOOLEAN,
  estado INTEGER,
  master BOOLEAN,
  classificacao_id INTEGER,
  horario_id INTEGER,
  h7x_configs VARCHAR(255) COLLATE NOCASE,
  nivel_id INTEGER,
  estrutura_id INTEGER,
  cargo VARCHAR(100) COLLATE NOCASE,
  filtro3_id INTEGER,
  filtro4_id INTEGER,
  empresa_id INTEGER,
  gerar_boleto_auto BOOLEAN,
  conta_boleto_id INTEGER
);

CREATE TABLE pessoas_dependentes (
  pessoa_id INTEGER,
  dependente_id INTEGER
);

CREATE TABLE pessoas_digitais (
  id INTEGER PRIMARY KEY AUTOINCREMENT,
  pessoa_id INTEGER,
  template BLOB,
  template_qualidade INTEGER,
  tipo_biometria INTEGER,
  matricula_digital VARCHAR(20) COLLATE NOCASE,
  template_codigo VARCHAR(50) COLLATE NOCASE,
  dedo INTEGER,
  master BOOLEAN,
  panico BOOLEAN
);

CREATE TABLE pessoas_digitais_envios (
  equipamento_id INTEGER
);

CREATE TABLE pessoas_niveis (
  pessoa_id INTEGER,
  nivel_id INTEGER
);

CREATE TABLE pessoas_servicos (
  pessoa_id INTEGER,
  servico_id INTEGER,
  data_inicio DATETIME,
  valor DOUBLE,
  dia_vencimento INTEGER,
  usa_valores_especiais BOOLEAN,
  bloquear_acesso BOOLEAN,
  bloquear_tolerancia INTEGER
);

CREATE TABLE produtos (
  id INTEGER,
  bloquear_acesso BOOLEAN,
  bloquear_tolerancia INTEGER
);

CREATE TABLE registro_sistema (
  codigo_produto INTEGER,
  chave VARCHAR(255) COLLATE NOCASE,
  empresa_id INTEGER
);

CREATE TABLE registro_sistema_config (
  acessos VARCHAR(20) COLLATE NOCASE,
  quantidade_pessoas INTEGER,
  n_equipamentos INTEGER,
  n_eventos INTEGER,
  tipo_web BOOLEAN NOT NULL DEFAULT 0,
  mini_acesso BOOLEAN NOT NULL DEFAULT 0
);

INSERT INTO registro_sistema_config (acessos, quantidade_pessoas, n_equipamentos, n_eventos, tipo_web, mini_acesso)
VALUES (NULL, 0, 0, 0, 0, 0);

CREATE TABLE rel_personalizados (
  id INTEGER PRIMARY KEY AUTOINCREMENT,
  nome VARCHAR(100) COLLATE NOCASE,
  sql TEXT COLLATE NOCASE,
  arquivo_mrt BLOB
);

CREATE TABLE rel_personalizados_parametros (
  rel_personalizado_id INTEGER,
  nome VARCHAR(100) COLLATE NOCASE,
  tipo INTEGER
);

CREATE TABLE reservas_faixas (
  reserva_inicio VARCHAR(5) COLLATE NOCASE,
  reserva_fim VARCHAR(5) COLLATE NOCASE,
  liberacao_inicio VARCHAR(5) COLLATE NOCASE,
  liberacao_fim VARCHAR(5) COLLATE NOCASE,
  proximo_util BOOLEAN,
  equipamentos_reserva VARCHAR(255) COLLATE NOCASE,
  equipamentos_liberacao VARCHAR(255) COLLATE NOCASE
);

CREATE TABLE restricoes_cadastros (
  usuario_id INTEGER,
  tela INTEGER,
  acao INTEGER
);

CREATE TABLE servicos (
  id INTEGER,
  bloquear_acesso BOOLEAN,
  bloquear_tolerancia INTEGER,
  geracao INTEGER,
  valor DOUBLE,
  dia_vencimento INTEGER,
  intervalo INTEGER,
  ignorar_antes BOOLEAN,
  ignorar_seg BOOLEAN,
  ignorar_ter BOOLEAN,
  ignorar_qua BOOLEAN,
  ignorar_qui BOOLEAN,
  ignorar_sex BOOLEAN,
  ignorar_sab BOOLEAN,
  ignorar_dom BOOLEAN,
  ignorar_fer BOOLEAN
);

CREATE TABLE telas_pessoas (
  classificacao_id INTEGER
);

CREATE TABLE tempo_entre_acessos (
  equipamento_id INTEGER,
  equip_relacionado_id INTEGER,
  tempo INTEGER
);

CREATE TABLE usuarios (
  id INTEGER,
  nome VARCHAR(100) COLLATE NOCASE,
  grupo_id INTEGER,
  administrador BOOLEAN,
  bloquear_estado_pessoas BOOLEAN,
  bloquear_principal BOOLEAN
);

CREATE TABLE usuarios_restricoes_classif (
  usuario_id INTEGER,
  classificacao_id INTEGER
);

CREATE TABLE usuarios_restricoes_empresa (
  usuario_id INTEGER,
  empresa_id INTEGER
);

CREATE TABLE usuarios_restricoes_equips (
  equipamento_id INTEGER,
  usuario_id INTEGER
);

CREATE TABLE usuarios_restricoes_hor (
  usuario_id INTEGER,
  horario_id INTEGER
);

CREATE TABLE usuarios_restricoes_niveis (
  usuario_id INTEGER,
  nivel_id INTEGER
);

CREATE TABLE feriados (
  id INTEGER PRIMARY KEY AUTOINCREMENT,
  data DATETIME,
  descricao VARCHAR(100) COLLATE NOCASE,
  empresa_id INTEGER
);
