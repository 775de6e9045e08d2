Imports System.Collections.Concurrent
Imports COMUNIC_IP_RealTime

''' <summary>
''' The Madis2701 driver against the component stand-in (stubs/COMUNIC_IP_RealTime.vb), whose
''' answers come as events on other threads. Each test has its own clock at a loopback address.
''' </summary>
Public Class Madis2701Testes

    ''' <summary>
    ''' The last address part handed out is shared by every test in the class. It is advanced
    ''' atomically, so parallel tests never get the same clock; the first call gets 11.
    ''' </summary>
    Private Shared _ultimo As Integer = 10

    Private Shared Function NovoRelogio(ByRef equip As Equipamentos.stuEQUIPAMENTO) As RelogioMadis
        Dim ip = "127.0.1." & Threading.Interlocked.Increment(_ultimo)
        Dim relogio As New RelogioMadis
        ' The clock registry is used from several threads, so writes are made under its lock. The
        ' equipment below points at this clock by the same IP.
        SyncLock COMUNIC_IP_RT.Relogios
            COMUNIC_IP_RT.Relogios(ip) = relogio
        End SyncLock
        ' The equipment is returned through ByRef, so one call gives the test both the clock and
        ' the device record that reaches it.
        equip = New Equipamentos.stuEQUIPAMENTO With {.ID = 6, .Codigo = "3", .IP = ip}
        Return relogio
    End Function

    <Fact>
    Public Sub Configuracao_e_data_hora_vao_ao_relogio_e_sem_relogio_falham()
        Dim equip As Equipamentos.stuEQUIPAMENTO = Nothing
        Dim relogio = NovoRelogio(equip)
        Dim madis As New Madis2701(NovaSessao())
        equip.Config = New Madis2701.Configuracoes With {.QuantidadeDigitos = 8, .TipoAcionamento = Madis2701.TipoDeAcionamento.CatracaEntrada, .TempoAcionamento = 5,
                                                         .TipoLiberacaoSaida = Madis2701.TipoDeLiberacao.Bloquear, .SentidoGiro = Madis2701.TipoDeSentido.Horario}.ToString()
        ' The settings round-trip through their string form: parsing the output of ToString
        ' restores the digit count.
        Assert.Equal(8, New Madis2701.Configuracoes(equip.Config).QuantidadeDigitos)

        ' The clock answers before the command returns: the wait must still see it.
        Dim chamada = Task.Run(Function() madis.EnviaConfiguracoes(equip).ErroComunicacao Or madis.EnviaDataHora(equip).ErroComunicacao)
        Assert.True(chamada.Wait(10000))
        Assert.False(chamada.Result)
        ' The digit count and the time come first, followed by three numbers for the enum options,
        ' all separated by semicolons.
        Assert.Equal("8;5;0;1;1", relogio.Configuracoes(0))
        ' The clock's time only has to fall within five seconds of now, which allows for the
        ' thread delay.
        Assert.InRange((Now - relogio.DataHora).TotalSeconds, 0, 5)

        ' No clock is registered at this IP, so the send fails with the connection message.
        equip.IP = "127.0.0.254"
        Assert.Equal("Falha ao conectar com o equipamento", madis.EnviaDataHora(equip).MensagemErro)
    End Sub

    <Fact>
    Public Sub Lista_leva_ativos_e_desligados_com_acesso()
        Dim s = NovaSessao()
        Dim equip As Equipamentos.stuEQUIPAMENTO = Nothing
        Dim relogio = NovoRelogio(equip)
        ' A code already in the clock is expected to be replaced, not kept, by the next send.
        relogio.Lista.Add("99")
        Cria_Database(s).RetornaTabela("insert into pessoas (id, nome, n_identificador, estado, horario_id) values " &
                                       "(1, 'A', '0012', 0, 1), (2, 'B', '13', 3, 2), (3, 'C', '14', 3, 1), (4, 'D', '15', 1, 1)")
        Dim madis As New Madis2701(s)
        Dim mensagens As New List(Of String)
        AddHandler madis.Mensagem, Sub(texto) mensagens.Add(texto)

        Assert.False(madis.EnviarPessoas(equip).ErroComunicacao)
        ' The leading zeros of 0012 survive, so identifiers travel as text.
        Assert.Equal({"0012", "13"}, relogio.Lista.ToArray())
        Assert.Contains("...2 pessoas enviadas.", mensagens)

        Cria_Database(s).RetornaTabela("update pessoas set n_identificador = '12345678901234567' where id = 2")
        ' A 17-digit identifier makes the whole send fail. The clock list then stays exactly as
        ' the previous send left it.
        Assert.StartsWith("Não foi possível enviar a lista de pessoas", madis.EnviarPessoas(equip).MensagemErro)
        Assert.Equal({"0012", "13"}, relogio.Lista.ToArray())
    End Sub

    <Fact>
    Public Sub Registros_guardados_no_relogio_sao_coletados()
        Dim equip As Equipamentos.stuEQUIPAMENTO = Nothing
        Dim relogio = NovoRelogio(equip)
        relogio.Registros.Add(New RegistroMadis With {.Cracha = "000123", .Tipo = TipoRegistro.Saida, .Funcao = 2, .DataHora = #3/4/2024 8:09:10 AM#})
        relogio.Registros.Add(New RegistroMadis With {.Cracha = "000124", .Tipo = TipoRegistro.Entrada, .DataHora = #3/4/2024 8:10:00 AM#})
        Dim madis As New Madis2701(NovaSessao())
        Dim mensagens As New List(Of String)
        AddHandler madis.Mensagem, Sub(texto) mensagens.Add(texto)

        Assert.False(madis.RecebeRegistrosOffline(equip).ErroComunicacao)
        Dim lista = madis.RetornaListaDadosOffline()
        ' Badges are stored zero-padded on the clock and come back without the leading zeros.
        Assert.Equal({"123", "124"}, lista.Select(Function(r) r.Matricula).ToArray())
        ' Each record's moment is split in two: Data holds only the date part, and Hora holds the
        ' time as hh:mm:ss text.
        Assert.Equal(#3/4/2024#, lista(0).Data)
        Assert.Equal("08:09:10", lista(0).Hora)
        Assert.Equal(TiposRegistroAcesso.Saida, lista(0).TipoRegistro)
        Assert.Equal(2, lista(0).Funcao)
        Assert.Equal(TiposRegistroAcesso.Entrada, lista(1).TipoRegistro)
        Assert.Equal({"2 registros recebidos"}, mensagens)
        ' Collecting the records empties the clock's store.
        Assert.Empty(relogio.Registros)
    End Sub

    <Fact>
    Public Sub Online_pergunta_ao_host_responde_e_avisa_giro()
        Dim equip As Equipamentos.stuEQUIPAMENTO = Nothing
        Dim relogio = NovoRelogio(equip)
        Dim madis As New Madis2701(NovaSessao())
        Dim online As IEquipamentoOnline = madis
        ' The events fire on other threads, so their results go into concurrent queues.
        Dim registros As New ConcurrentQueue(Of DadosRegistroOnline), giros As New ConcurrentQueue(Of DadosRegistroGiro), estados As New ConcurrentQueue(Of Boolean)
        AddHandler online.RegistroOnline, Sub(e, d) registros.Enqueue(d)
        AddHandler online.GirouBraco, Sub(e, d) giros.Enqueue(d)
        AddHandler online.EstadoComunicacaoOnline, Sub(e, conectado) estados.Enqueue(conectado)

        online.IniciarOnline(equip)
        ' The test waits for the connection-state event before passing a badge, so the badge is
        ' not read before the link is up.
        Esperar(Function() estados.Count > 0)
        relogio.PassarCracha("000123", TipoRegistro.Saida)
        Esperar(Function() registros.Count > 0)
        online.ResponderOnline(New stuRESPOSTA_ONLINE With {.Liberacao = TiposRespostaOnline.AmbosOsLados, .Mensagem = "BEM VINDO  JOAO SILVA"})
        online.ResponderOnline(New stuRESPOSTA_ONLINE With {.Liberacao = TiposRespostaOnline.Negado, .Mensagem = CentralizaTexto("ACESSO  NEGADO", 16) & "FORA DE HORARIO "})
        relogio.Girar("000123", TipoRegistro.Saida)
        Esperar(Function() giros.Count > 0)
        online.Finalizar()

        Assert.Equal("123", registros.Single().Matricula)
        Assert.True(registros.Single().EhSaida)
        ' Each answer is kept as a granted flag, a side and 16 characters of text. The
        ' 21-character welcome keeps its first 16 characters, while the denied answer keeps the
        ' part after its centred 16-character first line.
        Assert.Equal({"True;Ambos;BEM VINDO  JOAO ", "False;0;FORA DE HORARIO "}, relogio.Respostas.ToArray())
        Assert.True(giros.Single().EhSaida)
        ' EquipamentoId comes from the equipment handed to IniciarOnline.
        Assert.Equal(6, online.EquipamentoId)
        Assert.True(estados.First())
    End Sub

End Class
