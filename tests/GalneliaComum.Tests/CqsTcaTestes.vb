Imports System.Collections.Concurrent

''' <summary>
''' The CqsTca driver through the native TCA stand-in (libTCA.so) against the controller stand-in.
''' The native line is one per process, so these run one after the other (one class).
''' </summary>
Public Class CqsTcaTestes

    ''' <summary>
    ''' A controller packet: type and complement characters, then 14 bytes given as the hex digits
    ''' the driver reads back (matricula, day month year, hour minute second, direction).
    ''' </summary>
    Private Shared Function Pacote(tipo As Char, complemento As Char, hex As String) As Byte()
        ' The two characters become their ASCII codes. Each pair of hex digits then becomes one
        ' byte, so 28 digits give 14 bytes. For example, "…1234 150324 102030 31" is read back as
        ' matricula 00000000001234, 15/03/2024 10:20:30, with the last byte 31 giving an exit.
        Return {CByte(Asc(tipo)), CByte(Asc(complemento))}.Concat(Enumerable.Range(0, 14).Select(Function(i) Convert.ToByte(hex.Substring(2 * i, 2), 16))).ToArray()
    End Function

    Private Shared Function NovoCqs(ByRef s As Sessao) As CqsTca
        s = NovaSessao()
        ' The native library is copied into the session folder as TCA.dll, where the driver opens
        ' it.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "libTCA.so"), s.CaminhoApp & "TCA.dll")
        Return New CqsTca(s)
    End Function

    Private Shared Function Equip(controladora As ControladoraTCA) As Equipamentos.stuEQUIPAMENTO
        ' PortaCOM is derived from the controller's TCP port. For example, port 30002 gives
        ' PortaCOM 3.
        Return New Equipamentos.stuEQUIPAMENTO With {.ID = 4, .Codigo = "1", .PortaCOM = CShort(controladora.Porta - 30000 + 1)}
    End Function

    <Fact>
    Public Sub Online_entrega_leitura_e_giro_e_envia_respostas()
        Dim s As Sessao = Nothing
        Dim cqs = NovoCqs(s)
        Dim controladora As New ControladoraTCA
        Dim acessos As New ConcurrentQueue(Of CqsTca.DadosAcesso), giros As New ConcurrentQueue(Of CqsTca.DadosGiro), estados As New ConcurrentQueue(Of Boolean)
        AddHandler cqs.RecebeuDadosOnline, Sub(d) acessos.Enqueue(d)
        AddHandler cqs.GirouBracoCatraca, Sub(d) giros.Enqueue(d)
        AddHandler cqs.AlterouEstadoOnline, Sub(conectado, id) estados.Enqueue(conectado)
        ' A reading is queued first, then a type "3" packet that is all zeros. The turn event
        ' reported for that second packet still carries matricula 1234 and direction "S", taken
        ' from the reading before it.
        controladora.Pacotes.Enqueue(Pacote("1"c, "2"c, "0000000000123415032410203031"))
        controladora.Pacotes.Enqueue(Pacote("3"c, "g"c, "0000000000000000000000000000"))

        cqs.AdicionarEquipamento(Equip(controladora))
        cqs.IniciarOnline()
        ' Esperar's result is not asserted here; the assertions below check what arrived.
        Esperar(Function() giros.Count = 1)
        ' The recorded command keeps only the first 16 characters of the message, and the time of
        ' 12 goes out as 9. A denial is sent as an "N" command carrying the full message.
        cqs.EnviarRespostaOnline(New stuRESPOSTA_ONLINE With {.Liberacao = TiposRespostaOnline.Saida, .Mensagem = "BOA NOITE E ATE AMANHA", .TempoMensagem = 12}, "1")
        cqs.EnviarRespostaOnline(New stuRESPOSTA_ONLINE With {.Liberacao = TiposRespostaOnline.Negado, .Mensagem = "BLOQUEADO"}, "1")
        cqs.FinalizarOnline()

        Dim acesso = acessos.Single()
        Assert.Equal("00000000001234", acesso.Matricula)
        Assert.Equal(#3/15/2024 10:20:30 AM#, acesso.DataHora)
        Assert.True(acesso.SentidoSaida)
        Assert.Equal(CqsTca.TipoComplemento.PassagemDoCartaoNaDirecao2, acesso.Complemento)
        Assert.Equal(4, acesso.EquipamentoID)
        Assert.Equal("00000000001234", giros.Single().Matricula)
        Assert.Equal("S"c, giros.Single().Sentido)
        Assert.Equal({"A 1 2 9 BOA NOITE E ATE ", "N 1 BLOQUEADO"}, controladora.Comandos.ToArray())
        ' The connection state is reported once when it comes up and once when FinalizarOnline
        ' stops it.
        Assert.Equal({True, False}, estados.ToArray())
        controladora.Parar()
    End Sub

    <Fact>
    Public Sub Pacotes_de_tempo_esgotado_ou_matricula_invalida_sao_confirmados_sem_evento()
        Dim s As Sessao = Nothing
        Dim cqs = NovoCqs(s)
        Dim controladora As New ControladoraTCA
        Dim acessos As New ConcurrentQueue(Of CqsTca.DadosAcesso)
        AddHandler cqs.RecebeuDadosOnline, Sub(d) acessos.Enqueue(d)
        ' Type "4", type "X" and a matricula containing hex letters raise no event. Type "5" with
        ' complement "E" (keyboard entry) and type "7" (biometric) each raise one. The
        ' controller's queue still empties, so every packet was read.
        controladora.Pacotes.Enqueue(Pacote("4"c, "1"c, "0000000000123415032410203030"))
        controladora.Pacotes.Enqueue(Pacote("X"c, "1"c, "0000000000123415032410203030"))
        controladora.Pacotes.Enqueue(Pacote("1"c, "1"c, "00000000000ABC15032410203030"))
        controladora.Pacotes.Enqueue(Pacote("5"c, "E"c, "0000000000000715032410203000"))
        controladora.Pacotes.Enqueue(Pacote("7"c, "1"c, "0000000000000815032410203030"))

        cqs.AdicionarEquipamento(Equip(controladora))
        cqs.IniciarOnline()
        Esperar(Function() acessos.Count = 2)
        cqs.FinalizarOnline()

        Assert.Empty(controladora.Pacotes)
        Dim lista = acessos.OrderBy(Function(a) a.Matricula).ToArray()
        Assert.Equal({"00000000000007", "00000000000008"}, lista.Select(Function(a) a.Matricula).ToArray())
        Assert.Equal(TiposPerifericos.Teclado, lista(0).Periferico)
        Assert.Equal(CqsTca.TipoComplemento.DigitacaoNoTecladoParaEntrada, lista(0).Complemento)
        Assert.False(lista(0).SentidoSaida)
        Assert.Equal(TiposPerifericos.Biometria, lista(1).Periferico)
        controladora.Parar()
    End Sub

    <Fact>
    Public Sub Pausa_por_equipamento_retoma_e_queda_da_controladora_e_avisada()
        Dim s As Sessao = Nothing
        Dim cqs = NovoCqs(s)
        Dim controladora As New ControladoraTCA
        Dim acessos As New ConcurrentQueue(Of CqsTca.DadosAcesso), estados As New ConcurrentQueue(Of Boolean)
        AddHandler cqs.RecebeuDadosOnline, Sub(d) acessos.Enqueue(d)
        AddHandler cqs.AlterouEstadoOnline, Sub(conectado, id) estados.Enqueue(conectado)
        cqs.AdicionarEquipamento(Equip(controladora))
        cqs.IniciarOnline()
        Esperar(Function() estados.Count = 1)

        ' FinalizarOnline(4) pauses only equipment 4, and the pause raises no state event. A
        ' packet queued meanwhile gives no access within 500 ms. IniciarOnline resumes the
        ' equipment and delivers that packet.
        cqs.FinalizarOnline(4)
        controladora.Pacotes.Enqueue(Pacote("1"c, "1"c, "0000000000000915032410203030"))
        Threading.Thread.Sleep(500)
        Assert.Empty(acessos)
        cqs.IniciarOnline()
        Esperar(Function() acessos.Count = 1)
        Assert.Single(acessos)

        ' When the controller is switched off, a False is reported, and FinalizarOnline adds
        ' another. The full sequence is start True, resume True, drop False, finish False.
        controladora.Desligada = True
        Esperar(Function() estados.Count = 3)
        cqs.FinalizarOnline()
        Assert.Equal({True, True, False, False}, estados.ToArray())
        controladora.Parar()
    End Sub

    <Fact>
    Public Sub Data_e_hora_vao_a_controladora_e_falhas_sao_informadas()
        Dim s As Sessao = Nothing
        Dim cqs = NovoCqs(s)
        Dim controladora As New ControladoraTCA
        Dim equipamento = Equip(controladora)

        Assert.False(cqs.EnviaDataHora(equipamento).ErroComunicacao)
        ' The date and time reach the controller as "dd/MM/yyyy HH:mm:ss" and lie within 5 seconds
        ' of now.
        Assert.InRange((Now - Date.ParseExact(controladora.DataHora, "dd/MM/yyyy HH:mm:ss", Nothing)).TotalSeconds, 0, 5)

        controladora.Parar()
        ' With the controller stopped, the port cannot be opened. A controller that is switched
        ' off opens but fails to connect, and all its openings are closed again within 5 seconds.
        Assert.Equal("Erro ao abrir porta de comunicação", cqs.EnviaDataHora(equipamento).MensagemErro)
        Dim desligada As New ControladoraTCA With {.Desligada = True}
        Assert.Equal("Falha ao conectar com o equipamento", cqs.EnviaDataHora(Equip(desligada)).MensagemErro)
        Assert.True(Esperar(Function() desligada.Abertas = 0, 5))
        desligada.Parar()

        ' While the online server setting is active, offline communication is refused with a
        ' message starting "Para comunicar offline".
        s.SalvarConfig(CONFIG_ServidorOnline_Ativo, "True")
        Assert.StartsWith("Para comunicar offline", cqs.EnviaDataHora(equipamento).MensagemErro)
    End Sub

End Class
