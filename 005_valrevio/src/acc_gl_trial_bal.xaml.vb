' Lays out a balance sheet inside the WPF grid _balanceGrid from the rows of dtPreview, and lets
' the user edit the closing stock and WIP stock figures in place. populateBalanceSheetGrid writes
' three title rows and a column-header row, then one grid row per table row, and puts the last
' table row in bold as the totals line. Pressing Enter in an editable stock box writes the new
' figure into dtPreview, shifts the dependent total rows by the change, commits the table and
' rebuilds the whole grid. When the page unloads, the file path and decimals option are saved to
' the current user's registry.
Option Compare Text
Option Explicit On
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Markup
Imports System.ComponentModel
Imports Obmevel.PDF
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports mireto
Imports pelrirex

Partial Class TrialBalancePage
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Clears and rebuilds the grid on every call, so it also serves as the refresh after an edit.
    ''' Data rows start at grid row 5, so table row t always sits at grid row 5 + t.
    ''' </summary>
    Private Sub populateBalanceSheetGrid()
        Dim t As Integer
        Try

            ' Marks these columns Hidden in the table's column mapping, but their values are still
            ' read below to pick how each row is drawn.
            dtPreview.Columns("Tag").ColumnMapping = MappingType.Hidden
            dtPreview.Columns("AccountTypeID").ColumnMapping = MappingType.Hidden
            _balanceGrid.Children.Clear()
            _balanceGrid.ColumnDefinitions.Clear()
            _balanceGrid.RowDefinitions.Clear()
            ' Creates Count + 5 rows: rows 0 to 3 hold the titles and headers, row 4 gets no
            ' content, and the data rows follow. For example, 10 table rows give 15 definitions,
            ' and the last table row lands at index 14.
            For s = 0 To dtPreview.Rows.Count - 1 + 5
                Dim RDF As New RowDefinition()
                RDF.Height = New GridLength(1, GridUnitType.Auto)
                _balanceGrid.RowDefinitions.Add(RDF)
            Next

            ' Column 1 sizes to its content, and the value passed with Auto has no effect. Columns
            ' 2 and 3 each take twice column 0's star share, so 500 px of remaining width splits
            ' as 100, 200 and 200.
            For col = 0 To 3
                Dim CDF As New ColumnDefinition()
                If col = 0 Then
                    CDF.Width = New GridLength(1, GridUnitType.Star)
                ElseIf col = 1 Then
                    CDF.Width = New GridLength(0.35, GridUnitType.Auto)
                ElseIf col = 2 Then
                    CDF.Width = New GridLength(2, GridUnitType.Star)
                ElseIf col = 3 Then
                    CDF.Width = New GridLength(2, GridUnitType.Star)
                End If
                _balanceGrid.ColumnDefinitions.Add(CDF)
            Next





            Dim cmp As New TextBlock
            cmp.Text = My.Settings.AccountName
            cmp.FontWeight = FontWeights.Bold
            cmp.FontSize = 14
            cmp.Foreground = Brushes.Black
            cmp.HorizontalAlignment = HorizontalAlignment.Center
            cmp.VerticalAlignment = VerticalAlignment.Center
            cmp.Margin = getMargin(0, 25, 0, 5)
            Grid.SetColumnSpan(cmp, 4)
            Grid.SetRow(cmp, 0)
            Grid.SetColumn(cmp, 0)
            _balanceGrid.Children.Add(cmp)

            Dim plhdr0 As New TextBlock
            plhdr0.Text = "Balance Sheet"
            plhdr0.FontWeight = FontWeights.Normal
            plhdr0.FontSize = 12
            plhdr0.Foreground = Brushes.Black
            plhdr0.HorizontalAlignment = HorizontalAlignment.Center
            plhdr0.VerticalAlignment = VerticalAlignment.Center
            plhdr0.Margin = getMargin(0, 10, 0, 5)
            Grid.SetColumnSpan(plhdr0, 4)
            Grid.SetRow(plhdr0, 1)
            Grid.SetColumn(plhdr0, 0)
            _balanceGrid.Children.Add(plhdr0)



            Dim plhdr As New TextBlock
            plhdr.Text = "As of " & tillDate.ToString(settings.getDisplayDateformat)
            plhdr.FontWeight = FontWeights.Normal
            plhdr.FontSize = 12
            plhdr.Foreground = Brushes.DarkBlue
            plhdr.HorizontalAlignment = HorizontalAlignment.Center
            plhdr.VerticalAlignment = VerticalAlignment.Center
            plhdr.Margin = getMargin(0, 5, 0, 15)
            Grid.SetColumnSpan(plhdr, 4)
            Grid.SetRow(plhdr, 2)
            Grid.SetColumn(plhdr, 0)
            _balanceGrid.Children.Add(plhdr)

            ' Header row: the category and account columns get blank headers, and the Debit and
            ' Credit columns show the currency symbol.
            _balanceGrid.Children.Add(getColHeaderTextblock(3, 0, "", True, ""))
            _balanceGrid.Children.Add(getColHeaderTextblock(3, 1, "", True, ""))
            _balanceGrid.Children.Add(getColHeaderTextblock(3, 2, My.Settings.CurrencySymbol, False, "Debit"))
            _balanceGrid.Children.Add(getColHeaderTextblock(3, 3, My.Settings.CurrencySymbol, False, "Credit"))

            ' Stops one row short of the end, so the last table row can be drawn as the totals
            ' line below. When this loop completes, VB leaves t at Count - 1, which the code after
            ' it relies on.
            For t = 0 To dtPreview.Rows.Count - 2
                ' Even indexes get a panel spanning all four columns, added before that row's
                ' cells.
                If t Mod 2 = 0 Then _balanceGrid.Children.Add(getStackPanel(5 + t, 0, 4))

                ' Option Compare Text makes these Tag comparisons case-insensitive. Only these
                ' three tags get the emphasised category style.
                If dtPreview.Rows(t)("Tag") = "H1" OrElse dtPreview.Rows(t)("Tag") = "WORKINGCAPITAL" OrElse dtPreview.Rows(t)("Tag") = "NETASSETS" Then
                    _balanceGrid.Children.Add(getContentTextblock(5 + t, 0, dtPreview.Rows(t)("Category"), True, True, False))
                Else
                    _balanceGrid.Children.Add(getContentTextblock(5 + t, 0, dtPreview.Rows(t)("Category"), True, False, False))
                End If

                ' Only rows whose AccountID passes isWholeNumber get a link in column 1; all other
                ' rows leave that cell empty.
                If isWholeNumber.valid(dtPreview.Rows(t)("AccountID")) Then
                    _balanceGrid.Children.Add(getTextblockAccountIDHyperLink(5 + t, 1, dtPreview.Rows(t)("AccountID"), True, dtPreview.Rows(t)("AccountID")))
                End If


                ' Non-numeric or empty Debit cells are skipped, which leaves the grid cell blank.
                If IsNumeric(dtPreview.Rows(t)("Debit")) Then
                    ' Closing stock and WIP stock rows get an editable box carrying the table
                    ' index t. Rows with AccountTypeID -1 get the last flag set instead.
                    If dtPreview.Rows(t)("Tag") = "CS" Then
                        _balanceGrid.Children.Add(getContentTextBoxClosingStockBalanceSheet(5 + t, 2, Convert.ToDecimal(dtPreview.Rows(t)("Debit")).ToString(strRoundDec), t))
                    ElseIf dtPreview.Rows(t)("Tag") = "WIPSTOCK" Then
                        _balanceGrid.Children.Add(getContentTextBoxClosingWIPStockBalanceSheet(5 + t, 2, Convert.ToDecimal(dtPreview.Rows(t)("Debit")).ToString(strRoundDec), t))
                    ElseIf dtPreview.Rows(t)("AccountTypeID") = -1 Then
                        _balanceGrid.Children.Add(getContentTextblock(5 + t, 2, Convert.ToDecimal(dtPreview.Rows(t)("Debit")).ToString(strRoundDec), False, False, True))

                    Else
                        _balanceGrid.Children.Add(getContentTextblock(5 + t, 2, Convert.ToDecimal(dtPreview.Rows(t)("Debit")).ToString(strRoundDec), False, False, False))
                    End If

                End If
                If IsNumeric(dtPreview.Rows(t)("Credit")) Then
                    If dtPreview.Rows(t)("AccountTypeID") = -1 Then
                        _balanceGrid.Children.Add(getContentTextblock(5 + t, 3, Convert.ToDecimal(dtPreview.Rows(t)("Credit")).ToString(strRoundDec), False, False, True))
                    Else
                        _balanceGrid.Children.Add(getContentTextblock(5 + t, 3, Convert.ToDecimal(dtPreview.Rows(t)("Credit")).ToString(strRoundDec), False, False, False))
                    End If
                End If

            Next


            ' The final table row gets the emphasised style, with no account link and no editable
            ' box. If the table has no rows, t is 0 here, so Rows(0) throws and the error is
            ' caught below.
            _balanceGrid.Children.Add(getContentTextblock(5 + t, 0, dtPreview.Rows(t)("Category"), True, True, False))

            If IsNumeric(dtPreview.Rows(t)("Debit")) Then
                _balanceGrid.Children.Add(getContentTextblock(5 + t, 2, Convert.ToDecimal(dtPreview.Rows(t)("Debit")).ToString(strRoundDec), False, True, False))
            End If
            If IsNumeric(dtPreview.Rows(t)("Credit")) Then
                _balanceGrid.Children.Add(getContentTextblock(5 + t, 3, Convert.ToDecimal(dtPreview.Rows(t)("Credit")).ToString(strRoundDec), False, True, False))
            End If
        Catch ex As Exception
            ' Any failure is logged under the page title, and the grid is left holding whatever
            ' had been added up to that point.
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
            Return
        End Try


    End Sub
    ''' <summary>
    ''' Adds up every cell in the named column that IsNumeric accepts and skips the rest. For
    ''' example, 100, an empty cell and 50 give 150. The Object value is converted implicitly when
    ''' it is added.
    ''' </summary>
    Private Function sumBal(ByVal col As String) As Decimal
        Dim total As Decimal

        For t = 0 To dtPreview.Rows.Count - 1
            If IsNumeric(dtPreview.Rows(t)(col)) Then
                total = dtPreview.Rows(t)(col) + total
            End If
        Next

        Return total
    End Function
    ''' <summary>
    ''' Adds diff to the Debit of every row tagged CATOTAL, WORKINGCAPITAL, WORKINGCAPITAL2 or
    ''' NETASSETS, so these totals follow an edited stock figure. For example, a Debit of 10000 with
    ''' a diff of 500 becomes 10500.
    ''' </summary>
    Private Sub resetBalancesheet(ByVal diff As Decimal)
        For t As Integer = 0 To dtPreview.Rows.Count - 1
            If dtPreview.Rows(t)("Tag") = "CATOTAL" Then
                dtPreview.Rows(t)("Debit") = diff + Convert.ToDecimal(dtPreview.Rows(t)("Debit"))
            End If
            If dtPreview.Rows(t)("Tag") = "WORKINGCAPITAL" Then
                dtPreview.Rows(t)("Debit") = diff + Convert.ToDecimal(dtPreview.Rows(t)("Debit"))
            End If
            If dtPreview.Rows(t)("Tag") = "WORKINGCAPITAL2" Then
                dtPreview.Rows(t)("Debit") = diff + Convert.ToDecimal(dtPreview.Rows(t)("Debit"))
            End If
            If dtPreview.Rows(t)("Tag") = "NETASSETS" Then
                dtPreview.Rows(t)("Debit") = diff + Convert.ToDecimal(dtPreview.Rows(t)("Debit"))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds the editable closing stock cell. Its Tag keeps the table row index, but the Enter
    ''' handler finds the row by its Tag column value instead.
    ''' </summary>
    Private Function getContentTextBoxClosingStockBalanceSheet(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal linkrow As Integer) As TextBox
        Dim txtbx As New TextBox
        txtbx.IsUndoEnabled = False
        txtbx.Text = Text
        txtbx.Tag = linkrow
        txtbx.ToolTip = Strings1.ToolTipPressEnterToUpdate()
        txtbx.Foreground = Brushes.DarkBlue
        txtbx.Background = Brushes.Transparent
        txtbx.HorizontalContentAlignment = HorizontalAlignment.Stretch
        AddHandler txtbx.KeyDown, AddressOf txtBoxClosingStockBalanceSheet_KeyDown


        txtbx.Margin = New Thickness(24, 0, 8, 0)
        txtbx.TextWrapping = TextWrapping.NoWrap
        txtbx.BorderBrush = Brushes.LightBlue
        txtbx.BorderThickness = New Thickness(1)
        txtbx.HorizontalAlignment = HorizontalAlignment.Stretch
        ' This Right setting replaces the Stretch value assigned earlier, so the figure is
        ' right-aligned.
        txtbx.HorizontalContentAlignment = HorizontalAlignment.Right
        txtbx.VerticalContentAlignment = VerticalAlignment.Center
        txtbx.VerticalAlignment = VerticalAlignment.Stretch

        Grid.SetRow(txtbx, row)
        Grid.SetColumn(txtbx, col)
        Return txtbx
    End Function


    ''' <summary>
    ''' Same layout as the closing stock box; the only difference is that Enter is handled by the
    ''' WIP stock handler.
    ''' </summary>
    Private Function getContentTextBoxClosingWIPStockBalanceSheet(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal linkrow As Integer) As TextBox
        Dim txtbx As New TextBox
        txtbx.IsUndoEnabled = False
        txtbx.Text = Text
        txtbx.Tag = linkrow
        txtbx.ToolTip = Strings1.ToolTipPressEnterToUpdate()
        txtbx.Foreground = Brushes.DarkBlue
        txtbx.Background = Brushes.Transparent
        txtbx.HorizontalContentAlignment = HorizontalAlignment.Stretch
        AddHandler txtbx.KeyDown, AddressOf txtBoxClosingWIPStockBalanceSheet_KeyDown


        txtbx.Margin = New Thickness(24, 0, 8, 0)
        txtbx.TextWrapping = TextWrapping.NoWrap
        txtbx.BorderBrush = Brushes.LightBlue
        txtbx.BorderThickness = New Thickness(1)
        txtbx.HorizontalAlignment = HorizontalAlignment.Stretch
        txtbx.HorizontalContentAlignment = HorizontalAlignment.Right
        txtbx.VerticalContentAlignment = VerticalAlignment.Center
        txtbx.VerticalAlignment = VerticalAlignment.Stretch

        Grid.SetRow(txtbx, row)
        Grid.SetColumn(txtbx, col)
        Return txtbx
    End Function
    ''' <summary>
    ''' Acts only on Enter. Text that verifyDecimal rejects turns the box yellow and leaves the
    ''' table untouched.
    ''' </summary>
    Private Sub txtBoxClosingStockBalanceSheet_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Enter Then
            Dim txt As TextBox = e.Source
            txt.Background = Brushes.AliceBlue
            Dim val As Decimal
            If verifyDecimal.valid(txt.Text, val) = False Then
                txt.Background = Brushes.Yellow
                txt.ToolTip = "Entry must be a value"
                Return
            End If

            Dim newvalue As Decimal
            ' Works out the change against the stored value before overwriting it. For example, an
            ' old 4000 and a new 4500 give a change of 500. If several rows carry the CS tag, the
            ' change from the last one is used; if none do, it stays 0 and the totals do not move.
            For t = 0 To dtPreview.Rows.Count - 1

                If dtPreview.Rows(t)("Tag") = "CS" Then
                    newvalue = val - dtPreview.Rows(t)("Debit")
                    dtPreview.Rows(t)("Debit") = val
                End If
            Next
            ' The total rows must be shifted before the grid is rebuilt, or the totals shown would
            ' not include the new stock figure.
            resetBalancesheet(newvalue)


            ' Commits the edits so the rows no longer count as modified. Rebuilding the grid then
            ' replaces the box that was just coloured.
            dtPreview.AcceptChanges()
            populateBalanceSheetGrid()
            txtCaptionText.Text = "Closing Stock Updated with New Value: " & My.Settings.CurrencySymbol & val.ToString(strRoundDec)
        End If
    End Sub
    ''' <summary>
    ''' Mirrors the closing stock handler for the row tagged WIPSTOCK, shifting the same total rows.
    ''' </summary>
    Private Sub txtBoxClosingWIPStockBalanceSheet_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Enter Then
            Dim txt As TextBox = e.Source
            txt.Background = Brushes.AliceBlue
            Dim val As Decimal
            If verifyDecimal.valid(txt.Text, val) = False Then
                txt.Background = Brushes.Yellow
                txt.ToolTip = "Entry must be a value"
                Return
            End If

            Dim newvalue As Decimal
            For t = 0 To dtPreview.Rows.Count - 1

                If dtPreview.Rows(t)("Tag") = "WIPSTOCK" Then
                    newvalue = val - dtPreview.Rows(t)("Debit")
                    dtPreview.Rows(t)("Debit") = val
                End If
            Next
            resetBalancesheet(newvalue)

            dtPreview.AcceptChanges()
            populateBalanceSheetGrid()
            txtCaptionText.Text = "Closing WIP Stock Updated with New Value: " & My.Settings.CurrencySymbol & val.ToString(strRoundDec)
        End If
    End Sub
    Private Sub BackKey_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)

    End Sub

    ''' <summary>
    ''' Saves the current options each time the page is unloaded.
    ''' </summary>
    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        saveIndex()
    End Sub
    ''' <summary>
    ''' Stores the file path and decimals choice under a key per report type in HKCU. If that key
    ''' can't be opened for writing, the Software\Beltevex\&lt;type&gt; chain is created instead.
    ''' IsChecked is nullable, so an indeterminate box stores an empty string instead of "True" or
    ''' "False". Any exception, including a Nothing filepath rejected by SetValue, is swallowed and
    ''' nothing is saved.
    ''' </summary>
    Private Sub saveIndex()
        Try

            Dim regkey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & m_rptType, True)
            If Not regkey Is Nothing Then
                Try
                    regkey.SetValue("filepath", filepath)
                    regkey.SetValue("decimals", chkDecimals.IsChecked.ToString)
                Finally
                    ' Closing in Finally releases the key even if SetValue throws.
                    regkey.Close()
                End Try
            Else
                Dim MainSubKey As RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                ' CreateSubKey opens a key that already exists, so this branch works whether or
                ' not Beltevex is already present.
                Dim MySubKey As RegistryKey = MainSubKey.CreateSubKey("Beltevex")
                Dim ReadSubKey As RegistryKey = MySubKey.CreateSubKey(m_rptType)
                Try
                    ReadSubKey.SetValue("filepath", filepath)
                    ReadSubKey.SetValue("decimals", chkDecimals.IsChecked.ToString)
                Finally
                    ' Keys are closed in reverse order of opening.
                    ReadSubKey.Close()
                    MySubKey.Close()
                    MainSubKey.Close()
                End Try
            End If
        Catch ex As Exception

        End Try
    End Sub

End Class
