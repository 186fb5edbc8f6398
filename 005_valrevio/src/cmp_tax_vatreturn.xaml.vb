' Shows a VAT return for an accounting period chosen from a combo box. The periods load once, when
' the page loads. Each later selection fetches sales and purchase tax summaries for that period
' from the accounts service. VatReturnBoxes turns those summaries into nine box amounts, and the
' page shows them in text boxes. The resulting table and the period caption are kept in fields so
' the print and Excel buttons can reuse them.
Imports System.Windows
Imports System.Windows.Navigation
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports gartara.serviceDataContracts
Imports pelrirex
Imports pelrirex.SharedFunctions
Imports pelrirex.StringsE
Imports gartara.paramobkConfigManager
Imports System.Printing
Imports System.Windows.Xps
Imports cs_functions.cs_functions
Imports dl_sp1.paramobkDLProxy
Imports mireto
Imports mireto.general_functions
Imports additional_functions_contr.additional_functions
Imports valrevio.paramo_proConfigManager
Imports gartara
Imports cs_functions
Imports System.Drawing.Printing
Public Class VatReturnPage
    ''' <summary>
    ''' Load gate: 0 while the period list is being filled, so the SelectionChanged event raised by
    ''' setting SelectedIndex does not fetch data early, and 1 afterwards.
    ''' </summary>
    Private lf As Integer = 0
    Private fromDate As Date = Now()
    Private tillDate As Date = Now()
    Private dtAccountPeriods As New DataTable()
    ''' <summary>
    ''' Holds the last loaded box rows, one per return box, and is shared by the display, print and
    ''' Excel handlers.
    ''' </summary>
    Private dtRecords As New DataTable()
    Private caption2Print As String = ""
    Public Sub New()
        InitializeComponent()
    End Sub
    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            ' A kept-alive page that is navigated back to already has its periods bound, so it
            ' keeps the values it showed instead of reloading.
            If KeepAlive = True AndAlso cmbSelectedPeriod.ItemsSource IsNot Nothing Then
                Exit Sub
            End If
            lf = 0
            statBarSettings()
            Call loadLedgerPeriods()
            lf = 1
            ' Called explicitly because the SelectionChanged event raised during loadLedgerPeriods
            ' was ignored while lf was 0.
            loadPage()

        Catch Ex As Exception
            ErrorLog.WriteMsg(UnableToLoad(Me.Title), Ex, False)
        End Try
    End Sub
    Private Sub statBarSettings()

    End Sub
    Private Sub mnuClose_Click(sender As Object, e As RoutedEventArgs)
        If NavigationService.CanGoBack = True Then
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
        Dim fa As New frmAbout
        fa.Show()
    End Sub
    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub getHelpFile()
        Dim h As New ManualWindow(UserManual.TaxAdministrationIndex, Me.WindowTitle)
        h.WindowStartupLocation = WindowStartupLocation.CenterScreen
        h.Show()
    End Sub
    Private Sub btnOK_Click(sender As System.Object, e As RoutedEventArgs)
        NavigationService.GetNavigationService(Me).Navigate(New GlAccountActivityPage)
    End Sub
    Private Sub cmbSelectedPeriod_SelectionChanged(sender As Object, e As RoutedEventArgs)
        If lf = 0 Then : Exit Sub : End If
        cmbSelectedPeriod.Opacity = 1
        loadPage()
        e.Handled = True
    End Sub
    Private Sub loadLedgerPeriods()
        ' The combo binds to this table's DefaultView, so a combo index is used directly as a row
        ' index into dtAccountPeriods in loadPage.
        dtAccountPeriods = mireto.glPeriods.getGLMonths()
        cmbSelectedPeriod.ItemsSource = dtAccountPeriods.DefaultView
        If cmbSelectedPeriod.Items.Count > 0 Then
            cmbSelectedPeriod.SelectedIndex = 0
        End If
    End Sub
    Private Sub btnSelectNewDate_Click(sender As System.Object, e As RoutedEventArgs)

    End Sub

    Private Sub btnPrintDatatable_Click(sender As System.Object, e As RoutedEventArgs)
        If PrinterSettings.InstalledPrinters.Count <= 0 Then MsgBox("No installed printers found", vbOKOnly, Title) : Exit Sub
        Dim rpt As New PrintGrids
        ' Prints from a copy of dtRecords, so a later reload does not alter the table handed to
        ' the printer.
        rpt.SourceTable = dtRecords.Copy
        rpt.PrintDatatable(Title, caption2Print, "", "", False, True, True)
    End Sub

    Private Sub btnExcelDatatable_Click(sender As System.Object, e As RoutedEventArgs)
        ' Before the first successful load, caption2Print is empty and the title stands alone.
        Call New ExcelPrintData().CopyToExcel(dtRecords, Title & " " & caption2Print)
    End Sub
    Private Sub loadPage()
        If lf = 0 Then : Exit Sub : End If
        Dim glLedgerHeader As gartara.serviceDataContracts.glData
        If cmbSelectedPeriod.SelectedIndex < 0 Then : Exit Sub : End If
        Dim SelectedIndex As Integer = cmbSelectedPeriod.SelectedIndex
        ' The period dates are read from the selected row only when the combo's Opacity is 1.
        ' Otherwise fromDate and tillDate keep their earlier values, which start out as the
        ' current time.
        If cmbSelectedPeriod.Opacity = 1 Then
            fromDate = Date.Parse(CStr(dtAccountPeriods.Rows(cmbSelectedPeriod.SelectedIndex).Item("PeriodStart")))
            tillDate = Date.Parse(CStr(dtAccountPeriods.Rows(cmbSelectedPeriod.SelectedIndex).Item("PeriodEnd")))
        End If
        ' The boxes from the period's sales and purchase tax totals; the interval runs to the end
        ' of the period's last day.
        glLedgerHeader = New gartara.serviceDataContracts.glData With {.fromDate = fromDate.Date, .tillDate = tillDate.Date.AddDays(1).AddMilliseconds(-1)}
        Try
            ' One channel serves both summary calls and is closed once both have returned.
            Dim ws As IAccounts = ChannelFactoryA.CreateChannel
            dtRecords = VatReturnBoxes.Boxes(ws.rpTaxLocationsSummary(glLedgerHeader, 999, ReportEnums.Source.Sales, My.Settings.UserID, m_UserS),
                                             ws.rpTaxLocationsSummary(glLedgerHeader, 999, ReportEnums.Source.Purchases, My.Settings.UserID, m_UserS))
            CType(ws, IChannel).Close()
        Catch ex As Exception
            ErrorLog.WriteMsg(UnableToLoad(Me.Title), ex, False)
            Exit Sub
        End Try
        ' The order of these controls must match the row order that VatReturnBoxes.Boxes produces.
        ' Row i fills box i, so dtRecords needs at least nine rows.
        Dim boxes() As TextBox = {txtVatOnSales, txtVatDueOnECAcquisitions, txtTotalVATdue, txtVATReclaimedonPurchases, txtNetVATPayCustoms,
                                  txtTotalSalesExcludingVAT, txtTotalPurchasesExcludingVAT, txtTotalECSuppliesExcludingVAT, txtTotalECAcquisitionsExcludingVAT}
        For i As Integer = 0 To boxes.Length - 1
            boxes(i).Text = CDec(dtRecords.Rows(i)("Amount")).ToString("N2")
        Next
        ' The caption is built from the widened interval that was sent to the service, and it is
        ' also reused as the print and Excel caption.
        caption2Print = Strings1.DateInterval(Strings2.DateCaption(glLedgerHeader.fromDate, glLedgerHeader.tillDate))
        txtTaxReturnPeriod.Text = caption2Print
    End Sub


    Private Sub btnSaveNew_Click(sender As Object, e As RoutedEventArgs)
    End Sub

    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
    End Sub

End Class
