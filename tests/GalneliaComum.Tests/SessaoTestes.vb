Public Class SessaoTestes

    <Fact>
    Public Sub Configuracao_gravada_e_lida_sem_distinguir_maiusculas_e_com_log()
        Dim s = NovaSessao()
        s.SalvarConfig("Nome_Filtro3", "Departamento")
        s.SalvarConfig("NOME_FILTRO3", "Setor")

        Assert.Equal("Setor", s.LerConfig("nome_filtro3"))
        Assert.Equal(1L, CLng(Valor(s, "SELECT count(*) FROM configs")))
        Assert.Equal(2L, CLng(Valor(s, "SELECT count(*) FROM logs WHERE acao_id = 3")))
    End Sub

End Class
