Imports zkemkeeper

''' <summary>
''' The TrixZK driver against the terminal stand-in (stubs/zkemkeeper.vb), one terminal per test.
''' </summary>
Public Class TrixZKTestes

    Private Shared _porta As Integer = 14370

    ''' <summary>
    ''' A terminal at 127.0.0.1 on its own port, and the equipment that reaches it.
    ''' </summary>
    Private Shared Function NovoTerminal(ByRef equip As Equipamentos.stuEQUIPAMENTO, Optional faces As Integer = 0) As TerminalZK
        Dim porta = Threading.Interlocked.Increment(_porta)
        Dim terminal As New TerminalZK
        ' The faces value goes into Status(22); the collection test shows that it decides whether
        ' seconds survive in the log times.
        terminal.Status(22) = faces
        ' The registry is shared by every test, so registration is done under a lock.
        SyncLock CZKEM.Terminais
            CZKEM.Terminais("127.0.0.1:" & porta) = terminal
        End SyncLock
        ' Config is backslash-separated, and its sixth field is the port that
        ' RetornaConfig(...).Porta reads back.
        equip = New Equipamentos.stuEQUIPAMENTO With {.ID = 5, .Codigo = "1", .IP = "127.0.0.1", .TipoComunicacao = TipoComunicacao.TcpIP,
                                                     .Config = "2\0\0\0\0\" & porta & "\\"}
        Return terminal
    End Function

    <Fact>
    Public Sub Configuracoes_enviadas_voltam_e_a_nova_chave_passa_a_valer()
        Dim equip As Equipamentos.stuEQUIPAMENTO = Nothing
        Dim terminal = NovoTerminal(equip)
        Dim zk As New TrixZK(NovaSessao())
        Dim porta = zk.RetornaConfig(equip.Config).Porta
        ' Field 7 is the key used to connect and field 8 is the new key to set. Sending "...\\77"
        ' leaves the terminal on 77 and restarts it once, so the read below, with field 7 still
        ' empty, fails.
        equip.Config = "1\5\30\3\2\" & porta & "\\77"

        Assert.False(zk.EnviaConfiguracoes(equip).ErroComunicacao)
        Assert.Equal("1", terminal.Opcoes("DSM"))
        Assert.Equal("2", terminal.Opcoes("LockOn"))
        Assert.Equal(77, terminal.SenhaComunicacao)
        Assert.Equal(1, terminal.Reinicios)

        ' The old key no longer reaches the terminal; the new one does, and reads the options back.
        Dim r = zk.RecebeConfiguracoes(equip)
        Assert.True(r.ErroComunicacao)
        Assert.Equal("Falha ao conectar com o equipamento", r.MensagemErro)
        terminal.Opcoes("ODD") = "9"
        ' Reading with 77 in field 7 rebuilds Config from the terminal's options, with DSM "1" as
        ' the first field and ODD "9" as the second, and it empties field 8.
        equip.Config = "2\0\0\0\0\" & porta & "\77\"
        Assert.False(zk.RecebeConfiguracoes(equip).ErroComunicacao)
        Assert.Equal("1\9\30\3\2\" & porta & "\77\", equip.Config)
    End Sub

    <Fact>
    Public Sub Data_e_hora_vao_ao_terminal_que_volta_habilitado()
        Dim equip As Equipamentos.stuEQUIPAMENTO = Nothing
        Dim terminal = NovoTerminal(equip)

        Assert.False(New TrixZK(NovaSessao()).EnviaDataHora(equip).ErroComunicacao)
        Assert.InRange((Now - terminal.DataHora).TotalSeconds, 0, 5)
        ' The terminal ends up enabled after the time is set.
        Assert.True(terminal.Habilitado)
    End Sub

    <Fact>
    Public Sub Status_lista_o_que_o_terminal_tem()
        Dim equip As Equipamentos.stuEQUIPAMENTO = Nothing
        Dim terminal = NovoTerminal(equip)
        terminal.Usuarios("7") = New UsuarioZK With {.Nome = "A"}
        terminal.Status(21) = 2000000
        Dim tabela As New DataTable

        ' The status comes back as label and value rows; the user count matches Usuarios and the
        ' faces count matches Status(22).
        Assert.False(New TrixZK(NovaSessao()).RecebeStatusEquipamento(equip, tabela).ErroComunicacao)
        Dim valores = tabela.Rows.Cast(Of DataRow).ToDictionary(Function(l) CStr(l(0)), Function(l) CStr(l(1)))
        Assert.Equal("1", valores("No. de Usuários cadastrados"))
        Assert.Equal("0", valores("No. de Faces cadastradas"))
        Assert.Equal("02/03/2015 10:20:30", valores("Data de fabricação"))
        Assert.Equal("ZK0001", valores("No. serial"))
        Assert.Equal("100000", valores("Capacidade de Registros"))
    End Sub

    <Fact>
    Public Sub Pessoas_e_numeros_especiais_vao_ao_terminal()
        Dim s = NovaSessao()
        Dim equip As Equipamentos.stuEQUIPAMENTO = Nothing
        Dim terminal = NovoTerminal(equip)
        ' Estado 0 sends an enabled user and estado 1 sends a disabled one.
        Cria_Database(s).RetornaTabela("insert into pessoas (id, nome, n_identificador, estado, sem_digital) values (1, 'Ana', '12', 0, 0), (2, 'Bia', '13', 1, 0)")
        ' Special numbers are sent as users too, but "13" matches Bia and keeps her name, so only
        ' "900" is added, with its own number as the card.
        Cria_Database(s).RetornaTabela("insert into numeros_especiais (numero) values ('13'), ('900')")

        Assert.False(New TrixZK(s).EnviarPessoas(equip, False, False).ErroComunicacao)
        Assert.Equal({"12", "13", "900"}, terminal.Usuarios.Keys.ToArray())
        Assert.True(terminal.Usuarios("12").Habilitado)
        Assert.False(terminal.Usuarios("13").Habilitado)
        Assert.Equal("Bia", terminal.Usuarios("13").Nome)
        Assert.Equal("900", terminal.Usuarios("900").Cartao)
    End Sub

    <Fact>
    Public Sub Pessoas_que_nao_cabem_nao_sao_enviadas()
        Dim s = NovaSessao()
        Dim equip As Equipamentos.stuEQUIPAMENTO = Nothing
        Dim terminal = NovoTerminal(equip)
        Cria_Database(s).RetornaTabela("insert into pessoas (id, nome, n_identificador, estado, sem_digital) values (1, 'Ana', '12', 0, 0), (2, 'Bia', '13', 0, 0)")
        ' With Status(8) at 1, the two people exceed the limit and nothing is sent; at 10, the
        ' next check gets past it.
        terminal.Status(8) = 1

        Dim r = New TrixZK(s).EnviarPessoas(equip, False, False)
        Assert.Equal("Não é possível enviar lista de pessoas pois supera o limite máximo do equipamento", r.MensagemErro)

        ' A ten-digit number is refused before any user is written, and the terminal is left
        ' enabled.
        Cria_Database(s).RetornaTabela("update pessoas set n_identificador = '1234567890' where id = 2")
        terminal.Status(8) = 10
        r = New TrixZK(s).EnviarPessoas(equip, False, False)
        Assert.Equal("O campo N° Identificador deve possuir no máximo 9 dígitos", r.MensagemErro)
        Assert.Empty(terminal.Usuarios)
        Assert.True(terminal.Habilitado)
    End Sub

    <Fact>
    Public Sub Registros_sao_lidos_do_log_que_e_apagado_com_ou_sem_bioface()
        Dim s = NovaSessao()
        Dim equip As Equipamentos.stuEQUIPAMENTO = Nothing
        ' The same records are read once without faces and once with 100. Only with faces do the
        ' seconds survive: "08:09:10" against "08:09:00".
        For Each faces In {0, 100}
            Dim terminal = NovoTerminal(equip, faces)
            ' Verificacao 1 maps to Biometria and 0 to Teclado; EntradaSaida 1 maps to Saida and 0
            ' to Entrada.
            terminal.Registros.Add(New RegistroZK With {.Matricula = "12", .Verificacao = 1, .EntradaSaida = 1, .DataHora = #3/4/2024 8:09:10 AM#})
            terminal.Registros.Add(New RegistroZK With {.Matricula = "13", .Verificacao = 0, .EntradaSaida = 0, .DataHora = #3/5/2024 6:00:00 PM#})
            Dim zk As New TrixZK(s)

            Assert.False(zk.RecebeRegistrosOffline(equip).ErroComunicacao)
            Dim lista = zk.RetornaListaDadosOffline()
            Assert.Equal(2, lista.Count)
            Assert.Equal("12", lista(0).Matricula)
            Assert.Equal(#3/4/2024#, lista(0).Data)
            Assert.Equal(If(faces > 0, "08:09:10", "08:09:00"), lista(0).Hora)
            Assert.Equal(TiposRegistroAcesso.Saida, lista(0).TipoRegistro)
            Assert.Equal(TiposPerifericos.Biometria, lista(0).TipoPeriferico)
            Assert.Equal(TiposRegistroAcesso.Entrada, lista(1).TipoRegistro)
            Assert.Equal(TiposPerifericos.Teclado, lista(1).TipoPeriferico)
            Assert.Empty(terminal.Registros)
        Next
        ' Both collections append to the same Batidas.txt in CaminhoApp, two lines each.
        Assert.Equal(4, File.ReadAllLines(Path.Combine(s.CaminhoApp, "Batidas.txt")).Length)
    End Sub

    <Fact>
    Public Sub Digitais_recebidas_sao_gravadas_e_reenviadas()
        Dim s = NovaSessao()
        Cria_Database(s).RetornaTabela("insert into pessoas (id, nome, n_identificador, estado) values (3, 'Ana', '12', 0)")
        Dim equip, equip2 As New Equipamentos.stuEQUIPAMENTO
        Dim origem = NovoTerminal(equip)
        origem.Usuarios("12") = New UsuarioZK With {.Nome = "Ana"}
        origem.Digitais("12-1") = New KeyValuePair(Of Integer, String)(1, "TPL-ç1")
        Dim destino = NovoTerminal(equip2)
        Dim zk As New TrixZK(s)
        Dim lista As New ScannersDigitais.DataTableListaDigitais With {.minhaSESSAO = s}

        Assert.False(zk.RecebeListaDigitais(equip, lista).ErroComunicacao)
        Assert.Equal("TrixZK-12-1-1", lista.Rows.Cast(Of DataRow).Single()("template_codigo"))
        Assert.Equal("B", lista.Rows(0)("dedo"))
        Assert.False(zk.RecebeDigitais(equip, lista).ErroComunicacao)
        ' RecebeDigitais links the template to person 3 through n_identificador "12".
        Assert.Equal(3L, CLng(Valor(s, "select pessoa_id from pessoas_digitais where template_codigo = 'TrixZK-12-1-1'")))

        ' Sending to the second terminal creates the user with the stored name and writes the
        ' template text unchanged, "ç" included.
        Assert.False(zk.EnviaDigitais(equip2, lista).ErroComunicacao)
        Assert.Equal("Ana", destino.Usuarios("12").Nome)
        Assert.Equal(New KeyValuePair(Of Integer, String)(1, "TPL-ç1"), destino.Digitais("12-1"))
    End Sub

    <Fact>
    Public Sub Digitais_apagadas_uma_a_uma_ou_todas()
        Dim equip As Equipamentos.stuEQUIPAMENTO = Nothing
        Dim terminal = NovoTerminal(equip)
        terminal.Digitais("12-0") = New KeyValuePair(Of Integer, String)(0, "a")
        terminal.Digitais("12-1") = New KeyValuePair(Of Integer, String)(0, "b")
        terminal.Digitais("13-0") = New KeyValuePair(Of Integer, String)(0, "c")
        Dim zk As New TrixZK(NovaSessao())

        ' "TrixZK-12-1-0" removes only the entry "12-1" and leaves "12-0". Deleting it a second
        ' time fails with "Falha ao apagar digital".
        Assert.False(zk.ApagarDigitais(equip, {"TrixZK-12-1-0"}).ErroComunicacao)
        Assert.Equal({"12-0", "13-0"}, terminal.Digitais.Keys.OrderBy(Function(k) k).ToArray())
        Assert.Equal("Falha ao apagar digital", zk.ApagarDigitais(equip, {"TrixZK-12-1-0"}).MensagemErro)
        Assert.False(zk.ApagarTodasDigitais(equip).ErroComunicacao)
        Assert.Empty(terminal.Digitais)
    End Sub

    <Fact>
    Public Sub Equipamento_online_avisa_conexao_e_batidas_ate_desconectar()
        Dim s = NovaSessao()
        Dim equip As Equipamentos.stuEQUIPAMENTO = Nothing
        Dim terminal = NovoTerminal(equip)
        equip.Descricao = "ZK" : equip.Online = True
        ' IncluiEquipamento stores the equipment and returns its database id. Online records carry
        ' that id rather than the 5 set in NovoTerminal.
        Dim id = IncluiEquipamento(s, equip)
        Dim zk As New TrixZK(s)
        Dim estados As New Concurrent.ConcurrentQueue(Of Boolean)
        Dim batidas As New Concurrent.ConcurrentQueue(Of stuDADOSOFFLINE)
        AddHandler zk.MudouEstadoConexao, Sub(e, conectado) estados.Enqueue(conectado)
        AddHandler zk.ReportarRegistroOff, Sub(b) batidas.Enqueue(b)

        zk.AdcicionarEquipamentoReceberEventosOnline(id)
        Esperar(Function() Not estados.IsEmpty)

        Assert.Equal({True}, estados.ToArray())
        Assert.Equal(32767, terminal.EventosRegistrados)
        terminal.Marcar("321", 1, 1, New Date(2024, 6, 7, 8, 9, 10))
        ' Marcar raises the event before it returns, so Single can be taken without waiting.
        Dim batida = batidas.Single()
        Assert.Equal({"321", "07/06/2024", "08:09:10", CStr(id)}, {batida.Matricula, batida.Data.ToString("dd/MM/yyyy"), batida.Hora, CStr(batida.EquipamentoID)})
        Assert.Equal(TiposRegistroAcesso.Saida, batida.TipoRegistro)
        Assert.Equal(TiposPerifericos.Biometria, batida.TipoPeriferico)
        ' Desconectar ends the online link once the checks have passed.
        zk.Desconectar()
    End Sub

End Class
