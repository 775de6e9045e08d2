Imports System.Collections.Concurrent
Imports BIO_IP_RealTime

''' <summary>
''' The Dimep driver against the component stand-in (stubs/BIO_IP_RealTime.vb), each test with its
''' own clock at a loopback address.
''' </summary>
Public Class DimepTestes

    Private Shared _ultimo As Integer = 10

    ''' <summary>
    ''' Writes to the shared Relogios table inside SyncLock because other tests may add clocks at
    ''' the same time. Returns equipment ID 8 and code "2", which the first test reads back through
    ''' EquipamentoId.
    ''' </summary>
    Private Shared Function NovoRelogio(ByRef equip As Equipamentos.stuEQUIPAMENTO) As RelogioDimep
        Dim ip = "127.0.2." & Threading.Interlocked.Increment(_ultimo)
        Dim relogio As New RelogioDimep
        SyncLock BIO_IP_RT.Relogios
            BIO_IP_RT.Relogios(ip) = relogio
        End SyncLock
        equip = New Equipamentos.stuEQUIPAMENTO With {.ID = 8, .Codigo = "2", .IP = ip}
        Return relogio
    End Function

    <Fact>
    Public Sub Acesso_online_e_respondido_e_giro_e_data_hora_chegam()
        Dim equip As Equipamentos.stuEQUIPAMENTO = Nothing
        Dim relogio = NovoRelogio(equip)
        Dim dimep As New Dimep(NovaSessao())
        Dim acessos As New ConcurrentQueue(Of Dimep.DadosAcesso), giros As New ConcurrentQueue(Of String)
        AddHandler dimep.AcessoOnline, Sub(e, d) acessos.Enqueue(d)
        AddHandler dimep.GirouBraco, Sub(e, n, tipo, acesso) giros.Enqueue(n & ";" & tipo)

        ' Fails here because no equipment has been given yet. It succeeds once the record with the
        ' registered IP is passed in.
        Assert.False(dimep.Conectar())
        dimep.InformarConfiguracoesEquip(equip)
        Assert.True(dimep.Conectar())
        ' The clock goes in the device's format whatever this computer's culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Assert.True(dimep.EnviarDataHora())
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("pt-BR")
        relogio.PassarCracha("77", TipoConsulta.Biometria, TipoRegistro.Saida)
        relogio.PassarCracha("78", TipoConsulta.Cartao_de_Proximidade, TipoRegistro.Entrada)
        Esperar(Function() acessos.Count = 2)
        ' The clock records this message as "Ola Joao, boa no": the accents are dropped and the
        ' text is cut to 16 characters.
        dimep.ResponderAcesso(New stuRESPOSTA_ONLINE With {.Liberacao = TiposRespostaOnline.AmbosOsLados, .Mensagem = "Olá João, boa noite"})
        ' A 16-character centred first line plus a 16-character second line. Only the second part,
        ' "FORA DO HORARIO ", appears in the recorded reply.
        dimep.ResponderAcesso(New stuRESPOSTA_ONLINE With {.Liberacao = TiposRespostaOnline.Negado, .Mensagem = CentralizaTexto("ACESSO  NEGADO", 16) & "FORA DO HORARIO "})
        ' One character past the 32 allowed raises ArgumentOutOfRangeException, and nothing
        ' reaches the clock, so Respostas keeps exactly two entries.
        Assert.ThrowsAny(Of ArgumentOutOfRangeException)(Sub() dimep.ResponderAcesso(New stuRESPOSTA_ONLINE With {.Mensagem = CentralizaTexto("ACESSO  NEGADO", 16) & "X"}))
        relogio.Girar("77", TipoRegistro.Saida)
        Esperar(Function() giros.Count = 1)
        Assert.True(dimep.Desconectar())

        ' Set under de-DE, yet the clock holds the date with slashes in day/month/year order.
        Assert.Equal(Now.ToString("dd/MM/yyyy HH:mm"), relogio.DataHora)
        Dim lista = acessos.OrderBy(Function(a) a.NIdentificador).ToArray()
        Assert.True(lista(0).Saida)
        Assert.Equal(TiposPerifericos.Biometria, lista(0).Periferico)
        Assert.False(lista(1).Saida)
        Assert.Equal(TiposPerifericos.Barras, lista(1).Periferico)
        Assert.Equal({"True;Ambos;Ola Joao, boa no", "False;Nenhum;FORA DO HORARIO "}, relogio.Respostas.ToArray())
        ' A turn recorded as Saida arrives as type 2.
        Assert.Equal({"77;2"}, giros.ToArray())
        Assert.Equal(8, dimep.EquipamentoId)
    End Sub

    <Fact>
    Public Sub Monitor_avisa_conexao_tambem_depois_de_reconectar()
        Dim equip As Equipamentos.stuEQUIPAMENTO = Nothing
        NovoRelogio(equip)
        Dim dimep As New Dimep(NovaSessao())
        Dim estados As New ConcurrentQueue(Of Boolean)
        AddHandler dimep.MudouEstadoConexao, Sub(e, conectado) estados.Enqueue(conectado)
        dimep.InformarConfiguracoesEquip(equip)

        Assert.True(dimep.Conectar())
        Assert.True(dimep.Desconectar())
        ' Leaves time between the disconnect and the reconnect so the monitor notices the gap.
        Threading.Thread.Sleep(1500)
        Assert.True(dimep.Conectar())
        Esperar(Function() estados.Count = 1, 20)
        dimep.Desconectar()

        ' Only one connected notice appears, from the reconnect, followed by the disconnected
        ' notice from the last Desconectar.
        Assert.Equal({True, False}, estados.ToArray())
    End Sub

End Class
