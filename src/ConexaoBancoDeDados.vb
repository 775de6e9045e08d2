Imports System.IO

''' <summary>
''' Reads the connection file (conexao_db.ini): one "Name=Value" line for each of NomeBanco, Usuario,
''' Senha, NomeServidor and CaminhoNBackup. For SQL Server CE, NomeServidor is the database file
''' name under CaminhoApp. A missing file or line leaves the value empty.
''' </summary>
Public Class ConexaoBancoDeDados

    Public Structure stuCONEXAO
        Dim NomeBanco As String
        Dim Usuario As String
        Dim Senha As String
        Dim NomeServidor As String
        Dim CaminhoNBackup As String
    End Structure

    Private minhaSESSAO As Sessao

    Public Sub New(ByVal Sessao As Sessao)
        minhaSESSAO = Sessao
    End Sub

    Public Function CarregaArquivo(ByVal Caminho As String) As stuCONEXAO
        Dim mDados As New stuCONEXAO With {.NomeBanco = "", .Usuario = "", .Senha = "", .NomeServidor = "", .CaminhoNBackup = ""}

        If Not File.Exists(Caminho) Then Return mDados

        For Each mLinha As String In File.ReadAllLines(Caminho)
            Dim mPosicao As Integer = mLinha.IndexOf("="c)
            If mPosicao < 1 Then Continue For
            Dim mValor As String = mLinha.Substring(mPosicao + 1).Trim()
            Select Case mLinha.Substring(0, mPosicao).Trim().ToUpper()
                Case "NOMEBANCO" : mDados.NomeBanco = mValor
                Case "USUARIO" : mDados.Usuario = mValor
                Case "SENHA" : mDados.Senha = mValor
                Case "NOMESERVIDOR" : mDados.NomeServidor = mValor
                Case "CAMINHONBACKUP" : mDados.CaminhoNBackup = mValor
            End Select
        Next

        Return mDados
    End Function

End Class
