' Decides on a background task whether a satisfaction survey is due: at least 90 days since the
' stored date, a registered system and working internet; when it is due, today becomes the stored
' date.
Imports System.Globalization

Public Class PesquisaSatisfacao

    Public Function DeveRealizarPesquisaSatisfacao(sessao As Sessao) As Task(Of Boolean)
        Return Task.Factory.StartNew(Function()
                                         Dim data As String = sessao.LerConfig("DataPesquisaSatisfacao")

                                         Dim dataPesquisa As Date
                                         If DateTime.TryParseExact(data, "dd/MM/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, dataPesquisa) Then
                                             Dim diferencaDatas As TimeSpan = Now - dataPesquisa

                                             ' Days truncates, so a gap of 89 days and 23 hours
                                             ' gives 89 and no survey yet.
                                             If diferencaDatas.Days >= 90 AndAlso sessao.EhSistemaRegistrado() Then
                                                 ' .Result blocks this worker thread until the
                                                 ' connectivity test ends.
                                                 Dim temInternet As Boolean = TestarConexaoInternet(sessao.LerConfig("EnderecoTesteInternet")).Result
                                                 If temInternet Then
                                                     ' When offline, the date stays unchanged, so the
                                                     ' next call tries again.
                                                     sessao.SalvarConfig("DataPesquisaSatisfacao", DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                                                 End If

                                                 Return temInternet
                                             End If
                                         Else
                                             ' A missing or unparsable date is reset to today and
                                             ' yields False, which postpones the first survey by
                                             ' 90 days.
                                             sessao.SalvarConfig("DataPesquisaSatisfacao", DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                                         End If

                                         Return False
                                     End Function)
    End Function

End Class
