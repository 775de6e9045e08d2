' Turns a delimited configuration record, already split into a string array, into a
' DadosConfiguracoes object. PreencherConfiguracoes reads the current field layout, and
' PreencherConfiguracoesCompatibilidade reads a shorter layout that keeps per-type reader flags
' and action pairs. Both layouts share the helpers here, which split semicolon- or comma-separated
' sub-fields into the object's readers, digital inputs and default output states.
' PreencherIntervaloLeitora turns a reader type into an index range in Leitoras, which the
' compatibility helpers need before writing. The small DadosGiro and DadosAcessoOnline classes
' only carry values.
Imports Galnelia.DBA

Partial Public Class DigiconMcaNet
    Implements IEquipamentoOffline

    Partial Public Class DadosConfiguracoes

        ''' <summary>
        ''' Created with the object, so it starts as an empty list rather than Nothing.
        ''' </summary>
        Private _leitoras As New List(Of LeitoraDigicon)

        Private _entradasDigitais As New List(Of EntradaDigital)

        Public Property NumeroEquipamento As Integer

        Public Property PortaServidor As String

        Public Property EnderecoIp As String

        Public Property MascaraSubRede As String

        Public Property GateWay As String

        Public Property IpServidor As String

        Public Property UsaDhcp As Boolean

        Public Property MsgDisplay As String

        Public Property FusoHorario As Integer

    End Class

    ''' <summary>
    ''' Fields are read by fixed position, so strs must hold at least the reader entries and field
    ''' 19 onward. Each string is converted implicitly to the property type, and a non-numeric value
    ''' in a numeric field throws InvalidCastException.
    ''' </summary>
    Private Sub PreencherConfiguracoes(configuracoes As DadosConfiguracoes, strs As String())
        configuracoes.NumeroEquipamento = strs(0)
        configuracoes.PortaServidor = strs(1)
        configuracoes.EnderecoIp = strs(2)
        configuracoes.MascaraSubRede = strs(3)
        configuracoes.GateWay = strs(4)
        configuracoes.IpServidor = strs(5)
        configuracoes.UsaDhcp = strs(6)
        configuracoes.MsgDisplay = strs(7)
        configuracoes.FusoHorario = strs(8)
        configuracoes.VeraoInicio = strs(9)
        configuracoes.VeraoFim = strs(10)
        PreencherConfiguracoesAcionamentosEstadosPadroes(configuracoes, strs(11))

        ' A '|' inside field 12 marks the per-input format read by EntradaDigital.Load. Without
        ' it, the comma-based form is parsed instead.
        If strs(12).Contains("|") Then
            'nova versão
            PreencherConfiguracoesEntradasDigitais(configuracoes, strs(12))
        Else
            'manter para fins de compatbilidade das versões anteriores ao multialinhes.
            PreencherConfiguracoesEntradasDigitaisCompatibilidade(configuracoes, strs(12))
        End If

        configuracoes.FuncaoDigitacaoTeclado = strs(13)
        configuracoes.FuncaoCadastroBiometria = strs(14)
        configuracoes.BarrasTipoCriptografia = strs(15)
        configuracoes.BarrasChaveCriptografia = strs(16)
        configuracoes.BarrasSubTipoCriptografia = strs(17)
        configuracoes.RfidTipo = strs(18)
        ' Each reader loads from its own field starting at 19. With 22 readers, the entries fill
        ' 19 to 40, just before the optional field at 41.
        For i As Integer = 0 To configuracoes.Leitoras.Count - 1
            configuracoes.Leitoras.ElementAtOrDefault(i).Load(strs(19 + i))
        Next i

        ' Each optional field is read only when the array is long enough to contain its index,
        ' e.g. Length >= 42 for index 41. Shorter records keep the object's existing values.
        If strs.Length >= 42 Then
            'a partir da versao 6.5.4.2 do servidor
            configuracoes.EquipamentoNaoUsaDisplay = strs(41).Equals(Boolean.TrueString)
        End If

        If strs.Length >= 43 Then
            'a partir da versao 6.5.10
            configuracoes.NivelConferenciaBiometrica = strs(42)
        End If

        If strs.Length >= 44 Then
            'a partir da versao 6.5.10 
            configuracoes.QuantidadeMaximaDeBiometrias = strs(43)
        End If

        If strs.Length >= 45 Then
            'a partir da versao 6.5.10 
            configuracoes.TipoListaAcesso = CInt(strs(44))
        End If

        If strs.Length >= 46 Then
            'a partir da versao 7.3.0
            configuracoes.TipoRfidComplemento = CInt(strs(45))
        End If

        If strs.Length >= 47 Then
            'a partir da versao 7.3.1
            configuracoes.CadastrarBiometriasOnline = strs(46).Equals(Boolean.TrueString)
        End If

        If strs.Length >= 48 Then
            'a partir da versao 7.3.1
            configuracoes.CadastrarBiometriasExigeCartaoMestre = strs(47).Equals(Boolean.TrueString)
        End If

        If strs.Length >= 49 Then
            'a partir da versao 7.3.1
            configuracoes.UltimaConexao = strs(48)
        End If

        ' Default messages take consecutive fields starting at 49, one per entry in
        ' MensagensPadroes.
        If strs.Length >= 50 Then
            'a partir da versao 7.3.1
            For i As Integer = 0 To configuracoes.MensagensPadroes.Count - 1
                configuracoes.MensagensPadroes.ElementAtOrDefault(i).Load(strs(49 + i))
            Next i
        End If

        If strs.Length >= 54 Then
            configuracoes.VerificacaoBiometrica = strs(53)
        End If

    End Sub

    ''' <summary>
    ''' In this layout, field 12 (RfidTipo) sits between the reader flags at 9, 10, 11 and 13.
    ''' Daylight-saving fields move to 14 and 15.
    ''' </summary>
    Private Sub PreencherConfiguracoesCompatibilidade(configuracoes As DadosConfiguracoes, strs As String())
        configuracoes.NumeroEquipamento = strs(0)
        configuracoes.PortaServidor = strs(1)
        configuracoes.EnderecoIp = strs(2)
        configuracoes.MascaraSubRede = strs(3)
        configuracoes.GateWay = strs(4)
        configuracoes.IpServidor = strs(5)
        configuracoes.UsaDhcp = strs(6)
        configuracoes.MsgDisplay = strs(7)
        configuracoes.FusoHorario = strs(8)

        PreencherConfiguracoesLeitoraCompatibilidade(configuracoes, LeitoraDigicon.TipoLeitora.Teclado, strs(9))
        PreencherConfiguracoesLeitoraCompatibilidade(configuracoes, LeitoraDigicon.TipoLeitora.Barras, strs(10))
        PreencherConfiguracoesLeitoraCompatibilidade(configuracoes, LeitoraDigicon.TipoLeitora.Rfid, strs(11))
        PreencherConfiguracoesLeitoraCompatibilidade(configuracoes, LeitoraDigicon.TipoLeitora.Mifare, strs(13))

        configuracoes.RfidTipo = strs(12)
        configuracoes.VeraoInicio = strs(14)
        configuracoes.VeraoFim = strs(15)

        ' Action pairs, default states and digital inputs are present only in records with more
        ' than 16 fields. Each pair is a released list followed by a denied list: 16/17 Barras,
        ' 18/19 Mifare, 20/21 Rfid, 22/23 Teclado.
        If strs.Length > 16 Then
            PreencherConfiguracoesAcionamentosCompatibilidade(configuracoes, LeitoraDigicon.TipoLeitora.Barras, strs(16), strs(17))
            PreencherConfiguracoesAcionamentosCompatibilidade(configuracoes, LeitoraDigicon.TipoLeitora.Mifare, strs(18), strs(19))
            PreencherConfiguracoesAcionamentosCompatibilidade(configuracoes, LeitoraDigicon.TipoLeitora.Rfid, strs(20), strs(21))
            PreencherConfiguracoesAcionamentosCompatibilidade(configuracoes, LeitoraDigicon.TipoLeitora.Teclado, strs(22), strs(23))

            PreencherConfiguracoesAcionamentosEstadosPadroes(configuracoes, strs(24))

            PreencherConfiguracoesEntradasDigitaisCompatibilidade(configuracoes, strs(25))
        End If

    End Sub

    ''' <summary>
    ''' cfg is converted to Boolean. A true value sets every reader in the type's range to Ambos,
    ''' and a false value sets them to Desativado.
    ''' </summary>
    Private Sub PreencherConfiguracoesLeitoraCompatibilidade(configuracoes As DadosConfiguracoes, tipoLeitora As LeitoraDigicon.TipoLeitora, cfg As String)
        Dim inicio As Integer
        Dim fim As Integer
        PreencherIntervaloLeitora(configuracoes, tipoLeitora, inicio, fim)
        For i As Integer = inicio To fim
            configuracoes.Leitoras(i).Sentido = If(cfg, LeitoraDigicon.SentidoLeitora.Ambos, LeitoraDigicon.SentidoLeitora.Desativado)
        Next i
    End Sub

    ''' <summary>
    ''' Every reader in the type's range gets the same released and denied action lists. Entry ii of
    ''' each semicolon list loads into action slot ii.
    ''' </summary>
    Private Sub PreencherConfiguracoesAcionamentosCompatibilidade(configuracoes As DadosConfiguracoes, tipoLeitora As LeitoraDigicon.TipoLeitora, cfgLiberado As String, cfgNegado As String)
        Dim inicio As Integer
        Dim fim As Integer
        PreencherIntervaloLeitora(configuracoes, tipoLeitora, inicio, fim)

        Dim strs As String()
        For i As Integer = inicio To fim

            strs = cfgLiberado.Split(";")
            For ii As Integer = 0 To strs.Length - 1
                configuracoes.Leitoras(i).AcionamentosLiberado(ii).Load(strs(ii))
            Next

            strs = cfgNegado.Split(";")
            For ii As Integer = 0 To strs.Length - 1
                configuracoes.Leitoras(i).AcionamentosNegado(ii).Load(strs(ii))
            Next


        Next
    End Sub

    ''' <summary>
    ''' Each semicolon entry has the form "execute,inverted,output,time". For example, "1,0,2,500"
    ''' gives Executar SaidasDigitais, AcionarQuandoLigado Ligado, and output 2 in slot 1 with time
    ''' 500.
    ''' </summary>
    Private Sub PreencherConfiguracoesEntradasDigitaisCompatibilidade(configuracoes As DadosConfiguracoes, cfg As String)
        Dim allStr = cfg.Split(";")
        Dim valGrupos As String()
        Dim tipoAcaoId As Byte

        For i As Integer = 0 To allStr.Length - 1
            valGrupos = allStr(i).Split(",")
            ' The string is converted to Boolean, so "True", "False" or numeric text work and
            ' other text throws.
            If valGrupos(0) Then
                configuracoes.EntradasDigitais(i).Executar = DadosConfiguracoes.TipoAcaoEntradaDigital.SaidasDigitais
            Else
                configuracoes.EntradasDigitais(i).Executar = DadosConfiguracoes.TipoAcaoEntradaDigital.Desativado
            End If
            ' A true second field selects Desligado, and a false one selects Ligado.
            If valGrupos(1) Then
                configuracoes.EntradasDigitais(i).AcionarQuandoLigado = DadosConfiguracoes.TipoAcionarQuando.Desligado
            Else
                configuracoes.EntradasDigitais(i).AcionarQuandoLigado = DadosConfiguracoes.TipoAcionarQuando.Ligado
            End If

            configuracoes.EntradasDigitais(i).ProcessoId = 0

            ' Output numbers are 1-based, and 0 means no output. Values above 255 do not fit in a
            ' Byte and throw.
            tipoAcaoId = valGrupos(2)
            If tipoAcaoId = 0 Then
            Else

                configuracoes.EntradasDigitais(i).AcionamentosSaidasDigitais(tipoAcaoId - 1).SaidaAcionamentoId = tipoAcaoId
                configuracoes.EntradasDigitais(i).AcionamentosSaidasDigitais(tipoAcaoId - 1).TempoAcionamento = valGrupos(3)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only as many entries as the array has slots are copied. Extra entries are ignored, and a
    ''' shorter list leaves the remaining slots unchanged.
    ''' </summary>
    Private Sub PreencherConfiguracoesAcionamentosEstadosPadroes(configuracoes As DadosConfiguracoes, cfg As String)
        Dim strs As String() = cfg.Split(";")
        For i As Integer = 0 To strs.Count - 1
            If i > configuracoes.AcionamentosPadraoNormalmenteFechado.Length - 1 Then
                Exit Sub
            End If
            configuracoes.AcionamentosPadraoNormalmenteFechado(i) = strs(i)
        Next
    End Sub

    ''' <summary>
    ''' Entry i of the semicolon list goes to digital input i.
    ''' </summary>
    Private Sub PreencherConfiguracoesEntradasDigitais(configuracoes As DadosConfiguracoes, cfg As String)
        Dim allStr = cfg.Split(";")
        For i As Integer = 0 To allStr.Length - 1
            configuracoes.EntradasDigitais(i).Load(allStr(i))
        Next

    End Sub

    ''' <summary>
    ''' Callers pass inicio and fim as zero. A type not listed here leaves the range at 0 to 0,
    ''' which points at reader 0.
    ''' </summary>
    Private Sub PreencherIntervaloLeitora(configuracoes As DadosConfiguracoes, tipoLeitora As LeitoraDigicon.TipoLeitora, ByRef inicio As Integer, ByRef fim As Integer)
        Select Case CByte(tipoLeitora)
            Case LeitoraDigicon.TipoLeitora.Barras
                inicio = 6
                ' On an Mca device, each type covers three readers, e.g. Barras 6 to 8. Other
                ' devices use only the first index, e.g. 6.
                fim = If(configuracoes.TipoDoEquipamento = DadosConfiguracoes.TipoEquipamento.Mca, 8, 6)
            Case LeitoraDigicon.TipoLeitora.Mifare
                inicio = 9
                fim = If(configuracoes.TipoDoEquipamento = DadosConfiguracoes.TipoEquipamento.Mca, 11, 9)
            Case LeitoraDigicon.TipoLeitora.Rfid
                inicio = 13
                fim = If(configuracoes.TipoDoEquipamento = DadosConfiguracoes.TipoEquipamento.Mca, 15, 13)
            Case LeitoraDigicon.TipoLeitora.Teclado
                inicio = 0
                fim = If(configuracoes.TipoDoEquipamento = DadosConfiguracoes.TipoEquipamento.Mca, 2, 0)
            ' Biometria always spans 16 to 21, whatever the device type.
            Case LeitoraDigicon.TipoLeitora.Biometria
                inicio = 16
                fim = 21
            Case LeitoraDigicon.TipoLeitora.Cpf
                inicio = 3
                fim = If(configuracoes.TipoDoEquipamento = DadosConfiguracoes.TipoEquipamento.Mca, 5, 3)
            Case LeitoraDigicon.TipoLeitora.Ldap
                inicio = 12
                fim = 12
        End Select
    End Sub

    ''' <summary>
    ''' Maps the enum setting to a digit count: Quantidade500 gives 500 and Quantidade3000 gives
    ''' 3000.
    ''' </summary>
    Private Function RetornaQuantidadeMaximaDigitaisConfigurada(quantidadeMaxima As DadosConfiguracoes.QuantidadeMaximaBiometrias) As Integer
        Select Case quantidadeMaxima
            Case DadosConfiguracoes.QuantidadeMaximaBiometrias.Quantidade500
                Return 500
            Case DadosConfiguracoes.QuantidadeMaximaBiometrias.Quantidade3000
                Return 3000
            Case Else
                Return TIME_OUT_IS_ALIVE
        End Select
    End Function

    ''' <summary>
    ''' Holds a device id and a direction value.
    ''' </summary>
    Public Class DadosGiro

        Public Property EquipamentoID As Integer

        Public Property Sentido As TiposRegistroAcesso

    End Class

    ''' <summary>
    ''' Holds the identifiers for one online access request: badge number, peripheral, device data,
    ''' direction, reader id and the Urna flag.
    ''' </summary>
    Public Class DadosAcessoOnline
        Public Property Matricula As Long

        Public Property Periferico As TiposPerifericos

        Public Property EquipamentoDados As Equipamentos.stuEQUIPAMENTO

        Public Property Sentido As TiposRegistroAcesso

        Public Property LeitoraId As Integer

        Public Property Urna As Boolean

    End Class

End Class
