' Shows a two-year comparison of general-ledger accounts for one account type, for the current
' period and the same period a year earlier, in a hosted WinForms grid. The account-type combo and
' either the month picker or a From - To dialog each call loadPage. loadPage asks the accounts
' service for the report and binds the first returned table to the grid. readDataset then formats
' the columns that binding generated and sets the period caption. Rows lead on to account and
' journal pages, and the bound table can be sent to Excel or printed.
Option Compare Text
Option Explicit On
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Navigation
Imports System.Drawing
Imports additional_functions_contr.EmailSysODBC
Imports System.Data.SqlClient
Imports additional_functions_contr

Partial Public Class AccountComparisonPage

    Dim lp As Integer
    Dim pc As Integer
    ''' <summary>
    ''' Kept at 0 while the page is being set up so that combo and picker change events don't start
    ''' service calls; Page_Loaded sets it to 1 once the controls are ready.
    ''' </summary>
    Dim lf As Integer
    Dim currSymbol As String = My.Settings.CurrencySymbol ' currency symbol

    ''' <summary>
    ''' The report range, shared by the date dialog, settings.DateInterval, the service request and
    ''' the caption text.
    ''' </summary>
    Dim fromDate As DateTime = Now
    Dim tillDate As DateTime = Now
    ''' <summary>
    ''' Row order matches the combo item order, so cmbFilter.SelectedIndex picks the matching row
    ''' and its TypeID in loadPage.
    ''' </summary>
    Dim dtAccountType As New DataTable

    ''' <summary>
    ''' The order matters: the combo is filled while lf is 0, so setting SelectedIndex there does
    ''' not trigger a load. gridStyle runs before the first bind, and loadPage runs only once.
    ''' </summary>
    Private Sub Page_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        lf = 0
        statBarSettings()
        loadTypeandCurrency()
        gridStyle()
        lf = 1
        loadPage()
    End Sub
    Private Sub statBarSettings()
        Try
        Catch ex As Exception
            ErrorLog.WriteMsg(Me.Title & "  Error - unable to apply settngs  ", ex, False)

        End Try
    End Sub
    ''' <summary>
    ''' Returns to the previous page in the journal, or opens the dashboard when there is no back
    ''' entry. Any navigation exception is ignored here.
    ''' </summary>
    Private Sub mnuClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            If Me.NavigationService.CanGoBack Then
                Me.NavigationService.GoBack()
            Else
                Dim nav As NavigationService = NavigationService.GetNavigationService(Me)
                nav.Navigate(New DashboardPage)
            End If
        Catch
        End Try
    End Sub
    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Application.Current.Shutdown()
    End Sub
    Private Sub mnuAdminHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub mnuAdminAbout_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim sp As New frmAbout
        sp.Show()
    End Sub
    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub getHelpFile()
        Dim sp As New ManualWindow(UserManual.AccountsIndex, WindowTitle)
        sp.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
        sp.Show()
    End Sub
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        If Me.NavigationService.CanGoBack Then
            Me.NavigationService.GoBack()
        Else
            Dim nav As NavigationService = NavigationService.GetNavigationService(Me)
            nav.Navigate(New DashboardPage)
        End If
    End Sub
    ''' <summary>
    ''' Exports whatever table is bound to the grid at the moment, so the output follows the last
    ''' loaded account type and period.
    ''' </summary>
    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        Dim prnObj As New ExcelPrintData()
        prnObj.CopyToExcel(dgv1.DataSource, "")
    End Sub
    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        Dim pObj As New PrintGrids
        pObj.SourceTable = dgv1.DataSource
        ' Prints the bound table, using the page title, the selected account type and the current
        ' period caption as headings.
        pObj.PrintDatatable(Title, cmbFilter.Text, txtCaptionText.Text, "", False, False)
    End Sub
    Private Sub loadTypeandCurrency()
        Try
            ' get categories to be used in the combo box
            dtAccountType = AttributeCache.GLAccountTypes

            ' load the combo box with the category names
            cmbFilter.Items.Clear()
            ' Each TypeDesc is added in row order, which keeps the index link with dtAccountType.
            For i = 0 To dtAccountType.Rows.Count - 1
                cmbFilter.Items.Add(dtAccountType.Rows(i).Item("TypeDesc"))
            Next
            If cmbFilter.Items.Count > 0 Then
                cmbFilter.SelectedIndex = 0
            End If

        Catch ex As Exception
            ErrorLog.WriteMsg(Me.Title & ",  Error - unable to read GL attributes", ex, False)
        End Try
    End Sub
    Private Sub gridStyle()
        ' Full-row selection lets the click handlers read SelectedRows(0) as the clicked row.
        ' AutoGenerateColumns means the columns only exist after binding, which is why readDataset
        ' formats them after each load.
        With dgv1

            .EditMode = Forms.DataGridViewEditMode.EditOnEnter
            .SelectionMode = Forms.DataGridViewSelectionMode.FullRowSelect
            .AllowUserToAddRows = False
            .ScrollBars = Forms.ScrollBars.Both
            .AllowUserToDeleteRows = False
            .RowsDefaultCellStyle.BackColor = Color.White
            .AlternatingRowsDefaultCellStyle.BackColor = Color.AliceBlue
            .AlternatingRowsDefaultCellStyle.ForeColor = Color.Black
            .BackgroundColor = System.Drawing.SystemColors.Window
            .BorderStyle = Forms.BorderStyle.None
            .ForeColor = Color.Black
            .DefaultCellStyle.SelectionForeColor = Color.Black
            .DefaultCellStyle.SelectionBackColor = Color.LightBlue
            .AutoGenerateColumns = True
            .AutoSizeColumnsMode = Forms.DataGridViewAutoSizeColumnsMode.Fill
            .ReadOnly = True

            .RowHeadersDefaultCellStyle.ForeColor = Color.Black
            .RowHeadersDefaultCellStyle.BackColor = Color.Silver
            .RowHeadersDefaultCellStyle.SelectionBackColor = Color.LightBlue

            .ColumnHeadersDefaultCellStyle.ForeColor = Color.Black
            .ColumnHeadersDefaultCellStyle.BackColor = Color.Silver
        End With
    End Sub
    ''' <summary>
    ''' Ignored during setup. Afterwards each new account type reloads the grid for the current
    ''' period.
    ''' </summary>
    Private Sub cmbFilter_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then
            Exit Sub
        End If
        loadPage()
        e.Handled = True
    End Sub
    Private Sub btnSelectNewDate_Click(sender As Object, e As RoutedEventArgs)
        Dim fd As New CmpFromToDialog ' form to select dates 
        ' Centres the dialog on the primary screen and starts it with the current range.
        fd.Top = (SystemParameters.PrimaryScreenHeight - fd.Height) / 2
        fd.Left = (SystemParameters.PrimaryScreenWidth - fd.Width) / 2
        fd.DateFrom.SelectedDate = fromDate
        fd.DateTo.SelectedDate = tillDate

        fd.ShowDialog()
        If fd.DialogResult = True Then
            ' Both dates must share a year. A range such as 15 Nov 2023 to 10 Jan 2024 is rejected
            ' and the old range is kept.
            If fd.DateFrom.SelectedDate.Value.Year <> fd.DateTo.SelectedDate.Value.Year Then
                MessageBox.Show("from to dates must be in the same year.", Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If
            ' Disabling the picker marks the custom range as active, so loadPage uses fromDate and
            ' tillDate instead of the picker's month.
            wfdateTimePicker.Enabled = False
            fromDate = fd.DateFrom.SelectedDate
            tillDate = fd.DateTo.SelectedDate

            loadPage()
        End If
    End Sub
    Private Sub wfdateTimePicker_ValueChanged(sender As Object, e As EventArgs) Handles wfdateTimePicker.ValueChanged
        If lf = 0 Then
            Exit Sub
        End If
        ' Any change of picker value switches back to month mode, even after a custom range was
        ' chosen.
        wfdateTimePicker.Enabled = True
        loadPage()
    End Sub
    Private Sub btnPrevious_Click(sender As Object, e As RoutedEventArgs)
        ' Setting Value raises ValueChanged, which reloads the grid. AddMonths clamps the day, so
        ' 31 Mar becomes 28 or 29 Feb.
        wfdateTimePicker.Value = wfdateTimePicker.Value.AddMonths(-1)
    End Sub
    Private Sub btnNext_Click(sender As Object, e As RoutedEventArgs)
        wfdateTimePicker.Value = wfdateTimePicker.Value.AddMonths(1)
    End Sub
    Private Sub readDataset()
        Try
            ' Columns with no ValueType keep their default header and format.
            For i = 0 To dgv1.Columns.Count - 1
                If Not dgv1.Columns(i).ValueType Is Nothing Then
                    dgv1.Columns(i).HeaderText = setMiddleSpace(dgv1.Columns(i).Name)


                    ' Integer columns show thousands grouping with no decimals, so 1234 appears as
                    ' 1,234 under an en-US culture. Decimal amounts show two places, so 1234.5
                    ' appears as 1,234.50.
                    If dgv1.Columns(i).ValueType.ToString = "System.Int32" Then
                        dgv1.Columns(i).DefaultCellStyle.Alignment = Forms.DataGridViewContentAlignment.MiddleCenter
                        dgv1.Columns(i).DefaultCellStyle.Format = "N0"
                    ElseIf dgv1.Columns(i).ValueType.ToString = "System.Decimal" Then
                        dgv1.Columns(i).DefaultCellStyle.Alignment = Forms.DataGridViewContentAlignment.MiddleRight
                        dgv1.Columns(i).DefaultCellStyle.Format = "N2"
                    ElseIf dgv1.Columns(i).ValueType.ToString = "System.DateTime" Then
                        dgv1.Columns(i).DefaultCellStyle.Format = "d"
                    End If
                End If
            Next

            ' set headings, etc
            txtCaptionText.Text = "Comparison Period: " & DateCaption(fromDate, tillDate) & "  Previous Year: " & DateCaption(fromDate.AddYears(-1), tillDate.AddYears(-1))

        Catch ex As Exception
            ErrorLog.WriteMsg(Me.Title & " , Error - Unable to read transactions", ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Loads the chosen account type's accounts for the picker's month, or for the From - To range
    ''' while the picker is disabled, beside the same period a year earlier.
    ''' </summary>
    Private Sub loadPage()
        ' Skips loads during setup or when no account type is selected, since the TypeID lookup
        ' below needs a valid index.
        If lf = 0 OrElse cmbFilter.SelectedIndex < 0 Then Exit Sub
        ' Fills fromDate and tillDate from the picker's state before the request is built.
        settings.DateInterval(wfdateTimePicker, True, fromDate, tillDate)
        Dim gl As New gartara.serviceDataContracts.glData With {.fromDate = fromDate, .tillDate = tillDate}
        Dim ws As gartara.IAccounts = Nothing
        Try
            ws = ChannelFactoryA.CreateChannel
            ' The account type sent to the service is the TypeID from the dtAccountType row at the
            ' combo's index.
            dgv1.DataSource = ws.loadglRpt2Yr(gl, dtAccountType.Rows(cmbFilter.SelectedIndex)("TypeID"), My.Settings.UserID, m_UserS).Tables(0)
            ' Closes the channel only after a successful call. On failure the Catch aborts it
            ' instead, because closing a faulted WCF channel throws.
            CType(ws, System.ServiceModel.Channels.IChannel).Close()
            ' Runs after binding because the grid's columns are generated when DataSource is set.
            readDataset()
        Catch ex As Exception
            If ws IsNot Nothing Then CType(ws, System.ServiceModel.Channels.IChannel).Abort()
            ErrorLog.WriteMsg(Me.Title & " , Error - Unable to read transactions", ex, False)
        End Try
    End Sub
    Private Sub dgv1_DoubleClick(sender As Object, e As EventArgs) Handles dgv1.DoubleClick
        viewAccountTrans()
    End Sub
    Private Sub viewAccountTrans()
        ' Does nothing when the grid is empty or no row is selected.
        If dgv1.SelectedRows.Count = 0 Then Exit Sub
        Cursor = Cursors.Wait
        Try
            Dim sp As New AccountGlJournalPage(dgv1.SelectedRows(0).Cells("AccountID").Value)
            Dim nav As NavigationService = NavigationService.GetNavigationService(Me)
            nav.Navigate(sp)
        Catch ex As Exception
            ErrorLog.WriteMsg(Me.Title & " , Error - Unable to open account transactions", ex, False)
        Finally
            ' Resets the cursor whether or not navigation succeeds.
            Cursor = Nothing
        End Try
    End Sub
    Private Sub Page_UnLoaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    End Sub
    Private Sub dgv_CellContentClick(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgv1.CellContentClick
        ' A negative row index means the header row was clicked, which is ignored.
        If e.RowIndex < 0 Then Exit Sub
        If dgv1.Columns(e.ColumnIndex).Name = "AccountNo" Then
            KeepAlive = True ' otherwise gl object is unloaded

            Dim nav As NavigationService = NavigationService.GetNavigationService(Me)
            ' The account number is read from the selected row, which full-row selection makes the
            ' row just clicked.
            Dim sp As New AccountGlPage(dgv1.SelectedRows(0).Cells("AccountNo").Value, 9, False)
            nav.Navigate(sp)
        End If
    End Sub


End Class
