' Shows one sales order line and lets the user edit it, ship it from stock, delete it and print
' it. getHeaderDB loads the record through the sales service into ds: table 0 holds the line
' header, table 1 the shipped records and table 2 the IsCurrent flag. getHeader then fills the
' form, calling setMode, readSubheader and loadAddress1 in that order. Edits go back through
' service calls that return 99 on success, and each success is followed by AcceptChanges so the
' leave-page prompt stays quiet. The lf flag is 0 while code fills selectors, which makes their
' handlers ignore those changes. Recent lookups live in dtSearchHistory, which is read from an XML
' file on load and written back on unload.
Option Compare Text

Imports System.ComponentModel
Imports System.IO
Imports System.Printing
Imports System.ServiceModel.Channels
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports gartara
Imports gartara.serviceDataContracts
Imports pelrirex
Imports mireto
Imports System.Windows.Markup



Partial Public Class SalesOrderLinePage
    ''' <summary>
    ''' Guard flag for selection and key handlers: code sets it to 0 while it fills combos and text,
    ''' and the handlers exit at once while it is 0, so only changes made by the user reload or
    ''' redraw anything.
    ''' </summary>
    Private lf As Integer
    ''' <summary>
    ''' Index of the next shipped row to print; it carries over between PrintPage calls, so each
    ''' page continues where the last one stopped, and it is reset to 0 before every print run.
    ''' </summary>
    Private lp As Integer
    ''' <summary>
    ''' pc counts pages printed in the current run, and pt holds the total page estimate; both are
    ''' passed to printStandardFooter.
    ''' </summary>
    Private pc As Integer
    Private pt As Integer
    ''' <summary>
    ''' Row index into dtToAdr of the chosen ship-to address; -1 means no row matched, and
    ''' btnModifyShipTo then falls back to the first shipping-type row.
    ''' </summary>
    Private adrShipTo As Integer = -1
    Private adrPur As Integer = -1

    ''' <summary>
    ''' The pair selects the record in getHeaderDB: a positive ID clears the number, so lookup is by
    ''' ID, while ID 0 with typed text searches by number.
    ''' </summary>
    Private m_RecordID As Integer
    Private m_RecordNo As String = String.Empty
    Private m_JobNoID As Integer
    Private m_AccountID As Integer
    Private m_AccountName As String
    ''' <summary>
    ''' Starts from the setting; getHeader replaces it with the record's currency and restores the
    ''' setting when no record is found.
    ''' </summary>
    Private m_CurrencySybol As String = My.Settings.CurrencySymbol
    ''' <summary>
    ''' When False, the price and discount controls are collapsed, the catalog link sends no price,
    ''' and the printout leaves out the unit price row.
    ''' </summary>
    Private m_DisplayPrices As Boolean = True

    ''' <summary>
    ''' Address rows behind the ship-to combo; loadAddress1 rebuilds it, and the address edit window
    ''' only ever gets a copy.
    ''' </summary>
    Private dtToAdr As DataTable
    ''' <summary>
    ''' Recent lookups, newest first, with at most one row per KeyID; it is kept in an XML file
    ''' named after the page.
    ''' </summary>
    Private dtSearchHistory As New DataTable("search")
    ''' <summary>
    ''' Replaced wholesale by each service load; every reader expects tables 0 to 2 to exist, and
    ''' most also expect a row in table 0.
    ''' </summary>
    Private ds As New DataSet
    Private m_navigationService As NavigationService
    ''' <summary>
    ''' True for an open line and False for a completed one; it drives setMode, readSubheader,
    ''' address loading and whether the status is printed.
    ''' </summary>
    Private m_isCurrent As Boolean
    ''' <summary>
    ''' Status as loaded or as last saved; validateStatusUpdate lets this value through without
    ''' checking the UserUpdate flag.
    ''' </summary>
    Private m_initialStatusID As Integer

    ''' <summary>
    ''' Both values are stored before InitializeComponent, because Page_Loaded reads them to set
    ''' visibility and pick the record.
    ''' </summary>
    Public Sub New(RecordID As Integer, DisplayPrices As Boolean)
        m_RecordID = RecordID
        m_DisplayPrices = DisplayPrices
        InitializeComponent()

    End Sub
    ''' <summary>
    ''' Startup order matters: the combo sources must be bound before getHeader sets selected values
    ''' through grid1's data context.
    ''' </summary>
    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        ' Runs first so the price fields are already hidden when data arrives.
        statBarSettings()

        ' Keeps the search and address handlers inert while the first load sets their selections.
        lf = 0
        Try
            loadStatus()
            lblShipMethod.Text = CLabels.ShipMethod()
            loadOEStat99()
            loadShipMethods()
            getHeader()

            ' Set inside the Try as well as after the Catch, so the handlers become live whether
            ' or not loading fails.
            lf = 1
            btnUpdate.Focus()
        Catch ex As Exception

            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
        End Try
        lf = 1


        ' Keeps the service instance so Page_UnLoaded can detach the handler from the same object
        ' it was attached to.
        m_navigationService = Me.NavigationService

        AddHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating


    End Sub
    ''' <summary>
    ''' Cancelling the unsaved-changes prompt keeps the user on this page; any other answer lets
    ''' navigation go ahead.
    ''' </summary>
    Private Sub NavigationService_Navigating(sender As Object, e As NavigatingCancelEventArgs)
        If HasUpdatedRow() = MessageBoxResult.Cancel Then e.Cancel = True

    End Sub
    ''' <summary>
    ''' Price and discount controls are collapsed rather than hidden, so the layout closes up when
    ''' prices are not shown.
    ''' </summary>
    Private Sub statBarSettings()
        If m_DisplayPrices = True Then
            lblUnitPrice.Visibility = Visibility.Visible
            txtUnitPrice.Visibility = Visibility.Visible

            lblLineDiscount.Visibility = Visibility.Visible
            txtDiscountPercentage.Visibility = Visibility.Visible

        Else
            lblUnitPrice.Visibility = Visibility.Collapsed
            txtUnitPrice.Visibility = Visibility.Collapsed

            lblLineDiscount.Visibility = Visibility.Collapsed
            txtDiscountPercentage.Visibility = Visibility.Collapsed
        End If


    End Sub

    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub
    ''' <summary>
    ''' The manual opens non-modal, so the user can keep working on the line while it is open.
    ''' </summary>
    Private Sub getHelpFile()
        Dim window As New ManualWindow(UserManual.SalesIndex, WindowTitle) With {.WindowStartupLocation = WindowStartupLocation.CenterScreen}
        window.Show()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)

        closeEventNav()
    End Sub

    ''' <summary>
    ''' Goes back when the journal has history; otherwise, for example when the page was opened
    ''' directly, it falls back to the dashboard.
    ''' </summary>
    Private Sub closeEventNav()

        If Me.NavigationService.CanGoBack = True Then
            Me.NavigationService.GoBack()
        Else
            Dim page As New DashboardPage()
            Me.NavigationService.Navigate(page)
        End If
    End Sub
    ''' <summary>
    ''' Checks only row 0 of table 0 for the Modified state and returns OK in every other case,
    ''' including when ds has no tables. For completed lines the form is read-only, so any pending
    ''' state is accepted first and no prompt appears.
    ''' </summary>
    Private Function HasUpdatedRow() As MessageBoxResult
        If Not m_isCurrent Then
            ds.AcceptChanges()
            ds.AcceptChanges()
        End If
        If ds.Tables.Count > 0 Then
            If ds.Tables(0).Rows.Count > 0 Then
                Dim i As Integer = 0
                If ds.Tables(0).Rows(i).RowState = DataRowState.Modified Then
                    Return MessageBox.Show(Strings1.ChangesHaveNotBeenSavedl, Me.Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
                End If
            End If
        Else
            Return MessageBoxResult.OK
        End If

        Return MessageBoxResult.OK
    End Function

    ''' <summary>
    ''' Passes this line's price and unit to the catalog page only when prices are shown and a
    ''' record is loaded; the account and line number are always passed.
    ''' </summary>
    Private Sub lnkItemCatalogSpec_Click(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

        Dim thisNavigationservice As NavigationService = NavigationService.GetNavigationService(Me)
        Dim page As New ItemCatalogPage(CType(txtItemNumber.Tag, String), 0)
        page.m_displayLineNoPrice = True
        If ds.Tables.Count > 0 Then
            If ds.Tables(0).Rows.Count > 0 Then
                If m_DisplayPrices Then
                    page.m_LinePrice = ds.Tables(0).Rows(0).Item("UnitPrice")
                    page.m_LinePriceCurrencySymbol = ds.Tables(0).Rows(0).Item("CurrencySymbol")

                    Dim slUnit As String = ds.Tables(0).Rows(0).Item("UnitSKU")

                    ' For a multiple other than 1 the unit text names the sale unit and its size
                    ' in stock units; for example SaleUnit BOX, multiple 12 and UnitSKU EA give
                    ' "BOX  (12 EA)".
                    If ds.Tables(0).Rows(0).Item("uomMultiple") <> 1 Then
                        slUnit = ds.Tables(0).Rows(0).Item("SaleUnit") & "  (" & Convert.ToDecimal(ds.Tables(0).Rows(0).Item("uomMultiple")).ToString("N0") & " " & ds.Tables(0).Rows(0).Item("UnitSKU") & ")"
                    End If

                    page.m_LineNoUnit = slUnit
                End If
            End If
        End If
        page.m_LineNoAccountID = m_AccountID
        page.m_LineNoAccountName = m_AccountName
        page.m_LineNoHeader = Me.m_RecordNo
        thisNavigationservice.Navigate(page)
    End Sub

    Private Sub bnBackOrderCosts_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim thisNavigationservice As NavigationService = NavigationService.GetNavigationService(Me)
        Dim page As New BackOrderCostsPage(m_RecordID)
        thisNavigationservice.Navigate(page)
    End Sub

    ''' <summary>
    ''' Open lines get editable fields and the toolbar; completed lines become read-only, hide the
    ''' toolbar and status, grey the quantity, and change the titles shown on screen and in print.
    ''' </summary>
    Private Sub setMode(isCurrent As Boolean)

        If isCurrent Then
            Me.Title = "Sales Order Line"
            WindowTitle = "Sales Order Line"
            toolbar1.Visibility = Visibility.Visible
            cmbStatus3.IsReadOnly = False
            cmbAddressIndexShip.IsEnabled = True

            txtDiscountPercentage.IsReadOnly = False
            txtUnitPrice.IsReadOnly = False
            txtCustomerReference.IsReadOnly = False
            txtTimeRequired.IsReadOnly = False
            ' On open lines the acknowledge date is read-only text that changes through the popup
            ' opened by the underlined label.
            txtDateAck.IsReadOnly = True
            lblAcknowledged.TextDecorations = TextDecorations.Underline
            txtOrderQty.IsReadOnly = False
            txtOrderQty.Background = Brushes.Transparent
            lblStatus.Visibility = Visibility.Visible
            cmbStatus3.Visibility = Visibility.Visible
            txtContractNo.IsReadOnly = False
        Else
            Me.Title = "Sales Order Line Completed Record"
            WindowTitle = "Sales Order Completed Record"

            toolbar1.Visibility = Visibility.Collapsed
            cmbStatus3.IsReadOnly = True
            cmbAddressIndexShip.IsEnabled = False

            txtDiscountPercentage.IsReadOnly = True
            txtUnitPrice.IsReadOnly = True
            txtCustomerReference.IsReadOnly = True
            txtTimeRequired.IsReadOnly = True
            txtDateAck.IsReadOnly = False
            lblAcknowledged.TextDecorations = Nothing
            txtOrderQty.IsReadOnly = True
            txtOrderQty.Background = Brushes.LightGray
            lblStatus.Visibility = Visibility.Collapsed
            cmbStatus3.Visibility = Visibility.Collapsed

            txtContractNo.IsReadOnly = True


        End If

    End Sub

    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        PrintJobNo()
    End Sub
    'Print 
    Private Sub BeginPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs)
        ' Runs at the start of every print run, including the preview's own rendering, so each run
        ' starts again from the first shipped row and page 1.
        lp = 0
        pc = 0
        pt = 0
    End Sub
    ''' <summary>
    ''' The preview dialog renders the pages itself by raising PrintPage; only when the user
    ''' confirms with OK is the document printed again to the printer.
    ''' </summary>
    Private Sub PrintJobNo()

        Dim PD As New System.Drawing.Printing.PrintDocument()
        PD.DefaultPageSettings.Landscape = False
        PD.DocumentName = Me.Title


        AddHandler PD.PrintPage, AddressOf PrintJobNo_PrintPage
        AddHandler PD.BeginPrint, AddressOf BeginPrint

        Dim dialog As VR.PrintPreview.EnhancedPrintPreviewDialog = New VR.PrintPreview.EnhancedPrintPreviewDialog
        dialog.Document = PD
        dialog.Width = CInt(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width * 0.65)
        dialog.Height = CInt(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height * 0.65)


        dialog.PrintPreviewControl.Zoom = 1
        Dim result As System.Windows.Forms.DialogResult = dialog.ShowDialog()


        If result = System.Windows.Forms.DialogResult.OK Then
            ' Resets the counters before the real print, so it does not continue from where the
            ' preview rendering stopped.
            lp = 0
            pc = 0
            PD.Print()
        End If

    End Sub
    ''' <summary>
    ''' Called once per page. Every page repeats the title, logo and label/value fields, then prints
    ''' as many shipped rows as fit, starting at lp. It sets HasMorePages until the rows and the
    ''' closing rule are done. Any exception is logged and ends the page.
    ''' </summary>
    Private Sub PrintJobNo_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)

        Try


            Dim pTitle As New System.Drawing.Font("Arial", 12, System.Drawing.FontStyle.Bold)
            Dim pSubTitle As New System.Drawing.Font("Arial", 10, System.Drawing.FontStyle.Regular)
            Dim pheader As New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Italic)
            Dim pfont As New System.Drawing.Font("Arial", 8)
            Dim pfont1 As New System.Drawing.Font("Arial", 8)
            Dim pfontCols As New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Bold)
            Dim pfontColHeaders As New System.Drawing.Font("Arial", 7)
            Dim fLeftMargin As Single = e.MarginBounds.Left
            Dim fTopMargin As Single = e.MarginBounds.Top
            ' The table rows advance by SubTitleHite, which is the bold title height, while the
            ' field rows advance twice by TitleAndSubTitleHite, the body line height, giving
            ' double spacing.
            Dim fLineHeight As Single = pfont.GetHeight(e.Graphics)
            Dim TitleHite As Single = pTitle.GetHeight(e.Graphics)
            Dim SubTitleHite As Single = TitleHite
            Dim TitleAndSubTitleHite As Single = fLineHeight

            ' Space kept free at the bottom of the margin area for the footer, in the same units
            ' as MarginBounds.
            Dim fStandardPageBreak As Single = 35
            ' string format object for left trimmming.

            Dim fSFleft As New System.Drawing.StringFormat()
            fSFleft.Trimming = System.Drawing.StringTrimming.EllipsisCharacter

            Dim fSFRight As New System.Drawing.StringFormat()
            fSFRight.Alignment = System.Drawing.StringAlignment.Far

            Dim fSfcenter As New System.Drawing.StringFormat()
            fSfcenter.Alignment = System.Drawing.StringAlignment.Center

            ' print title 
            e.Graphics.DrawString(Me.Title, pTitle, System.Drawing.Brushes.Black, _
                                  fLeftMargin, fTopMargin)

            ' Set column offsets
            Dim fColWidth As Single = (e.MarginBounds.Right - e.MarginBounds.Left) / 6

            ' Six equal columns across the margin; for example a width of 650 gives steps of about
            ' 108.3, so values start at fColMargin1 and the ship address at fColMargin3, the
            ' midpoint.
            Dim fColMargin1 As Single = fColWidth + e.MarginBounds.Left
            Dim fColMargin2 As Single = 2 * fColWidth + e.MarginBounds.Left
            Dim fColMargin3 As Single = 3 * fColWidth + e.MarginBounds.Left
            Dim fColMargin4 As Single = 4 * fColWidth + e.MarginBounds.Left
            Dim fColMargin5 As Single = 5 * fColWidth + e.MarginBounds.Left

            ' Midpoint of the printable width; the logo is placed 125 units to its right.
            Dim fRightMargin As Single = e.MarginBounds.Left + (e.MarginBounds.Right - e.MarginBounds.Left) / 2
            Dim printLogoX As Single = fRightMargin + 125



            'print logo
            Dim data() As Byte
            ' The logo is drawn at its native pixel size, one title height above the top margin,
            ' so it sits level with the title.
            data = AttributeCache.CompanyLogo
            If IsNothing(data) = False Then
                Dim ms As New IO.MemoryStream(data)
                ms.Position = 0
                Dim newImage As System.Drawing.Image = System.Drawing.Image.FromStream(ms)
                e.Graphics.DrawImage(newImage, printLogoX, fTopMargin - TitleHite, newImage.Width, newImage.Height)

            End If

            ' Four title heights of space separate the title and logo from the first field.
            fTopMargin += TitleHite

            fTopMargin += TitleHite

            fTopMargin += TitleHite
            fTopMargin += TitleHite

            e.Graphics.DrawString("No: ", pfont, System.Drawing.Brushes.Black, fLeftMargin, fTopMargin)
            e.Graphics.DrawString(txtSelectedJobNo.Text, pfont, System.Drawing.Brushes.Black, fColMargin1, fTopMargin)

            fTopMargin += TitleAndSubTitleHite
            fTopMargin += TitleAndSubTitleHite

            e.Graphics.DrawString("ItemNo: ", pfont, System.Drawing.Brushes.Black, fLeftMargin, fTopMargin)
            ' Reads row 0 of table 0 directly, so printing needs a loaded record; otherwise the
            ' exception is logged and the page is left as drawn so far.
            e.Graphics.DrawString(CStr(ds.Tables(0).Rows(0).Item("ItemNumber")), pfont, System.Drawing.Brushes.Black, fColMargin1, fTopMargin)
            fTopMargin += TitleAndSubTitleHite
            fTopMargin += TitleAndSubTitleHite
            e.Graphics.DrawString("Description: ", pfont, System.Drawing.Brushes.Black, fLeftMargin, fTopMargin)
            e.Graphics.DrawString(CStr(ds.Tables(0).Rows(0).Item("Description")), pfont, System.Drawing.Brushes.Black, fColMargin1, fTopMargin)

            fTopMargin += TitleAndSubTitleHite
            fTopMargin += TitleAndSubTitleHite
            e.Graphics.DrawString(lblSKUQuantity.Text, pfont, System.Drawing.Brushes.Black, fLeftMargin, fTopMargin)
            e.Graphics.DrawString(txtOrderQty.Text, pfont, System.Drawing.Brushes.Black, fColMargin1, fTopMargin)

            fTopMargin += TitleAndSubTitleHite
            fTopMargin += TitleAndSubTitleHite
            e.Graphics.DrawString(lblSKUUnit.Text, pfont, System.Drawing.Brushes.Black, fLeftMargin, fTopMargin)
            e.Graphics.DrawString(txtSKUUnit.Text, pfont, System.Drawing.Brushes.Black, fColMargin1, fTopMargin)
            fTopMargin += TitleAndSubTitleHite
            fTopMargin += TitleAndSubTitleHite
            If m_DisplayPrices = True Then

                e.Graphics.DrawString(lblUnitPrice.Text, pfont, System.Drawing.Brushes.Black, fLeftMargin, fTopMargin)
                e.Graphics.DrawString(txtUnitPrice.Text, pfont, System.Drawing.Brushes.Black, fColMargin1, fTopMargin)
                fTopMargin += TitleAndSubTitleHite
                fTopMargin += TitleAndSubTitleHite
            End If

            ' This row is printed only when readSubheader made the pack-unit row visible, which
            ' happens when the unit multiple is not 1.
            If lblPSUUnit.Visibility = Visibility.Visible Then

                e.Graphics.DrawString(lblPSUUnit.Text, pfont, System.Drawing.Brushes.Black, fLeftMargin, fTopMargin)
                e.Graphics.DrawString(txtPSUUnit.Text, pfont, System.Drawing.Brushes.Black, fColMargin1, fTopMargin)
                fTopMargin += TitleAndSubTitleHite
                fTopMargin += TitleAndSubTitleHite
            End If

            e.Graphics.DrawString(lblSalesOrder.Text, pfont, System.Drawing.Brushes.Black, fLeftMargin, fTopMargin)
            e.Graphics.DrawString(txtSalesOrder.Text, pfont, System.Drawing.Brushes.Black, fColMargin1, fTopMargin)

            fTopMargin += TitleAndSubTitleHite
            fTopMargin += TitleAndSubTitleHite

            e.Graphics.DrawString("Customer", pfont, System.Drawing.Brushes.Black, fLeftMargin, fTopMargin)
            e.Graphics.DrawString(txtCustomer.Text, pfont, System.Drawing.Brushes.Black, fColMargin1, fTopMargin)

            fTopMargin += TitleAndSubTitleHite
            fTopMargin += TitleAndSubTitleHite

            ' The order type row is left out when nothing is selected in the combo.
            If cmbOrderType.SelectedIndex >= 0 Then
                e.Graphics.DrawString(lblOrderType.Text, pfont, System.Drawing.Brushes.Black, fLeftMargin, fTopMargin)
                Dim drv As DataRowView = CType(cmbOrderType.SelectedItem, DataRowView)
                e.Graphics.DrawString(CStr(drv.Item("OrderType")), pfont, System.Drawing.Brushes.Black, fColMargin1, fTopMargin)
                fTopMargin += TitleAndSubTitleHite
                fTopMargin += TitleAndSubTitleHite

            End If

            e.Graphics.DrawString("Back Order", pfont, System.Drawing.Brushes.Black, fLeftMargin, fTopMargin)
            ' The label's text is built from runs, so readSubheader copies the plain text into Tag
            ' for printing.
            e.Graphics.DrawString(CStr(lblBackOrder.Tag), pfont, System.Drawing.Brushes.Black, fColMargin1, fTopMargin)
            fTopMargin += TitleAndSubTitleHite
            fTopMargin += TitleAndSubTitleHite
            Dim point1 As New System.Drawing.Point(e.MarginBounds.Left, CInt(fTopMargin))
            Dim point2 As New System.Drawing.Point(e.MarginBounds.Right, CInt(fTopMargin))
            e.Graphics.DrawLine(System.Drawing.Pens.Black, point1, point2)
            fTopMargin += TitleAndSubTitleHite


            e.Graphics.DrawString("Ship Method: ", pfont, System.Drawing.Brushes.Black, fLeftMargin, fTopMargin)
            Dim outText As String = ""
            If cmbDefaultShipMethod.SelectedIndex >= 0 Then
                Dim drv As DataRowView = CType(cmbDefaultShipMethod.SelectedItem, DataRowView)
                outText = CStr(drv.Item("ShipMethod"))
            End If
            e.Graphics.DrawString(outText, pfont, System.Drawing.Brushes.Black, fColMargin1, fTopMargin)
            e.Graphics.DrawString("Ship Address: ", pheader, System.Drawing.Brushes.Black, fColMargin3, fTopMargin)
            fTopMargin += TitleAndSubTitleHite
            fTopMargin += TitleAndSubTitleHite
            ' The address is drawn at the same height as the Delivery line but in the third
            ' column, so a multi-line address runs down beside the rows below it.
            e.Graphics.DrawString(txtAddress2.Text, pfont, System.Drawing.Brushes.Black, fColMargin3, fTopMargin)


            e.Graphics.DrawString("Delivery: ", pfont, System.Drawing.Brushes.Black, fLeftMargin, fTopMargin)
            ' Needs a required date to be selected; without one, .Value throws and the Catch logs
            ' it.
            e.Graphics.DrawString(DateTimeDateReq.SelectedDate.Value.ToString, pfont, System.Drawing.Brushes.Black, fColMargin1, fTopMargin)
            fTopMargin += TitleAndSubTitleHite
            fTopMargin += TitleAndSubTitleHite

            e.Graphics.DrawString("Acknowledge: ", pfont, System.Drawing.Brushes.Black, fLeftMargin, fTopMargin)
            e.Graphics.DrawString(txtDateAck.Text, pfont, System.Drawing.Brushes.Black, fColMargin1, fTopMargin)
            fTopMargin += TitleAndSubTitleHite
            fTopMargin += TitleAndSubTitleHite
            e.Graphics.DrawString("Contract No: ", pfont, System.Drawing.Brushes.Black, fLeftMargin, fTopMargin)
            e.Graphics.DrawString(txtContractNo.Text, pfont, System.Drawing.Brushes.Black, fColMargin1, fTopMargin)
            fTopMargin += TitleAndSubTitleHite
            fTopMargin += TitleAndSubTitleHite
            e.Graphics.DrawString("Purchase No: ", pfont, System.Drawing.Brushes.Black, fLeftMargin, fTopMargin)
            e.Graphics.DrawString(txtCustomerReference.Text, pfont, System.Drawing.Brushes.Black, fColMargin1, fTopMargin)
            fTopMargin += TitleAndSubTitleHite
            fTopMargin += TitleAndSubTitleHite
            ' Status is printed for open lines only, matching setMode, which hides the status
            ' combo on completed lines.
            If m_isCurrent Then
                Dim listDataRowView As DataRowView = CType(cmbStatus3.SelectedItem, DataRowView)

                e.Graphics.DrawString("Status: ", pfont, System.Drawing.Brushes.Black, fLeftMargin, fTopMargin)
                e.Graphics.DrawString(listDataRowView.Item("Status").ToString, pfont, System.Drawing.Brushes.Black, fColMargin1, fTopMargin)
                fTopMargin += TitleAndSubTitleHite
                fTopMargin += TitleAndSubTitleHite
            End If

            Dim point11 As New System.Drawing.Point(e.MarginBounds.Left, CInt(fTopMargin))
            Dim point22 As New System.Drawing.Point(e.MarginBounds.Right, CInt(fTopMargin))
            e.Graphics.DrawLine(System.Drawing.Pens.Black, point11, point22)


            fTopMargin += TitleAndSubTitleHite


            ' Works on a copy, so hiding columns for print does not change what lv1 shows; OnOrder
            ' and IssuedFrom are always hidden, and the serial and lot columns are hidden when no
            ' row carries those IDs.
            Dim dt As New DataTable
            dt = ds.Tables(1).Copy()
            dt.Columns("OnOrder").ColumnMapping = MappingType.Hidden
            dt.Columns("IssuedFrom").ColumnMapping = MappingType.Hidden
            If Not hasSerialNo() Then dt.Columns("SerialNo").ColumnMapping = MappingType.Hidden
            If Not hasLotNo() Then dt.Columns("LotNo").ColumnMapping = MappingType.Hidden


            ' The visible columns share the width equally; for example a width of 650 with 5
            ' visible columns gives 130 each.
            Dim tc As Integer = 0
            For i As Integer = 0 To dt.Columns.Count - 1
                If dt.Columns(i).ColumnMapping <> MappingType.Hidden Then
                    tc += 1

                End If
            Next
            Dim colwidth As Integer = e.MarginBounds.Right - e.MarginBounds.Left
            colwidth = CInt(colwidth / tc)


            e.Graphics.DrawString("Shipped", pheader, System.Drawing.Brushes.Black, fLeftMargin, fTopMargin)
            fTopMargin += TitleAndSubTitleHite

            ' The total page estimate is taken from the row count and the space left after the
            ' table header; it is recomputed on every page.
            pt = getPagePTCount(dt.Rows.Count, SubTitleHite, TitleAndSubTitleHite, fStandardPageBreak, _
                                            fTopMargin + (TitleHite * 2), e.MarginBounds.Bottom)
            ' Once every row has printed, for example on an extra page needed only for the closing
            ' rule, the table header is skipped.
            If lp < dt.Rows.Count Then
                fTopMargin += TitleHite

                ' Header names are drawn into fixed-width rectangles, so long names are cut with
                ' an ellipsis; hidden columns neither draw nor move the x position.
                For i As Integer = 0 To dt.Columns.Count - 1
                    Dim rect As New System.Drawing.Rectangle(CInt(fLeftMargin), CInt(fTopMargin), colwidth, CInt(fLineHeight))
                    If dt.Columns(i).ColumnMapping <> MappingType.Hidden Then

                        e.Graphics.DrawString(Strings2.setMiddleSpace(dt.Columns(i).ColumnName.ToString), pfont1, System.Drawing.Brushes.Black, rect, fSFleft)

                        fLeftMargin += colwidth

                    End If
                Next
                fTopMargin += TitleHite
                fLeftMargin = e.MarginBounds.Left


                ' Number of rows that fit above the reserved gap; for example a bottom of 1050, a
                ' top of 600, a gap of 35 and a row height of 19 give 415/19, so 21 rows.
                Dim numOfSingleSpacedRows As Integer = Fix((e.MarginBounds.Bottom - fTopMargin - fStandardPageBreak) / SubTitleHite)
                Dim k As Integer = 0

                Do While k < numOfSingleSpacedRows

                    ' Stops as soon as the last row is printed, even if more would fit on the
                    ' page.
                    If lp = dt.Rows.Count Then Exit Do

                    For i As Integer = 0 To dt.Columns.Count - 1
                        If dt.Columns(i).ColumnMapping <> MappingType.Hidden Then
                            If i < dt.Columns.Count - 1 Then
                                fSFleft.Trimming = System.Drawing.StringTrimming.EllipsisCharacter
                            Else
                                fSFleft.Trimming = System.Drawing.StringTrimming.None
                            End If


                            ' Dates print as short dates; under Option Compare Text the type-name
                            ' and column-name tests below ignore case.
                            If dt.Rows(lp).Item(i).GetType.ToString = "System.DateTime" Then
                                e.Graphics.DrawString(DateTime.Parse(CStr(dt.Rows(lp).Item(i))).ToShortDateString, pfont1, System.Drawing.Brushes.Black, fLeftMargin, fTopMargin)
                            ElseIf dt.Columns(i).ColumnName = "Quantity" Then
                                ' Quantity prints as shipped over on-order, for example 5 and 12
                                ' give "5/12"; OnOrder itself is hidden, so it only appears here.
                                e.Graphics.DrawString(Convert.ToDecimal(dt.Rows(lp).Item(i)).ToString("N0") & "/" & Convert.ToDecimal(dt.Rows(lp).Item("OnOrder")).ToString("N0"), pfont1, System.Drawing.Brushes.Black, fLeftMargin, fTopMargin)

                            Else
                                e.Graphics.DrawString(CStr(dt.Rows(lp).Item(i)), pfont1, System.Drawing.Brushes.Black, fLeftMargin, fTopMargin)

                            End If
                            fLeftMargin += colwidth
                        End If

                    Next

                    fTopMargin += SubTitleHite
                    fLeftMargin = e.MarginBounds.Left

                    k += 1
                    ' lp moves on across pages while k counts only this page's rows.
                    lp += 1

                Loop
            End If

            ' Determine whether we're done, need a new page, or
            ' need to abort.

            ' Check to see if more rows to be processed. 
            If lp < dt.Rows.Count Then

                ' Rows remain, so another page is requested and PrintPage runs again from lp.
                e.HasMorePages = True

            ElseIf e.MarginBounds.Bottom - fTopMargin < (fStandardPageBreak + TitleAndSubTitleHite) Then
                ' not enough space on current page for total row so do on the next page
                e.HasMorePages = True
            Else


                ' With every row printed and room left, a closing rule ends the table and the job.
                fTopMargin += SubTitleHite
                Dim point111 As New System.Drawing.Point(e.MarginBounds.Left, CInt(fTopMargin))
                Dim point222 As New System.Drawing.Point(e.MarginBounds.Right, CInt(fTopMargin))
                e.Graphics.DrawLine(System.Drawing.Pens.Black, point111, point222)
                fTopMargin += SubTitleHite

                ' HasMorePages False ends the job; when the rule did not fit, the next page
                ' repeats the fields, skips the table and draws the rule.
                e.HasMorePages = False

            End If
            ' The counter goes up on every page, including an extra page that holds only the
            ' closing rule.
            pc += 1

            printStandardFooter(pc, pt, e)
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToPrint(Me.Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Open lines list all of the customer's addresses, while a completed line loads only its
    ''' stored address and renames it to show the account. ShippingSetup fills the text and combo;
    ''' when it returns a negative index, AlternateAddresses supplies text for the stored AddressID.
    ''' Errors are logged and give False.
    ''' </summary>
    Private Function loadAddress1() As Boolean
        Try
            If m_isCurrent Then
                dtToAdr = loadAddressNoCacheDB(ReportEnums.AddressEntities.Customer, m_AccountID)
            Else
                dtToAdr = loadAddressNoCacheDB(CInt(ds.Tables(0).Rows(0).Item("AddressID")))
                If dtToAdr.Rows.Count = 1 Then
                    ' The stored use name replaces the address row's own, and the account ID is
                    ' added to the name; for example Main Site with account 42 becomes "Main Site
                    ' (42)".
                    dtToAdr.Rows(0).Item("UseName") = ds.Tables(0).Rows(0).Item("dsAddress")
                    dtToAdr.Rows(0).Item("Name") = dtToAdr.Rows(0).Item("Name") & " (" & ds.Tables(0).Rows(0).Item("AccountID").ToString & ")"
                End If

            End If

            ' Keeps cmbAddressIndexShip_SelectionChanged from firing while ShippingSetup fills and
            ' selects the combo.
            lf = 0
            adrShipTo = ShippingSetup(txtAddress2, cmbAddressIndexShip, dtToAdr, m_AccountName, True, CInt(ds.Tables(0).Rows(0).Item("AddressID")))
            If adrShipTo < 0 Then

                txtAddress2.Text = AlternateAddresses(CInt(ds.Tables(0).Rows(0).Item("AddressID")))
                txtAddress2.Background = Brushes.White
                txtAddress2.ToolTip = Nothing
            End If

            lf = 1

        Catch ex As Exception
            Dim outString As String = Me.Title & " ,  Error - unable to load address   "

            ErrorLog.WriteMsg(outString, ex, False)
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Finds the address row whose AddressID matches the new selection, remembers its index and
    ''' redraws the address text; nothing is saved until Update.
    ''' </summary>
    Private Sub cmbAddressIndexShip_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub

        Dim Drv As DataRowView = e.AddedItems(0)

        For i As Integer = 0 To dtToAdr.Rows.Count - 1
            If dtToAdr.Rows(i).Item("AddressID") = Drv.Item("AddressID") Then
                adrShipTo = i
                ds.Tables(0).Rows(0).Item("AddressID") = ds.Tables(0).Rows(0).Item("AddressID")

                ReadIndex(txtAddress2, dtToAdr, "", True, adrShipTo)
                Exit For
            End If
        Next


        e.Handled = True


    End Sub

    ''' <summary>
    ''' Sends the selected AddressID to the server for this line. A return of 99 counts as success:
    ''' the new ID is stored in row 0 and changes are accepted, so leaving the page does not prompt.
    ''' Other returns show the failure text.
    ''' </summary>
    Private Sub updateAckDetailsAddress()

        Try
            If m_RecordID <= 0 Then Exit Sub

            Cursor = Cursors.Wait

            Dim retnID As Integer
            Dim c As ISales = ChannelFactoryS.CreateChannel

            retnID = c.oeAckAdrUpdate(m_RecordID, CInt(cmbAddressIndexShip.SelectedValue), My.Settings.UserID, m_UserS)
            CType(c, IChannel).Close()


            If retnID = 99 Then
                ' update successful
                ds.Tables(0).Rows(0).Item("AddressID") = cmbAddressIndexShip.SelectedValue

                ds.AcceptChanges()
                ds.AcceptChanges()

                txtCaptionText.Text = pelrirex.Strings1.RecordUpdated

                Cursor = Cursors.Arrow

            Else
                txtCaptionText.Text = StringsE.TrnFailedAtServer
                Exit Sub
            End If

        Catch ex As Exception

            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(Me.Title), ex, False)

        End Try
    End Sub
    ''' <summary>
    ''' Clears KeepAlive before opening the customer account, whereas the item, lot, serial, issue
    ''' and job links set it to True.
    ''' </summary>
    Private Sub runNavigateCustomerPurchasingAddressMouseUp(ByVal sender As Object, _
                                                      ByVal e As System.Windows.Input.MouseButtonEventArgs)


        KeepAlive = False
        Dim thisNavigationservice As NavigationService = NavigationService.GetNavigationService(Me)
        Dim page As New AccountPage("SL", m_AccountID)


        thisNavigationservice.Navigate(page)
    End Sub

    ''' <summary>
    ''' With no ship-to chosen, the first shipping-type address is offered instead. The dialog works
    ''' on a copy of the addresses. After a confirmed save the addresses are reloaded, the returned
    ''' ID is selected and sent to the server.
    ''' </summary>
    Private Sub btnModifyShipTo_Click(sender As Object, e As RoutedEventArgs)
        Dim window As New AddressEditWindow
        window.Top = (SystemParameters.PrimaryScreenHeight - window.Height) / 2
        window.Left = (SystemParameters.PrimaryScreenWidth - window.Width) / 2


        If adrShipTo < 0 Then
            For i As Integer = 0 To dtToAdr.Rows.Count - 1
                If dtToAdr.Rows(i).Item("TypeID") = ReportEnums.AddressTypes.Shipping Then
                    adrShipTo = i
                    Exit For
                End If
            Next
        End If

        window.AdrIndex = adrShipTo

        window.m_AccountID = m_AccountID
        window.m_AccountName = m_AccountName
        window.EntityType = 3
        window.TypeID = 4
        window.dtAddresses = dtToAdr.Copy()

        Dim ret As Boolean? = window.ShowDialog()
        If ret = True AndAlso window.isUpdated = True Then
            Dim selectedAddressID As Integer = window.m_AddressID

            loadAddress1()

            ' Selected after the reload, because loadAddress1 rebuilds the combo's items and would
            ' lose an earlier selection.
            cmbAddressIndexShip.SelectedValue = selectedAddressID


            updateAddressDetails()

        End If

    End Sub

    ''' <summary>
    ''' The item number comes from Tag, which holds the bare number while Text also shows the
    ''' description; the link turns dark red once visited.
    ''' </summary>
    Private Sub MouseDown_HyperLinkItemNumberTextBox(ByVal sender As Object, _
                                   ByVal e As MouseButtonEventArgs)
        Dim txtblock As TextBox = e.Source
        KeepAlive = True
        Dim thisNavigationservice As NavigationService = NavigationService.GetNavigationService(Me)

        Dim page As New ItemDetailsPage(CType(txtItemNumber.Tag, String))
        thisNavigationservice.Navigate(page)
        txtblock.Foreground = Brushes.DarkRed

    End Sub

    Private Sub MouseEnterTextBox_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim txtblock As TextBox = e.Source
        txtblock.TextDecorations = TextDecorations.Underline

    End Sub

    Private Sub MouseLeaveTextBox_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim txtblock As TextBox = e.Source
        txtblock.TextDecorations = Nothing

    End Sub
    ''' <summary>
    ''' SelectedValuePath makes SelectedValue return the ID columns that updateAckDetails sends to
    ''' the server.
    ''' </summary>
    Private Sub loadStatus()
        cmbStatus3.SelectedValuePath = "StatusID"
        cmbStatus3.ItemsSource = Functions1.StatusTable.DefaultView

        cmbOrderType.SelectedValuePath = "OrderTypeID"
        cmbOrderType.ItemsSource = SalesOrderTypes.DefaultView

    End Sub


    ''' <summary>
    ''' Reloads the same record; lf stays 0 meanwhile so the reload does not set off the selection
    ''' handlers.
    ''' </summary>
    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs)

        lf = 0

        getHeader()

        lf = 1

    End Sub

    ''' <summary>
    ''' Marks the selection change as handled so it does not bubble up to parent elements.
    ''' </summary>
    Private Sub cmb_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        e.Handled = True
    End Sub

    ''' <summary>
    ''' Opens the date popup only when a record is loaded, which is when m_AccountID is not 0, and
    ''' preselects the current date if the text parses; parse errors are ignored.
    ''' </summary>
    Private Sub runNavigateAcknowledgedDateMouseUp(ByVal sender As Object, _
                                                     ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If m_AccountID = 0 Then Exit Sub
        PopupAckDate.IsOpen = True

        Try
            If IsDate(txtDateAck.Text()) Then

                DateTimeAck.SelectedDate = Date.Parse(txtDateAck.Text)
            End If


        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Needs a date picked in the calendar; the text is written in the display format from
    ''' getDisplayDateformat.
    ''' </summary>
    Private Sub PopUpAckDate_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        PopupAckDate.IsOpen = False

        txtDateAck.Text = DateTimeAck.SelectedDate.Value.ToString(getDisplayDateformat).ToString

        e.Handled = True

    End Sub
    Private Sub btnPopUpOK_Click(sender As Object, e As RoutedEventArgs)

        PopupAckDate.IsOpen = False

        txtDateAck.Text = DateTimeAck.SelectedDate.Value.ToString(getDisplayDateformat).ToString

        e.Handled = True

    End Sub

    ''' <summary>
    ''' Only marks the event handled so the calendar's change does not bubble up.
    ''' </summary>
    Private Sub DateTimeAck_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)

        e.Handled = True
        e.Handled = True
    End Sub

    Private Sub btnPopUpCancel_Click(sender As Object, e As RoutedEventArgs)

        PopupAckDate.IsOpen = False

    End Sub

    ''' <summary>
    ''' Passes the changed box to Is24hrFormat each time its text changes.
    ''' </summary>
    Private Sub Is24Hr_TextChanged(sender As Object, e As TextChangedEventArgs)
        Dim txt As TextBox = e.Source
        Is24hrFormat(txt)
    End Sub

    ''' <summary>
    ''' Binds the ship-method list by ShipMethodID, which is what updateAckDetails reads back as
    ''' SelectedValue.
    ''' </summary>
    Private Sub loadShipMethods()
        Try

            cmbDefaultShipMethod.SelectedValuePath = "ShipMethodID"
            cmbDefaultShipMethod.ItemsSource = ShipMethods.DefaultView

        Catch ex As Exception
            Dim outString As String = Me.Title & " , Error  - unable to read attributes "
            ErrorLog.WriteMsg(outString, ex, False)

        End Try
    End Sub

    Private Sub cmbDefaultShipMethod_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' The columns are rebuilt before ReadXml, so the saved file loads into this shape. With no
    ''' file the list starts empty. A selected index of -1 leaves the combo blank.
    ''' </summary>
    Private Sub loadOEStat99()
        Try
            dtSearchHistory.Clear()
            dtSearchHistory.Columns.Clear()

            dtSearchHistory.Columns.Add("LineNo", GetType(String))
            dtSearchHistory.Columns.Add("Quantity", GetType(Integer))
            dtSearchHistory.Columns.Add("Account", GetType(String))
            dtSearchHistory.Columns.Add("KeyID", GetType(Integer))

            Dim filePath As String = Path.Combine(LocalUserProgramData, Me.Name & "_search.xml")

            cmbSearchIndex.SelectedValuePath = "KeyID"
            If My.Computer.FileSystem.FileExists(filePath) Then

                'deserialize
                dtSearchHistory.ReadXml(filePath)

                cmbSearchIndex.ItemsSource = dtSearchHistory.DefaultView
            Else

                cmbSearchIndex.ItemsSource = dtSearchHistory.DefaultView
            End If
            cmbSearchIndex.SelectedIndex = -1
        Catch ex As Exception
            Dim outString As String = Me.Title & " , Error  - Unable to read saved values "
            ErrorLog.WriteMsg(outString, ex, False)

        End Try
    End Sub


    ''' <summary>
    ''' Loads a record only when the user picks from the open dropdown; selection changes made by
    ''' code or with the dropdown closed are ignored.
    ''' </summary>
    Private Sub cmbSearchIndex_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        If lf = 0 Then Exit Sub
        If cmbSearchIndex.IsDropDownOpen = False Then Exit Sub

        m_RecordID = CInt(cmbSearchIndex.SelectedValue)
        getHeader()
        e.Handled = True

    End Sub

    ''' <summary>
    ''' Enter searches by the typed line number: the ID is set to 0 so getHeaderDB looks up by text.
    ''' </summary>
    Private Sub cmbSearchIndex_KeyDown(sender As Object, e As KeyEventArgs)
        If lf = 0 Then Exit Sub
        If e.Key = Key.Enter Or e.Key = Key.Enter Or e.Key = Key.Enter Then
            m_RecordID = 0
            m_RecordNo = cmbSearchIndex.Text

            getHeader()

            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Deletes the first row whose KeyID is null or equals ID, then calls itself again because the
    ''' deletion shifts the indexes, and repeats until no such row remains. For example rows with
    ''' KeyIDs 5, null and 5, with ID 5, take four calls. It always returns True.
    ''' </summary>
    Private Function removeItemSearchValue(ID As Integer) As Boolean

        For i As Integer = 0 To dtSearchHistory.Rows.Count - 1
            If IsDBNull(dtSearchHistory.Rows(i).Item("KeyID")) Then
                dtSearchHistory.Rows(i).Delete()
                dtSearchHistory.AcceptChanges()

                removeItemSearchValue(ID)
                Exit For
            ElseIf dtSearchHistory.Rows(i).Item("KeyID") = ID Then
                dtSearchHistory.Rows(i).Delete()
                dtSearchHistory.AcceptChanges()

                removeItemSearchValue(ID)
                Exit For
            End If
        Next

        Return True
    End Function
    ''' <summary>
    ''' Re-enables the toolbar and buttons, reloads ds, sets the mode, then fills the form when
    ''' table 0 has a row or clears it when not.
    ''' </summary>
    Private Sub getHeader()
        Try

            btnUpdate.IsEnabled = True
            btnDelete.IsEnabled = True
            toolbar1.IsEnabled = True
            chkDePick.Visibility = Visibility.Collapsed

            getHeaderDB()


            ' A line counts as open when table 2 has no rows.
            m_isCurrent = True
            If ds.Tables(2).Rows.Count > 0 Then
                m_isCurrent = CBool(ds.Tables(2).Rows(0).Item("IsCurrent"))
            End If

            setMode(m_isCurrent)

            ' With several matches left after getHeaderDB, row 0 is the one shown.
            If ds.Tables(0).Rows.Count >= 1 Then
                m_RecordID = CInt(ds.Tables(0).Rows(0).Item("RecordID"))
                m_RecordNo = CStr(ds.Tables(0).Rows(0).Item("RecordNo"))


                txtItemNumber.Foreground = Brushes.Black
                txtSelectedJobNo.Foreground = Brushes.Gray

                m_initialStatusID = CInt(ds.Tables(0).Rows(0).Item("StatusID"))

                txtSelectedJobNo.Background = Brushes.White
                txtSelectedJobNo.ToolTip = Strings1.RecordFound
                txtSelectedJobNo.Text = m_RecordNo
                m_CurrencySybol = ds.Tables(0).Rows(0).Item("CurrencySymbol")

                m_AccountID = CInt(ds.Tables(0).Rows(0).Item("AccountID"))
                m_AccountName = CStr(ds.Tables(0).Rows(0).Item("AccountName"))
                txtCustomer.Text = m_AccountName & " (" & m_AccountID.ToString & ")"

                m_JobNoID = CInt(ds.Tables(0).Rows(0).Item("JobNoID"))

                setOrderReferenceText(ds.Tables(0).Rows(0).Item("SalesOrder") & "      " & ds.Tables(0).Rows(0).Item("DateRaised").ToString)


                ' Suspends the handlers while the search combo's text and history are rewritten.
                lf = 0
                txtItemNumber.Text = ds.Tables(0).Rows(0).Item("ItemNumber") & "   " & ds.Tables(0).Rows(0).Item("Description")
                txtItemNumber.Tag = ds.Tables(0).Rows(0).Item("ItemNumber")


                ' Removes any earlier entry for this record before inserting it at the top, so the
                ' history keeps one entry per record, newest first.
                removeItemSearchValue(m_RecordID)

                Dim dr As DataRow = dtSearchHistory.NewRow
                dr.Item("KeyID") = m_RecordID
                dr.Item("LineNo") = m_RecordNo
                dr.Item("Account") = txtCustomer.Text
                dtSearchHistory.Rows.InsertAt(dr, 0)
                dtSearchHistory.AcceptChanges()
                cmbSearchIndex.Text = ""
                lf = 1
                ' Runs after the record's fields are set, because it reads row 0 and the shipped
                ' rows to build the quantity labels.
                readSubheader(m_isCurrent, m_JobNoID, CInt(ds.Tables(0).Rows(0).Item("OrderQty")))

                ' The shipped list shows table 1; the serial and lot columns are then shown or
                ' hidden according to the loaded rows.
                lv1.ItemsSource = ds.Tables(1).DefaultView
                setSerialCol1()
                setLotCol1()
                grid1.DataContext = Nothing
                grid1.DataContext = ds.Tables(0).DefaultView
                txtCaptionText.Text = "Shipped Records: " & lv1.Items.Count.ToString
                ' A picked open line is locked: the toolbar is disabled and the de-pick checkbox
                ' appears until the line leaves the pick list.
                If ds.Tables(0).Rows(0).Item("StatusID") = Status.Picked And m_isCurrent Then
                    chkDePick.Visibility = Visibility.Visible
                    toolbar1.IsEnabled = False
                    txtCaptionText.Text = Strings1.PickLineLock
                End If

                loadAddress1()

            Else
                ' Record not found: the searched ID leaves the history, and the IDs are zeroed so
                ' update, delete and de-pick do nothing.
                lf = 0

                removeItemSearchValue(m_RecordID)
                lf = 1

                m_CurrencySybol = My.Settings.CurrencySymbol
                m_AccountID = 0
                m_AccountName = ""
                m_RecordNo = ""
                m_RecordID = 0

                txtSKUUnit.Inlines.Clear()
                txtSKUUnit.Text = ""

                txtCustomer.Text = ""
                setOrderReferenceText("")
                txtCustomerReference.Text = ""

                txtSelectedJobNo.Background = Brushes.Yellow
                txtSelectedJobNo.ToolTip = Strings1.RecordNotFound
                txtSelectedJobNo.Text = CStr(txtSelectedJobNo.ToolTip)
                txtItemNumber.Text = ""
                txtOrderQty.Text = ""


                ' Shows zero price and zero discount in the default currency while no record is
                ' loaded.
                txtUnitPrice.Text = m_CurrencySybol & Convert.ToDecimal(0).ToString("N2")
                txtDiscountPercentage.Text = Convert.ToDecimal(0).ToString("N2")

                txtCaptionText.Text = "Ready"
                txtAddress2.Text = ""
                lblBackOrder.Inlines.Clear()
                lblBackOrder.Text = "Back Order"
                lf = 0
                cmbAddressIndexShip.ItemsSource = Nothing
                txtAddress2.Text = ""
                lf = 1
                ' Shipped rows are still listed when the service returned some without a header
                ' row.
                If ds.Tables(1).Rows.Count > 0 Then
                    lv1.ItemsSource = ds.Tables(1).DefaultView
                    txtCaptionText.Text = "Shipped Records: " & lv1.Items.Count.ToString
                End If
            End If


            ' The price label always shows the currency in force, whether from the record or from
            ' the setting.
            lblUnitPrice.Text = "Unit Price (" & m_CurrencySybol & ")"


        Catch ex As Exception
            Dim outString As String = Me.Title & " , Error - Unable to load index  "
            ErrorLog.WriteMsg(outString, ex, False)

        End Try

    End Sub

    ''' <summary>
    ''' A width of 0 hides the serial column at index 7 while keeping it in the view; 105 shows it.
    ''' </summary>
    Private Sub setSerialCol1()
        Dim gvc1 As GridViewColumn = DirectCast(Me.lv1.View, GridView).Columns(7)
        If hasSerialNo() Then

            gvc1.Width = 105
        Else

            gvc1.Width = 0
        End If

    End Sub
    ''' <summary>
    ''' Same as setSerialCol1 but for the lot column at index 6.
    ''' </summary>
    Private Sub setLotCol1()
        Dim gvc1 As GridViewColumn = DirectCast(Me.lv1.View, GridView).Columns(6)
        If hasLotNo() Then

            gvc1.Width = 105
        Else

            gvc1.Width = 0
        End If

    End Sub
    ''' <summary>
    ''' The clicked text's Tag carries the lot ID to open; the link is coloured dark red once
    ''' visited.
    ''' </summary>
    Private Sub MouseUp_HyperLinkLotNo(ByVal sender As Object, _
                                        ByVal e As MouseButtonEventArgs)


        KeepAlive = True
        Dim txtblock As TextBlock = e.Source
        Dim thisNavigationservice As NavigationService = NavigationService.GetNavigationService(Me)
        Dim page As New LotRecordPage(CInt(txtblock.Tag))
        thisNavigationservice.Navigate(page)

        txtblock.Foreground = Brushes.DarkRed

    End Sub
    ''' <summary>
    ''' The clicked text's Tag carries the serial record ID to open.
    ''' </summary>
    Private Sub MouseUp_HyperLinkSerialNo(ByVal sender As Object, _
                                           ByVal e As MouseButtonEventArgs)

        KeepAlive = True
        Dim txtblock As TextBlock = e.Source
        Dim thisNavigationservice As NavigationService = NavigationService.GetNavigationService(Me)
        Dim page As New InventorySerialRecordPage(CInt(txtblock.Tag))
        thisNavigationservice.Navigate(page)

        txtblock.Foreground = Brushes.DarkRed

    End Sub

    ''' <summary>
    ''' Open lines show the back order with any completed, reserved and shipped amounts, and compute
    ''' excessShipped as OrQty + Completed − shipped. For example OrQty 4, Completed 2, shipped 3
    ''' and OrderQty 10 give 3, so the direct-ship button appears with 7 to pick. OrQty 8, Completed
    ''' 6, shipped 2 give 12, shown as an excess of 2.
    ''' </summary>
    Private Sub readSubheader(mode As Boolean, JobNoID As Integer, OrderQty As Integer)

        lblBackOrder.Inlines.Clear()

        Dim r3 As New Run()

        btnShipDirect.Visibility = Visibility.Collapsed

        ' Reset to 0 so a stale remaining quantity cannot be picked when the direct-ship button
        ' stays hidden.
        btnStockPickText.Tag = 0
        If m_isCurrent Then

            Dim r2 As New Run("Back Order:  ")
            r2.Foreground = Brushes.Blue
            lblBackOrder.Inlines.Add(r2)

            r3.Text = Convert.ToDecimal(ds.Tables(0).Rows(0).Item("OrQty")).ToString("N0")

            r3.Foreground = Brushes.DarkBlue
            lblBackOrder.Inlines.Add(r3)

            Dim r5 As Run
            Dim r4 As Run
            If ds.Tables(0).Rows(0).Item("Completed") > 0 Then

                r4 = New Run(" - Completed: ")

                r4.Foreground = Brushes.DarkGray
                r5 = New Run(Convert.ToDecimal(ds.Tables(0).Rows(0).Item("Completed")).ToString("N0"))
                r5.Foreground = Brushes.DarkBlue
                lblBackOrder.Inlines.Add(r4)
                lblBackOrder.Inlines.Add(r5)
            End If

            Dim r7 As Run
            Dim r6 As Run
            If ds.Tables(0).Rows(0).Item("Reserved") > 0 Then
                r6 = New Run("  Reserved: ")

                r6.Foreground = Brushes.DarkGray
                r7 = New Run(Convert.ToDecimal(ds.Tables(0).Rows(0).Item("Reserved")).ToString("N0"))
                r7.Foreground = Brushes.DarkBlue
                lblBackOrder.Inlines.Add(r6)
                lblBackOrder.Inlines.Add(r7)
            End If
            If getShippedQty() > 0 Then

                Dim r8 As Run
                Dim r9 As Run
                r8 = New Run(" - Shipped: ")
                r8.Foreground = Brushes.DarkGray
                r9 = New Run(Convert.ToDecimal(getShippedQty()).ToString("N0"))
                r9.Foreground = Brushes.DarkGray
                lblBackOrder.Inlines.Add(r8)
                lblBackOrder.Inlines.Add(r9)
            End If

            Dim excessShipped As Integer = ds.Tables(0).Rows(0).Item("OrQty") + ds.Tables(0).Rows(0).Item("Completed") - getShippedQty()
            If excessShipped > OrderQty Then
                Dim r8 As Run
                Dim r9 As Run
                r8 = New Run(" - Excess: ")

                r8.Foreground = Brushes.DarkRed
                r9 = New Run(Convert.ToDecimal(excessShipped - OrderQty).ToString("N0"))
                r9.Foreground = Brushes.DarkBlue
                lblBackOrder.Inlines.Add(r8)
                lblBackOrder.Inlines.Add(r9)

            End If

            If excessShipped < OrderQty Then

                btnShipDirect.Visibility = Visibility.Visible


                btnStockPickText.Text = " (" & Convert.ToDecimal(OrderQty - excessShipped).ToString("N0") & ")"

                btnStockPickText.Tag = CInt(OrderQty - excessShipped)
            End If

        Else
            Dim r8c As Run
            Dim r9c As Run
            r8c = New Run("Shipped: ")

            r8c.Foreground = Brushes.Blue
            r9c = New Run(Convert.ToDecimal(getShippedQty()).ToString("N0"))

            r9c.Foreground = Brushes.DarkBlue
            r9c.FontWeight = FontWeights.DemiBold
            lblBackOrder.Inlines.Add(r8c)
            lblBackOrder.Inlines.Add(r9c)
        End If
        ' Keeps the label's plain text for the printout, which cannot draw the runs.
        lblBackOrder.Tag = lblBackOrder.Text
        txtSKUUnit.Inlines.Clear()

        Dim rSKU As New Run(CStr(ds.Tables(0).Rows(0).Item("UnitSKU")))
        rSKU.Foreground = Brushes.DarkBlue

        rSKU.FontWeight = FontWeights.DemiBold
        txtSKUUnit.Inlines.Add(rSKU)

        ' With a unit multiple other than 1, the pack line shows the sale unit, its size and the
        ' quantity in packs; for example OrderQty 24 with multiple 12 gives "BOX  (12 EA)
        ' Quantity: 2".
        If ds.Tables(0).Rows(0).Item("uomMultiple") <> 1 Then
            lblPSUUnit.Visibility = Visibility.Visible
            txtPSUUnit.Visibility = Visibility.Visible

            txtPSUUnit.Inlines.Clear()

            Dim rPSU As New Run()

            rPSU.Foreground = Brushes.Black

            txtPSUUnit.Text = CStr(ds.Tables(0).Rows(0).Item("SaleUnit"))

            Dim r7 As Run = New Run(CStr("  (" & Convert.ToDecimal(ds.Tables(0).Rows(0).Item("uomMultiple")).ToString("N0") & " " & ds.Tables(0).Rows(0).Item("UnitSKU") & ")"))
            r7.Foreground = Brushes.DarkGray
            r7.FontStyle = FontStyles.Italic


            txtPSUUnit.Inlines.Add(r7)

            Dim r5 As Run
            r5 = New Run("   Quantity: ")
            r5.Foreground = Brushes.DarkGray
            txtPSUUnit.Inlines.Add(r5)
            Dim r4 As Run
            r4 = New Run(Convert.ToDecimal(ds.Tables(0).Rows(0).Item("OrderQty") / ds.Tables(0).Rows(0).Item("uomMultiple")).ToString("N0"))
            r4.Foreground = Brushes.Black
            txtPSUUnit.Inlines.Add(r4)

            lblSKUUnit.Text = "Stock Unit"
            lblSKUQuantity.Text = "Stock Quantity"
        Else
            ' Hidden rather than Collapsed, so the form's layout keeps the space.
            lblPSUUnit.Visibility = Visibility.Hidden
            txtPSUUnit.Visibility = Visibility.Hidden
            lblSKUUnit.Text = "Unit"
            lblSKUQuantity.Text = "Quantity"

        End If
    End Sub

    ''' <summary>
    ''' Sum of Quantity over the shipped rows; 0 when there are none.
    ''' </summary>
    Private Function getShippedQty() As Integer

        Dim shippingTotal As Integer
        For i As Integer = 0 To ds.Tables(1).Rows.Count - 1

            shippingTotal += ds.Tables(1).Rows(i).Item("Quantity")

        Next

        Return shippingTotal
    End Function

    ''' <summary>
    ''' True when any shipped row has a positive SerialID; false when there are no rows.
    ''' </summary>
    Private Function hasSerialNo() As Boolean


        For i As Integer = 0 To ds.Tables(1).Rows.Count - 1

            If ds.Tables(1).Rows(i).Item("SerialID") > 0 Then
                Return True
            End If

        Next

        Return False
    End Function
    ''' <summary>
    ''' True when any shipped row has a positive LotID.
    ''' </summary>
    Private Function hasLotNo() As Boolean


        For i As Integer = 0 To ds.Tables(1).Rows.Count - 1

            If ds.Tables(1).Rows(i).Item("LotID") > 0 Then
                Return True
            End If

        Next

        Return False
    End Function

    ''' <summary>
    ''' A positive ID clears the number so the service looks up by ID. With more than one match, the
    ''' user picks one and the method calls itself with that ID. If the dialog is cancelled, ds
    ''' keeps every match.
    ''' </summary>
    Private Sub getHeaderDB()


        If m_RecordID > 0 Then
            m_RecordNo = ""
        End If
        ' Clears both rows and tables before ds is replaced by the service result.
        ds.Clear()
        ds.Tables.Clear()
        Dim wcfObject As ISales = ChannelFactoryS.CreateChannel

        ds = wcfObject.loadWOLineDetails(m_RecordID, m_RecordNo, My.Settings.UserID, m_UserS)
        CType(wcfObject, IChannel).Close()

        ' These ID columns are marked Hidden, so the print loop, which skips hidden columns,
        ' leaves them out.
        ds.Tables(1).Columns("SerialID").ColumnMapping = MappingType.Hidden
        ds.Tables(1).Columns("LotID").ColumnMapping = MappingType.Hidden
        ds.Tables(1).Columns("IssueID").ColumnMapping = MappingType.Hidden
        If ds.Tables(0).Rows.Count > 1 Then

            Dim window As New multiple_record_select_dlg(ds.Tables(0), m_RecordNo)
            window.Top = (SystemParameters.PrimaryScreenHeight - window.Height) / 2
            window.Left = (SystemParameters.PrimaryScreenWidth - window.Width) / 2

            Dim ret As Boolean? = window.ShowDialog()
            If ret = True Then
                m_RecordID = window.returnKeyID
                getHeaderDB()
            End If

        End If


    End Sub

    ''' <summary>
    ''' Shows the order number and raised date in demi-bold, replacing whatever was there before.
    ''' </summary>
    Private Sub setOrderReferenceText(ReferenceNo As String)
        txtSalesOrder.Inlines.Clear()
        Dim rSO As New Run(ReferenceNo)

        rSO.FontWeight = FontWeights.DemiBold
        txtSalesOrder.Inlines.Add(rSO)
    End Sub

    Private Sub lv1_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' A non-negative Tag opens that shipment record; a negative Tag reopens this line as a new
    ''' page, provided a record is loaded.
    ''' </summary>
    Private Sub MouseUp_HyperLinkIssueNo(ByVal sender As Object, _
                                           ByVal e As MouseButtonEventArgs)

        KeepAlive = True
        Dim txtblock As TextBlock = e.Source
        Dim thisNavigationservice As NavigationService = NavigationService.GetNavigationService(Me)
        If txtblock.Tag >= 0 Then

            Dim page As New ShipmentRecordPage(CInt(txtblock.Tag))
            thisNavigationservice.Navigate(page)

        Else
            If m_RecordID <= 0 Then Exit Sub
            Dim page As New SalesOrderLinePage(m_RecordID, m_DisplayPrices)

            thisNavigationservice.Navigate(page)
        End If

        txtblock.Foreground = Brushes.DarkRed

    End Sub

    Private Sub MouseEnter_HyperLinkUnderline(ByVal sender As Object, _
                                           ByVal e As MouseEventArgs)
        Dim txtblock As TextBlock = e.Source
        txtblock.TextDecorations = TextDecorations.Underline

    End Sub

    Private Sub MouseLeave_HyperLinkUnderline(ByVal sender As Object, _
                                              ByVal e As MouseEventArgs)
        Dim txtblock As TextBlock = e.Source
        txtblock.TextDecorations = Nothing

    End Sub

    ''' <summary>
    ''' Opens the order page for this line and its job number.
    ''' </summary>
    Private Sub runNavigateJobNoMouseU(ByVal sender As Object, _
                                     ByVal e As System.Windows.Input.MouseButtonEventArgs)


        KeepAlive = True
        Dim thisNavigationservice As NavigationService = NavigationService.GetNavigationService(Me)
        Dim page As New ProdItemOrderPage(m_RecordID, m_JobNoID)

        thisNavigationservice.Navigate(page)

    End Sub

    ''' <summary>
    ''' Issues the remaining quantity held in btnStockPickText.Tag from the location chosen in the
    ''' dialog, then reloads. A returned location of -1 has its stock set to that quantity, so the
    ''' check passes; otherwise a location with, say, 5 against 7 needed is refused.
    ''' </summary>
    Private Sub btnPickFromStock_Click(sender As Object, e As RoutedEventArgs)

        Dim window As New inv_find_location_win_dlg(CType(txtItemNumber.Tag, String), -1)
        window.Top = (SystemParameters.PrimaryScreenHeight - window.Height) / 2
        window.Left = (SystemParameters.PrimaryScreenWidth - window.Width) / 2

        window.sepLotNo.Visibility = Visibility.Collapsed
        window.btnAddLotNo.Visibility = Visibility.Collapsed
        window.btnDirectIssue.Visibility = Visibility.Collapsed
        Dim ret As Boolean? = window.ShowDialog()
        If ret = True Then

            If window.returnStockLocationID = -1 Then
                Dim max1 As Integer = btnStockPickText.Tag
                window.returnStock = max1
            End If

            If window.returnStock >= btnStockPickText.Tag Then

                Dim dti As DataTable = DirectIssueTable()
                Dim dr As DataRow = dti.NewRow
                dr.Item("WorkOrderID") = m_RecordID
                dr.Item("Pick") = btnStockPickText.Tag
                dr.Item("LotID") = 0
                dr.Item("SerialID") = 0
                dr.Item("OrderSourceID") = 201
                dr.Item("PickID") = 0
                dr.Item("JobNoID") = ds.Tables(0).Rows(0).Item("JobNoID")

                dr.Item("ItemNumber") = txtItemNumber.Tag
                dr.Item("LocationID") = window.returnStockLocationID
                dti.Rows.Add(dr)

                saveStockIssueRecords(dti)
                getHeader()

            Else
                MessageBox.Show("Insufficient stock at this location", Me.Title)
                Exit Sub
            End If
        End If
    End Sub


    ''' <summary>
    ''' Sends the issue table to the operations service and turns known return codes into caption
    ''' messages. A return of 0 or from 1 to 98 is a failure; 99 and above, and negative values,
    ''' show the saved message.
    ''' </summary>
    Private Sub saveStockIssueRecords(dt As DataTable)
        Try

            Me.Cursor = Cursors.Wait
            Dim retn As Integer
            Dim c As IOperations = ChannelFactoryOp.CreateChannel
            retn = c.StockProductionIssue(m_RecordID, dt, DocumentEnums.InventoryTrnTypes.WarehouseSales, DocumentEnums.NonStockLocations.ProductionStock, My.Settings.UserID, m_UserS)
            CType(c, IChannel).Close()

            Me.Cursor = Cursors.Arrow
            If retn = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer
                Exit Sub
            ElseIf retn = 1 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer() & " - item does not exist"
                Exit Sub
            ElseIf retn = 11 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer() & " - item does not exist"
                Exit Sub
            ElseIf retn = 12 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer() & " - stock location does not exist"
                Exit Sub
            ElseIf retn = 13 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer() & " - negative reserved stock at this location"
                Exit Sub
            ElseIf retn = 14 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer() & " - negative stock at this location"
                Exit Sub
            ElseIf retn = 16 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer() & " - no sales requirement found"
                Exit Sub
            ElseIf retn = 18 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer() & " - issue quantity is negative"
                Exit Sub
            ElseIf retn = 20 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer() & " - insufficient reserved stock available. De-reserve this line"
                Exit Sub
            ElseIf retn = 22 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer() & " - insufficient stock available. Refresh pick required"
                Exit Sub
            ElseIf retn = 23 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer() & " - Pick Quantity greater than Sales Order Quantity"
                Exit Sub
            ElseIf retn = 31 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer() & " - no sales requirement"
                Exit Sub
            ElseIf retn = 32 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer() & " - sales requirement zero or negative"
                Exit Sub
            ElseIf retn > 0 And retn < 99 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer() & " : error code " & retn.ToString
                Exit Sub
            Else


                txtCaptionText.Text = Strings1.TransactionSaved

            End If

        Catch ex As Exception

            Dim outString As String = Me.Title & " , Error  - unable to issue "
            ErrorLog.WriteMsg(outString, ex, False)

        End Try

    End Sub
    ''' <summary>
    ''' Empty table with the columns the stock issue call expects; btnPickFromStock_Click adds a
    ''' single row to it.
    ''' </summary>
    Private Function DirectIssueTable() As DataTable
        Dim dt As New DataTable

        dt.TableName = "nodata"
        dt.Columns.Add("OrderSourceID", GetType(Integer))
        dt.Columns.Add("WorkOrderID", GetType(Integer))
        dt.Columns.Add("Pick", GetType(Integer))
        dt.Columns.Add("LotID", GetType(Integer))
        dt.Columns.Add("SerialID", GetType(Integer))
        dt.Columns.Add("ItemNumber", GetType(String))
        dt.Columns.Add("PickID", GetType(Integer))
        dt.Columns.Add("JobNoID", GetType(Integer))
        dt.Columns.Add("LocationID", GetType(Integer))

        Return dt
    End Function


    ''' <summary>
    ''' Enter checks the discount text through Percentage.
    ''' </summary>
    Private Sub txtDiscountPercentage_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then

            Percentage(txtDiscountPercentage)
        End If
    End Sub

    ''' <summary>
    ''' Enter checks the price text through DecimalValidate.
    ''' </summary>
    Private Sub txtUnitPrice_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then

            DecimalValidate(txtUnitPrice)
        End If
    End Sub


    ''' <summary>
    ''' Runs WholeNumber on every text change of the bound box.
    ''' </summary>
    Private Sub ValidateInteger_TextChanged(sender As Object, e As Controls.TextChangedEventArgs)
        Dim txt As TextBox = e.Source

        WholeNumber(txt)
    End Sub

    ''' <summary>
    ''' Saves the line fields, then sends the address only when the combo differs from the stored
    ''' AddressID.
    ''' </summary>
    Private Sub btnUpdate_Click(sender As Object, e As RoutedEventArgs)

        If m_RecordID <= 0 Then Exit Sub

        updateAckDetails()
        If ds.Tables(0).Rows(0).Item("AddressID") <> cmbAddressIndexShip.SelectedValue Then updateAddressDetails()

    End Sub
    ''' <summary>
    ''' Does nothing when no address is selected; otherwise it stores the selection in row 0 before
    ''' the server call.
    ''' </summary>
    Private Sub updateAddressDetails()

        If cmbAddressIndexShip.SelectedValue IsNot Nothing Then
            ds.Tables(0).Rows(0).Item("AddressID") = cmbAddressIndexShip.SelectedValue
            updateAckDetailsAddress()

            ds.AcceptChanges()
            ds.AcceptChanges()

        End If


    End Sub

    ''' <summary>
    ''' An unchanged status is always allowed. For a new one, the combo's selected index is used as
    ''' a row index into StatusTable, so the combo items must follow that table's row order, and
    ''' that row's UserUpdate flag decides.
    ''' </summary>
    Private Function validateStatusUpdate(NewStatusID As Integer) As Boolean
        If NewStatusID = m_initialStatusID Then Return True
        Dim i As Integer = cmbStatus3.SelectedIndex
        Return CBool(StatusTable.Rows(i).Item("UserUpdate"))

    End Function

    ''' <summary>
    ''' Checks run in order: quantity, discount, price, status, then unit divisibility, with the
    ''' first failure stopping the save. The discount is sent as a fraction, so 15 is sent as 0.15.
    ''' The required date and time are combined through cmbDate.InPutValues.
    ''' </summary>
    Private Sub updateAckDetails()

        Try

            If Not WholeNumber(txtOrderQty) Then Exit Sub
            If Not verifyDecimalPercentage.valid(txtDiscountPercentage.Text) Then Exit Sub
            Dim txt1 As String = txtUnitPrice.Text
            Dim d2 As Decimal
            If Not verifyDecimal.valid(txt1, d2) Then Exit Sub
            If validateStatusUpdate(CInt(cmbStatus3.SelectedValue)) = False Then


                MessageBox.Show("Invalid Status", Me.Title, MessageBoxButton.OK)
                Exit Sub

            End If

            Dim retnID As Integer

            Dim OrderQuantityPick As Integer = System.Convert.ToInt32(txtOrderQty.Text)
            ' The quantity must divide evenly by the unit multiple; for example 24 passes with a
            ' multiple of 12 and 25 is refused.
            If Not IsDivisible(OrderQuantityPick, ds.Tables(0).Rows(0).Item("uomMultiple")) Then
                MessageBox.Show(Strings1.UnitQuantityConversionNotDivisible, Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            Cursor = Cursors.Wait

            Dim dv As New glData
            dv.fromDate = cmbDate.InPutValues(DateTimeDateReq.SelectedDate.Value, txtTimeRequired.Text)
            Dim c As ISales = ChannelFactoryS.CreateChannel

            retnID = c.oeAckUpdate(m_RecordID, dv, OrderQuantityPick, _
                                    txtCustomerReference.Text, Convert.ToDecimal(txtUnitPrice.Text), _
                                    Convert.ToDecimal(txtDiscountPercentage.Text) / 100, _
                                    txtDateAck.Text, CInt(cmbDefaultShipMethod.SelectedValue), _
                                    CInt(cmbStatus3.SelectedValue), txtContractNo.Text, CInt(cmbOrderType.SelectedValue), My.Settings.UserID, m_UserS)
            CType(c, IChannel).Close()

            Cursor = Cursors.Arrow

            If retnID = 99 Then
                ' Stores the saved status as the new baseline, so the next update allows it
                ' without checking.
                m_initialStatusID = CInt(cmbStatus3.SelectedValue)
                ds.AcceptChanges()
                ds.AcceptChanges()
                txtCaptionText.Text = Strings1.RecordUpdated

            Else
                txtCaptionText.Text = StringsE.TrnFailedAtServer()

            End If

        Catch ex As Exception

            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(Title), ex, False)

        End Try

    End Sub

    ''' <summary>
    ''' Asks for confirmation, then deletes the line through the service. A return of 99 counts as
    ''' success: the page disables Update and Delete but keeps showing the data.
    ''' </summary>
    Private Sub btnDelete_Click(sender As Object, e As RoutedEventArgs)
        If m_RecordID <= 0 Then Exit Sub
        Try
            Dim outText As String = "Delete Record?"
            ' Stored as text, the result becomes its numeric value, so OK (1) passes the test and
            ' Cancel (2) does nothing.
            Dim retn As String = MessageBox.Show(outText, Me.Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
            If retn = 1 Then


                Cursor = Cursors.Wait

                Dim retnID As Integer

                Dim c As ISales = ChannelFactoryS.CreateChannel

                retnID = c.oeAckDel(m_RecordID, My.Settings.UserID, m_UserS)
                CType(c, IChannel).Close()

                Cursor = Cursors.Arrow

                If retnID = 99 Then
                    ds.AcceptChanges()
                    ds.AcceptChanges()

                    txtCaptionText.Text = Strings1.RecordDeleted

                    btnUpdate.IsEnabled = False
                    btnDelete.IsEnabled = False

                    Cursor = Cursors.Arrow

                Else
                    txtCaptionText.Text = StringsE.TrnFailedAtServer
                    Exit Sub
                End If

            End If
        Catch ex As Exception

            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToDelete(Me.Title), ex, False)

        End Try
    End Sub

    ''' <summary>
    ''' Removes the line from its pick list and, on a 99 return, reloads; the reload unlocks the
    ''' toolbar once the line is no longer picked.
    ''' </summary>
    Private Sub chkDePick_Click(sender As Object, e As RoutedEventArgs)

        If m_RecordID <= 0 Then Exit Sub
        Try

            Cursor = Cursors.Wait

            Dim retnID As Integer

            Dim c As IOperations = ChannelFactoryOp.CreateChannel

            retnID = c.PickremoveSalesLineFromPickList(m_RecordID, My.Settings.UserID, m_UserS)
            CType(c, IChannel).Close()

            Cursor = Cursors.Arrow

            If retnID = 99 Then
                getHeader()

                txtCaptionText.Text = Strings1.RecordUpdated

            Else
                txtCaptionText.Text = StringsE.TrnFailedAtServer
                Exit Sub
            End If

        Catch ex As Exception

            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(Me.Title), ex, False)

        End Try
    End Sub

    ''' <summary>
    ''' Detaches from the service saved in Page_Loaded, then writes the search history to disk.
    ''' </summary>
    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)

        RemoveHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating
        saveIndexes()

    End Sub
    ''' <summary>
    ''' Uses the same file name that loadOEStat99 reads, so the history carries over to the next
    ''' time the page opens.
    ''' </summary>
    Private Sub saveIndexes()
        Dim dtPath As String = Path.Combine(LocalUserProgramData, Me.Name & "_search.xml")
        saveSearchIndexTable(dtSearchHistory, dtPath)

    End Sub

    ''' <summary>
    ''' Moves the line to the customer picked in the dialog; an account ID of 0 is ignored, and a 99
    ''' return reloads the line under the new account.
    ''' </summary>
    Private Sub btnChangeCustomer_Click(sender As Object, e As RoutedEventArgs)
        Dim window As New AccountIndexDialog(0, -1)
        window.isCustomer = True
        window.Top = (SystemParameters.PrimaryScreenHeight - window.Height) / 2
        window.Left = (SystemParameters.PrimaryScreenWidth - window.Width) / 2

        Dim retn As Boolean? = window.ShowDialog()
        If retn = True Then
            If window.retnAccountID = 0 Then Exit Sub
            Try

                Cursor = Cursors.Wait
                Dim retnID As Integer
                Dim c As ISales = ChannelFactoryS.CreateChannel
                retnID = c.oeAckChgAccount(m_RecordID, window.retnAccountID, My.Settings.UserID, m_UserS)
                CType(c, IChannel).Close()

                Cursor = Cursors.Arrow

                If retnID = 99 Then
                    lf = 0
                    getHeader()
                    lf = 1

                    txtCaptionText.Text = Strings1.RecordUpdated

                    Cursor = Cursors.Arrow

                Else
                    txtCaptionText.Text = StringsE.TrnFailedAtServer

                End If

            Catch ex As Exception

                ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(Me.Title), ex, False)
            End Try

        End If

    End Sub

End Class
