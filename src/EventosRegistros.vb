' Records events in the eventos_registros table, building each database connection from the
' session the instance holds. The insert and update methods first run Checa_Dados and return its
' first failing code before writing anything. Records travel as stuREGISTRO values: the second
' IncluirRegistro overload builds one from a matricula, description, timestamp and equipment id
' and passes it to the first, while LocalizarRegistro fills one back through LoadData. Each
' successful insert, update or delete is followed by a GeraLog call unless the instance was built
' with SemLog set. Exceptions are rethrown unchanged, so callers get both result codes and
' database errors.
Option Explicit On
Imports Galnelia.DBA
Imports System.Text
Imports System.ServiceModel
Imports System.ServiceModel.Description

Public Class EventosRegistros

    ''' <summary>
    ''' Session that supplies the connection for every method and the user checked before writes and
    ''' deletes; set once in the constructor.
    ''' </summary>
    Private minhaSESSAO As Sessao
    ''' <summary>
    ''' When True, the successful paths of IncluirRegistro, AlterarRegistro and ExcluirRegistro skip
    ''' GeraLog; it defaults to False.
    ''' </summary>
    Private mSEMGERALOG As Boolean

#Region "Construtores"

    Public Sub New(ByRef SessaoAtual As Sessao,
                   Optional ByVal SemLog As Boolean = False)

        Me.minhaSESSAO = SessaoAtual
        Me.mSEMGERALOG = SemLog

    End Sub

#End Region

#Region "Enumerações"

    ''' <summary>
    ''' Written to the tipo column as an Int32; LoadData maps only 0 and 1 back to members.
    ''' </summary>
    Public Enum TipoEventoRegistro As Byte
        Normal = 0
        Urgente = 1
    End Enum

    Public Enum ResultadoGravacaoRegistro As Byte
        OK = 0
        DataVazia = 1
        HoraVazia = 2
        DescricaoCaracsInvalidos = 3
        RegistroNaoEncontrado = 4
        UsuarioNaoEncontrado = 5
    End Enum

    Public Enum ResultadoExclusaoRegistro As Byte
        OK = 0
        RegistroNaoEncontrado = 1
        UsuarioNaoEncontrado = 2
    End Enum

#End Region

#Region "Tipos"

    ''' <summary>
    ''' Zero ids and an empty NIdentificador mean "no value" and are written as null columns; Hora
    ''' is an integer kept apart from the Data date.
    ''' </summary>
    Public Structure stuREGISTRO
        Dim ID As Integer
        Dim Data As DateTime
        Dim Hora As Integer
        Dim ProcessoID As Integer
        Dim Descricao As String
        Dim Tipo As TipoEventoRegistro
        Dim PessoaID As Integer
        Dim NIdentificador As String
        Dim EquipamentoID As Integer
    End Structure

#End Region

#Region "Métodos Públicos"

    ''' <summary>
    ''' Returns the first failing Checa_Dados code without starting the insert; otherwise writes one
    ''' row and returns OK.
    ''' </summary>
    Public Function IncluirRegistro(ByVal DadosRegistro As stuREGISTRO) As ResultadoGravacaoRegistro
        Dim xDB As IDBConnection
        Dim Resultado As ResultadoGravacaoRegistro

        Try
            xDB = Cria_Database(minhaSESSAO)

            Resultado = Checa_Dados(DadosRegistro, xDB)
            If Resultado <> ResultadoGravacaoRegistro.OK Then Return Resultado

            xDB.Inicia_Insert("eventos_registros")
            xDB.Insere_Campo("data", DadosRegistro.Data, TiposCampos.Data)
            xDB.Insere_Campo("hora", DadosRegistro.Hora, TiposCampos.Int32)
            xDB.Insere_Campo("descricao", DadosRegistro.Descricao)
            xDB.Insere_Campo("tipo", DadosRegistro.Tipo, TiposCampos.Int32)

            ' ProcessoID and PessoaID become null when 0 or below, but EquipamentoID becomes null
            ' only at exactly 0, so a negative equipment id is written as given.
            If DadosRegistro.ProcessoID > 0 Then
                xDB.Insere_Campo("processo_id", DadosRegistro.ProcessoID, TiposCampos.Int32)
            Else
                xDB.Insere_Campo("processo_id", System.DBNull.Value, TiposCampos.Int32)
            End If

            If DadosRegistro.PessoaID > 0 Then
                xDB.Insere_Campo("pessoa_id", DadosRegistro.PessoaID, TiposCampos.Int32)
            Else
                xDB.Insere_Campo("pessoa_id", Nothing, TiposCampos.Int32)
            End If

            ' VB string comparison treats Nothing like an empty string, so both an unset and an
            ' empty NIdentificador take the null branch.
            If DadosRegistro.NIdentificador <> String.Empty Then
                xDB.Insere_Campo("n_identificador", DadosRegistro.NIdentificador)
            Else
                xDB.Insere_Campo("n_identificador", Nothing)
            End If

            If DadosRegistro.EquipamentoID <> 0 Then
                xDB.Insere_Campo("equipamento_id", DadosRegistro.EquipamentoID, TiposCampos.Int32)
            Else
                xDB.Insere_Campo("equipamento_id", Nothing, TiposCampos.Int32)
            End If

            ' The row is sent only here, after every column has been queued.
            xDB.Atualiza()

            If Not Me.mSEMGERALOG Then
                GeraLog(Me.minhaSESSAO, Log.EventosDeRegistro, "PRO: " & DadosRegistro.ProcessoID & " DATA: " & DadosRegistro.Data & " HORA: " & DadosRegistro.Hora)
            End If

            Return ResultadoGravacaoRegistro.OK

        Catch ex As System.Exception

            Throw

        End Try
    End Function

    Public Function IncluirRegistro(ByVal matricula As String, ByVal descricao As String,
                                    ByVal data As DateTime, ByVal equipamento_id As Integer) As ResultadoGravacaoRegistro
        Dim regImportado As New stuREGISTRO
        regImportado.Descricao = descricao
        ' The date part keeps midnight for the data column while the clock time goes as HH:mm:ss
        ' text through Segundos into Hora; a timestamp at 14:30:05 gives Data at midnight of that
        ' day and Hora from the text "14:30:05".
        regImportado.Data = data.Date
        regImportado.Hora = Segundos(data.ToString("HH:mm:ss"))
        ' Zero process and person ids make the insert write null for both columns, and imported
        ' entries are always marked Urgente.
        regImportado.ProcessoID = 0
        regImportado.PessoaID = 0
        regImportado.NIdentificador = matricula
        regImportado.Tipo = TipoEventoRegistro.Urgente
        regImportado.EquipamentoID = equipamento_id

        Return Me.IncluirRegistro(regImportado)
    End Function

    ''' <summary>
    ''' Validation runs before the existence check, so invalid data is reported even for a missing
    ''' RegistroID. Only data, hora, descricao, tipo, pessoa_id and processo_id are rewritten;
    ''' n_identificador and equipamento_id keep their stored values.
    ''' </summary>
    Public Function AlterarRegistro(ByVal RegistroID As Integer, ByVal DadosRegistro As stuREGISTRO) As ResultadoGravacaoRegistro
        Dim xDB As IDBConnection
        Dim Resultado As ResultadoGravacaoRegistro

        Try
            xDB = Cria_Database(minhaSESSAO)

            Resultado = Checa_Dados(DadosRegistro, xDB)
            If Resultado <> ResultadoGravacaoRegistro.OK Then Return Resultado

            ' At this point Resultado is OK, so it changes only when no row has this id.
            If Not xDB.TemRegistros("SELECT ID FROM eventos_registros WHERE ID = " & RegistroID, 0) Then Resultado = ResultadoGravacaoRegistro.RegistroNaoEncontrado

            If Resultado = ResultadoGravacaoRegistro.OK Then

                xDB.Inicia_Update("eventos_registros")
                xDB.Insere_Campo("data", DadosRegistro.Data, TiposCampos.Data)
                xDB.Insere_Campo("hora", DadosRegistro.Hora, TiposCampos.Int32)
                xDB.Insere_Campo("descricao", DadosRegistro.Descricao)
                xDB.Insere_Campo("tipo", DadosRegistro.Tipo, TiposCampos.Int32)

                If DadosRegistro.PessoaID > 0 Then
                    xDB.Insere_Campo("pessoa_id", DadosRegistro.PessoaID, TiposCampos.Int32)
                Else
                    xDB.Insere_Campo("pessoa_id", Nothing, TiposCampos.Int32)
                End If

                If DadosRegistro.ProcessoID > 0 Then
                    xDB.Insere_Campo("processo_id", DadosRegistro.ProcessoID, TiposCampos.Int32)
                Else
                    xDB.Insere_Campo("processo_id", System.DBNull.Value, TiposCampos.Int32)
                End If

                ' Restricts the update to the row whose id equals RegistroID.
                xDB.Insere_Where("id", RegistroID, TiposCampos.Int32, "=")

                xDB.Atualiza()

                If Not Me.mSEMGERALOG Then
                    GeraLog(Me.minhaSESSAO, Log.AlterarRegistrosDeEvento, "PRO: " & DadosRegistro.ProcessoID & " DATA: " & DadosRegistro.Data & " HORA: " & DadosRegistro.Hora)
                End If

                Resultado = ResultadoGravacaoRegistro.OK

            End If

            Return Resultado

        Catch ex As System.Exception

            Throw

        End Try
    End Function

    ''' <summary>
    ''' Deletion skips Checa_Dados and only requires a session user with a non-zero ID.
    ''' </summary>
    Public Function ExcluirRegistro(ByVal RegistroID As Integer) As ResultadoExclusaoRegistro
        Dim xRetorno As Integer
        Dim xDB As IDBConnection

        Try
            xDB = Cria_Database(minhaSESSAO)

            Dim xUsuario As Usuarios.stuUSUARIOS = minhaSESSAO.DadosUsuario
            If xUsuario.ID = 0 Then Return ResultadoExclusaoRegistro.UsuarioNaoEncontrado

            xDB.Inicia_Delete("eventos_registros")
            xDB.Insere_Where("id", RegistroID, TiposCampos.Int32, "=")
            xRetorno = xDB.Atualiza()

            ' The return of Atualiza is read as the affected row count, so 0 means no row had that
            ' id and nothing is logged.
            If xRetorno = 0 Then Return ResultadoExclusaoRegistro.RegistroNaoEncontrado

            If Not Me.mSEMGERALOG Then
                GeraLog(minhaSESSAO, Log.ExcluirRegistroDeEvento, "ID " & RegistroID)
            End If

            Return ResultadoExclusaoRegistro.OK

        Catch ex As System.Exception

            Throw

        End Try
    End Function

    ''' <summary>
    ''' With a match, fills DadosRegistro from the first row and returns True; with no row, returns
    ''' False and leaves DadosRegistro as the caller passed it.
    ''' </summary>
    Public Function LocalizarRegistro(ByVal RegistroID As Integer, ByRef DadosRegistro As stuREGISTRO) As Boolean
        Dim xDB As IDBConnection
        Dim xDT As DataTable

        Try
            xDB = Cria_Database(minhaSESSAO)

            xDT = xDB.RetornaTabela("SELECT * FROM eventos_registros WHERE ID = " & RegistroID, 0)

            If xDT.Rows.Count = 0 Then
                LocalizarRegistro = False
            Else
                LoadData(xDT, DadosRegistro)
                LocalizarRegistro = True
                xDT.Dispose()
            End If

        Catch ex As System.Exception

            Throw

        End Try
    End Function

    ''' <summary>
    ''' An offline entry counts as a duplicate when any row shares its date, converted time and
    ''' equipment id; description, matricula and tipo are not compared.
    ''' </summary>
    Public Function EhRegistroDuplicado(ByVal dadosOff As stuDADOSOFFLINE) As Boolean
        Try
            Dim xDB As IDBConnection = modPUBLICO.Cria_Database(minhaSESSAO)
            Dim sql As New System.Text.StringBuilder

            sql.Append("select id from ")
            sql.Append("eventos_registros ")
            sql.Append("where data = ")
            sql.Append(xDB.DataSQL(dadosOff.Data))
            sql.Append(" and  hora = ")
            ' Hora goes through Segundos so it is compared in the same integer form the second
            ' IncluirRegistro overload stores.
            sql.Append(modPUBLICO.Segundos(dadosOff.Hora))
            sql.Append(" and equipamento_id = ")
            sql.Append(dadosOff.EquipamentoID)

            Using xDT As DataTable = xDB.RetornaTabela(sql.ToString, 0)
                Return xDT.Rows.Count > 0
            End Using
        Catch ex As System.Exception
            Throw
        End Try
    End Function

#End Region

#Region "Métodos Privados"

    ''' <summary>
    ''' Reads only row 0 and turns null columns into 0 or an empty string, the same values
    ''' IncluirRegistro writes as null.
    ''' </summary>
    Private Sub LoadData(ByRef xDT As DataTable, ByRef Data As stuREGISTRO)
        With xDT
            Data.ID = CInt(.Rows(0).Item("id"))
            Data.Data = CDate(.Rows(0).Item("data"))
            Data.Hora = CInt(.Rows(0).Item("hora"))

            If Not .Rows(0).Item("processo_id") Is System.DBNull.Value Then
                Data.ProcessoID = CInt(.Rows(0).Item("processo_id"))
            Else
                Data.ProcessoID = 0
            End If

            ' A tipo other than 0 or 1 matches no case and leaves Data.Tipo as it was in the
            ' caller's structure.
            Select Case CInt(.Rows(0).Item("tipo"))
                Case 0
                    Data.Tipo = TipoEventoRegistro.Normal
                Case 1
                    Data.Tipo = TipoEventoRegistro.Urgente
            End Select

            If IsDBNull(.Rows(0).Item("descricao")) Then
                Data.Descricao = ""
            Else
                Data.Descricao = CStr(.Rows(0).Item("descricao"))
            End If

            If Not IsDBNull(.Rows(0).Item("pessoa_id")) Then
                Data.PessoaID = CInt(.Rows(0).Item("pessoa_id"))
            Else
                Data.PessoaID = 0
            End If

            If Not IsDBNull(.Rows(0).Item("n_identificador")) Then
                Data.NIdentificador = CStr(.Rows(0).Item("n_identificador"))
            Else
                Data.NIdentificador = ""
            End If

            If Not .Rows(0).Item("equipamento_id") Is System.DBNull.Value Then
                Data.EquipamentoID = CInt(.Rows(0).Item("equipamento_id"))
            Else
                Data.EquipamentoID = 0
            End If
        End With
    End Sub

    ''' <summary>
    ''' Date and time are checked before the session user, so an empty date reports DataVazia
    ''' even with no user.
    ''' </summary>
    Private Function Checa_Dados(ByRef DadosRegistro As stuREGISTRO, _
                                 ByRef xDB As IDBConnection) As ResultadoGravacaoRegistro

        ' Date.MinValue is the default of an unset Data, so a fresh stuREGISTRO fails here; Hora
        ' of 0 passes because only negative values count as empty.
        If DadosRegistro.Data = Date.MinValue Then Return ResultadoGravacaoRegistro.DataVazia
        If DadosRegistro.Hora < 0 Then Return ResultadoGravacaoRegistro.HoraVazia

        Dim xUsuario As Usuarios.stuUSUARIOS = minhaSESSAO.DadosUsuario
        ' A session user with ID 0 counts as no user, so nothing is written without one.
        If xUsuario.ID = 0 Then Return ResultadoGravacaoRegistro.UsuarioNaoEncontrado

        Return ResultadoGravacaoRegistro.OK

    End Function

#End Region

End Class
