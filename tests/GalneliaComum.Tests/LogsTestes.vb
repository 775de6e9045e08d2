''' <summary>
''' Checks log queries through a database-backed session. Actions written by the session come back
''' with their description, translated once a language file is loaded. The queries filter and order
''' by user and date range, and deletions remove logs up to a given moment. The communication log
''' writes one text line per packet, marking the direction and laying a collected record out in
''' fixed-width fields.
''' </summary>
Public Class LogsTestes

    <Fact>
    Public Sub Logs_listados_traduzidos_e_excluidos_ate_a_data()
        Dim s = NovaSessao()
        Executa(s, "INSERT INTO usuarios (id, nome) VALUES (1, 'Ana'), (2, 'Beto')")
        ' Each action the library writes is named by the schema.
        s.SalvarConfig("Tema", "Escuro")
        s.FazerLogout()
        Assert.Equal({"Configuração alterada", "Saída do sistema"}, New LogsDeInformacoes(s).RetornaTabelaLogs(1, "descricao").Rows.Cast(Of DataRow).Select(Function(r) r("descricao").ToString()))
        Executa(s, "DELETE FROM logs")
        Executa(s, "INSERT INTO logs (usuario_id, acao_id, obs, data_hora) VALUES (1, 3, 'velho', '2020-01-10 08:00:00'), (2, 3, 'velho2', '2020-01-10 09:00:00'), (1, 3, 'novo', '2024-05-01 10:00:00')")
        File.WriteAllText(Path.Combine(s.CaminhoApp, "Idioma_Ingles.txt"), "Configuração alterada" & vbTab & "Setting changed" & vbLf)
        s.Idioma = Idiomas.Ingles
        s.LerArquivoIdioma()
        Dim logs As New LogsDeInformacoes(s)
        Dim dt As DataTable = logs.RetornaTabelaLogs(1, "data_hora DESC")
        Assert.Equal({"novo", "velho"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r("obs").ToString()))
        Assert.Equal("Setting changed", dt.Rows(0)("descricao"))
        ' The order text carries a statement separator, and the result is still the single
        ' matching row. The later deletions still find the logs table in place.
        Assert.Equal(1, logs.RetornaTabelaLogs(0, "nome; drop table logs", 0, #1/1/2024#, #12/31/2024#).Rows.Count)

        Assert.True(logs.ExcluirLogs(#1/10/2020 8:00:00 AM#, 1))
        ' A second deletion for the same moment and user finds nothing left to remove, so it
        ' returns False.
        Assert.False(logs.ExcluirLogs(#1/10/2020 8:00:00 AM#, 1))
        Assert.False(New LogsDeInformacoes(NovaSessao(0)).ExcluirLogs(Today))
        ' Without a user, every row up to the limit goes, leaving only the newer log.
        Assert.True(logs.ExcluirLogs(#12/31/2023#))
        Assert.Equal("novo", Valor(s, "SELECT group_concat(obs) FROM logs"))
    End Sub

    <Fact>
    Public Sub Log_de_comunicacao_grava_linhas_com_direcao_e_registro_formatado()
        Dim s = NovaSessao()
        Dim log As New LogComunicacao(s)

        log.SalvarLinha(TipoPacoteRegistro.Enviados, "01+REON")
        log.SalvarLinha("123", #3/5/2024#, "14:07:09", "R1", True, 255, False, True, True, 7, 12)

        Dim linhas() As String = File.ReadAllLines(Directory.GetFiles(Path.Combine(s.CaminhoApp.TrimEnd("\"c), "LogComunicacao"))(0))
        Assert.EndsWith(" - OUT > 01+REON", linhas(0))
        ' In a collected record each field keeps a fixed width: the badge is padded with zeros to
        ' 20 digits and the last number to three digits.
        Assert.EndsWith(" - IN  > 00007 00000000000000000123 05/03/2024 14:07:09 S R1        1 L 1 012 0 ", linhas(1))
    End Sub

End Class
