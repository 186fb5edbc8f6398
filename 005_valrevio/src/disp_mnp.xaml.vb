' Shows the shipping activity for a chosen day or date range, fetched from an operations service,
' and offers printing, Excel and clipboard export, and per-row shipping label printing.
' Page_Loaded fills the status bar, sets the picker to today and loads once. Later, picker
' changes, the range dialog and Refresh all call loadActivitySummary, which replaces dtRecords.
' The grid, the exports and LabelPrint all read dtRecords. The lf flag keeps the picker handler
' from loading during setup. Option Compare Text makes string comparisons in this file
' case-insensitive.
Option Compare Text

Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Imports gartara
Imports gartara.serviceDataContracts
Imports gartara.ReportEnums
Imports gartara.DocumentEnums
Imports pelrirex

Public Class DispMnpPage
    ''' <summary>
    ''' Rows from the last successful load. They are bound to lv1 and read by the print, export,
    ''' clipboard and label code.
    ''' </summary>
    Private dtRecords As New DataTable
    ''' <summary>
    ''' Stays 0 while Page_Loaded sets the picker date, so DatePickerTransaction_SelectedDateChanged
    ''' does not start a load before the explicit one.
    ''' </summary>
    Private lf As Integer
    ''' <summary>
    ''' Company addresses, copied once by getCompanyAddress and reused by later label prints.
    ''' </summary>
    Dim dtCmpAdr As New DataTable
    ''' <summary>
    ''' Range ends passed to settings.DateInterval. The range dialog sets them and Refresh resets
    ''' them to the current time.
    ''' </summary>
    Dim fromDate As Date = Now
    Dim tillDate As Date = Now
    Dim dpFlag As Boolean = False
    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        Try
            ' KeepAlive is set before navigating to a shipment record. When the page comes back,
            ' Loaded fires again and this exit keeps the existing list and dates instead of
            ' reloading.
            If KeepAlive = True Then Exit Sub
            ' lf is set to 0 before SelectedDate is set and back to 1 afterwards, so the page
            ' loads only once, through the explicit call below.
            lf = 0
            statBarSettings()
            DatePickerTransaction.SelectedDate = Now
            txtActivitySummary.Text = "Shipments "
            lf = 1
            loadActivitySummary()
            DatePickerTransaction.Focus()

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try
    End Sub
    Private Sub statBarSettings()
        lblStatusUser.Text =
           "User: " + My.Settings.UserName + " - " + UserRolesCache.Name(My.Settings.RoleID)
        lblStatusUser.ToolTip = "Current User"
        txtHostName.Text = My.Settings.ipAddress.ToString + " " + My.Settings.hostName.ToString
        imgStatusBarAppType.Stretch = Stretch.None
        imgStatusBarAppType.Source = ImageCache.ServerImage18
        imgStatusBarAppType.ToolTip = StringsSrv.AppType
    End Sub
    Private Sub mnuClose_Click(sender As Object, e As RoutedEventArgs)
        ' Returns through the navigation journal when possible; otherwise opens the dashboard.
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            NavigationService.GetNavigationService(Me).Navigate(New DashboardPage)
        End If
    End Sub
    Private Sub mnuExit_Click(sender As Object, e As RoutedEventArgs)
        Application.Current.Shutdown()
    End Sub
    Private Sub mnuAdminHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub mnuAdminAbout_Click(sender As Object, e As RoutedEventArgs)
        Dim frm As New frmAbout
        frm.Show()
    End Sub
    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub getHelpFile()
        Dim frm As New ManualWindow(UserManual.SalesIndex, Me.WindowTitle)
        frm.WindowStartupLocation = WindowStartupLocation.CenterScreen
        frm.Show()
    End Sub
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            NavigationService.GetNavigationService(Me).Navigate(New DashboardPage)
        End If
    End Sub
    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        stdprint()
    End Sub

    Private Sub stdprint()
        Dim m_dataprint As New PrintGrids
        ' Works on a copy, so hiding Lines and Packs for the printout leaves the mappings of the
        ' bound table unchanged.
        m_dataprint.SourceTable = dtRecords.Copy
        m_dataprint.SourceTable.Columns("Lines").ColumnMapping = MappingType.Hidden
        m_dataprint.SourceTable.Columns("Packs").ColumnMapping = MappingType.Hidden

        m_dataprint.PrintDatatable(Title, txtActivitySummary.Text +
                                   " " + DatePickerTransaction.SelectedDate.Value.ToLongDateString,
                                   Strings1.RecordsFound(dtRecords.Rows.Count),
                                   "", False, False, 1, 4)
    End Sub
    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        stdexcel()
    End Sub
    Private Sub stdexcel()
        Dim m_data As New ExcelPrintData
        m_data.CopyToExcel(dtRecords, "")
    End Sub
    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        Clipboard.SetDataObject(Strings2.TableToString(dtRecords, True), True)
    End Sub
    Private Sub lv1_Selection_changed(sender As Object, e As Controls.SelectionChangedEventArgs)
        ' Marking the event handled stops the selection change from bubbling to enclosing
        ' selectors.
        e.Handled = True
    End Sub
    Private Sub btnSelectNewDate_Click(sender As Object, e As RoutedEventArgs)
        Dim frm As New CmpFromToDialog
        ' Centres the dialog on the primary screen from its own size.
        frm.Top = (SystemParameters.PrimaryScreenHeight - frm.Height) / 2
        frm.Left = (SystemParameters.PrimaryScreenWidth - frm.Width) / 2
        frm.DateFrom.SelectedDate = fromDate
        frm.DateTo.SelectedDate = tillDate
        frm.ShowDialog()
        ' Dates are taken only when the dialog ends with OK. The picker is dimmed and the chosen
        ' range is loaded.
        If frm.DialogResult = True Then
            DatePickerTransaction.Opacity = 0.1 : fromDate = frm.DateFrom.SelectedDate : tillDate = frm.DateTo.SelectedDate
            loadActivitySummary()
        End If
    End Sub
    Private Sub loadActivitySummary()
        Try
            Dim data As glData = Nothing
            ' DateInterval builds the query data from the picker and the range. When it returns
            ' False the method exits and the previous list stays.
            If Not settings.DateInterval(DatePickerTransaction, data, , fromDate, tillDate) Then Exit Sub
            Dim m_EmpAccess As IOperations = ChannelFactoryOp.CreateChannel
            Try
                dtRecords = _
                 m_EmpAccess.activitySummaryShipping( _
                 My.Settings.AccountID, data, My.Settings.UserID, m_UserS).Tables(0)
                ' On success the channel is closed. On failure it is aborted and the error
                ' rethrown, so the faulted channel is not closed and the outer Catch logs the
                ' error. dtRecords is replaced only when the call returns.
                CType(m_EmpAccess, ICommunicationObject).Close()
            Catch
                CType(m_EmpAccess, ICommunicationObject).Abort()
                Throw
            End Try

            Me.Cursor = Input.Cursors.Arrow
            ' These columns are only marked hidden; their values stay in the rows, and LabelPrint
            ' reads AddressID and AccountNo.
            dtRecords.Columns("AddressID").ColumnMapping = MappingType.Hidden
            dtRecords.Columns("AccountNo").ColumnMapping = MappingType.Hidden
            dtRecords.Columns("RecordID").ColumnMapping = MappingType.Hidden
            lv1.ItemsSource = dtRecords.DefaultView
            txtCaptionText.Text = Strings1.RecordsFound(dtRecords.Rows.Count)
            lf = 1
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try
    End Sub

    Private Sub DatePickerTransaction_SelectedDateChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        ' Ignored while lf is 0, during Page_Loaded setup.
        If lf = 0 Then Exit Sub
        loadActivitySummary()
        e.Handled = True
    End Sub
    Private Sub LabelPrint(Rowindex As Integer)
        getCompanyAddress()
        Dim I As Integer
        For I = 0 To dtCmpAdr.Rows.Count - 1
            If dtCmpAdr.Rows(I)("TypeID") = 3 Then Exit For
        Next
        If I = dtCmpAdr.Rows.Count Then
            MessageBox.Show("Company sales address not found.", Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
            Exit Sub

        End If
        Dim frm As New frmShippingPrintDLG
        With frm
            .dtBadr = dtCmpAdr ' bill to address
            ' getAddress yields an empty table if the lookup fails, so the dialog still opens with
            ' no ship-to rows.
            .dtCadr = getAddress(dtRecords.Rows(Rowindex)("AddressID"))  'ship to address
            .shipMethod = dtRecords.Rows(Rowindex)("ShipMethod")
            .ShippingRefNo = dtRecords.Rows(Rowindex)("ShipNo")
            .AccountID = dtRecords.Rows(Rowindex)("AccountNo")
            .Customer = dtRecords.Rows(Rowindex)("Customer")
            .TrackingNo = dtRecords.Rows(Rowindex)("TrackingNo")
            .deliverToIndex = 0
            ' Index of the matched company address row in dtBadr.
            .fromIndex = I
            .PrintCopies = 1
            .ShowDialog()
            If .DialogResult = Forms.DialogResult.OK Then
            End If
        End With
    End Sub
    Private Sub getCompanyAddress()
        Try
            ' Copies only while the table is empty. After a failed copy the table stays empty, and
            ' LabelPrint then reports that no address was found.
            If dtCmpAdr.Rows.Count = 0 Then dtCmpAdr = AttributeCache.CompanyAddresses.Copy
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Company Address"), ex, False)
        End Try
    End Sub
    Private Function getAddress(addressID As Integer) As DataTable
        Try
            ' On an exception the error is logged and an empty table is returned instead of
            ' Nothing.
            Return Addresses.loadAddressNoCacheDB(addressID)
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Shipping Address"), ex, False)
        End Try
        Return (New DataTable)
    End Function
    Private Sub MouseUp_HyperLinkShipMethod(sender As Object, e As Input.MouseButtonEventArgs)
        Dim txt_m As TextBlock = e.Source
        ' Selects the list item holding the clicked text, so lv1.SelectedIndex names that row
        ' before LabelPrint reads dtRecords at the same index. If no container is found, the
        ' earlier selection is used.
        Dim lvRecd_m = TryCast(ItemsControl.ContainerFromElement(lv1, txt_m), ListViewItem)
        If lvRecd_m IsNot Nothing Then lvRecd_m.IsSelected = True
        LabelPrint(lv1.SelectedIndex)
        ' Colours the link to show it was used.
        txt_m.Foreground = Brushes.DarkRed
    End Sub
    Private Sub hyDocumentsRptShipments_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.GetNavigationService(Me).Navigate(New SalesReportPage(ReportType2.ShippingDocs))
    End Sub
    Private Sub hyDocumentsRpt_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.GetNavigationService(Me).Navigate(New ReportPage(ReportKind.Shipments, DocumentSource.Shipping, ""))
    End Sub
    Private Sub hySalesOrders_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.GetNavigationService(Me).Navigate(New SalesOrdersPage(0))
    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(ByVal sender As Object, ByVal e As Input.MouseEventArgs)
        Dim txt_m As TextBlock = e.Source
        txt_m.TextDecorations = Nothing
    End Sub
    Private Sub MouseEnter_HyperLinkUnderline(ByVal sender As Object, ByVal e As Input.MouseEventArgs)
        Dim txt_m As TextBlock = e.Source
        txt_m.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub MouseUp_HyperLinkShippingRefNoD(ByVal sender As Object, ByVal e As Input.MouseButtonEventArgs)
        Dim intC As String
        Dim txt_m As TextBlock = e.Source
        ' The text block's Tag holds the shipping reference handed to ShipmentRecordPage.
        intC = txt_m.Tag
        ' Keeps this page instance alive so that going back returns to the current list without a
        ' reload.
        KeepAlive = True
        NavigationService.GetNavigationService(Me).Navigate(New ShipmentRecordPage(intC))
        txt_m.Foreground = Brushes.DarkRed
    End Sub
    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs)
        ' Clears any chosen range back to the current time before reloading.
        fromDate = Now : tillDate = Now
        loadActivitySummary()
        DatePickerTransaction.Focus()
    End Sub
    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
    End Sub
End Class
