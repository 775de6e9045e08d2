Option Strict Off
Option Explicit On

Imports Galnelia.DBA

Public Class Classificacoes

  ''' <summary>
  ''' Session given to the constructor; every method reads the database factory, the user ID and the
  ''' product checks (EhEstacionamentoNet, EhAcademiaClubeOuEstacionamentoNet, EhAcessoNet) from it.
  ''' </summary>
  Dim minhaSESSAO As Sessao

  ''' <summary>
  ''' Record passed in and out of the public methods; LoadData fills only the fields that the
  ''' current product checks select, so fields that don't apply keep their default False or 0.
  ''' </summary>
  Public Structure stuCLASSIF
    Dim ID As Integer
    Dim Descricao As String
    Dim UsarUrna As Boolean
    Dim EstacionamentoVagasMaxima As Integer
    Dim EstacionamentoVagasOcupadas As Integer
    Dim ExigirServicos As Boolean
    Dim ApartamentoObrigatorio As Boolean
    Dim BoxObrigatorio As Boolean
    Dim DepositoObrigatorio As Boolean
  End Structure

  Sub New(ByRef SessaoAtual As Sessao)
    minhaSESSAO = SessaoAtual
  End Sub

  ''' <summary>
  ''' Result of IncluirClassificacao and AlterarClassificacao; DescricaoVazia,
  ''' DescricaoCaracsInvalidos and UsuarioNaoEncontrado come from Checa_Dados, the others from the
  ''' methods themselves.
  ''' </summary>
  Enum ResultadoGravacaoClassif As Byte
    OK = 0
    DescricaoVazia = 1
    DescricaoJaExistente = 2
    DescricaoCaracsInvalidos = 3
    RegistroNaoEncontrado = 4
    UsuarioNaoEncontrado = 5
  End Enum

  Public Function IncluirClassificacao(ByVal DadosClassif As stuCLASSIF) As ResultadoGravacaoClassif
    Try
      Dim RestricaoCadastro As New RestricoesCadastros(minhaSESSAO)
      ' When the restriction check returns True the method returns OK at once, with no insert and
      ' no log entry.
      If RestricaoCadastro.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID,
                                                     RestricoesCadastros.TiposTelasCadastro.Classificacoes,
                                                     RestricoesCadastros.TiposAcao.Incluir) Then
        Return ResultadoGravacaoClassif.OK
      End If

      Dim xDB = Cria_Database(minhaSESSAO)

      ' DadosClassif is ByVal here but ByRef in Checa_Dados, so the trimmed description replaces
      ' this local copy and is what gets checked and stored, e.g. "  Aluno " becomes "Aluno".
      Dim vRes = Checa_Dados(DadosClassif, xDB)

      If vRes <> ResultadoGravacaoClassif.OK Then Return vRes

      ' The duplicate test compares the already trimmed description, so " Aluno" and "Aluno" count
      ' as the same value.
      If xDB.TemRegistros("SELECT ID FROM classificacoes WHERE descricao = '" & DadosClassif.Descricao & "'") Then
        vRes = ResultadoGravacaoClassif.DescricaoJaExistente
      Else
        xDB.Inicia_Insert("classificacoes")
        xDB.Insere_Campo("descricao", DadosClassif.Descricao, TiposCampos.Texto)

        ' The column groups written here depend on the product and must match the groups in
        ' AlterarClassificacao and LoadData; a column written in one place but not read in another
        ' goes out of step.
        If Not EhEstacionamentoNet(minhaSESSAO) Then
          xDB.Insere_Campo("usar_urna", DadosClassif.UsarUrna, TiposCampos.Logico)
          xDB.Insere_Campo("estacionamento_vagas_maxima", DadosClassif.EstacionamentoVagasMaxima, TiposCampos.Inteiro)
          xDB.Insere_Campo("estacionamento_vagas_ocupadas", DadosClassif.EstacionamentoVagasOcupadas, TiposCampos.Inteiro)
        End If

        If EhAcademiaClubeOuEstacionamentoNet(minhaSESSAO) Then
          xDB.Insere_Campo("exigir_servico", DadosClassif.ExigirServicos, TiposCampos.Logico)
        End If

        If EhAcessoNet(minhaSESSAO) Then
          xDB.Insere_Campo("apartamento_obrigatorio", DadosClassif.ApartamentoObrigatorio, TiposCampos.Logico)
          xDB.Insere_Campo("box_obrigatorio", DadosClassif.BoxObrigatorio, TiposCampos.Logico)
          xDB.Insere_Campo("deposito_obrigatorio", DadosClassif.DepositoObrigatorio, TiposCampos.Logico)
        End If

        xDB.Atualiza()

        vRes = ResultadoGravacaoClassif.OK

        ' The insert does not return the new ID, so RetornaID looks it up again by the now unique
        ' description to build the log text.
        modPUBLICO.GeraLog(minhaSESSAO, 7, "ID " & RetornaID(DadosClassif.Descricao))
      End If

      Return vRes
    Catch ex As Exception
      Throw
    End Try
  End Function

  Public Function AlterarClassificacao(ByVal ClassifID As Integer,
                                       ByVal DadosClassif As stuCLASSIF) As ResultadoGravacaoClassif
    Try
      Dim RestricaoCadastro As New RestricoesCadastros(minhaSESSAO)
      If RestricaoCadastro.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID,
                                                      RestricoesCadastros.TiposTelasCadastro.Classificacoes,
                                                      RestricoesCadastros.TiposAcao.Alterar) Then
        Return ResultadoGravacaoClassif.OK
      End If

      Dim xDB = Cria_Database(minhaSESSAO)

      Dim vRes = Checa_Dados(DadosClassif, xDB)

      If vRes <> ResultadoGravacaoClassif.OK Then Return vRes

      ' The existence check runs before the duplicate check, so an unknown ID is reported as
      ' RegistroNaoEncontrado even when the description also clashes.
      If Not (xDB.TemRegistros("SELECT ID FROM classificacoes WHERE ID = " & ClassifID)) Then
        vRes = ResultadoGravacaoClassif.RegistroNaoEncontrado
      End If

      If vRes = ResultadoGravacaoClassif.OK Then
        ' The record's own row is excluded, so saving ID 5 "Aluno" unchanged passes, while
        ' renaming ID 5 to a description already held by ID 3 gives DescricaoJaExistente.
        If (xDB.TemRegistros("SELECT ID FROM classificacoes WHERE ID <> " & ClassifID & " AND descricao = '" & DadosClassif.Descricao & "'")) Then
          vRes = ResultadoGravacaoClassif.DescricaoJaExistente
        End If
      End If

      If vRes = ResultadoGravacaoClassif.OK Then

        xDB.Inicia_Update("classificacoes")
        xDB.Insere_Campo("descricao", DadosClassif.Descricao, TiposCampos.Texto)

        If Not EhEstacionamentoNet(minhaSESSAO) Then
          xDB.Insere_Campo("usar_urna", DadosClassif.UsarUrna, TiposCampos.Logico)
          xDB.Insere_Campo("estacionamento_vagas_maxima", DadosClassif.EstacionamentoVagasMaxima, TiposCampos.Inteiro)
          xDB.Insere_Campo("estacionamento_vagas_ocupadas", DadosClassif.EstacionamentoVagasOcupadas, TiposCampos.Inteiro)
        End If

        If EhAcademiaClubeOuEstacionamentoNet(minhaSESSAO) Then
          xDB.Insere_Campo("exigir_servico", DadosClassif.ExigirServicos, TiposCampos.Logico)
        End If

        If EhAcessoNet(minhaSESSAO) Then
          xDB.Insere_Campo("apartamento_obrigatorio", DadosClassif.ApartamentoObrigatorio, TiposCampos.Logico)
          xDB.Insere_Campo("box_obrigatorio", DadosClassif.BoxObrigatorio, TiposCampos.Logico)
          xDB.Insere_Campo("deposito_obrigatorio", DadosClassif.DepositoObrigatorio, TiposCampos.Logico)
        End If

        ' The WHERE limits the update to ClassifID; it is added after all the SET fields.
        xDB.Insere_Where("id", ClassifID, TiposCampos.Inteiro)

        xDB.Atualiza()

        modPUBLICO.GeraLog(minhaSESSAO, 8, "ID " & ClassifID)

        Return ResultadoGravacaoClassif.OK
      End If

      Return vRes
    Catch ex As Exception
      Throw
    End Try
  End Function

  ''' <summary>
  ''' Result of ExcluirClassificacao; the Registros values name the first table found still
  ''' referencing the classification.
  ''' </summary>
  Enum ResultadoExclusaoClassif As Byte
    OK = 0
    RegistrosEmPessoas = 1
    RegistrosEmConfigTelas = 2
    RegistrosEmHistoricoClassif = 3
    RegistroNaoEncontrado = 4
    UsuarioNaoEncontrado = 5
    ClassificacaoVisitante = 6
  End Enum

  Public Function ExcluirClassificacao(ByVal ClassifID As Integer) As ResultadoExclusaoClassif

    ' For an Integer, comparing with Nothing means comparing with 0, so a user ID of 0 is treated
    ' as no user.
    If minhaSESSAO.DadosUsuario.ID = Nothing Then
      Return ResultadoExclusaoClassif.UsuarioNaoEncontrado
    End If

    ' ID 1 cannot be deleted, giving ClassificacaoVisitante, except when EhEstacionamentoNet is
    ' true.
    If ClassifID = 1 AndAlso Not EhEstacionamentoNet(minhaSESSAO) Then
      Return ResultadoExclusaoClassif.ClassificacaoVisitante
    End If

    Dim RestricaoCadastro As New RestricoesCadastros(minhaSESSAO)
    ' As in the save methods, a True restriction result returns OK without deleting.
    If RestricaoCadastro.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID,
                                                   RestricoesCadastros.TiposTelasCadastro.Classificacoes,
                                                   RestricoesCadastros.TiposAcao.Excluir) Then
      Return ResultadoExclusaoClassif.OK
    End If

    Try
      Dim xDB = Cria_Database(minhaSESSAO)

      ' References are checked in the order pessoas, telas_pessoas, classificacao_historico, and
      ' the first table with rows decides the result.
      If xDB.TemRegistros("select id from pessoas where classificacao_id = " & ClassifID) Then
        Return ResultadoExclusaoClassif.RegistrosEmPessoas
      End If

      ' The telas_pessoas and classificacao_historico checks run only when EhEstacionamentoNet is
      ' false.
      If Not EhEstacionamentoNet(minhaSESSAO) Then
        If xDB.TemRegistros("select classificacao_id from telas_pessoas where classificacao_id = " & ClassifID.ToString) Then
          Return ResultadoExclusaoClassif.RegistrosEmConfigTelas
        End If

        If xDB.TemRegistros("select classificacao_id from classificacao_historico where classificacao_id = " & ClassifID.ToString) Then
          Return ResultadoExclusaoClassif.RegistrosEmHistoricoClassif
        End If
      End If

      xDB.Inicia_Delete("classificacoes")
      xDB.Insere_Where("id", ClassifID, TiposCampos.Inteiro)

      ' The Atualiza result is treated as the affected row count; 0 means no row had this ID, and
      ' nothing is logged.
      Dim vRes = xDB.Atualiza()

      If vRes = 0 Then Return ResultadoExclusaoClassif.RegistroNaoEncontrado

      modPUBLICO.GeraLog(minhaSESSAO, 9, "ID " & ClassifID)

      Return ResultadoExclusaoClassif.OK
    Catch ex As Exception
      Throw
    End Try
  End Function

  ''' <summary>
  ''' Loads a record by exact description; a description rejected by AntiSQLIn returns False, the
  ''' same as not found.
  ''' </summary>
  Public Function LocalizarClassificacao(ByVal Descricao As String, ByRef DadosClassif As stuCLASSIF) As Boolean
    Try
      Dim xDB = Cria_Database(minhaSESSAO)

      If xDB.AntiSQLIn(Descricao) Then Return False

      Dim xDT = xDB.RetornaTabela("SELECT * FROM classificacoes WHERE descricao = '" & Descricao & "'")

      Dim vRes As Boolean
      If xDT.Rows.Count <> 0 Then
        LoadData(xDT, DadosClassif)
        vRes = True
        xDT.Dispose()
      Else
        vRes = False
      End If

      Return vRes
    Catch ex As Exception
      Throw
    End Try
  End Function

  ''' <summary>
  ''' Returns 0 both when no row matches and when AntiSQLIn rejects the text, because Return Nothing
  ''' in an Integer function yields 0.
  ''' </summary>
  Public Function RetornaID(ByVal Descricao As String) As Integer
    Try
      RetornaID = 0

      Dim xDB = Cria_Database(minhaSESSAO)

      If xDB.AntiSQLIn(Descricao) Then Return Nothing

      Dim xDT = xDB.RetornaTabela("SELECT ID FROM classificacoes WHERE descricao = '" & Descricao & "'")

      ' Only the first row is read; the duplicate checks in the save methods keep descriptions
      ' unique.
      If xDT.Rows.Count <> 0 Then RetornaID = xDT.Rows(0).Item(0)

      xDT.Dispose()

      Return RetornaID
    Catch ex As Exception
      Throw
    End Try
  End Function

  ''' <summary>
  ''' Returns an empty string when no row has ClassifID.
  ''' </summary>
  Public Function RetornaDescricao(ByVal ClassifID As Integer) As String
    Try
      Dim Result As String = ""

      Dim xDB = Cria_Database(minhaSESSAO)

      Dim xDT = xDB.RetornaTabela("SELECT Descricao FROM classificacoes WHERE id = " & ClassifID)

      If xDT.Rows.Count <> 0 Then Result = xDT.Rows(0).Item(0)
      xDT.Dispose()

      Return Result
    Catch ex As Exception
      Throw
    End Try
  End Function

  ''' <summary>
  ''' Overload by ID; the result is set through the function name, and LoadData fills DadosClassif
  ''' only when a row exists.
  ''' </summary>
  Public Function LocalizarClassificacao(ByVal ClassifID As Integer,
                                 ByRef DadosClassif As stuCLASSIF) As Boolean
    Try
      Dim xDB = Cria_Database(minhaSESSAO)

      Dim xDT = xDB.RetornaTabela("SELECT * FROM classificacoes WHERE ID = " & ClassifID)
      If xDT.Rows.Count <> 0 Then
        LoadData(xDT, DadosClassif)
        LocalizarClassificacao = True
        xDT.Dispose()
      Else
        LocalizarClassificacao = False
      End If
    Catch ex As Exception
      Throw
    End Try
  End Function

  ''' <summary>
  ''' The Finally disposes the table on both return paths and also when CBool throws; a missing row
  ''' gives False.
  ''' </summary>
  Public Function VerificarExigirServicos(ByVal ClassificacaoID As Integer) As Boolean
    Dim xDB = Cria_Database(minhaSESSAO)
    Dim dtClassificacao = xDB.RetornaTabela("select exigir_servico from classificacoes where id = " & ClassificacaoID.ToString)
    Try
      If dtClassificacao.Rows.Count > 0 AndAlso CBool(dtClassificacao.Rows(0)("exigir_servico")) Then
        Return True
      End If
    Finally
      If dtClassificacao IsNot Nothing Then dtClassificacao.Dispose()
    End Try
    Return False
  End Function

  ''' <summary>
  ''' descricaoClassificacao is used as a column name, not a value, so the regex accepts only
  ''' identifier-like text. For example, 4 and "box_obrigatorio" give "select id from classificacoes
  ''' where id = 4 and box_obrigatorio = " followed by BooleanSQL(True). Text such as "box
  ''' obrigatorio" returns False without querying.
  ''' </summary>
  Public Function VerificarClassificacao(classificacaoID As Integer, descricaoClassificacao As String) As Boolean
    If String.IsNullOrEmpty(descricaoClassificacao) OrElse
       Not Text.RegularExpressions.Regex.IsMatch(descricaoClassificacao, "^[A-Za-z_][A-Za-z0-9_]*$") Then
      Return False
    End If
    Dim xDB = Cria_Database(minhaSESSAO)
    Dim comando As New Text.StringBuilder()
    comando.Append("select id from classificacoes where id = ")
    comando.Append(classificacaoID)
    comando.Append(" and ")
    comando.Append(descricaoClassificacao)
    comando.Append(" = ")
    comando.Append(xDB.BooleanSQL(True))
    Return xDB.TemRegistros(comando.ToString)
  End Function

  ''' <summary>
  ''' Reads only row 0 of xDT, with the same product checks as the save methods. Only the two vagas
  ''' columns are guarded against DBNull; the other columns are assigned directly.
  ''' </summary>
  Private Sub LoadData(ByRef xDT As DataTable, ByRef Data As stuCLASSIF)
    With xDT
      Data.ID = .Rows(0).Item("id")
      Data.Descricao = .Rows(0).Item("descricao")

      If Not EhEstacionamentoNet(minhaSESSAO) Then
        Data.UsarUrna = .Rows(0).Item("usar_urna")
        ' When the column is NULL the field keeps the value it already had, 0 for a freshly
        ' declared structure.
        If Not IsDBNull(.Rows(0).Item("estacionamento_vagas_maxima")) Then Data.EstacionamentoVagasMaxima = .Rows(0).Item("estacionamento_vagas_maxima")
        If Not IsDBNull(.Rows(0).Item("estacionamento_vagas_ocupadas")) Then Data.EstacionamentoVagasOcupadas = .Rows(0).Item("estacionamento_vagas_ocupadas")
      End If

      If EhAcademiaClubeOuEstacionamentoNet(minhaSESSAO) Then
        Data.ExigirServicos = .Rows(0).Item("exigir_servico")
      End If

      If EhAcessoNet(minhaSESSAO) Then
        Data.ApartamentoObrigatorio = .Rows(0).Item("apartamento_obrigatorio")
        Data.BoxObrigatorio = .Rows(0).Item("box_obrigatorio")
        Data.DepositoObrigatorio = .Rows(0).Item("deposito_obrigatorio")
      End If

    End With
  End Sub

  ''' <summary>
  ''' Checks run in the order trim, empty, AntiSQLIn, user, and the first failure is returned. A
  ''' whitespace-only description trims to "" and gives DescricaoVazia even if the user is also
  ''' missing. The trim writes back to the caller through ByRef.
  ''' </summary>
  Private Function Checa_Dados(ByRef DadosClassif As stuCLASSIF,
                               ByRef xDB As IDBConnection) As ResultadoGravacaoClassif
    If Not String.IsNullOrEmpty(DadosClassif.Descricao) Then
      DadosClassif.Descricao = DadosClassif.Descricao.Trim()
    End If

    If String.IsNullOrEmpty(DadosClassif.Descricao) Then
      Return ResultadoGravacaoClassif.DescricaoVazia
    End If

    If xDB.AntiSQLIn(DadosClassif.Descricao) Then
      Return ResultadoGravacaoClassif.DescricaoCaracsInvalidos
    End If

    ' Reached only after the description passes; a user ID of 0 compares equal to Nothing.
    If minhaSESSAO.DadosUsuario.ID = Nothing Then
      Return ResultadoGravacaoClassif.UsuarioNaoEncontrado
    End If

    Return ResultadoGravacaoClassif.OK
  End Function

End Class
