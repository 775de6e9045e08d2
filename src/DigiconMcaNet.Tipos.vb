' Defines the event signatures, enumerations and persisted configuration types for the partial
' DigiconMcaNet class. It also turns configuration into the fixed-size arrays of framework command
' objects the controller expects. LeitoraDigicon, Acionamento, MensagensPadroes, EntradaDigital
' and AcionamentosSaidaDigital each write themselves to a delimited string in ToString and rebuild
' from it in Load. Separators nest ("|" outside, then ";" or "/", then ","), so a parent's Load
' splits its line and passes each piece to a child's Load. LeitoraDigicon and EntradaDigital only
' overwrite list entries their constructors already created, so the constructor must run before
' Load.
Imports Galnelia.DBA.TabelasBasicas
Imports System.ServiceModel
Imports DigiconFrameworkServer.Objects

Imports DigiconFrameworkServer
Imports Galnelia.Traducao
Imports System.ComponentModel
Imports DigiconFrameworkServer.Objects.AdditionalDataObjects
Imports DigiconFrameworkServer.Objects.CommandObjects
Imports DigiconFrameworkServer.Objects.ControllerConfigurationObjects
Imports DigiconFrameworkServer.Objects.LegacySupportObjects
Imports DigiconFrameworkServer.Objects.MessageObjects
Imports DigiconFrameworkServer.Objects.MessageObjects.EventObjects

Partial Public Class DigiconMcaNet
    Implements IEquipamentoOffline

    Public Delegate Sub ExecutarProcessoEventHandler(processoId As Integer)
    Public Delegate Sub GirouBracoEventHandler(dadosGiro As DadosGiro)
    Public Delegate Sub MensagemColetaBiometriasEventHandler(Texto As String)
    Public Delegate Sub MudouEstadoOnlineEventHandler(conectado As Boolean, equipamentoID As Integer)
    Public Delegate Sub RecebeuRegistroOnlineEventHandler(registro As DadosAcessoOnline)
    Public Delegate Sub RecebeuRegistrosOfflineEventHandler(equipamentosOnline As List(Of Integer))

#Region "Enumerations"

    Public Enum DirecaoAcesso
        Entrada = 1
        Saida = 2
    End Enum

    Public Enum RetornoComando
        Ok = 0
        Falha = -1
    End Enum

    Public Enum TipoCartao As Byte
        Empregado = 1
        Terceiro = 2
        Parceiro = 3
        Visitante = 4
        OutraUnidade = 5
        Provisorio = 6
        ResponsavelAluno = 7
        Mestre = 8
    End Enum

    Public Enum EstadoFirmware As Byte
        Offline = 1
        Online = 2
    End Enum

    ''' <summary>
    ''' Every value is explicit, so Cancelar = 255 declared between 7 and 8 shifts no other member's
    ''' number.
    ''' </summary>
    Public Enum Pendencia As Byte
        EnviandoConfiguracoes = 0
        EnviandoDataHora = 1
        EnviandoPessoas = 2
        EnviandoEmpregados = 3
        ReceberRegistros = 4
        ReceberStatus = 5
        ReceberStatusLista = 6
        ApagandoLista = 7
        Cancelar = 255
        EnviandoOuApagandoBiometria = 8
        ListandoBiometria = 9
        EnviandoDadosPessoa = 10
        IsAlive = 11
        ReceberStatusEntradasDigitais = 12
        ReceberStatusSaidasDigitais = 13
        EnviandoBiometriasPessoa = 14
    End Enum

    Public Enum TipoAcesso
        AcessoNegado = 0
        AcessoLiberado = 1
        Nenhum = 2
    End Enum

    Public Enum TipoAcessoComunicacao
        Offline = 0
        Online = 1
    End Enum

    Partial Public Class DadosConfiguracoes

        Public Enum TipoCriptografia As Byte
            <Description("Nenhum")> Nenhum = 0
            <Description("Senior")> Senior = 1
            <Description("Telemática")> Telematica = 2
            <Description("Contax")> Contax = 3
        End Enum

        Public Enum QuantidadeMaximaBiometrias
            Quantidade500 = 1
            Quantidade3000 = 2
            Quantidade5000 = 4
        End Enum

        Public Enum TipoVerificacaoBiometrica As Byte
            Somente1N = 0
            Somente11 = 1
            Ambos = 2
        End Enum

        Private Enum TipoSinalizacaoLeitora As Byte
            Buzzer = 1
            LedVerde = 2
            BuzzerLedVerde = 3
            LedVermelho = 4
            BuzzerLedVermelho = 5
        End Enum

        Private Enum TipoAcaoLeitora As Byte
            Liberado = 0
            Negado = 1
            Revista = 2
        End Enum

        Private Enum TipoFuncao
            Desativada = 0
            CadastroBiometria = 1
            IgnoraControleNivel = 2
            DigitacaoCadastro = 3
            ReservaRefeicao = 4
            CancelaReserva = 5
            AtivaModoEmergencia = 6
        End Enum

        Public Enum TipoEquipamento As Byte
            Mca = 0
            McaNet = 1
        End Enum

        Public Enum TipoLista As Byte
            ControlarTodos = 1
            LivreParaNaoCadastrados = 2
        End Enum

        Public Enum TipoComplementoRfid
            Desativado = 0
            SomenteNumeroFisico = 1
            FacilityCodeMaisNumeroFisico = 2
        End Enum

        Public Enum TipoLeitoraProximidade
            Desativado = 0
            Hid34 = 1
            Hid26 = 2
            Acura26 = 3
            Wiegand26 = 4
            Clockdata = 5
            AcuraAbatrack = 6
            IndalaAbatrack = 7
            IclassMifare = 8
            IclassWiegand37 = 9
            IclassTexas64 = 10
            Wiegand30 = 11
        End Enum
        ''' <summary>
        ''' SaidasDigitais and Processo take implicit values 1 and 2, and these bytes are what
        ''' EntradaDigital.ToString writes and Load reads back.
        ''' </summary>
        Public Enum TipoAcaoEntradaDigital As Byte

            <Description("Desativado")> Desativado = 0
            <Description("Saídas Digitais")> SaidasDigitais
            <Description("Processo")> Processo

        End Enum

        Public Enum TipoAcionarQuando As Byte
            <Description("Desligado")> Desligado = 0
            <Description("Ligado")> Ligado
        End Enum

    End Class

#End Region
    Partial Public Class DadosConfiguracoes

        ''' <summary>
        ''' Builds ten function slots (indices 0 to 9), all Type 0 by default, then specializes the
        ''' slots chosen by FuncaoDigitacaoTeclado and FuncaoCadastroBiometria. Each chosen index
        ''' must be 1 to 9, since a value above 9 falls outside the array. If both point at the same
        ''' slot, the biometric block runs second and overwrites Type, both messages and
        ''' ExeActuator, but the keypad PersonalRecordMask stays.
        ''' </summary>
        Private Function RetornarFuncoes() As DigiconFrameworkServer.Objects.CommandObjects.Function()

            ' In VB the bound 9 is the upper index, so the array has ten elements.
            Dim Funcoes(9) As DigiconFrameworkServer.Objects.CommandObjects.Function

            For I = 0 To 9
                Funcoes(I) = New DigiconFrameworkServer.Objects.CommandObjects.Function
                Funcoes(I).Type = 0
            Next

            ' Slot 0 is never reassigned below, because both checks require an index greater than
            ' zero.
            Funcoes(0).ExeActuator = "1;1"

            ' Zero means the keypad-entry function is off, so no slot is changed.
            If Me.FuncaoDigitacaoTeclado > 0 Then
                Funcoes(Me.FuncaoDigitacaoTeclado).Type = 3
                Funcoes(Me.FuncaoDigitacaoTeclado).ActivationMsg = ""
                Funcoes(Me.FuncaoDigitacaoTeclado).ConfirmationMsg = ""
                Funcoes(Me.FuncaoDigitacaoTeclado).ExeActuator = "1;0"
                Funcoes(Me.FuncaoDigitacaoTeclado).PersonalRecordMask = "CCCCCCCCCCCCCCCC"
            End If

            If Me.FuncaoCadastroBiometria > 0 Then
                Funcoes(Me.FuncaoCadastroBiometria).Type = 1
                Funcoes(Me.FuncaoCadastroBiometria).ActivationMsg = "Posicione o dedo"
                Funcoes(Me.FuncaoCadastroBiometria).ConfirmationMsg = "Concluído"
                ' Gives "0;1" when a master card is required to enroll biometrics and "0;0"
                ' otherwise.
                Dim sb As New Text.StringBuilder()
                sb.Append("0;")
                sb.Append(If(CadastrarBiometriasExigeCartaoMestre, "1", "0"))
                Funcoes(Me.FuncaoCadastroBiometria).ExeActuator = sb.ToString() ' Exigir cartão Mestre
            End If

            Return Funcoes
        End Function

        ''' <summary>
        ''' Produces 32 message screens, all zeroed first, then writes each configured default
        ''' message into the slot with the same index as its position in _mensagensPadroes. A list
        ''' longer than 32 entries would index past the array. Unused slots and entries with
        ''' TipoMensagem 0 stay zeroed, with CodEvento 0.
        ''' </summary>
        Private Function RetornarMensagensPadroes() As EventMessageScreen()

            Dim messageDisplayList(31) As EventMessageScreen
            Dim msgText1 As String = ""
            Dim msgText2 As String = ""

            For x = 0 To 31
                messageDisplayList(x) = New EventMessageScreen
                messageDisplayList(x).CodEvento = 0
                messageDisplayList(x).ExibTime = 0
                messageDisplayList(x).ConfExib1 = 0
                messageDisplayList(x).ConfExib2 = 0
            Next

            For pos As Integer = 0 To _mensagensPadroes.Count - 1

                If _mensagensPadroes(pos).TipoMensagem = 0 Then Continue For ' CODIGO = NAO USAR NENHUMA MENSAGEM

                If _mensagensPadroes(pos).Mensagem.Length > 16 Then
                    msgText1 = Tira_Acentos(_mensagensPadroes(pos).Mensagem.Substring(0, 16))
                    msgText2 = Tira_Acentos(_mensagensPadroes(pos).Mensagem.Substring(16))
                Else
                    msgText1 = Tira_Acentos(_mensagensPadroes(pos).Mensagem)
                    msgText2 = Space(16)
                End If

                messageDisplayList(pos).CodEvento = CByte(_mensagensPadroes(pos).TipoMensagem)
                messageDisplayList(pos).ConfExib1 = 1
                messageDisplayList(pos).PersText1 = msgText1
                messageDisplayList(pos).ConfExib2 = 1
                messageDisplayList(pos).PersText2 = msgText2
                ' The display time for every configured message reuses TIME_OUT_IS_ALIVE.
                messageDisplayList(pos).ExibTime = TIME_OUT_IS_ALIVE
            Next

            Return messageDisplayList
        End Function

        ''' <summary>
        ''' Maps the first four EntradasDigitais to framework inputs, so that list must hold at
        ''' least four entries. An input is monitored unless its action is Desativado. Delay is
        ''' always 0.
        ''' </summary>
        Private Function RetornarEntradasDigitaisInputs() As DigiconFrameworkServer.Objects.CommandObjects.Input()

            Dim entrada As DigiconFrameworkServer.Objects.CommandObjects.Input
            Dim entradas As New List(Of DigiconFrameworkServer.Objects.CommandObjects.Input)

            For i = 0 To 3
                entrada = New DigiconFrameworkServer.Objects.CommandObjects.Input
                If EntradasDigitais(i).Executar <> TipoAcaoEntradaDigital.Desativado Then
                    entrada.Monitored = 1
                Else
                    entrada.Monitored = 0
                End If
                ' StandardOn is inverted relative to the setting: Ligado gives 0 and Desligado
                ' gives 1.
                entrada.StandardOn = If(EntradasDigitais(i).AcionarQuandoLigado <> TipoAcionarQuando.Desligado, 0, 1)
                entrada.Delay = 0
                entradas.Add(entrada)
            Next

            Return entradas.ToArray()
        End Function

    End Class

#Region "Classe"

    ''' <summary>
    ''' Holds one reader's settings with two fixed lists of 11 output actuations, one used on
    ''' granted access and one on denied access. Tipo and GravarFiltroPessoa are not written by
    ''' ToString or read by Load.
    ''' </summary>
    Public Class LeitoraDigicon

        Private _acionamentosLiberado As New List(Of Acionamento)
        Private _acionamentosNegado As New List(Of Acionamento)

        Public Property Tipo As TipoLeitora
        Public Property Sentido As SentidoLeitora
        Public Property CatracaInvertida As Boolean
        Public Property Urna As Boolean
        Public Property TempoAcionamentoCatraca As Integer
        Public Property GravarFiltroPessoa As Boolean

        Public ReadOnly Property AcionamentosLiberado As IEnumerable(Of Acionamento)
            Get
                Return _acionamentosLiberado
            End Get
        End Property

        Public ReadOnly Property AcionamentosNegado As IEnumerable(Of Acionamento)
            Get
                Return _acionamentosNegado
            End Get
        End Property

        ''' <summary>
        ''' Fills both actuation lists before any Load call can index them. It also sets the
        ''' turnstile actuation time default of 5, which stays in effect when a loaded line has only
        ''' four fields.
        ''' </summary>
        Friend Sub New(tipoDaLeitora As TipoLeitora)
            Me.Tipo = tipoDaLeitora
            CriarAcionamentos(_acionamentosLiberado)
            CriarAcionamentos(_acionamentosNegado)
            Me.TempoAcionamentoCatraca = 5
        End Sub

        ''' <summary>
        ''' Appends 2 + 1 + 8 = 11 new entries. The list is not cleared first, so calling this again
        ''' on a filled list grows it to 22.
        ''' </summary>
        Public Sub CriarAcionamentos(lista As List(Of Acionamento))
            For i = 0 To 1
                lista.Add(New Acionamento())
            Next
            For i = 2 To 2
                lista.Add(New Acionamento())
            Next
            For i = 3 To 10
                lista.Add(New Acionamento())
            Next
        End Sub

        ''' <summary>
        ''' Expects "sentido|invertida|lib;lib;...|neg;neg;...[|tempo[|urna]]". Each ";" piece loads
        ''' the existing Acionamento at the same position, so a line with more than 11 pieces per
        ''' list cannot be loaded. Fields 4 and 5 are optional and keep their current values when
        ''' absent.
        ''' </summary>
        Friend Sub Load(linha As String)

            Dim dados() As String = linha.Split("|")
            Sentido = CByte(dados(0))
            CatracaInvertida = CBool(dados(1))
            Dim liberados() As String = dados(2).Split(";")
            Dim negados() As String = dados(3).Split(";")

            For i = 0 To liberados.Length - 1
                Me.AcionamentosLiberado(i).Load(liberados(i))
            Next

            For i = 0 To negados.Length - 1
                Me.AcionamentosNegado(i).Load(negados(i))
            Next

            If dados.Length > 4 Then TempoAcionamentoCatraca = CInt(dados(4))
            If dados.Length > 5 Then Urna = CBool(dados(5))

        End Sub

        ''' <summary>
        ''' String.Join calls each Acionamento's ToString, giving for example
        ''' "1|False|True,3;False,0;...|False,0;...|5|False". Boolean.ToString writes
        ''' "True"/"False", which CBool in Load parses back.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim dados(5) As String
            dados(0) = CByte(Me.Sentido).ToString()
            dados(1) = Me.CatracaInvertida.ToString()
            dados(2) = String.Join(";", Me.AcionamentosLiberado)
            dados(3) = String.Join(";", Me.AcionamentosNegado)
            dados(4) = Me.TempoAcionamentoCatraca.ToString()
            dados(5) = Me.Urna.ToString()
            Return String.Join("|", dados)
        End Function

        ''' <summary>
        ''' Stored as its byte value in the first field of LeitoraDigicon's string.
        ''' </summary>
        Public Enum SentidoLeitora As Byte
            <Description("Desativado")> Desativado = 0
            <Description("Entrada")> Entrada = 1
            <Description("Saída")> Saida = 2
            <Description("Ambos")> Ambos = 3
        End Enum

        Public Enum TipoLeitora As Byte
            Mifare = 0
            Rfid = 1
            Barras = 2
            Biometria = 3
            Teclado = 4
            BiometriaHandkey = 5
            MRA = 6
            Cpf = 7
            Ldap = 8
        End Enum

    End Class

    ''' <summary>
    ''' One output actuation, serialized as "habilitar,tempo", for example "True,3". The parts are
    ''' separated by "," and so nest inside LeitoraDigicon's ";" list.
    ''' </summary>
    Public Class Acionamento

        Public Property Habilitar As Boolean
        Public Property Tempo As Integer

        Public Sub Load(linha As String)

            Dim dados() As String = linha.Split(",")
            Habilitar = CBool(dados(0))
            Tempo = CInt(dados(1))

        End Sub

        Public Overrides Function ToString() As String
            Dim sb As New System.Text.StringBuilder
            sb.Append(Me.Habilitar)
            sb.Append(",")
            sb.Append(Me.Tempo)
            Return sb.ToString
        End Function

    End Class

    ''' <summary>
    ''' A configurable display message serialized as "code,text". The default TipoMensagem is 0,
    ''' which RetornarMensagensPadroes treats as "no message" and skips.
    ''' </summary>
    Public Class MensagensPadroes

        Public Property TipoMensagem As TipoMensagens = Nothing
        Public Property Mensagem As String

        Public Sub Load(linha As String)

            ' Only the first comma separates the fields, so the message itself may contain
            ' commas.
            Dim dados() As String = linha.Split(New Char() {","c}, 2)
            ' CByte throws if the code is not a number from 0 to 255.
            TipoMensagem = CByte(dados(0))
            Mensagem = dados(1).ToString()

        End Sub

        Public Overrides Function ToString() As String
            Dim sb As New System.Text.StringBuilder
            sb.Append(CByte(Me.TipoMensagem))
            sb.Append(",")
            sb.Append(Me.Mensagem)
            Return sb.ToString
        End Function

        ''' <summary>
        ''' These explicit codes become CodEvento in RetornarMensagensPadroes.
        ''' </summary>
        Public Enum TipoMensagens As Byte
            <Description("Acesso liberado")> AcessoLiberado = 1
            <Description("Acesso liberado por master")> AcessoLiberadoMaster = 11
            <Description("Acesso negado por lista de bloqueio")> AcessoNegadoListaBloqueio = 26
            <Description("Acesso negado por lista de liberação")> AcessoNegadoListaWhite = 16
        End Enum

    End Class

    ''' <summary>
    ''' One digital input's configuration, serialized as "executar|acionar|processoId|s/s/.../s"
    ''' with eight "/"-separated output actuations.
    ''' </summary>
    Public Class EntradaDigital

        Public Property Executar As DadosConfiguracoes.TipoAcaoEntradaDigital
        Public Property AcionarQuandoLigado As DadosConfiguracoes.TipoAcionarQuando
        Public Property ProcessoId As Integer
        ''' <summary>
        ''' The initializer creates the list before the constructor body runs, so
        ''' CriarSaidasDigitais always has a list to append to.
        ''' </summary>
        Public Property AcionamentosSaidasDigitais As New List(Of AcionamentosSaidaDigital)


        Public Sub New()
            CriarSaidasDigitais()
        End Sub

        ''' <summary>
        ''' Appends eight entries without clearing, so a second call would leave 16.
        ''' </summary>
        Public Sub CriarSaidasDigitais()
            For i = 1 To 8
                AcionamentosSaidasDigitais.Add(New AcionamentosSaidaDigital())
            Next
        End Sub

        Public Sub Load(linha As String)

            Dim dados() As String = linha.Split("|")
            Executar = CByte(dados(0))
            AcionarQuandoLigado = CByte(dados(1))
            ProcessoId = CInt(dados(2))
            ' Each "/" piece reloads the existing entry at the same index, so more than eight
            ' pieces cannot be loaded, and fewer leave the rest unchanged.
            Dim acionamentos() As String = dados(3).Split("/")
            For i = 0 To acionamentos.Length - 1
                Me.AcionamentosSaidasDigitais(i).Load(acionamentos(i))
            Next

        End Sub

        Public Overrides Function ToString() As String
            Dim sb As New System.Text.StringBuilder
            sb.Append(CByte(Me.Executar))
            sb.Append("|")
            sb.Append(CByte(Me.AcionarQuandoLigado))
            sb.Append("|")
            sb.Append(Me.ProcessoId)
            sb.Append("|")
            sb.Append(String.Join("/", Me.AcionamentosSaidasDigitais))
            Return sb.ToString
        End Function

    End Class

    ''' <summary>
    ''' An output number and actuation time, serialized as "id,tempo". Both are bytes, so Load's
    ''' CByte throws on values outside 0 to 255.
    ''' </summary>
    Public Class AcionamentosSaidaDigital

        Public Property SaidaAcionamentoId As Byte
        Public Property TempoAcionamento As Byte

        Public Sub Load(linha As String)

            Dim dados() As String = linha.Split(",")
            SaidaAcionamentoId = CByte(dados(0))
            TempoAcionamento = CByte(dados(1))

        End Sub

        Public Overrides Function ToString() As String
            Dim sb As New System.Text.StringBuilder
            sb.Append(Me.SaidaAcionamentoId)
            sb.Append(",")
            sb.Append(Me.TempoAcionamento)
            Return sb.ToString
        End Function

    End Class

#End Region

End Class
