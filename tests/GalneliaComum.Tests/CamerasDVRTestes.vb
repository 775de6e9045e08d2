Imports System.Drawing
Imports Substitutos

''' <summary>
''' The DVR cameras (Seventh, Digifort) against the stand-in DVR server on 127.0.0.1.
''' </summary>
Public Class CamerasDVRTestes

    ''' <summary>
    ''' Compares the pixel at (32, 24) with the expected colour, allowing each channel to differ by
    ''' at most 11. This lets small changes in the transmitted image still pass. The pixel's value
    ''' is shown if the assertion fails.
    ''' </summary>
    Private Shared Sub MesmaCor(Esperada As Color, Imagem As Image)
        Dim p = DirectCast(Imagem, Bitmap).GetPixel(32, 24)
        Assert.True(Math.Abs(CInt(p.R) - Esperada.R) < 12 AndAlso Math.Abs(CInt(p.G) - Esperada.G) < 12 AndAlso Math.Abs(CInt(p.B) - Esperada.B) < 12, p.ToString)
    End Sub

    ''' <summary>
    ''' Monitoring raises RecebeuImagem with the camera's image until it is cancelled.
    ''' </summary>
    Private Shared Sub Monitora(dvr As IntegracaoDVR, Cor As Color)
        ' The handler runs on the monitoring thread and sets both the image and the signal there.
        ' WaitOne fails the test if no image arrives within 10 seconds.
        Dim recebida As Image = Nothing
        Dim sinal As New Threading.ManualResetEvent(False)
        AddHandler dvr.RecebeuImagem, Sub(camera, imagem)
                                          recebida = imagem
                                          sinal.Set()
                                      End Sub
        dvr.TimeOut = 20
        dvr.IniciaMonitoramento()
        Assert.True(sinal.WaitOne(10000))
        ' Monitoring is cancelled before the colour is checked. recebida holds the last image the
        ' handler stored.
        dvr.CancelarMonitoramento()
        MesmaCor(Cor, recebida)
    End Sub

    <Fact>
    Public Sub Seventh_lista_cameras_traz_imagens_e_mantem_a_sessao()
        Dim s = NovaSessao()
        Using servidor As New ServidorDVR("admin", "123")
            servidor.Cameras.AddRange({"Portaria", "Garagem"})
            servidor.NomeServidor = "DVR Central" : servidor.VersaoProtocolo = "4.2"
            Dim dvr As New Seventh(s) With {.IP = "127.0.0.1", .Porta = servidor.Porta, .Usuario = "admin", .Senha = "123"}

            Dim cameras = dvr.RetornaCamerasDisponiveis()
            ' Seventh names each camera as "number=name", numbered from 1 in the server's order.
            ' The Camera property takes one of these entries as it is.
            Assert.Equal({"1=Portaria", "2=Garagem"}, cameras)
            Assert.Equal("DVR Central", dvr.RetornaNomeServidor())
            Assert.Equal("4.2", dvr.RetornaVersaoProtocolo())
            dvr.Camera = cameras(1)
            ' "2=Garagem" is index 1 in the server's list, so its colour is CorDaCamera(1).
            MesmaCor(ServidorDVR.CorDaCamera(1), dvr.RetornaUnicaImagem())
            ' After the four calls above, the server has counted three requests that carried a
            ' session.
            Assert.Equal(3, servidor.RequisicoesComSessao)
            Monitora(dvr, ServidorDVR.CorDaCamera(1))

            dvr.Senha = "errada"
            ' With a wrong password, RetornaUnicaImagem returns Nothing instead of throwing.
            Assert.Null(dvr.RetornaUnicaImagem())
        End Using
    End Sub

    <Fact>
    Public Sub Digifort_lista_cameras_versao_e_imagens()
        Dim s = NovaSessao()
        Using servidor As New ServidorDVR("op", "s3")
            servidor.Cameras.AddRange({"Entrada Principal", "Doca"})
            servidor.NomeServidor = "Digifort API" : servidor.VersaoProtocolo = "3.1"
            Dim dvr As New Digifort(s) With {.IP = "127.0.0.1", .Porta = servidor.Porta, .Usuario = "op", .Senha = "s3"}

            ' Unlike Seventh, Digifort lists cameras by their plain names, with no number.
            Assert.Equal({"Entrada Principal", "Doca"}, dvr.RetornaCamerasDisponiveis())
            Assert.Equal("Digifort API 3.1", dvr.RetornaVersaoAPI())
            dvr.Camera = "Entrada Principal"
            MesmaCor(ServidorDVR.CorDaCamera(0), dvr.RetornaUnicaImagem())
            Monitora(dvr, ServidorDVR.CorDaCamera(0))

            dvr.Camera = "Nenhuma"
            ' A camera the server does not have also yields Nothing.
            Assert.Null(dvr.RetornaUnicaImagem())
        End Using
    End Sub

    <Fact>
    Public Sub Configuracoes_da_camera_gravadas_e_lidas()
        Dim s = NovaSessao()
        ' SalvarConfigs only updates an existing cameras row, so row 1 is created first. Saving to
        ' id 2, which does not exist, gives RegistroNaoEncontrado.
        Cria_Database(s).RetornaTabela("insert into cameras (id) values (1)")
        Dim seventh As New Seventh(s), digifort As New Digifort(s)
        Dim cfg As New Seventh.stuCONFIGS With {.Servidor = "127.0.0.1", .Porta = 8601, .Usuario = "admin", .Senha = "x", .Camera = "2=Garagem"}

        Assert.Equal(Seventh.ResultadoGravacaoConfigs.OK, seventh.SalvarConfigs(1, cfg))
        Dim lida = seventh.RetornaConfigs(1)
        Assert.Equal({"127.0.0.1", "8601", "admin", "x", "2=Garagem"}, {lida.Servidor, lida.Porta.ToString, lida.Usuario, lida.Senha, lida.Camera})
        ' Digifort reads the same row that Seventh saved.
        Assert.Equal("127.0.0.1", digifort.RetornaConfigs(1).Servidor)
        Assert.Equal(Seventh.ResultadoGravacaoConfigs.RegistroNaoEncontrado, seventh.SalvarConfigs(2, cfg))
        cfg.Camera = "1; drop table pessoas"
        ' This camera value is refused with CameraCaracteresInvalidos, and nothing is saved.
        Assert.Equal(Seventh.ResultadoGravacaoConfigs.CameraCaracteresInvalidos, seventh.SalvarConfigs(1, cfg))
        Assert.Equal(Digifort.ResultadoGravacaoConfigs.PortaVazia, digifort.SalvarConfigs(1, New Digifort.stuCONFIGS With {.Servidor = "a", .Camera = "b"}))
        ' Reading a row that does not exist returns a structure whose Servidor is Nothing rather
        ' than failing.
        Assert.Null(seventh.RetornaConfigs(3).Servidor)
    End Sub

End Class
