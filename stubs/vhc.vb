' STAND-IN for the licence component vhc.dll (COM, ProgIds vhc.clsREG_SEC and
' vhc.stuCONFIGS_REGISTRO), which can't be had here. It holds only the members RegistroSistema
' calls, and it always refuses: no key is accepted, and processing answers RegistroNaoConfigurado,
' listing every product it was given as pending.
Imports System.Runtime.InteropServices

Namespace Global.vhc

    Public Enum SituacoesRegistro
        OK
        RegistroNaoConfigurado
        LimitePessoasExcedido
        LimiteEquipamentosExcedido
        DataAlterada
        ValidadeExcedida
        LimiteFuncoesExcedido
        LimiteVisitantesExcedido
    End Enum

    Public Enum TipoSistema
        AcessoNet
        ClubeNet
        AcademiaNet
        EstacionamentoNet
    End Enum

    ''' <summary>
    ''' Same numbers as RegistroSistema.TiposQuantidadesPessoas, which is cast to it.
    ''' </summary>
    Public Enum TiposQuantidadesPessoas As Byte
        Ate200 = 0
        Ate1000 = 1
        Ate10000 = 2
        Ilimitado = 3
        Ate400 = 4
        Ate600 = 5
        Ate800 = 6
        Ate2000 = 7
        Ate3000 = 8
        Ate5000 = 9
        Ate15000 = 10
        Ate20000 = 11
    End Enum

    <ProgId("vhc.stuCONFIGS_REGISTRO")>
    Public Class stuCONFIGS_REGISTRO
        Public CodFabricante As String
        Public DataSisCfg As String
        Public DataValidade As String
        Public NEquipamentos As Integer
        Public TipoWeb As Boolean
        Public MiniAcesso As Boolean
        Public TSistema As TipoSistema
        Public TipoMensalidade As Boolean
        Public QuantidadePessoas As TiposQuantidadesPessoas
        Public RegEmpresaID As Integer
        Public RegEmpresaCNPJ As String
        Public RegEmpresaNome As String
        Public RodandoPorRede As Boolean
        Public SemHD As Boolean
        Public SistemaNPessoas As Integer
        Public SistemaNEquips As Integer
        Public SistemaNVisitantesAtivos As Integer
    End Class

    <ProgId("vhc.clsREG_SEC")>
    Public Class clsREG_SEC

        Private mConfigs As New stuCONFIGS_REGISTRO
        Private mProdutos As New List(Of KeyValuePair(Of Integer, String))
        Private mPosicao As Integer

        Public Sub IniciaConfigs(ByVal Configs As stuCONFIGS_REGISTRO)
            mConfigs = Configs
        End Sub

        Public Sub PreparaTabRegistroSistema()
            mProdutos.Clear()
        End Sub

        Public Sub InsereTabRegistroSistema(ByVal CodigoProduto As Integer, ByVal Chave As String)
            mProdutos.Add(New KeyValuePair(Of Integer, String)(CodigoProduto, Chave))
        End Sub

        Public Function ProcessaRegistrosPendentes() As SituacoesRegistro
            Return SituacoesRegistro.RegistroNaoConfigurado
        End Function

        Public Sub TabRegistroMovePrimeiro()
            mPosicao = 0
        End Sub

        ''' <summary>
        ''' Gives the next pending product (every product, as none is registered) and False at the end.
        ''' </summary>
        Public Function TabRegistroDados(ByRef CodigoProduto As Integer, ByRef EmpresaID As Integer, ByRef EmpresaNome As String, ByRef Chave As String) As Boolean
            If mPosicao >= mProdutos.Count Then Return False
            CodigoProduto = mProdutos(mPosicao).Key
            EmpresaID = mConfigs.RegEmpresaID
            EmpresaNome = mConfigs.RegEmpresaNome
            Chave = mProdutos(mPosicao).Value
            mPosicao += 1
            Return True
        End Function

        Public Function ComparaChaveRegistro(ByVal CodigoProduto As Integer, ByVal Chave As String, ByVal Gravar As Boolean) As Boolean
            Return False
        End Function

        Public ReadOnly Property PermiteRodarEmRede() As Boolean
            Get
                Return False
            End Get
        End Property

    End Class

End Namespace
