''' <summary>
''' Appends timestamped communication log lines to a text file in a LogComunicacao folder under the
''' session's application path. The constructor creates the folder and fixes the file name once.
''' Every line written by one instance therefore goes to the same file, and instances created within
''' the same minute share it. The first SalvarLinha overload stamps each line and tags its
''' direction. The second overload builds a fixed-column access record and hands it to the first as
''' a received packet. A lock on the class type serializes folder creation and writes across all
''' instances.
''' </summary>
Public Class LogComunicacao

    Private mSessao As Sessao
    Private nome_arquivo As String

    Public Sub New(sessao As Sessao)

        mSessao = sessao

        SyncLock GetType(LogComunicacao)
            If Not IO.Directory.Exists(sessao.CaminhoApp + "LogComunicacao\") Then
                IO.Directory.CreateDirectory(sessao.CaminhoApp + "LogComunicacao\")
            End If
        End SyncLock

        ' The name has minute precision and is set only here, so a long-lived instance keeps
        ' appending to the file named after its creation minute.
        nome_arquivo = "log-comu " + Now.ToString("dd-MM-yyyy HH-mm") + ".txt"

    End Sub

    Public Sub SalvarLinha(tipo As TipoPacoteRegistro, dados As String)

        Dim Linha As New System.Text.StringBuilder()

        Linha.Append(Now.ToString("dd/MM/yyyy HH:mm:ss"))
        ' A tipo outside these three cases adds no tag, so the data follows the timestamp
        ' directly.
        Select Case tipo
            Case TipoPacoteRegistro.Recebidos
                Linha.Append(" - IN  > ")
            Case TipoPacoteRegistro.Enviados
                Linha.Append(" - OUT > ")
            Case TipoPacoteRegistro.Evento
                Linha.Append(" - EVT > ")
        End Select
        Linha.Append(dados)

        Dim arquivo As IO.StreamWriter

        'Bloqueia apenas um thread gravar no arquivo
        SyncLock GetType(LogComunicacao)
            ' The file is reopened in append mode on each call and closed before the lock is
            ' released. No handle stays open between calls.
            arquivo = New IO.StreamWriter(mSessao.CaminhoApp + "LogComunicacao\" + nome_arquivo, True, ENCODING_WINDOWS_1252)
            Using arquivo
                arquivo.WriteLine(Linha)
                arquivo.Close()
            End Using
        End SyncLock

    End Sub

    ''' <summary>
    ''' Builds one record from the fields listed below, each followed by a single space, and logs it
    ''' through the first overload as Recebidos.
    ''' </summary>
    Public Sub SalvarLinha(n_identificador As String, data As Date, hora As String, EquipamentoCodigo As String, master As Boolean, funcao As Byte, negado As Boolean, saida As Boolean, confirmado As Boolean, EquipamentoID As Integer, Optional Henry7xIndex As Integer = 0, Optional TipoPeriferico As TiposPerifericos = TiposPerifericos.NaoInformado, Optional Obs As String = "")

        Dim Linha As New System.Text.StringBuilder()
        Dim zeroOuEspaco As Char

        '1. '5 dígitos do index do equipamento' + ' '
        '2. '20 caracteres do cartao/digital' + ' ' 
        '3. 'dd/MM/yyyy' + ' '
        '4. 'HH:mm:ss' + ' ' 
        '5. 'E'/'S'+' '
        '6. '5 caracteres do coletor/relogio' +' '
        '7. '000' númerico DIGITADO, '    ' branco se acesso via cartão ou digital +' '
        '8. '1' ou '0'+' ' MESTRA
        '9. 'N' ou 'L'+' ' NEGADO
        '10. '1' ou '0'+' ' CONFIRMADO
        '11. '000' Index movimento henry + ' '
        '12. Código numérico do tipo de periférico + ' '
        '13. '12345678901234567890....' Observação

        Linha.Append(EquipamentoID.ToString("00000"))
        Linha.Append(" "c)
        ' The identifier is padded on the left to 20 characters: with zeros when numeric, with
        ' spaces otherwise. For example, "1234" becomes sixteen zeros followed by "1234".
        If IsNumeric(n_identificador) Then
            zeroOuEspaco = "0"c
        Else
            zeroOuEspaco = " "c
        End If
        Linha.Append(StrDup(20 - n_identificador.Length, zeroOuEspaco))
        Linha.Append(n_identificador)
        Linha.Append(" "c)
        Linha.Append(data.ToString("dd/MM/yyyy"))
        Linha.Append(" "c)
        Linha.Append(hora)
        Linha.Append(" "c)

        If saida Then
            Linha.Append("S ")
        Else
            Linha.Append("E ")
        End If
        ' PadRight only widens codes shorter than 5 characters. Longer codes are kept whole and
        ' shift the later columns.
        Linha.Append(EquipamentoCodigo.PadRight(5))
        Linha.Append(" "c)

        ' 255 marks no typed function. Four spaces stand in for the three digits plus the
        ' separator, so the column width stays the same.
        If funcao = 255 Then
            Linha.Append(StrDup(4, " "c))
        Else
            Linha.Append(funcao.ToString("000"))
            Linha.Append(" "c)
        End If

        If master Then
            Linha.Append("1 ")
        Else
            Linha.Append("0 ")
        End If

        If negado Then
            Linha.Append("N ")
        Else
            Linha.Append("L ")
        End If

        If confirmado Then
            Linha.Append("1"c)
        Else
            Linha.Append("0"c)
        End If
        Linha.Append(" "c)

        ' The index is zero-padded to three digits, so 7 is written as "007".
        Linha.Append(Henry7xIndex.ToString("000"))
        Linha.Append(" "c)

        ' The peripheral type is written as its numeric byte value, without padding.
        Linha.Append(CByte(TipoPeriferico).ToString())
        Linha.Append(" "c)

        Linha.Append(Obs)
        SalvarLinha(TipoPacoteRegistro.Recebidos, Linha.ToString())

    End Sub

End Class
