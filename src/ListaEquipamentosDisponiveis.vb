''' <summary>Cria uma lista com todos os códigos dos equipamentos
'''que serão exibidos (dependendo das restrições do sistema).</summary>
Public Class ListaEquipamentosDisponiveis

    Private dtEQUIPS As New DataTable("ListaEquipamentosDisponiveis")

    Private minhaSESSAO As Sessao
    Private mEQUIP_ESPECIAL As Boolean

    ''' <param name="ListarEquipamentosEspeciais">Se for True, exibe os equipamentos com o módulo "Equipamentos Especiais".</param>
    Public Sub New(ByRef SessaoAtual As Sessao, Optional ByVal ListarEquipamentosEspeciais As Boolean = False)
        minhaSESSAO = SessaoAtual
        mEQUIP_ESPECIAL = ListarEquipamentosEspeciais

        Call CarregaLista()
    End Sub

    ''' <summary>
    ''' Retorna uma cópia do DataTable com a lista de
    ''' equipamentos. Se o parâmetro não for informado
    ''' em 'True', remove da consulta os equipamentos
    ''' cujo fabricantes não teve a sua licença liberada.
    ''' </summary>
    Public Function RetornaLista(Optional ByVal SemRestricoes As Boolean = False) As DataTable
        Dim FabricanteLiberado As Boolean
        Dim cont1 As Integer
        Dim dtResultado As DataTable

        ' DataTable.Copy duplicates both schema and rows, so the removals below act only on the
        ' returned table; dtEQUIPS keeps every row for the lookup methods that search it later.
        dtResultado = dtEQUIPS.Copy

        Dim Henry_LIBERADO As Boolean
        Dim TOPDATA_LIBERADO As Boolean
        Dim DIGICON_LIBERADO As Boolean
        Dim TECNIBRA_LIBERADO As Boolean
        Dim COMMBOX_LIBERADO As Boolean
        Dim TRIX_LIBERADO As Boolean
        Dim Anviz_LIBERADO As Boolean
        Dim CQS_LIBERADO As Boolean
        Dim Vetronic_LIBERADO As Boolean
        Dim ControlID_LIBERADO As Boolean
        Dim DIMEP_LIBERADO As Boolean
        Dim IR_LIBERADO As Boolean
        Dim MAXTEL_LIBERADO As Boolean
        Dim VIRDI_LIBERADO As Boolean
        Dim PROVEU_LIBERADO As Boolean
        Dim MADIS_LIBERADO As Boolean

        Dim Leitora As String

        ' When SemRestricoes is True, the copy is returned whole, with no configuration read and
        ' no row removed.
        If SemRestricoes = False Then
            'carrega as liberações das licenças
            Boolean.TryParse(minhaSESSAO.LerConfig("EQUIP_HENRY"), Henry_LIBERADO)
            Boolean.TryParse(minhaSESSAO.LerConfig("EQUIP_TOPDATA"), TOPDATA_LIBERADO)
            Boolean.TryParse(minhaSESSAO.LerConfig("EQUIP_DIGICON"), DIGICON_LIBERADO)
            Boolean.TryParse(minhaSESSAO.LerConfig("EQUIP_TRIX"), TRIX_LIBERADO)
            Boolean.TryParse(minhaSESSAO.LerConfig("EQUIP_TECNIBRA"), TECNIBRA_LIBERADO)
            Boolean.TryParse(minhaSESSAO.LerConfig("EQUIP_COMMBOX"), COMMBOX_LIBERADO)
            Boolean.TryParse(minhaSESSAO.LerConfig("EQUIP_IR"), IR_LIBERADO)
            Boolean.TryParse(minhaSESSAO.LerConfig("EQUIP_MAXTEL"), MAXTEL_LIBERADO)
            Boolean.TryParse(minhaSESSAO.LerConfig("EQUIP_VIRDI"), VIRDI_LIBERADO)
            Boolean.TryParse(minhaSESSAO.LerConfig("EQUIP_PROVEU"), PROVEU_LIBERADO)
            Boolean.TryParse(minhaSESSAO.LerConfig("EQUIP_ANVIZ"), Anviz_LIBERADO)
            Boolean.TryParse(minhaSESSAO.LerConfig("EQUIP_CQS"), CQS_LIBERADO)
            Boolean.TryParse(minhaSESSAO.LerConfig("EQUIP_VETRONIC"), Vetronic_LIBERADO)
            Boolean.TryParse(minhaSESSAO.LerConfig("EQUIP_CONTROL_ID"), ControlID_LIBERADO)
            Boolean.TryParse(minhaSESSAO.LerConfig("EQUIP_DIMEP"), DIMEP_LIBERADO)
            Boolean.TryParse(minhaSESSAO.LerConfig("EQUIP_MADIS"), MADIS_LIBERADO)

' Each removal jumps back to this label and rescans from row 0, because RemoveAt shifts the later
' rows' indexes. With rows Henry, Genérico, Topdata, Henry unlicensed and Topdata licensed, the
' first pass removes index 0, and the second pass finds nothing to remove.
EXCLUI_REGISTROS_INICIO:
            ' Despite its name, a True value here means the current row must be removed. Resetting
            ' it on each rescan keeps a previous removal from deleting another row.
            FabricanteLiberado = False

            ' When a row must go, the GoTo leaves the loop with cont1 still holding that row's
            ' index, which RemoveAt then uses.
            For cont1 = 0 To dtResultado.Rows.Count - 1
                ' "marca" reaches the "Marca" column because DataTable column lookup falls back to
                ' a case-insensitive match when there is no exact one.
                Leitora = dtResultado.Rows(cont1).Item("marca").ToString()

                ' Only these sixteen makers can be hidden. A row whose Marca is any other text
                ' is always kept, such as "Genérico", "Galnelia", "BioIT", "ZK" or a maker
                ' read from equipamentos_modelos. The match is exact and case-sensitive.
                If Leitora = "Henry" Then
                    If Not Henry_LIBERADO Then
                        FabricanteLiberado = True
                        GoTo VerificaFabricante
                    End If
                ElseIf Leitora = "Topdata" Then
                    If Not TOPDATA_LIBERADO Then
                        FabricanteLiberado = True
                        GoTo VerificaFabricante
                    End If
                ElseIf Leitora = "Digicon" Then
                    If Not DIGICON_LIBERADO Then
                        FabricanteLiberado = True
                        GoTo VerificaFabricante
                    End If
                ElseIf Leitora = "Commbox" Then
                    If Not COMMBOX_LIBERADO Then
                        FabricanteLiberado = True
                        GoTo VerificaFabricante
                    End If
                ElseIf Leitora = "Trix" Then
                    If Not TRIX_LIBERADO Then
                        FabricanteLiberado = True
                        GoTo VerificaFabricante
                    End If
                ElseIf Leitora = "Tecnibra" Then
                    If Not TECNIBRA_LIBERADO Then
                        FabricanteLiberado = True
                        GoTo VerificaFabricante
                    End If
                ElseIf Leitora = "IR/Schlage" Then
                    If Not IR_LIBERADO Then
                        FabricanteLiberado = True
                        GoTo VerificaFabricante
                    End If
                ElseIf Leitora = "Maxtel" Then
                    If Not MAXTEL_LIBERADO Then
                        FabricanteLiberado = True
                        GoTo VerificaFabricante
                    End If
                ElseIf Leitora = "Virdi" Then
                    If Not VIRDI_LIBERADO Then
                        FabricanteLiberado = True
                        GoTo VerificaFabricante
                    End If
                ElseIf Leitora = "Proveu" Then
                    If Not PROVEU_LIBERADO Then
                        FabricanteLiberado = True
                        GoTo VerificaFabricante
                    End If
                ElseIf Leitora = "Anviz" Then
                    If Not Anviz_LIBERADO Then
                        FabricanteLiberado = True
                        GoTo VerificaFabricante
                    End If
                ElseIf Leitora = "CQS" Then
                    If Not CQS_LIBERADO Then
                        FabricanteLiberado = True
                        GoTo VerificaFabricante
                    End If
                ElseIf Leitora = "Vetronic" Then
                    If Not Vetronic_LIBERADO Then
                        FabricanteLiberado = True
                        GoTo VerificaFabricante
                    End If
                ElseIf Leitora = "Control ID" Then
                    If Not ControlID_LIBERADO Then
                        FabricanteLiberado = True
                        GoTo VerificaFabricante
                    End If
                ElseIf Leitora = "Dimep" Then
                    If Not DIMEP_LIBERADO Then
                        FabricanteLiberado = True
                        GoTo VerificaFabricante
                    End If
                ElseIf Leitora = "Madis" Then
                    If Not MADIS_LIBERADO Then
                        FabricanteLiberado = True
                        GoTo VerificaFabricante
                    End If
                End If
            Next cont1

' The label is also reached by a normal end of the loop. The flag is then still False, so nothing
' is removed and the method moves on to the return.
VerificaFabricante:
            If FabricanteLiberado = True Then
                ' Only one row is removed per pass; the GoTo restarts the scan until a full pass
                ' finds no unlicensed maker.
                dtResultado.Rows.RemoveAt(cont1)
                GoTo EXCLUI_REGISTROS_INICIO
            End If
        End If

        Return dtResultado
    End Function

    ''' <param name="ListarEquipamentosEspeciais">Quando o valor é True, não há pesquisa por marca e modelo, pois primeiro verifica o número no for e depois nos modelos gerais.</param>
    ''' <param name="NaoPesquisarMarcaModelo">Alguns lugares, como na gravação do equipamento não é permitido realizar pesquisas, pois neste momento subimos ao servidor todas as tabelas de equipamentos, mesmo os que não possuem a liberação.</param>
    Public Function RetornaMarca(ByVal IDModelo As Integer,
                                 Optional ByVal ListarEquipamentosEspeciais As Boolean = False,
                                 Optional ByVal NaoPesquisarMarcaModelo As Boolean = False) As String

        ' This default stays as the result for any ID that no Case below sets.
        RetornaMarca = ""

        ' The branch follows the parameter, not the mEQUIP_ESPECIAL value the instance was built
        ' with. The caller must pass the same choice to get names that match the loaded list.
        If Not ListarEquipamentosEspeciais Then
            ' IDs 0 to 28 map to fixed maker names, and these are the same strings RetornaLista
            ' compares against. ID 2 maps to "Henry" even though the normal list has no row 2.
            Select Case IDModelo
                Case 0 : RetornaMarca = "Henry"
                Case 1 : RetornaMarca = "Henry"
                Case 2 : RetornaMarca = "Henry"
                Case 3 : RetornaMarca = "Henry"
                Case 4 : RetornaMarca = "Henry"
                Case 5 : RetornaMarca = "Topdata"
                Case 6 : RetornaMarca = "Genérico"
                Case 7 : RetornaMarca = "Henry"
                Case 8 : RetornaMarca = "Digicon"
                Case 9 : RetornaMarca = "Henry"
                Case 10 : RetornaMarca = "Henry"
                Case 11 : RetornaMarca = "Trix"
                Case 12 : RetornaMarca = "Tecnibra"
                Case 13 : RetornaMarca = "Henry"
                Case 14 : RetornaMarca = "IR/Schlage"
                Case 15 : RetornaMarca = "Maxtel"
                Case 16 : RetornaMarca = "Virdi"
                Case 17 : RetornaMarca = "Henry"
                Case 18 : RetornaMarca = "Proveu"
                Case 19 : RetornaMarca = "Galnelia"
                Case 20 : RetornaMarca = "Anviz"
                Case 21 : RetornaMarca = "Trix"
                Case 22 : RetornaMarca = "Digicon"
                Case 23 : RetornaMarca = "CQS"
                Case 24 : RetornaMarca = "Digicon"
                Case 25 : RetornaMarca = "Vetronic"
                Case 26 : RetornaMarca = "Control ID"
                Case 27 : RetornaMarca = "Dimep"
                Case 28 : RetornaMarca = "Madis"
                ' IDs from 101 up belong to models registered in equipamentos_modelos. "Modelo" is
                ' the fallback if the lookup is skipped or finds no row.
                Case Is >= 101
                    RetornaMarca = "Modelo"

                    ' When NaoPesquisarMarcaModelo is True, no query runs and the result stays
                    ' "Modelo". Otherwise the first column of the first returned row becomes the
                    ' maker name.
                    If Not NaoPesquisarMarcaModelo Then
                        With New Consultas(minhaSESSAO)
                            Dim dt = .RetornaTabela("select marca from equipamentos_modelos where id = " & IDModelo.ToString, 0, False)

                            If dt.Rows.Count <> 0 Then
                                RetornaMarca = dt.Rows(0)(0).ToString
                            End If
                        End With
                    End If

                ' IDs 29 to 100 and negative IDs fall here and give an empty string.
                Case Else : RetornaMarca = ""
            End Select
        Else
            ' The special list only knows IDs 1 and 2. Any other ID leaves the empty default.
            Select Case IDModelo
                Case 1 : RetornaMarca = "Henry"
                Case 2 : RetornaMarca = "Commbox"
            End Select
        End If
    End Function

    Public Function UsaDigital(ByVal IDModelo As Integer) As Boolean
        Dim cont1 As Integer

        ' A linear search of the loaded rows: the first row whose ID matches decides the result.
        ' An ID with no row gives False, not an error.
        For cont1 = 0 To dtEQUIPS.Rows.Count - 1
            ' CInt is needed because Item returns Object. The ID column is Int32 in both branches
            ' of CarregaLista.
            If CInt(dtEQUIPS.Rows(cont1).Item("id")) = IDModelo Then
                Return CBool(dtEQUIPS.Rows(cont1).Item("Digital"))
            End If
        Next

        Return False
    End Function

    Public Function PermiteCancelarManutencaoDigitais(idModelo As Integer) As Boolean
        ' Only model 17 qualifies, and this check does not consult the loaded table.
        Return idModelo = 17
    End Function

    Public Function EnviaMensagemEspecifica(ByVal IDModelo As Integer) As Boolean
        ' Same lookup pattern as UsaDigital: the first matching row wins, and an unknown ID
        ' returns False.
        For Each drLinha As DataRow In dtEQUIPS.Rows
            If CInt(drLinha.Item("id")) = IDModelo Then
                Return CType(drLinha.Item("EnvMensagensEspecificas"), Boolean)
            End If
        Next drLinha

        Return False
    End Function

    Public Function UsaNIdentificadorComLetras(ByVal IDModelo As Integer) As Boolean
        Select Case IDModelo
            ' Model 12 plus every ID above 100, which are the models read from
            ' equipamentos_modelos.
            Case 12, Is > 100
                Return True
            Case Else
                Return False
        End Select
    End Function

    Public Function UsaCodigoEquipamentoComLetras(ByVal IDModelo As Integer) As Boolean
        ' Unlike UsaNIdentificadorComLetras, model 12 is not included here; only IDs above 100
        ' return True.
        If IDModelo > 100 Then
            Return True
        End If

        Return False
    End Function

    Public Sub RetornaDadosPorVersaoEpron(ByVal Modelo As Integer, ByVal VersaoEpron As String, ByRef Serial As Boolean,
                                          ByRef TcpIp As Boolean, ByRef USB As Boolean, ByRef Modem As Boolean,
                                          ByRef LPT As Boolean, ByRef GPRS As Boolean, ByRef Velocidades As String)

        ' The ByRef outputs are written only when a row with this ID exists. For an unknown ID,
        ' every argument keeps the value the caller passed in.
        For Each drLinha As DataRow In dtEQUIPS.Rows
            If CInt(drLinha.Item("id")) = Modelo Then
                Serial = CType(drLinha.Item("Serial"), Boolean)
                TcpIp = CType(drLinha.Item("TCPIP"), Boolean)
                USB = CType(drLinha.Item("USB"), Boolean)
                Modem = CType(drLinha.Item("Modem"), Boolean)
                LPT = CType(drLinha.Item("LPT"), Boolean)
                GPRS = CType(drLinha.Item("GPRS"), Boolean)
                Velocidades = drLinha.Item("VeloDisponiveis").ToString

                ' In the normal list, model 1 with Epron version "6x" loses USB and keeps only the
                ' two lower speeds. Its row otherwise gives USB True and
                ' "9600;19200;57600;115200". The comparison is exact and case-sensitive, so "6X"
                ' does not match.
                If Modelo = 1 And VersaoEpron = "6x" And Not mEQUIP_ESPECIAL Then
                    USB = False
                    Velocidades = "9600;19200"
                End If

                ' Exit Sub stops at the first matching row, so a later row with the same ID is
                ' never read.
                Exit Sub
            End If
        Next drLinha
    End Sub

    Public Function RetornarListaMarcasComLiberacao() As List(Of String)
        ' The list is fixed text in upper case and is not built from dtEQUIPS or from the licence
        ' settings read in RetornaLista.
        Dim lista As New List(Of String)

        With lista
            .Add("HENRY")
            .Add("TOPDATA")
            .Add("GALNELIA")
            .Add("TRIX")
            .Add("PROVEU")

            ' Five names are always returned. DIGICON and TECNIBRA are added only when
            ' EhEstacionamentoNet returns False for the current session.
            If Not EhEstacionamentoNet(minhaSESSAO) Then
                .Add("DIGICON")
                .Add("TECNIBRA")
            End If
        End With

        Return lista
    End Function

    Public Function PermiteEnvioDataHora(ByVal ModeloID As Integer) As Boolean
        ' Reads the EnvDataHora column of the first row with this ID. An unknown ID gives False.
        For i As Integer = 0 To dtEQUIPS.Rows.Count - 1
            If CInt(dtEQUIPS.Rows(i)("id")) = ModeloID Then
                Return CBool(dtEQUIPS.Rows(i)("EnvDataHora"))
            End If
        Next i

        Return False
    End Function

    Public Function PermiteEnvioListaAcesso(ByVal ModeloID As Integer) As Boolean
        ' Reads EnvListaAcesso the same way. For models loaded from equipamentos_modelos, this
        ' column holds whether prg_env_dados was non-null.
        For i As Integer = 0 To dtEQUIPS.Rows.Count - 1
            If CInt(dtEQUIPS.Rows(i)("id")) = ModeloID Then
                Return CBool(dtEQUIPS.Rows(i)("EnvListaAcesso"))
            End If
        Next i

        Return False
    End Function

    Public Function PermiteRecebimentoRegistros(ByVal ModeloID As Integer) As Boolean
        ' Reads RecebeBatidas. It is True for every row except 19, 23 and 27 in the normal list,
        ' so an unknown ID is the usual way to get False.
        For i As Integer = 0 To dtEQUIPS.Rows.Count - 1
            If CInt(dtEQUIPS.Rows(i)("id")) = ModeloID Then
                Return CBool(dtEQUIPS.Rows(i)("RecebeBatidas"))
            End If
        Next i

        Return False
    End Function

    ''' <summary>
    ''' Verifica se o equipamento permite o envio ou recebimento de digitais.
    ''' </summary>
    Public Function PermiteEnviarDigitais(modeloId As Integer) As Boolean
        ' Starts from the Digital flag, then excludes models 18 and 19. Both have Digital set in
        ' the normal list, so they use digital data but cannot send it.
        If UsaDigital(modeloId) Then
            If modeloId <> 18 And modeloId <> 19 Then
                Return True
            End If
        End If

        Return False
    End Function

    Public Function PermiteReceberDigitais(modeloId As Integer) As Boolean
        If UsaDigital(modeloId) Then
            ' Adds models 22 and 24 to the exclusions of PermiteEnviarDigitais. For example, model
            ' 22 has Digital True, so it can send digital data but this returns False for
            ' receiving it.
            If modeloId <> 18 And modeloId <> 19 And modeloId <> 22 And modeloId <> 24 Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Identifica se o equipamento usa o firmware da Digicon.
    ''' </summary>
    Public Shared Function EhFirmwareDigicon(dadosEquip As Equipamentos.stuEQUIPAMENTO) As Boolean
        ' Shared, so it needs no instance or session. It checks the structure's Tipo against the
        ' same two IDs that PermiteReceberDigitais excludes; Digicon model 8 is not counted.
        Return dadosEquip.Tipo = 22 Or dadosEquip.Tipo = 24
    End Function

    ''' <summary>
    ''' Reads both minhaSESSAO and mEQUIP_ESPECIAL, so it can only run after the constructor has set
    ''' them. The table is filled once and never reloaded.
    ''' </summary>
    Private Sub CarregaLista()
        With dtEQUIPS
            ' Rows.Add below fills values by position, so each call must pass these 28 values in
            ' exactly this column order. Adding, removing or reordering a column shifts the
            ' meaning of every argument after it.
            .Columns.Add("ID", Type.GetType("System.Int32"))
            .Columns.Add("Marca", Type.GetType("System.String"))
            .Columns.Add("Modelo", Type.GetType("System.String"))
            .Columns.Add("Offline", Type.GetType("System.Boolean"))
            .Columns.Add("Online", Type.GetType("System.Boolean"))
            .Columns.Add("Serial", Type.GetType("System.Boolean"))
            .Columns.Add("TCPIP", Type.GetType("System.Boolean"))
            .Columns.Add("USB", Type.GetType("System.Boolean"))
            .Columns.Add("Modem", Type.GetType("System.Boolean"))
            .Columns.Add("LPT", Type.GetType("System.Boolean"))
            .Columns.Add("Digital", Type.GetType("System.Boolean"))
            .Columns.Add("Urna", Type.GetType("System.Boolean"))
            .Columns.Add("CtrlVisitantes", Type.GetType("System.Boolean"))
            .Columns.Add("EnvDataHora", Type.GetType("System.Boolean"))
            .Columns.Add("EnvListaAcesso", Type.GetType("System.Boolean"))
            .Columns.Add("EnvListaSirenes", Type.GetType("System.Boolean"))
            .Columns.Add("EnvConfig", Type.GetType("System.Boolean"))
            .Columns.Add("EnvMensagensPadrao", Type.GetType("System.Boolean"))
            .Columns.Add("EnvMensagensEspecificas", Type.GetType("System.Boolean"))
            .Columns.Add("EnvFuncoes", Type.GetType("System.Boolean"))
            .Columns.Add("VeloDisponiveis", Type.GetType("System.String"))
            .Columns.Add("UsaAcionamentoOnline", Type.GetType("System.Boolean"))
            .Columns.Add("PossivelCatraca", Type.GetType("System.Boolean"))
            .Columns.Add("VersoesEpron", Type.GetType("System.String"))
            .Columns.Add("UsaTempoOnline", Type.GetType("System.Boolean"))
            .Columns.Add("GPRS", Type.GetType("System.Boolean"))
            .Columns.Add("RecebeBatidas", Type.GetType("System.Boolean"))
            .Columns.Add("UsaReportarEventosOnline", Type.GetType("System.Boolean"))
        End With

        ' The normal list holds the fixed models plus the database models. The special list holds
        ' just two rows whose IDs overlap normal IDs 1 and 2 but describe other devices.
        If mEQUIP_ESPECIAL = False Then

            'Adiciona os dados de maneira manual somente os equipamentos que possuem compatibilidade
            'com o sistema. Organizaçãoa será sempre: Marca / Modelo / Modo de funcionamento
            With dtEQUIPS.Rows
                ' Of the fixed rows, only models 0, 1 and 3 carry Epron versions and speed lists,
                ' and these values feed RetornaDadosPorVersaoEpron. The normal list has no row
                ' with ID 2.
                .Add(0, "Henry", "Card I", True, True, True, True, False, False, False, False, False, False, True, True, True, True, True, True, True,
                     "9600;19200", False, True, "6x", True, False, True, False)
                .Add(1, "Henry", "Card II / Orion II / Catraca", True, True, True, True, True, False, False, False, True, True, True, True, True, True, True, True, True,
                     "9600;19200;57600;115200", False, True, "6x;7x", True, True, True, False)
                .Add(3, "Henry", "Card V / Orion V / Orion CR / Catraca", True, True, True, True, True, False, False, True, True, True, True, True, True, True, True, True, True,
                     "9600;19200;57600;115200", False, True, "7x", True, True, True, False)
                .Add(4, "Henry", "Bio IP / Bio Prox IP", True, True, False, True, False, False, False, True, False, False, True, False, False, True, False, False, False, "", False, False, "7x", True, False, True, False)
                .Add(5, "Topdata", "Inner", True, True, True, True, False, False, False, True, True, False, True, True, True, True, True, False, False, "", True, True, "", True, False, True, False)
                .Add(6, "Genérico", "Arquivo texto", False, False, False, False, False, False, False, False, False, False, False, False, False, False, False, False, False, "", False, False, "", False, False, True, False)
                .Add(7, "Henry", "Prox IP", True, True, False, True, False, False, False, False, False, False, True, False, False, True, False, False, False, "", False, False, "7x", True, False, True, False)
                .Add(8, "Digicon", "Galnelia McaNet", True, True, False, True, False, False, False, True, False, False, True, True, False, True, False, False, False, "", False, True, "", True, False, True, False)
                .Add(9, "Henry", "Acesso Modular - Principal", True, True, False, True, False, False, False, False, False, False, True, False, False, True, False, False, False, "", False, False, "7x", True, False, True, False)
                .Add(10, "Henry", "Acesso Modular - Controladora", False, True, False, False, False, False, False, False, False, False, False, False, False, True, False, False, False, "", False, False, "", True, False, True, False)
                .Add(11, "Trix", "Linha XTM / Catraca Standard / Max Finger 2", True, True, True, True, False, False, False, True, True, True, True, True, False, True, False, False, False, "", False, True, "", True, False, True, False)
                .Add(12, "Tecnibra", "TCA IHM", True, True, False, True, False, False, False, True, True, False, True, False, False, True, False, False, False, "", False, True, "", True, False, True, False)
                .Add(13, "Henry", "Super Fácil", True, False, True, False, True, False, True, False, False, False, True, False, False, False, False, False, False, "", False, False, "", False, False, True, False)
                .Add(14, "IR/Schlage", "HandKey", True, True, True, True, False, False, False, True, False, False, True, False, False, False, False, False, False, "", False, False, "", True, False, True, False)
                .Add(15, "Maxtel", "UTRM", True, True, False, True, False, False, False, False, False, False, True, True, False, True, True, False, False, "", False, False, "", True, False, True, False)
                .Add(16, "Virdi", "AC2100", True, False, False, True, False, False, False, False, False, False, False, True, False, True, False, False, False, "", False, False, "", False, False, True, False)
                .Add(17, "Henry", "Primme Acesso / Argos / Primme SF", True, True, False, True, False, False, False, True, True, False, True, True, False, True, False, False, False, "", False, True, "", True, False, True, False)
                .Add(18, "Proveu", "Tupã", True, True, False, True, False, False, False, True, False, False, True, True, False, True, False, False, False, "", False, True, "", True, False, True, False)
                .Add(19, "Galnelia", "Biometria Online", False, True, False, False, False, False, False, True, False, False, False, False, False, True, False, False, False, "", False, True, "", True, False, False, False)

                ' The USAR_BIOIT and EQUIP_ZK settings change only the Marca and Modelo text of
                ' rows 20 and 21. Their capability flags stay the same either way.
                Dim usarBioIT As Boolean = False
                Dim mMarca As String = ""
                Dim mModelo As String = ""
                Dim usarZK As Boolean

                ' A missing or unparsable setting leaves usarBioIT False, so row 20 keeps the
                ' Anviz text that RetornaLista can filter by licence.
                Boolean.TryParse(minhaSESSAO.LerConfig("USAR_BIOIT"), usarBioIT)
                mMarca = If(usarBioIT = False, "Anviz", "BioIT")
                mModelo = If(usarBioIT = False, "VF 30 / VP 30", "BT300/BT301")

                .Add(20, mMarca, mModelo, True, False, True, True, True, False, False, True, False, False, True, True, False, True, True, False, False, "", False, True, "", True, False, True, False)

                ' usarZK has no initializer, but TryParse assigns it on every path, False when
                ' parsing fails.
                Boolean.TryParse(minhaSESSAO.LerConfig("EQUIP_ZK"), usarZK)
                mMarca = If(usarZK = False, "Trix", "ZK")
                mModelo = If(usarZK = False, "Linha Biometrix e Outros", "Linha ZK")

                ' Row 21 is the only fixed row besides 26 with the eight-speed list and with
                ' EnvFuncoes, GPRS and UsaReportarEventosOnline set.
                .Add(21, mMarca, mModelo, True, False, True, True, False, False, False, True, False, True, True, True, True, True, True, True, True, "1200;2400;4800;9600;19200;38400;57600;115200", False, False, "", True, True, True, True)
                .Add(22, "Digicon", "McaNet", True, True, False, True, False, False, False, True, True, False, True, True, False, True, False, False, False, "", False, True, "", True, False, True, False)
                .Add(23, "CQS", "Linha TCA", True, True, True, False, False, False, False, False, False, False, True, False, False, False, False, False, False, "", False, True, "", True, False, False, False)
                .Add(24, "Digicon", "Mca", True, True, False, True, False, False, False, True, True, False, True, True, False, True, False, False, False, "", False, True, "", True, False, True, False)
                .Add(25, "Vetronic", "Mega Z", True, True, False, True, False, False, False, False, False, False, True, True, False, True, False, False, False, "", False, True, "", True, False, True, False)
                .Add(26, "Control ID", "Linha CX", True, False, True, True, False, False, False, True, False, True, True, True, True, True, True, True, True, "1200;2400;4800;9600;19200;38400;57600;115200", False, False, "", True, True, True, True)
                .Add(27, "Dimep", "BioPoint II S", False, True, False, True, False, False, False, False, False, False, False, False, False, False, False, False, False, "", False, True, "", True, False, False, False)
                .Add(28, "Madis", "MD 2701", True, True, False, True, False, False, False, False, False, False, True, True, False, False, False, False, False, "", False, True, "", True, False, True, False)
            End With

            Dim conexao As New Consultas(minhaSESSAO)
            Dim dt As DataTable

            ' The registered models are appended after the fixed rows in marca, modelo order.
            ' Their IDs are expected to be above 100, which the ID-based checks and RetornaMarca
            ' rely on.
            dt = conexao.RetornaTabela("select * from equipamentos_modelos order by marca, modelo", 0, False)

            For i As Integer = 0 To dt.Rows.Count - 1
                Dim liberaSerial As Boolean = False
                Dim liberaEnvConfig As Boolean = False

                'Nota 3: caso receba o valor "NULL" do campo prg_env_dados,
                'significa que o equipamento não envia dados online, apenas offline
                'Nota 4: caso receba o valor "NULL" do campo prg_configuracao,
                'significa que o equipamento apenas coleta dados. Não envia e recebe
                liberaSerial = Not IsDBNull(dt.Rows(i)("prg_env_dados"))
                ' liberaEnvConfig fills the EnvConfig position. Both flags depend only on whether
                ' the column is DBNull, not on its content.
                liberaEnvConfig = Not IsDBNull(dt.Rows(i)("prg_configuracao"))

                With dtEQUIPS.Rows
                    'Identificador | Marca | Modelo | Offline | Online | Serial | TCPIP | USB | Modem | LPT |
                    '    Digital? | Urna? | CtrlVisitantes? | EnvDataHora? | EnvListaAcesso? | EnvListaSirenes? |
                    '    EnvConfig? | EnvMensagensPadrao? | EnvMensagensEspecificas? | EnvFuncoes? | VeloDisponiveis |
                    '    UsaAcionamentoOnline? | PossivelCatraca? | VersoesEpron | UsaTempoOnline? | GPRS? |
                    '    RecebeBatidas? | UsaReportarEventosOnline?

                    .Add(CInt(dt.Rows(i)("id")), dt.Rows(i)("Marca"), dt.Rows(i)("Modelo"), True, False, False, False, False, False, False,
                        CType(dt.Rows(i)("usa_digitais"), Boolean), False, False, False, liberaSerial, False, liberaEnvConfig, False, False, False,
                        "", False, False, "", False, False, True, False)
                End With
            Next

            ' The query result is no longer needed once its values have been copied into dtEQUIPS.
            dt.Dispose()
        Else

            'Adiciona os dados de maneira manual somente os equipamentos que possuem compatibilidade
            'com o sistema. Organizaçãoa será sempre: Marca / Modelo / Modo de funcionamento
            With dtEQUIPS.Rows
                ' In the special list, ID 1 is a different device from normal model 1. This
                ' row has no Digital flag, a single speed and no Epron versions, so the "6x"
                ' rule in RetornaDadosPorVersaoEpron does not apply to it when ID 1 is passed.
                .Add(1, "Henry", "Placa Controladora", False, True, True, True, False, False, False, False, False, False, False, False, False, True, False, False, False, "9600", False, False, "", False, False, True, False)
                ' Commbox appears only in this special list, yet RetornaLista still filters it by
                ' EQUIP_COMMBOX when the list is requested with restrictions.
                .Add(2, "Commbox", "Multi I/O series", False, True, False, True, False, False, False, False, False, False, False, False, False, True, False, False, False, "", False, False, "", True, False, True, False)
            End With
        End If
    End Sub
End Class
