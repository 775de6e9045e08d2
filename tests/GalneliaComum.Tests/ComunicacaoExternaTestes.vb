''' <summary>
''' E-mail, SMS, usage statistics, support prompt and satisfaction survey, each against the
''' stand-in server the test starts on 127.0.0.1 and points the settings at.
''' </summary>
Public Class ComunicacaoExternaTestes

    ''' <summary>
    ''' Adds company 1. The registration statistics and the survey read its document and country,
    ''' both checked later.
    ''' </summary>
    Private Shared Function SessaoComEmpresa() As Sessao
        Dim s = NovaSessao()
        ' Valor is used here only to run the insert; its result is ignored.
        Valor(s, "INSERT INTO empresas (id, cnpj, nome, pais) VALUES (1, '12.345.678/0001-99', 'Academia Teste', 'Brasil')")
        Return s
    End Function

    <Fact>
    Public Sub Email_entregue_ao_servidor_SMTP_das_configuracoes()
        Using smtp As New ServidorSMTP()
            Dim s = NovaSessao()
            s.SalvarConfig("Email_Servidor_SMTP", "127.0.0.1")
            s.SalvarConfig("Email_Porta_SMTP", smtp.Porta.ToString)
            s.SalvarConfig("Email_Endereco_Origem", "sistema@galnelia.test")
            s.SalvarConfig("Email_Credencial_Usuario", "usuario")
            s.SalvarConfig("Email_Credencial_Senha", "senha")
            Dim emails As New Emails(s)

            ' The first e-mail has one recipient and no attachments. The second has two
            ' recipients, one attachment stream, and True, which sends the body as text/html.
            emails.Enviar("a@galnelia.test", "Aviso", "Texto simples", Nothing)
            emails.Enviar(New List(Of String) From {"b@galnelia.test", "c@galnelia.test"}, "Relatorio", "<b>Anexo</b>",
                          {New MemoryStream(Text.Encoding.ASCII.GetBytes("conteudo"))}, True)
            ' An empty recipient sends nothing. Only two messages reach the server, and the error
            ' text goes to Log-Erros.txt in CaminhoApp.
            emails.Enviar("", "Aviso", "Sem destino", Nothing)

            Assert.Equal(2, smtp.Mensagens.Count)
            Assert.Equal("sistema@galnelia.test", smtp.Mensagens(0).Remetente)
            Assert.Equal("usuario", smtp.Mensagens(0).Usuario)
            Assert.Equal({"a@galnelia.test"}, smtp.Mensagens(0).Destinatarios)
            Assert.Contains("Subject: Aviso", smtp.Mensagens(0).Texto)
            Assert.Equal({"b@galnelia.test", "c@galnelia.test"}, smtp.Mensagens(1).Destinatarios)
            Assert.Contains("text/html", smtp.Mensagens(1).Texto)
            ' The attachment arrives base64-encoded inside the message text.
            Assert.Contains(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("conteudo")), smtp.Mensagens(1).Texto)
            Assert.Contains("enviar e-mail para a pessoa", File.ReadAllText(Path.Combine(s.CaminhoApp, "Log-Erros.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub SMS_enviado_e_lista_de_recebidos_lida_no_gateway()
        Using gateway As New GatewaySMS("conta1", "codigo1")
            Dim s = NovaSessao()
            s.SalvarConfig("HumamSMSEndereco", gateway.Endereco & "GatewayIntegration/msgSms.do")
            s.SalvarConfig("HumamSMSConta", "conta1")
            s.SalvarConfig("HumamSMSSenha", "codigo1")
            ' The default area code is prefixed: "98765-4321" loses its dash and goes out as
            ' "5511987654321".
            s.SalvarConfig("HumamSMSDDDPadrao", "11")
            gateway.Recebidas.Add("5511912345678;Recebido")

            Dim retorno = SMSHumam.EnviaSMS(s, New SMSHumam.stuSMSHUMAM With {.Mensagem = "Mensalidade à vencer", .NCelular = "98765-4321"})

            Assert.Equal("Mensagem Salva com Sucesso", retorno)
            Assert.Equal("5511987654321", gateway.Enviadas(0)("to"))
            ' The accent is stripped before sending, so "à" arrives as "a".
            Assert.Equal("Mensalidade a vencer", gateway.Enviadas(0)("msg"))
            ' RecebeListaSMS returns the gateway's text as it is: a status line, then one line per
            ' received message.
            Assert.Equal("300 - Received messages found" & vbLf & "5511912345678;Recebido", SMSHumam.RecebeListaSMS(s))
        End Using
    End Sub

    <Fact>
    Public Sub SMS_recusado_pelo_gateway_devolve_a_mensagem_de_erro()
        Dim s = NovaSessao()
        Dim sms As New SMSHumam.stuSMSHUMAM With {.Mensagem = "Teste", .NCelular = "11987654321"}
        Using gateway As New GatewaySMS("conta1", "codigo1")
            s.SalvarConfig("HumamSMSEndereco", gateway.Endereco)
            s.SalvarConfig("HumamSMSConta", "conta1")
            ' With a wrong password, the gateway's refusal becomes "Erro de Autenticação" and no
            ' message is recorded as sent.
            s.SalvarConfig("HumamSMSSenha", "errada")
            Assert.Equal("Erro de Autenticação", SMSHumam.EnviaSMS(s, sms))
            Assert.Empty(gateway.Enviadas)
        End Using
        Using site As New SiteGalnelia()
            ' An answer shorter than a code is reported as not saved.
            s.SalvarConfig("HumamSMSEndereco", site.Endereco & "ws_so/GravaDC.aspx")
            Assert.Equal("Mensagem não foi Salva: 1", SMSHumam.EnviaSMS(s, sms))
        End Using
    End Sub

    <Fact>
    Public Sub Estatisticas_de_registro_e_pesquisa_postadas_ao_coletor()
        Using site As New SiteGalnelia()
            Dim s = SessaoComEmpresa()
            ' Before any statistics are sent, the system does not count as registered.
            Assert.False(s.TestaRegistroSistema())
            Valor(s, "INSERT INTO pessoas (id, nome) VALUES (1, 'Ana')")
            ' Adds two equipments of tipo 5 and one of tipo 19. They come back grouped per model,
            ' as "Topdata:2 Galnelia:1".
            Valor(s, "INSERT INTO equipamentos (descricao, tipo) VALUES ('A', 5)")
            Valor(s, "INSERT INTO equipamentos (descricao, tipo) VALUES ('B', 5)")
            Valor(s, "INSERT INTO equipamentos (descricao, tipo) VALUES ('C', 19)")
            s.SalvarConfig("EnviarDadosEndereco", site.Endereco & "ws_so/GravaDC.aspx?encoding=utf8")

            Call New EnviarDadosSoftware(s, "5.1").EnviarDadosRegistro()

            ' Sending the registration posts one tipo "0" record with the totals (1 person, 3
            ' equipments), then one tipo "1" record per model.
            Assert.Equal({"0", "1", "1"}, site.Registros.Select(Function(r) r("tipo")))
            Assert.Equal("1", site.Registros(0)("quantidade_funcionarios"))
            Assert.Equal("3", site.Registros(0)("total_equipamentos"))
            Assert.Equal("1", site.Registros(0)("quantidade_acessos"))
            Assert.Equal("12.345.678/0001-99", site.Registros(0)("documento"))
            Assert.Equal("Topdata:2 Galnelia:1", String.Join(" ", site.Registros.Skip(1).Select(Function(r) r("modelo") & ":" & r("quantidade"))))

            site.Registros.Clear()
            ' The survey posts the registration records again and appends a tipo "2" record, which
            ' carries the rating and the company's country.
            Call New EnviarDadosSoftware(s, "5.1").EnviarDadosPesquisa(New EnviarDadosSoftware.DadosPesquisaSatisfacao With {.SatisfacaoSoftware = 9, .Nome = "Ana"})

            Assert.Equal({"0", "1", "1", "2"}, site.Registros.Select(Function(r) r("tipo")))
            Assert.Equal("9", site.Registros(3)("satisfacao_software"))
            Assert.Equal("Brasil", site.Registros(3)("pais_empresa_principal"))
        End Using
    End Sub

    <Fact>
    Public Sub Aviso_de_suporte_30_dias_apos_o_registro()
        Dim s = NovaSessao()
        Dim suporte As New SuporteUsuario(s)
        ' At 29 days after registration no support notice is shown; at 30 days it is. Once
        ' UsuarioObteveSuporte is "True", the notice is suppressed again.
        s.SalvarConfig("DataRegistroSistema", Now.AddDays(-29).ToShortDateString)
        Assert.False(suporte.DeveExibirAvisoSuporte())
        s.SalvarConfig("DataRegistroSistema", Now.AddDays(-30).ToShortDateString)
        Assert.True(suporte.DeveExibirAvisoSuporte())
        s.SalvarConfig("UsuarioObteveSuporte", "True")
        Assert.False(suporte.DeveExibirAvisoSuporte())
    End Sub

    <Fact>
    Public Sub Sistema_nao_registrado_nao_marca_registro_nem_faz_pesquisa()
        Using site As New SiteGalnelia()
            Dim s = NovaSessao()
            Assert.False(s.TestaRegistroSistema())
            s.SalvarConfig("EnderecoTesteInternet", site.Endereco)

            ' On an unregistered system no notice is shown, and DataRegistroSistema stays empty.
            Assert.False(New SuporteUsuario(s).DeveExibirAvisoSuporte())
            Assert.Equal("", s.LerConfig("DataRegistroSistema"))

            Dim antiga As String = Now.AddDays(-100).ToString("dd/MM/yyyy")
            s.SalvarConfig("DataPesquisaSatisfacao", antiga)
            ' .Result blocks until the Task ends. On an unregistered system it answers False,
            ' keeps the old survey date and requests no page from the site.
            Assert.False(New PesquisaSatisfacao().DeveRealizarPesquisaSatisfacao(s).Result)
            Assert.Equal(antiga, s.LerConfig("DataPesquisaSatisfacao"))
            Assert.Empty(site.Paginas)
        End Using
    End Sub

    <Fact>
    Public Sub Pesquisa_de_satisfacao_primeira_verificacao_grava_a_data()
        Dim s = NovaSessao()
        ' On the first check no survey date exists yet. The answer is False, and today's date is
        ' stored in dd/MM/yyyy.
        Assert.False(New PesquisaSatisfacao().DeveRealizarPesquisaSatisfacao(s).Result)
        Assert.Equal(Now.ToString("dd/MM/yyyy"), s.LerConfig("DataPesquisaSatisfacao"))
    End Sub

End Class
