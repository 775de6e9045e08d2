''' <summary>
''' Defines the shared enumerations for communication channels, database kinds, export modes,
''' peripherals, systems, online answers, denial reasons, fingers, scheduling and person states.
''' Members without explicit values are numbered from zero in declaration order. Inserting or
''' reordering a member therefore changes the stored or transmitted number of every member after it.
''' Enums declared As Byte must keep all their values within 0 to 255.
''' </summary>
Public Enum TipoComunicacao
    Serial
    TcpIP
    Modem
    USB
    Nenhum
    Paralela
    GPRS
    EthernetRS232
End Enum

Public Enum TiposEnquadramentos As Byte
    PrimeiroRegistro
    MaisProximo
    UltimoRegistro
End Enum

Public Enum TiposBancoDeDados As Byte
    ADONet
    SQLServer
    NativeOracle10
    OracleMS
    FirebirdServer
    SQLServerCE
End Enum

Public Enum TiposExportacaoAcessos As Byte
    Todos
    ComFuncao
    SemFuncao
    PrimeiroEUltimo
    PorEnquadramento
End Enum

Public Enum TiposExportacaoPessoas As Byte
    Todos
    PorPessoasClassifs
    PorPessoasIntegracaoConfig
End Enum

Public Enum TiposNumero As Byte
    NIdentificador
    NProvisorio
    NFolha
End Enum

Public Enum TiposRegistroAcesso As Byte
    Registro
    Entrada
    Saida
End Enum

Public Enum TiposPerifericos As Byte
    NaoInformado
    Teclado
    Barras
    Proximidade
    Mifare
    Biometria
    Outros
    Biometria_synpress_facial_touch
    Biometria_facial_longo_alcance
    Todos = Byte.MaxValue
End Enum

''' <summary>
''' The 24 members take values 0 to 23, which fits the Byte base type with room to grow.
''' </summary>
Public Enum TiposSistema As Byte
    SistemaPrincipal
    ModuloRecepcao
    ServicodeComunicacaoOnline
    ModuloPessoal
    ModuloConsumo
    ClubeNet
    ServicodeComunicacaoOnlineClubeNet
    AcademiaNet
    ServicodeComunicacaoOnlineAcademiaNet
    ModuloConsumoAcademiaNet
    ModuloConsumoClubeNet
    ModuloConsultasAcademiaNet
    EstacionamentoNet
    ServicoDeComunicacaoOnlineEstacionamentoNet
    ModuloEstacaoEstacionamentoNet
    AcessoNet
    ModuloEstacao
    CentralBancoHoras
    ConsultORH
    ImportadorPlenoPro
    Ponto
    Academia
    Inner
    Frota
End Enum

''' <summary>
''' Negado is member 0, so a field of this type that was never assigned reads as a denial.
''' </summary>
Public Enum TiposRespostaOnline
    Negado
    Entrada
    Saida
    AmbosOsLados
End Enum

''' <summary>
''' Numbering runs from 0 for the right little finger to 4 for the right thumb. It continues from 5
''' for the left thumb to 9 for the left little finger, so neighbouring values are neighbouring
''' fingers across both hands.
''' </summary>
Public Enum TiposDeDedos
    MinimoDireito
    AnelarDireito
    MedioDireito
    IndicadorDireito
    PolegarDireito
    PolegarEsquerdo
    IndicacorEsquerdo
    MedioEsquerdo
    AnelarEsquerdo
    MinimoEsquerdo
End Enum

Public Enum TipoPacoteRegistro
    Recebidos
    Enviados
    Evento
End Enum

''' <summary>
''' Integer-based, unlike most enums here, so its 24 members (0 to 23) have no Byte limit.
''' </summary>
Public Enum TipoAcessoNegado
    AcessoLimitado
    AcessoRestrito
    AguardarRevista
    AmbienteLotado
    EntradaNegada
    EquipamentoNaoExiste
    ForaDeRota
    ForaDeValidade
    ForaDeHorario
    ProvisorioBloqueado
    NaoEncontrado
    PessoaBloqueada
    SaidaNegada
    SaldoIndisponivel
    SenhaIncorreta
    TempoEsgotado
    LimiteVisitas
    IntervaloCurto
    ProximaPessoa
    PessoaDesligada
    SomenteTitular
    VeiculoNaoCadastrado
    IdentificadorComProvisorio
    ConsultarFinanceiro
End Enum

Public Enum TiposEventoRegsOffline As Byte
    RegistroOffline
    Botoeira
    ConfirmacaoOnline
End Enum

Public Enum TipoLimiteItemHorario
    Diario
    Semanal
    Mensal
    PorDiaSemana
End Enum

''' <summary>
''' Its single member has value 0, so a zeroed field of this type selects it.
''' </summary>
Public Enum TiposSistemaIntegracao As Byte
    PontoGalnelia4
End Enum

Public Enum TipoCampoIntegracao As Byte
    NFolha
    IDInterno
End Enum

''' <summary>
''' The Description attributes hold display text that can be read by reflection. They do not affect
''' the numeric values 0 to 4.
''' </summary>
Public Enum TipoAgendamentoCom
    <System.ComponentModel.Description("Diariamente")> Diariamente
    <System.ComponentModel.Description("Semanalmente")> Semanalmente
    <System.ComponentModel.Description("Mensalmente")> Mensalmente
    <System.ComponentModel.Description("Ao Iniciar")> AoIniciar
    <System.ComponentModel.Description("Ao Finalizar")> AoFinalizar
End Enum

''' <summary>
''' Ativo is 0, so a default value means an active person.
''' </summary>
Public Enum TipoEstadoPessoa As Byte
    <System.ComponentModel.Description("Ativo")> Ativo
    <System.ComponentModel.Description("Bloqueado")> Bloqueado
    <System.ComponentModel.Description("Livre")> Livre
    <System.ComponentModel.Description("Desligado")> Desligado
End Enum
