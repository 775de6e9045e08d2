Imports System.IO

Namespace Global.Galnelia

    ''' <summary>
    ''' Translates the screens' Portuguese texts. Portuguese is the source language: its texts are
    ''' returned as they are. The other languages come from a file under CaminhoApp named
    ''' "Idioma_" &amp; language name &amp; ".txt" (Idioma_Ingles.txt, Idioma_Espanhol.txt), one pair
    ''' a line, Portuguese text and translation separated by a tab. A text with no translation is
    ''' returned in Portuguese. The file is read by LerArquivoIdioma, after CaminhoApp and Idioma
    ''' are set.
    ''' </summary>
    Public Class Traducao

        ''' <summary>
        ''' Joined directly to "Idioma_" with no separator added, so a non-empty path must end in a
        ''' directory separator, and an empty one makes the file name relative to the current
        ''' directory.
        ''' </summary>
        Private mCaminhoApp As String = String.Empty
        ''' <summary>
        ''' Portuguese by default, so until Idioma is changed and LerArquivoIdioma runs,
        ''' TraduzPalavra only applies the casing options.
        ''' </summary>
        Private mIdioma As Comum.Idiomas = Comum.Idiomas.Portugues
        ''' <summary>
        ''' Keys are compared ignoring case, so "salvar" and "Salvar" find the same translation;
        ''' TraduzPalavra trims its text before the lookup, matching the trimmed keys stored here.
        ''' </summary>
        Private mPalavras As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Property CaminhoApp() As String
            Get
                Return mCaminhoApp
            End Get
            Set(ByVal value As String)
                mCaminhoApp = value
            End Set
        End Property

        ''' <summary>
        ''' Changing this or CaminhoApp does not reload the translations; LerArquivoIdioma has to be
        ''' called again afterwards.
        ''' </summary>
        Public Property Idioma() As Comum.Idiomas
            Get
                Return mIdioma
            End Get
            Set(ByVal value As Comum.Idiomas)
                mIdioma = value
            End Set
        End Property

        Public Sub LerArquivoIdioma()
            ' Cleared first, so switching to Portuguese, or to a language with no file, leaves
            ' none of the previous language's translations behind.
            mPalavras.Clear()
            If mIdioma = Comum.Idiomas.Portugues Then Exit Sub

            ' For example, CaminhoApp "C:\App\" with Idioma Ingles gives
            ' "C:\App\Idioma_Ingles.txt", using the enum member name as written.
            Dim mArquivo As String = mCaminhoApp & "Idioma_" & mIdioma.ToString() & ".txt"
            If Not File.Exists(mArquivo) Then Exit Sub

            For Each mLinha As String In File.ReadAllLines(mArquivo, Text.Encoding.UTF8)
                ' "Salvar<tab>Save" maps Salvar to Save; lines with no tab or an empty first part
                ' are skipped, parts after the second are ignored, and a repeated key keeps the
                ' last line's translation.
                Dim mPartes() As String = mLinha.Split(ControlChars.Tab)
                If mPartes.Length >= 2 AndAlso mPartes(0).Length > 0 Then mPalavras(mPartes(0).Trim()) = mPartes(1).Trim()
            Next
        End Sub

        ''' <summary>
        ''' PrimeiraLetraMaiuscula capitalises the first letter; xCASE returns the text in capitals.
        ''' </summary>
        Public Function TraduzPalavra(ByVal xPALAVRA As String, Optional ByVal PrimeiraLetraMaiuscula As Boolean = False, Optional ByVal xCASE As Boolean = False) As String
            ' Null and empty texts come back unchanged, without the casing options.
            If String.IsNullOrEmpty(xPALAVRA) Then Return xPALAVRA

            Dim mTraduzida As String = Nothing
            ' When nothing is found, the untrimmed original text is kept, so its surrounding
            ' spaces survive; a translation found is the trimmed one.
            If Not mPalavras.TryGetValue(xPALAVRA.Trim(), mTraduzida) Then mTraduzida = xPALAVRA

            ' xCASE wins over PrimeiraLetraMaiuscula: "save" with both True gives "SAVE", with
            ' only PrimeiraLetraMaiuscula True gives "Save".
            If xCASE Then
                mTraduzida = mTraduzida.ToUpper()
            ElseIf PrimeiraLetraMaiuscula AndAlso mTraduzida.Length > 0 Then
                mTraduzida = Char.ToUpper(mTraduzida(0)) & mTraduzida.Substring(1)
            End If

            Return mTraduzida
        End Function

        Public Sub TraduzTela(ByRef Form As System.Windows.Forms.Form, ByRef ToolTip As System.Windows.Forms.ToolTip, Optional ByVal PrimeiraLetraMaiuscula As Boolean = False, Optional ByVal xCASE As Boolean = False)
            Form.Text = TraduzPalavra(Form.Text, PrimeiraLetraMaiuscula, xCASE)
            TraduzControles(Form.Controls, ToolTip, PrimeiraLetraMaiuscula, xCASE)
        End Sub

        Private Sub TraduzControles(ByVal Controles As System.Windows.Forms.Control.ControlCollection, ByVal ToolTip As System.Windows.Forms.ToolTip, ByVal PrimeiraLetraMaiuscula As Boolean, ByVal xCASE As Boolean)
            For Each mControle As System.Windows.Forms.Control In Controles
                ' Grids get only their column headers translated, and without xCASE; text boxes
                ' and combo boxes keep their Text, which holds data rather than labels.
                If TypeOf mControle Is System.Windows.Forms.DataGridView Then
                    TraduzGrid(DirectCast(mControle, System.Windows.Forms.DataGridView), PrimeiraLetraMaiuscula)
                ElseIf TypeOf mControle Is System.Windows.Forms.ToolStrip Then
                    TraduzItens(DirectCast(mControle, System.Windows.Forms.ToolStrip).Items, PrimeiraLetraMaiuscula, xCASE)
                ElseIf Not (TypeOf mControle Is System.Windows.Forms.TextBoxBase OrElse TypeOf mControle Is System.Windows.Forms.ComboBox) Then
                    mControle.Text = TraduzPalavra(mControle.Text, PrimeiraLetraMaiuscula, xCASE)
                End If

                ' Every control's tooltip is checked, including grids and text boxes; an empty tip
                ' is left alone.
                If ToolTip IsNot Nothing Then
                    Dim mDica As String = ToolTip.GetToolTip(mControle)
                    If mDica.Length > 0 Then ToolTip.SetToolTip(mControle, TraduzPalavra(mDica, PrimeiraLetraMaiuscula, xCASE))
                End If

                ' Recursion reaches controls inside panels and group boxes at any depth.
                If mControle.HasChildren Then TraduzControles(mControle.Controls, ToolTip, PrimeiraLetraMaiuscula, xCASE)
            Next
        End Sub

        Private Sub TraduzItens(ByVal Itens As System.Windows.Forms.ToolStripItemCollection, ByVal PrimeiraLetraMaiuscula As Boolean, ByVal xCASE As Boolean)
            For Each mItem As System.Windows.Forms.ToolStripItem In Itens
                mItem.Text = TraduzPalavra(mItem.Text, PrimeiraLetraMaiuscula, xCASE)
                mItem.ToolTipText = TraduzPalavra(mItem.ToolTipText, PrimeiraLetraMaiuscula, xCASE)
                ' Drop-down items recurse, so submenus are translated at any depth.
                If TypeOf mItem Is System.Windows.Forms.ToolStripDropDownItem Then
                    TraduzItens(DirectCast(mItem, System.Windows.Forms.ToolStripDropDownItem).DropDownItems, PrimeiraLetraMaiuscula, xCASE)
                End If
            Next
        End Sub

        ''' <summary>
        ''' No xCASE here, so headers can at most get their first letter capitalised.
        ''' </summary>
        Public Sub TraduzGrid(ByVal dgv As System.Windows.Forms.DataGridView, Optional ByVal PrimeiraLetraMaiuscula As Boolean = False)
            For Each mColuna As System.Windows.Forms.DataGridViewColumn In dgv.Columns
                mColuna.HeaderText = TraduzPalavra(mColuna.HeaderText, PrimeiraLetraMaiuscula)
            Next
        End Sub

        Public Sub TraduzTela(ByVal form As System.Windows.Window)
            ' The type test skips a Title that is Nothing; the WPF texts are always translated
            ' without casing options.
            If TypeOf form.Title Is String Then form.Title = TraduzPalavra(form.Title)
            TraduzElemento(form)
        End Sub

        Private Sub TraduzElemento(ByVal Elemento As Object)
            If TypeOf Elemento Is System.Windows.Controls.TextBlock Then
                Dim mTexto = DirectCast(Elemento, System.Windows.Controls.TextBlock)
                mTexto.Text = TraduzPalavra(mTexto.Text)
            ElseIf TypeOf Elemento Is System.Windows.Controls.HeaderedContentControl Then
                Dim mCabecalho = DirectCast(Elemento, System.Windows.Controls.HeaderedContentControl)
                If TypeOf mCabecalho.Header Is String Then mCabecalho.Header = TraduzPalavra(CStr(mCabecalho.Header))
            ElseIf TypeOf Elemento Is System.Windows.Controls.DataGrid Then
                TraduzGrid(DirectCast(Elemento, System.Windows.Controls.DataGrid))
            End If

            ' This runs after the checks above, so a HeaderedContentControl whose Content is a
            ' string gets both its header and its content translated.
            If TypeOf Elemento Is System.Windows.Controls.ContentControl AndAlso TypeOf DirectCast(Elemento, System.Windows.Controls.ContentControl).Content Is String Then
                Dim mConteudo = DirectCast(Elemento, System.Windows.Controls.ContentControl)
                mConteudo.Content = TraduzPalavra(CStr(mConteudo.Content))
            End If

            If TypeOf Elemento Is System.Windows.DependencyObject Then
                ' The walk follows the logical tree; children that are not DependencyObjects end
                ' the walk there.
                For Each mFilho As Object In System.Windows.LogicalTreeHelper.GetChildren(DirectCast(Elemento, System.Windows.DependencyObject))
                    TraduzElemento(mFilho)
                Next
            End If
        End Sub

        Public Sub TraduzGrid(ByVal dataGrid As System.Windows.Controls.DataGrid, Optional ByVal PrimeiraLetraMaiuscula As Boolean = False)
            For Each mColuna As System.Windows.Controls.DataGridColumn In dataGrid.Columns
                ' Headers that are not strings, such as elements, are left unchanged.
                If TypeOf mColuna.Header Is String Then mColuna.Header = TraduzPalavra(CStr(mColuna.Header), PrimeiraLetraMaiuscula)
            Next
        End Sub

    End Class

End Namespace
