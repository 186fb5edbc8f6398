' Shows the stock debits logged for one branch over a day, a month or a chosen date range, and
' lets the user add or delete branches. Page_Loaded fills dtBranchIndex and the cmbMainFilter
' combo box in the same order, so a combo index is also a table row index; that is how each
' handler gets the AccountID it sends to the service. The lf flag stays 0 while the page is being
' set up or edited, so selection and picker events do not reach loadPage too early. Option Compare
' Text makes every string "=" here case-insensitive, including the branch-name duplicate check and
' the report-type tests.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports pelrirex
Imports valrevio.SpecialWindowsFormsControls

Partial Public Class InventoryDebitsPage
    ''' <summary>
    ''' Branch rows from the service, with an extra first row. Row i always matches cmbMainFilter
    ''' item i, and the insert and delete handlers change both together.
    ''' </summary>
    Dim dtBranchIndex As New DataTable
    ''' <summary>
    ''' Reload gate: 0 makes the event handlers and loadPage do nothing, 1 lets them reload.
    ''' </summary>
    Dim lf As Integer
    ''' <summary>
    ''' Range shown in the interval dialog; these fields and the picker go to settings.DateInterval
    ''' before each query.
    ''' </summary>
    Private fromDate As Date = Now()
    Private tillDate As Date = Now()

#Region "      /////////////////////////////////// LOAD HANDLER  ///////////////////////////////////////////     "
    ''' <summary>
    ''' The order matters. With lf at 0, setting SelectedIndex inside loadBRIndex cannot trigger a
    ''' load before the grid is styled. Then setPage sets the picker format and loadPage runs once.
    ''' </summary>
    Private Sub Page_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
        lf = 0
        statBarSettings()
        loadBRIndex()

        gridStyle()

        ' From here on, combo and picker changes reload the report.
        lf = 1
        setPage()
        loadPage()

    End Sub
    Private Sub statBarSettings()

    End Sub
    ''' <summary>
    ''' Goes back in navigation history when it can, otherwise to the home page.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            ' If there's no navigation history, navigate to the home page
            Me.NavigationService.Navigate(New Uri("hmp_mnp.xaml", UriKind.Relative))

        End If

    End Sub

    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub getHelpFile()
        ' Opens the manual without blocking the page, centred on screen.
        Dim startHelp As New ManualWindow(UserManual.InventoryIndex, WindowTitle)
        startHelp.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        startHelp.Show()
    End Sub

    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        Dim x As New ExcelPrintData
        ' Exports the table that loadPage last bound to the grid.
        x.CopyToExcel(dgv1.DataSource, "")

    End Sub

    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        Dim x As New PrintGrids
        x.SourceTable = dgv1.DataSource
        ' The printed header repeats the on-screen captions: the branch name, the total value
        ' text, and the interval plus record count.
        x.PrintDatatable(Me.Title, "Branch: " & cmbMainFilter.Text, txtStock.Text, txtInterval.Text & "   " & txtCaptionText.Text, True, False)
    End Sub
    Private Sub gridStyle()
        With dgv1
            .SelectionMode = Forms.DataGridViewSelectionMode.FullRowSelect
            .AllowUserToAddRows = False
            .ScrollBars = Forms.ScrollBars.Both
            .AllowUserToDeleteRows = False

            .RowsDefaultCellStyle.BackColor = System.Drawing.Color.White
            .AlternatingRowsDefaultCellStyle.BackColor = System.Drawing.Color.AliceBlue
            .AlternatingRowsDefaultCellStyle.ForeColor = System.Drawing.Color.Black
            .BackgroundColor = System.Drawing.SystemColors.Window
            .BorderStyle = Forms.BorderStyle.None

            .ForeColor = System.Drawing.Color.Black
            .DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
            .DefaultCellStyle.SelectionBackColor = System.Drawing.Color.LightBlue

            .AutoGenerateColumns = True
            .AutoSizeColumnsMode = Forms.DataGridViewAutoSizeColumnsMode.Fill
            .ReadOnly = True
            .RowHeadersDefaultCellStyle.ForeColor = System.Drawing.Color.Black
            .RowHeadersDefaultCellStyle.BackColor = System.Drawing.Color.Silver
            .RowHeadersDefaultCellStyle.SelectionBackColor = System.Drawing.Color.LightBlue

            .ColumnHeadersDefaultCellStyle.ForeColor = System.Drawing.Color.Black
            .ColumnHeadersDefaultCellStyle.BackColor = System.Drawing.Color.Silver
        End With
    End Sub
    Private Sub loadBRIndex()

        Try
            Dim bi As gartara.ICompany = ChannelFactoryC.CreateChannel()
            dtBranchIndex = bi.InventoryBranchIndexLoad(My.Settings.UserID, m_UserS)
            CType(bi, System.ServiceModel.IClientChannel).Close()
            ' Adds a "Not Specified" entry with AccountID 0 at index 0, so it is the first combo
            ' item and the default selection.
            Dim nr As DataRow = dtBranchIndex.NewRow
            nr("AccountID") = 0
            nr("AccountName") = "Not Specified"
            nr("LastUpdated") = Now()
            dtBranchIndex.Rows.InsertAt(nr, 0)

            ' Marks the inserted row as unchanged, so later AcceptChanges calls only concern the
            ' add and delete edits.
            dtBranchIndex.AcceptChanges()
            cmbMainFilter.Items.Clear()

            ' Copies names in table order to keep the index pairing between the combo and the
            ' table.
            For i As Integer = 0 To dtBranchIndex.Rows.Count - 1
                cmbMainFilter.Items.Add(dtBranchIndex.Rows(i)("AccountName"))
            Next

            If cmbMainFilter.Items.Count > 0 Then
                cmbMainFilter.SelectedIndex = 0

            End If


        Catch ex As Exception
            ' The error is only logged. If the load failed, the combo may be empty, and loadPage
            ' then exits on SelectedIndex < 0.
            Dim errorN As String = Me.Title & " , Error  - unable to load branch index  "
            ErrorLog.WriteMsg(errorN, ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Switches between the per-item count report and the movement list.
    ''' </summary>
    Private Sub chkItemLogCount_Click(sender As Object, e As RoutedEventArgs)
        loadPage()
    End Sub
#End Region

#Region "      ///////////////////////////// DELETE BRANCH       /////////////////////////////////////////////////"
    Private Sub btnDeleteBranch_Click(sender As Object, e As RoutedEventArgs)
        If cmbMainFilter.Items.Count = 0 Then
            Exit Sub
        End If
        Dim ans As String = Forms.MessageBox.Show("Delete selected branch record?", Me.Title, Forms.MessageBoxButtons.OKCancel)
        If ans <> Forms.DialogResult.OK Then
            Exit Sub
        End If
        Try
            Me.Cursor = Cursors.Wait
            Dim bi As gartara.ICompany = ChannelFactoryC.CreateChannel()
            ' Sends the AccountID from the table row at the combo's selected index. The service
            ' returns 0 when the delete fails.
            Dim i = bi.InventoryBranchUpdate(dtBranchIndex.Rows(cmbMainFilter.SelectedIndex)("AccountID"), "", "delete", My.Settings.UserID, m_UserS)
            CType(bi, System.ServiceModel.IClientChannel).Close()
            If i = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer()
            Else
                ' Removing the selected combo item raises SelectionChanged before the matching
                ' table row is removed. With lf at 0 the handler exits, so loadPage never reads
                ' the tables while they are out of step.
                lf = 0
                Dim branchName As String = cmbMainFilter.Text
                Dim fr As Integer = cmbMainFilter.SelectedIndex
                cmbMainFilter.Items.RemoveAt(fr)
                dtBranchIndex.Rows.RemoveAt(fr)
                dtBranchIndex.AcceptChanges()
                lf = 1
                txtCaptionText.Text = Strings1.RecordDeleted()

            End If
            Me.Cursor = Cursors.Arrow
        Catch ex As Exception
            Dim errorN As String = Me.Title & " , Error  - Unable to delete branch record"
            ErrorLog.WriteMsg(errorN, ex, False)
        End Try


    End Sub
#End Region

#Region "      ///////////////////////////// DAY PICKER       /////////////////////////////////////////////////"
    ''' <summary>
    ''' Picking a date leaves range mode by re-enabling the picker, then reloads.
    ''' </summary>
    Private Sub wfdateDayTimePicker_ValueChanged(sender As Object, e As EventArgs) Handles wfdateTimeDayPicker.ValueChanged
        If lf = 0 Then Exit Sub
        wfdateTimeDayPicker.Enabled = True
        loadPage()
    End Sub

    ''' <summary>
    ''' No explicit reload is needed: changing Value raises ValueChanged, which calls loadPage. In
    ''' month mode AddMonths keeps the day where it can, so the 31st moved back a month lands on
    ''' that month's last day.
    ''' </summary>
    Private Sub btnPreviousDay_Click(sender As Object, e As RoutedEventArgs)
        wfdateTimeDayPicker.Enabled = True
        If chkMonthInterval.IsChecked = False Then
            wfdateTimeDayPicker.Value = wfdateTimeDayPicker.Value.AddDays(-1)
        Else
            wfdateTimeDayPicker.Value = wfdateTimeDayPicker.Value.AddMonths(-1)
        End If
    End Sub

    Private Sub btnNextDay_Click(sender As Object, e As RoutedEventArgs)
        wfdateTimeDayPicker.Enabled = True
        If chkMonthInterval.IsChecked = False Then
            wfdateTimeDayPicker.Value = wfdateTimeDayPicker.Value.AddDays(1)
        Else
            wfdateTimeDayPicker.Value = wfdateTimeDayPicker.Value.AddMonths(1)
        End If
    End Sub

    ''' <summary>
    ''' The dialog is centred on the primary screen and starts with the current range. Cancelling
    ''' changes nothing.
    ''' </summary>
    Private Sub btnSelectNewDate_Click(sender As Object, e As RoutedEventArgs)
        Dim f As New CmpFromToDialog
        f.Top = (SystemParameters.PrimaryScreenHeight - f.Height) / 2
        f.Left = (SystemParameters.PrimaryScreenWidth - f.Width) / 2
        f.DateFrom.SelectedDate = fromDate
        f.DateTo.SelectedDate = tillDate
        f.ShowDialog()

        If f.DialogResult = True Then
            ' A disabled picker shows that the report covers the dialog's range, not the picker's
            ' day or month.
            wfdateTimeDayPicker.Enabled = False
            fromDate = f.DateFrom.SelectedDate
            tillDate = f.DateTo.SelectedDate
            loadPage()

        End If
    End Sub
#End Region

#Region "           ////////////////////////// SELECTION LOADING  ///////////////////////////////////////////"
    ''' <summary>
    ''' A new branch reloads the report; the event is marked handled so it stops here.
    ''' </summary>
    Private Sub cmbMainFilter_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        loadPage()
        e.Handled = True
    End Sub

#End Region

#Region "///////////////////////////////  MONTH INTERVAL SELECTION       /////////////////////////////////////"
    ''' <summary>
    ''' Reformats the picker for the new mode, then reloads with the new interval length.
    ''' </summary>
    Private Sub chkMonthInterval_Click(sender As Object, e As RoutedEventArgs)
        setPage()
        loadPage()
    End Sub

    ''' <summary>
    ''' In month mode the picker shows only the month name and year; in day mode it shows the long
    ''' date.
    ''' </summary>
    Private Sub setPage()
        If chkMonthInterval.IsChecked = False Then
            chkMonthInterval.Content = "Day"
            chkMonthInterval.ToolTip = "day interval"
            wfdateTimeDayPicker.Format = System.Windows.Forms.DateTimePickerFormat.Long
        Else
            chkMonthInterval.Content = "Month"
            chkMonthInterval.ToolTip = "month interval"
            wfdateTimeDayPicker.Format = System.Windows.Forms.DateTimePickerFormat.Custom
            wfdateTimeDayPicker.CustomFormat = "MMMM  yyyy"

        End If
    End Sub
#End Region

#Region "      ///////////////////////////// LOAD       /////////////////////////////////////////////////"
    ''' <summary>
    ''' Lists the stock debits logged for the selected branch in the picker's day or month, or in
    ''' the range chosen in the interval dialog: each movement, or the debit and credit counts per
    ''' item when Item count is ticked.
    ''' </summary>
    Private Sub loadPage()
        ' Skips the query during setup, and also when no branch is selected, which would make the
        ' row lookup below fail.
        If lf = 0 OrElse cmbMainFilter.SelectedIndex < 0 Then Exit Sub
        settings.DateInterval(wfdateTimeDayPicker, chkMonthInterval.IsChecked = True, fromDate, tillDate)
        Try
            Me.Cursor = Cursors.Wait
            Dim gl As New gartara.serviceDataContracts.glData
            gl.fromDate = fromDate
            gl.tillDate = tillDate
            ' Ticking Item count asks for per-item debit and credit counts; otherwise each
            ' movement is listed.
            Dim rpt As String = If(chkItemLogCount.IsChecked = True, "count", "items")
            Dim op As gartara.IOperations = ChannelFactoryOp.CreateChannel()
            ' "Debit" selects outgoing transfers. The branch comes from the table row paired with
            ' the combo selection.
            Dim dt As DataTable = op.rptInvStockTransferLog(gl, dtBranchIndex.Rows(cmbMainFilter.SelectedIndex)("AccountID"), rpt, "Debit", My.Settings.UserID, m_UserS)
            CType(op, System.ServiceModel.IClientChannel).Close()
            dgv1.DataSource = dt
            ' Cleared first, so the count report shows no total and no stale value from an earlier
            ' query.
            txtStock.Text = ""
            If rpt = "items" Then
                Dim total As Decimal = 0
                For Each r As DataRow In dt.Rows
                    ' Rows with a null UnitValue add nothing. For example, Quantity 3 at UnitValue
                    ' 2.50 adds 7.50.
                    If Not IsDBNull(r("UnitValue")) Then total += r("Quantity") * r("UnitValue")
                Next
                setTotalCost("Total Value", total)
            End If
            txtCaptionText.Text = Strings1.RecordsFound(dt.Rows.Count)
            txtInterval.Text = Strings1.DateInterval(DateCaption(fromDate, tillDate))
            Me.Cursor = Cursors.Arrow
        Catch ex As Exception
            ' The cursor is reset here too, so a failed query does not leave the wait cursor
            ' showing.
            Me.Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title, cmbMainFilter.Text), ex, False)
        End Try
    End Sub
#End Region

#Region "   //////////////////////////////////   STAT BAR CONTROL    /////////////////////////////////////////////////////"
    ''' <summary>
    ''' Builds the status text from two runs: an italic label and a dark-blue amount. The amount is
    ''' the currency symbol followed by the value in N2 format, so 1234.5 shows as 1,234.50 under an
    ''' English culture.
    ''' </summary>
    Private Sub setTotalCost(prefix As String, value As Decimal)
        txtStock.Text = ""
        txtStock.Inlines.Clear()
        Dim r1 As New Documents.Run(prefix & ":  ")
        r1.FontStyle = FontStyles.Italic
        Dim r2 As New Documents.Run(My.Settings.CurrencySymbol & value.ToString("N2"))
        r2.Foreground = Windows.Media.Brushes.DarkBlue

        txtStock.Inlines.Add(r1)
        txtStock.Inlines.Add(r2)
    End Sub


#End Region

#Region "************************************* NEW BRANCH *****************************************************"
    Private Sub btnInsertNewBranchName_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' An empty name is rejected before any service call.
            If txtNewBranchName.Text = "" Then
                Forms.MessageBox.Show("Branch name must be entered", Me.Title, Forms.MessageBoxButtons.OK, Forms.MessageBoxIcon.Information)
                Exit Sub
            End If
            ' The match ignores case because of Option Compare Text, and it includes the "Not
            ' Specified" row.
            For j As Integer = 0 To dtBranchIndex.Rows.Count - 1
                If txtNewBranchName.Text = dtBranchIndex.Rows(j)("AccountName") Then
                    Forms.MessageBox.Show("Branch name already used", Me.Title, Forms.MessageBoxButtons.OK, Forms.MessageBoxIcon.Information)
                    Exit Sub
                End If
            Next
            Me.Cursor = Cursors.Wait
            Dim bi As gartara.ICompany = ChannelFactoryC.CreateChannel()
            ' AccountID 0 with "insert" asks the service for a new branch. A positive return value
            ' is the new AccountID.
            Dim i = bi.InventoryBranchUpdate(0, txtNewBranchName.Text, "insert", My.Settings.UserID, m_UserS)
            CType(bi, System.ServiceModel.IClientChannel).Close()
            If i > 0 Then
                Dim nr As DataRow = dtBranchIndex.NewRow
                nr("AccountID") = i
                nr("AccountName") = txtNewBranchName.Text
                nr("LastUpdated") = Now()
                ' Appended at the end of both the table and the combo, so the index pairing holds.
                ' The selection does not change, so no reload happens.
                dtBranchIndex.Rows.Add(nr)
                dtBranchIndex.AcceptChanges()
                cmbMainFilter.Items.Add(txtNewBranchName.Text)
                txtCaptionText.Text = Strings1.RecordSaved(txtNewBranchName.Text)
                txtNewBranchName.Text = ""
            Else
                txtCaptionText.Text = StringsE.TrnFailedAtServer()
            End If
            Me.Cursor = Cursors.Arrow
        Catch ex As Exception
            Dim errorN As String = Me.Title & " , Error  - Unable to save new branch record"
            ErrorLog.WriteMsg(errorN, ex, False)
        End Try

    End Sub
    ''' <summary>
    ''' Only marks the event handled once the page is loaded; it does no other work.
    ''' </summary>
    Private Sub cmbBranchName_SelectionChanged(sender As Object, e As RoutedEventArgs)
        If lf = 0 Then Exit Sub
        e.Handled = True
    End Sub
#End Region

#Region "             ////////////////////////////// UNLOAD  //////////////////////////////////////////////////////  "
    Private Sub Page_UnLoaded(sender As Object, e As System.Windows.RoutedEventArgs)

    End Sub
#End Region


End Class
