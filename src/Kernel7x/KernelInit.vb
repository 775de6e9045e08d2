' Enums and sequential-layout structures describing a device configuration for native interop.
' SConfiguracao is the root, nesting relay, reader, bar-code, inspection, company, access-control,
' control, anti-passback, sensor, auto-off and timing blocks, each with its own Pack value. Field
' order, field types and packing together fix the byte layout the native side reads, so reordering
' or retyping a field shifts every later offset. Enums without a base type take four bytes, and
' string fields travel as BSTRs.
Imports Galnelia.Comum
Namespace Global.Kernel7x
''' <summary>
''' Pack 2 gives Short at 0, Short at 2, Byte at 4, then one padding byte: 6 bytes in all.
''' </summary>
<System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=2)> _
Public Structure SAntiPassBack
    Public Habilitado As Short
    Public EntradaSaida As Short
    Public Tempo As Byte
End Structure

''' <summary>
''' Short plus Byte is 3 bytes, rounded up to 4 by the 2-byte alignment.
''' </summary>
<System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=2)> _
Public Structure SAutoOff
    Public Habilitado As Short
    Public Tempo As Byte
End Structure

''' <summary>
''' No explicit values, so caoDesativado is 0, caoOffboard 1, caoOnboard 2; as a field it occupies
''' four bytes.
''' </summary>
Public Enum SAutoOn
    caoDesativado
    caoOffboard
    caoOnboard
End Enum

Public Enum SBiometria
    cb_F
    cb_FL
    cb_I
    cb_S
    cb_FH
    cb_Nenhuma
End Enum

Public Enum SCtrlAcesso
    ccaLivreTodos
    ccaLivreNaoCadastrados
    ccaBloqNaoCadastrados
End Enum

''' <summary>
''' Eight Shorts, one per weekday plus Feriado, making 16 bytes with no padding.
''' </summary>
<System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=2)> _
Public Structure SDias
    Public Domingo As Short
    Public Segunda As Short
    Public Terca As Short
    Public Quarta As Short
    Public Quinta As Short
    Public Sexta As Short
    Public Sabado As Short
    Public Feriado As Short
End Structure

Public Enum SFonteEntrada
    cfeTeclado
    cfeCracha
    cfeDigital1N
    cfeDigital11
End Enum

Public Enum SGravacao
    cgTodos
    cgBloqueados
    cgLiberados
    cgNaoGravar
End Enum

Public Enum SLeitor
    clDesativado
    clEntradaSaida
    clEntrada
    clSaida
    clSaidaEntrada
    clAutomatico
    clPerguntaES
    clSensitivo
End Enum

''' <summary>
''' Each SLeitor is a four-byte Integer enum, so the three readers take 12 bytes.
''' </summary>
<System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=4)> _
Public Structure SLeitores
    Public Leitor1 As SLeitor
    Public Leitor2 As SLeitor
    Public Leitor3 As SLeitor
End Structure

Public Enum SModoComunicacao
    cmcOffline
    cmcOnline
    cmcOnOff
    cmcOnOffCtrl
End Enum

''' <summary>
''' Declaration order does not follow value order, and although every value fits in a byte, the enum
''' is still four bytes wide.
''' </summary>
Public Enum SMsgEstilo
    cmeDesativada = 190 ' &HBE
    cmeMatricula = 189 ' &HBD
    cmeDataHora = 169 ' &HA9
    cmePersonalizada = 0
    cmeSaudacao = 179 ' &HB3
End Enum

''' <summary>
''' The marshaler turns Horario into an 8-byte OLE date; Tolerancia sits at 8, SDias aligns to 10
''' and ends at 26, and Pack 4 rounds the total to 28.
''' </summary>
<System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=4)> _
Public Structure SPeriodo
    Public Horario As Date
    Public Tolerancia As Byte
    Public Dias As SDias
End Structure

''' <summary>
''' cpcCardI to cpcCardV take 0 to 4; cpcTikko is pinned at 6, leaving 5 unused and moving
''' cpcConcentrador to 7 and cpcProxIp to 8.
''' </summary>
Public Enum SPlacaCard
    cpcCardI
    cpcCardII
    cpcCardIII
    cpcCardVI
    cpcCardV
    cpcTikko = 6
    cpcConcentrador
    cpcProxIp
End Enum

''' <summary>
''' Two four-byte enums plus one Byte is 9 bytes, padded to 12 under Pack 4.
''' </summary>
<System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=4)> _
Public Structure SRele
    Public Status As SReleStatus
    Public TipoNANF As SReleNANF
    Public Tempo As Byte
End Structure

Public Enum SReleNANF
    crnNormalAberto
    crnNormalFechado
End Enum

Public Enum SReleStatus
    crsDesativado
    crsSirene
    crsSomenteEntrada
    crsSomenteSaida
    crsOutros
    crsListaAcesso
    crsPictogramaCofre
End Enum

''' <summary>
''' Five SRele blocks of 12 bytes each, 60 bytes in all.
''' </summary>
<System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=4)> _
Public Structure SReles
    Public Rele1 As SRele
    Public Rele2 As SRele
    Public Rele3 As SRele
    Public Rele4 As SRele
    Public Rele5 As SRele
End Structure

Public Enum SResetCon
    crc10minutos
    crc30minutos
    crc1hora
    crc6horas
    crc12horas
    crc24horas
End Enum

Public Enum STeclado
    ctDesativado
    ctPerguntaES
    ctLeitor1
    ctLeitor2
    ctLeitor3Bio
    ctAtalhoFuncoes
End Enum

Public Enum STipoNegado
    ctnSenha
    ctnNivel
    ctnHorario
    ctnEmpresa
    ctnNenhum
End Enum

Public Enum STipoRevista
    ctrDesativada
    ctrPercentagem
    ctrAleatoria
End Enum

Public Enum SVelocidade
    cv9600
    cv19200
    cv57600
    cv115200
End Enum

''' <summary>
''' Six Shorts fill bytes 0 to 11; with Pack 2 the BSTR pointer follows at 12, giving 16 bytes in a
''' 32-bit process and 20 in a 64-bit one.
''' </summary>
<System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=2)> _
Public Structure SConfigBarCode
    Public PadraoD As Short
    Public Letras As Short
    Public PadraoLivre As Short
    Public DigitosAutomatico As Short
    Public PadraoT As Short
    Public OcultarDigitos As Short
    <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)> _
    Public ArquivoT As String
End Structure

''' <summary>
''' Four-byte enum plus one Byte, padded to 8 bytes.
''' </summary>
<System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=4)> _
Public Structure SConfigRevista
    Public Tipo As STipoRevista
    Public PercentRevista As System.Byte
End Structure

''' <summary>
''' Root configuration block; nested structures keep their own packing, so each one's size and
''' alignment feed directly into the offsets of the fields after it.
''' </summary>
<System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=4)> _
Public Structure SConfiguracao
    <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)> _
    Public Versao As String
    Public PlacaCard As SPlacaCard
    Public Expansao As Short
    Public ModoComunicacao As SModoComunicacao
    Public Teclado As STeclado
    Public Reles As SReles
    Public Leitores As SLeitores
    Public NivelAcesso As Byte
    Public CodigoBarras As SConfigBarCode
    Public NumDigitos As Byte
    Public Revista As SConfigRevista
    Public SenhaMenu As Short
    <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)> _
    Public Senha As String
    Public DigitosSel As SDigitos
    Public Empresas As SEmpresas
    Public Biometria As SBiometria
    Public CtrlAcesso As SCtrlAcesso
    Public CtrlAcessoEx As SCtrlAcessoEx
    Public ToquesAtender As Byte
    Public Controles As SControles
    Public AntiPassBack As SAntiPassBack
    Public Sensores As SSensores
    Public AutoOff As SAutoOff
    <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)> _
    Public Controladores As String
    Public Orion As Short
    Public FaixaAcesso As Short
    Public ControleTempos As SControleTempos
End Structure

''' <summary>
''' Pack 1 with two Bytes gives exactly 2 bytes.
''' </summary>
<System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)> _
Public Structure SControleTempos
    Public ProcessamentoOnline As Byte
    Public LatenciaOffline As Byte
End Structure

''' <summary>
''' Six Shorts end at 12, AutoOn adds four bytes to 16, and three more Shorts bring the total to 22,
''' since Pack 2 needs no padding.
''' </summary>
<System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=2)> _
Public Structure SControles
    Public BloqueiaPeriodo As Short
    Public BiometriaOnline As Short
    Public FuncoesEspecificas As Short
    Public CatBioLiberaAmbos As Short
    Public Visitantes As Short
    Public Touch As Short
    Public AutoOn As SAutoOn
    Public Digitais11 As Short
    Public LeitorDigitalFree As Short
    Public BiometriaImagem As Short
End Structure

''' <summary>
''' Four-byte Gravacao plus six Shorts is 16 bytes, already a multiple of 4.
''' </summary>
<System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=4)> _
Public Structure SCtrlAcessoEx
    Public Gravacao As SGravacao
    Public AtivarMaster As Short
    Public Sinaliza50Percent As Short
    Public SenhaPadraoHenry As Short
    Public Catraca As Short
    Public CatracaInvertida As Short
    Public CatracaDupla As Short
End Structure

<System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=4)> _
Public Structure SDigitos
    <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)> _
    Public Selecionados As String
End Structure

<System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=4)> _
Public Structure SEmpresas
    <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)> _
    Public Empresa1 As String
    <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)> _
    Public Empresa2 As String
    <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)> _
    Public Empresa3 As String
    <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)> _
    Public Empresa4 As String
    <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)> _
    Public Empresa5 As String
End Structure

''' <summary>
''' Values 1 to 3 are not defined; a raw code outside the listed values still converts to this enum
''' without error, because VB enums accept any Integer.
''' </summary>
Public Enum SFlagRegistro
    sfrNaoGirou = 0
    sfrGirou = 4
    sfrDesistenciaAcesso = 5
    sfrPortaAberta = 6
    sfrCtrlOffline = 7
    sfrBotao = 8
    sfrCtrlOnline = 9
    sfrPortaArrombada = 10
End Enum

''' <summary>
''' Seven states numbered 0 to 6 from csgBloqueada to csgLibAmbosLadosForever.
''' </summary>
Public Enum SStatusGiro
    csgBloqueada
    csgLibEntrada
    csgLibSaida
    csgLibAmbosLados
    csgLibEntradaForever
    csgLibSaidaForever
    csgLibAmbosLadosForever
End Enum


''' <summary>
''' Eight Shorts, 16 bytes; SSensores below holds two of them, 32 bytes.
''' </summary>
<System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=2)> _
Public Structure SSensor
    Public Habilitado As Short
    Public Porta As Short
    Public Botao As Short
    Public Rele1 As Short
    Public Rele2 As Short
    Public Rele3 As Short
    Public Rele4 As Short
    Public Rele5 As Short
End Structure

<System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=2)> _
Public Structure SSensores
    Public Sensor1 As SSensor
    Public Sensor2 As SSensor
End Structure

End Namespace
