' Builds a new sales quotation on a WPF page. The user enters customer and address details,
' chooses price type, currency, region, tax location and shipping, and adds item lines to the
' in-memory dtLines table, which is bound to the dgp grid. Lines come from typed item numbers, a
' search dialog or a saved template. They are priced through LoadSaleAndContractPrices or a
' price-selection dialog, and unit changes pass through unitConversion. findTotalValue recomputes
' discount, shipping and total after most edits. Form values and lines are restored on load from a
' per-user registry key and an XML file, and are written back on unload. The lf flag is held at 0
' while code fills controls, so selection handlers stay idle.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports System.ServiceModel
Imports mireto
Imports gartara
Imports gartara.serviceDataContracts
Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports pelrirex
Imports cs_functions
Imports Microsoft.VisualBasic

Partial Public Class QuotePage  'create new quotation
    Inherits Page

    ''' <summary>
    ''' Quotation lines, given their columns by tableSchemas. Totals, printing, copying, the XML
    ''' preview file and the confirm dialog all read from this table.
    ''' </summary>
    Dim dtLines As New DataTable("nodata")
    ''' <summary>
    ''' Load flag. It is 0 while the page loads or while code changes combo contents, and 1
    ''' otherwise. Handlers that test it return early at 0, so programmatic changes do not reload
    ''' pages, clear lines or load items.
    ''' </summary>
    Dim lf As Integer
    Dim lp As Integer
    Dim pc As Integer
    ''' <summary>
    ''' Shown in txtQuotationNo until a save returns a real number, and passed to the confirm
    ''' dialog.
    ''' </summary>
    Dim QuotationNo As String = Strings1.StatusPreview()
    Dim dtCurrent As New DataTable
    Dim dtCurrency As New DataTable
    ''' <summary>
    ''' Multiplies base-currency prices and shipping charges into the selected currency.
    ''' setConversionRate resets it to 1 when no currency is selected.
    ''' </summary>
    Dim m_Conversionrate As Decimal
    Dim m_CurrencySymbol As String = My.Settings.CurrencySymbol
    ''' <summary>
    ''' Re-entrancy guard. CommitEdit inside dgp_CellEditEnding raises CellEditEnding again, and
    ''' this flag makes that nested call return at once.
    ''' </summary>
    Dim isManualEditCommit As Boolean

    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        ' KeepAlive is set before navigating to other pages. When the user comes back, the cached
        ' instance keeps its lines and fields, so setup must not run again.
        If KeepAlive = True Then Exit Sub

        Try
            ' Keeps selection handlers quiet while the combos get their sources and their restored
            ' values.
            lf = 0
            ' The schema must exist before readDataFile fills the table and before the grid shows
            ' it.
            tableSchemas()
            statBarSettings()

            ' If a lookup source fails, loading stops here with lf still 0, so the lf-guarded
            ' handlers stay inactive.
            If detailsSectionLoad() = False Then Exit Sub
            loadCurrency()

            txtDiscount.Text = "0"
            ' Restores the last-used form values from a per-user key named after the page.
            ' saveIndexes stores them as strings, and they are parsed back here. If the key does
            ' not exist yet, the defaults set above remain.
            Dim rkApp As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" + Me.Name, True)
            If rkApp IsNot Nothing Then
                txtDiscount.Text = CType(rkApp.GetValue("discount", "0"), String)
                cmbDefaultShipMethod.SelectedValue = Convert.ToInt32(rkApp.GetValue("sm", "0"))
                cmbTaxLocation.SelectedValue = Convert.ToInt32(rkApp.GetValue("tax", "0"))
                cmbPriceType.SelectedValue = Convert.ToInt32(rkApp.GetValue("pricetype", "0"))
                cmbRegion.SelectedValue = Convert.ToInt32(rkApp.GetValue("region", "0"))
                txtNewCustomerName.Text = rkApp.GetValue("customername", "")
                ' Currency is stored and restored as a list position, while the other combos use
                ' their ID values.
                cmbCurrency.SelectedIndex = Convert.ToInt32(rkApp.GetValue("currency", 0))

                txtContact.Text = rkApp.GetValue("contact", "")
                txtTelNo.Text = rkApp.GetValue("telno", "")
                txtAddLine1.Text = rkApp.GetValue("line1", "")
                txtAddLine2.Text = rkApp.GetValue("line2", "")
                txtAddLine3.Text = rkApp.GetValue("line3", "")
                txtPostCode.Text = rkApp.GetValue("postcode", "")
                txteMail.Text = rkApp.GetValue("email", "")
                txtCountry.Text = rkApp.GetValue("country", "")
                rkApp.Close()
            End If

            loadOEStat99()
            load_template_index()
            txtQuotationNo.Text = QuotationNo
            ' From here on handlers respond. setConversionRate then picks up the restored currency
            ' before the saved lines are shown.
            lf = 1

            setConversionRate()

            Dim tab1 As TabItem = CType(TabControl1.SelectedItem, TabItem)
            loadPage(tab1.Name)
            ' Saved lines are read after the rate is set. findTotalValue then stamps each line
            ' with the current currency symbol and shows the totals.
            readDataFile()
            findTotalValue()
            txtCaptionText.Text = cmbPriceType.Text
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try
    End Sub
    Private Sub statBarSettings()
    End Sub
    Private Sub mnuExit_Click(sender As Object, e As RoutedEventArgs)
        Application.Current.Shutdown()
    End Sub
    Private Sub mnuAdminHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub mnuAdminAbout_Click(sender As Object, e As RoutedEventArgs)
        Dim ab As New frmAbout
        ab.Show()
    End Sub

    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub getHelpFile()
        Dim fn As New ManualWindow(UserManual.SalesIndex, WindowTitle)
        fn.WindowStartupLocation = WindowStartupLocation.CenterScreen
        fn.Show()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
        Dim e1 As New SalesQuotationsPage
        ns.Navigate(e1)
    End Sub

    ''' <summary>
    ''' Reads into the existing table rather than a new one, so the dgp binding stays intact. The
    ''' file is written with its schema by saveData. If the file is missing, the table stays empty.
    ''' </summary>
    Private Sub readDataFile()
        Try
            If My.Computer.FileSystem.FileExists(filepaths.LocalUserProgramData + "\" + Me.Name + ".xml") Then
                dtLines.Clear()
                dtLines.ReadXml(filepaths.LocalUserProgramData + "\" + Name + ".xml")
                Dim c As Integer = dtLines.Rows.Count
                setLineEditTextPositions()
            End If
        Catch ex As Exception
            Dim msge As String = Title + ", Error  - unable to read saved preview file"
            ErrorLog.WriteMsg(msge, ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Refills the item-entry history from the text file written by saveIndexes, one item number
    ''' per line, most recent first.
    ''' </summary>
    Private Sub loadOEStat99()
        Try
            If My.Computer.FileSystem.FileExists(filepaths.LocalUserProgramData + "\" + Me.Name + "_items_index99.txt") Then
                Dim sr As New IO.StreamReader(filepaths.LocalUserProgramData + "\" + Me.Name + "_items_index99.txt", True)
                Do While sr.Peek() <> -1
                    cmbNewItem.Items.Add(sr.ReadLine())
                Loop
                sr.Close()
            End If

        Catch ex As Exception
            Dim msge As String = Title + " , Error  - Unable to read saved values "
            ErrorLog.WriteMsg(msge, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the sales service for template quotation headers and closes the channel after the call.
    ''' Each entry's value is QuotationID, which loadTemplate passes to getQuoteLines. An empty
    ''' result marks the combo yellow.
    ''' </summary>
    Private Sub load_template_index()
        Try
            Dim gl As New glData
            gl.fromDate = Now
            gl.tillDate = Now
            Dim mySalesF As ISales = ChannelFactoryS.CreateChannel()
            cmbTemplate.SelectedValuePath = "QuotationID"
            cmbTemplate.ItemsSource = mySalesF.QuotationHdrs(gl, ReportEnums.Quotations.Templates, -99, 0, My.Settings.UserID, m_UserS).DefaultView
            CType(mySalesF, IClientChannel).Close()
            If cmbTemplate.Items.Count = 0 Then
                cmbTemplate.Background = Brushes.Yellow
                cmbTemplate.ToolTip = "no templates found"
                Exit Sub
            End If
            cmbTemplate.Background = Brushes.White
            cmbTemplate.ToolTip = "templates index"
        Catch ex As Exception
            Dim msg As String = Title + " , Error  - unable load index "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
    End Sub

    Private Sub TabControl1_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' SelectionChanged is a routed event that bubbles. The child combo and grid handlers mark
        ' it handled so it does not travel further up to ancestors.
        If lf = 0 Then Exit Sub
        TabControl1.Focus()
        Dim tab1 As TabItem = CType(TabControl1.SelectedItem, TabItem)
        loadPage(tab1.Name)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Only the preview tab does anything: it clears the item entry box and focuses it. lf is
    ''' dropped to 0 meanwhile, so the text change cannot load an item through verifyandLoad.
    ''' </summary>
    Private Sub loadPage(tabname As String)
        If lf = 0 Then Exit Sub
        If tabname = "TabPageNewCustomerSetup" Then  'load Account
            'nothing at present
        ElseIf tabname = "TabPageOrderPreview" Then

            lf = 0
            cmbNewItem.Text = ""
            cmbNewItem.Focus()
            lf = 1
        End If

    End Sub

    Private Sub cmbPriceType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim drv As DataRowView = CType(CType(e.Source, ComboBox).SelectedItem, DataRowView)
        ' The caption shows the second column of the selected price-type row.
        txtCaptionText.Text = drv(1).ToString
        e.Handled = True
    End Sub
    Private Sub cmbSelectionRequired_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim cmb As ComboBox = CType(e.Source, ComboBox)
        cmbValidate(cmb, True)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Designed for chaining. It returns False when nothing is selected, and otherwise passes the
    ''' incoming result through, so one earlier failure stays False. Example: bv True with no
    ''' currency gives False, and a later valid combo returns that False unchanged. Each invalid
    ''' combo is still highlighted.
    ''' </summary>
    Private Function cmbValidate(cmb As ComboBox, validate As Boolean) As Boolean
        If cmb.SelectedIndex < 0 Then
            cmb.Background = Brushes.Yellow
            cmb.ToolTip = "selection required"
            Return False
        End If
        cmb.Background = Brushes.White
        cmb.ToolTip = Nothing
        Return validate
    End Function

    Private Sub runNavigateCurrencyPageMouseUp(sender As Object, e As MouseButtonEventArgs)
        Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
        Dim slp As New CurrencyPage
        ns.Navigate(slp)
    End Sub

    Public Sub cmbCurrency_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        setConversionRate()
        ' Existing line prices are in the old currency, so a currency change empties the lines.
        ' The totals then show zero in the new symbol.
        dtLines.Clear()
        findTotalValue()
        e.Handled = True
    End Sub
    Private Sub cmbDefaultShipMethod_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        findTotalValue()
        e.Handled = True
    End Sub

    Private Sub loadCurrency()
        ' Works on a copy of the cached currency table, so changes here cannot reach the shared
        ' cache. Rows are later read by the combo's SelectedIndex, which relies on the view
        ' staying unsorted and unfiltered.
        dtCurrency = AttributeCache.Currency.Copy()

        cmbCurrency.SelectedValuePath = "CurrencyID"
        cmbCurrency.DisplayMemberPath = "Currency"

        cmbCurrency.ItemsSource = dtCurrency.DefaultView

        If My.Settings.CurrencyID > 0 Then
            cmbCurrency.SelectedValue = My.Settings.CurrencyID
        End If
        findTotalValue()

    End Sub
    Private Sub setConversionRate()
        ' Defaults first, so a cleared currency falls back to rate 1 and the configured symbol.
        m_Conversionrate = 1
        m_CurrencySymbol = My.Settings.CurrencySymbol
        If cmbCurrency.SelectedIndex >= 0 Then
            m_Conversionrate = dtCurrency.Rows.Item(cmbCurrency.SelectedIndex).Item("ConversionRate")
            m_CurrencySymbol = dtCurrency.Rows.Item(cmbCurrency.SelectedIndex).Item("CurrencySymbol")
        End If
    End Sub

    ''' <summary>
    ''' Binds the price type, region, tax location and ship method combos to cached lookup tables.
    ''' Each failure is logged and returns False, which makes Page_Loaded stop.
    ''' </summary>
    Private Function detailsSectionLoad() As Boolean
        Try
            cmbPriceType.SelectedValuePath = "TypeID"
            cmbPriceType.DisplayMemberPath = "Type"
            cmbPriceType.ItemsSource = AttributeCache.CustomerAttributes.Tables(0).DefaultView

            cmbRegion.SelectedValuePath = "RegionID"
            cmbRegion.DisplayMemberPath = "Region"
            cmbRegion.ItemsSource = AttributeCache.CustomerAttributes.Tables(2).DefaultView
        Catch ex As Exception
            Dim msg As String = Title + " , Error  - unable to load customer attributes "
            ErrorLog.WriteMsg(msg, ex, False)
            Return False
        End Try

        Try
            cmbTaxLocation.SelectedValuePath = "LocationCodeID"
            cmbTaxLocation.ItemsSource = AttributeCache.TaxLocations.DefaultView

        Catch ex As Exception
            Dim msg As String = Title + " , Error  - unable load tax locations "
            ErrorLog.WriteMsg(msg, ex, False)
            Return False
        End Try

        Try
            cmbDefaultShipMethod.SelectedValuePath = "ShipMethodID"
            ' findTotalValue reads StdCharge from ShipMethods by this combo's index, so both must
            ' list rows in the same order.
            cmbDefaultShipMethod.ItemsSource = Functions1.ShipMethods.DefaultView

        Catch ex As Exception
            Dim msg As String = Title + " , Error  - unable load ship methds "
            ErrorLog.WriteMsg(msg, ex, False)
            Return False
        End Try

        Return True
    End Function

    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        stdprint()
    End Sub

    ''' <summary>
    ''' Prints a copy of the lines without the internal columns. The header carries the customer
    ''' name and quotation number, and the sub-header text is the totals line from setSubHeader1.
    ''' </summary>
    Private Sub stdprint()
        Dim pd As New PrintGrids
        pd.SourceTable = getPreviewTableForCopy()
        pd.PrintDatatable(Title, "Customer: " + txtNewCustomerName.Text + "  -  " + txtQuotationNo.Text, txtStock.Text, txtCaptionText.Text, False, True)

    End Sub

    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        Clipboard.SetDataObject(TableToString(getPreviewTableForCopy(), True), True)
    End Sub

    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        stdexcel()
    End Sub

    Private Sub stdexcel()
        Dim tab1 As TabItem = CType(TabControl1.SelectedItem, TabItem)
        ' Export only runs when the preview tab is the one showing.
        If tab1.Name = "TabPageOrderPreview" Then
            Dim excel As New ExcelPrintData
            excel.CopyToExcel(getPreviewTableForCopy, "")
        End If
    End Sub

    Private Function getPreviewTableForCopy() As DataTable
        Dim tbl As New DataTable
        ' Hiding columns on a copy leaves the bound grid's columns untouched. The hidden mapping
        ' marks discount, symbol, unit id and multiple so output built from the copy can leave
        ' them out.
        tbl = dtLines.Copy()
        tbl.Columns("ItemDiscount").ColumnMapping = System.Data.MappingType.Hidden
        tbl.Columns("CurrencySymbol").ColumnMapping = System.Data.MappingType.Hidden
        tbl.Columns("uomID").ColumnMapping = System.Data.MappingType.Hidden
        tbl.Columns("uomMultiple").ColumnMapping = System.Data.MappingType.Hidden
        Return tbl
    End Function

    Private Sub runNavigateSalesIndexPageMouseUp(sender As Object, e As MouseButtonEventArgs)
        ' Customer lookup dialog, centred on the primary screen. The name is copied back only when
        ' a positive account id is returned.
        Dim salesIndex As New AccountIndexDialog(txtNewCustomerName.Text, -1)
        salesIndex.isCustomer = True
        salesIndex.Top = (SystemParameters.PrimaryScreenHeight - salesIndex.Height) / 2
        salesIndex.Left = (SystemParameters.PrimaryScreenWidth - salesIndex.Width) / 2
        If salesIndex.ShowDialog = True Then
            If salesIndex.retnAccountID > 0 Then
                txtNewCustomerName.Text = salesIndex.retnAccountName
            End If
        End If
    End Sub
    Private Sub btnVerifyAccNameUnique_Click(sender As Object, e As RoutedEventArgs)
        txtNewCustomerName.Background = Brushes.White
        txtNewCustomerName.ToolTip = ""
        ' Green means the service found no existing customer with this name.
        If verifyAccNameNewDB(txtNewCustomerName.Text) = False Then
            txtNewCustomerName.ToolTip = "account name in use"
            txtNewCustomerName.Background = Brushes.Yellow
        Else
            txtNewCustomerName.ToolTip = "account name available"
            txtNewCustomerName.Background = Brushes.LightGreen
        End If
    End Sub

    Private Sub btnUserNameVerify_Click(sender As Object, e As RoutedEventArgs)
        txteMail.Background = Brushes.White
        txteMail.ToolTip = ""
        verifyUserNameDB()
    End Sub
    Private Sub btnSaveQuo_Click(sender As Object, e As RoutedEventArgs)
        Dim bv As Boolean = True

        bv = cmbValidate(cmbPriceType, bv)
        bv = cmbValidate(cmbCurrency, bv)
        bv = cmbValidate(cmbRegion, bv)
        bv = cmbValidate(cmbDefaultShipMethod, bv)
        bv = cmbValidate(cmbTaxLocation, bv)

        If txteMail.Text <> "" Then
            If mireto.EMail.valid(txteMail.Text) = False Then
                txteMail.ToolTip = "email address format incorrect"
                txteMail.Background = Brushes.Yellow
                bv = False
            End If
        End If

        ' An empty discount becomes "0" so it passes the percentage check and the later
        ' Convert.ToDecimal.
        If txtDiscount.Text = "" Then txtDiscount.Text = "0"
        If mireto.verifyDecimalPercentage.valid(txtDiscount.Text) = False Then
            txtDiscount.ToolTip = "Discount must be bewtween 0 and 100"
            txtDiscount.Background = Brushes.Yellow
            bv = False
        End If

        If txtNewCustomerName.Text = "" Then
            txtNewCustomerName.ToolTip = "Customer name must be provided"
            txtNewCustomerName.Background = Brushes.Yellow
            bv = False
        End If

        If txtContact.Text = "" Then
            txtContact.ToolTip = "Customer contact must be provided"
            txtContact.Background = Brushes.Yellow
            bv = False
        End If

        If txtTelNo.Text = "" Then
            txtTelNo.ToolTip = "Customer tel no must be provided"
            txtTelNo.Background = Brushes.Yellow
            bv = False
        End If
        Dim bvAddLine3 As Boolean = True
        If txtAddLine1.Text = "" Then
            txtAddLine1.ToolTip = "Street must be defined."
            txtAddLine1.Background = Brushes.Yellow
            bv = False
        End If
        If txtAddLine2.Text = "" Then
            txtAddLine2.ToolTip = "City /Town must be defined."
            txtAddLine2.Background = Brushes.Yellow
            bv = False

        End If


        ' Placed after the field checks, so their highlights show even when the save stops here
        ' for lack of lines. It also comes before the service calls below.
        If dtLines.Rows.Count = 0 Then
            MessageBox.Show("No items have been specified", "Save Quote Details", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        ' The service name check runs even when earlier fields failed, so that highlight also
        ' appears.
        If verifyAccNameNewDB(txtNewCustomerName.Text) = False Then
            txtNewCustomerName.ToolTip = "account name is in use"
            txtNewCustomerName.Background = Brushes.Yellow
            bv = False
        End If

        If txteMail.Text <> "" Then
            If verifyUserNameDB() = False Then bv = False
        End If

        If bv = True Then
            ' The dialog receives the header values and a copy of the lines, so its changes cannot
            ' alter the page's own table.
            Dim s As New QuotationConfirmDialog(True, txtContact.Text, txtTelNo.Text, txteMail.Text, txtAddLine1.Text, txtAddLine2.Text, txtAddLine3.Text, txtPostCode.Text, txtCountry.Text, Convert.ToDecimal(txtDiscount.Text), cmbRegion.SelectedValue, cmbPriceType.SelectedValue, cmbTaxLocation.SelectedValue)
            s.Top = (SystemParameters.PrimaryScreenHeight - s.Height) / 2
            s.Left = (SystemParameters.PrimaryScreenWidth - s.Width) / 2
            s.CustomerName = txtNewCustomerName.Text
            s.ShipMethodID = cmbDefaultShipMethod.SelectedValue
            s.taxLocCodeID = cmbTaxLocation.SelectedValue
            s.CurrencyID = cmbCurrency.SelectedValue
            s.currencySymbol = dtCurrency.Rows.Item(cmbCurrency.SelectedIndex).Item("CurrencySymbol")
            s.conversionRate = m_Conversionrate
            s.QuotationNo = QuotationNo
            s.m_dtLines = dtLines.Copy
            s.ShowDialog()

            If s.DialogResult = True Then
                ' After an accepted dialog, a disabled print-all button is taken as the sign the
                ' quotation was stored. The returned number is then shown and Save is disabled, so
                ' the same preview is not saved twice from this page.
                If s.btnPrintAll.IsEnabled = False Then
                    txtQuotationNo.Text = s.QuotationNo.ToString()
                    txtCaptionText.Text = Strings1.TransactionSaved()
                    btnSaveQuo.IsEnabled = False
                End If
            End If

            ' Clears the highlights left by the checks above. Address fields keep theirs until
            ' edited.
            txteMail.ToolTip = Nothing
            txtNewCustomerName.Background = Brushes.White
            txtDiscount.Background = Brushes.White
            txteMail.Background = Brushes.White
            txtContact.Background = Brushes.White
            txtTelNo.Background = Brushes.White
        End If
    End Sub

    ''' <summary>
    ''' True means no customer row matched the name. An empty result is treated as available.
    ''' </summary>
    Private Function verifyAccNameNewDB(str As String) As Boolean
        Dim dt As New DataTable
        Dim mySalesF As ISales = ChannelFactoryS.CreateChannel()
        dt = mySalesF.CustomerNameVerify(str, My.Settings.UserID, m_UserS)
        CType(mySalesF, IClientChannel).Close()
        If dt.Rows.Count > 0 Then
            Return False
        End If
        Return True

    End Function

    ''' <summary>
    ''' Checks whether the email is already a customer username. The tooltip names the first
    ''' matching account and its id, and the result colours the field.
    ''' </summary>
    Private Function verifyUserNameDB() As Boolean
        Dim dt As New DataTable
        Dim mySalesF As ISales = ChannelFactoryS.CreateChannel()
        dt = mySalesF.CustomerUserNameVerify(txteMail.Text, My.Settings.UserID, m_UserS)
        CType(mySalesF, IClientChannel).Close()
        If dt.Rows.Count > 0 Then
            txteMail.ToolTip = "email exists as username with: " + dt.Rows.Item(0).Item("AccountName") + " (" + dt.Rows.Item(0).Item("AccountID").ToString + ")"
            txteMail.Background = Brushes.Yellow
            Return False
        End If
        txteMail.Background = Brushes.LightGreen
        txteMail.ToolTip = "email available "
        Return True
    End Function
    ''' <summary>
    ''' Clears earlier row errors, then flags quantities that are not whole numbers and prices that
    ''' are not decimals. It copies the header discount into each line. AcceptChanges commits the
    ''' values, but the column errors remain, so HasErrors still reports them.
    ''' </summary>
    Private Function validateEntries() As Boolean

        Try
            If txtDiscount.Text = "" Then txtDiscount.Text = "0"
            Dim drv As DataRow
            For Each drv In dtLines.Rows
                drv.ClearErrors()
                If isWholeNumber.valid(drv("Quantity")) = False Then
                    drv.SetColumnError("Quantity", "Qty must be a whole number ")
                End If
                Dim str As String = drv("UnitPrice").ToString.Trim
                Dim vw As Decimal = 0
                If verifyDecimal.valid(str, vw) = False Then
                    drv.SetColumnError("UnitPrice", "UnitPrice Must be a value")
                End If
                If verifyDecimalPercentage.valid(txtDiscount.Text) = True Then drv("ItemDiscount") = Convert.ToDecimal(txtDiscount.Text) Else drv("ItemDiscount") = 0
            Next drv
            dtLines.AcceptChanges()
            If dtLines.HasErrors = True Then
                MessageBox.Show("Errors must be cleared before preview can be saved.", Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Return False
            End If

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToValidate(Title), ex, False)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Clearing columns first lets the schema be rebuilt without duplicating columns. ItemDiscount
    ''' defaults to 0 so rows added without it still hold a number.
    ''' </summary>
    Private Sub tableSchemas()

        'preview lines
        dtLines.Columns.Clear()
        dtLines.MinimumCapacity = 10
        dtLines.Columns.Add("PriceType", GetType(String))
        dtLines.Columns.Add("ItemNumber", GetType(String))
        dtLines.Columns.Add("Description", GetType(String))
        dtLines.Columns.Add("Quantity", GetType(Integer))
        dtLines.Columns.Add("UnitPrice", GetType(Decimal))
        dtLines.Columns.Add("Unit", GetType(String))
        dtLines.Columns.Add("ItemDiscount", GetType(Decimal)).DefaultValue = 0
        dtLines.Columns.Add("CurrencySymbol", GetType(String))
        dtLines.Columns.Add("uomID", GetType(Integer))
        dtLines.Columns.Add("uomMultiple", GetType(Decimal))
        dgp.ItemsSource = dtLines.DefaultView

    End Sub

    Private Sub btnTemplateIndex_Click(sender As Object, e As RoutedEventArgs)
        ' Keeps this instance, and its lines, alive while the template index page is open.
        KeepAlive = True
        Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
        Dim templatesPage As New TemplateIndexPage(ReportEnums.Quotations.Templates)
        ns.Navigate(templatesPage)
    End Sub

    Private Sub btnGo_Click(sender As Object, e As RoutedEventArgs)
        If cmbNewItem.Text = "" Then Exit Sub
        verifyandLoad(cmbNewItem.Text, True)
    End Sub

    ''' <summary>
    ''' Returns an empty table on failure, so loadTemplate simply loops zero times.
    ''' </summary>
    Private Function getQuoteLines(QuoteID As Integer) As DataTable
        Dim dt As New DataTable
        Try
            Dim mySalesF As ISales = ChannelFactoryS.CreateChannel()
            dt = mySalesF.QuotationItemsLoad(QuoteID, My.Settings.UserID, m_UserS)
            CType(mySalesF, IClientChannel).Close()
        Catch ex As Exception
            Dim msg As String = Title + " , Error  - unable to load Quotation Details "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
        Return dt
    End Function

    Private Sub btnFindItem_click(sender As Object, e As RoutedEventArgs)
        ' A Windows Forms search dialog. It is disposed here once its result has been read.
        Dim s As New frmInvSearch1
        s.ShowDialog()
        If s.DialogResult = Forms.DialogResult.OK Then
            verifyandLoad(s.findItem, True)
        End If
        s.Dispose()
        cmbNewItem.Focus()
    End Sub
    Private Sub btnRefreshPreview_Click(sender As Object, e As RoutedEventArgs)
        findTotalValue()
    End Sub
    Private Sub dgp_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        setLineEditTextPositions()
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Commits the whole row so the edited cell value is in dtLines before findTotalValue reads it.
    ''' The flag stops the commit's own CellEditEnding from recursing.
    ''' </summary>
    Private Sub dgp_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs)
        If isManualEditCommit = True Then Exit Sub
        isManualEditCommit = True
        Dim grid As DataGrid = CType(sender, DataGrid)
        grid.CommitEdit(DataGridEditingUnit.Row, True)
        isManualEditCommit = False
        findTotalValue()
    End Sub


    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim txt As TextBlock = CType(e.Source, TextBlock)
        txt.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim txt As TextBlock = CType(e.Source, TextBlock)
        txt.TextDecorations = Nothing
    End Sub

    ''' <summary>
    ''' KeepAlive preserves the quotation while the item details page is open. The dark red colour
    ''' marks the link as visited.
    ''' </summary>
    Private Sub MouseUp_HyperLinkItemNumber(sender As Object, e As MouseButtonEventArgs)
        Dim txt As TextBlock = CType(e.Source, TextBlock)

        Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
        KeepAlive = True
        Dim invisearch As New ItemDetailsPage(txt.Text)
        ns.Navigate(invisearch)
        txt.Foreground = Brushes.DarkRed
    End Sub

    Private Sub cmbNewItem_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Choosing a history entry loads that item. The history reshuffle inside verifyandLoad
        ' runs with lf at 0, so the resulting selection change loads nothing.
        If e.AddedItems.Count > 0 Then verifyandLoad(e.AddedItems(0).ToString, True)
        e.Handled = True
    End Sub

    Private Sub refreshEntry_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Or e.Key = Key.Enter Or e.Key = Key.Enter Then
            findTotalValue()
        End If
    End Sub
    Private Sub cmbNewItem_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Or e.Key = Key.Enter Or e.Key = Key.Enter Then
            If cmbNewItem.Text = "" Then Exit Sub
            verifyandLoad(cmbNewItem.Text, True)
            cmbNewItem.Text = ""
            cmbNewItem.Focus()
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Looks up the item number. On manual entry an item already on a line only gains one unit of
    ''' quantity. A new line is added only when exactly one item matches. Template loads return
    ''' False otherwise, so loadTemplate skips that line. Manual entry then moves the text to the
    ''' top of the history and refreshes totals, returning True even when no line was added.
    ''' Example: typing a code with three matches adds nothing but still updates the history.
    ''' </summary>
    Private Function verifyandLoad(ItemNo As String, manualEntry As Boolean) As Boolean
        Try
            If lf = 0 Then Return False
            Dim dt As New DataTable
            ' The search runs before the duplicate check, so a known item still costs a lookup.
            dt = ItemSearch(ItemNo).Copy
            If manualEntry = True Then
                If PreviewAddtoPreviousItem(ItemNo) = True Then Return True
            End If

            If dt.Rows.Count = 1 Then loadNewItem(dt.Rows(0).Item("ItemNumber"), dt.Rows(0).Item("ItemDesc"), dt.Rows(0).Item("Unit"), dt.Rows(0).Item("Discontinued"), manualEntry, dt.Rows(0).Item("uomID"))
            If dt.Rows.Count <> 1 AndAlso manualEntry = False Then Return False

            If manualEntry = True Then
                ' While lf is 0, the history Remove and Insert trigger
                ' cmbNewItem_SelectionChanged, but verifyandLoad returns at once and loads
                ' nothing.
                lf = 0
                removeItemSearchValue(ItemNo)
                cmbNewItem.Items.Insert(0, ItemNo)
                lf = 1
                setLineEditTextPositions()
                findTotalValue()
                cmbNewItem.Focus()
            End If

        Catch ex As Exception
            Dim msge As String = Title + " , Error  - unable to verify item "
            ErrorLog.WriteMsg(msge, ex, False)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Prices the grid's currently selected row, not necessarily the row whose link was clicked.
    ''' </summary>
    Private Sub MouseUp_HyperLinkPriceType(sender As Object, e As MouseButtonEventArgs)
        Dim txt As TextBlock = CType(e.Source, TextBlock)
        Dim drv As DataRowView = CType(dgp.SelectedItem, DataRowView)
        GetItemSalesPrice(drv("ItemNumber"))
        txt.Foreground = Brushes.DarkRed
    End Sub

    Private Sub GetItemSalesPrice(ItemNo As String)
        ' The dialog is given the symbol and rate so it can show prices in the selected currency.
        Dim salesPrice As New soe_item_price_sel_dlg(m_CurrencySymbol, m_Conversionrate, 0, ItemNo)
        salesPrice.Top = (SystemParameters.PrimaryScreenHeight - salesPrice.Height) / 2
        salesPrice.Left = (SystemParameters.PrimaryScreenWidth - salesPrice.Width) / 2
        If salesPrice.ShowDialog() = True Then


            Dim drv As DataRowView = CType(dgp.SelectedItem, DataRowView)
            ' The price below is written only when unitConversion returns True.
            If unitConversion(drv, salesPrice.uomID, salesPrice.uomMultiple, salesPrice.Unit) = False Then Exit Sub
            drv("PriceType") = salesPrice.PriceType
            drv("UnitPrice") = salesPrice.UnitPrice
            ' Example: quantity 3 with MinQty 10 asks to raise it. OK sets 10, and Cancel keeps 3
            ' at the new price.
            If Convert.ToInt32(drv("Quantity")) < salesPrice.MinQty Then
                Dim bqty As Integer = Convert.ToInt32(drv("Quantity"))
                Dim mb As MessageBoxResult = MessageBox.Show("Quantity increase required from " + bqty.ToString + " to " + salesPrice.MinQty.ToString, "Sale Price Adjustment", MessageBoxButton.OKCancel, MessageBoxImage.Question)
                If mb = MessageBoxResult.OK Then
                    drv("Quantity") = salesPrice.MinQty
                End If
            End If
            findTotalValue()
        End If
    End Sub

    ''' <summary>
    ''' Option Compare Text makes this match case-insensitive. Only the first matching line gains
    ''' one unit.
    ''' </summary>
    Private Function PreviewAddtoPreviousItem(itemno As String) As Boolean
        Dim i As Integer
        For i = 0 To dtLines.Rows.Count - 1
            If itemno = dtLines.Rows(i).Item("ItemNumber") Then
                Dim drow As DataRow = dtLines.Rows(i)
                drow("Quantity") += 1
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Builds a line with quantity 1 and price 0 as placeholders, inserts it at the top and selects
    ''' it. applyDefaultLineSalesPrice acts on the selected row, and loadTemplate on Rows(0), so
    ''' both depend on this insert position.
    ''' </summary>
    Private Function loadNewItem(ItemNo As String, NewItemDesc As String, UnitDesc As String, discontinued As Boolean, ManualEntry As Boolean, uomID As Integer) As Boolean
        If ManualEntry = True Then
            If PreviewAddtoPreviousItem(ItemNo) = True Then Return True
        End If
        Try
            Dim rowP As System.Data.DataRow = dtLines.NewRow
            rowP("uomID") = uomID
            rowP("uomMultiple") = 1
            rowP("ItemNumber") = ItemNo
            rowP("Description") = NewItemDesc
            rowP("Unit") = UnitDesc
            If discontinued = True Then
                ' Discontinued items are marked by wrapping the description in asterisks.
                rowP("Description") = "*" + rowP("Description") + "*"
            End If
            rowP("Quantity") = 1
            rowP("UnitPrice") = 0

            If verifyDecimalPercentage.valid(txtDiscount.Text) = True Then rowP("ItemDiscount") = Convert.ToDecimal(txtDiscount.Text) Else rowP("ItemDiscount") = 0
            dtLines.Rows.InsertAt(rowP, 0)
            ' Selecting index 0 reaches the new row only while the grid shows rows in table order.
            dgp.SelectedIndex = 0
            If ManualEntry = True Then
                Dim drv As DataRowView = CType(dgp.SelectedItem, DataRowView)
                applyDefaultLineSalesPrice(drv, True)
            End If

        Catch ex As Exception
            Dim msg As String = Title + " , Error  - unable to load Item Preview data "
            ErrorLog.WriteMsg(msg, ex, False)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Recurses until no copy of the text remains, so every duplicate is removed before
    ''' verifyandLoad reinserts one at the top.
    ''' </summary>
    Private Function removeItemSearchValue(searchStr As String) As Boolean
        If cmbNewItem.Items.Contains(searchStr) Then
            cmbNewItem.Items.Remove(searchStr)
            removeItemSearchValue(searchStr)
        End If
        Return True
    End Function

    Private Sub btnLoadTemplateGo_Click(sender As Object, e As RoutedEventArgs)
        loadTemplate()
    End Sub
    Private Sub cmbTemplate_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        loadTemplate()
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Loads each template line through verifyandLoad on the non-manual path, which adds a fresh
    ''' line without default pricing or history changes. It then overwrites that line with the
    ''' template's values.
    ''' </summary>
    Private Sub loadTemplate()

        Try
            If cmbTemplate.SelectedIndex < 0 Then Exit Sub
            Cursor = Input.Cursors.Wait
            Dim dt As New DataTable

            dt = getQuoteLines(cmbTemplate.SelectedValue)
            Dim i As Integer
            For i = 0 To dt.Rows.Count - 1
                If verifyandLoad(dt.Rows(i).Item("ItemNumber"), False) = True Then
                    dtLines.Rows(0)("Quantity") = dt.Rows(i).Item("Quantity")
                    ' Template prices are converted to the current currency. Example: 10 at rate
                    ' 1.2 becomes 12.
                    dtLines.Rows(0)("UnitPrice") = dt.Rows(i).Item("UnitPrice") * m_Conversionrate
                    ' The template discount is scaled by 100 for display, so a stored 0.05 becomes
                    ' 5.
                    dtLines.Rows(0)("ItemDiscount") = dt.Rows(i).Item("ItemDiscount") * 100
                    dtLines.Rows(0)("PriceType") = "Template"
                    dtLines.Rows(0)("Unit") = dt.Rows(i).Item("Unit")
                    dtLines.Rows(0)("uomID") = dt.Rows(i).Item("uomID")
                    dtLines.Rows(0)("uomMultiple") = dt.Rows(i).Item("uomMultiple")
                End If
            Next
            dtLines.AcceptChanges()
            findTotalValue()
            Cursor = Input.Cursors.Arrow

        Catch ex As Exception
            Dim msg As String = Title + " , Error  - unable to load template items "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
    End Sub

    Private Sub setLineEditTextPositions()


        Dim i As Integer = dgp.SelectedIndex
        ' The label is one-based. With no selection, SelectedIndex is -1, which shows "Row 0 of
        ' n".
        lblRowPreview.Text = "Row " + (i + 1).ToString + " of " + dtLines.Rows.Count.ToString


    End Sub


    Private Sub btnPreviousPreview_Click(sender As Object, e As RoutedEventArgs)
        If dgp.Items.Count > 0 Then
            If dgp.SelectedIndex >= 1 Then
                dgp.SelectedIndex -= 1
            End If
        End If
    End Sub

    Private Sub btnNextPreview_Click(sender As Object, e As EventArgs)
        MovePreviewNext()
    End Sub
    Private Sub MovePreviewNext()
        If dgp.Items.Count > 0 Then
            If dgp.SelectedIndex < dgp.Items.Count - 1 Then
                dgp.SelectedIndex += 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' After a delete, the previous row is selected, or the first row when the first was removed.
    ''' Example: deleting index 2 selects index 1.
    ''' </summary>
    Private Sub btnRemovePreview_Click(sender As Object, e As RoutedEventArgs)
        Dim i As Integer = dgp.SelectedIndex
        If i < 0 Then
            MessageBox.Show(Strings1.MsgNoRecordSelected, Title, MessageBoxButton.OK)
            Exit Sub
        End If
        Dim drv As DataRowView = CType(dgp.SelectedItem, DataRowView)
        drv.Delete()
        dtLines.AcceptChanges()
        findTotalValue()
        If i > 0 Then i -= 1
        If dgp.Items.Count > 0 Then dgp.SelectedIndex = i
    End Sub

    ''' <summary>
    ''' KeyDown runs before the pressed key changes the text, so this check and the totals use the
    ''' contents before this key.
    ''' </summary>
    Private Sub txtDiscount_KeyDown(sender As Object, e As KeyEventArgs)
        If txtDiscount.Text = "" Then txtDiscount.Text = "0"
        txtDiscount.Background = Brushes.White
        If verifyDecimalPercentage.valid(txtDiscount.Text) = False Then
            txtDiscount.ToolTip = "Discount must be between 0 and 100"
            txtDiscount.Background = Brushes.Yellow
        End If
        findTotalValue()
    End Sub

    ''' <summary>
    ''' Stamps every line with the current symbol and sums quantity × price. A valid discount
    ''' percentage is then taken off, and the converted standard shipping charge is added. Example:
    ''' 2×10 + 1×5 = 25, 10% gives 2.5 off, net 22.5, shipping 4 at rate 1.5 adds 6, total 28.5. If
    ''' an exception occurs, it is logged and the value accumulated so far is returned.
    ''' </summary>
    Private Function findTotalValue() As Decimal
        Dim TotalValue As Decimal = 0
        Try
            Dim n As Integer
            Dim discount As Decimal = 0
            Dim netV As Decimal
            For n = 0 To dtLines.Rows.Count - 1
                dtLines.Rows(n)("CurrencySymbol") = m_CurrencySymbol
                TotalValue += dtLines.Rows(n)("Quantity") * dtLines.Rows(n)("UnitPrice")
            Next

            ' An invalid discount is ignored rather than stopping the total.
            If verifyDecimalPercentage.valid(txtDiscount.Text) = True Then discount = (TotalValue * Convert.ToDecimal(txtDiscount.Text)) / 100
            TotalValue = TotalValue - discount


            If cmbDefaultShipMethod.SelectedIndex >= 0 Then
                netV = ShipMethods.Rows(cmbDefaultShipMethod.SelectedIndex).Item("StdCharge") * m_Conversionrate
            Else
                netV = 0
            End If
            ' The sub-header receives the net value before shipping, and setSubHeader1 adds
            ' shipping itself for its Total figure.
            setSubHeader1(dtCurrency.Rows.Item(cmbCurrency.SelectedIndex).Item("CurrencySymbol"), discount, TotalValue, netV)
            TotalValue += netV
            ' The caption is reset to "Preview", replacing the price-type text or the saved
            ' message.
            txtCaptionText.Text = "Preview"
        Catch ex As Exception
            Dim msge As String = Title + " , Error  - unable to find preview order value"
            ErrorLog.WriteMsg(msge, ex, False)
        End Try
        Return TotalValue
    End Function
    ''' <summary>
    ''' Rebuilds the totals line as styled runs: discount, net after discount, shipping, and net
    ''' plus shipping as the total, each formatted to two decimals.
    ''' </summary>
    Private Sub setSubHeader1(currencySymbol As String, discount As Decimal, tV As Decimal, shipCharge As Decimal)
        txtStock.Inlines.Clear()
        Dim lbl1 As New Run("Discount: ")
        lbl1.FontStyle = FontStyles.Italic
        Dim val1 As New Run(currencySymbol + discount.ToString("N2"))
        val1.Foreground = Brushes.DarkBlue

        Dim lbl2 As New Run("     Net value: ")
        lbl2.FontStyle = FontStyles.Italic
        Dim val2 As New Run(currencySymbol + tV.ToString("N2"))
        val2.Foreground = Brushes.DarkBlue

        Dim lbl3a As New Run("     Standard Shipping: ")
        lbl3a.FontStyle = FontStyles.Italic
        Dim val3a As New Run(currencySymbol + shipCharge.ToString("N2"))
        val3a.Foreground = Brushes.DarkBlue

        Dim lbl3 As New Run("     Total: ")
        lbl3.FontStyle = FontStyles.Normal
        Dim val3 As New Run(currencySymbol + Convert.ToDecimal(tV + shipCharge).ToString("N2"))
        val3.Foreground = Brushes.DarkBlue
        txtStock.Inlines.Add(lbl1)
        txtStock.Inlines.Add(val1)
        txtStock.Inlines.Add(lbl2)
        txtStock.Inlines.Add(val2)
        txtStock.Inlines.Add(lbl3a)
        txtStock.Inlines.Add(val3a)
        txtStock.Inlines.Add(lbl3)
        txtStock.Inlines.Add(val3)

    End Sub
    Private Sub btnClearAll_Click(sender As Object, e As RoutedEventArgs)
        ' Only the lines are emptied. The customer fields and the item history stay.
        dtLines.Clear()
        setLineEditTextPositions()
        findTotalValue()
    End Sub

    Private Sub bntModifyItemSalesPrice_Click(sender As Object, e As RoutedEventArgs)
        Dim i As Integer = dgp.SelectedIndex
        If i < 0 Then
            MessageBox.Show(Strings1.MsgNoRecordSelected, Title, MessageBoxButton.OK)
            Exit Sub
        End If
        Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
        ' Keeps the current quotation alive while the item's sale prices page is open.
        KeepAlive = True
        Dim drv As DataRowView = CType(dgp.SelectedItem, DataRowView)
        Dim em1 As New ItemSalePricesPage(drv("ItemNumber"), "sales")
        ns.Navigate(em1)
    End Sub

    Private Sub bntViewCatalog_Click(sender As Object, e As RoutedEventArgs)
        Dim i As Integer = dgp.SelectedIndex
        If i < 0 Then
            MessageBox.Show(Strings1.MsgNoRecordSelected, Title, MessageBoxButton.OK)
            Exit Sub
        End If
        Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
        KeepAlive = True
        Dim priceType As Integer
        ' Price type 0 is passed when none is selected.
        If cmbPriceType.SelectedIndex >= 0 Then priceType = cmbPriceType.SelectedValue
        Dim drv As DataRowView = CType(dgp.SelectedItem, DataRowView)
        Dim em1 As New ItemCatalogPage(drv("ItemNumber"), priceType)
        ns.Navigate(em1)
    End Sub

    Private Sub btnGetItemDefaultSalePrices_Click(sender As Object, e As RoutedEventArgs)
        Dim i As Integer = dgp.SelectedIndex
        If i < 0 Then
            MessageBox.Show(Strings1.MsgNoRecordSelected, Title, MessageBoxButton.OK)
            Exit Sub
        End If
        Dim drv As DataRowView = CType(dgp.SelectedItem, DataRowView)
        GetItemSalesPrice(drv("ItemNumber").ToString)
        findTotalValue()
    End Sub
    ''' <summary>
    ''' Walks a view of the lines and selects each row in the grid as it goes, so any prompt refers
    ''' to the row being priced. onLoad False keeps quantities unless a minimum forces a change.
    ''' </summary>
    Private Sub btnGetItemDefaultSalePricesAll_Click(sender As Object, e As RoutedEventArgs)
        Dim dv As New DataView(dtLines)
        Dim iCount As Integer
        For Each drv As DataRowView In dv
            dgp.SelectedIndex = iCount
            applyDefaultLineSalesPrice(drv, False)
            iCount += 1
        Next
        findTotalValue()
    End Sub

    ''' <summary>
    ''' Fetches the item's sale and contract prices and picks a row by price type and quantity. A
    ''' negative index marks the line "missing" with price 0. Unit conversion runs first, so a
    ''' declined conversion leaves the price untouched. The chosen price is converted and rounded to
    ''' 4 places, for example 9.99 × 0.85 = 8.4915.
    ''' </summary>
    Private Sub applyDefaultLineSalesPrice(ByRef drv As DataRowView, onLoad As Boolean)

        Dim aTable As DataTable = LoadSaleAndContractPrices(0, drv("ItemNumber").ToString)

        If verifyDecimalPercentage.valid(txtDiscount.Text) = True Then drv("ItemDiscount") = Convert.ToDecimal(txtDiscount.Text) Else drv("ItemDiscount") = 0
        Dim p As Integer = getPriceIndex(aTable, cmbPriceType.SelectedValue, Convert.ToInt32(drv("Quantity")))
        If p >= 0 Then '0 or positive no
            If unitConversion(drv, aTable.Rows(p).Item("uomID"), aTable.Rows(p).Item("uomMultiple"), aTable.Rows(p).Item("Unit")) = False Then Exit Sub
            ' New lines start at the price row's minimum quantity, so they qualify for that price.
            If onLoad = True Then drv("Quantity") = aTable.Rows(p).Item("MinQuantity")
            drv("PriceType") = aTable.Rows(p).Item("PriceType")
            Dim cQty As Integer = Convert.ToInt32(drv("Quantity"))
            If cQty < Convert.ToInt32(aTable.Rows(p).Item("MinQuantity")) Then
                Dim mb As MessageBoxResult = MessageBox.Show("Quantity increase required from " + cQty.ToString + " to " + aTable.Rows(p).Item("MinQuantity").ToString, "Sale Price Adjustment", MessageBoxButton.OKCancel, MessageBoxImage.Question)
                If mb = MessageBoxResult.OK Then
                    drv("Quantity") = aTable.Rows(p).Item("MinQuantity")
                ElseIf mb = MessageBoxResult.Cancel Then
                    ' Cancel reverts the row's pending edit and leaves without setting a price.
                    drv.CancelEdit()
                    Exit Sub
                End If
            End If
            drv("UnitPrice") = Decimal.Round(Convert.ToDecimal(aTable.Rows(p).Item("UnitPrice") * m_Conversionrate), 4)
        Else
            drv("PriceType") = "missing"
            drv("UnitPrice") = 0
        End If

    End Sub
    ''' <summary>
    ''' Applies the unit picked in the row's unit combo to the grid's selected row. It does nothing
    ''' if either row view is missing.
    ''' </summary>
    Private Sub cmbUnit_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim drv As DataRowView = CType(dgp.SelectedItem, DataRowView)
        Dim drv1 As DataRowView = e.AddedItems(0)
        If drv1 Is Nothing Then
            e.Handled = True
            Exit Sub
        End If
        If drv Is Nothing Then
            e.Handled = True
            Exit Sub
        End If
        unitConversion(drv, drv1("uomID"), drv1("uomMultiple"), drv1("uomDescription"))
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Converts quantity when the unit changes. Stock units are quantity × old multiple. If that is
    ''' below the new multiple, the user is asked to set quantity 1. Otherwise stock units are
    ''' divided by the new multiple, and an indivisible result is refused. Example: 24 at multiple 1
    ''' to a multiple of 12 gives 2, 5 asks for 1, and 30 is refused. The price is reset to 0
    ''' because it applied to the old unit. The same unit returns True unchanged.
    ''' </summary>
    Private Function unitConversion(ByRef drv As DataRowView, uomID As Integer, uomMultiple As Decimal, Unit As String) As Boolean
        If drv("uomID") <> uomID Then
            Dim s As Integer = drv("Quantity")
            s = s * drv("uomMultiple")
            If s < uomMultiple Then
                Dim mb As MessageBoxResult = MessageBox.Show("Stock Quantity increase required from " + s.ToString + " to " + uomMultiple.ToString("N2"), "Sale Price Adjustment", MessageBoxButton.OKCancel, MessageBoxImage.Question)
                If mb = MessageBoxResult.OK Then
                    drv("Quantity") = 1
                End If
                If mb = MessageBoxResult.Cancel Then
                    Return False
                End If
            Else
                If isDivisible(s, uomMultiple) = True Then
                    drv("Quantity") = s / CInt(uomMultiple)
                Else
                    MessageBox.Show(Strings1.UnitQuantityConversionNotDivisible, Title, MessageBoxButton.OK, MessageBoxImage.Error)
                    Return False
                End If
            End If
            drv("uomID") = uomID
            drv("Unit") = Unit
            drv("uomMultiple") = uomMultiple
            drv("UnitPrice") = 0
            findTotalValue()
        End If
        Return True
    End Function

    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
        ' Unloaded also fires when navigating away from a kept-alive page, so the state is saved
        ' on every departure, not only at close.
        saveData()
        saveIndexes()
    End Sub

    Private Sub saveData()
        ' WriteSchema stores the column types with the data, so readDataFile can restore typed
        ' columns.
        dtLines.WriteXml(filepaths.LocalUserProgramData + "\" + Name + ".xml", XmlWriteMode.WriteSchema)
        Dim c As Integer = dtLines.Rows.Count
    End Sub
    ''' <summary>
    ''' Writes the form values back to the per-user key, creating the key when it does not exist,
    ''' and then writes the item history. Errors in either part are ignored so unloading continues.
    ''' </summary>
    Private Sub saveIndexes()

        Try
            Dim rkApp As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" + Me.Name, True)
            If rkApp IsNot Nothing Then
                rkApp.SetValue("sm", cmbDefaultShipMethod.SelectedValue.ToString)
                rkApp.SetValue("tax", cmbTaxLocation.SelectedValue.ToString)
                rkApp.SetValue("pricetype", cmbPriceType.SelectedValue.ToString)
                rkApp.SetValue("region", cmbRegion.SelectedValue.ToString)
                rkApp.SetValue("currency", cmbCurrency.SelectedIndex.ToString)
                rkApp.SetValue("discount", txtDiscount.Text)

                rkApp.SetValue("customername", txtNewCustomerName.Text)
                rkApp.SetValue("contact", txtContact.Text)
                rkApp.SetValue("telno", txtTelNo.Text)
                rkApp.SetValue("line1", txtAddLine1.Text)
                rkApp.SetValue("line2", txtAddLine2.Text)
                rkApp.SetValue("line3", txtAddLine3.Text)
                rkApp.SetValue("postcode", txtPostCode.Text)
                rkApp.SetValue("email", txteMail.Text)
                rkApp.SetValue("country", txtCountry.Text)
                rkApp.Close()
            Else
                Dim rkSoft As RegistryKey = Registry.CurrentUser.OpenSubKey("Software", True)
                Dim rkParamo As RegistryKey = rkSoft.CreateSubKey("Beltevex")
                Dim rkApp1 As RegistryKey = rkParamo.CreateSubKey(Me.Name)

                rkApp1.SetValue("sm", cmbDefaultShipMethod.SelectedValue.ToString)
                rkApp1.SetValue("tax", cmbTaxLocation.SelectedValue.ToString)
                rkApp1.SetValue("pricetype", cmbPriceType.SelectedValue.ToString)
                rkApp1.SetValue("region", cmbRegion.SelectedValue.ToString)
                rkApp1.SetValue("currency", cmbCurrency.SelectedIndex.ToString)
                rkApp1.SetValue("discount", txtDiscount.Text)

                rkApp1.SetValue("customername", txtNewCustomerName.Text)
                rkApp1.SetValue("contact", txtContact.Text)
                rkApp1.SetValue("telno", txtTelNo.Text)
                rkApp1.SetValue("line1", txtAddLine1.Text)
                rkApp1.SetValue("line2", txtAddLine2.Text)
                rkApp1.SetValue("line3", txtAddLine3.Text)
                rkApp1.SetValue("postcode", txtPostCode.Text)
                rkApp1.SetValue("email", txteMail.Text)
                rkApp1.SetValue("country", txtCountry.Text)

                rkApp1.Close()
            End If
        Catch ex As Exception
        End Try
        Try
            ' At most 12 entries are written, most recent first. Blank entries are skipped but
            ' still counted, so 12 entries with one blank write 11 lines.
            If cmbNewItem.Items.Count > 0 Then
                Dim sw As New IO.StreamWriter(filepaths.LocalUserProgramData + "\" + Me.Name + "_items_index99.txt", False)
                Dim str As String
                Dim ic As Integer
                For Each str In cmbNewItem.Items
                    If Not str = "" Then sw.WriteLine(str)
                    ic += 1
                    If ic = 12 Then Exit For
                Next
                sw.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
