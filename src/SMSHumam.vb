Imports System.IO
Imports System.Net

Public Class SMSHumam

    Public Structure stuSMSHUMAM
        Public Mensagem As String
        Public Remetente As String
        Public NCelular As String
        Public DataAgenda As String
        Public ID As String
    End Structure

    ' Funções usadas para obter os saldos e enviar os SMS.
    Public Shared Function EnviaSMS(ByRef SessaoAtual As Sessao,
                                    ByVal sms As stuSMSHUMAM) As String

        Dim strMENSAGEM As String = ""
        Dim strRETORNO As String = ""
        Dim strCODIGORETOR As String = ""

        sms.Remetente = "Galnelia"
        sms.DataAgenda = DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss")
        sms.ID = DateTime.Now.ToString("mmss")

        Dim strCONTA As String = SessaoAtual.LerConfig("HumamSMSConta")
        Dim strSENHA As String = SessaoAtual.LerConfig("HumamSMSSenha")

        sms.NCelular = TiraZerosEsquerda(Somente_Numeros(sms.NCelular))

        If sms.NCelular.Trim = "" Then
            Dim excErro As Exception = New Exception(SessaoAtual.TraduzPalavra("Não foi possível enviar SMS para a pessoa", False, False) & ".")
            GravaErro(SessaoAtual, excErro)

            Return ""
        End If


        Const PROTOCOLO As String = "https://"
        Const URL_SMS As String = "api.zenvia360.com.br/GatewayIntegration/msgSms.do"

        If sms.NCelular.Length <= 9 Then 'Se o Nro só tiver o código da operadora com o Digito, então conta o nro tem que ser DDD + Nro TEL
            sms.NCelular = SessaoAtual.LerConfig("HumamSMSDDDPadrao") & sms.NCelular
        End If

        sms.NCelular = "55" & sms.NCelular

        Dim strENDERECO As String = SessaoAtual.LerConfig("HumamSMSEndereco")
        If strENDERECO = "" Then strENDERECO = PROTOCOLO & URL_SMS

        strRETORNO = GetPage(strENDERECO,
                             "dispatch=send" & "&account=" & strCONTA &
                             "&code=" & strSENHA & "&msg=" &
                             Tira_Acentos(sms.Mensagem) & "&from=" & sms.Remetente & "&to=" &
                             sms.NCelular & "&id=" & sms.ID &
                             "&schedule=" & sms.DataAgenda)

        strCODIGORETOR = Left(strRETORNO, 3)

        Select Case strCODIGORETOR
            Case "000"
                strMENSAGEM = "Mensagem Salva com Sucesso"
            Case "990"
                strMENSAGEM = "Erro de Autenticação"
            Case Else
                strMENSAGEM = "Mensagem não foi Salva: " & strRETORNO
        End Select

        Return strMENSAGEM
    End Function

    Public Shared Function RecebeListaSMS(ByRef SessaoAtual As Sessao) As String
        Dim strRETORNO As String
        Dim strCONTA As String = SessaoAtual.LerConfig("HumamSMSConta")
        Dim strSENHA As String = SessaoAtual.LerConfig("HumamSMSSenha")

        Dim strENDERECO As String = SessaoAtual.LerConfig("HumamSMSEndereco")
        If strENDERECO = "" Then strENDERECO = "https://api.zenvia360.com.br/GatewayIntegration/msgSms.do"

        strRETORNO = GetPage(strENDERECO,
                             "dispatch=listReceived" &
                             "&account=" & strCONTA &
                             "&code=" & strSENHA)

        Return strRETORNO
    End Function

    Private Shared Function GetPage(ByVal url As String,
                                    ByVal query As String) As String
        Dim read() As Char
        Dim bytes As Byte() = Nothing
        Dim request_stream As Stream = Nothing
        Dim response As WebResponse = Nothing
        Dim response_reader As StreamReader = Nothing
        Dim this_char As Integer
        Dim next_char As Integer

        ' Send the request and display the result.
        Try
            Dim request As Net.WebRequest = Net.WebRequest.Create(url)
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            Dim sb As New Text.StringBuilder()
            Dim astr_values() As Char = {"?"c, "="c, "&"c}

            ' Add the POST data.
            If query <> vbNullString Then
                this_char = 0
                Do
                    next_char = query.IndexOfAny(astr_values, this_char)
                    If next_char = -1 Then
                        ' No more special characters. Use the rest of the string.
                        sb.Append(query.Substring(this_char,
                            query.Length - this_char))
                        Exit Do
                    Else
                        ' Use the special characters up to next_char.
                        sb.Append(query.Substring(this_char,
                            next_char - this_char))
                        sb.Append(query.Substring(next_char, 1))

                        ' Increment to skip past the special character.
                        this_char = next_char + 1
                    End If
                Loop While this_char < query.Length

                ' Get the bytes to send for the request.
                bytes = Text.Encoding.UTF8.GetBytes(sb.ToString())
                ' Set the ContentLength to the number of bytes to send.
                request.ContentLength = bytes.Length

                ' Get the request stream.
                request_stream = request.GetRequestStream()

                ' Write the data to the request stream.
                request_stream.Write(bytes, 0, bytes.Length)

                ' Close the Stream object to release the underlying resources.
                request_stream.Close()
            Else
                request.ContentLength = 0
            End If

            ' Get the response.
            response = request.GetResponse()

            ' Display the response.
            Dim response_stream As Stream = response.GetResponseStream

            Dim encode As System.Text.Encoding = System.Text.Encoding.Default
            response_reader = New StreamReader(response_stream, encode)
            ReDim Preserve read(256)
            Dim count As Integer = response_reader.Read(read, 0, read.Length)
            Dim strCONTEUDO As String = ""

            While count > 0
                ' Dump the block of text read so far.
                strCONTEUDO &= New [String](read, 0, count)

                ' Read the next block.
                count = response_reader.Read(read, 0, read.Length)
            End While

            Return strCONTEUDO
        Catch ex As Exception
            MsgBox("Erro: " & ex.Message)
        Finally
            ' Close everything.
            If Not IsNothing(request_stream) Then request_stream.Close()
            If Not IsNothing(response) Then response.Close()
            If Not IsNothing(response_reader) Then response_reader.Close()
        End Try

        Return Nothing
    End Function

End Class
