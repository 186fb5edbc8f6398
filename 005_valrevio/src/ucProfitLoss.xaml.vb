Option Compare Text
Imports additional_functions_contr
Imports cs_functions
Imports mireto
Imports gartara
Imports System.Data.SqlClient
Imports System.Windows.Controls.DataVisualization.Charting
Imports Obmevel.Utils
Imports pelrirex
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Partial Public Class TrialBalancePage
    Inherits Page

#Region "CLOSE PROFIT AND LOSS"
    '
    '===============================================================================================
    '   Routine Name:   postToPL_GP
    '   Purpose:        Post all pl accounts in the Gross Profit section of the P&L
    '===============================================================================================
    '
    Private Function postToPL_GP(ByVal ClosingStockValueCredit As Decimal, ByVal CloseStockAccountID As Integer, ByVal ClosingStockWIPValue As Decimal, ByVal CloseWIPStockAccountID As Integer, ByVal ProfitLossID As Integer) As Integer

        ' Return codes: 0 when nothing was posted, -3 when the ledger post returns 1, -1 for any
        ' other post result from 0 to 98, -2 on an exception. Otherwise it returns the number of
        ' accounts posted, counted as two ledger rows per account.
        Try
            Dim strTrnDescription As String = "Balance Transfer"
            Dim gp As New glTransactions


            'LOOP THROUGH PREVIEW DATATABLE, CYCLING THROUGH EACH PL ACCOUNT AND POST IT TO THE GP ACCOUNT ON THE P&L
            '
            For i As Integer = 0 To dtPreview.Rows.Count - 1

                ' Rows without a whole-number AccountID are skipped completely, including the
                ' stock rows.
                If isWholeNumber.valid(dtPreview.Rows(i).Item("AccountID")) Then

                    'CLOSE THE CLOSING STOCK ACCOUNT TRANSACTION 'In order for the Inventory to be recalculated and made available for the next accounting period
                    'and Credit the Closing Stock value to the Profit and Loss account
                    If dtPreview.Rows(i).Item("AccountID") = CloseStockAccountID AndAlso ClosingStockValueCredit > 0 Then

                        gp.addLedgerPostGL(ProfitLossID, ClosingStockValueCredit, "Credit", strTrnDescription, 1, CloseStockAccountID, True, DocumentEnums.glTrnTypes.ProfitLossGrossProfit)
                        gp.addLedgerPostGL(CloseStockAccountID, ClosingStockValueCredit, "Debit", strTrnDescription, 1, ProfitLossID, True, DocumentEnums.glTrnTypes.ProfitLossGrossProfit)
                        ' Zeroed so the closing stock is posted at most once, even if its account
                        ' appears on more than one row.
                        ClosingStockValueCredit = 0

                    End If

                    'CLOSE THE CLOSING STOCK WIP ACCOUNT TRANSACTION
                    'Credit the Closing Stock WIP value to the Profit and Loss account
                    If dtPreview.Rows(i).Item("AccountID") = CloseWIPStockAccountID AndAlso ClosingStockWIPValue > 0 Then

                        gp.addLedgerPostGL(ProfitLossID, ClosingStockWIPValue, "Credit", strTrnDescription, 1, CloseWIPStockAccountID, True, DocumentEnums.glTrnTypes.ProfitLossGrossProfit)
                        gp.addLedgerPostGL(CloseWIPStockAccountID, ClosingStockWIPValue, "Debit", strTrnDescription, 1, ProfitLossID, True, DocumentEnums.glTrnTypes.ProfitLossGrossProfit)
                        ' Zeroed so the WIP value is posted at most once, even if its account
                        ' appears on more than one row.
                        ClosingStockWIPValue = 0

                    End If

                    'CYCLE THROUGH THE REST OF THE ACCOUNTS
                    If dtPreview.Rows(i).Item("ClosingBalance") > 0 And dtPreview.Rows(i).Item("AccountID") > 0 And isGPAccount(i) Then

                        gp.addLedgerPostGL(ProfitLossID, dtPreview.Rows(i).Item("ClosingBalance"), "Credit", strTrnDescription, 1, dtPreview.Rows(i).Item("AccountID"), True, DocumentEnums.glTrnTypes.ProfitLossGrossProfit)
                        gp.addLedgerPostGL(dtPreview.Rows(i).Item("AccountID"), dtPreview.Rows(i).Item("ClosingBalance"), "Debit", strTrnDescription, 1, ProfitLossID, True, DocumentEnums.glTrnTypes.ProfitLossGrossProfit)

                    ElseIf dtPreview.Rows(i).Item("ClosingBalance") < 0 And dtPreview.Rows(i).Item("AccountID") > 0 And isGPAccount(i) Then

                        gp.addLedgerPostGL(ProfitLossID, Math.Abs(dtPreview.Rows(i).Item("ClosingBalance")), "Debit", strTrnDescription, 1, dtPreview.Rows(i).Item("AccountID"), True, DocumentEnums.glTrnTypes.ProfitLossGrossProfit)
                        gp.addLedgerPostGL(dtPreview.Rows(i).Item("AccountID"), Math.Abs(dtPreview.Rows(i).Item("ClosingBalance")), "Credit", strTrnDescription, 1, ProfitLossID, True, DocumentEnums.glTrnTypes.ProfitLossGrossProfit)

                    End If

                End If

            Next

            'THEN TOTAL THE GP AND RETURN THE VALUE
            If gp.dtTransactions.Rows.Count = 0 Then Return 0

            Dim ok As Integer = gp.postToGeneralLedger(Now(), DocumentEnums.glJournalCategories.GeneralJournal)
            ' The check for 1 must come before the 0 to 98 range test, or it would be reported as
            ' -1. Only a post result of 99 or more counts as success.
            If ok = 1 Then Return -3 'Fiscal Year Closing Balance
            If ok >= 0 And ok < 99 Then Return -1
            'Return the number of gross profit transaction records
            Return (gp.dtTransactions.Rows.Count / 2)

        Catch ex As Exception

            Dim strMsg = Me.Title & ",  Error - unable to close profit and loss (GP) "
            ErrorLog.WriteMsg(strMsg, ex, False)
            Return -2

        End Try

    End Function
    '
    '===============================================================================================
    '   Routine Name:   postToPL_NP
    '   Purpose:        Post all the PL accounts in the Net Profit section of the P&L
    '===============================================================================================
    '
    Private Function postToPL_NP(ByVal gpRecords As Integer, ByVal ProfitLossID As Integer) As Integer

        ' Same return codes as postToPL_GP, except there is no -3. On success gpRecords is added,
        ' so the result is the total number of accounts closed across both sections.
        Try

            Dim strTrnDescription As String = StringsA.BalanceTransfer
            Dim np As New glTransactions

            'LOOP THROUGH PREVIEW DATATABLE, CYCLING THROUGH EACH REMAINING PL ACCOUNT AND POST IT TO THE NP ACCOUNT ON THE P&L
            '
            For i As Integer = 0 To dtPreview.Rows.Count - 1

                If isWholeNumber.valid(dtPreview.Rows(i).Item("AccountID")) Then

                    If dtPreview.Rows(i).Item("ClosingBalance") > 0 And dtPreview.Rows(i).Item("AccountID") > 0 And isNPAccount(i) Then

                        np.addLedgerPostGL(ProfitLossID, dtPreview.Rows(i).Item("ClosingBalance"), "Credit", strTrnDescription, 1, dtPreview.Rows(i).Item("AccountID"), True, DocumentEnums.glTrnTypes.ProfitLossNetProfit)
                        np.addLedgerPostGL(dtPreview.Rows(i).Item("AccountID"), dtPreview.Rows(i).Item("ClosingBalance"), "Debit", strTrnDescription, 1, ProfitLossID, True, DocumentEnums.glTrnTypes.ProfitLossNetProfit)

                    ElseIf dtPreview.Rows(i).Item("ClosingBalance") < 0 And dtPreview.Rows(i).Item("AccountID") > 0 And isNPAccount(i) Then

                        np.addLedgerPostGL(ProfitLossID, Math.Abs(dtPreview.Rows(i).Item("ClosingBalance")), "Debit", strTrnDescription, 1, dtPreview.Rows(i).Item("AccountID"), True, DocumentEnums.glTrnTypes.ProfitLossNetProfit)
                        np.addLedgerPostGL(dtPreview.Rows(i).Item("AccountID"), Math.Abs(dtPreview.Rows(i).Item("ClosingBalance")), "Credit", strTrnDescription, 1, ProfitLossID, True, DocumentEnums.glTrnTypes.ProfitLossNetProfit)

                    End If

                End If

            Next

            'THEN TOTAL THE NP AND RETURN THE VALUE
            '
            If np.dtTransactions.Rows.Count = 0 Then Return 0 + gpRecords

            Dim ok As Integer = np.postToGeneralLedger(Now(), DocumentEnums.glJournalCategories.GeneralJournal)
            If ok >= 0 And ok < 99 Then Return -1
            'Return the number of net profit transaction records
            Return (np.dtTransactions.Rows.Count / 2) + gpRecords

        Catch ex As Exception

            Dim strMsg = Me.Title & ",  Error - unable to close profit and loss (NP)"
            ErrorLog.WriteMsg(strMsg, ex, False)
            Return -2

        End Try

    End Function

    '
    '===============================================================================================
    '   Routine Name:   isNPAccount
    '   Purpose:        Returns True for accounts that belong to the NET PROFIT section of the P&L
    '===============================================================================================
    '
    Private Function isNPAccount(ByVal i As Integer) As Boolean

        ' This is the exact complement of isGPAccount. Types 1 and 3 go to gross profit, and every
        ' other type, including unrecognised ones, goes to net profit, so each account lands in
        ' exactly one section.
        If dtPreview.Rows(i).Item("AccountTypeID") = 1 Then Return False
        If dtPreview.Rows(i).Item("AccountTypeID") = 3 Then Return False
        Return True

    End Function


    '
    '===============================================================================================
    '   Routine Name:   isGPAccount
    '   Purpose:        Returns True for accounts that belong to the GROSS PROFIT section of the P&L
    '===============================================================================================
    '
    Private Function isGPAccount(ByVal i As Integer) As Boolean

        If dtPreview.Rows(i).Item("AccountTypeID") = 1 Then Return True
        If dtPreview.Rows(i).Item("AccountTypeID") = 3 Then Return True
        Return False

    End Function
#End Region
#Region "USER ADJUSTMENT OF STOCK VALUES"
    '
    '===============================================================================================
    '   Routine Name:   getContentTextBoxClosingStock
    '   Purpose:        Generates a textbox that can be edited to record closing stock
    '===============================================================================================
    '
    Private Function getContentTextBoxClosingStock(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal linkrow As Integer) As TextBox

        Dim x As New TextBox
        x.IsUndoEnabled = False ' Stop the textbox from being set with an undo, otherwise the text box will freeze
        x.Text = Text
        x.Tag = linkrow
        x.ToolTip = Strings1.ToolTipPressEnterToUpdate
        x.Foreground = Brushes.DarkBlue
        x.Background = Brushes.Transparent
        x.HorizontalContentAlignment = Windows.HorizontalAlignment.Stretch
        AddHandler x.KeyDown, AddressOf txtBoxClosingStock_KeyDown
        x.Margin = New Thickness(24, 0, 8, 0)
        x.TextWrapping = TextWrapping.NoWrap
        x.BorderBrush = Brushes.LightBlue
        x.BorderThickness = New Thickness(1)
        x.HorizontalAlignment = HorizontalAlignment.Stretch
        x.HorizontalContentAlignment = HorizontalAlignment.Right
        x.VerticalContentAlignment = VerticalAlignment.Center
        x.VerticalAlignment = VerticalAlignment.Stretch
        Grid.SetRow(x, row)
        Grid.SetColumn(x, col)
        Return x

    End Function
    '
    '===============================================================================================
    '   Routine Name:   getContentTextBoxClosingWIPStock
    '   Purpose:        Generates a textbox that can be edited to record closing stock WIP
    '===============================================================================================
    '
    Private Function getContentTextBoxClosingWIPStock(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal linkrow As Integer) As TextBox

        Dim x As New TextBox
        x.IsUndoEnabled = False ' Stop the textbox from being set with an undo, otherwise the text box will freeze
        x.Text = Text
        x.Tag = linkrow
        x.ToolTip = Strings1.ToolTipPressEnterToUpdate
        x.Foreground = Brushes.DarkBlue
        x.Background = Brushes.Transparent
        x.HorizontalContentAlignment = Windows.HorizontalAlignment.Stretch
        AddHandler x.KeyDown, AddressOf txtBoxClosingWIPStock_KeyDown
        x.Margin = New Thickness(24, 0, 8, 0)
        x.TextWrapping = TextWrapping.NoWrap
        x.BorderBrush = Brushes.LightBlue
        x.BorderThickness = New Thickness(1)
        x.HorizontalAlignment = HorizontalAlignment.Stretch
        x.HorizontalContentAlignment = HorizontalAlignment.Right
        x.VerticalContentAlignment = VerticalAlignment.Center
        x.VerticalAlignment = VerticalAlignment.Stretch
        Grid.SetRow(x, row)
        Grid.SetColumn(x, col)
        Return x

    End Function
    '
    '===============================================================================================
    '   Routine Name:   txtBoxClosingStock_KeyDown
    '   Purpose:        Textbox row for closing stock has changed
    '===============================================================================================
    '
    Private Sub txtBoxClosingStock_KeyDown(sender As Object, e As KeyEventArgs)

        If e.Key = Key.Enter Then

            Dim txtBox As TextBox = e.Source
            txtBox.Background = Brushes.AliceBlue

            Dim newValue As Decimal
            If Not (verifyDecimal.valid(txtBox.Text, newValue)) Then
                txtBox.Background = Brushes.Yellow
                txtBox.ToolTip = "Entry must be a value"
                Return
            End If

            Dim i As Integer, updated As Boolean = False
            For i = 0 To dtPreview.Rows.Count - 1
                ' Option Compare Text makes the Tag match case-insensitive. Only the comparison is
                ' rounded to 2 places, using banker's rounding: entering 12.344 against a stored
                ' 12.34 counts as unchanged, and nothing is updated. A value that does differ is
                ' stored unrounded.
                If dtPreview.Rows(i).Item("Tag") = "CS" AndAlso Decimal.Compare(Decimal.Round(newValue, 2), Decimal.Round(dtPreview.Rows(i).Item("Credit"), 2)) <> 0 Then
                    dtPreview.Rows(i).Item("ClosingBalance") = newValue
                    dtPreview.Rows(i).Item("Credit") = newValue
                    updated = True
                    ' Only the first CS row whose value differs is changed. CS rows holding the
                    ' same value are skipped.
                    Exit For
                End If
            Next

            ' Nothing is recalculated or redrawn when the entry matches the current value. The box
            ' then stays AliceBlue and the caption is left as it was.
            If updated Then
                costOfSalesUpdate()
                grossProfitUpdate()
                netProfit()
                populatePofitLosssGrid()
                ' strRoundDec formats only the caption; the stored value keeps its full precision.
                txtCaptionText.Text = "Closing Stock Updated with New Value: " & My.Settings.CurrencySymbol & newValue.ToString(strRoundDec)
            End If

        End If

    End Sub
    '
    '===============================================================================================
    '   Routine Name:   txtBoxClosingWIPStock_KeyDown
    '   Purpose:        Textbox row for closing stock WIP has changed
    '===============================================================================================
    '
    Private Sub txtBoxClosingWIPStock_KeyDown(sender As Object, e As KeyEventArgs)

        If e.Key = Key.Enter Then

            Dim txtBox As TextBox = e.Source
            txtBox.Background = Brushes.AliceBlue

            Dim newValue As Decimal
            If Not (verifyDecimal.valid(txtBox.Text, newValue)) Then
                txtBox.Background = Brushes.Yellow
                txtBox.ToolTip = "Entry must be a value"
                Return
            End If

            Dim i As Integer, updated As Boolean = False
            For i = 0 To dtPreview.Rows.Count - 1
                ' Unlike closing stock, this comparison is not rounded. Decimal equality is
                ' numeric, so 12.340 matches 12.34, but 12.344 counts as a change.
                If dtPreview.Rows(i).Item("Tag") = "WIPSTOCK" AndAlso newValue <> dtPreview.Rows(i).Item("Credit") Then
                    dtPreview.Rows(i).Item("ClosingBalance") = newValue
                    dtPreview.Rows(i).Item("Credit") = newValue
                    updated = True
                    Exit For
                End If
            Next

            If updated Then
                costOfSalesUpdate()
                grossProfitUpdate()
                netProfit()
                populatePofitLosssGrid()
                txtCaptionText.Text = "Closing WIP Stock Updated with New Value: " & My.Settings.CurrencySymbol & newValue.ToString(strRoundDec)
            End If

        End If

    End Sub
    '
    '===============================================================================================
    '   Routine Name:   getClosingStockValueforProfitLoss
    '   Purpose:        Get the value of closing stock
    '===============================================================================================
    '
    Private Function getClosingStockValueforProfitLoss() As Decimal

        ' Returns the first CS row's balance. With no CS row it returns 0, and postToPL_GP then
        ' posts no closing-stock entry, because it only posts a value above 0.
        For i As Integer = 0 To dtPreview.Rows.Count - 1
            If dtPreview.Rows(i).Item("Tag") = "CS" Then Return dtPreview.Rows(i).Item("ClosingBalance")
        Next

        Return 0

    End Function
    '
    '===============================================================================================
    '   Routine Name:   getClosingWIPStockValueforProfitLoss
    '   Purpose:        Get the value of closing stock WIP
    '===============================================================================================
    '
    Private Function getClosingWIPStockValueforProfitLoss() As Decimal

        ' Returns the first WIPSTOCK row's balance. With no WIPSTOCK row it returns 0, and the WIP
        ' entry is skipped the same way.
        For i As Integer = 0 To dtPreview.Rows.Count - 1
            If dtPreview.Rows(i).Item("Tag") = "WIPSTOCK" Then Return dtPreview.Rows(i).Item("ClosingBalance")
        Next

        Return 0

    End Function
#End Region


End Class
