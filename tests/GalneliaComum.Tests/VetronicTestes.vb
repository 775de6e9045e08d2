Imports System.Collections.Concurrent

''' <summary>
''' The Vetronic driver against the device stand-in (EquipamentoVetronic) and the vendor tools
''' stand-in (stubs/Vetronic), laid in CaminhoApp\Vetronic under the names the driver runs.
''' </summary>
Public Class VetronicTestes

    ''' <summary>
    ''' NovoVetronic gives each test a fresh session, a Vetronic folder holding the tool
    ''' executables, one TCP/IP equipment record pointing at loopback, and a saved configuration
    ''' that carries the port of the given EquipamentoVetronic. The session and equipment come back
    ''' through ByRef, so callers can query the database and pass equip to every driver call.
    ''' </summary>
    Private Shared Function NovoVetronic(ByRef s As Sessao, ByRef equip As Equipamentos.stuEQUIPAMENTO, equipamento As EquipamentoVetronic) As Vetronic
        s = NovaSessao()
        Directory.CreateDirectory(s.CaminhoApp & "Vetronic")
        ' One executable is copied under all three names, so whichever tool the driver starts, the
        ' same program answers. Later, deleting only megaconfig2.exe makes ConfigurarEquipamento
        ' report the tool as not found.
        For Each nome In {"megacomm", "megaconfig2", "megaconfig2.exe"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FerramentasVetronic.exe"), Path.Combine(s.CaminhoApp, "Vetronic", nome))
        Next
        ' The path is rewritten with forward slashes before chmod marks the two extensionless
        ' copies executable. WaitForExit makes sure the mode bits are set before the driver can
        ' launch them.
        Dim pasta = s.CaminhoApp.Replace("\", "/") & "Vetronic/"
        Process.Start("chmod", "+x " & pasta & "megacomm " & pasta & "megaconfig2").WaitForExit()
        equip = New Equipamentos.stuEQUIPAMENTO With {.Codigo = "2", .Descricao = "Vetronic", .IP = "127.0.0.1", .TipoComunicacao = TipoComunicacao.TcpIP, .ControlarGiro = True}
        ' The ID comes from the insert, so the configuration is built and saved afterwards through
        ' SalvaConfig.
        equip.ID = IncluiEquipamento(s, equip)
        ' The fifth field is the port of the EquipamentoVetronic instance. The ";1;0;" part is
        ' what the configuration test expects to turn into ";1;3;".
        equip.Config = "2;1;0;127.0.0.1;" & equipamento.Porta & ";10.0.0.1;255.255.255.0;127.0.0.1;3000"
        Call New Equipamentos(s).SalvaConfig(equip.ID, equip.Config)
        ' The driver is built from the session only; the equipment goes to each call.
        Return New Vetronic(s)
    End Function

    <Fact>
    Public Sub Configuracao_volta_do_megaconfig2_para_o_banco()
        Dim s As Sessao = Nothing, equip As Equipamentos.stuEQUIPAMENTO = Nothing
        Dim equipamento As New EquipamentoVetronic
        Dim vetronic = NovoVetronic(s, equip, equipamento)

        Assert.False(vetronic.ConfigurarEquipamento(equip.ID).ErroComunicacao)
        ' A successful run changes only ";1;0;" into ";1;3;" in the stored configuration. It also
        ' leaves no Configuracao<ID>.cfg file behind, for example Vetronic/Configuracao1.cfg when
        ' the ID is 1.
        Assert.Equal(equip.Config.Replace(";1;0;", ";1;3;"), New Equipamentos(s).RetornaConfig(equip.ID))
        Assert.False(File.Exists(s.CaminhoApp & "Vetronic/Configuracao" & equip.ID & ".cfg"))

        ' Nothing can be read back from the .cfg: the stored configuration stays.
        Directory.CreateDirectory(s.CaminhoApp & "Vetronic/Configuracao" & equip.ID & ".cfg")
        ' A directory now sits where the .cfg would be written, so nothing can be read back. The
        ' call still reports no communication error, and the ";1;3;" value from the first run
        ' stays.
        Assert.False(vetronic.ConfigurarEquipamento(equip.ID).ErroComunicacao)
        Assert.Equal(equip.Config.Replace(";1;0;", ";1;3;"), New Equipamentos(s).RetornaConfig(equip.ID))

        File.Delete(s.CaminhoApp & "Vetronic/megaconfig2.exe")
        Assert.Equal("Arquivo MegaConfig2 não encontrado", vetronic.ConfigurarEquipamento(equip.ID).MensagemErro)
        ' Parar stops the EquipamentoVetronic instance; each test ends this way.
        equipamento.Parar()
    End Sub

    <Fact>
    Public Sub Horarios_e_pessoas_vao_pelo_megacomm()
        Dim s As Sessao = Nothing, equip As Equipamentos.stuEQUIPAMENTO = Nothing
        Dim equipamento As New EquipamentoVetronic
        Dim vetronic = NovoVetronic(s, equip, equipamento)
        Dim banco = Cria_Database(s)
        ' Schedule 5 has two Monday intervals and schedule 9 has one Sunday interval.
        banco.RetornaTabela("insert into horarios (id, nome) values (5, 'Comercial'), (9, 'Noite')")
        banco.RetornaTabela("insert into horarios_itens (horario_id, inicio, fim, seg, ter, qua, qui, sex, sab, dom) values " &
                            "(5, '08:00', '12:00', 1, 0, 0, 0, 0, 0, 0), (5, '13:00', '18:00', 1, 0, 0, 0, 0, 0, 0), (9, '22:00', '23:59', 0, 0, 0, 0, 0, 0, 1)")
        ' Caio has estado 3, and the expected list leaves him out. Davi's own horario_id 1 matches
        ' no inserted schedule, but level 7 maps schedule 9 for this equipment.
        banco.RetornaTabela("insert into pessoas (id, nome, n_identificador, estado, horario_id, nivel_id) values " &
                            "(1, 'Ana', '1234', 0, 5, null), (2, 'Bia', '99', 1, null, null), (3, 'Caio', '15', 3, 5, null), (4, 'Davi', '20', 0, 1, 7)")
        banco.RetornaTabela("insert into niveis_itens (id, nivel_id, horario_id, equipamento_id) values (1, 7, 9, " & equip.ID & ")")
        ' The number '500' belongs to no person, yet it is still sent.
        banco.RetornaTabela("insert into numeros_especiais (numero) values ('99'), ('500')")

        Assert.False(vetronic.EnviarPessoasHorarios(equip).ErroComunicacao)

        Dim vazio = "99:99;99:99;"
        ' Two schedules times seven days gives 14 lines. Schedules are renumbered in id order, so
        ' 5 becomes 1 and 9 becomes 2. Each day line has six start/end slots, and unused slots are
        ' "99:99".
        Assert.Equal(14, equipamento.Horarios.Count)
        Assert.Equal("1;1;" & String.Concat(Enumerable.Repeat(vazio, 6)), equipamento.Horarios(0))
        ' Day 2 of schedule 1 carries the two Monday intervals, and day 1 of schedule 2 carries
        ' the Sunday one. So day 1 is Sunday.
        Assert.Equal("1;2;08:00;12:00;13:00;18:00;" & vazio & vazio & vazio & vazio, equipamento.Horarios(1))
        Assert.Equal("2;1;22:00;23:59;" & String.Concat(Enumerable.Repeat(vazio, 5)), equipamento.Horarios(7))
        Assert.Equal("2;7;" & String.Concat(Enumerable.Repeat(vazio, 6)), equipamento.Horarios(13))
        Dim fixo = ";0;1;0;0;0;0;0;0;0;0;0;"
        ' The field after the fixed block is the renumbered schedule: Davi gets 2 from his level,
        ' Ana gets 1, and Bia and '500' get 0 because they have no schedule.
        Assert.Equal({"20" & fixo & "2;1/1/5;0;1/1/5;0;0;0;1/1;0;1/1;0;", "99" & fixo & "0;1/1/5;0;1/1/5;0;0;0;1/1;0;1/1;0;",
                      "1234" & fixo & "1;1/1/5;0;1/1/5;0;0;0;1/1;0;1/1;0;", "500" & fixo & "0;1/1/5;0;1/1/5;0;0;0;1/1;0;1/1;0;"}, equipamento.Pessoas)
        equipamento.Parar()
    End Sub

    <Fact>
    Public Sub Horarios_demais_ou_identificador_longo_nao_sao_enviados()
        Dim s As Sessao = Nothing, equip As Equipamentos.stuEQUIPAMENTO = Nothing
        Dim equipamento As New EquipamentoVetronic
        Dim vetronic = NovoVetronic(s, equip, equipamento)
        Cria_Database(s).RetornaTabela("insert into pessoas (id, nome, n_identificador, estado) values (1, 'Ana', '12345678901234567', 1)")

        ' A 17-character identifier stops the send with this message prefix, and no person reaches
        ' the device.
        Assert.StartsWith("Não foi possível enviar lista de acesso, Nº Identificador", vetronic.EnviarPessoasHorarios(equip).MensagemErro)
        Assert.Empty(equipamento.Pessoas)

        ' The recursive query inserts schedules 1 through 251. The schedule-count message is
        ' returned even though the long identifier is still stored.
        Cria_Database(s).RetornaTabela("with recursive n(x) as (select 1 union all select x + 1 from n where x < 251) insert into horarios (id) select x from n")
        Assert.Equal("O número de horários cadastrados é maior do que o suportado pelo equipamento", vetronic.EnviarPessoasHorarios(equip).MensagemErro)
        equipamento.Parar()
    End Sub

    <Fact>
    Public Sub Data_e_hora_vao_pelo_megacomm_e_recusa_e_informada()
        Dim s As Sessao = Nothing, equip As Equipamentos.stuEQUIPAMENTO = Nothing
        Dim equipamento As New EquipamentoVetronic
        Dim vetronic = NovoVetronic(s, equip, equipamento)

        ' The clock goes in the device's format whatever this computer's culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Assert.False(vetronic.EnviaDataHora(equip).ErroComunicacao)
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("pt-BR")
        Assert.InRange((Now - Date.ParseExact(equipamento.DataHora, "dd/MM/yy HH:mm:ss", Nothing)).TotalSeconds, 0, 10)

        ' The device's code "9" no longer matches the equipment's Codigo "2", and the driver turns
        ' the refusal into this fixed message.
        equipamento.CodigoEquipamento = "9"
        Assert.Equal("Não foi possível enviar data e hora", vetronic.EnviaDataHora(equip).MensagemErro)
        equipamento.Parar()
    End Sub

    <Fact>
    Public Sub Registros_do_arquivo_do_megacomm_com_tipo_de_leitor_lido_do_equipamento()
        Dim s As Sessao = Nothing, equip As Equipamentos.stuEQUIPAMENTO = Nothing
        Dim equipamento As New EquipamentoVetronic
        Dim vetronic = NovoVetronic(s, equip, equipamento)
        ' Fields are an eight-digit zero-padded identifier, a dd/MM/yyyy date, an HH:mm time, then
        ' further fields. The third record's direction letter is X.
        equipamento.Registros.AddRange({"00001234;05/03/2024;08:09;x;1;E;0", "00000099;05/03/2024;18:00;x;3;S;11", "00000500;06/03/2024;07:00;x;0;X;4"})

        Assert.False(vetronic.RecebeRegistrosOffline(equip).ErroComunicacao)
        Dim lista = vetronic.RetornaListaDadosOffline()
        ' Leading zeros are stripped, so "00001234" becomes "1234".
        Assert.Equal({"1234", "99", "500"}, lista.Select(Function(r) r.Matricula).ToArray())
        Assert.Equal(#3/5/2024#, lista(0).Data)
        ' Times arrive without seconds and come back with ":00".
        Assert.Equal("08:09:00", lista(0).Hora)
        ' Reader types are resolved from the device's answers, as the next test shows with
        ' NaoInformado.
        Assert.Equal({TiposPerifericos.Proximidade, TiposPerifericos.Biometria, TiposPerifericos.Teclado}, lista.Select(Function(r) r.TipoPeriferico).ToArray())
        Assert.Equal({TiposRegistroAcesso.Entrada, TiposRegistroAcesso.Saida, TiposRegistroAcesso.Registro}, lista.Select(Function(r) r.TipoRegistro).ToArray())
        ' Function values 0 and 11 come back as 255, while 4 stays 4.
        Assert.Equal({255, 255, 4}, lista.Select(Function(r) r.Funcao).ToArray())
        Assert.Equal({True, False, True}, lista.Select(Function(r) r.Confirmado).ToArray())
        ' All three records are appended to Batidas.txt, and Registros.txt is removed after a
        ' successful read.
        Assert.Equal(3, File.ReadAllLines(s.CaminhoApp & "Batidas.txt").Length)
        Assert.False(File.Exists(s.CaminhoApp & "Vetronic/Registros.txt"))

        Dim mensagens As New List(Of String)
        AddHandler vetronic.Mensagem, Sub(texto) mensagens.Add(texto)
        Assert.False(vetronic.RecebeRegistrosOffline(equip).ErroComunicacao)
        ' A second download with nothing new is not an error; it raises Mensagem once with this
        ' text.
        Assert.Equal({"Não há registros a receber"}, mensagens)

        ' A line that does not parse fails the download, and the file stays to be read again.
        equipamento.Registros.Add("00000777;05/03/2024;08:09;x;y;E;0")
        Assert.True(vetronic.RecebeRegistrosOffline(equip).ErroComunicacao)
        Assert.True(File.Exists(s.CaminhoApp & "Vetronic/Registros.txt"))
        equipamento.Parar()
    End Sub

    <Fact>
    Public Sub Registros_sao_recebidos_mesmo_sem_tipo_de_leitor()
        Dim s As Sessao = Nothing, equip As Equipamentos.stuEQUIPAMENTO = Nothing
        Dim equipamento As New EquipamentoVetronic With {.DesligarAposColeta = True}
        Dim vetronic = NovoVetronic(s, equip, equipamento)
        equipamento.Registros.Add("00001234;05/03/2024;08:09;x;1;E;0")

        Assert.False(vetronic.RecebeRegistrosOffline(equip).ErroComunicacao)
        ' With DesligarAposColeta set, the record still arrives, but its reader type is
        ' NaoInformado.
        Assert.Equal(TiposPerifericos.NaoInformado, vetronic.RetornaListaDadosOffline().Single().TipoPeriferico)
        Assert.Single(File.ReadAllLines(s.CaminhoApp & "Batidas.txt"))

        ' A device that does not answer one reader-type read: the others are still taken.
        Dim mudo As New EquipamentoVetronic
        ' With the "56" entry gone, the device leaves that read unanswered, yet the record below
        ' still resolves to Proximidade.
        mudo.TiposLeitores.Remove("56")
        ' NovoVetronic runs again, so s and equip are replaced by a new session and equipment
        ' record.
        vetronic = NovoVetronic(s, equip, mudo)
        mudo.Registros.Add("00001234;05/03/2024;08:09;x;1;E;0")
        Assert.False(vetronic.RecebeRegistrosOffline(equip).ErroComunicacao)
        Assert.Equal(TiposPerifericos.Proximidade, vetronic.RetornaListaDadosOffline().Single().TipoPeriferico)
    End Sub

    <Fact>
    Public Sub Online_pede_acesso_responde_avisa_giro_e_coleta_registros()
        Dim s As Sessao = Nothing, equip As Equipamentos.stuEQUIPAMENTO = Nothing
        Dim equipamento As New EquipamentoVetronic
        Dim vetronic = NovoVetronic(s, equip, equipamento)
        ' The handlers may run outside the test thread, so the events are collected in concurrent
        ' queues.
        Dim acessos As New ConcurrentQueue(Of Vetronic.DadosAcesso), giros As New ConcurrentQueue(Of Vetronic.DadosGiro)
        Dim estados As New ConcurrentQueue(Of Boolean), coletas As New ConcurrentQueue(Of String)
        AddHandler vetronic.RegistroOnline, Sub(e, d) acessos.Enqueue(d)
        AddHandler vetronic.GirouBraco, Sub(d) giros.Enqueue(d)
        AddHandler vetronic.MudouEstadoConexao, Sub(e, conectado) estados.Enqueue(conectado)
        AddHandler vetronic.ReceberRegistrosOff, Sub(lista) coletas.Enqueue(String.Join(",", lista.Select(Function(r) r.Matricula)))

        vetronic.IniciarOnline(equip)
        ' Esperar polls until the condition holds. Requests start only after three parameter
        ' reads.
        Esperar(Function() equipamento.LeiturasParametros = 3)
        equipamento.SolicitarAcesso("1234", "I", 2)
        Esperar(Function() acessos.Count = 1)
        ' The expected reply pads the identifier to 16 digits and "BEM VINDO" to 16 characters,
        ' sending L for the Entrada release.
        vetronic.ResponderAcesso(New stuRESPOSTA_ONLINE With {.Liberacao = TiposRespostaOnline.Entrada, .Mensagem = "BEM VINDO"}, "1234")
        equipamento.GirarBraco("E", "1234")
        Esperar(Function() giros.Count = 1)
        equipamento.Registros.Add("00000077;05/03/2024;08:09;x;0;E;0")
        equipamento.AvisarRegistros()
        ' AvisarRegistros makes the online loop download records and raise ReceberRegistrosOff
        ' with "77". The wait also needs at least three connection-state events.
        Esperar(Function() coletas.Count = 1 AndAlso estados.Count >= 3)
        Esperar(Function() equipamento.Respostas.Count = 1)
        vetronic.PararOnline()
        vetronic.FinalizarOnline()

        Assert.Equal("1234", acessos.Single().NIdentificador)
        Assert.False(acessos.Single().Saida)
        Assert.Equal(TiposPerifericos.Mifare, acessos.Single().Periferico)
        Assert.Equal({"0000000000001234;I;L;BEM VINDO       ;3;"}, equipamento.Respostas.ToArray())
        Assert.Equal("E"c, giros.Single().Sentido)
        Assert.Equal({"77"}, coletas.ToArray())
        ' The link is reported up, down, up again, and finally down once online mode has been
        ' stopped.
        Assert.Equal({True, False, True, False}, estados.ToArray())
        equipamento.Parar()
    End Sub

End Class
