Partial Public Class HenryPrimmeAcesso
    Implements IEquipamentoOffline

#Region "Enumerações Públicas"

    ''' <summary>
    ''' Esta enumeração define as configurações do tamper externo
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum ConfiguracoesTamper As Byte
        ''' <summary>
        ''' Desabilitado is 0, so an unset TamperExterno is disabled. The values run from 0 to 3 in
        ''' declaration order.
        ''' </summary>
        Desabilitado
        Alerta
        Bloqueio
        AlertaMaisBloqueio
    End Enum

    ''' <summary>
    ''' Esta enumeração define o ModoTCP utilizada para conexão
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum ModoTCP As Byte
        ''' <summary>
        ''' Servidor is 0, so an unset ModoTcp is server mode.
        ''' </summary>
        Servidor
        Cliente
    End Enum

    ''' <summary>
    ''' Esta enumeração define os tipos de leitores que podem ser utilizados com seu equipamento
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum ConfiguracoesLeitores As Byte
        ''' <summary>
        ''' Nenhum is 0, which is also what Parse leaves when the type letter is missing or unknown.
        ''' </summary>
        Nenhum
        CodigoDeBarras
        Wiegand
        AbatrackII
        ProximidadeEBarras
        Mifare
        BarrasWiegandEMifare
        BarrasMifare
        WigandMifare
    End Enum

    ''' <summary>
    ''' Esta enumeração define os tipos de entrada digital disponiveis pelo sistema
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum ConfiguracoesEntradasDig As Byte
        Desabilitado
        Botao
        Porta
        Alarme
    End Enum

    ''' <summary>
    ''' Esta enumeração define os tipos de eventos online que podem ser registrados pelo leitor
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum CodigoEventoOnline As Integer
        ''' <summary>
        ''' The values are explicit and have gaps (2 and 7 to 29 are unused). Negado is 30, so the
        ''' event codes must not be renumbered by position.
        ''' </summary>
        PerguntaOnline = 0
        LiberadoSimples = 1
        LiberadoPorMaster = 3
        LiberadoOnline = 4
        LiberaEntrada = 5
        LiberaSaida = 6
        Negado = 30
    End Enum

    ''' <summary>
    ''' Esta enumeração define o layout do teclado do equipamento
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum ConfiguracoesLayoutTeclado As Byte
        ABNT2
        USA
    End Enum

    ''' <summary>
    ''' Esta enumeração define os tipos de configuração que podem ser utilizados pelo rele
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum ConfiguracoesRele As Byte
        ''' <summary>
        ''' Desativado is 0, so a new relay setting is off.
        ''' </summary>
        Desativado
        SomenteEntrada
        SomenteSaida
        AmbosOsLados
        ConformeLista
        ConformeEntradaDigital
    End Enum

    ''' <summary>
    ''' Esta enumeração define os tipos de direções (Entrada/Saída) de acessos que pdoem ser liberados
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum TiposDirecoes As Byte
        ''' <summary>
        ''' The members are numbered in declaration order: Bloqueado=0, Ambos=1, Entrada=2, Saida=3.
        ''' TipoLiberacaoCatraca uses the same names with Ambos=3, Entrada=1 and Saida=2, so a
        ''' numeric cast between the two enums changes the meaning.
        ''' </summary>
        Bloqueado
        Ambos
        Entrada
        Saida
    End Enum

    ''' <summary>
    ''' Esta enumeração define os tipos de acesso que um Usuário no Equipamento em Modo Offline pode ter
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum TipoAcessoUsuario As Byte
        ''' <summary>
        ''' BloquearNaoCadastrados is 0, so an unset AcessoUsuario blocks unregistered users.
        ''' </summary>
        BloquearNaoCadastrados
        LivreNaoCadastrados
        LivreTodos
    End Enum

    ''' <summary>
    ''' Esta enumeração define os tipos de Ação que podem acontecer com uma lista
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum TipoAcao As Integer
        ''' <summary>
        ''' The first three members have the same numbers as TiposAcaoUsuario (Inclusao=0,
        ''' Alteracao=1, Exclusao=2). LimparLista=3 exists only here.
        ''' </summary>
        Inclusao
        Alteracao
        Exclusao
        LimparLista
    End Enum

    ''' <summary>
    ''' Esta enumeração define os tipos de Ação padrão que podem acontecer com uma lista
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum TiposAcaoUsuario As Integer
        ''' <summary>
        ''' Has no LimparLista, so a TipoAcao of 3 cast to this enum has no named member.
        ''' </summary>
        Inclusao
        Alteracao
        Exclusao
    End Enum

    ''' <summary>
    ''' Esta enumeração define os tipos de comunicação possíveis com o equipamento
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum TiposComunicacao As Byte
        ''' <summary>
        ''' Serial is 0, so an unset TipoComunicacao is serial.
        ''' </summary>
        [Serial]
        Serial485
        TCPIP
        Wifi
        GPRS
    End Enum

    Public Enum TiposGravacaoRegistro As Byte
        Todos
        Nenhum
        Negados
        Liberados
    End Enum

    ''' <summary>
    ''' Esta enumeração define os tipos de Status diferentes que podem existir
    '''  QtdeDigitais = Quantidade de templates diferentes cadastrados no leitor
    '''  QtdeUsuarios = Quantidade de usuários cadastrados no leitor
    '''  QtdeRegistrosTotais = Quantidade total de registros registrados com o leitor
    '''  QtdeRegistrosNaoColetados = Quantidade de registros ainda não coletados pelo software
    '''  QtdeCartoesCadastrados = Quantidade de cartões cadastrados no equipamento
    '''  EquipamentoBloqueado = indicando se ele está ou não bloqueado pelo defeito
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum TiposStatus As Byte
        ''' <summary>
        ''' The members are numbered 0 to 5 in declaration order, so adding a member in the middle
        ''' shifts the status codes after it.
        ''' </summary>
        QtdeDigitais
        QtdeUsuarios
        QtdeRegistrosTotais
        QtdeRegistrosNaoColetados
        QtdeCartoesCadastrados
        EquipamentoBloqueado
    End Enum

    ''' <summary>
    ''' Esta enumeração define os tipos diferentes de validação de acesso que podem existir
    '''  Offline = Tipo de validação padrão onde toda a informação fica no próprio equipamento
    '''  Online = Tipo onde o aplicatico é core para a validação do acesso
    '''  OnOff = Quando detectada a falta de comunicação com o plicativo, o equipament passar aautomaticamente 
    '''          para o modo Off até que a comunicação seja restabelecida
    '''  ModoAcessoProx = Validação de Número do Cartão por Wiegand Tradicional com verificação das configurações dos acessos
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum TiposValidacoes As Byte
        ''' <summary>
        ''' Offline is 0, so a new configuration starts in offline validation.
        ''' </summary>
        Offline
        Online
        OnOff
        ModoAcessoProx
    End Enum

    ''' <summary>
    ''' Define os possíveis tipos de cartões 
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum TipoCartao As Integer
        ''' <summary>
        ''' Empregado is 0, so a new card's Tipo is Empregado.
        ''' </summary>
        Empregado
        Terceiro
        Parceiro
        Visitante
        Provisorio
        CrachMestre
        Outros
        Administrador
        SuperMaster
        Moderador
        BloqueioTotal
    End Enum

    ''' <summary>
    ''' Define os possíveis tipos de estado dos cartões cadastrados
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum TipoEstadoCartao As Integer
        ''' <summary>
        ''' Livre is 0, so a new card's Estado is Livre.
        ''' </summary>
        Livre
        Ativo
        Bloqueado
    End Enum

    ''' <summary>
    ''' Define o tipo de liberação da catraca
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum TipoLiberacaoCatraca As Byte
        ''' <summary>
        ''' Here Entrada=1, Saida=2 and Ambos=3. Map this enum by name, not by cast, when converting
        ''' to or from TiposDirecoes.
        ''' </summary>
        Bloqueado
        Entrada
        Saida
        Ambos
    End Enum

    ''' <summary>
    ''' Define os tipos de mensagens padrão a exibir no visor
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum TipoMensagensPadrao As Byte
        ''' <summary>
        ''' Desativada is 0, so unset display lines show no standard message.
        ''' </summary>
        Desativada
        Matricula
        Personalizada
        Saudacao
        DataHora
        NomeDoEmpregado
    End Enum

    ''' <summary>
    ''' Define qual tipo de placa instalada no equipamento   
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum TipoPlacaCatraca As Byte
        ''' <summary>
        ''' Desabilitado is 0, so an unset CatracaTipoPlaca means no board.
        ''' </summary>
        Desabilitado    
        Expansao        
        Embarcada       
    End Enum


    ''' <summary>
    ''' Define a posição que o cartão foi leito (Entrada/Saida) ou se deve manter o último valor
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum PosicaoCartao As Integer
        ''' <summary>
        ''' MantemUltimoEstado is 2. Fora and Dentro are the only two positions.
        ''' </summary>
        Fora
        Dentro
        MantemUltimoEstado
    End Enum

    ''' <summary>
    ''' Define o estado da conexão com o equipamento
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum ResultadoConectar As Byte
        ''' <summary>
        ''' OK is 0, so an unassigned ResultadoConectar also reads as a successful connection.
        ''' </summary>
        OK
        IPNaoInformado
        PortaNaoInformada
        FalhaAoConectar
    End Enum

    ''' <summary>
    ''' Indica os possíveis códigos de erros na comunicação com o equipamento
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum ResultadosComunicacao As Byte
        ''' <summary>
        ''' OK is 0, the default of a new variable. A result that was never assigned therefore reads
        ''' as success.
        ''' </summary>
        OK
        NaoConectado
        FalhaAoEnviarDados
        FalhaAoReceberDados
        DadosRecebidosForamInsuficientes
        HouveErroComunicacao
        RespostaNaComunicacaoInvalida
        HouveErroDecodificar
        NumeroMaximoDeEnvioDeUsuarios
        UsuarioNaoEncontrandoNoEquipamento
        BiometriaNaoEncotradaNoEquipamento
        ErroDesconhecido
    End Enum

    ''' <summary>
    ''' Define o tipo de luminosidade do local do equipamento
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum TiposLuminosidade As Byte
        Interna
        Externa
    End Enum

    ''' <summary>
    ''' Enumerar os possíveis modelos do equipamento
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum TiposModelo As Byte
        ''' <summary>
        ''' PRIMMESF, ARGOS and PRIMMEACESSO decide the Mifare letter in sConfigLeitor.ToString, and
        ''' PRIMMESF also decides the Ambos letter. A new or renamed model must be checked against
        ''' those branches.
        ''' </summary>
        PRIMMEACESSO
        PRIMME
        PRIMME2
        ARGOS
        PRISMA2
        PRIMMESF

    End Enum

#End Region

#Region "Estruturas Públicas"

    Partial Public Structure sConfigLeitor

        ''' <summary>
        ''' Builds the reader code as "&lt;type letter&gt;}&lt;direction letter&gt;". For example,
        ''' Wiegand with Entrada gives "W}E" and Nenhum with Bloqueado gives "N}B". The result
        ''' depends on ModeloEquipamento and Catraca as well as on the two fields, so one value can
        ''' be written differently for different models.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim resultado As String = String.Empty

            Select Case Configuracao
                ' A Configuracao outside the listed members adds nothing, so the code has no "}".
                ' For example, an undefined type with Entrada gives "E", and Parse("E") returns
                ' Nenhum/Bloqueado.
                Case ConfiguracoesLeitores.Nenhum : resultado &= "N}"
                Case ConfiguracoesLeitores.CodigoDeBarras : resultado &= "B}"
                Case ConfiguracoesLeitores.Wiegand : resultado &= "W}"
                Case ConfiguracoesLeitores.AbatrackII : resultado &= "A}"
                Case ConfiguracoesLeitores.ProximidadeEBarras : resultado &= "H}"
                Case ConfiguracoesLeitores.Mifare
                    ' For these three models Mifare is written as "F". Every other model gets "M".
                    ' Parse accepts both letters, so adding a model here also changes which letter
                    ' it is sent.
                    If ModeloEquipamento = TiposModelo.PRIMMESF OrElse ModeloEquipamento = TiposModelo.ARGOS OrElse ModeloEquipamento = TiposModelo.PRIMMEACESSO Then
                        resultado &= "F}"
                    Else
                        resultado &= "M}"
                    End If
                Case ConfiguracoesLeitores.BarrasWiegandEMifare : resultado &= "P}"
                Case ConfiguracoesLeitores.BarrasMifare : resultado &= "R}"
                Case ConfiguracoesLeitores.WigandMifare : resultado &= "I}"
            End Select

            Select Case Direcao
                Case TiposDirecoes.Entrada : resultado &= "E"
                Case TiposDirecoes.Saida : resultado &= "S"
                Case TiposDirecoes.Ambos
                    ' "P" is written only when ModeloEquipamento is PRIMMESF and Catraca is False.
                    ' Every other case of Ambos writes "A". Parse reads both letters back as
                    ' Ambos.
                    If ModeloEquipamento = TiposModelo.PRIMMESF AndAlso Not Catraca Then
                        resultado &= "P"
                    Else
                        resultado &= "A"
                    End If


                Case TiposDirecoes.Bloqueado : resultado &= "B"
            End Select

            Return resultado
        End Function

        ''' <summary>
        ''' Parse reverses ToString, but not one to one. "F" and "M" both give Mifare, and "A" and
        ''' "P" both give Ambos. So Parse(x.ToString()) gets back the listed values, while
        ''' Parse(s).ToString() can differ from s. For example, "F}P" parses to Mifare/Ambos, which
        ''' is written again as "M}A" when ModeloEquipamento is none of PRIMMESF, ARGOS or
        ''' PRIMMEACESSO. Passing Nothing throws NullReferenceException from Split.
        ''' </summary>
        Public Shared Function Parse(ByVal s As String) As sConfigLeitor
            ' Only the first two segments are read. For example, "W}E}X" parses as Wiegand/Entrada
            ' and the "X" is ignored.
            Dim partes As String() = s.Split("}"c)
            Dim r As New sConfigLeitor

            ' Input with no "}" splits into one part, and so does an empty string. The result then
            ' keeps its defaults, Nenhum (0) and Bloqueado (0). A malformed code therefore reads
            ' as a blocked reader with no type.
            If partes.Length > 1 Then
                ' A type letter that is not listed leaves Configuracao at Nenhum. The direction is
                ' still read.
                Select Case partes(0)
                    Case "N" : r.Configuracao = ConfiguracoesLeitores.Nenhum
                    Case "B" : r.Configuracao = ConfiguracoesLeitores.CodigoDeBarras
                    Case "W" : r.Configuracao = ConfiguracoesLeitores.Wiegand
                    Case "A" : r.Configuracao = ConfiguracoesLeitores.AbatrackII
                    Case "H" : r.Configuracao = ConfiguracoesLeitores.ProximidadeEBarras
                    Case "M" : r.Configuracao = ConfiguracoesLeitores.Mifare
                    Case "P" : r.Configuracao = ConfiguracoesLeitores.BarrasWiegandEMifare
                    Case "R" : r.Configuracao = ConfiguracoesLeitores.BarrasMifare
                    Case "I" : r.Configuracao = ConfiguracoesLeitores.WigandMifare
                    Case "F" : r.Configuracao = ConfiguracoesLeitores.Mifare
                End Select

                ' A direction letter that is not listed leaves Direcao at Bloqueado, even when the
                ' type letter was valid.
                Select Case partes(1)
                    Case "E" : r.Direcao = TiposDirecoes.Entrada
                    Case "S" : r.Direcao = TiposDirecoes.Saida
                    Case "A" : r.Direcao = TiposDirecoes.Ambos
                    Case "B" : r.Direcao = TiposDirecoes.Bloqueado
                    Case "P" : r.Direcao = TiposDirecoes.Ambos
                End Select
            End If

            Return r
        End Function

    End Structure

    ''' <summary>
    ''' One flag per weekday plus Feriado. All are False by default, so a new period applies on no
    ''' day.
    ''' </summary>
    Public Structure Dias

        ''' <summary>
        ''' Demonstra se é para validar o label Domingo
        ''' </summary>
        ''' <remarks></remarks>
        Public Domingo As Boolean

        ''' <summary>
        ''' Demonstra se é para validar o label Segunda
        ''' </summary>
        ''' <remarks></remarks>
        Public Segunda As Boolean

        ''' <summary>
        ''' Demonstra se é para validar o label Terca
        ''' </summary>
        ''' <remarks></remarks>
        Public Terca As Boolean

        ''' <summary>
        ''' Demonstra se é para validar o label Quarta
        ''' </summary>
        ''' <remarks></remarks>
        Public Quarta As Boolean

        ''' <summary>
        ''' Demonstra se é para validar o label Quinta
        ''' </summary>
        ''' <remarks></remarks>
        Public Quinta As Boolean

        ''' <summary>
        ''' Demonstra se é para validar o label Sexta
        ''' </summary>
        ''' <remarks></remarks>
        Public Sexta As Boolean

        ''' <summary>
        ''' Demonstra se é para validar o label Sábado
        ''' </summary>
        ''' <remarks></remarks>
        Public Sabado As Boolean

        ''' <summary>
        ''' Demonstra se é para validar o label Feriado
        ''' </summary>
        ''' <remarks></remarks>
        Public Feriado As Boolean

    End Structure

    ''' <summary>
    ''' Estrutura que define os cartões para o leitor
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure sCartao

        ''' <summary>
        ''' Defaults to Inclusao (0) when a new sCartao is created.
        ''' </summary>
        Public Acao As TipoAcao

        Public Indice As String

        ''' <summary>
        ''' Define o número do cartão (facilitará a trabalhabilidade)
        ''' </summary>
        ''' <remarks></remarks>
        Public NumeroCartao As String

        ''' <summary>
        ''' Define a data de início da validade do Cartão
        ''' </summary>
        ''' <remarks></remarks>
        Public ValidadeInicio As DateTime

        ''' <summary>
        ''' Define a data de fim da validade do Cartão
        ''' </summary>
        ''' <remarks></remarks>
        Public ValidadeFim As DateTime

        ''' <summary>
        ''' Estado do Cartão
        ''' </summary>
        ''' <remarks></remarks>
        Public Estado As TipoEstadoCartao

        ''' <summary>
        ''' Define o tipo do cartão
        ''' </summary>
        ''' <remarks></remarks>
        Public Tipo As TipoCartao

        ''' <summary>
        ''' Define se é para validar a biometria (Verificação 1:1)
        ''' </summary>
        ''' <remarks></remarks>
        Public VerificaDigital As Boolean

        ''' <summary>
        ''' Senha
        ''' </summary>
        ''' <remarks></remarks>
        Public Senha As String

        ''' <summary>
        ''' SenhaPanico
        ''' </summary>
        ''' <remarks></remarks>
        Public SenhaPanico As String

        ''' <summary>
        ''' Demonstra se é para acionar Relé 1
        ''' </summary>
        ''' <remarks></remarks>
        Public Rele1 As Boolean

        ''' <summary>
        ''' Demonstra se é para acionar Relé 2
        ''' </summary>
        ''' <remarks></remarks>
        Public Rele2 As Boolean

        ''' <summary>
        ''' Demonstra se é para acionar Relé 3
        ''' </summary>
        ''' <remarks></remarks>
        Public Rele3 As Boolean

        ''' <summary>
        ''' Receberá a numeração relativa aos dispositivos utilizados para validação no equipamento na seguinte forma:
        ''' Ex.: Digital(D21)->Cartão(C)->Pin(P15)
        ''' Informação 2 Dígitos: Numeração do Dispositivo, sempre respeitando o prefixo. Exemplo D0 = Disposito D0 e P15=Pin P15 = Caracter que representa o botão *
        ''' Informação 1 Dígito: Prefixo do Dispositivo, sempre será identificado por "D" = Digital e "C" = Cartão = Caracter que representa o botão #
        ''' Carcter "-": Deverá está concatenado com um dispositivo, podendo inicializar uma sequencia, ser concatenado entre outros caracteres especiais ou ser a finalização de uma sequência
        ''' Exemplo: -Digital(D21)->Cartão(C)->Pin(P15)-
        ''' D21C#P15*-
        ''' Obsercações: A string só terá um dispositivo para cada sequencia, inicializado sempre por um "-"
        ''' </summary>
        ''' <remarks></remarks>
        Public SequenciaDeAcesso As String

        ''' <summary>
        ''' Define a qual posição (Dentro/Fora) o cartão se refere
        ''' </summary>
        ''' <remarks></remarks>
        Public Posicao As PosicaoCartao

        ''' <summary>
        ''' Formatação = "00,01,02,03,04,05,06,07,08,09,10,11,12,13,14,15"
        ''' Informa se existe cada horário para o cartão, sendo 2 dígitos por horário (00 até 15)
        ''' Observações: [00] Nenhum Horário definido para o Cartão, não compara horários existentes para permissão de acesso
        ''' [01-15] Horários configurados para o Cartão. Exemplo: [02] Somente a quantidade 2 de horários existem no Cartão                
        ''' </summary>
        ''' <remarks></remarks>
        Public QuantidadesDeHorariosExistentesNoCartao As String

        ''' <summary>
        ''' Formatação = "00-01,02-03,04-05,06-07,08-09,10-11,12-13,14-15"
        ''' Define quais são realmente os horários existentes (ativos) para validação no Cartão
        ''' Obersações: [00-03] Somente os horários somados pela referência e a referência+1 são existentes
        ''' [00-00] Somente o horário 0 é existente no Cartão
        ''' Qualquer outra combinação inexistente, devem ser ignorada.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReferenciasDeHorarios As String

        ''' <summary>
        ''' Formatação = "00,01,02,03,04,05,06,07"
        ''' Informa se existe cada escala para o cartão, sendo 2 dígitos por horário (00 até 07)
        ''' Observações: [00] Nenhuma Escala definida para o Cartão, não compara escala existentes para permissão de acesso
        ''' [01-07] Escalas configuradas para o Cartão. Exemplo: [02] Somente a quantidade 2 de escalas existem no Cartão                
        ''' </summary>
        ''' <remarks></remarks>
        Public QuantidadesDeEscalasExistentesNoCartao As String

        ''' <summary>
        ''' Formatação = "00,01,02,03,04,05,06,07"
        ''' Define quais são realmente os escalas existentes (ativos) para validação no Cartão
        ''' Obersações: [00] Somente as escalas configuradas como existete = "00"
        ''' Qualquer outra combinação inexistente, deve ser ignorada.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReferenciasDeEscalas As String

        ''' <summary>
        ''' Define se o cartão utilizará senha segura
        ''' </summary>
        Public SenhaSegura As Boolean

    End Structure

    ''' <summary>
    ''' Estrutura que define se contém evento online ou não
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure sAcessoOnline

        ''' <summary>
        ''' Define a matricula que foi utilizada para a confirmação do acesso
        ''' </summary>
        Public Matricula As String

        ''' <summary>
        ''' Define a data e hora do acesso
        ''' </summary>
        Public DataHora As DateTime

        ''' <summary>
        ''' Define se o acesso é de saída
        ''' </summary>
        Public EhSaida As Boolean

        ''' <summary>
        ''' Define se o acesso foi liberado por uma matricula provisória
        ''' </summary>
        Public EhMaster As Boolean

        ''' <summary>
        ''' Define qual o equipamento envia informação
        ''' </summary>
        ''' <remarks></remarks>
        Public Periferico As TiposPerifericos

        ''' <summary>
        ''' Define o ID do equipamento que enviou a informação
        ''' </summary>
        Public EquipamentoID As Integer

        ''' <summary>
        ''' Define se o evento possui biometria
        ''' </summary>
        Public Biometria() As Byte

        ''' <summary>
        ''' Define se é para ignorar os visitantes no acesso
        ''' </summary>
        Public IgnorarAmbosLadosVisitante As Boolean

    End Structure

    ''' <summary>
    ''' Estrutura que defini as configurações de acordo com o método de comunicação
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure sDadosConfigs

        Public NumeroEquipamento As Byte

        Public MensagemDisplay As String

        Public BeepTeclado As Boolean

        Public Volume As Byte

        Public GerenciamentoInteligente As Boolean

        Public SenhaMenu As String

        Public LayoutTeclado As ConfiguracoesLayoutTeclado

        Public LeitorVerificaBiometria As Boolean

        Public Modelo As TiposModelo

        ''' <summary>
        ''' Define o tipo de leitor
        ''' </summary>
        Public LeitorCartao As ConfiguracoesLeitores

        ''' <summary>
        ''' Define a versão do produto
        ''' </summary>
        Public VersaoProduto As String

        ''' <summary>
        ''' Define a versão do protocolo
        ''' </summary>
        Public VersaoProtocolo As String

        Public CadastroAutomatico As Boolean

        ''' <summary>
        ''' Define o tipo de validação utilizada
        ''' </summary>
        Public TipoValida As TiposValidacoes

        ''' <summary>
        ''' Tipo de registros que deve ser gravado
        ''' </summary>
        Public RegistrosGravados As TiposGravacaoRegistro

        Public ValidacaoOff As Boolean

        ''' <summary>
        ''' Define o tempo que pode ficar on-line
        ''' </summary>
        Public TimeoutOn As Integer

        ''' <summary>
        ''' Defino o tempo de espera que a tela dá para a verificação online
        ''' </summary>
        Public LatenciaOff As UInt16

        ''' <summary>
        ''' Define o tempo de passback
        ''' </summary>
        Public TempoPassBack As UInt32

        ''' <summary>
        ''' Define se o tipo de passback é entrada ou saída
        ''' </summary>
        Public DirecaoPassBack As Boolean

        ''' <summary>
        ''' Define se é para verificar a validade do Cartão
        ''' </summary>
        Public VerificaValidade As Boolean

        ''' <summary>
        ''' Define se é para verificar os horários do colaborador
        ''' </summary>
        Public VerificaHorarios As Boolean

        ''' <summary>
        ''' Define se é para permitir a gravação ciclica no equipamento
        ''' </summary>
        Public GravacaoCiclica As Boolean

        ''' <summary>
        ''' Define o tipo de liberação no equipamento em modo offline
        ''' </summary>
        Public AcessoUsuario As TipoAcessoUsuario

        ''' <summary>
        ''' Define se é para permitir o acesso de cartões Master
        ''' </summary>
        Public AtivaMaster As Boolean

        ''' <summary>
        ''' Define se informa a Biometria para a validação online
        ''' </summary>
        Public BiometriaOnline As Boolean

        ''' <summary>
        ''' Define qual o IP voltado para o TCP/IP
        ''' </summary>
        Public IP As String

        ''' <summary>
        ''' Define a mascara da subrede
        ''' </summary>
        Public MascaraSubRede As String

        ''' <summary>
        ''' Define o DNS para o TCP/IP
        ''' </summary>
        Public DNS As String

        ''' <summary>
        ''' Define o GateWay para o TCP/IP
        ''' </summary>
        Public GateWay As String

        ''' <summary>
        ''' Define o número do endereço físico da leitora
        ''' No caso do equipamento PRIMME é o Número do Controlador de Acessos
        ''' No caso do PRIMMEACESSO será uma numeração sequêncial de formatação hexadecimal (FF-FF-FF-FF-FF-FF)
        ''' </summary>
        Public MAC As String

        ''' <summary>
        ''' Define a porta de comunicação
        ''' </summary>
        Public PortaTCP As UInt16

        ''' <summary>
        ''' Define a velocidade da comunicação Serial
        ''' </summary>
        Public VelocidadeSerial As Integer

        ''' <summary>
        ''' Define o Tipo de Comunicação
        ''' </summary>
        Public TipoComunicacao As TiposComunicacao

        ''' <summary>
        ''' Define se utiliza Conexão Segura
        ''' </summary>
        Public ConexaoSegura As Boolean

        ''' <summary>
        ''' Define qual o IP voltado para a conexão Segura TCP/IP
        ''' </summary>
        Public IPConexaoSegura As String

        ''' <summary>
        ''' Define se utiliza Criptografia
        ''' </summary>
        Public CriptografiaAtivida As Boolean

        ''' <summary>
        ''' Define qual a key de Criptografia
        ''' </summary>
        Public CriptografiaChave As String

        ''' <summary>
        ''' Define se é para utilizar DHCP
        ''' </summary>
        Public DHCP As Boolean

        ''' <summary>
        ''' Define se é para desativar Ping
        ''' </summary>
        Public DesativarICMP As Boolean

        ''' <summary>
        ''' Valor 0 a 99
        ''' </summary>
        Public DSPSensibilidade As Byte

        ''' <summary>
        ''' Valor 0 a 7
        ''' </summary>
        Public DSPSeguranca As Byte

        ''' <summary>
        ''' Valor 0 a 3
        ''' </summary>
        Public DSPQualidadeImagem As Byte

        ''' <summary>
        ''' Valor 0 a 2                
        ''' </summary>
        Public DSPModoRapido As Byte

        Public QualidadeMinimaCadastro As Byte


        Public AutoOn As Boolean

        Public Bio1N As Boolean

        Public Luminosidade As TiposLuminosidade

        ''' <summary>
        ''' Each reader is a value-type copy. Changing a copied sDadosConfigs leaves the original
        ''' readers unchanged.
        ''' </summary>
        Public Leitor1 As sConfigLeitor

        Public Leitor2 As sConfigLeitor

        Public LeitorBiometria As sConfigLeitorBio

        Public LeitorExterno As sConfigLeitor

        Public DirecaoTeclado As sConfigDirecaoTeclado

        Public ConfigEntradaDigital1 As sConfigEntradaDig

        Public ConfigEntradaDigital2 As sConfigEntradaDig

        ''' <summary>
        ''' The relay settings are value types and are copied with the configuration.
        ''' </summary>
        Public Rele1 As sConfigRele

        Public Rele2 As sConfigRele

        Public Rele3 As sConfigRele

        Public TamperExterno As ConfiguracoesTamper

        ''' <summary>
        ''' Define se é para o Leitor 1 controlar o status mensalista
        ''' </summary>
        Public Leitor1ControlaMensalista As Boolean

        ''' <summary>
        ''' Define se é para o Leitor 2 controlar o status mensalista
        ''' </summary>
        Public Leitor2ControlaMensalista As Boolean

        ''' <summary>
        ''' Define se é para o Leitor 1 de Biometria controlar o status mensalista
        ''' </summary>
        Public LeitorBiometriaControlaMensalista As Boolean

        ''' <summary>
        ''' Define se é para o Teclado controlar o status mensalista
        ''' </summary>
        Public LeitorTecladoControlaMensalista As Boolean

        ''' <summary>
        ''' Define se é para inverter a luz da catraca
        ''' </summary>
        Public CatracaInvertida As Boolean

        Public CatracaTempoAcionamento As UInt16
        Public CatracaLiberacao As TipoLiberacaoCatraca

        ''' <summary>
        ''' Data Hora e inicios e finais de verão
        ''' </summary>
        Public HorariosVerao As sDadosDataHora

        ''' <summary>
        ''' Tipo da primeira linha de mensagem a exibir durante as entradas
        ''' </summary>
        Public MensagemEntradaLinha1 As TipoMensagensPadrao

        ''' <summary>
        ''' Mensagem personalizada da primeira linha a exibir durante as entradas
        ''' </summary>
        Public MensagemEntradaLinha1Personalizada As String

        ''' <summary>
        ''' Tipo da segunda linha de mensagem a exibir durante as entradas
        ''' </summary>
        Public MensagemEntradaLinha2 As TipoMensagensPadrao

        ''' <summary>
        ''' Mensagem personalizada da segunda linha a exibir durante as entradas
        ''' </summary>
        Public MensagemEntradaLinha2Personalizada As String

        ''' <summary>
        ''' Tipo da primeira linha de mensagem a exibir durante as saidas
        ''' </summary>
        Public MensagemSaidaLinha1 As TipoMensagensPadrao

        ''' <summary>
        ''' Mensagem personalizada da primeira linha a exibir durante as saidas
        ''' </summary>
        Public MensagemSaidaLinha1Personalizada As String

        ''' <summary>
        ''' Tipo da segunda linha de mensagem a exibir durante as saidas
        ''' </summary>
        Public MensagemSaidaLinha2 As TipoMensagensPadrao

        ''' <summary>
        ''' Mensagem personalizada da segunda linha a exibir durante as saidas
        ''' </summary>
        Public MensagemSaidaLinha2Personalizada As String

        ''' <summary>
        ''' Indice do ultimo resgistro de batida coletado dos equipamento
        ''' </summary>
        Public UltimoIndiceBatidas As Long

        Public IgnorarAmbosLadosVisitantes As Boolean

        ''' <summary>
        ''' Define qual o tipo da placa instalada    
        ''' </summary>
        ''' <remarks></remarks>
        Public CatracaTipoPlaca As TipoPlacaCatraca
        ''' <summary>
        ''' Define se tem catraca
        ''' </summary>
        Public Catraca As Boolean

        ''' <summary>
        ''' Define se é Servidor/Cliente
        ''' </summary>
        ''' <remarks></remarks>
        Public ModoTcp As ModoTCP

        ''' <summary>
        ''' Define qual o IP Servidor
        ''' </summary>
        Public IpServidor As String


    End Structure

    ''' <summary>
    ''' Used as HorariosVerao in sDadosConfigs. VeraoInicio and VeraoFim are not checked against
    ''' each other here.
    ''' </summary>
    Public Structure sDadosDataHora

        ''' <summary>
        ''' Data e Hora do Equipamento
        ''' </summary>
        Public DataHora As DateTime

        ''' <summary>
        ''' Horario de início do verão
        ''' </summary>
        Public VeraoInicio As DateTime

        ''' <summary>
        ''' Horario de término do verão
        ''' </summary>
        Public VeraoFim As DateTime

    End Structure

    ''' <summary>
    ''' Estrutura que defini os dados para o empregador
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure sDadosEmpregador

        Public Nome As String

        ''' <summary>
        ''' Pode aceitar todos os documentos do Brasil, Argentina e o Mercosul
        ''' (Máximo de 19 caracteres)
        ''' </summary>
        ''' <remarks></remarks>
        Public Documento As String

        Public Local As String

    End Structure

    ''' <summary>
    ''' Estrutura que defini o horário para que o leitor possa ter uma faixa de liberação por horário e não apenas no espelho
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure sDadosHorario

        ''' <summary>
        ''' Kept apart from Indice, so the two numbers need not match.
        ''' </summary>
        Public ID_Interno As Integer

        ''' <summary>
        ''' Defaults to Inclusao (0) when a new sDadosHorario is created.
        ''' </summary>
        Public Acao As TipoAcao

        ''' <summary>
        ''' Define o índice do horário
        ''' </summary>
        Public Indice As UInt32

        ''' <summary>
        ''' Define o título do horário
        ''' </summary>
        Public Titulo As String

        ''' <summary>
        ''' Nothing here keeps QtdePeriodos equal to Periodos.Count. Whoever fills the structure
        ''' must set both.
        ''' </summary>
        Public QtdePeriodos As Integer

        ''' <summary>
        ''' Define os períodos de horários contidos
        ''' </summary>
        ''' <remarks></remarks>
        Public Periodos As List(Of sDadosPeriodo)

    End Structure

    Private Structure sDadosLeitura

        Public Erro As Boolean

        ''' <summary>
        ''' The array defaults to Nothing, and copying the structure copies only the reference to
        ''' it.
        ''' </summary>
        Public BufferComu() As Byte

    End Structure

    ''' <summary>
    ''' A value type. The nested Dias is copied with it, so changing a copy's Dias does not change
    ''' the original.
    ''' </summary>
    Public Structure sDadosPeriodo
        Public Acao As TipoAcao

        ''' <summary>
        ''' Define o índice que se refere o período
        ''' </summary>
        ''' <remarks></remarks>
        Public Indice As UInt32

        ''' <summary>
        ''' Define a hora inicial
        ''' </summary>
        ''' <remarks></remarks>
        Public HoraInicial As DateTime

        ''' <summary>
        ''' Define a hora final
        ''' </summary>
        ''' <remarks></remarks>
        Public HoraFinal As DateTime

        ''' <summary>
        ''' Define quais dias da semana
        ''' </summary>
        Public Dias As Dias

    End Structure

    Public Structure sDadosUsuario

        ''' <summary>
        ''' Defaults to Inclusao (0) when a new sDadosUsuario is created.
        ''' </summary>
        Public Acao As TiposAcaoUsuario

        Public Indice As String

        ''' <summary>
        ''' Define o nome
        ''' </summary>
        ''' <remarks></remarks>
        Public Nome As String

        ''' <summary>
        ''' Define a quantidade de referências que o usuário possui
        ''' </summary>
        ''' <remarks></remarks>
        Public QuantReferencias As Integer

        ''' <summary>
        ''' Define a referência
        ''' </summary>
        ''' <remarks></remarks>
        Public Referencias As String

        ''' <summary>
        ''' Define o cartão para o usuário
        ''' </summary>
        ''' <remarks></remarks>
        Public Cartao As sCartao

    End Structure


#End Region

#Region "Delegates dos Eventos"

    ''' <summary>
    ''' Carries equipamentoID first, then the event data as raw text.
    ''' </summary>
    Public Delegate Sub EventoOnlineEventHandler(ByVal equipamentoID As Integer, ByVal dados As String)

    ''' <summary>
    ''' Reports how many offline records the given equipment holds.
    ''' </summary>
    Public Delegate Sub ExistemRegistrosOfflineEventHandler(ByVal equipamentoID As Integer, ByVal quantidade As Integer)

    Public Delegate Sub GerouExceptionEventHandler(ByVal ex As Exception)

    ''' <summary>
    ''' The parameter order differs from the other delegates: the connection flag comes first and
    ''' equipamentoID second.
    ''' </summary>
    Public Delegate Sub MudouEstadoOnlineEventHandler(ByVal conectado As Boolean, ByVal equipamentoID As Integer)

    ''' <summary>
    ''' Receives the whole access record by value. Its Biometria array is still shared with the
    ''' sender.
    ''' </summary>
    Public Delegate Sub RegistroOnlineEventHandler(ByVal registro As sAcessoOnline)

#End Region

End Class
