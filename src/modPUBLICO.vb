' Gathers shared helpers used across the program: setting-key constants and module-wide Boolean
' flags, conversions between time text and minute or second counts, text clean-up and number
' checks, image loading, resizing and storage in the arquivo_fotos table, database connection
' creation, file logging, per-person access-level lookups, and report, grid and receipt-printer
' utilities. Most helpers take a Sessao, which supplies the database type and connection, the
' application folder, the system type, the language, the translator and the stored settings. Every
' database helper gets its connection from Cria_Database, which picks the connection class from
' the session's database type. IncluirImagemBD and RetornaImagemBD share one key rule, the file
' name without its folder, so a picture saved by one is found by the other. Dif_Horas builds on
' Segundos, ValidaPIS builds on Somente_Numeros and TiraZerosEsquerda, and
' AplicarFiltrosPesquisaRapida builds on CorrigeCharsRowFilter.
Imports Galnelia.DBA
Imports System.Windows.Forms
Imports System.IO
Imports System.Drawing
Imports Stimulsoft.Report
Imports Galnelia.Comunicador

''' <summary>
''' Because this is a Module, every Public member is shared and callable anywhere in the project
''' without the module name, so the fields declared here are process-wide state.
''' </summary>
Public Module modPUBLICO


    ''' <summary>
    ''' Setting keys for equipment families. Each constant's value is the exact key text used to
    ''' find the stored setting, so it is the text, not the constant name, that has to stay stable
    ''' for existing settings to be found.
    ''' </summary>
    Public Const CFG_EQUIP_HENRY As String = "EQUIP_HENRY"
    Public Const CFG_EQUIP_TOPDATA As String = "EQUIP_TOPDATA"
    Public Const CFG_EQUIP_DIGICON As String = "EQUIP_DIGICON"
    Public Const CFG_EQUIP_TRIX As String = "EQUIP_TRIX"
    Public Const CFG_EQUIP_TECNIBRA As String = "EQUIP_TECNIBRA"
    Public Const CFG_EQUIP_COMMBOX As String = "EQUIP_COMMBOX"
    Public Const CFG_EQUIP_IR As String = "EQUIP_IR"
    Public Const CFG_EQUIP_MAXTEL As String = "EQUIP_MAXTEL"
    Public Const CFG_EQUIP_VIRDI As String = "EQUIP_VIRDI"
    Public Const CFG_EQUIP_PROVEU As String = "EQUIP_PROVEU"
    Public Const CFG_EQUIP_ANVIZ As String = "EQUIP_ANVIZ"
    ''' <summary>
    ''' Its text does not follow the EQUIP_ pattern of its neighbours; stored settings are matched
    ''' on this exact text.
    ''' </summary>
    Public Const CFG_EQUIP_ANVIZ_BIOIT As String = "USAR_BIOIT"
    Public Const CFG_EQUIP_ZK As String = "EQUIP_ZK"
    Public Const CFG_EQUIP_CQS As String = "EQUIP_CQS"
    Public Const CFG_EQUIP_VETRONIC As String = "EQUIP_VETRONIC"
    Public Const CFG_EQUIP_CONTROL_ID As String = "EQUIP_CONTROL_ID"
    Public Const CFG_EQUIP_DIMEP As String = "EQUIP_DIMEP"
    Public Const CFG_EQUIP_MADIS As String = "EQUIP_MADIS"

    Public Const CONFIG_ArquivoAcessoPessoal As String = "ArquivoAcessoPessoal"
    Public Const CONFIG_Acomp_NRegistros As String = "Acomp_NRegistros"
    Public Const CONFIG_PastaFotos As String = "PastaFotos"
    Public Const CONFIG_PastaDigitais As String = "PastaDigitais"
    Public Const CONFIG_NIdentificadorAutomatico As String = "NIdentificadorAutomatico"

    ''' <summary>
    ''' Paired singular and plural display names for filters one to four; the fifth pair is declared
    ''' further down, next to the backup keys.
    ''' </summary>
    Public Const CONFIG_Nome_Filtro1 As String = "Nome_Filtro1"
    Public Const CONFIG_Nome_Filtro1_Plural As String = "Nome_Filtro1_Plural"
    Public Const CONFIG_Nome_Filtro2 As String = "Nome_Filtro2"
    Public Const CONFIG_Nome_Filtro2_Plural As String = "Nome_Filtro2_Plural"
    Public Const CONFIG_Nome_Filtro3 As String = "Nome_Filtro3"
    Public Const CONFIG_Nome_Filtro3_Plural As String = "Nome_Filtro3_Plural"
    Public Const CONFIG_Nome_Filtro4 As String = "Nome_Filtro4"
    Public Const CONFIG_Nome_Filtro4_Plural As String = "Nome_Filtro4_Plural"

    Public Const CONFIG_Suporte_Nome As String = "SuporteNome"
    Public Const CONFIG_Suporte_Email As String = "SuporteEmail"
    Public Const CONFIG_Suporte_Endereco As String = "SuporteEndereco"
    Public Const CONFIG_Henry7x_Nivel_Seguranca As String = "Henry7x_Nivel_Seguranca"
    Public Const CONFIG_Henry7x_Tempo_Pesquisa As String = "Henry7x_Tempo_Pesquisa"
    Public Const CONFIG_Henry7x_Qualidade_Minima As String = "Henry7x_Qualidade_Minima"
    Public Const CONFIG_Henry7x_Minimo_Captura As String = "Henry7x_Minimo_Captura"
    Public Const CONFIG_Henry7x_Detectar_Centro_Dedo As String = "Henry7x_Detectar_Centro_Dedo"
    Public Const CONFIG_Henry7x_Usa_Leitora_Mesa_Mifare As String = "Henry7x_Usa_Leitora_Mesa_Mifare"
    Public Const CONFIG_Desativar_Provisorio As String = "Desativar_Provisorio"
    Public Const CONFIG_DVR_CAPTURAR_FOTO As String = "DVR_Capturar_Foto"
    Public Const CONFIG_HumamSMSConta As String = "HumamSMSConta"
    Public Const CONFIG_HumamSMSSenha As String = "HumamSMSSenha"
    Public Const CONFIG_Virdi_Nivel_Seguranca As String = "Virdi_Nivel_Seguranca"
    Public Const CONFIG_Virdi_Minimo_Captura As String = "Virdi_Minimo_Captura"
    Public Const CONFIG_HumamSMSDDDPadrao As String = "HumamSMSDDDPadrao"
    Public Const CONFIG_ImpRegArquivo As String = "ImpRegArquivo"
    Public Const CONFIG_Config_Especial As String = "Config_Especial"
    ''' <summary>
    ''' ServicoRodando and RetornaIPePortaServidorOnline read these two keys. The first must hold
    ''' exactly the text True, and the second holds a host that may be followed by a colon and a
    ''' port.
    ''' </summary>
    Public Const CONFIG_IPServidorOnline As String = "IPServidorOnline"
    Public Const CONFIG_ServidorOnline_Ativo As String = "ServidorOnline_Ativo"
    Public Const CONFIG_ImpRegRenomear As String = "ImpRegRenomear"
    Public Const CONFIG_Pessoa_Master_Invisivel As String = "Pessoa_Master_Invisivel"
    Public Const CONFIG_OcultarMaster As String = "OcultarMaster"
    Public Const CONFIG_Integracao_DVR_Sistema As String = "IntegracaoDRV_Sistema"
    Public Const CONFIG_IPServidor_Manualmente As String = "IPServidor_Manualmente"

    ' Configurações para envio de emails
    Public Const CONFIG_Email_Endereco_Origem As String = "Email_Endereco_Origem"
    Public Const CONFIG_Email_Servidor_SMTP As String = "Email_Servidor_SMTP"
    Public Const CONFIG_Email_Credencial_Usuario As String = "Email_Credencial_Usuario"
    Public Const CONFIG_Email_Credencial_Senha As String = "Email_Credencial_Senha"
    Public Const CONFIG_Email_Usar_SSL As String = "Email_Usar_SSL"
    Public Const CONFIG_Email_Porta_SMTP As String = "Email_Porta_SMTP"

    Public Const CONFIG_Padroes_Pessoas As String = "Padroes_Pessoas"
    Public Const CONFIG_Recepcao_Campos_Obrigatorios As String = "Recepcao_Campos_Obrigatorios"
    Public Const CONFIG_EnviarReceber_SomenteSemDigitais As String = "EnviarReceber_SomenteSemDigitais"
    Public Const CONFIG_EnviarReceber_IgnorarBloqueados As String = "EnviarReceber_IgnorarBloqueados"
    Public Const CONFIG_EnviarReceber_SomenteMasters As String = "EnviarReceber_SomenteMasters"

    Public Const CONFIG_ImpPesArquivo As String = "ImpPesArquivo"
    Public Const CONFIG_SugestaoNIdentificador As String = "SugestaoNIdentificador"
    Public Const CONFIG_Habilitar_Dependentes As String = "HabilitarDependentes"
    Public Const CONFIG_SalvarImagensNoBancoDeDados As String = "SalvarImagensNoBancoDeDados"
    Public Const CONFIG_UsarMascaraNIdentificador As String = "UsarMascaraNIdentificador"
    Public Const CONFIG_ConfigDB As String = "ConfigDB"
    Public Const CONFIG_SisConfig As String = "SisConfig"
    Public Const CONFIG_RegMensalidade As String = "RegMensalidade"
    Public Const CONFIG_Lib_Acesso_Recepcao As String = "LibAcessoRecepcao"
    Public Const CONFIG_Backup_Caminho As String = "BackupCaminho"
    Public Const CONFIG_Backup_Agenda As String = "BackupAgenda"
    Public Const CONFIG_Backup_Pergunta As String = "BackupPergunta"
    Public Const CONFIG_Backup_Data As String = "BackupData"
    Public Const CONFIG_Nome_Filtro5 As String = "Nome_Filtro5"
    Public Const CONFIG_Nome_Filtro5_Plural As String = "Nome_Filtro5_Plural"

    Public Const CONFIG_Nao_exibir_aviso_pacote_com As String = "NaoExibirAvisoPacoteCom"
    Public Const CONFIG_Nome_Pessoas_NIdentificador As String = "CONFIG_Nome_Pessoas_NIdentificador"
    Public Const CONFIG_Nome_Pessoas_NProvisorio As String = "CONFIG_Nome_Pessoas_NProvisorio"
    Public Const CONFIG_Nome_Pessoas_NFolha As String = "CONFIG_Nome_Pessoas_NFolha"
    Public Const CONFIG_Gravar_Aviso_Bloq_Extra As String = "Gravar_Aviso_Bloq_Extra"
    Public Const CONFIG_caminho_geracao_boletos As String = "Caminho_Geracao_Boletos"
    Public Const CONFIG_Nao_Exibir_Aviso_Senha_Login As String = "Nao_Exibir_Aviso_Senha_Login"

    Public Const Config_Habilita_At_Auto As String = "HabilitaAtAuto"
    Public Const Config_Ultima_Versao_Baixada As String = "UltVersaoBaixada"
    Public Const Config_Caminho_Versao_Baixada As String = "UltCaminhoVersaoBaixada"

    Public Const Config_Habilita_Bac_Remoto As String = "HabilitaBacRemoto"
    Public Const Config_Bac_Remoto_Sem_Espaco As String = "BacRemotoSemEspaco"
    Public Const Config_Bac_Remoto_Arquivo_Existe As String = "BacRemotoArquivoExiste"
    Public Const Config_Backup_Erro As String = "BackupErro"
    Public Const CONFIG_Usar_Veiculos As String = "UsarControleVeiculos"
    Public Const CONFIG_ControleDeClaviculario As String = "ControleDeClaviculario"

    Public Const CONFIG_Data_Ult_Geracao_Contas_Receber As String = "Data_Ult_Geracao_Contas_Receber"

    Public Const CONFIG_IHM_Qualidade_Minima As String = "IHM_Qualidade_Minima"
    Public Const CONFIG_IHM_Minimo_Cadastro As String = "IHM_Minimo_Cadastro"
    Public Const CONFIG_IHM_Nivel_Seguranca As String = "IHM_Nivel_Seguranca"
    Public Const CONFIG_IHM_Timeout_Identificacao As String = "IHM_Timeout_Identificacao"
    Public Const CONFIG_IHM_Bio_Ult_Equip_Sel As String = "IHM_Bio_Ult_Equip_Sel"

    Public Const CONFIG_TRIX_Qualidade_Minima As String = "TRIX_Qualidade_Minima"
    Public Const CONFIG_TRIX_Minimo_Captura As String = "TRIX_Minimo_Captura"
    Public Const CONFIG_TRIX_Detectar_Centro_Dedo As String = "TRIX_Detectar_Centro_Dedo"
    Public Const CONFIG_Permitir_Acessos_Via_Visualizador As String = "Permitir_Acessos_Via_Visualizador"

    ''' <summary>
    ''' These flags start False until assigned. TemNivelEstruturaCargoSYTAVIO reads
    ''' ESPECIAL_SYTAVIO.
    ''' </summary>
    Public ESPECIAL_CYLANEX, ESPECIAL_RALVIRO, ESPECIAL_GPR_ATLAS, ESPECIAL_TELDABEX, ESPECIAL_CF_BRASIL_UNESP, ESPECIAL_MILLENIUM_ZERO_HORA As Boolean
    Public ESPECIAL_VELBEZA, ESPECIAL_GPR_ALPHAVILLE, ESPECIAL_VELNENOR_MELVILIA, ESPECIAL_PROC_SP, ESPECIAL_SMARTPOINT_FLASH As Boolean
    Public ESPECIAL_TALNOREN_DALVIVIA, ESPECIAL_CONECTA_LIBERACAO As Boolean
    Public UsaMiniAcesso As Boolean

    Public Const CONFIG_UsarMascaraNFolha As String = "UsarMascaraNFolha"
    Public Const CONFIG_Anviz_Minimo_Captura As String = "Anviz_Minimo_Captura"
    Public Const CONFIG_ManterNumerosPessoasDesligadas As String = "ManterNumerosPessoasDeligadas"
    Public Const CONFIG_DesativarFormatoCnpj As String = "DesativarFormatoCnpj"
    Public Const CONFIG_BloquearAcessosNIdentificadorQuandoTiverNProvisorio As String = "BloquearAcessoNIdentificadorQuandoTiverNProvisorio"

    Public ESPECIAL_SYTAVIO, ESPECIAL_MASTERSP_RAI, ESPECIAL_TECNOPONTO_THA, ESPECIAL_JALVOLIN, ESPECIAL_SMARTPOINT_BRITANITE As Boolean
    Public ESPECIAL_LANLAZO, ESPECIAL_FALEX_VARIOS_NUMEROS, ESPECIAL_CONSISTEM_CONSISTENCIA_SOMENTE_VISITANTES As Boolean
    Public ESPECIAL_CONSISTEM_INNER_PLACA_CONTROLADORA, ESPECIAL_MILLENIUM_DELL, ESPECIAL_CONSISTEM_MOTOROLA, ESPECIAL_MODO_BILHETERIA, ESPECIAL_INTEGRACAO_SAGRES As Boolean
    Public Const CONFIG_DesligarPessoasEmDebitoDias As String = "DesligarPessoasEmDebitoDias"
    Public Const CONFIG_GerarContasReceberMeses As String = "GerarContasReceberMeses"
    Public Const CONFIG_Campo_Identificador_Recibo As String = "CampoIdentificadorRecibo"
    ''' <summary>
    ''' The stored key text for these receipt options begins with Campo rather than Recibos; lookups
    ''' use the text as it stands.
    ''' </summary>
    Public Const CONFIG_Recibos_IncluirObservacao As String = "CampoIncluirObservacao"
    Public Const CONFIG_Recibos_OcultarDadosEmpresa As String = "CampoOcultarDadosEmpresa"
    Public Const CONFIG_Recibos_OcultarNumeros As String = "CampoOcultarNumeros"

    Public Const CONFIG_Ativar_Condominio As String = "Ativar_Condominio"
    Public Const CONFIG_Nome_Apartamento As String = "Nome_Apartamento"
    Public Const CONFIG_Nome_Apartamento_Plural As String = "Nome_Apartamento_Plural"
    Public Const CONFIG_Nome_Bloco As String = "Nome_Bloco"
    Public Const CONFIG_Nome_Bloco_Plural As String = "Nome_Bloco_Plural"
    Public Const CONFIG_Nome_Box As String = "Nome_Box"
    Public Const CONFIG_Nome_Box_Plural As String = "Nome_Box_Plural"
    Public Const CONFIG_Nome_Deposito As String = "Nome_Deposito"
    Public Const CONFIG_Nome_Deposito_Plural As String = "Nome_Deposito_Plural"

    ''' <summary>
    ''' RetornarComandoDeCorteRecibo reads ModeloImpressora as an integer matching
    ''' ModeloImpressoraRecibo. For Outra, it reads ComandoCorteCustomizado as space-separated
    ''' hexadecimal bytes.
    ''' </summary>
    Public Const CONFIG_ModeloImpressora As String = "ModeloImpressora"
    Public Const CONFIG_ComandoCorteCustomizado As String = "ComandoCorteCustomizado"
    Public Const CONFIG_NaoImprimirRecibos As String = "NaoImprimirRecibos"

    Public Const CONFIG_Controle_Rigido_NProvisorio As String = "ControleRigidoNProvisorio"
    Public Const CONFIG_Fixar_Validade_NProvisorio_Dias As String = "FixarValidadeNProvisorioDias"

    Public ESPECIAL_FALEX_FADALEAL As Boolean
    Public ESPECIAL_ANEEL, ESPECIAL_LABORINFO_FIRJAN, ESPECIAL_MULTICARD_VIVALLE, ESPECIAL_TRESP, ESPECIAL_UFES As Boolean
    Public ESPECIAL_SUBSEA7, ESPECIAL_ELECTROLUX, ESPECIAL_TOTALSEG, ESPECIAL_DATAPONTO As Boolean

    ''' <summary>
    ''' Unlike the keys around them, these three are plain fields, not Const, so any code can
    ''' reassign them at run time and change which setting key is read.
    ''' </summary>
    Public CONFIG_Revalidar_Ticket_Vencido As String = "RevalidarTicketVencido"
    Public CONFIG_Multa_Ticket_Vencido As String = "MultaTicketVencido"
    Public CONFIG_Permitir_Alterar_Valor_Multa As String = "PermitirAlterarValorMulta"

    Public Const CONFIG_Imprimir_Vias_Em_MeiaFolha As String = "ImprimirViasEmMeiaFolha"

    ''' <summary>
    ''' Win32 volume query used by Serial_HD. As a plain Declare with no Unicode or Auto modifier,
    ''' its strings are marshalled as ANSI, and the serial number comes back through
    ''' lpVolumeSerialNumber.
    ''' </summary>
    Public Declare Function GetVolumeInformation Lib "kernel32.dll" _
       Alias "GetVolumeInformation" (ByVal lpRootPathName As String, _
       ByVal lpVolumeNameBuffer As System.Text.StringBuilder, _
       ByVal nVolumeNameSize As Integer, _
       ByRef lpVolumeSerialNumber As Integer, _
       ByRef lpMaximumComponentLength As Integer, _
       ByRef lpFileSystemFlags As Integer, _
       ByVal lpFileSystemNameBuffer As System.Text.StringBuilder, _
       ByVal nFileSystemNameSize As Integer) As Boolean


    ''' <summary>
    ''' In .NET custom formats, / stands for the current culture's date separator and : for its time
    ''' separator, so text produced with these patterns follows the current culture.
    ''' </summary>
    Public Const FORMATO_HORA As String = "HH:mm"
    Public Const FORMATO_DATA As String = "dd/MM/yyyy"
    Public Const FORMATO_DATAHORA_COMPLETA As String = "dd/MM/yyyy HH:mm:ss"
    Public Const CONFIG_DADOS_ENVIADOS_PARA_GALNELIA As String = "DadosEnviadosParaGalnelia"
    Public Const CONFIG_USUARIO_PESQUISA_SATISFACAO As String = "UsuarioPesquisaSatisfacao"
    Public Const CONFIG_EMAIL_PESQUISA_SATISFACAO As String = "EmailPesquisaSatisfacao"
    Public Const CONFIG_DATA_PESQUISA_SATISFACAO As String = "DataPesquisaSatisfacao"

    ''' <summary>
    ''' The numeric values are what the ModeloImpressora setting stores, and
    ''' RetornarComandoDeCorteRecibo casts the stored integer straight to this enum, so renumbering
    ''' members changes the meaning of saved settings.
    ''' </summary>
    Public Enum ModeloImpressoraRecibo
        Diebold = 0
        Epson = 1
        Outra = 2
    End Enum

    ''' <summary>
    ''' A single shared encoding for code page 1252, created once when the module's fields are
    ''' initialised.
    ''' </summary>
    Public ENCODING_WINDOWS_1252 As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)


    Public Const CONFIG_USUARIO_OBTEVE_SUPORTE As String = "UsuarioObteveSuporte"
    Public Const CONFIG_DATA_REGISTRO_SISTEMA As String = "DataRegistroSistema"

    ''' <summary>
    ''' Prepares a Stimulsoft report before display by filling the logo variable, setting the author
    ''' and switching viewer actions. A supplied logo is shrunk and assigned only when the report
    ''' defines LogoEmpresa. Without a logo, the code falls back to image files under
    ''' DiretorioPersona for LogoAcessoNet.
    ''' </summary>
    Public Sub ConfiguraRelatorio(ByRef Report As Stimulsoft.Report.StiReport, ByVal LogoEmpresa As Image, ByVal DiretorioPersona As String, _
                                   ByVal ReportAuthor As String, Optional ByVal BloquearImpressao As Boolean = False)
        ' Guarantees a trailing backslash so the file names below can be appended directly.
        If DiretorioPersona.EndsWith("\") = False Then DiretorioPersona &= "\"
        ' Configuracoes comuns a todos os relatorios
        If LogoEmpresa IsNot Nothing Then
            If Report.Dictionary.Variables.Contains("LogoEmpresa") Then
                Dim h, v As Double
                v = LogoEmpresa.Height
                h = LogoEmpresa.Width
                ' Halves both sides together until the width is 250 or less, keeping the aspect
                ' ratio. For example, 1000x333 becomes 500x166.5 and then 250x83.25; the loop
                ' stops because 250 is not above 250, and Size receives 250x83. A logo already 250
                ' wide or narrower keeps its size but is still redrawn.
                Do While h > 250
                    h = h / 2
                    v = v / 2
                Loop
                Dim novoTamanho As New Size(h, v)
                ' LogoEmpresa is ByVal in this method, so the resized bitmap replaces only the
                ' local reference and the caller's image object is left as it was.
                RedimencionarImagem(LogoEmpresa, novoTamanho)

                Report.Dictionary.Variables("LogoEmpresa").ValueObject = LogoEmpresa
            End If
        Else
            ' JCM.LGT takes priority over the icon file. When neither file exists, LogoAcessoNet
            ' keeps whatever value the report template gave it.
            If IO.File.Exists(DiretorioPersona & "JCM.LGT") Then
                ' AbrirImagem returns Nothing on any read or decode error, so the variable can be
                ' set to Nothing here.
                Report.Dictionary.Variables("LogoAcessoNet").ValueObject = AbrirImagem(DiretorioPersona & "JCM.LGT")
            Else
                If IO.File.Exists(DiretorioPersona & "imagens\imgICONE_especial.jpg") Then
                    Report.Dictionary.Variables("LogoAcessoNet").ValueObject = AbrirImagem(DiretorioPersona & "imagens\imgICONE_especial.jpg")
                End If
            End If
        End If
        Report.ReportAuthor = ReportAuthor

        Dim serv As Viewer.StiViewerConfigService

        ' The viewer flags live in the shared Stimulsoft configuration, which is loaded, changed
        ' and saved back. Each call therefore overwrites the flags the previous call left.
        StiConfig.Load()

        serv = TryCast(StiConfig.Services.GetService(GetType(Viewer.StiViewerConfigService)), Viewer.StiViewerConfigService)

        ' Opening other report files is disabled in every case, while printing, saving and
        ' e-mailing all follow BloquearImpressao together.
        serv.OpenEnabled = False
        serv.PrintEnabled = Not BloquearImpressao
        serv.SaveEnabled = Not BloquearImpressao
        serv.SaveDocumentFileEnabled = Not BloquearImpressao
        serv.SendEMailDocumentFileEnabled = Not BloquearImpressao
        serv.SendEMailEnabled = Not BloquearImpressao

        StiConfig.Save()
    End Sub

    ''' <summary>
    ''' Returns the current region's name written in its own language, taken from the region of the
    ''' current culture.
    ''' </summary>
    Public Function RetornaPais() As String
        Return System.Globalization.RegionInfo.CurrentRegion.NativeName ' Globalisation.RegionInfo
    End Function


    ''' <summary>
    ''' Trims the text, then returns it from the first character that is not 0. For example, " 00120
    ''' " gives "120". Nothing, empty text and all-zero text all give an empty string, which
    ''' ValidaPIS uses to reject all-zero numbers.
    ''' </summary>
    Public Function TiraZerosEsquerda(ByVal texto As String) As String
        Dim retorno As String = ""

        If texto IsNot Nothing Then
            texto = texto.Trim
            For i As Integer = 0 To texto.Length - 1
                If texto(i) <> "0" Then
                    retorno = texto.Substring(i)
                    Exit For
                End If
            Next
        End If

        Return retorno
    End Function

    ''' <summary>
    ''' Converts H:mm text to minutes: hours are everything before the first colon, and minutes are
    ''' exactly the two characters after it. For example, "08:30" gives 8*60+30 = 510, and
    ''' "08:30:45" also gives 510 because seconds are ignored. Empty text, or text that does not
    ''' start with a digit, gives 0.
    ''' </summary>
    Public Function Minutos(ByVal Hora As String) As Integer
        Dim pos_ini As Integer
        Dim Min As Integer = 0

        ' IndexOf runs before the empty check, so the argument must not be Nothing. The Substring
        ' calls below also need a colon followed by at least two characters.
        pos_ini = Hora.IndexOf(":"c)

        If Hora <> "" Then
            If IsNumeric(Hora.Substring(0, 1)) Then
                Min = CInt(Hora.Substring(0, pos_ini)) * 60
                Min = Min + CInt(Hora.Substring(pos_ini + 1, 2))
            End If
        End If
        Return Min
    End Function

    ''' <summary>
    ''' Converts H:mm or H:mm:ss text to seconds, accepting any number of digits in each part. For
    ''' example, "01:02:03" gives 3600+120+3 = 3723, and "01:02" takes the no-seconds branch and
    ''' gives 3720. Empty text, or text that does not start with a digit, gives 0.
    ''' </summary>
    Public Function Segundos(ByVal Hora As String) As Integer
        Dim pos_ini, pos_fim As Integer
        Dim Seg As Integer = 0
        Dim Min As String
        Dim Sec As String

        pos_ini = Hora.IndexOf(":"c)
        ' Searching from pos_ini + 1 finds the second colon; a result of -1 means there is no
        ' seconds part.
        pos_fim = Hora.IndexOf(":"c, pos_ini + 1)

        If Hora <> "" Then
            If IsNumeric(Hora.Substring(0, 1)) Then
                Seg = CInt(Hora.Substring(0, pos_ini)) * 3600
                If pos_fim = -1 Then
                    Min = Hora.Substring(pos_ini + 1)
                    Sec = "0"
                Else
                    Min = Hora.Substring(pos_ini + 1, pos_fim - (pos_ini + 1))
                    Sec = Hora.Substring(pos_fim + 1)
                End If

                Seg = Seg + CInt(Min) * 60
                Seg = Seg + CInt(Sec)
            End If
        End If
        Return Seg
    End Function

    ''' <summary>
    ''' Formats a minute count as HH:mm without wrapping at 24 hours. For example, 510 gives "08:30"
    ''' and 1500 gives "25:00".
    ''' </summary>
    Public Function HoraMinutos(ByVal Minutos As Integer) As String
        Dim Horas As Integer
        Dim HoraFinal As New System.Text.StringBuilder

        Horas = Int(Minutos \ 60)
        HoraFinal.Append(Horas.ToString("00"))

        HoraFinal.Append(":")
        Horas = Minutos - Horas * 60
        HoraFinal.Append(Horas.ToString("00"))

        Return HoraFinal.ToString()
    End Function

    ''' <summary>
    ''' Splits a second count into hours, minutes and seconds by integer division and subtraction,
    ''' without wrapping hours at 24. For example, 3723\3600 = 1 hour leaves 123 seconds, and 123\60
    ''' = 2 minutes leaves 3 seconds, so the result is "01:02:03".
    ''' </summary>
    Public Function HoraSegundos(ByVal Segundos As Integer) As String
        Dim Horas, Minutos As Integer
        Dim HoraFinal As New System.Text.StringBuilder

        Horas = Int(Segundos \ 3600)
        Segundos = Segundos - (Horas * 3600)

        Minutos = Int(Segundos \ 60)
        Segundos = Segundos - (Minutos * 60)

        HoraFinal.Append(Horas.ToString("00"))
        HoraFinal.Append(":")
        HoraFinal.Append(Minutos.ToString("00"))
        HoraFinal.Append(":")
        HoraFinal.Append(Segundos.ToString("00"))

        Return HoraFinal.ToString()
    End Function

    ''' <summary>
    ''' Same steps as the Integer overload for 64-bit counts; the compiler picks this overload when
    ''' the argument is a Long.
    ''' </summary>
    Public Function HoraSegundos(ByVal Segundos As Int64) As String
        Dim Horas, Minutos As Int64
        Dim HoraFinal As New System.Text.StringBuilder

        Horas = Int(Segundos \ 3600)
        Segundos = Segundos - (Horas * 3600)

        Minutos = Int(Segundos \ 60)
        Segundos = Segundos - (Minutos * 60)

        HoraFinal.Append(Horas.ToString("00"))
        HoraFinal.Append(":")
        HoraFinal.Append(Minutos.ToString("00"))
        HoraFinal.Append(":")
        HoraFinal.Append(Segundos.ToString("00"))

        Return HoraFinal.ToString()
    End Function

    ''' <summary>
    ''' Returns the seconds from xHORA_INI to xHORA_FIM, treating an end earlier than the start as
    ''' falling on the next day. For example, 22:00 to 02:00 gives 7200 + 86400 - 79200 = 14400,
    ''' which is 4 hours. Equal times give 0, never 24 hours.
    ''' </summary>
    Public Function Dif_Horas(ByVal xHORA_INI As String, ByVal xHORA_FIM As String) As Integer
        If Segundos(xHORA_FIM) < Segundos(xHORA_INI) Then
            Return Segundos(xHORA_FIM) + (24 * 3600) - Segundos(xHORA_INI)
        Else
            Return Segundos(xHORA_FIM) - Segundos(xHORA_INI)
        End If
    End Function

    ''' <summary>
    ''' Maps a day code or a date to a three-letter day key, with fer for holidays. Codes 1 to 7
    ''' stand for Sunday to Saturday, 8 also gives dom and 9 gives fer. Any other number, or a value
    ''' that is neither a number nor a date, gives an empty string.
    ''' </summary>
    Public Function Horario_semana(ByVal Data As Object, ByRef SessaoAtual As Sessao) As String
        Dim Semana As Integer
        Dim app As String = ""
        Dim feriados As New Feriados(SessaoAtual)

        ' IsNumeric is checked first, so a string such as "3" is treated as a day code, not parsed
        ' as a date.
        If IsNumeric(Data) Then
            Semana = CInt(Data)
        Else
            If IsDate(Data) Then
                ' A holiday overrides the weekday, so a date that EFeriado accepts returns fer
                ' even on a Sunday. Weekday with vbSunday counts Sunday as 1, matching the codes
                ' below.
                If feriados.EFeriado(CDate(Data), 0) Then
                    Semana = 9
                Else
                    Semana = Weekday(CDate(Data), vbSunday)
                End If
            Else
                Return app
            End If
        End If

        Select Case Semana
            Case 1
                app = "dom"
            Case 2
                app = "seg"
            Case 3
                app = "ter"
            Case 4
                app = "qua"
            Case 5
                app = "qui"
            Case 6
                app = "sex"
            Case 7
                app = "sab"
            Case 8
                app = "dom"
            Case 9
                app = "fer"
        End Select

        Return app
    End Function


    ''' <summary>
    ''' Replaces accented letters and a few symbols using the parallel tables velho and novo, so
    ''' that velho(i) becomes novo(i). For example, "Ação nº 5" gives "Acao no 5". Characters
    ''' missing from the table, such as è, are left alone, and the acute accent mark becomes a
    ''' space.
    ''' </summary>
    Public Function Tira_Acentos(ByVal Palavra As String) As String
        ' Both arrays have 40 slots but only slots 0 to 36 are filled. Slots 37 to 39 hold the
        ' default character in both arrays, so replacing one with the other changes nothing.
        Dim velho(39), novo(39) As Char
        Dim Tam, i As Integer

        velho(0) = "à"
        velho(1) = "À"
        velho(2) = "º"
        velho(3) = "Ã"
        velho(4) = "Â"
        velho(5) = "Á"
        velho(6) = "Ä"
        velho(7) = "Ç"
        velho(8) = "É"
        velho(9) = "Í"
        velho(10) = "Ñ"
        velho(11) = "Ì"
        velho(12) = "Ó"
        velho(13) = "Ô"
        velho(14) = "Õ"
        velho(15) = "Ö"
        velho(16) = "Ú"
        velho(17) = "Ü"
        velho(18) = "á"
        velho(19) = "â"
        velho(20) = "ñ"
        velho(21) = "ä"
        velho(22) = "ç"
        velho(23) = "é"
        velho(24) = "ê"
        velho(25) = "ë"
        velho(26) = "í"
        velho(27) = "ó"
        velho(28) = "ô"
        velho(29) = "õ"
        velho(30) = "ö"
        velho(31) = "ú"
        velho(32) = "ã"
        velho(33) = "ª"
        velho(34) = "´"
        velho(35) = "°"
        velho(36) = "º"

        novo(0) = "a"
        novo(1) = "A"
        novo(2) = "o"
        novo(3) = "A"
        novo(4) = "A"
        novo(5) = "A"
        novo(6) = "A"
        novo(7) = "C"
        novo(8) = "E"
        novo(9) = "I"
        novo(10) = "N"
        novo(11) = "I"
        novo(12) = "O"
        novo(13) = "O"
        novo(14) = "O"
        novo(15) = "O"
        novo(16) = "U"
        novo(17) = "U"
        novo(18) = "a"
        novo(19) = "a"
        novo(20) = "n"
        novo(21) = "a"
        novo(22) = "c"
        novo(23) = "e"
        novo(24) = "e"
        novo(25) = "e"
        novo(26) = "i"
        novo(27) = "o"
        novo(28) = "o"
        novo(29) = "o"
        novo(30) = "o"
        novo(31) = "u"
        novo(32) = "a"
        novo(33) = "a"
        novo(34) = " "
        novo(35) = "o"
        novo(36) = "o"

        Tam = velho.Length - 1

        For i = 0 To Tam
            ' The IndexOf test only skips the Replace call when the character is absent; the
            ' result is the same either way.
            If Palavra.IndexOf(velho(i)) <> -1 Then
                Palavra = Palavra.Replace(velho(i), novo(i))
            End If
        Next

        Return Palavra
    End Function


    ''' <summary>
    ''' Loads an image without keeping its file open. The bytes are read into a buffer, the file is
    ''' closed, and the bitmap is built from a MemoryStream over that buffer. A missing file, or any
    ''' read or decode error, returns Nothing.
    ''' </summary>
    Public Function AbrirImagem(ByVal Caminho As String) As Bitmap

        If Not IO.File.Exists(Caminho) Then Return Nothing

        Try
            Dim fs As New IO.FileStream(Caminho, IO.FileMode.Open, IO.FileAccess.Read)
            Dim buffer(fs.Length - 1) As Byte

            fs.Read(buffer, 0, fs.Length)
            fs.Close()

            ' The MemoryStream is not closed because a GDI+ Bitmap built from a stream needs that
            ' stream for as long as the bitmap is used.
            Dim s As New IO.MemoryStream(buffer)
            Dim b As New Bitmap(s)

            Return b
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Normalises number text to the current culture. Each . or , becomes the culture's decimal
    ''' separator, digits and - are kept, and everything else is dropped. The result is then parsed
    ''' and formatted with two decimals. Under pt-BR, "R$ 12.50" becomes "12,50", parses as 12.5 and
    ''' returns "12,50"; under en-US the same input returns "12.50". Text that still fails to parse,
    ''' such as one with both separators, gives zero.
    ''' </summary>
    Public Function AcertaSeparador(ByVal valor As Object) As String
        Dim i As Integer
        Dim Sep_CPU As Char
        Dim valor_aux As String
        Dim result As New System.Text.StringBuilder
        Dim ValorNumerico As Double

        ' Detects the decimal separator: CDbl parses with the current culture, so "8.7" reads as
        ' 8.7 where . is the decimal mark, but as 87 where . groups thousands, which lands above
        ' 10.
        ValorNumerico = CDbl("8.7") ' se não duvidar que é separador de milhar pode ser qualquer coisa entre zero e 9
        If ValorNumerico > 10 Then
            Sep_CPU = ","
        Else
            Sep_CPU = "."
        End If

        ' valor must not be Nothing, since ToString is called on it directly.
        valor_aux = valor.ToString

        For i = 0 To valor_aux.Length - 1
            If valor_aux(i) = "." Or valor_aux(i) = "," Then
                result.Append(Sep_CPU)
            Else
                If Char.IsNumber(valor_aux(i)) Then
                    result.Append(valor_aux(i))
                Else
                    If valor_aux(i) = "-" Then
                        result.Append(valor_aux(i)) ' numeros negativos
                    End If
                End If
            End If
        Next

        If Double.TryParse(result.ToString, ValorNumerico) = False Then ValorNumerico = 0
        Return ValorNumerico.ToString("0.00")
    End Function


    ''' <summary>
    ''' Returns the serial number of the volume holding Caminho as ten-digit text. Only the first
    ''' three characters are passed as the root, so Caminho must begin with a drive root such as
    ''' C:\. When the call fails, temp1 stays 0 and the result is "0000000000". A serial with its
    ''' top bit set arrives as a negative Integer and is formatted with a leading minus.
    ''' </summary>
    Public Function Serial_HD(ByVal Caminho As String) As String
        Dim temp1, temp2, temp3 As Integer
        Dim resultado As Boolean
        Dim VolumeSerial As New System.Text.StringBuilder(256)
        Dim NomeSistArq As New System.Text.StringBuilder(256)

        temp2 = 0
        temp3 = 0
        ' The StringBuilder named VolumeSerial receives the volume label, not the serial, and
        ' NomeSistArq receives the file system name; neither is read afterwards.
        resultado = GetVolumeInformation(Caminho.Substring(0, 3), _
             VolumeSerial, 256, temp1, temp2, temp3, NomeSistArq, 256)
        Return temp1.ToString("0000000000")
    End Function


    ''' <summary>
    ''' Keeps only the characters for which Char.IsNumber is true. For example, "123.456.789-09"
    ''' gives "12345678909". Nothing gives an empty string, while text with no digits at all gives
    ''' "0".
    ''' </summary>
    Public Function Somente_Numeros(ByVal campo As Object) As String
        Dim Vet_Char() As Char
        Dim i As Integer
        Dim result As System.Text.StringBuilder
        Dim valor As String

        If campo Is Nothing Then Return String.Empty

        result = New System.Text.StringBuilder

        valor = campo.ToString
        For i = 0 To valor.Length - 1
            If Char.IsNumber(valor(i)) Then
                result.Append(valor(i))
            End If
        Next

        If result.Length = 0 Then result.Append("0")

        Return result.ToString
    End Function

    ''' <summary>
    ''' Writes a positive number in base 34, using digits 0 to 9 followed by letters from A, with Y
    ''' standing in for L and Z for O so those two letters never appear. For example, 45 = 1*34 + 11
    ''' gives "1B", and 21 would be L so it becomes "Y". Zero gives an empty string because the loop
    ''' never runs.
    ''' </summary>
    Public Function ConverteBaseGalnelia(ByVal valor As Integer) As String
        Dim result As New System.Text.StringBuilder
        Dim Div, Resto As Integer

        Do Until valor = 0
            Div = valor \ 34
            Resto = valor - (Div * 34)

            ' Adding 55 maps remainders 10 to 33 onto A (65) through X (88). Each digit is
            ' inserted at the front, so the most significant digit ends up first.
            If Resto >= 0 And Resto <= 9 Then
                result.Insert(0, Resto)
            Else
                Resto += 55
                If Resto = Asc("L") Then
                    result.Insert(0, "Y")
                Else
                    If Resto = Asc("O") Then
                        result.Insert(0, "Z")
                    Else
                        result.Insert(0, Chr(Resto))
                    End If
                End If
            End If

            valor = Div
        Loop
        Return result.ToString
    End Function

    ''' <summary>
    ''' Returns the first address of this host whose text looks like dotted IPv4, in the order DNS
    ''' lists them; IPv6 addresses fail the pattern and are skipped. No match, or any exception,
    ''' gives an empty string.
    ''' </summary>
    Public Function RetornaIPLocal() As String
        Dim Hostname As String
        Dim IPAdresses() As System.Net.IPAddress
        Dim ret As String = ""
        Dim i As Integer
        Dim RetornoFuncao As String

        Try
            Hostname = System.Net.Dns.GetHostName()
            IPAdresses = System.Net.Dns.GetHostAddresses(Hostname)

            For i = 0 To IPAdresses.Length - 1
                If System.Text.RegularExpressions.Regex.Match(IPAdresses(i).ToString(), "\b\d{1,3}\.\d{1,3}\.\d{1,3}\.\d{1,3}\b").Length <> 0 Then
                    ret = IPAdresses(i).ToString()
                    Exit For
                End If
            Next
            RetornoFuncao = ret

        Catch ex As Exception
            RetornoFuncao = ""
        End Try

        Return RetornoFuncao
    End Function

    ''' <summary>
    ''' Saves, replaces or deletes a picture in arquivo_fotos, keyed by the file name with its
    ''' folder removed. An Imagem of Nothing deletes the row. Otherwise the row is updated if the
    ''' key exists and inserted if not, with the image encoded in Formato, which defaults to JPEG.
    ''' Any exception is caught and reported as False.
    ''' </summary>
    Public Function IncluirImagemBD(ByVal minhaSESSAO As Sessao, ByVal NomeArquivo As String, ByVal Imagem As Image, Optional ByVal Formato As Imaging.ImageFormat = Nothing) As Boolean
        Dim database As IDBConnection
        Dim inicio As Integer
        Dim arquivoMemoria As IO.MemoryStream

        If Formato Is Nothing Then Formato = Imaging.ImageFormat.Jpeg

        ' Only the part after the last backslash is used as the key, so pictures with the same
        ' name in different folders share one row. RetornaImagemBD derives its key the same way.
        inicio = NomeArquivo.LastIndexOf("\"c)
        If inicio <> -1 Then NomeArquivo = NomeArquivo.Substring(inicio + 1)

        Try
            database = Cria_Database(minhaSESSAO)

            If IsNothing(Imagem) Then
                'deletar
                database.Inicia_Delete("arquivo_fotos")
                database.Insere_Where("chave", NomeArquivo, TiposCampos.StringTexto, "=")
                database.Atualiza()
            Else
                'atualizar/inserir
                If database.TemRegistros("SELECT chave FROM arquivo_fotos WHERE chave = '" & NomeArquivo.Replace("'", "''") & "'", 0) Then
                    database.Inicia_Update("arquivo_fotos")
                    database.Insere_Where("chave", NomeArquivo, TiposCampos.StringTexto, "=")
                Else
                    database.Inicia_Insert("arquivo_fotos")
                    database.Insere_Campo("chave", NomeArquivo, TiposCampos.StringTexto)
                End If

                arquivoMemoria = New IO.MemoryStream
                Imagem.Save(arquivoMemoria, Formato)

                ' In both branches the key is given before the data field, and Atualiza then runs
                ' whichever statement was started.
                database.Insere_Campo("dados", arquivoMemoria.ToArray(), TiposCampos.Binario)

                database.Atualiza()

                arquivoMemoria.Close()
                arquivoMemoria.Dispose()
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces Imagem with a new bitmap of exactly the given size, drawn from a copy of the
    ''' original. The original image is not disposed here; it stays with the caller.
    ''' </summary>
    Public Sub RedimencionarImagem(ByRef Imagem As Image, ByVal tamanho As Size)
        Dim imagemCopia As New Bitmap(Imagem)
        Dim imagemFinal As New Bitmap(tamanho.Width, tamanho.Height)
        Dim grafico As Graphics = System.Drawing.Graphics.FromImage(imagemFinal)
        ' The drawing rectangle is one pixel wider and taller than the target, so the scaled
        ' picture reaches past the right and bottom edges.
        grafico.DrawImage(imagemCopia, 0, 0, imagemFinal.Width + 1, imagemFinal.Height + 1)
        grafico.Dispose()
        imagemCopia.Dispose()
        Imagem = imagemFinal
    End Sub

    ''' <summary>
    ''' Loads a picture stored by IncluirImagemBD, deriving the same folder-free key. Returns
    ''' Nothing when no row exists or its dados column is null. Database errors are re-thrown to the
    ''' caller, unlike in IncluirImagemBD.
    ''' </summary>
    Public Function RetornaImagemBD(ByVal minhaSESSAO As Sessao, ByVal NomeArquivo As String) As Bitmap
        Dim database As IDBConnection
        Dim aux As DataTable
        Dim dados() As Byte
        Dim inicio As Integer
        Dim memoria As IO.MemoryStream
        Dim img As Bitmap = Nothing

        Try

            inicio = NomeArquivo.LastIndexOf("\"c)
            If inicio <> -1 Then NomeArquivo = NomeArquivo.Substring(inicio + 1)

            database = Cria_Database(minhaSESSAO)
            aux = database.RetornaTabela("SELECT dados FROM arquivo_fotos WHERE chave = '" & NomeArquivo.Replace("'", "''") & "'", 0)
            ' Rows.Count is used as a Boolean here, so any non-zero count counts as True.
            If aux.Rows.Count Then
                With aux
                    If Not IsDBNull(.Rows(0).Item("dados")) Then
                        dados = .Rows(0).Item("dados")
                        ' The MemoryStream stays open because the returned Bitmap reads from it
                        ' for as long as the bitmap is used.
                        memoria = New IO.MemoryStream(dados)
                        img = New Bitmap(memoria)
                    End If
                End With
                aux.Dispose()
            End If

            Return img
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Masks a column in place: every non-null value becomes asterisks of the same length, so
    ''' "1234" becomes "****". ReadOnly is cleared first so the assignment is allowed. The column
    ''' must exist and must accept string values.
    ''' </summary>
    Public Sub OcultaColuna(ByRef xDT As DataTable, ByRef NomeColuna As String)
        Dim linha As DataRow

        xDT.Columns(NomeColuna).ReadOnly = False

        For Each linha In xDT.Rows
            If linha.Item(NomeColuna) IsNot DBNull.Value Then linha.Item(NomeColuna) = StrDup(linha.Item(NomeColuna).ToString.Length, "*")
        Next
    End Sub

    ''' <summary>
    ''' Pads text with equal runs of spaces on both sides and then cuts it to 16 characters. Each
    ''' side gets Ceiling(gap / 2) spaces, so odd gaps round up: "ABC" at size 10 gets 4 spaces on
    ''' each side, 11 characters in all. Anything longer than 16 is truncated, whatever Tamanho is.
    ''' </summary>
    Public Function CentralizaTexto(ByVal Texto As String, ByVal Tamanho As Integer) As String
        Dim bl As Integer

        Texto = Texto.Trim
        bl = Tamanho - Texto.Length
        If bl > 0 Then
            bl = Math.Ceiling(bl / 2)
            Texto = StrDup(bl, " "c) & Texto & StrDup(bl, " "c)
        End If

        If Texto.Length > 16 Then Texto = Texto.Substring(0, 16)

        Return Texto
    End Function


    ''' <summary>
    ''' Opens the connection when it is created; the two-argument overload lets the caller decide.
    ''' </summary>
    Public Function Cria_Database(ByRef xSESSAO As Sessao) As IDBConnection
        Return Cria_Database(xSESSAO, True)
    End Function

    ''' <summary>
    ''' Chooses the connection class from the session's database type. Only the SQL Server CE class
    ''' receives AbrirConexaoAoCriar; the others are built the same way whatever it holds. An
    ''' unrecognised type returns Nothing.
    ''' </summary>
    Public Function Cria_Database(ByRef xSESSAO As Sessao, ByVal AbrirConexaoAoCriar As Boolean) As IDBConnection
        Dim reto As IDBConnection

        Select Case xSESSAO.TipoBancoDeDados
            Case TiposBancoDeDados.ADONet
                reto = New clsACCESS(xSESSAO.ConexaoBancoDeDados)
            Case TiposBancoDeDados.SQLServer
                reto = New clsSQLSERVER(xSESSAO.ConexaoBancoDeDados)
            Case TiposBancoDeDados.NativeOracle10
                reto = New clsORACLE(xSESSAO.ConexaoBancoDeDados)
            Case TiposBancoDeDados.OracleMS
                reto = New clsMS_ORACLE(xSESSAO.ConexaoBancoDeDados)
            Case TiposBancoDeDados.FirebirdServer
                reto = New clsFIREBIRD(xSESSAO.ConexaoBancoDeDados)
            Case TiposBancoDeDados.SQLServerCE
                reto = New clsSQLCE(xSESSAO.ConexaoBancoDeDados, AbrirConexaoAoCriar)
            Case Else
                reto = Nothing
        End Select

        ' Sessions whose NomeSistema is exactly Comunicação online, accent included, get
        ' TimeOutResposta set to 9 on every connection created here.
        If xSESSAO.NomeSistema = "Comunicação online" And reto IsNot Nothing Then
            reto.TimeOutResposta = 9
        End If

        Return reto

    End Function


    ''' <summary>
    ''' Inserts a row into logs with the user, the action code and a note. It skips the write when
    ''' the session's user ID is 0. Database errors are not caught and reach the caller.
    ''' </summary>
    Public Sub GeraLog(ByRef SessaoAtual As Sessao, ByVal AcaoID As Integer, Optional ByVal Obs As String = "")
        Dim db As IDBConnection

        If SessaoAtual.DadosUsuario.ID = 0 Then Exit Sub

        db = Cria_Database(SessaoAtual)

        db.Inicia_Insert("logs")
        db.Insere_Campo("usuario_id", SessaoAtual.DadosUsuario.ID, TiposCampos.Int)
        db.Insere_Campo("acao_id", AcaoID, TiposCampos.Int)
        db.Insere_Campo("obs", Obs, TiposCampos.StringTexto)
        db.Atualiza()

    End Sub

    ''' <summary>
    ''' CaminhoApp is joined directly to fotos, so it must end with a path separator for the folder
    ''' to be created inside it.
    ''' </summary>
    Public Sub CriaDiretorioFotos(ByRef DLLSessao As Sessao)

        If Not Directory.Exists(DLLSessao.CaminhoApp & "fotos") Then
            Directory.CreateDirectory(DLLSessao.CaminhoApp & "fotos")
        End If

    End Sub

    ''' <summary>
    ''' Appends one block per exception to Log-Erros.txt in the application folder. Each block holds
    ''' a dashed separator, the time, the message, the inner exception or a blank line, the source
    ''' and the stack trace.
    ''' </summary>
    Public Sub GravaErro(ByRef DLLSessao As Sessao, ByVal e As Exception)
        Dim ArquivoLog As StreamWriter
        Dim TextoArquivo As New System.Text.StringBuilder

        TextoArquivo.AppendLine(StrDup(30, "-"c))
        TextoArquivo.AppendLine(Date.Now.ToString)
        TextoArquivo.AppendLine(e.Message)
        If IsNothing(e.InnerException) Then
            TextoArquivo.AppendLine("")
        Else
            TextoArquivo.AppendLine(e.InnerException.ToString)
        End If

        TextoArquivo.AppendLine(e.Source)
        TextoArquivo.AppendLine(e.StackTrace)

        ' Up to ten attempts 500 ms apart, about five seconds in all, cover the file being held by
        ' another writer. If every attempt fails, the entry is dropped without an error.
        For i As Integer = 1 To 10
            Try
                ArquivoLog = New StreamWriter(DLLSessao.CaminhoApp & "\Log-Erros.txt", True)
                ArquivoLog.WriteLine(TextoArquivo)
                ArquivoLog.Close()
                ArquivoLog.Dispose()
                Exit For
            Catch ex As Exception
                Threading.Thread.Sleep(500)
            End Try
        Next

    End Sub
    ''' <summary>
    ''' Appends a timestamp line, then two spaces and the text, to Log-diversos.txt in the session's
    ''' application folder, retrying as GravaErro does.
    ''' </summary>
    Public Sub Gravalog(ByRef DLLSessao As Sessao, ByVal e As String)
        Dim ArquivoLog As StreamWriter
        Dim TextoArquivo As New System.Text.StringBuilder

        TextoArquivo.AppendLine(Date.Now.ToString)
        TextoArquivo.Append("  ")
        TextoArquivo.Append(e)

        For i As Integer = 1 To 10
            Try
                ArquivoLog = New StreamWriter(DLLSessao.CaminhoApp & "\Log-diversos.txt", True)
                ArquivoLog.WriteLine(TextoArquivo)
                ArquivoLog.Close()
                ArquivoLog.Dispose()
                Exit For
            Catch ex As Exception
                Threading.Thread.Sleep(500)
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Same as the overload above but writes next to the executable, for callers that have no
    ''' Sessao.
    ''' </summary>
    Public Sub Gravalog(ByVal e As String)
        Dim ArquivoLog As StreamWriter
        Dim TextoArquivo As New System.Text.StringBuilder

        TextoArquivo.AppendLine(Date.Now.ToString)
        TextoArquivo.Append("  ")
        TextoArquivo.Append(e)

        For i As Integer = 1 To 10
            Try
                ArquivoLog = New StreamWriter(My.Application.Info.DirectoryPath & "\Log-diversos.txt", True)
                ArquivoLog.WriteLine(TextoArquivo)
                ArquivoLog.Close()
                ArquivoLog.Dispose()
                Exit For
            Catch ex As Exception
                Threading.Thread.Sleep(500)
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Returns the first level from RetornaListaNiveisPessoaEquipamento, or 0 when the person has
    ''' none for the equipment. The level stored on the person record is listed first, so it wins
    ''' whenever it qualifies.
    ''' </summary>
    Public Function RetornaNivelIDPorPessoaEquipamento(ByVal PessoaID As Integer, ByVal EquipamentoID As Integer, ByVal DLLSessao As Sessao) As Integer
        Dim rs As DataTable
        Dim Consulta As New Consultas(DLLSessao)
        Dim idsNiveisAcesso As New List(Of Integer)
        Dim nivelIDRetorno As Integer = 0

        idsNiveisAcesso = RetornaListaNiveisPessoaEquipamento(PessoaID, EquipamentoID, DLLSessao)
        If idsNiveisAcesso.Count > 0 Then
            nivelIDRetorno = idsNiveisAcesso.Item(0)
        End If
        Return nivelIDRetorno
    End Function

    ''' <summary>
    ''' Collects a person's access levels that contain items for the given equipment. The level in
    ''' pessoas.nivel_id is checked first; then, outside EstacionamentoNet, each level linked in
    ''' pessoas_niveis is checked. A level is kept only when niveis_itens has a row for that level
    ''' and equipment. No duplicate check is made, so a level reached both ways appears twice.
    ''' </summary>
    Public Function RetornaListaNiveisPessoaEquipamento(ByVal PessoaID As Integer, ByVal EquipamentoID As Integer, ByVal DLLSessao As Sessao) As List(Of Integer)
        Dim Consulta As New Consultas(DLLSessao)
        Dim idsNiveisAcesso As New List(Of Integer)
        Dim rs As DataTable
        Dim rs_cargo_n_provisorio As DataTable

        ' VERIFICAR NIVEIS DOS CARGOS DO NOVO SISTEMA DE PROVISORIO
        rs_cargo_n_provisorio = Consulta.RetornaTabela("select nivel_id from pessoas where id = " & PessoaID.ToString, 0, False)

        ' A missing person or a null nivel_id skips this step without raising an error.
        Using rs_cargo_n_provisorio
            If rs_cargo_n_provisorio.Rows.Count > 0 AndAlso rs_cargo_n_provisorio.Rows(0).Item("nivel_id") IsNot DBNull.Value Then
                'Condições :
                '1)Tem o nível definido
                '2)O nível possui itens do equipamento selecionado
                If Consulta.TemRegistros("select id from niveis_itens where nivel_id = " & rs_cargo_n_provisorio.Rows(0).Item("nivel_id").ToString _
                & " and equipamento_id = " & EquipamentoID.ToString, 0) Then
                    idsNiveisAcesso.Add(rs_cargo_n_provisorio.Rows(0).Item("nivel_id"))
                End If
            End If
        End Using
        'FIM VERIFICAR NIVEL DO CARGO NOVO SISTEMA DE PROVISÓRIO

        If DLLSessao.TipoSistema <> TiposSistema.EstacionamentoNet Then

            ' Each level linked here costs one more niveis_itens query inside the loop below.
            rs = Consulta.RetornaTabela("select nivel_id from pessoas_niveis where pessoa_id = " & PessoaID.ToString, 0, False)

            Using rs
                For Each row As DataRow In rs.Rows
                    'Condições :
                    '1)O nível possui itens do equipamento selecionado
                    If Consulta.TemRegistros("select id from niveis_itens where nivel_id = " & row("nivel_id").ToString _
                    & " and equipamento_id = " & EquipamentoID.ToString, 0) Then
                        idsNiveisAcesso.Add(row.Item("nivel_id"))
                    End If
                Next
            End Using
        End If

        Return idsNiveisAcesso
    End Function

    ''' <summary>
    ''' Gathers levels reached through the person's structure and through the person's cargo text
    ''' matching niveis_cargos.cargo_descricao. Each query is joined to niveis_itens, so only levels
    ''' with items for the equipment come back. Structure levels come first, and Contains keeps each
    ''' level once: if the structure gives 4 and 7 and the cargo gives 7 and 9, the result is 4, 7,
    ''' 9.
    ''' </summary>
    Public Function RetornaListaNiveisPessoaEquipamentoSytavio(ByVal PessoaID As Integer, ByVal EquipamentoID As Integer, ByVal DLLSessao As Sessao) As List(Of Integer)
        Dim Consulta As New Consultas(DLLSessao)
        Dim rsNiveisEstrutura As DataTable
        Dim rsNiveisCargo As DataTable
        Dim idsNiveisAcesso As New List(Of Integer)
        Dim SQL As New System.Text.StringBuilder

        SQL.Append("SELECT ne.nivel_id ")
        SQL.Append("FROM niveis_estruturas ne ")
        SQL.Append("INNER JOIN pessoas p ON p.estrutura_id = ne.estrutura_id ")
        SQL.Append("INNER JOIN niveis_itens ni ON ni.nivel_id = ne.nivel_id ")
        SQL.Append("AND ni.equipamento_id = ")
        SQL.Append(EquipamentoID)
        SQL.Append(" WHERE p.id = ")
        SQL.Append(PessoaID)

        rsNiveisEstrutura = Consulta.RetornaTabela(SQL.ToString, 0, False)

        For Each Linha As DataRow In rsNiveisEstrutura.Rows
            If Not idsNiveisAcesso.Contains(CInt(Linha.Item("nivel_id"))) Then
                idsNiveisAcesso.Add(CInt(Linha.Item("nivel_id")))
            End If
        Next

        ' Setting Length to 0 empties the builder so it can be reused for the second query.
        SQL.Length = 0
        SQL.Append("SELECT nc.nivel_id ")
        SQL.Append("FROM niveis_cargos nc ")
        SQL.Append("INNER JOIN pessoas p ON p.cargo = nc.cargo_descricao ")
        SQL.Append("INNER JOIN niveis_itens ni ON ni.nivel_id = nc.nivel_id ")
        SQL.Append("AND ni.equipamento_id = ")
        SQL.Append(EquipamentoID)
        SQL.Append(" WHERE p.id = ")
        SQL.Append(PessoaID)

        rsNiveisCargo = Consulta.RetornaTabela(SQL.ToString, 0, False)

        For Each Linha As DataRow In rsNiveisCargo.Rows
            If Not idsNiveisAcesso.Contains(CInt(Linha.Item("nivel_id"))) Then
                idsNiveisAcesso.Add(CInt(Linha.Item("nivel_id")))
            End If
        Next

        Return idsNiveisAcesso
    End Function

    ''' <summary>
    ''' Always False unless ESPECIAL_SYTAVIO is set. An EstruturaID of 0 or less and an empty Cargo
    ''' are not queried.
    ''' </summary>
    Public Function TemNivelEstruturaCargoSYTAVIO(ByVal DLLSessao As Sessao, ByVal EstruturaID As Integer, ByVal Cargo As String) As Boolean
        If Not ESPECIAL_SYTAVIO Then Return False
        Dim Consulta As New Consultas(DLLSessao)
        If EstruturaID > 0 Then
            If Consulta.TemRegistros("select nivel_id from niveis_estruturas where estrutura_id = " & EstruturaID, 0) Then Return True
        End If
        If Not String.IsNullOrEmpty(Cargo) Then
            If Consulta.TemRegistros("select nivel_id from niveis_cargos where cargo_descricao = '" & Cargo.Replace("'", "''") & "'", 0) Then Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Applies only to SQL Server CE sessions. It counts people whose estado is not 3, stores the
    ''' count in QuantidadeAtual and reports whether it is above 600, so 600 passes and 601 exceeds.
    ''' For other database types it returns False and leaves QuantidadeAtual unchanged.
    ''' </summary>
    Public Function UltrapassaLimitePessoasSQLCE(ByVal DllSessao As Sessao, ByRef QuantidadeAtual As Integer) As Boolean
        If DllSessao.TipoBancoDeDados <> TiposBancoDeDados.SQLServerCE Then Return False
        Dim Consulta As New Consultas(DllSessao)
        Dim rs As DataTable = Consulta.RetornaTabela("select COUNT(id) from pessoas where estado <> 3", 0, False)
        If rs.Rows.Count > 0 Then
            QuantidadeAtual = rs.Rows(0).Item(0)
            Return CInt(rs.Rows(0).Item(0)) > 600
        Else
            QuantidadeAtual = 0
            Return False
        End If
    End Function

    ''' <summary>
    ''' Reads the default Firebird instance folder from the registry and returns its bin subfolder
    ''' with a trailing backslash. GetValue gives Nothing when the key is absent and the empty
    ''' default when the value is absent; both cases give an empty string.
    ''' </summary>
    Public Function RetornaCaminhoFB() As String
        Dim aux As New System.Text.StringBuilder
        Dim Reg As Object
        Reg = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Firebird Project\Firebird Server\Instances", "DefaultInstance", "")

        If Reg Is Nothing OrElse String.IsNullOrEmpty(Convert.ToString(Reg)) Then
            Return String.Empty
        End If

        aux.Append(Reg.ToString)
        If aux.ToString.EndsWith("\") = False Then aux.Append("\")
        aux.Append("bin\")

        Return aux.ToString

    End Function

    ''' <summary>
    ''' With Inteiro True this returns Math.Floor, so -2.5 gives -3. With False, it formats the
    ''' value to two decimals, turns commas into dots so the search works in any culture, and
    ''' returns the two digits after the dot. For example, 7.25 gives 25 and 12.5 gives 50.
    ''' </summary>
    Public Function RetornaInteiroDecimal(ByVal Valor As Double, ByVal Inteiro As Boolean) As Integer
        'caso inteiro for true entao retornara a parte inteira do double
        'caso inteiro for false entao retornara a parte decimal do double

        Dim im As Double = Valor Mod 1
        Dim imTexto As String = Valor.ToString("0.00").Replace(","c, "."c)
        Dim pr As Integer
        Dim valorDecimal As Integer

        If Inteiro = True Then
            Return Math.Floor(Valor)
        Else
            For pr = 0 To Valor.ToString.Trim.Length - 1
                If imTexto.Substring(pr, 1) = "." Then
                    imTexto = imTexto.Substring(pr + 1)
                    valorDecimal = imTexto
                    Return valorDecimal
                End If
            Next
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Returns the translated, lowercased name of month 1 to 12 through the session's translator;
    ''' any other number gives an empty string.
    ''' </summary>
    Public Function RetornaMesExtenso(ByVal DLLSessao As Sessao, ByVal Mes As Integer) As String
        Dim Result As String = String.Empty
        Select Case Mes
            Case 1
                Result = DLLSessao.TraduzPalavra("janeiro", False, False).ToLower
            Case 2
                Result = DLLSessao.TraduzPalavra("fevereiro", False, False).ToLower
            Case 3
                Result = DLLSessao.TraduzPalavra("março", False, False).ToLower
            Case 4
                Result = DLLSessao.TraduzPalavra("abril", False, False).ToLower
            Case 5
                Result = DLLSessao.TraduzPalavra("maio", False, False).ToLower
            Case 6
                Result = DLLSessao.TraduzPalavra("junho", False, False).ToLower
            Case 7
                Result = DLLSessao.TraduzPalavra("julho", False, False).ToLower
            Case 8
                Result = DLLSessao.TraduzPalavra("agosto", False, False).ToLower
            Case 9
                Result = DLLSessao.TraduzPalavra("setembro", False, False).ToLower
            Case 10
                Result = DLLSessao.TraduzPalavra("outubro", False, False).ToLower
            Case 11
                Result = DLLSessao.TraduzPalavra("novembro", False, False).ToLower
            Case 12
                Result = DLLSessao.TraduzPalavra("dezembro", False, False).ToLower
        End Select
        Return Result
    End Function

    ''' <summary>
    ''' Checks a PIS number. Non-digits and leading zeros are removed, and the number is left-padded
    ''' to 12 digits. The first 11 digits are weighted 4,3,2,9,8,7,6,5,4,3,2, and the check digit is
    ''' 11 minus the sum mod 11, with 10 and 11 becoming 0; it must equal the last digit. For
    ''' example, "123.45678.90-0" pads to 012345678900, the sum is 231, 231 mod 11 is 0, so the
    ''' digit is 0 and the number is valid.
    ''' </summary>
    Public Function ValidaPIS(ByVal NPis As String) As Boolean
        Dim DV, DVINF, SOMA, i As Integer

        NPis = TiraZerosEsquerda(Somente_Numeros(NPis))

        If NPis.Length < 12 Then
            NPis = NPis.PadLeft(12, "0"c)
            ' An empty or all-zero input pads to twelve zeros, strips back to empty here, and is
            ' rejected.
            If TiraZerosEsquerda(NPis) = "" Then Return False
        ElseIf NPis.Length > 12 Then
            Return False
        End If

        Dim RetornoFuncao = True

        DVINF = CInt(NPis.Substring(NPis.Length - 1, 1))
        SOMA = CInt(NPis.Substring(0, 1)) * 4 + CInt(NPis.Substring(1, 1)) * 3 + CInt(NPis.Substring(2, 1)) * 2 + _
               CInt(NPis.Substring(3, 1)) * 9 + CInt(NPis.Substring(4, 1)) * 8 + CInt(NPis.Substring(5, 1)) * 7 + _
               CInt(NPis.Substring(6, 1)) * 6 + CInt(NPis.Substring(7, 1)) * 5 + CInt(NPis.Substring(8, 1)) * 4 + _
               CInt(NPis.Substring(9, 1)) * 3 + CInt(NPis.Substring(10, 1)) * 2

        DV = 11 - (SOMA Mod 11)

        If DV >= 10 Then DV = 0
        If DV <> DVINF Then RetornoFuncao = False


        Return RetornoFuncao
    End Function

    ''' <summary>
    ''' Accepts only years 1900 through 2079 inclusive; month and day are not compared.
    ''' </summary>
    Public Function TestaPeriodoSmallDate(ByVal Data As Date) As Boolean
        If Data.Year < 1900 Then Return False
        If Data.Year > 2079 Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Picks the product icon from the family of the session's system type. Ingles gets the _EN
    ''' image and every other language gets the _SP one. System types outside the four listed
    ''' families return Nothing.
    ''' </summary>
    Public Function BuscarIconeSistemaTraduzido(ByVal DLLSessao As Sessao) As Bitmap
        Select Case DLLSessao.TipoSistema
            Case TiposSistema.AcessoNet, TiposSistema.ModuloEstacao, TiposSistema.SistemaPrincipal, TiposSistema.ServicodeComunicacaoOnline
                If DLLSessao.Idioma = Idiomas.Ingles Then
                    Return My.Resources.imgICONE_ACESSO_EN
                Else
                    Return My.Resources.imgICONE_ACESSO_SP
                End If
            Case TiposSistema.AcademiaNet, TiposSistema.ModuloConsultasAcademiaNet, TiposSistema.ModuloConsumoAcademiaNet, TiposSistema.ServicodeComunicacaoOnlineAcademiaNet
                If DLLSessao.Idioma = Idiomas.Ingles Then
                    Return My.Resources.imgICONE_ACADEMIA_EN
                Else
                    Return My.Resources.imgICONE_ACADEMIA_SP
                End If
            Case TiposSistema.ClubeNet, TiposSistema.ModuloConsumoClubeNet, TiposSistema.ServicodeComunicacaoOnlineClubeNet
                If DLLSessao.Idioma = Idiomas.Ingles Then
                    Return My.Resources.imgICONE_CLUBE_EN
                Else
                    Return My.Resources.imgICONE_CLUBE_SP
                End If
            Case TiposSistema.EstacionamentoNet, TiposSistema.ModuloEstacaoEstacionamentoNet, TiposSistema.ServicoDeComunicacaoOnlineEstacionamentoNet
                If DLLSessao.Idioma = Idiomas.Ingles Then
                    Return My.Resources.imgICONE_ESTACIONAMENTO_EN
                Else
                    Return My.Resources.imgICONE_ESTACIONAMENTO_SP
                End If
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Uses the same mapping as BuscarIconeSistemaTraduzido but for the cube images; the two Select
    ''' blocks list the same system types.
    ''' </summary>
    Public Function BuscarCuboSistemaTraduzido(ByVal DLLSessao As Sessao) As Bitmap
        Select Case DLLSessao.TipoSistema
            Case TiposSistema.AcessoNet, TiposSistema.ModuloEstacao, TiposSistema.SistemaPrincipal, TiposSistema.ServicodeComunicacaoOnline
                If DLLSessao.Idioma = Idiomas.Ingles Then
                    Return My.Resources.imgCUBO_ACESSO_EN
                Else
                    Return My.Resources.imgCUBO_ACESSO_SP
                End If
            Case TiposSistema.AcademiaNet, TiposSistema.ModuloConsultasAcademiaNet, TiposSistema.ModuloConsumoAcademiaNet, TiposSistema.ServicodeComunicacaoOnlineAcademiaNet
                If DLLSessao.Idioma = Idiomas.Ingles Then
                    Return My.Resources.imgCUBO_ACADEMIA_EN
                Else
                    Return My.Resources.imgCUBO_ACADEMIA_SP
                End If
            Case TiposSistema.ClubeNet, TiposSistema.ModuloConsumoClubeNet, TiposSistema.ServicodeComunicacaoOnlineClubeNet
                If DLLSessao.Idioma = Idiomas.Ingles Then
                    Return My.Resources.imgCUBO_CLUBE_EN
                Else
                    Return My.Resources.imgCUBO_CLUBE_SP
                End If
            Case TiposSistema.EstacionamentoNet, TiposSistema.ModuloEstacaoEstacionamentoNet, TiposSistema.ServicoDeComunicacaoOnlineEstacionamentoNet
                If DLLSessao.Idioma = Idiomas.Ingles Then
                    Return My.Resources.imgCUBO_ESTACIONAMENTO_EN
                Else
                    Return My.Resources.imgCUBO_ESTACIONAMENTO_SP
                End If
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Converts a GDI+ bitmap to a WPF BitmapImage by encoding it as PNG into memory. The stream is
    ''' rewound to 0 first, because after Save it sits at its end and the decoder would read
    ''' nothing.
    ''' </summary>
    Public Function ConverterBitmapEmBitmapImage(bitmap As Bitmap) As Windows.Media.Imaging.BitmapImage
        Dim memory As New MemoryStream()
        Dim bitmapimage As New Windows.Media.Imaging.BitmapImage()
        bitmap.Save(memory, Drawing.Imaging.ImageFormat.Png)
        memory.Position = 0
        bitmapimage.BeginInit()
        bitmapimage.StreamSource = memory
        bitmapimage.EndInit()

        Return bitmapimage
    End Function

    ''' <summary>
    ''' Removes [, %, * and the single quote, which carry meaning in a DataView RowFilter LIKE
    ''' pattern or would close its string literal. For example, "50% d'agua" gives "50 dagua". A
    ''' Nothing argument is not accepted.
    ''' </summary>
    Public Function CorrigeCharsRowFilter(ByVal texto As String) As String
        texto = texto.Replace("[", "")
        texto = texto.Replace("%", "")
        texto = texto.Replace("*", "")
        texto = texto.Replace("'", "")
        Return texto
    End Function

    ''' <summary>
    ''' Returns three strings: the currency's singular name, its plural and its symbol. The region
    ''' comes from the UI culture, but the symbol comes from the current formatting culture, so the
    ''' two can disagree when those cultures differ. Other currencies form the plural by appending s
    ''' to the lowercased native name.
    ''' </summary>
    Public Function RetornaMoedaLocal() As String()
        Dim aRet(2) As String
        Dim NetRegion As New Globalization.RegionInfo(System.Threading.Thread.CurrentThread.CurrentUICulture.LCID)

        ' The Brazilian currency is named by its ISO code: the culture data may call it "real brasileiro".
        aRet(0) = If(NetRegion.ISOCurrencySymbol = "BRL", "real", NetRegion.CurrencyNativeName.ToLower)

        If NetRegion.CurrencyNativeName = "Real" OrElse NetRegion.ISOCurrencySymbol = "BRL" Then
            aRet(1) = "reais"
        Else
            aRet(1) = NetRegion.CurrencyNativeName.ToLower & "s"
        End If

        aRet(2) = Globalization.NumberFormatInfo.CurrentInfo.CurrencySymbol

        Return aRet
    End Function

    ''' <summary>
    ''' True only when the ServidorOnline_Ativo setting holds exactly True. The comparison is
    ''' case-sensitive, so true or TRUE give False.
    ''' </summary>
    Public Function ServicoRodando(ByVal DLLSessao As Sessao) As Boolean
        If (DLLSessao.LerConfig(CONFIG_ServidorOnline_Ativo)).Equals("True") Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Splits the stored online server setting at its first colon into host and port. For example,
    ''' servidor:5000 gives IPServidor servidor and Porta 5000. An empty setting gives localhost,
    ''' and when no port is written Porta keeps whatever value the caller passed in.
    ''' </summary>
    Public Sub RetornaIPePortaServidorOnline(ByRef IPServidor As String, ByRef Porta As String, ByVal DLLSessao As Sessao)

        IPServidor = DLLSessao.LerConfig(CONFIG_IPServidorOnline)

        If IPServidor.Length = 0 Then
            IPServidor = "localhost"
        Else
            ' Testing for a position above 0 ignores a colon at position 0, so a setting that
            ' starts with a colon keeps its whole text as the host.
            If IPServidor.IndexOf(":") > 0 Then 'Tem porta
                Porta = IPServidor.Substring(IPServidor.IndexOf(":") + 1)
                IPServidor = IPServidor.Substring(0, IPServidor.IndexOf(":"))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Counts whole years: the difference in years, minus one if this year's birthday has not come
    ''' yet. Someone born on 15 August is 23 on 14 August 24 years later. Someone born on 29
    ''' February only turns a year older on 1 March in non-leap years.
    ''' </summary>
    Public Function RetornaIdade(ByVal DataNascimento As Date) As Integer
        Dim Idade As Integer = Date.Now.Year - DataNascimento.Year
        If Date.Now.Month < DataNascimento.Month Or (Date.Now.Month = DataNascimento.Month And Date.Now.Day < DataNascimento.Day) Then Idade -= 1

        Return Idade
    End Function

    ''' <summary>
    ''' True for the three EstacionamentoNet system types. Or evaluates all three comparisons, with
    ''' the same result OrElse would give.
    ''' </summary>
    Public Function EhEstacionamentoNet(ByVal minhaSESSAO As Sessao) As Boolean

        Return (minhaSESSAO.TipoSistema = TiposSistema.EstacionamentoNet Or minhaSESSAO.TipoSistema = TiposSistema.ModuloEstacaoEstacionamentoNet _
                Or minhaSESSAO.TipoSistema = TiposSistema.ServicoDeComunicacaoOnlineEstacionamentoNet)

    End Function

    ''' <summary>
    ''' Only SistemaPrincipal and ServicodeComunicacaoOnline count here. AcessoNet and
    ''' ModuloEstacao, which share the access icon above, return False.
    ''' </summary>
    Public Function EhAcessoNet(ByVal sessao As Sessao) As Boolean
        Return sessao.TipoSistema = TiposSistema.SistemaPrincipal OrElse sessao.TipoSistema = TiposSistema.ServicodeComunicacaoOnline
    End Function

    ''' <summary>
    ''' True for the ten system types in the AcademiaNet, ClubeNet and EstacionamentoNet families.
    ''' </summary>
    Public Function EhAcademiaClubeOuEstacionamentoNet(ByVal minhaSESSAO As Sessao) As Boolean

        Return (minhaSESSAO.TipoSistema = TiposSistema.AcademiaNet _
                    OrElse minhaSESSAO.TipoSistema = TiposSistema.ModuloConsultasAcademiaNet _
                    OrElse minhaSESSAO.TipoSistema = TiposSistema.ModuloConsumoAcademiaNet _
                    OrElse minhaSESSAO.TipoSistema = TiposSistema.ServicodeComunicacaoOnlineAcademiaNet _
                    OrElse minhaSESSAO.TipoSistema = TiposSistema.ClubeNet _
                    OrElse minhaSESSAO.TipoSistema = TiposSistema.ModuloConsumoClubeNet _
                    OrElse minhaSESSAO.TipoSistema = TiposSistema.ServicodeComunicacaoOnlineClubeNet _
                    OrElse minhaSESSAO.TipoSistema = TiposSistema.EstacionamentoNet _
                    OrElse minhaSESSAO.TipoSistema = TiposSistema.ModuloEstacaoEstacionamentoNet _
                    OrElse minhaSESSAO.TipoSistema = TiposSistema.ServicoDeComunicacaoOnlineEstacionamentoNet)

    End Function

    ''' <summary>
    ''' Same as EhAcademiaClubeOuEstacionamentoNet without the three ClubeNet types, which leaves
    ''' seven types.
    ''' </summary>
    Public Function EhAcademiaOuEstacionamentoNet(ByVal minhaSESSAO As Sessao) As Boolean

        Return (minhaSESSAO.TipoSistema = TiposSistema.AcademiaNet _
                    OrElse minhaSESSAO.TipoSistema = TiposSistema.ModuloConsultasAcademiaNet _
                    OrElse minhaSESSAO.TipoSistema = TiposSistema.ModuloConsumoAcademiaNet _
                    OrElse minhaSESSAO.TipoSistema = TiposSistema.ServicodeComunicacaoOnlineAcademiaNet _
                    OrElse minhaSESSAO.TipoSistema = TiposSistema.EstacionamentoNet _
                    OrElse minhaSESSAO.TipoSistema = TiposSistema.ModuloEstacaoEstacionamentoNet _
                    OrElse minhaSESSAO.TipoSistema = TiposSistema.ServicoDeComunicacaoOnlineEstacionamentoNet)

    End Function

    ''' <summary>
    ''' Returns the Description attribute text of an enum member, or an empty string when it has
    ''' none. The value must match a single named member: for a value whose ToString is a number or
    ''' a comma-separated list, GetField finds nothing.
    ''' </summary>
    Public Function RetornaDescricaoValorEnum(valorEnum As [Enum]) As String

        Dim membro As Reflection.FieldInfo = valorEnum.GetType().GetField(valorEnum.ToString())

        Dim AtributosDescricao() As System.ComponentModel.DescriptionAttribute = _
        membro.GetCustomAttributes(GetType(System.ComponentModel.DescriptionAttribute), False)

        If AtributosDescricao.Length > 0 Then
            Return AtributosDescricao(0).Description
        Else
            Return String.Empty
        End If

    End Function

    ''' <summary>
    ''' Both bounds are inclusive, so Between(5, 5, 9) is True.
    ''' </summary>
    Public Function Between(numero As Integer, minimo As Integer, maximo As Integer) As Boolean
        Return numero >= minimo AndAlso numero <= maximo
    End Function

    ''' <summary>
    ''' Nothing becomes an empty string instead of raising an error on Trim.
    ''' </summary>
    Public Function SafeTrim(texto As String) As String
        If texto Is Nothing Then Return String.Empty
        Return texto.Trim()
    End Function

    ''' <summary>
    ''' Filters grid rows by free text. In an unbound grid, rows are shown or hidden by a
    ''' case-insensitive search of every cell. In a grid bound to a DataTable, a RowFilter over its
    ''' string columns is set instead. DataSource must be Nothing or a DataTable, since DirectCast
    ''' throws for any other type.
    ''' </summary>
    Public Sub AplicarFiltrosPesquisaRapida(ByVal grid As DataGridView, ByVal textoPesquisa As String)
        Dim table As DataTable

        table = DirectCast(grid.DataSource, DataTable)

        If table Is Nothing Then

            For Each Row As DataGridViewRow In grid.Rows

                Dim busca = False

                ' Empty text shows every row. This path uses the text as typed, without
                ' CorrigeCharsRowFilter.
                If String.IsNullOrEmpty(textoPesquisa) Then
                    busca = True
                Else
                    For Each Cell As DataGridViewCell In Row.Cells

                        If Cell.Value IsNot Nothing AndAlso Cell.Value.ToString.ToUpper().Contains(textoPesquisa.ToUpper()) Then
                            busca = True
                            Exit For
                        End If

                    Next
                End If


                Row.Visible = busca
            Next
        Else
            ' Characters that would break the LIKE expression are removed first, and if nothing is
            ' left the filter is cleared. With string columns Nome and Cidade and the text ana,
            ' the filter is [Nome] like '%ana%' or [Cidade] like '%ana%'.
            textoPesquisa = CorrigeCharsRowFilter(textoPesquisa)
            If Not String.IsNullOrEmpty(textoPesquisa) Then
                Dim sb As New System.Text.StringBuilder
                For Each Coluna As DataColumn In table.Columns
                    If Coluna.DataType Is GetType(String) Then
                        If sb.Length > 0 Then sb.Append(" or ")
                        ' Column names are bracketed, with \ and ] escaped, so names containing
                        ' spaces or brackets stay valid. Columns of other types are left out, and
                        ' a table with no string column gets an empty filter that shows all rows.
                        sb.Append("[" & Coluna.ColumnName.Replace("\", "\\").Replace("]", "\]") & "] like '%" & textoPesquisa & "%'")
                    End If
                Next
                table.DefaultView.RowFilter = sb.ToString()
            Else
                table.DefaultView.RowFilter = ""
            End If
            grid.DataSource = table
        End If

    End Sub

    ''' <summary>
    ''' Wraps text at spaces so lines stay within tamanhoLinha characters, breaking with
    ''' Environment.NewLine. At width 5, "abc de fghij" gives abc, de and fghij on three lines,
    ''' because adding de after abc would need 3 + 1 + 2 = 6. A word longer than the width is cut
    ''' into pieces of exactly the width, each ending a line, and its remainder continues the
    ''' current line.
    ''' </summary>
    Public Function QuebraLinhas(texto As String, tamanhoLinha As Integer) As String
        Dim linhas As String() = texto.Split(" "c)
        Dim s As New System.Text.StringBuilder
        Dim tamanhoAtual As Integer

        tamanhoAtual = 0

        For Each linha As String In linhas
            Dim temp = linha

            If tamanhoAtual + 1 + temp.Length > tamanhoLinha Then
                s.AppendLine()
                tamanhoAtual = 0
            End If

            If tamanhoAtual > 0 Then
                s.Append(" ")
                tamanhoAtual += 1
            End If

            Do While temp.Length > tamanhoLinha
                s.AppendLine(temp.Substring(0, tamanhoLinha))
                temp = temp.Substring(tamanhoLinha)
            Loop

            s.Append(temp)
            tamanhoAtual += temp.Length
        Next

        Return s.ToString()
    End Function

    ''' <summary>
    ''' Builds the paper-cut command for the configured receipt printer. An empty ModeloImpressora
    ''' setting means Diebold; otherwise the text goes through CInt, so non-numeric text throws. A
    ''' number outside the enum matches no Case and gives an empty string. Outra uses the
    ''' hexadecimal bytes stored in ComandoCorteCustomizado.
    ''' </summary>
    Public Function RetornarComandoDeCorteRecibo(ByRef sessao As Sessao) As String
        Dim comandoCorte As String = String.Empty
        Dim modeloImpressora As ModeloImpressoraRecibo

        If String.IsNullOrEmpty(sessao.LerConfig(CONFIG_ModeloImpressora)) Then
            modeloImpressora = ModeloImpressoraRecibo.Diebold
        Else
            modeloImpressora = CInt(sessao.LerConfig(CONFIG_ModeloImpressora))
        End If

        Select Case modeloImpressora
            Case ModeloImpressoraRecibo.Diebold
                comandoCorte = MontarComandoCorte("11")
            Case ModeloImpressoraRecibo.Epson
                comandoCorte = MontarComandoCorte("D A 1D 56 41 0")
            Case ModeloImpressoraRecibo.Outra
                comandoCorte = MontarComandoCorte(sessao.LerConfig(CONFIG_ComandoCorteCustomizado))
        End Select

        Return comandoCorte
    End Function

    ''' <summary>
    ''' Turns space-separated hexadecimal tokens into characters, one per byte, so a token FF
    ''' becomes Chr(255). Tokens that do not parse as a byte, including empty ones from doubled
    ''' spaces, are skipped. An empty or Nothing argument gives an empty string.
    ''' </summary>
    Private Function MontarComandoCorte(bytesComando As String) As String
        If String.IsNullOrEmpty(bytesComando) Then Return String.Empty
        Dim comando As New System.Text.StringBuilder
        Dim bytes As String() = bytesComando.Split(" "c)

        For Each valor As String In bytes
            Try
                comando.Append(Chr(Convert.ToByte(valor, 16)))
            Catch ex As Exception
            End Try
        Next

        Return comando.ToString
    End Function

    ''' <summary>
    ''' Returns a fixed code per product: one each for ClubeNet, AcademiaNet and EstacionamentoNet,
    ''' and a fourth for every other system type, including their module and service variants.
    ''' </summary>
    Public Function RetornarCodigoSistema(sessao As Sessao) As String
        If sessao.TipoSistema = TiposSistema.ClubeNet Then
            Return "2082"
        ElseIf sessao.TipoSistema = TiposSistema.AcademiaNet Then
            Return "2158"

        ElseIf sessao.TipoSistema = TiposSistema.EstacionamentoNet Then
            Return "2488"

        Else : Return "1891"
        End If

    End Function


    ''' <summary>
    ''' Starts a task that requests Endereco, or a default public address when it is empty, and
    ''' completes with True only for a success status. Any other status, and any exception such as a
    ''' DNS failure or timeout, give False. The HTTP call is waited on inside the task, so the
    ''' caller is blocked only if it waits on the returned task.
    ''' </summary>
    Public Function TestarConexaoInternet(Optional ByVal Endereco As String = "") As Threading.Tasks.Task(Of Boolean)
        If Endereco = "" Then Endereco = "http://www.google.com.br"
        Return Threading.Tasks.Task.Factory.StartNew(Function()
                                                         Dim httpClient As Net.Http.HttpClient
                                                         httpClient = New Net.Http.HttpClient
                                                         Try
                                                             Dim response As Net.Http.HttpResponseMessage
                                                             response = httpClient.GetAsync(Endereco).Result

                                                             If response.IsSuccessStatusCode Then
                                                                 Return True
                                                             End If
                                                         Catch ex As Exception
                                                         Finally
                                                             ' Finally runs even after Return True, so the client
                                                             ' is disposed on every path.
                                                             httpClient.Dispose()
                                                         End Try

                                                         Return False
                                                     End Function)
    End Function

End Module
