' Builds a trial balance report as a WPF grid laid out in code from the dtPreview table.
' populateTrialBalance first rewrites that table: it blanks repeated categories, moves each signed
' balance into Debit or Credit, and appends a totals row once. It then sizes the grid and places
' the title, summary, header, data and totals cells. The small factory functions each return one
' positioned element, and the three mouse handlers make account ID cells act like links that open
' that account's transactions. Option Compare Text makes the = and <> comparisons on category
' strings case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Documents
Imports pelrirex
Imports mireto

Partial Public Class TrialBalancePage
    Inherits System.Windows.Controls.Page

    Private Sub populateTrialBalance()


        ' Nothing is built until the page has flagged itself as loaded; any non-zero _isLoaded
        ' lets the build run.
        If _isLoaded = 0 Then Exit Sub

        Dim counter As Integer
        Dim totalsRowExists As Boolean

        Dim totalDR, totalCR As Decimal

        Try

            ' Clearing definitions and children first lets the method run again on the same grid
            ' without stacking a second copy of every cell.
            _balanceGrid.ColumnDefinitions.Clear()
            _balanceGrid.RowDefinitions.Clear()
            _balanceGrid.Children.Clear()

            ' Tag is hidden in the table's column mapping; the grid below reads it only to find
            ' the totals row, never to display it.
            dtPreview.Columns("Tag").ColumnMapping = MappingType.Hidden


            Dim prevCategory As String = ""

            totalsRowExists = False


            For counter = 0 To dtPreview.Rows.Count - 1

                ' Category is shown only on the first row of each run: a row whose category
                ' matches the previous one (case-insensitively) has Category blanked in the table
                ' itself, so A, A, B becomes A, "", B.
                If prevCategory <> dtPreview.Rows(counter).Item("Category") Then
                    prevCategory = dtPreview.Rows(counter).Item("Category")
                Else
                    dtPreview.Rows(counter).Item("Category") = ""
                End If

                ' The sign decides the side and both totals use absolute values. A balance of -250
                ' adds 250 to totalDR and writes 250 to Debit, while +40 adds 40 to totalCR and
                ' writes 40 to Credit. A zero balance writes neither column and adds nothing.
                If dtPreview.Rows(counter)("BalanceValue") < 0 Then
                    totalDR += Math.Abs(dtPreview.Rows(counter)("BalanceValue"))
                    dtPreview.Rows(counter)("Debit") = Math.Abs(dtPreview.Rows(counter)("BalanceValue"))
                ElseIf dtPreview.Rows(counter)("BalanceValue") > 0 Then
                    totalCR += Math.Abs(dtPreview.Rows(counter)("BalanceValue"))
                    dtPreview.Rows(counter)("Credit") = dtPreview.Rows(counter)("BalanceValue")
                End If

                ' Remembers whether an earlier call already appended the totals row, so a repeated
                ' build does not add a second one.
                If dtPreview.Rows(counter)("Tag").ToString() = "TOTALS" Then totalsRowExists = True

            Next


            If totalsRowExists = False Then

                ' The totals row carries BalanceValue 0, so on a later pass through the loop above
                ' it adds nothing to either total; its Debit and Credit hold already formatted
                ' strings. AcceptChanges commits the new row so the table holds no pending
                ' changes.
                Dim dr As DataRow = dtPreview.NewRow()
                dr("Tag") = "TOTALS"
                dr("AccountID") = ""
                dr("Category") = ""
                dr("Account") = "Totals:"
                dr("Debit") = totalDR.ToString(strRoundDec)
                dr("Credit") = totalCR.ToString(strRoundDec)
                dr("BalanceValue") = 0
                dtPreview.Rows.Add(dr)
                dtPreview.AcceptChanges()
            End If


            'loop to define a row for each title...
            For counter = 0 To dtPreview.Rows.Count - 1 + 4

                'Define Row
                Dim rowDef As New RowDefinition()
                ' Four rows come before the data: row 0 is the account name, row 1 the report
                ' title, row 2 the debit/credit summary and row 3 the column headers, so data
                ' starts at row 4. With 10 table rows (totals included) this makes 14 auto-height
                ' rows, numbered 0 to 13.
                rowDef.Height = New GridLength(1, GridUnitType.Auto)
                'Add row to grid
                _balanceGrid.RowDefinitions.Add(rowDef)

            Next

            'define 5 columns

            For counter = 0 To 4

                Dim colDef As New ColumnDefinition()

                ' Star widths split the width in the ratio 0.75 : 0.35 : 1 : 1 : 1 out of 4.1.
                ' That gives category about 18%, account ID about 8.5%, and each of name, debit
                ' and credit about 24%.
                If counter = 0 Then 'Account Category column
                    colDef.Width = New GridLength(0.75, GridUnitType.Star)
                ElseIf counter = 1 Then 'account ID column
                    colDef.Width = New GridLength(0.35, GridUnitType.Star)
                ElseIf counter = 2 Then 'account name column
                    colDef.Width = New GridLength(1, GridUnitType.Star)
                ElseIf counter = 3 Then 'debit amount column
                    colDef.Width = New GridLength(1, GridUnitType.Star)
                ElseIf counter = 4 Then 'credit amount column
                    colDef.Width = New GridLength(1, GridUnitType.Star)
                End If

                'Add col to grid after setting the options
                _balanceGrid.ColumnDefinitions.Add(colDef)

            Next

            'Define report title rows
            Dim tbAccountName As New TextBlock()
            tbAccountName.Text = My.Settings.AccountName
            tbAccountName.FontWeight = FontWeights.Bold
            tbAccountName.FontSize = 14
            tbAccountName.Foreground = Brushes.Black
            tbAccountName.HorizontalAlignment = Windows.HorizontalAlignment.Center
            tbAccountName.VerticalAlignment = Windows.VerticalAlignment.Center
            tbAccountName.Margin = getMargin(0, 25, 0, 5)
            Grid.SetColumnSpan(tbAccountName, 5)
            Grid.SetRow(tbAccountName, 0)
            Grid.SetColumn(tbAccountName, 0)
            _balanceGrid.Children.Add(tbAccountName)


            Dim tbReportDetails As New TextBlock()
            tbReportDetails.Text = "Trial Balance Sheet as of " & tillDate.ToString(settings.getDisplayDateformat)
            tbReportDetails.FontWeight = FontWeights.Black
            tbReportDetails.FontSize = 12
            tbReportDetails.Foreground = Brushes.Black
            tbReportDetails.HorizontalAlignment = Windows.HorizontalAlignment.Center
            tbReportDetails.VerticalAlignment = Windows.VerticalAlignment.Center
            tbReportDetails.Margin = getMargin(0, 10, 0, 15)
            Grid.SetColumnSpan(tbReportDetails, 5)
            Grid.SetRow(tbReportDetails, 1)
            Grid.SetColumn(tbReportDetails, 0)
            _balanceGrid.Children.Add(tbReportDetails)


            'Define 5 column headers

            _balanceGrid.Children.Add(getColHeaderTextblock(3, 0, "Category", True, "Category"))
            _balanceGrid.Children.Add(getColHeaderTextblock(3, 1, "", True, ""))
            _balanceGrid.Children.Add(getColHeaderTextblock(3, 2, "Account", True, "Account Name"))
            ' Amount headers show only the currency symbol and are right-aligned to sit over the
            ' right-aligned amounts.
            _balanceGrid.Children.Add(getColHeaderTextblock(3, 3, My.Settings.CurrencySymbol, False, "Debit Balance"))
            _balanceGrid.Children.Add(getColHeaderTextblock(3, 4, My.Settings.CurrencySymbol, False, "Credit Balance"))


            'logic to fill the row for individual row for each column
            For counter = 0 To dtPreview.Rows.Count - 2

                ' The loop stops at Count - 2 so the last table row, the totals row, is left for
                ' the bold line after the loop. Even rows get a shaded band added before their
                ' cells, and because the grid draws children in the order they are added, the band
                ' sits behind the text.
                If counter Mod 2 = 0 Then
                    _balanceGrid.Children.Add(getStackPanel(4 + counter, 0, 5))
                End If

                'insert a column value in a row
                _balanceGrid.Children.Add(getContentTextblock(4 + counter, 0, dtPreview.Rows(counter).Item("Category"), True, False, False))

                ' Rows whose AccountID fails isWholeNumber.valid get no cell in column 1.
                If isWholeNumber.valid(dtPreview.Rows(counter).Item("AccountID")) Then
                    _balanceGrid.Children.Add(getTextblockAccountIDHyperLink(4 + counter, 1, dtPreview.Rows(counter).Item("AccountID"), True, dtPreview.Rows(counter).Item("AccountID")))
                End If

                _balanceGrid.Children.Add(getContentTextblock(4 + counter, 2, dtPreview.Rows(counter).Item("Account"), True, False, False))

                ' Only the side the balance fell on was filled, so IsNumeric skips the empty side,
                ' and zero-balance rows show no amount at all.
                If IsNumeric(dtPreview.Rows(counter).Item("Debit")) Then
                    _balanceGrid.Children.Add(getContentTextblock(4 + counter, 3, Convert.ToDecimal(dtPreview.Rows(counter).Item("Debit")).ToString(strRoundDec), False, False, False))
                End If

                If IsNumeric(dtPreview.Rows(counter).Item("Credit")) Then
                    _balanceGrid.Children.Add(getContentTextblock(4 + counter, 4, Convert.ToDecimal(dtPreview.Rows(counter).Item("Credit")).ToString(strRoundDec), False, False, False))
                End If



            Next


            ' When a VB For loop ends, counter is one past its last value, here Count - 1, which
            ' is both the totals row's index and its grid row minus 4. With 10 table rows counter
            ' is 9, so the totals land in grid row 13, the last one defined; with only the totals
            ' row the loop never runs and counter stays 0.
            _balanceGrid.Children.Add(getContentTextblock(4 + counter, 2, dtPreview.Rows(counter).Item("Account"), False, True, False))
            _balanceGrid.Children.Add(getContentTextblock(4 + counter, 3, Convert.ToDecimal(dtPreview.Rows(counter).Item("Debit")).ToString(strRoundDec), False, True, False))
            _balanceGrid.Children.Add(getContentTextblock(4 + counter, 4, Convert.ToDecimal(dtPreview.Rows(counter).Item("Credit")).ToString(strRoundDec), False, True, False))

            ' Totals are compared after rounding to two decimals, so 100.004 against 100.001
            ' counts as balanced because both round to 100.00.
            If Math.Round(totalDR, 2) = Math.Round(totalCR, 2) Then
                txtCaptionText.Text = StringsA.AccountTotalsBalanced
            Else
                txtCaptionText.Text = StringsA.AccountTotalsNotBalanced
            End If


            ' The pack URI loads the icon from the pelrirex assembly, not from a file on
            ' disk.
            Dim st As String = "pack://application:,,,/pelrirex;component/images/sum.png"
            Dim img As New Image

            ' ImageSourceConverter parses the pack URI into an image source; TryCast leaves Source
            ' as Nothing instead of throwing if the result is not an ImageSource.
            img.Source = TryCast(New ImageSourceConverter().ConvertFromString(st), ImageSource)
            img.HorizontalAlignment = Windows.HorizontalAlignment.Center
            img.VerticalAlignment = Windows.VerticalAlignment.Center
            img.Margin = getMargin(0, 0, 0, 8)

            Dim final_total_txt As New TextBlock

            ' The summary reads as a minus before the debit total in dark red and a plus before
            ' the credit total in green, for example "-  $250.00     +  $40.00" when the currency
            ' symbol is $.
            Dim r1 As New Run("-  ")
            r1.FontStyle = FontStyles.Italic

            Dim r2 As New Run(My.Settings.CurrencySymbol & totalDR.ToString(strRoundDec))
            r2.Foreground = Brushes.DarkRed

            Dim r3 As New Run("     +  ")
            r3.FontStyle = FontStyles.Italic

            Dim r4 As New Run(My.Settings.CurrencySymbol & totalCR.ToString(strRoundDec))
            r4.Foreground = Brushes.Green


            final_total_txt.Inlines.Add(r1)
            final_total_txt.Inlines.Add(r2)
            final_total_txt.Inlines.Add(r3)
            final_total_txt.Inlines.Add(r4)
            final_total_txt.HorizontalAlignment = Windows.HorizontalAlignment.Center
            final_total_txt.VerticalAlignment = Windows.VerticalAlignment.Center
            final_total_txt.Margin = getMargin(10, 0, 0, 10)


            Dim sp As New StackPanel
            sp.Orientation = Orientation.Horizontal
            sp.HorizontalAlignment = Windows.HorizontalAlignment.Center
            sp.VerticalAlignment = Windows.VerticalAlignment.Center
            sp.Children.Add(img)
            sp.Children.Add(final_total_txt)

            ' Attached Grid properties are read at layout time, so setting them after adding still
            ' places the summary across all five columns of row 2.
            _balanceGrid.Children.Add(sp)
            Grid.SetColumnSpan(sp, 5)
            Grid.SetRow(sp, 2)
            Grid.SetColumn(sp, 0)

        Catch ex As Exception
            ' Any failure during the build is logged instead of raised, which can leave the grid
            ' partly filled.
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title, "List"), ex, False)
        End Try

    End Sub


    ''' <summary>
    ''' Returns the shaded band for one data row, stretched to fill its cell area across five
    ''' columns.
    ''' </summary>
    Private Function getStackPanel(ByVal row As Integer, ByVal column As Integer, ByVal colspan As Integer) As StackPanel
        Dim sp As New StackPanel
        sp.Orientation = Orientation.Horizontal
        sp.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        sp.VerticalAlignment = Windows.VerticalAlignment.Stretch
        sp.Background = Brushes.AliceBlue
        Grid.SetRow(sp, row)
        Grid.SetColumn(sp, column)
        Grid.SetColumnSpan(sp, 5)
        Return sp
    End Function

    ''' <summary>
    ''' Builds one data cell with a 15 by 5 margin. Text starting with "less" (a case-sensitive
    ''' StartsWith) becomes an italic "less " run followed by everything after those four
    ''' characters, and is never bold; any other text is set as is.
    ''' </summary>
    Private Function getContentTextblock(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal alignleft As Boolean, ByVal isBold As Boolean, ByVal isGray As Boolean) As TextBlock
        Dim t As New Thickness

        t.Top = 5
        t.Bottom = 5
        t.Left = 15
        t.Right = 15

        Dim tb As New TextBlock

        If Text.StartsWith("less") Then 'show the prefix in italic
            isBold = False
            Dim r1 As New Run("less ")
            r1.FontStyle = FontStyles.Italic
            tb.Inlines.Add(r1)

            Dim r2 As New Run(Text.Substring(4))
            tb.Inlines.Add(r2)
        Else
            tb.Text = Text
        End If


        tb.Margin = t

        If alignleft Then
            tb.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Else
            tb.HorizontalAlignment = Windows.HorizontalAlignment.Right
        End If

        tb.VerticalAlignment = Windows.VerticalAlignment.Center
        If isBold Then tb.FontWeight = FontWeights.Bold Else tb.FontWeight = FontWeights.Normal

        If isGray Then
            tb.FontWeight = FontWeights.Bold
        End If

        Grid.SetRow(tb, row)
        Grid.SetColumn(tb, col)
        Return tb
    End Function

    ''' <summary>
    ''' Shows the AccountID value and stores it in Tag for the click handler. The three handlers
    ''' underline the cell on hover and open the account's transactions on click.
    ''' </summary>
    Private Function getTextblockAccountIDHyperLink(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal alignleft As Boolean, ByVal AccountID As Integer) As TextBlock
        Dim tb As New TextBlock
        tb.ToolTip = "View account transactions"
        tb.Text = AccountID
        tb.Tag = AccountID
        tb.Foreground = Brushes.Blue
        AddHandler tb.MouseUp, AddressOf HyperLinkforAccountNo_MouseUp
        AddHandler tb.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
        AddHandler tb.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave

        If alignleft Then
            tb.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Else
            tb.HorizontalAlignment = Windows.HorizontalAlignment.Right
        End If

        tb.VerticalAlignment = Windows.VerticalAlignment.Center

        Grid.SetRow(tb, row)
        Grid.SetColumn(tb, col)
        Return tb
    End Function


    Private Sub HyperLinkforAccountNo_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim tb As TextBlock = CType(e.Source, TextBlock)
        ' Tag was set from the Integer AccountID argument, so it converts back to an Integer here.
        Dim accountID As Integer = tb.Tag

        ' KeepAlive keeps this page instance in the navigation journal, so going back returns to
        ' the built grid instead of a new page; it is set before navigating away. The link then
        ' turns dark red to mark it as visited.
        KeepAlive = True
        viewAccountTrans(accountID)
        tb.Foreground = Brushes.DarkRed
    End Sub

    Private Sub TextBlockforHyperLink_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim tb As TextBlock = CType(e.Source, TextBlock)
        ' The underline shows only while the pointer is over the cell; MouseLeave removes it
        ' again.
        tb.TextDecorations = TextDecorations.Underline
    End Sub

    Private Sub TextBlockforHyperLink_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim tb As TextBlock = CType(e.Source, TextBlock)
        tb.TextDecorations = Nothing
    End Sub

    ''' <summary>
    ''' Header cells use the same 15 by 5 margin as data cells, so headers line up with the column
    ''' contents below them.
    ''' </summary>
    Private Function getColHeaderTextblock(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal alignleft As Boolean, ByVal Tooltip As String) As TextBlock
        Dim t As New Thickness

        t.Top = 5
        t.Bottom = 5
        t.Left = 15
        t.Right = 15

        Dim tb As New TextBlock
        tb.Margin = t
        tb.Text = Text
        tb.ToolTip = Tooltip
        If alignleft Then
            tb.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Else
            tb.HorizontalAlignment = Windows.HorizontalAlignment.Right
        End If
        tb.VerticalAlignment = Windows.VerticalAlignment.Center
        tb.FontSize = 12
        tb.FontWeight = FontWeights.Bold
        Grid.SetRow(tb, row)
        Grid.SetColumn(tb, col)
        Return tb
    End Function

    ''' <summary>
    ''' Arguments come in the order left, top, right, bottom, so getMargin(0, 25, 0, 5) gives 25
    ''' above and 5 below.
    ''' </summary>
    Private Function getMargin(ByVal left As Integer, ByVal top As Integer, ByVal right As Integer, ByVal bottom As Integer) As Thickness
        Dim t As New Thickness
        t.Bottom = bottom
        t.Left = left
        t.Right = right
        t.Top = top
        Return t
    End Function

End Class
