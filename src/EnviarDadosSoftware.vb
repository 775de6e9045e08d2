' Collects registration figures about the installation (access count, people, events, devices,
' database version and main company details) from the database and posts them to a remote
' collection endpoint as form-encoded HTTP requests. Both public entry points rebuild company and
' device data through MontarDadosPadroes and then call EnviarDados. EnviarDados sends one company
' request, one request per device model and an optional satisfaction-survey request, and it stops
' at the first failure. The gathered data lives in instance fields between the build and send
' steps, so every send must be preceded by a build. A request counts as sent only when the server
' answers with a success status and a body that parses to the integer 0.
Imports System.Net.Http

Public Class EnviarDadosSoftware

    Private _sessao As Sessao
    Private _bancoDeDados As DBA.IDBConnection
    Private _dadosEmpresa As DadosEmpresa
    ''' <summary>
    ''' One entry per device type, refilled by MontarDadosEquipamento on every build.
    ''' </summary>
    Private _dadosEquipamento As List(Of DadosEquipamentos)
    ''' <summary>
    ''' Stays Nothing for registration-only sends; EnviarDados uses its presence to decide whether a
    ''' survey request goes out.
    ''' </summary>
    Private _dadosPesquisa As DadosPesquisaSatisfacao
    Private _versaoSistema As String

    ''' <summary>
    ''' Sent as the "tipo" form field; VB converts the enum to its numeric text, so Empresa goes out
    ''' as "0" and Pesquisa as "2".
    ''' </summary>
    Public Enum TipoDados
        Empresa = 0
        Equipamento = 1
        Pesquisa = 2
    End Enum

    Private Class DadosEmpresa
        Public Property Software As String

        Public Property VersaoAtual As String
        Public Property QuantidadeAcessos As Integer
        Public Property QuantidadeFuncionarios As Long
        Public Property QuantidadeBatidas As Long
        Public Property QuantidadeEquipamentos As Integer
        Public Property TipoBanco As Integer
        Public Property VersaoBanco As String
        Public Property Principal As Byte

        Public Property Pais As String
        Public Property Cnpj As String
        Public Property Nome As String
        Public Property Inscricao As String
        Public Property ResponsavelNome As String
        Public Property ResponsavelCargo As String
        Public Property Endereco As String
        Public Property Bairro As String
        Public Property Cidade As String
        Public Property Cep As String
        Public Property Estado As String
        Public Property Telefone As String
        Public Property Fax As String
    End Class

    Private Class DadosEquipamentos
        Public Property Software As String
        Public Property PaisEmpresaPrincipal As String
        Public Property DocumentoEmpresaPrincipal As String
        Public Property Modelo As String
        Public Property Quantidade As Integer
    End Class

    ''' <summary>
    ''' Public so callers can fill in the survey answers, while the identity fields are Friend and
    ''' are filled only inside this assembly, by MontarDadosPesquisaSatisfacao on a fresh copy.
    ''' </summary>
    Public Class DadosPesquisaSatisfacao
        Friend Property Software As String
        Friend Property PaisEmpresaPrincipal As String
        Friend Property DocumentoEmpresaPrincipal As String

        Public Property SatisfacaoSoftware As Byte
        Public Property SatisfacaoEquipamentos As Byte
        Public Property Observacoes As String
        Public Property Nome As String
        Public Property Email As String
    End Class

    ''' <summary>
    ''' Country and document of the company with the lowest id, attached to device and survey
    ''' requests.
    ''' </summary>
    Private Class DocumentoEmpresa
        Public Property Pais As String
        Public Property Documento As String
    End Class

    Public Sub New(sessao As Sessao, versaoSistema As String)
        _sessao = sessao
        ' The connection is created once here and reused by every query in the class.
        _bancoDeDados = Cria_Database(_sessao)

        _dadosEmpresa = New DadosEmpresa
        _dadosEquipamento = New List(Of DadosEquipamentos)
        _versaoSistema = versaoSistema
    End Sub


    Public Sub EnviarDadosRegistro()
        ' Drops any survey kept from an earlier EnviarDadosPesquisa on this instance, so a
        ' registration send never resends old answers.
        _dadosPesquisa = Nothing
        MontarDadosPadroes()
        EnviarDados()
    End Sub

    Public Sub EnviarDadosPesquisa(dadosPesquisaSatisfacao As DadosPesquisaSatisfacao)
        ' _dadosPesquisa is not reset here; if the survey build finds no company it keeps its
        ' earlier value (Nothing on a fresh instance).
        MontarDadosPadroes()
        MontarDadosPesquisaSatisfacao(dadosPesquisaSatisfacao)
        EnviarDados()
    End Sub

    Private Sub MontarDadosPadroes()
        MontarDadosEmpresa()
        MontarDadosEquipamento()
    End Sub

    ''' <summary>
    ''' Each count query reads Rows(0) directly, so the config table and every COUNT(*) query must
    ''' return at least one row; the company details come from the row with id 1.
    ''' </summary>
    Private Sub MontarDadosEmpresa()
        Dim versaoBanco As String = ""
        Dim qtdAcessos As Integer
        Dim qtdFuncionarios As Long
        Dim qtdBatidas As Integer
        Dim qtdEquipamentos As Integer

        Dim tabela As New DataTable
        tabela = _bancoDeDados.RetornaTabela("SELECT acessos FROM registro_sistema_config", 0)
        qtdAcessos = tabela.Rows(0).Item("acessos")

        tabela = New DataTable
        tabela = _bancoDeDados.RetornaTabela("SELECT COUNT(*) as c FROM pessoas", 0)
        qtdFuncionarios = tabela.Rows(0).Item("c")

        tabela = New DataTable
        ' Parking installations count rows of eventos_registros as punches, all others count
        ' eventos_acessos.
        Dim estacionamento As Boolean = EhEstacionamentoNet(_sessao)
        If estacionamento Then
            tabela = _bancoDeDados.RetornaTabela("SELECT COUNT(*) as c FROM eventos_registros", 0)
        Else
            tabela = _bancoDeDados.RetornaTabela("SELECT COUNT(*) as c FROM eventos_acessos", 0)
        End If

        qtdBatidas = tabela.Rows(0).Item("c")


        tabela = New DataTable
        tabela = _bancoDeDados.RetornaTabela("SELECT COUNT(*) as c FROM equipamentos", 0)
        qtdEquipamentos = tabela.Rows(0).Item("c")

        tabela = New DataTable
        ' Only SQL Server gets a version text; every other database type sends an empty string.
        If _sessao.TipoBancoDeDados = TiposBancoDeDados.SQLServer Then
            tabela = _bancoDeDados.RetornaTabela("SELECT @@version AS versao", 0)
            versaoBanco = tabela.Rows(0).Item("versao").ToString
            versaoBanco = versaoBanco.Replace(vbCr, " ")
            versaoBanco = versaoBanco.Replace(vbLf, " ")

            ' The version text is cut before its first dash, so "Name 1 (X) - 2" becomes "Name 1
            ' (X) " with the trailing space kept; without a dash the first 50 characters are
            ' taken.
            Dim ind As Integer = versaoBanco.IndexOf("-")
            If ind = -1 Then
                versaoBanco = versaoBanco.Substring(0, 50)
            Else
                versaoBanco = versaoBanco.Substring(0, ind)
            End If
        Else
            versaoBanco = ""
        End If

        tabela = _bancoDeDados.RetornaTabela("select pais, cnpj, nome, inscricao, responsavel, endereco, bairro, cidade, cep, uf, telefone, fax from empresas where id = 1", 0)
        ' With no company of id 1 the method returns before replacing _dadosEmpresa, so
        ' EnviarDadosEmpresa still sends its previous contents, an empty DadosEmpresa on first
        ' use.
        If tabela.Rows.Count = 0 Then
            Return
        End If

        _dadosEmpresa = New DadosEmpresa
        _dadosEmpresa.Software = RetornarCodigoSistema(_sessao)
        _dadosEmpresa.VersaoAtual = _versaoSistema
        _dadosEmpresa.QuantidadeAcessos = qtdAcessos
        _dadosEmpresa.QuantidadeFuncionarios = qtdFuncionarios

        _dadosEmpresa.QuantidadeBatidas = qtdBatidas

        _dadosEmpresa.QuantidadeEquipamentos = qtdEquipamentos
        _dadosEmpresa.TipoBanco = _sessao.TipoBancoDeDados
        _dadosEmpresa.VersaoBanco = versaoBanco

        ' The local company is always reported as the principal one, sent as "1".
        _dadosEmpresa.Principal = 1

        ' A NULL country column falls back to RetornaPais.
        If Not IsDBNull(tabela.Rows(0).Item("pais")) Then
            _dadosEmpresa.Pais = tabela.Rows(0).Item("pais").ToString
        Else
            _dadosEmpresa.Pais = RetornaPais()
        End If

        ' These three columns are not checked for NULL; DBNull.ToString yields an empty string.
        _dadosEmpresa.Cnpj = tabela.Rows(0).Item("cnpj").ToString
        _dadosEmpresa.Nome = tabela.Rows(0).Item("nome").ToString
        _dadosEmpresa.Inscricao = tabela.Rows(0).Item("inscricao").ToString


        ' The remaining optional columns are left as Nothing when NULL, keeping whatever a new
        ' DadosEmpresa holds.
        If Not IsDBNull(tabela.Rows(0).Item("responsavel")) Then
            _dadosEmpresa.ResponsavelNome = tabela.Rows(0).Item("responsavel").ToString
        End If

        If Not IsDBNull(tabela.Rows(0).Item("endereco")) Then
            _dadosEmpresa.Endereco = tabela.Rows(0).Item("endereco").ToString
        End If

        If Not IsDBNull(tabela.Rows(0).Item("bairro")) Then
            _dadosEmpresa.Bairro = tabela.Rows(0).Item("bairro").ToString
        End If

        If Not IsDBNull(tabela.Rows(0).Item("cidade")) Then
            _dadosEmpresa.Cidade = tabela.Rows(0).Item("cidade").ToString
        End If

        If Not IsDBNull(tabela.Rows(0).Item("cep")) Then
            _dadosEmpresa.Cep = tabela.Rows(0).Item("cep").ToString
        End If

        If Not IsDBNull(tabela.Rows(0).Item("uf")) Then
            _dadosEmpresa.Estado = tabela.Rows(0).Item("uf").ToString
        End If

        If Not IsDBNull(tabela.Rows(0).Item("telefone")) Then
            _dadosEmpresa.Telefone = tabela.Rows(0).Item("telefone").ToString
        End If

        If Not IsDBNull(tabela.Rows(0).Item("fax")) Then
            _dadosEmpresa.Fax = tabela.Rows(0).Item("fax").ToString
        End If
    End Sub

    ''' <summary>
    ''' Builds one record per device type, tagged with the principal company's country and document.
    ''' </summary>
    Public Sub MontarDadosEquipamento()
        Dim equipamento As DadosEquipamentos
        Dim tabela As New DataTable

        Dim empresaPrincipal = RetornarDocumentoPaisEmpresaPrincipal()
        Dim equipamentos = New ListaEquipamentosDisponiveis(_sessao, False)
        ' Cleared before the early return, so with no company the list is empty and
        ' EnviarDadosEquipamento sends nothing and reports success.
        _dadosEquipamento.Clear()

        If empresaPrincipal Is Nothing Then
            Return
        End If

        ' Groups devices by type: three rows of tipo 5 and one of tipo 7 give two records, with
        ' Quantidade 3 and 1.
        tabela = _bancoDeDados.RetornaTabela("select count(tipo) as c, tipo from equipamentos group by tipo", 0)
        For Each reg As DataRow In tabela.Rows
            equipamento = New DadosEquipamentos
            equipamento.Software = RetornarCodigoSistema(_sessao)
            equipamento.PaisEmpresaPrincipal = empresaPrincipal.Pais
            equipamento.DocumentoEmpresaPrincipal = empresaPrincipal.Documento
            ' The numeric type is turned into the model text by the ListaEquipamentosDisponiveis
            ' instance created above.
            equipamento.Modelo = equipamentos.RetornaMarca(CInt(reg("tipo")), False, False)
            equipamento.Quantidade = CInt(reg("c"))
            _dadosEquipamento.Add(equipamento)
        Next

    End Sub

    ''' <summary>
    ''' Copies only the answer fields from the caller's object into a new instance and fills the
    ''' identity fields itself; with no company it leaves _dadosPesquisa untouched.
    ''' </summary>
    Public Sub MontarDadosPesquisaSatisfacao(respostaPesquisa As DadosPesquisaSatisfacao)
        Dim empresaPrincipal = RetornarDocumentoPaisEmpresaPrincipal()

        If empresaPrincipal Is Nothing Then
            Return
        End If

        _dadosPesquisa = New DadosPesquisaSatisfacao
        _dadosPesquisa.Software = RetornarCodigoSistema(_sessao)
        _dadosPesquisa.PaisEmpresaPrincipal = empresaPrincipal.Pais
        _dadosPesquisa.DocumentoEmpresaPrincipal = empresaPrincipal.Documento
        _dadosPesquisa.SatisfacaoSoftware = respostaPesquisa.SatisfacaoSoftware
        _dadosPesquisa.SatisfacaoEquipamentos = respostaPesquisa.SatisfacaoEquipamentos
        _dadosPesquisa.Observacoes = respostaPesquisa.Observacoes
        _dadosPesquisa.Nome = respostaPesquisa.Nome
        _dadosPesquisa.Email = respostaPesquisa.Email

    End Sub

    ''' <summary>
    ''' The company request must succeed before any device request is tried, and all device requests
    ''' before the survey; failures are not reported to the caller.
    ''' </summary>
    Private Sub EnviarDados()
        If Not EnviarDadosEmpresa() Then
            Return
        End If

        If Not EnviarDadosEquipamento() Then
            Return
        End If

        If _dadosPesquisa IsNot Nothing Then
            If Not EnviarDadosPesquisaSatisfacao() Then
                Return
            End If
        End If
    End Sub

    Private Function EnviarDadosEmpresa() As Boolean
        Dim dadosParaEnviar = New List(Of KeyValuePair(Of String, String))
        ' The enum value goes through implicit conversion to its numeric text, here "0".
        dadosParaEnviar.Add(New KeyValuePair(Of String, String)("tipo", TipoDados.Empresa))
        dadosParaEnviar.Add(New KeyValuePair(Of String, String)("software", _dadosEmpresa.Software))
        dadosParaEnviar.Add(New KeyValuePair(Of String, String)("quantidade_acessos", _dadosEmpresa.QuantidadeAcessos.ToString))
        dadosParaEnviar.Add(New KeyValuePair(Of String, String)("versao_atual", _dadosEmpresa.VersaoAtual))
        dadosParaEnviar.Add(New KeyValuePair(Of String, String)("quantidade_funcionarios", _dadosEmpresa.QuantidadeFuncionarios.ToString))
        dadosParaEnviar.Add(New KeyValuePair(Of String, String)("total_equipamentos", _dadosEmpresa.QuantidadeEquipamentos.ToString))
        dadosParaEnviar.Add(New KeyValuePair(Of String, String)("tipo_banco_dados", _dadosEmpresa.TipoBanco.ToString))
        dadosParaEnviar.Add(New KeyValuePair(Of String, String)("versao_banco_dados", _dadosEmpresa.VersaoBanco))
        dadosParaEnviar.Add(New KeyValuePair(Of String, String)("quantidade_batidas", _dadosEmpresa.QuantidadeBatidas.ToString))
        dadosParaEnviar.Add(New KeyValuePair(Of String, String)("eh_principal", _dadosEmpresa.Principal.ToString))
        dadosParaEnviar.Add(New KeyValuePair(Of String, String)("pais_empresa", _dadosEmpresa.Pais))
        dadosParaEnviar.Add(New KeyValuePair(Of String, String)("documento", _dadosEmpresa.Cnpj))
        dadosParaEnviar.Add(New KeyValuePair(Of String, String)("nome", _dadosEmpresa.Nome))
        dadosParaEnviar.Add(New KeyValuePair(Of String, String)("inscricao", _dadosEmpresa.Inscricao))
        dadosParaEnviar.Add(New KeyValuePair(Of String, String)("responsavel_nome", _dadosEmpresa.ResponsavelNome))
        dadosParaEnviar.Add(New KeyValuePair(Of String, String)("responsavel_cargo", _dadosEmpresa.ResponsavelCargo))
        dadosParaEnviar.Add(New KeyValuePair(Of String, String)("endereco", _dadosEmpresa.Endereco))
        dadosParaEnviar.Add(New KeyValuePair(Of String, String)("bairro", _dadosEmpresa.Bairro))
        dadosParaEnviar.Add(New KeyValuePair(Of String, String)("cidade", _dadosEmpresa.Cidade))
        dadosParaEnviar.Add(New KeyValuePair(Of String, String)("cep", _dadosEmpresa.Cep))
        dadosParaEnviar.Add(New KeyValuePair(Of String, String)("estado", _dadosEmpresa.Estado))
        dadosParaEnviar.Add(New KeyValuePair(Of String, String)("telefone", _dadosEmpresa.Telefone))
        dadosParaEnviar.Add(New KeyValuePair(Of String, String)("fax", _dadosEmpresa.Fax))

        Return EnviarRequisicao(dadosParaEnviar)
    End Function

    Private Function EnviarDadosEquipamento() As Boolean
        ' Each model is posted separately; the loop stops at the first failed request, and an
        ' empty list returns True.
        For i = 0 To _dadosEquipamento.Count - 1
            Dim dadosParaEnviar = New List(Of KeyValuePair(Of String, String))
            dadosParaEnviar.Add(New KeyValuePair(Of String, String)("tipo", TipoDados.Equipamento))
            dadosParaEnviar.Add(New KeyValuePair(Of String, String)("software", _dadosEquipamento(i).Software))
            dadosParaEnviar.Add(New KeyValuePair(Of String, String)("pais_empresa_principal", _dadosEquipamento(i).PaisEmpresaPrincipal))
            dadosParaEnviar.Add(New KeyValuePair(Of String, String)("documento_empresa_principal", _dadosEquipamento(i).DocumentoEmpresaPrincipal))
            dadosParaEnviar.Add(New KeyValuePair(Of String, String)("modelo", _dadosEquipamento(i).Modelo))
            dadosParaEnviar.Add(New KeyValuePair(Of String, String)("quantidade", _dadosEquipamento(i).Quantidade.ToString))
            Dim resultado = EnviarRequisicao(dadosParaEnviar)

            If resultado = False Then
                Return resultado
            End If
        Next

        Return True
    End Function

    Private Function EnviarDadosPesquisaSatisfacao() As Boolean
        Dim dadosParaEnviar = New List(Of KeyValuePair(Of String, String))
        dadosParaEnviar.Add(New KeyValuePair(Of String, String)("tipo", TipoDados.Pesquisa))
        dadosParaEnviar.Add(New KeyValuePair(Of String, String)("software", _dadosPesquisa.Software))
        dadosParaEnviar.Add(New KeyValuePair(Of String, String)("pais_empresa_principal", _dadosPesquisa.PaisEmpresaPrincipal))
        dadosParaEnviar.Add(New KeyValuePair(Of String, String)("documento_empresa_principal", _dadosPesquisa.DocumentoEmpresaPrincipal))
        dadosParaEnviar.Add(New KeyValuePair(Of String, String)("satisfacao_software", _dadosPesquisa.SatisfacaoSoftware.ToString))
        dadosParaEnviar.Add(New KeyValuePair(Of String, String)("satisfacao_equipamentos", _dadosPesquisa.SatisfacaoEquipamentos.ToString))
        dadosParaEnviar.Add(New KeyValuePair(Of String, String)("observacoes", _dadosPesquisa.Observacoes))
        dadosParaEnviar.Add(New KeyValuePair(Of String, String)("nome", _dadosPesquisa.Nome))
        dadosParaEnviar.Add(New KeyValuePair(Of String, String)("email", _dadosPesquisa.Email))

        Return EnviarRequisicao(dadosParaEnviar)
    End Function

    Private Function EnviarRequisicao(valores As List(Of KeyValuePair(Of String, String))) As Boolean
        ' A new HttpClient is created and disposed for every request.
        Using client As New HttpClient()
            Dim resultado As HttpResponseMessage
            Dim conteudo As FormUrlEncodedContent
            conteudo = New FormUrlEncodedContent(valores)
            ' The endpoint can be overridden through the EnviarDadosEndereco setting; an empty
            ' value selects the built-in address.
            Dim endereco As String = _sessao.LerConfig("EnviarDadosEndereco")
            If endereco = "" Then endereco = "https://www.coleta-dados.example/ws_so/GravaDC.aspx?encoding=utf8"
            ' The call blocks on .Result, so network errors surface as an AggregateException that
            ' propagates out of EnviarDados to the public caller.
            resultado = client.PostAsync(endereco, conteudo).Result

            If resultado.IsSuccessStatusCode Then
                Dim conteudoRetorno As String = resultado.Content.ReadAsStringAsync.Result
                Dim retorno As Integer = 0
                ' Only a reply body of exactly an integer 0 counts as success: "0" gives True,
                ' while "1", an empty body or any non-numeric text gives False.
                If Int32.TryParse(conteudoRetorno, retorno) AndAlso retorno = 0 Then
                    Return True
                End If

            End If
        End Using

        Return False
    End Function

    ''' <summary>
    ''' Finds the company with the smallest id and returns its document and country, or Nothing when
    ''' that id has no row.
    ''' </summary>
    Private Function RetornarDocumentoPaisEmpresaPrincipal() As DocumentoEmpresa
        Dim documento As New DocumentoEmpresa()
        Dim tabela As New DataTable

        tabela = _bancoDeDados.RetornaTabela("select min(id) as id from empresas", 0)
        ' When empresas is empty, MIN returns NULL and ToString gives "", which Val turns into 0
        ' below, so the lookup finds no row and the method returns Nothing.
        Dim id As String = tabela.Rows(0)!id.ToString

        ' CLng(Val(id)) turns the id text into a whole number before it is put into the query, so
        ' a min id of 3 gives "where id = 3".
        tabela = _bancoDeDados.RetornaTabela("select pais, cnpj from empresas where id = " & CLng(Val(id)).ToString, 0)

        If tabela.Rows.Count > 0 Then
            documento.Documento = tabela.Rows(0).Item("cnpj").ToString
            ' A NULL country falls back to RetornaPais, matching MontarDadosEmpresa.
            If IsDBNull(tabela.Rows(0).Item("pais")) Then
                documento.Pais = RetornaPais()
            Else
                documento.Pais = tabela.Rows(0).Item("pais").ToString
            End If

            Return documento
        End If

        Return Nothing
    End Function

End Class
