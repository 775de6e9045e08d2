' Checks the product licence through the COM object vhc.clsREG_SEC and stores the licence settings
' in the database and in the session configuration. The constructor creates that COM object.
' RetornaConfigsDLL builds a snapshot from the config table, the session keys and live record
' counts, and RetornaRegistrosPendentes feeds that snapshot and the registro_sistema keys to the
' object. On OK, RetornaRegistrosPendentes stamps SisConfig, which later snapshots read back.
' Dates are kept as five characters: the last digit of the year, then MMdd. Option Strict Off is
' needed for the late-bound CreateObject casts and for implicit conversions such as counts used as
' Booleans.
Option Strict Off
Imports Galnelia.DBA
Public Class RegistroSistema


#Region "Declarações"

    ''' <summary>
    ''' Result codes returned by RetornaRegistrosPendentes. Each one, except ErroAoConectar and
    ''' ErroAoCriarDLL, is mapped from a vhc status of matching meaning; ErroAoCriarDLL is returned
    ''' when the COM object is missing.
    ''' </summary>
    Public Enum SituacoesRegistro As Integer
        OK = 0
        RegistroNaoConfigurado = 1
        LimitePessoasExcedido = 2
        LimiteEquipamentosExcedido = 3
        ErroAoConectar = 4
        ErroAoCriarDLL = 5
        DataDoWindowsAlterada = 6
        ValidadeExcedida = 7
        LimiteDeTentativasExcedido = 8
        LimiteVisitantesExcedido = 9
    End Enum

    ''' <summary>
    ''' Person-limit tiers, stored as a Byte in quantidade_pessoas. The numeric order is not the
    ''' size order. The values must match vhc.TiposQuantidadesPessoas, because the code converts
    ''' between the two enums by number.
    ''' </summary>
    Public Enum TiposQuantidadesPessoas As Byte
        Ate200 = 0
        Ate1000 = 1
        Ate10000 = 2
        Ilimitado = 3
        Ate400 = 4
        Ate600 = 5
        Ate800 = 6
        Ate2000 = 7
        Ate3000 = 8
        Ate5000 = 9
        Ate15000 = 10
        Ate20000 = 11
    End Enum

    ''' <summary>
    ''' Session used for database access, config keys, error logging and audit logging by every
    ''' method.
    ''' </summary>
    Private minhaSESSAO As Sessao
    ''' <summary>
    ''' COM licence object. It stays Nothing when creation fails, and the public methods that use it
    ''' test for that first.
    ''' </summary>
    Private objREGISTRO As vhc.clsREG_SEC

#End Region

#Region "Construtor"

    ''' <summary>
    ''' Creation errors are logged rather than rethrown, so the instance is always usable; licence
    ''' checks then report failure instead of crashing.
    ''' </summary>
    Public Sub New(ByRef SessaoAtual As Sessao)
        minhaSESSAO = SessaoAtual
        Try
            Me.CriaNovoObjetoDLL()
        Catch ex As Exception
            modPUBLICO.GravaErro(minhaSESSAO, ex)
            objREGISTRO = Nothing
        End Try

    End Sub

#End Region

#Region "Métodos Públicos"

    ' Retorna se o registro do sistema tem autorização de roda sem HD
    Public Function PermiteSemHD() As Boolean
        ' Delegates to the HDX= code check on Config_Especial; the vhc object is not consulted.
        Return Me.HDX_Habilitado
    End Function

    ' Salva o registro de configuração da tabela registro_sistema_config
    Public Function SalvarConfigRegistro(ByVal QuantidadePessoas As TiposQuantidadesPessoas, ByVal NEquipamentos As Integer, ByVal NEventos As Integer, ByVal MWeb As Boolean, Optional ByVal DataValidade As Date = Nothing, Optional ByVal MiniAcesso As Boolean = False, Optional TipoMensalidade As Boolean = False) As Boolean
        ' Writes the tier and the counts to registro_sistema_config, then writes the expiry date,
        ' payment flag and registration date to session config. Only the session keys are skipped
        ' when the update fails.
        Dim tvBanco As IDBConnection, mSQL As String = ""

        ' Zero or negative equipment counts are raised to 1, the same floor that
        ' RetornaConfigRegistro applies when reading.
        If NEquipamentos <= 0 Then NEquipamentos = 1

        Try
            tvBanco = modPUBLICO.Cria_Database(minhaSESSAO)

            ' Atualiza o registro no banco
            tvBanco.Inicia_Update("registro_sistema_config")
            tvBanco.Insere_Campo("quantidade_pessoas", CByte(QuantidadePessoas), TiposCampos.Numero)
            tvBanco.Insere_Campo("n_equipamentos", NEquipamentos, TiposCampos.Numero)
            tvBanco.Insere_Campo("n_eventos", NEventos, TiposCampos.Numero)
            tvBanco.Insere_Campo("tipo_web", MWeb, TiposCampos.Booleano)
            tvBanco.Insere_Campo("mini_acesso", MiniAcesso, TiposCampos.Booleano)

            ' Success requires Atualiza to report 1. Any other result, or an exception, returns
            ' False without writing the session keys.
            If tvBanco.Atualiza = 1 Then

                ' An omitted DataValidade is Date.MinValue, so mSQL stays empty and ConfigDB is
                ' cleared. Readers treat an empty ConfigDB as no expiry date.
                If (Not IsNothing(DataValidade)) And (DataValidade > Date.MinValue) Then
                    ' Example: 25 Mar 2017 gives "7" followed by "0325", so "70325".
                    mSQL = DataValidade.Year.ToString.Substring(DataValidade.Year.ToString.Length - 1) 'último digito
                    mSQL = mSQL & DataValidade.ToString("MMdd")
                End If

                minhaSESSAO.SalvarConfig("ConfigDB", mSQL)
                minhaSESSAO.SalvarConfig("RegMensalidade", CStr(TipoMensalidade))

                minhaSESSAO.SalvarConfig("DataRegistroSistema", Date.Now.ToShortDateString)
                modPUBLICO.GeraLog(minhaSESSAO, LOG_SISTEMA.ConfiguracaoRegistroSistema, "")
                Return True
            End If

            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' Retorna as informações do registro do sistema
    Public Function RetornaConfigRegistro(ByRef QuantidadePessoas As TiposQuantidadesPessoas, ByRef NEquipamentos As Integer, ByVal NEventos As Integer, ByRef MWeb As Boolean, ByRef DataValidade As Date, ByRef MiniAcesso As Boolean, ByRef TipoMensalidade As Boolean) As Boolean
        ' Reads the config row and decodes ConfigDB into DataValidade. Any exception, including a
        ' malformed ConfigDB, makes the result False even after the row was read.
        Dim tabTEMP As DataTable
        Dim tvBanco As IDBConnection
        Dim DataTexto As String
        Dim DataTemp As String

        Try
            tvBanco = modPUBLICO.Cria_Database(minhaSESSAO)

            ' Consulta o registro no banco
            tabTEMP = tvBanco.RetornaTabela("SELECT * FROM registro_sistema_config", 0)
            ' With no row, the ByRef outputs keep the caller's values, but the date and payment
            ' flag below are still read.
            If tabTEMP.Rows.Count = 0 Then
                RetornaConfigRegistro = False
            Else
                QuantidadePessoas = CByte(tabTEMP.Rows(0).Item("quantidade_pessoas"))
                NEquipamentos = tabTEMP.Rows(0).Item("n_equipamentos")
                NEventos = tabTEMP.Rows(0).Item("n_eventos")
                MWeb = tabTEMP.Rows(0).Item("tipo_web")
                MiniAcesso = tabTEMP.Rows(0).Item("mini_acesso")

                ' Same floor as on save, so a stored 0 is reported as one device.
                If NEquipamentos = 0 Then NEquipamentos = 1

                RetornaConfigRegistro = True
            End If
            tabTEMP.Dispose()

            ' Stays Date.MinValue when ConfigDB is empty.
            DataValidade = Date.MinValue

            DataTexto = minhaSESSAO.LerConfig("ConfigDB")

            ' A nonzero Length counts as True under Option Strict Off.
            If DataTexto.Length Then
                ' Decoding fixes the decade at 201x: first digit 7 becomes 2017.
                DataTemp = "201" + DataTexto.Substring(0, 1)
                ' Builds dd/MM/yyyy, for example "70325" becomes "25/03/2017". CDate parses it
                ' with the current culture, so that culture must read day first.
                DataTemp = DataTexto.Substring(3, 2) + "/" + DataTexto.Substring(1, 2) + "/" + DataTemp
                DataValidade = CDate(DataTemp)
            End If

            ' TryParse leaves False when RegMensalidade is missing or not a Boolean string.
            Boolean.TryParse(minhaSESSAO.LerConfig("RegMensalidade"), TipoMensalidade)
        Catch ex As Exception
            RetornaConfigRegistro = False
        End Try
    End Function

    ''' <summary>
    ''' Sends the config snapshot and every stored product key to the vhc object, converts its
    ''' status to the local enum, and copies the pending entries into dtREGISTROS. IniciaConfigs
    ''' must run before the keys are loaded, and the keys must be loaded before
    ''' ProcessaRegistrosPendentes.
    ''' </summary>
    Public Function RetornaRegistrosPendentes(dtREGISTROS As DataTable) As SituacoesRegistro
        Dim NumPessoas As Integer
        Dim NumPessoasMax As Integer
        Dim Empresa As String = ""
        Dim Situacao As SituacoesRegistro

        Dim sta As vhc.SituacoesRegistro

        Dim Chave As String
        Dim StrChaves As String = ""
        Dim tabTemp As DataTable

        ' Without the COM object, nothing is queried and ErroAoCriarDLL is returned.
        If IsNothing(objREGISTRO) Then
            Return SituacoesRegistro.ErroAoCriarDLL
        End If

        objREGISTRO.IniciaConfigs(Me.RetornaConfigsDLL)

        Dim consulta As New Consultas(minhaSESSAO)
        tabTemp = consulta.RetornaTabela("select codigo_produto, chave from registro_sistema", 0, False)
        objREGISTRO.PreparaTabRegistroSistema()
        For i As Integer = 0 To tabTemp.Rows.Count - 1
            ' A null key is sent as an empty string, so every stored product row still reaches the
            ' object.
            If IsDBNull(tabTemp.Rows(i).Item(1)) Then
                Chave = ""
            Else
                Chave = tabTemp.Rows(i).Item(1).ToString
            End If
            objREGISTRO.InsereTabRegistroSistema(CInt(tabTemp.Rows(i).Item(0)), Chave)

        Next
        ' The status depends both on the snapshot given to IniciaConfigs and on the keys inserted
        ' above.
        sta = objREGISTRO.ProcessaRegistrosPendentes()

        ' LimiteFuncoesExcedido becomes LimiteDeTentativasExcedido. Any status not listed leaves
        ' Situacao at its default of 0, which is OK, and that also triggers the SisConfig stamp
        ' below.
        Select Case sta
            Case vhc.SituacoesRegistro.LimiteEquipamentosExcedido
                Situacao = SituacoesRegistro.LimiteEquipamentosExcedido
            Case vhc.SituacoesRegistro.LimitePessoasExcedido
                Situacao = SituacoesRegistro.LimitePessoasExcedido
            Case vhc.SituacoesRegistro.RegistroNaoConfigurado
                Situacao = SituacoesRegistro.RegistroNaoConfigurado
            Case vhc.SituacoesRegistro.DataAlterada
                Situacao = SituacoesRegistro.DataDoWindowsAlterada
            Case vhc.SituacoesRegistro.ValidadeExcedida
                Situacao = SituacoesRegistro.ValidadeExcedida
            Case vhc.SituacoesRegistro.LimiteFuncoesExcedido
                Situacao = SituacoesRegistro.LimiteDeTentativasExcedido
            Case vhc.SituacoesRegistro.LimiteVisitantesExcedido
                Situacao = SituacoesRegistro.LimiteVisitantesExcedido
            Case vhc.SituacoesRegistro.OK
                Situacao = SituacoesRegistro.OK
        End Select

        If IsNothing(dtREGISTROS) Then
            dtREGISTROS = New DataTable()
        End If

        ' Rewinds the object's registration cursor so the loop below starts at the first entry.
        objREGISTRO.TabRegistroMovePrimeiro()

        ' Preparar a tabela
        With dtREGISTROS
            ' The schema is rebuilt on each call. Values are added in column order straight from
            ' the four TabRegistroDados outputs.
            .Columns.Clear()
            .Columns.Add("IDProduto", GetType(Int32))
            .Columns.Add("IDEmpresa", GetType(Int32))
            .Columns.Add("Nome", GetType(String))
            .Columns.Add("Registro", GetType(String))
        End With

        ' TabRegistroDados fills the ByRef variables and returns False when no entries remain.
        While objREGISTRO.TabRegistroDados(NumPessoas, NumPessoasMax, Empresa, StrChaves)
            ' mostra uma que é pendente
            dtREGISTROS.Rows.Add(NumPessoas, NumPessoasMax, Empresa, StrChaves)
        End While

        ' Only a clean check records today's date in SisConfig; RetornaConfigsDLL later passes it
        ' to the object as DataSisCfg.
        If Situacao = SituacoesRegistro.OK Then
            ' atualiza validade
            Dim siscfg As String = Now.Year.ToString.Substring(Now.Year.ToString.Length - 1)
            ' Same five-character form as ConfigDB, for example 5 Nov 2024 gives "41105".
            siscfg &= Now.ToString("MMdd")
            minhaSESSAO.SalvarConfig("SisConfig", siscfg)
        End If

        Return Situacao

    End Function

    ' Verifica se e necessario mostrar o aviso de vencimico da mensalidade do regsitro
    Public Function MostrarAvisoRegistroMensalidade(ByRef dataVencimento As String) As Boolean
        ' dataVencimento returns either empty or the decoded dd/MM/201y text, and the result is
        ' True only when that date falls between today and ten days from now.
        dataVencimento = minhaSESSAO.LerConfig("ConfigDB")

        If dataVencimento = String.Empty Then
            ' Registro nao configurado 
            Return False
        Else
            ' Decodes the same way as RetornaConfigRegistro; "70325" becomes "25/03/2017".
            dataVencimento = dataVencimento.Substring(3, 2) & "/" & dataVencimento.Substring(1, 2) & "/201" & dataVencimento.Substring(0, 1)

            ' The due date is at midnight and the upper bound includes the current time of day. A
            ' date exactly ten days ahead therefore still warns, and a date already past does not.
            If CDate(dataVencimento) <= DateTime.Now.AddDays(10) And CDate(dataVencimento) >= DateTime.Now.Date Then
                Return True
            Else
                Return False
            End If
        End If

    End Function

    ' Tenta fazer um registro no sistem, com o cod do produto especificado e a tentativachave
    Public Function RegistraSistema(ByVal IDProduto As Integer, ByVal TentativaChave As String) As Boolean
        ' Stores the key only after the vhc object accepts it for this product. The result does
        ' not reflect whether the delete and insert succeed.
        Dim tvBanco As IDBConnection

        If IsNothing(objREGISTRO) Then RegistraSistema = False : Exit Function
        ' A rejected key, or a missing COM object, leaves registro_sistema untouched.
        If objREGISTRO.ComparaChaveRegistro(IDProduto, TentativaChave, True) Then

            tvBanco = modPUBLICO.Cria_Database(minhaSESSAO)

            ' Deleting first keeps one row per product from this path, so registering again
            ' replaces the earlier key.
            tvBanco.Inicia_Delete("registro_sistema")
            tvBanco.Insere_Where("codigo_produto", IDProduto, TiposCampos.Numero, "=")
            tvBanco.Atualiza()

            ' Insere o registro no banco
            tvBanco.Inicia_Insert("registro_sistema")
            tvBanco.Insere_Campo("codigo_produto", IDProduto, TiposCampos.Numero)
            tvBanco.Insere_Campo("chave", TentativaChave, TiposCampos.Texto)
            ' The registration is always attached to company id 1, the same company
            ' RetornaConfigsDLL reads for the CNPJ and name.
            tvBanco.Insere_Campo("empresa_id", 1, TiposCampos.Numero)

            tvBanco.Atualiza()

            modPUBLICO.GeraLog(minhaSESSAO, LOG_SISTEMA.RegistroDoSistemaAlterado, "PRD=" & IDProduto.ToString)
            RegistraSistema = True
        Else
            RegistraSistema = False
        End If
    End Function

    ' Retorna se o registro possui auorização para rodar em rede
    Public Function PermiteRodarEmRede() As Boolean
        ' Without the COM object, network use is denied.
        If IsNothing(objREGISTRO) Then Return False
        Return objREGISTRO.PermiteRodarEmRede
    End Function

    ' Limpa o registro do produto
    Public Sub LimparRegistro()
        ' With no Insere_Where, the delete removes keys for all products. Clearing SisConfig also
        ' drops the last successful check date, while ConfigDB and the config table are kept.
        Dim tvBanco As IDBConnection = modPUBLICO.Cria_Database(minhaSESSAO)
        tvBanco.Inicia_Delete("registro_sistema")
        tvBanco.Atualiza()
        minhaSESSAO.SalvarConfig("SisConfig", "")
    End Sub

#End Region

#Region "Métodos Privados"

    ' Returna o código do fabricante de equipamentos mais usado no sistema
    Private Function RetornaFabricante() As String
        ' Finds the equipment type with the most devices, asks ListaEquipamentosDisponiveis for
        ' its brand name, and looks that name up in a local table of numeric codes. It returns
        ' "000" when there is no equipment or no match.
        Dim tabEquipamentos As DataTable
        Dim i As Integer
        Dim tabFabricantes(,) As String
        Dim temp As String
        Dim id_marca As String = "000"

        ' ReDim gives 30 rows, indexes 0 to 29. Column 0 holds the numeric code and column 1 the
        ' brand name matched against RetornaMarca.
        ReDim tabFabricantes(29, 1)

        tabFabricantes(0, 0) = "89"
        tabFabricantes(0, 1) = "Ahgora"

        tabFabricantes(1, 0) = "6"
        tabFabricantes(1, 1) = "Almitec"

        tabFabricantes(2, 0) = "90"
        tabFabricantes(2, 1) = "Biocontroll"

        tabFabricantes(3, 0) = "51"
        tabFabricantes(3, 1) = "Comet"

        tabFabricantes(4, 0) = "45"
        tabFabricantes(4, 1) = "Commbox"

        tabFabricantes(5, 0) = "29"
        tabFabricantes(5, 1) = "Control ID"

        tabFabricantes(6, 0) = "16"
        tabFabricantes(6, 1) = "CQS"

        tabFabricantes(7, 0) = "66"
        tabFabricantes(7, 1) = "Digicon"

        tabFabricantes(8, 0) = "91"
        tabFabricantes(8, 1) = "Dimep"

        tabFabricantes(9, 0) = "50"
        tabFabricantes(9, 1) = "Diponto"

        tabFabricantes(10, 0) = "3"
        tabFabricantes(10, 1) = "Henry"

        tabFabricantes(11, 0) = "92"
        tabFabricantes(11, 1) = "Inforcomp"

        tabFabricantes(12, 0) = "17"
        tabFabricantes(12, 1) = "KL"

        tabFabricantes(13, 0) = "53"
        tabFabricantes(13, 1) = "Madis Rodbel"

        tabFabricantes(14, 0) = "47"
        tabFabricantes(14, 1) = "Maxs Sistem"

        tabFabricantes(15, 0) = "33"
        tabFabricantes(15, 1) = "MfTech"

        tabFabricantes(16, 0) = "48"
        tabFabricantes(16, 1) = "NeoTempus"

        tabFabricantes(17, 0) = "18"
        tabFabricantes(17, 1) = "Proveu"

        tabFabricantes(18, 0) = "30"
        tabFabricantes(18, 1) = "RW"

        tabFabricantes(19, 0) = "49"
        tabFabricantes(19, 1) = "Smart BR"

        tabFabricantes(20, 0) = "4"
        tabFabricantes(20, 1) = "Tecnibra"

        tabFabricantes(21, 0) = "28"
        tabFabricantes(21, 1) = "Topdata"

        tabFabricantes(22, 0) = "74"
        tabFabricantes(22, 1) = "Trilobit"

        tabFabricantes(23, 0) = "52"
        tabFabricantes(23, 1) = "Trix"

        tabFabricantes(24, 0) = "93"
        tabFabricantes(24, 1) = "Vetronic"

        tabFabricantes(25, 0) = "65"
        tabFabricantes(25, 1) = "Wellcare"

        tabFabricantes(26, 0) = "44"
        tabFabricantes(26, 1) = "ZK"

        tabFabricantes(27, 0) = "46"
        tabFabricantes(27, 1) = "Zuchi"

        tabFabricantes(28, 0) = "94"
        tabFabricantes(28, 1) = "Biometrus"

        tabFabricantes(29, 0) = "95"
        tabFabricantes(29, 1) = "Keypass"

        Dim consulta As New Consultas(minhaSESSAO)
        Dim listaEquips As New ListaEquipamentosDisponiveis(minhaSESSAO, False)
        ' Sorting by count descending puts the most common type in row 0; ties keep whatever order
        ' the database returns.
        tabEquipamentos = consulta.RetornaTabela("select tipo, count(tipo) as c from equipamentos group by tipo order by c desc", 0, False)

        If tabEquipamentos.Rows.Count Then
            If Not IsDBNull(tabEquipamentos.Rows(0).Item("c")) And Not IsDBNull(tabEquipamentos.Rows(0).Item("tipo")) Then
                temp = listaEquips.RetornaMarca(CInt(tabEquipamentos.Rows(0).Item("tipo")), False, False)

                ' Brand names are compared case-insensitively, and the first match wins.
                For i = 0 To UBound(tabFabricantes, 1)
                    If String.Compare(temp, tabFabricantes(i, 1), True) = 0 Then
                        ' The code is padded to three digits, for example "3" becomes "003" and
                        ' "89" becomes "089".
                        id_marca = CInt(tabFabricantes(i, 0)).ToString("000")
                        Exit For
                    End If
                Next
            End If
        End If

        Return id_marca
    End Function

    ' Retorna se o sistema possui licença de HD explorator
    Private Function HDX_Habilitado() As Boolean
        ' Compares the six characters after HDX= in Config_Especial with a code derived from the
        ' first company name. Every other path falls through to the Boolean default, False.
        Dim cnpjid As String = ""
        Dim consulta As New Consultas(minhaSESSAO)
        Dim localizador As Integer
        Dim strCNPJ As String
        Dim totalnome As Integer
        Dim tabTemp As DataTable
        Dim codigohd As String = ""
        Dim i As Integer

        strCNPJ = minhaSESSAO.LerConfig("Config_Especial")
        ' The search is case-insensitive because the config text is uppercased before IndexOf.
        localizador = strCNPJ.ToUpper.IndexOf("HDX=")
        If localizador <> -1 Then
            ' Substring throws when fewer than six characters follow HDX=, and this method has no
            ' Try.
            cnpjid = strCNPJ.Substring(localizador + 4, 6)

            ' Without a company row or a name, codigohd stays empty and can never equal the
            ' six-character cnpjid.
            tabTemp = consulta.RetornaTabela("select nome from empresas order by id", 1, False)
            If tabTemp.Rows.Count Then
                If Not IsDBNull(tabTemp.Rows(0).Item(0)) Then
                    strCNPJ = tabTemp.Rows(0).Item(0).ToString.ToUpper
                    For i = 0 To strCNPJ.Length - 1
                        ' Sums the character codes of the uppercased name times 13. For "AB":
                        ' (65+66)*13 = 1703.
                        totalnome += (Asc(strCNPJ(i)) * 13)
                    Next

                    codigohd = totalnome.ToString
                    ' Keeps the last six digits or left-pads with zeros, so 1703 becomes "001703"
                    ' and 1234567 becomes "234567".
                    If codigohd.Length > 6 Then
                        codigohd = codigohd.Substring(codigohd.Length - 6, 6)
                    Else
                        codigohd = codigohd.PadLeft(6, "0"c)
                    End If
                End If
            End If
            If cnpjid = codigohd Then
                Return True
            End If
        End If
    End Function

    ' Retorna as informações do registro do sistema no formado da enum stuCONFIGS_REGISTRO
    Private Function RetornaConfigsDLL() As vhc.stuCONFIGS_REGISTRO
        ' Builds the snapshot the vhc object checks: config values, raw date keys, system kind,
        ' company 1 data and live counts of people, devices and visitors. Every call runs several
        ' queries.
        Dim cng As vhc.stuCONFIGS_REGISTRO
        Dim strUUID As String = "3B28643B-B4AF-451C-B333-AAB8B5C890AE"
        ' The struct is created late-bound through its ProgID, so creation failures surface here
        ' as COM exceptions.
        Dim obj As Object = CreateObject("vhc.stuCONFIGS_REGISTRO")
        cng = CType(obj, vhc.stuCONFIGS_REGISTRO)

        Dim DataRegistro As Date
        Dim QP As TiposQuantidadesPessoas
        Dim Mensalidade As Boolean
        Dim consulta As Consultas
        Dim tabTEMP As DataTable
        Dim NEventos As Integer

        cng.CodFabricante = Me.RetornaFabricante()
        cng.DataSisCfg = minhaSESSAO.LerConfig("SisConfig")
        cng.DataValidade = minhaSESSAO.LerConfig("ConfigDB")
        ' The config fields are passed ByRef, so they receive the table values. The result is
        ' ignored, so a missing row leaves them at their defaults.
        Me.RetornaConfigRegistro(QP, cng.NEquipamentos, NEventos, cng.TipoWeb, DataRegistro, cng.MiniAcesso, Mensalidade)

        ' Each group of three session types maps to one vhc system kind; any other session type
        ' falls to AcessoNet.
        If (minhaSESSAO.TipoSistema = TiposSistema.ClubeNet) Or (minhaSESSAO.TipoSistema = TiposSistema.ModuloConsumoClubeNet) Or (minhaSESSAO.TipoSistema = TiposSistema.ServicodeComunicacaoOnlineClubeNet) Then
            cng.TSistema = vhc.TipoSistema.ClubeNet
        Else
            If (minhaSESSAO.TipoSistema = TiposSistema.AcademiaNet) Or (minhaSESSAO.TipoSistema = TiposSistema.ModuloConsumoAcademiaNet) Or (minhaSESSAO.TipoSistema = TiposSistema.ServicodeComunicacaoOnlineAcademiaNet) Then
                cng.TSistema = vhc.TipoSistema.AcademiaNet
            Else
                If (minhaSESSAO.TipoSistema = TiposSistema.EstacionamentoNet) Or (minhaSESSAO.TipoSistema = TiposSistema.ModuloEstacaoEstacionamentoNet) Or (minhaSESSAO.TipoSistema = TiposSistema.ServicoDeComunicacaoOnlineEstacionamentoNet) Then
                    cng.TSistema = vhc.TipoSistema.EstacionamentoNet
                Else
                    cng.TSistema = vhc.TipoSistema.AcessoNet
                End If
            End If
        End If

        cng.TipoMensalidade = Mensalidade
        ' Converts by number, which relies on both enums having the same numbering.
        cng.QuantidadePessoas = CType(QP, vhc.TiposQuantidadesPessoas)

        consulta = New Consultas(minhaSESSAO)

        ' The licence always uses company id 1. Without that row the CNPJ and name stay empty and
        ' RegEmpresaID is not set.
        tabTEMP = consulta.RetornaTabela("select id,cnpj, nome from empresas where id = 1 order by id", 0, False)
        cng.RegEmpresaCNPJ = ""
        cng.RegEmpresaNome = ""
        If tabTEMP.Rows.Count Then
            cng.RegEmpresaID = CInt(tabTEMP.Rows(0).Item("id"))
            If Not IsDBNull(tabTEMP.Rows(0).Item("cnpj")) Then
                cng.RegEmpresaCNPJ = tabTEMP.Rows(0).Item("cnpj").ToString
            End If

            If Not IsDBNull(tabTEMP.Rows(0).Item("nome")) Then
                cng.RegEmpresaNome = tabTEMP.Rows(0).Item("nome").ToString
            End If
        End If

        cng.RodandoPorRede = minhaSESSAO.ExecutandoViaRede
        cng.SemHD = Me.HDX_Habilitado

        ' clientes
        tabTEMP = consulta.RetornaTabela("select count(id) from pessoas where classificacao_id <> 1 and estado <> 3", 0, False)
        ' Counts people whose classificacao_id is not 1 and whose estado is not 3; those two
        ' values also separate visitors from people here.
        If Not IsDBNull(tabTEMP.Rows(0).Item(0)) Then cng.SistemaNPessoas = CInt(tabTEMP.Rows(0).Item(0))
        ' equips
        tabTEMP = consulta.RetornaTabela("select count(id) from equipamentos", 0, False)
        If Not IsDBNull(tabTEMP.Rows(0).Item(0)) Then cng.SistemaNEquips = CInt(tabTEMP.Rows(0).Item(0))

        ' Only for the kind set by the third branch above, estacoes rows are added to the device
        ' count.
        If cng.TSistema = vhc.TipoSistema.EstacionamentoNet Then
            tabTEMP = consulta.RetornaTabela("select count(id) from estacoes", 0, False)
            If Not IsDBNull(tabTEMP.Rows(0).Item(0)) Then cng.SistemaNEquips += CInt(tabTEMP.Rows(0).Item(0))
        End If

        ' Visitors are counted only while classificacao_id is 1, estado is not 3 and
        ' n_identificador is set.
        tabTEMP = consulta.RetornaTabela("select count(id) from pessoas where classificacao_id = 1 and estado <> 3 and n_identificador is not null", 0, False)
        If Not IsDBNull(tabTEMP.Rows(0).Item(0)) Then cng.SistemaNVisitantesAtivos = CInt(tabTEMP.Rows(0).Item(0))

        Return cng
    End Function

    ''' <summary>
    ''' Returns True when the count is within a margin of the tier limit, not only above it: 50
    ''' below for limits of 1000 or more, 10 below otherwise. The unlimited tier always returns
    ''' False.
    ''' </summary>
    Public Function ConsultaLimitePessoas(ByRef QuantidadeAtual As Integer, ByRef Limite As Integer, ByVal Visitante As Boolean) As Boolean
        Dim dadosSist As vhc.stuCONFIGS_REGISTRO = Me.RetornaConfigsDLL()

        'Calcula o limite e quantidade
        QuantidadeAtual = dadosSist.SistemaNPessoas
        ' The vhc tier is passed through a Byte to reuse the local enum's table.
        Limite = Me.CQuantidadeInteira(CByte(dadosSist.QuantidadePessoas))

        'Verifica se quer os visitantes ativos
        If Visitante Then
            QuantidadeAtual = dadosSist.SistemaNVisitantesAtivos
            'Calcula o limite para visitantes
            If dadosSist.QuantidadePessoas <> vhc.TiposQuantidadesPessoas.Ilimitado Then
                ' Visitors get three times the person limit, for example Ate200 gives 600 and a
                ' threshold of 550. The Ilimitado check prevents multiplying Integer.MaxValue,
                ' which would overflow.
                Limite = Limite * 3
            End If
        End If

        'Verifica se a quantidade é limitada
        If dadosSist.QuantidadePessoas <> vhc.TiposQuantidadesPessoas.Ilimitado Then
            'Retorna se excedeu o limite
            Return QuantidadeAtual > (Limite - If(Limite >= 1000, 50, 10))
        End If

        ' Unlimited tier: the count is still returned, and Limite is Integer.MaxValue.
        Return False
    End Function

    ''' <summary>
    ''' Converts a tier to its head count. Ilimitado gives Integer.MaxValue so comparisons never
    ''' trip.
    ''' </summary>
    Private Function CQuantidadeInteira(ByVal TipoQuantidade As RegistroSistema.TiposQuantidadesPessoas) As Integer
        Select Case TipoQuantidade
            Case TiposQuantidadesPessoas.Ate200 : Return 200
            Case TiposQuantidadesPessoas.Ate1000 : Return 1000
            Case TiposQuantidadesPessoas.Ate10000 : Return 10000
            Case TiposQuantidadesPessoas.Ilimitado : Return Integer.MaxValue
            Case TiposQuantidadesPessoas.Ate400 : Return 400
            Case TiposQuantidadesPessoas.Ate600 : Return 600
            Case TiposQuantidadesPessoas.Ate800 : Return 800
            Case TiposQuantidadesPessoas.Ate2000 : Return 2000
            Case TiposQuantidadesPessoas.Ate3000 : Return 3000
            Case TiposQuantidadesPessoas.Ate5000 : Return 5000
            Case TiposQuantidadesPessoas.Ate15000 : Return 15000
            Case TiposQuantidadesPessoas.Ate20000 : Return 20000
        End Select

        ' Any tier number outside the enum gives 0.
        Return 0
    End Function

    ' Instancia o objeto da Dll VHC
    Private Sub CriaNovoObjetoDLL()
        ' Creates the COM object by ProgID. Failure is rethrown with the original exception as
        ' inner, for the constructor to log.
        Try
            Dim tvGUID As String
            tvGUID = "A5554862-4F8B-4853-A7B2-E15F88E9EF27"
            Dim obj As Object = CreateObject("vhc.clsREG_SEC")
            objREGISTRO = CType(obj, vhc.clsREG_SEC)
        Catch ex As Exception
            Throw New Exception("Não foi possível executar VHC.DLL", ex)
        End Try
    End Sub

#End Region

End Class
