' Builds a profit and loss statement on a WPF page from the rows of dtPreview, and posts the
' year-end transfer to the profit and loss account. The update functions compute cost of sales,
' gross profit and net profit from each row's ClosingBalance. They write the results back into the
' rows tagged COS, GP and NP, so they must run before populatePofitLosssGrid draws the grid if
' those figures are to appear. The grid reads Tag, Category, AccountID, AccountTypeID, Debit and
' Credit. The post button checks permissions and default accounts, then runs postToPL_GP and
' postToPL_NP in that order. Because Option Compare Text is set, every Tag comparison ignores
' case.
Option Compare Text

Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Documents
Imports System.Windows.Markup
Imports System.Windows.Media.Animation
Imports pelrirex
Imports mireto

Partial Public Class TrialBalancePage
    Inherits System.Windows.Controls.Page


    Private Sub populatePofitLosssGrid()
        Dim i As Integer

        Try
            dtPreview.Columns("Tag").ColumnMapping = MappingType.Hidden
            dtPreview.Columns("Account").ColumnMapping = MappingType.Hidden
            dtPreview.Columns("AccountTypeID").ColumnMapping = MappingType.Hidden

            _balanceGrid.Children.Clear()
            _balanceGrid.ColumnDefinitions.Clear()
            _balanceGrid.RowDefinitions.Clear()

            ' Grid row layout: rows 0 to 2 hold the titles, row 3 the column headers, row 4 stays
            ' empty, and data row i goes in grid row 5 + i. With 10 table rows this adds 15 grid
            ' rows (0 to 14), so the last data row lands exactly on row 14.
            For i = 0 To dtPreview.Rows.Count - 1 + 5
                Dim rowDef As New RowDefinition
                rowDef.Height = New GridLength(1, GridUnitType.Auto)
                _balanceGrid.RowDefinitions.Add(rowDef)
            Next

            For colu As Integer = 0 To 3
                Dim colDef As New ColumnDefinition

                If colu = 0 Then
                    colDef.Width = New GridLength(2, GridUnitType.Star)
                ElseIf colu = 1 Then
                    ' An Auto width ignores the 0.35 value, so the account ID column sizes to its
                    ' content while the other three columns share the space equally.
                    colDef.Width = New GridLength(0.35, GridUnitType.Auto)
                ElseIf colu = 2 Then
                    colDef.Width = New GridLength(2, GridUnitType.Star)
                ElseIf colu = 3 Then
                    colDef.Width = New GridLength(2, GridUnitType.Star)
                End If
                _balanceGrid.ColumnDefinitions.Add(colDef)
            Next

            Dim tb As New TextBlock
            tb.Text = My.Settings.AccountName
            tb.FontWeight = FontWeights.Bold
            tb.FontSize = 14
            tb.Foreground = Brushes.Black
            tb.HorizontalAlignment = HorizontalAlignment.Center
            tb.VerticalAlignment = VerticalAlignment.Center
            tb.Margin = getMargin(0, 25, 0, 5)
            Grid.SetColumnSpan(tb, 4)
            Grid.SetRow(tb, 0)
            Grid.SetColumn(tb, 0)
            _balanceGrid.Children.Add(tb)

            Dim tb2 As New TextBlock
            tb2.Text = "Profit and Loss Statement"
            tb2.FontWeight = FontWeights.Normal
            tb2.FontSize = 12
            tb2.Foreground = Brushes.Black
            tb2.HorizontalAlignment = HorizontalAlignment.Center
            tb2.VerticalAlignment = VerticalAlignment.Center
            tb2.Margin = getMargin(0, 10, 0, 5)
            Grid.SetColumnSpan(tb2, 4)
            Grid.SetRow(tb2, 1)
            Grid.SetColumn(tb2, 0)
            _balanceGrid.Children.Add(tb2)

            Dim tb3 As New TextBlock
            tb3.Text = "As of " + tillDate.ToString(settings.getDisplayDateformat)
            tb3.FontWeight = FontWeights.Normal
            tb3.FontSize = 12
            tb3.Foreground = Brushes.DarkBlue
            tb3.HorizontalAlignment = HorizontalAlignment.Center
            tb3.VerticalAlignment = VerticalAlignment.Center
            tb3.Margin = getMargin(0, 5, 0, 15)
            Grid.SetColumnSpan(tb3, 4)
            Grid.SetRow(tb3, 2)
            Grid.SetColumn(tb3, 0)
            _balanceGrid.Children.Add(tb3)

            'add column header
            _balanceGrid.Children.Add(getColHeaderTextblock(3, 0, "", True, ""))
            _balanceGrid.Children.Add(getColHeaderTextblock(3, 1, "", True, ""))
            _balanceGrid.Children.Add(getColHeaderTextblock(3, 2, My.Settings.CurrencySymbol, False, "Debit"))
            _balanceGrid.Children.Add(getColHeaderTextblock(3, 3, My.Settings.CurrencySymbol, False, "Credit"))

            For i = 0 To dtPreview.Rows.Count - 2
                If (i Mod 2 = 0) Then
                    'draw background
                    _balanceGrid.Children.Add(getStackPanel(5 + i, 0, 4))
                End If
                ' Heading and subtotal tags differ from ordinary lines only in the fifth argument,
                ' so they get a distinct style in the category column.
                If (dtPreview.Rows(i).Item("Tag") = "H1" OrElse _
                   dtPreview.Rows(i).Item("Tag") = "GP" OrElse _
                   dtPreview.Rows(i).Item("Tag") = "NP" OrElse _
                   dtPreview.Rows(i).Item("Tag") = "COS") Then
                    _balanceGrid.Children.Add(getContentTextblock(5 + i, 0, dtPreview.Rows(i).Item("Category"), True, True, False))
                Else
                    _balanceGrid.Children.Add(getContentTextblock(5 + i, 0, dtPreview.Rows(i).Item("Category"), True, False, False))
                End If

                ' Only rows with a whole-number AccountID get a link; headings and computed
                ' subtotal rows have none.
                If isWholeNumber.valid(dtPreview.Rows(i).Item("AccountID")) Then
                    _balanceGrid.Children.Add(getTextblockAccountIDHyperLink(5 + i, 1, dtPreview.Rows(i).Item("AccountID"), True, CInt(dtPreview.Rows(i).Item("AccountID"))))
                End If


                If IsNumeric(dtPreview.Rows(i).Item("Debit")) Then
                    ' Rows with AccountTypeID -1 pass different flags for their amounts than
                    ' account rows do.
                    If dtPreview.Rows(i).Item("AccountTypeID") = -1 Then
                        _balanceGrid.Children.Add(getContentTextblock(5 + i, 2, Convert.ToDecimal(dtPreview.Rows(i).Item("Debit")).ToString(strRoundDec), False, True, True))
                    Else
                        _balanceGrid.Children.Add(getContentTextblock(5 + i, 2, Convert.ToDecimal(dtPreview.Rows(i).Item("Debit")).ToString(strRoundDec), False, False, False))
                    End If
                End If
                ' Closing stock and WIP stock credits are checked by tag before IsNumeric, so
                ' these rows always get a dedicated control, which also receives the table row
                ' index i.
                If (dtPreview.Rows(i).Item("Tag") = "CS") Then
                    _balanceGrid.Children.Add(getContentTextBoxClosingStock(5 + i, 3, Convert.ToDecimal(dtPreview.Rows(i).Item("Credit")).ToString(strRoundDec), i))
                ElseIf (dtPreview.Rows(i).Item("Tag") = "WIPSTOCK") Then
                    _balanceGrid.Children.Add(getContentTextBoxClosingWIPStock(5 + i, 3, Convert.ToDecimal(dtPreview.Rows(i).Item("Credit")).ToString(strRoundDec), i))
                ElseIf (IsNumeric(dtPreview.Rows(i).Item("Credit"))) Then
                    If dtPreview.Rows(i).Item("AccountTypeID") = -1 Then
                        _balanceGrid.Children.Add(getContentTextblock(5 + i, 3, Convert.ToDecimal(dtPreview.Rows(i).Item("Credit")).ToString(strRoundDec), False, True, True))
                    Else
                        _balanceGrid.Children.Add(getContentTextblock(5 + i, 3, Convert.ToDecimal(dtPreview.Rows(i).Item("Credit")).ToString(strRoundDec), False, False, False))
                    End If
                End If
            Next

            _balanceGrid.Children.Add(getContentTextblock(5 + i, 0, dtPreview.Rows(i).Item("Category"), True, True, False))
            If IsNumeric(dtPreview.Rows(i).Item("Debit")) Then
                _balanceGrid.Children.Add(getContentTextblock(5 + i, 2, Convert.ToDecimal(dtPreview.Rows(i).Item("Debit")).ToString(strRoundDec), False, True, False))
            End If
            If IsNumeric(dtPreview.Rows(i).Item("Credit")) Then
                _balanceGrid.Children.Add(getContentTextblock(5 + i, 3, Convert.ToDecimal(dtPreview.Rows(i).Item("Credit")).ToString(strRoundDec), False, True, False))
            End If

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Adds every positive ClosingBalance to debit and every negative one, as an absolute value, to
    ''' credit. It scans all rows, including the COS row, whose balance costOfSalesUpdate sets. For
    ''' balances 500, -800 and 200, debit is 700, credit is 800 and the result is -100. The result
    ''' goes into the Credit of the first NP row and is also returned.
    ''' </summary>
    Private Function netProfit() As Decimal
        Dim dcDebit, dcCredit As Decimal
        Dim i As Integer


        For i = 0 To dtPreview.Rows.Count - 1
            If dtPreview.Rows(i).Item("ClosingBalance") > 0 Then
                dcDebit += dtPreview.Rows(i).Item("ClosingBalance")
            ElseIf dtPreview.Rows(i).Item("ClosingBalance") < 0 Then
                dcCredit += Math.Abs(dtPreview.Rows(i).Item("ClosingBalance"))
            End If
        Next

        For i = 0 To dtPreview.Rows.Count - 1
            If (dtPreview.Rows(i).Item("Tag") = "NP") Then
                dtPreview.Rows(i).Item("Credit") = dcDebit - dcCredit
                Exit For
            End If
        Next


        ' AcceptChanges commits the written figures, so the rows are marked unchanged afterwards.
        dtPreview.AcceptChanges()

        Return dcDebit - dcCredit
    End Function

    ''' <summary>
    ''' Totals ClosingBalance only for the rows above the first GP row. With GP at index 4, rows 0
    ''' to 3 are summed and their debit minus credit goes into GP's Credit. The function always
    ''' returns 0; the figure lives only in the table.
    ''' </summary>
    Private Function grossProfitUpdate() As Decimal
        Dim dcDebit, dcCredit As Decimal
        Dim i As Integer
        Dim strCaption As String

        Try
            For i = 0 To dtPreview.Rows.Count - 1
                If (dtPreview.Rows(i).Item("Tag") = "GP") Then
                    Exit For
                Else
                    If dtPreview.Rows(i).Item("ClosingBalance") > 0 Then
                        dcDebit += Math.Abs(dtPreview.Rows(i).Item("ClosingBalance"))
                    ElseIf dtPreview.Rows(i).Item("ClosingBalance") < 0 Then
                        dcCredit += Math.Abs(dtPreview.Rows(i).Item("ClosingBalance"))
                    End If
                End If
            Next

            ' If no GP row exists, the loop leaves i equal to Count and nothing is written.
            If i < dtPreview.Rows.Count Then
                dtPreview.Rows(i).Item("Credit") = dcDebit - dcCredit
            End If

            dtPreview.AcceptChanges()

        Catch ex As Exception
            strCaption = Title + " Error - unable to update Gross Profit   "
            ErrorLog.WriteMsg(strCaption, ex, False)
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Cost of sales is the sum of DP balances minus closing stock, minus WIP stock, minus the sum
    ''' of DPCR balances, all as absolute values. For DP 1000, DPCR 100, CS 300 and WIPSTOCK 50, the
    ''' result is 550. It is written to both ClosingBalance and Debit of the COS row.
    ''' </summary>
    Private Function costOfSalesUpdate() As Decimal
        Dim dcDebit, dcCredit, dcStock, dcWipStock As Decimal
        Dim i As Integer
        Dim strCaption As String

        Try
            ' DP and DPCR rows are summed across the whole table, wherever they sit.
            For i = 0 To dtPreview.Rows.Count - 1
                If (dtPreview.Rows(i).Item("Tag") = "DP") Then
                    dcDebit += Math.Abs(dtPreview.Rows(i).Item("ClosingBalance"))
                ElseIf (dtPreview.Rows(i).Item("Tag") = "DPCR") Then
                    dcCredit += Math.Abs(dtPreview.Rows(i).Item("ClosingBalance"))
                End If
            Next

            ' This second pass stops at the COS row, so only CS and WIPSTOCK rows above it count.
            ' Stock values are assigned, not added, so if a tag repeats, the last one before COS
            ' wins.
            For i = 0 To dtPreview.Rows.Count - 1
                If (dtPreview.Rows(i).Item("Tag") = "CS") Then
                    dcStock = CDec(Math.Abs(dtPreview.Rows(i).Item("ClosingBalance")))
                End If
                If (dtPreview.Rows(i).Item("Tag") = "WIPSTOCK") Then
                    dcWipStock = CDec(Math.Abs(dtPreview.Rows(i).Item("ClosingBalance")))
                End If
                If (dtPreview.Rows(i).Item("Tag") = "COS") Then
                    dtPreview.Rows(i).Item("ClosingBalance") = dcDebit - dcStock - dcWipStock - dcCredit
                    dtPreview.Rows(i).Item("Debit") = dcDebit - dcStock - dcWipStock - dcCredit

                    Exit For
                End If
            Next

            dtPreview.AcceptChanges()

        Catch ex As Exception
            strCaption = Title + " Error - unable to update cost of sales  "
            ErrorLog.WriteMsg(strCaption, ex, False)
        End Try

        Return 0
    End Function

    Private Sub btnProfitLossPost_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim strResults As String
        Dim lngProfitLossAccoountID As Integer
        Dim lngClosingStockAccoountID As Integer
        Dim lngClosingWIPStockAccoountID As Integer
        Dim dcClosingStock As Decimal
        Dim dcClosingWIPStock As Decimal
        Dim lngRecordCount As Integer

        ' The handler aborts silently without permission or with an empty preview, then asks the
        ' user to confirm.
        If Not UserPermissions.BankAndGLUpdates() Then Exit Sub
        If dtPreview.Rows.Count = 0 Then Exit Sub


        strResults = MessageBox.Show("Transfer Balances to Profit and Loss?", Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)

        If strResults <> MessageBoxResult.OK Then Exit Sub

        ' A default account is only needed for stock values above zero; otherwise 0 is passed as
        ' its ID. A zero from any account lookup means verification failed, and the post is
        ' abandoned before anything is sent.
        dcClosingStock = getClosingStockValueforProfitLoss()
        dcClosingWIPStock = getClosingWIPStockValueforProfitLoss()
        lngProfitLossAccoountID = getProfitLoss()
        lngClosingStockAccoountID = 0
        lngClosingWIPStockAccoountID = 0

        If lngProfitLossAccoountID = 0 Then Exit Sub

        If dcClosingStock > 0 Then
            lngClosingStockAccoountID = getClosingStockAccountID()
            If lngClosingStockAccoountID = 0 Then Exit Sub
        End If
        If dcClosingWIPStock > 0 Then
            lngClosingWIPStockAccoountID = getClosingWIPStockAccountID()
            If lngClosingWIPStockAccoountID = 0 Then Exit Sub
        End If

        ' The wait cursor covers only the gross profit posting call.
        Me.Cursor = Cursors.Wait
        lngRecordCount = postToPL_GP(dcClosingStock, lngClosingStockAccoountID, dcClosingWIPStock, lngClosingWIPStockAccoountID, lngProfitLossAccoountID)
        Me.Cursor = Cursors.Arrow

        ' postToPL_GP returns -1 for a server failure, -2 for a save failure and -3 for a failed
        ' user validation, or else a record count. Net profit is only posted after a positive
        ' count, and it receives that count.
        If lngRecordCount = -1 Then
            txtCaptionText.Text = StringsE.TrnFailedAtServer + " - Gross Profit Transfer"
            Exit Sub
        ElseIf lngRecordCount = -3 Then
            txtCaptionText.Text = Strings1.UserValidateFailed
            Exit Sub
        ElseIf lngRecordCount > 0 Then
            ' The button is disabled as soon as the gross profit transfer succeeds, even if the
            ' net profit step fails next.
            btnProfitLossPost.IsEnabled = False

            lngRecordCount = postToPL_NP(lngRecordCount, lngProfitLossAccoountID)
            If lngRecordCount = -1 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer + " - Net Profit Transfer"
                Exit Sub
            ElseIf lngRecordCount = -2 Then
                txtCaptionText.Text = StringsE.UnableToSaveTransaction("") + " - Net Profit Transfer"
                Exit Sub
            End If
        ElseIf lngRecordCount = -2 Then
            txtCaptionText.Text = StringsE.UnableToSaveTransaction("") + " - Gross Profit Transfer"
            Exit Sub
        End If

        ' A zero count from postToPL_GP skips every branch and reaches here as well. The caption
        ' shows the count from postToPL_NP when that step ran.
        loadPage(m_rptType)
        txtCaptionText.Text = lngRecordCount.ToString + " records found and transferred"
        btnProfitLossPost.IsEnabled = False
    End Sub
    ''' <summary>
    ''' Returns the profit and loss account ID from glDefault when verifyProfitLoss succeeds, and 0
    ''' otherwise. The caller treats 0 as a reason to cancel.
    ''' </summary>
    Private Function getProfitLoss() As Integer
        Dim lngAccountID As Integer

        lngAccountID = 0
        Dim myVerifyDefault As New glDefault

        If Not myVerifyDefault.verifyProfitLoss Then
            Return 0
        Else
            Return myVerifyDefault.AccountID
        End If

    End Function
    ''' <summary>
    ''' Returns the account ID that glDefault verifies through verifyOpeningStock, and 0 on failure.
    ''' The closing stock figure is posted against this account.
    ''' </summary>
    Private Function getClosingStockAccountID() As Integer
        Dim myVerifyDefault As New glDefault

        If Not myVerifyDefault.verifyOpeningStock Then
            Return 0
        Else
            Return myVerifyDefault.AccountID
        End If

    End Function
    ''' <summary>
    ''' Returns the account ID verified by verifyOpeningWIPStock, and 0 on failure; it is used for
    ''' the WIP stock part of the gross profit posting.
    ''' </summary>
    Private Function getClosingWIPStockAccountID() As Integer
        Dim myVerifyDefault As New glDefault

        If Not myVerifyDefault.verifyOpeningWIPStock Then
            Return 0
        Else
            Return myVerifyDefault.AccountID
        End If

    End Function

End Class
