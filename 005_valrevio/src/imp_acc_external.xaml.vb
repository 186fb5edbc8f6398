' Previews, validates and imports new customer or supplier accounts, with the ledger code passed
' to the constructor ("SL" for customers, "PL" for suppliers) choosing the columns, attribute
' lists and import service. Rows collect in the DataTable dtImport from a typed name, a two- or
' four-field CSV file or an Excel worksheet. A WinForms DataGridView bound to that table shows
' them, and validate fills blanks, applies the defaults chosen in the combo boxes and marks column
' errors. Saving reruns validate, checks the default control and equity accounts when opening
' balances sum above zero, and sends the whole table to the service. Unloading writes the table to
' XML and the combo selections to the registry, and loading reads both back; Option Compare Text
' makes every string = and <> test in this file case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Data.OleDb
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports pelrirex
Imports mireto
Imports gartara

Partial Public Class ImportAccountsPage

    Private dtCodes As New System.Data.DataTable
    ''' <summary>
    ''' Copy of the customer or supplier attribute set; its tables 0, 1 and 2 feed the type, status
    ''' and region combo boxes by position.
    ''' </summary>
    Private dsDetails As New System.Data.DataSet
    Private lf As Integer
    Private lp As Integer
    Private pc As Integer
    ''' <summary>
    ''' Holds every previewed row and is rebuilt by tableSchema. Its AccountName column is unique,
    ''' so a repeated name throws on insert except while BeginLoadData has suspended constraints.
    ''' </summary>
    Private dtImport As New System.Data.DataTable("nodata")
    Private dtAddressTypes As New DataTable
    ''' <summary>
    ''' Private copy of the currency cache, bound to cmbCurrency so SelectedValue gives a
    ''' CurrencyID.
    ''' </summary>
    Private dtCurrency As New DataTable
    ''' <summary>
    ''' Copy of the tax locations. NewItemEntry and validate index it with cmbTaxCode.SelectedIndex,
    ''' so its row order must match the order of the cache view bound to that combo.
    ''' </summary>
    Private dtTaxLocation As New DataTable
    ''' <summary>
    ''' Sum of the opening balances that parsed in the last validate run; btnImportSave_Click checks
    ''' default ledger accounts only when this is above zero.
    ''' </summary>
    Private balanceTotal As Decimal
    ''' <summary>
    ''' Set by validateAccountDefaults and passed to the import service together with
    ''' EquityAccountID; when no check runs they keep their previous values, starting at zero.
    ''' </summary>
    Private ControlAccountID As Integer
    Private EquityAccountID As Integer
    Private m_Ledger As String = String.Empty
    ''' <summary>
    ''' Order matters: the attribute and tax lists must load first because tableSchema fills the
    ''' Code combo column from dtTaxLocation, and readData can only load saved rows into the schema
    ''' tableSchema has just built. If the lists fail to load, the page stops before any table
    ''' exists.
    ''' </summary>
    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)

        statBarSettings()

        Try
            If detailsSectionLoad() = False Then
                Return
            End If

            tableSchema()
            readData()
            lf = 1
            reset()
            e.Handled = True
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
        End Try

    End Sub
    ''' <summary>
    ''' Ledger is expected to be "SL" or "PL". Any other value leaves dsDetails without tables, so
    ''' detailsSectionLoad fails on Tables(0) and Page_Loaded stops early.
    ''' </summary>
    Public Sub New(Ledger As String)
        InitializeComponent()
        m_Ledger = Ledger
    End Sub
    Private Sub statBarSettings()
        ' getEntityType gives the customer or supplier header, so the title reads, for example,
        ' "<Customer header> Records Import".
        Title = getEntityType() & " Records Import"

        WindowTitle = getEntityType() & " Records Import"

    End Sub
    Private Sub btnHelp_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub getHelpFile()

        ' Opens the manual as a separate, non-modal window at the inventory index, centred on the
        ' screen.
        Dim newPage = New ManualWindow(UserManual.InventoryIndex, WindowTitle)

        newPage.WindowStartupLocation = WindowStartupLocation.CenterScreen
        newPage.Show()
    End Sub
    Private Sub btnOK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Goes back through the navigation journal when it has an entry; otherwise it opens a
        ' fresh dashboard page.
        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            NavigationService.GetNavigationService(Me).Navigate(New DashboardPage)
        End If

    End Sub
    ''' <summary>
    ''' Returns 2 for "PL" and 3 for "SL". Any other ledger falls through without a Return, so the
    ''' Integer function gives its default of 0.
    ''' </summary>
    Private Function getSourceID() As Integer

        If m_Ledger = "PL" Then
            Return 2

        ElseIf m_Ledger = "SL" Then
            Return 3

        End If

    End Function
    Private Function getEntityType() As String

        Dim entity = ""

        If m_Ledger = "PL" Then
            entity = Strings1.EntityHeaderSupplier()

        ElseIf m_Ledger = "SL" Then
            entity = Strings1.EntityHeaderCustomer()

        End If
        Return entity

    End Function
    ''' <summary>
    ''' Reads the rows saved by saveData from LocalUserProgramData\&lt;page
    ''' Name&gt;_&lt;ledger&gt;.xml. A missing file leaves the table empty, and a read error is
    ''' logged without stopping the page load.
    ''' </summary>
    Private Sub readData()
        Try
            dtImport.Clear()

            If My.Computer.FileSystem.FileExists(filepaths.LocalUserProgramData & "\" &
               Me.Name & "_" & m_Ledger & ".xml") Then

                dtImport.ReadXml(filepaths.LocalUserProgramData & "\" &
                Me.Name & "_" & m_Ledger & ".xml")
            End If

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToReadSavedIndexFile(Me.Title), ex, False)
        End Try
    End Sub
    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        stdexcel()
    End Sub
    Private Sub stdexcel()

        Dim xls As New ExcelPrintData
        xls.CopyToExcel(dtImport, "")
    End Sub
    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)

        ' Passing True for copy keeps the table text on the clipboard after the application exits.
        Forms.Clipboard.SetDataObject(TableToString(dtImport, True), True)

    End Sub
    Private Sub dgvImport_DataError(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles dgvImport.DataError
        ' data error is generated when address index is out of range due to datalock on combobox
        e.Cancel = True
    End Sub
    Private Sub cmbSelectionRequired_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        ' Checks the combo box that raised the event, so the required-selection marking updates as
        ' soon as the choice changes.
        Dim cmb As ComboBox = e.Source
        ControlValidations.cmbSelected(cmb)
        e.Handled = True

    End Sub
    ''' <summary>
    ''' Returns False only when the attribute, tax-location or ship-method lists fail to bind, and
    ''' Page_Loaded then stops. A currency or saved-settings failure still returns True. The
    ''' registry read runs after loadCurrency, so a saved currency index replaces the My.Settings
    ''' currency preset.
    ''' </summary>
    Private Function detailsSectionLoad() As Boolean

        Try
            ' Only the customer ledger makes the copy-address checkbox visible here. For
            ' suppliers, its visibility is whatever the markup sets, and only its caption changes.
            If m_Ledger = "SL" Then
                chkCopyInvoiceAddress.Visibility = Visibility.Visible
                dsDetails = AttributeCache.CustomerAttributes.Copy
            ElseIf m_Ledger = "PL" Then
                chkCopyInvoiceAddress.Content = "Copy Invoice to all Address Types"
                dsDetails = AttributeCache.SupplierAttributes.Copy
            End If
            cmbType.SelectedValuePath = "TypeID"
            cmbType.DisplayMemberPath = "Type"
            cmbType.ItemsSource = dsDetails.Tables(0).DefaultView

            cmbStatus.SelectedValuePath = "StatusID"
            cmbStatus.DisplayMemberPath = "Status"
            cmbStatus.ItemsSource = dsDetails.Tables(1).DefaultView

            cmbRegion.SelectedValuePath = "RegionID"
            cmbRegion.DisplayMemberPath = "Region"
            cmbRegion.ItemsSource = dsDetails.Tables(2).DefaultView
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title, "Attributes"), ex, False)
            Return False
        End Try

        Try
            ' The combo is bound to the shared cache view, while later lookups by index go through
            ' the private copy dtTaxLocation.
            cmbTaxCode.SelectedValuePath = "LocationCodeID"
            cmbTaxCode.ItemsSource = AttributeCache.TaxLocations.DefaultView
            dtTaxLocation = AttributeCache.TaxLocations.Copy
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title, "Tax Locations"), ex, False)
            Return False
        End Try
        Try
            cmbDefaultShipMethod.SelectedValuePath = "ShipMethodID"
            cmbDefaultShipMethod.DisplayMemberPath = "ShipMethod"
            cmbDefaultShipMethod.ItemsSource = ShipMethods.DefaultView()
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title, "Ship Methods"), ex, False)
            Return False
        End Try

        loadCurrency()

        Try

            ' Key name is the page Name followed by the ledger code, the same key saveIndexes
            ' writes. Values are stored as strings, so Convert parses them back. An absent value
            ' defaults to 0, which gives index 0 and an unchecked copy box; an absent credit limit
            ' gives "0".
            Using rk As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & m_Ledger, True)
            If rk IsNot Nothing Then
                cmbType.SelectedIndex = Convert.ToInt32(rk.GetValue("type", 0))
                cmbStatus.SelectedIndex = Convert.ToInt32(rk.GetValue("status", 0))
                cmbRegion.SelectedIndex = Convert.ToInt32(rk.GetValue("region", 0))
                cmbTaxCode.SelectedIndex = Convert.ToInt32(rk.GetValue("tax", 0))
                cmbDefaultShipMethod.SelectedIndex = Convert.ToInt32(rk.GetValue("ship", 0))
                cmbCurrency.SelectedIndex = Convert.ToInt32(rk.GetValue("currency", 0))
                chkCopyInvoiceAddress.IsChecked = Convert.ToBoolean(rk.GetValue("copyaddress", 0))
                txtCreditLimit.Text = rk.GetValue("creditlimit", "0").ToString
            End If
            End Using
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title, "Settings"), ex, False)
        End Try

        Return True

    End Function
    ''' <summary>
    ''' Selects the user's saved currency by CurrencyID value rather than by position, and only when
    ''' that setting is above zero.
    ''' </summary>
    Private Sub loadCurrency()
        dtCurrency = AttributeCache.Currency.Copy
        cmbCurrency.SelectedValuePath = "CurrencyID"
        cmbCurrency.DisplayMemberPath = "Currency"
        cmbCurrency.ItemsSource = dtCurrency.DefaultView
        If My.Settings.CurrencyID > 0 Then
            cmbCurrency.SelectedValue = My.Settings.CurrencyID
        End If

    End Sub
    Private Sub runNavigateAttributesCurrencyPageMouseUp(sender As Object, e As MouseButtonEventArgs)
        ' KeepAlive keeps this page instance in the journal while the user edits attributes.
        ' Coming back raises Loaded again, which reloads the lists and rebuilds the table from the
        ' XML that Unloaded wrote. The label turns dark red to mark the list as possibly changed.
        Me.KeepAlive = True
        NavigationService.GetNavigationService(Me).Navigate(New CurrencyPage)
        lblCurrency.Foreground = System.Windows.Media.Brushes.DarkRed
        e.Handled = True
    End Sub
    Private Sub runNavigateAttributesPageMouseUp(sender As Object, e As MouseButtonEventArgs)
        ' Same KeepAlive round trip as the currency link, this time to the attribute settings page
        ' for regions.
        Me.KeepAlive = True
        NavigationService.GetNavigationService(Me).Navigate(New AttributeSettingsPage)
        lblRegion.Foreground = System.Windows.Media.Brushes.DarkRed
        e.Handled = True
    End Sub
    Private Sub runNavigateAttributesShippingPageMouseUp(sender As Object, e As MouseButtonEventArgs)
        ' Ship methods are edited on the same attribute settings page as regions; only the
        ' highlighted label differs.
        Me.KeepAlive = True
        NavigationService.GetNavigationService(Me).Navigate(New AttributeSettingsPage)
        lblShipping.Foreground = System.Windows.Media.Brushes.DarkRed
        e.Handled = True
    End Sub
    Private Sub runNavigateAttributesTaxMainPageMouseUp(sender As Object, e As MouseButtonEventArgs)
        ' Same round trip to the tax code page; the tax-location label is highlighted.
        Me.KeepAlive = True
        NavigationService.GetNavigationService(Me).Navigate(New TaxCodePage)
        lblTaxLocation.Foreground = System.Windows.Media.Brushes.DarkRed
        e.Handled = True
    End Sub
    Private Sub txtCreditLimit_KeyUp(sender As Object, e As KeyEventArgs)
        ' Any key clears a previous error highlight, but the decimal check runs only when Enter is
        ' pressed.
        Me.txtCreditLimit.Background = System.Windows.Media.Brushes.White
        If e.Key = Key.Enter Then
            ControlValidations.DecimalValidate(txtCreditLimit)
        End If

    End Sub
    ''' <summary>
    ''' Rebuilds dtImport and the grid columns for the current ledger. Column order matters because
    ''' the CSV import fills rows by position: two fields map to AccountName and OpeningBal, and
    ''' four fields add UserName and Password. Hidden columns hold IDs that validate fills. They are
    ''' left out of the Excel template and get no grid column, because AutoGenerateColumns is off.
    ''' </summary>
    Private Sub tableSchema()

        ' Rows, then constraints, then columns are cleared so the table can be reshaped for the
        ' ledger without the old unique constraint.
        dtImport.Clear()
        dtImport.Constraints.Clear()
        dtImport.Columns.Clear()

        ' populate data control mapping 
        dtImport.Columns.Add("AccountName", GetType(String)).Unique = True
        dtImport.Columns.Add("OpeningBal", GetType(System.Decimal))
        dtImport.Columns.Add("UserName", GetType(String))
        dtImport.Columns.Add("Password", GetType(String))
        dtImport.Columns.Add("TaxNo", GetType(String))
        dtImport.Columns.Add("TaxLocation", GetType(String))
        dtImport.Columns.Add("Street", GetType(String))
        dtImport.Columns.Add("Town", GetType(String))
        dtImport.Columns.Add("State", GetType(String))
        dtImport.Columns.Add("Zip", GetType(String))
        dtImport.Columns.Add("Country", GetType(String))
        dtImport.Columns.Add("Tel", GetType(String))
        dtImport.Columns.Add("EMail", GetType(String))
        dtImport.Columns.Add("Contact", GetType(String))
        dtImport.Columns.Add("Limit", GetType(Decimal))

        dtImport.Columns.Add("AdrTypeID", GetType(Int32))

        ' Ship-to columns exist only for customers. validate and setErrorStatus test m_Ledger
        ' before touching them, because a supplier table has no such columns.
        If m_Ledger = "SL" Then
            dtImport.Columns.Add("ShipToStreet", GetType(String))
            dtImport.Columns.Add("ShipToTown", GetType(String))
            dtImport.Columns.Add("ShipToState", GetType(String))
            dtImport.Columns.Add("ShipToZip", GetType(String))
            dtImport.Columns.Add("ShipToCountry", GetType(String))
            dtImport.Columns.Add("ShipToTel", GetType(String))
            dtImport.Columns.Add("ShipToEMail", GetType(String))
            dtImport.Columns.Add("ShipToContact", GetType(String))
            dtImport.Columns.Add("AdrShipTypeID", GetType(Int32))
            dtImport.Columns("AdrShipTypeID").ColumnMapping = System.Data.MappingType.Hidden
        End If

        dtImport.Columns.Add("TypeID", GetType(Int32))
        dtImport.Columns.Add("StatusID", GetType(Int32))
        dtImport.Columns.Add("RegionID", GetType(Int32))
        dtImport.Columns.Add("ShipMethodID", GetType(Int32))
        dtImport.Columns.Add("LocCodeID", GetType(Int32))
        dtImport.Columns.Add("CurrencyID", GetType(Int32))
        dtImport.Columns.Add("AccountID", GetType(String))

        dtImport.Columns("CurrencyID").ColumnMapping = System.Data.MappingType.Hidden
        dtImport.Columns("AccountID").ColumnMapping = System.Data.MappingType.Hidden
        dtImport.Columns("TypeID").ColumnMapping = System.Data.MappingType.Hidden
        dtImport.Columns("StatusID").ColumnMapping = System.Data.MappingType.Hidden
        dtImport.Columns("RegionID").ColumnMapping = System.Data.MappingType.Hidden
        dtImport.Columns("ShipMethodID").ColumnMapping = System.Data.MappingType.Hidden
        dtImport.Columns("LocCodeID").ColumnMapping = System.Data.MappingType.Hidden
        dtImport.Columns("AdrTypeID").ColumnMapping = System.Data.MappingType.Hidden
        dtImport.Columns("Limit").ColumnMapping = System.Data.MappingType.Hidden

        With dgvImport


            .Columns.Clear()
            .EditMode = Forms.DataGridViewEditMode.EditOnEnter
            .BorderStyle = Forms.BorderStyle.None
            .SelectionMode = Forms.DataGridViewSelectionMode.FullRowSelect
            .ScrollBars = Forms.ScrollBars.Both
            .AllowUserToDeleteRows = False
            .AllowUserToAddRows = False
            .RowsDefaultCellStyle.BackColor = System.Drawing.Color.White
            .AlternatingRowsDefaultCellStyle.BackColor = System.Drawing.Color.AliceBlue
            .AlternatingRowsDefaultCellStyle.ForeColor = System.Drawing.Color.Black
            .BackgroundColor = System.Drawing.SystemColors.Window
            .ForeColor = System.Drawing.Color.Black
            .DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
            .DefaultCellStyle.SelectionBackColor = System.Drawing.Color.LightBlue
            .AutoGenerateColumns = False
            .ReadOnly = False
            .RowHeadersDefaultCellStyle.ForeColor = System.Drawing.Color.Black
            .RowHeadersDefaultCellStyle.BackColor = System.Drawing.Color.Silver
            .RowHeadersDefaultCellStyle.SelectionBackColor = System.Drawing.Color.LightBlue
            .ColumnHeadersDefaultCellStyle.ForeColor = System.Drawing.Color.Black
            .ColumnHeadersDefaultCellStyle.BackColor = System.Drawing.Color.Silver

            Dim AccountName As New Forms.DataGridViewTextBoxColumn
            AccountName.DataPropertyName = "AccountName"
            AccountName.Name = "AccountName"
            AccountName.Width = 165
            AccountName.HeaderText = "AccountName"
            .Columns.Add(AccountName)

            Dim OpeningBal As New Forms.DataGridViewTextBoxColumn
            OpeningBal.DataPropertyName = "OpeningBal"
            OpeningBal.Name = "OpeningBal"

            OpeningBal.DefaultCellStyle.Alignment = Forms.DataGridViewContentAlignment.MiddleRight
            OpeningBal.DefaultCellStyle.Format = "N2"
            OpeningBal.HeaderText = "OpeningBal"
            OpeningBal.Width = 85
            .Columns.Add(OpeningBal)

            Dim UserName As New Forms.DataGridViewTextBoxColumn
            UserName.DataPropertyName = "UserName"
            UserName.Name = "UserName"
            UserName.HeaderText = "UserName"
            UserName.Width = 85
            .Columns.Add(UserName)

            Dim Password As New Forms.DataGridViewTextBoxColumn
            Password.DataPropertyName = "Password"
            Password.Name = "Password"
            Password.HeaderText = "Password"
            Password.Width = 75
            .Columns.Add(Password)

            Dim TaxNo As New Forms.DataGridViewTextBoxColumn
            TaxNo.DataPropertyName = "TaxNo"
            TaxNo.Name = "TaxNo"
            TaxNo.HeaderText = "TaxNo"
            TaxNo.Width = 75
            .Columns.Add(TaxNo)

            ' Combo column for tax codes. Item 0 is the literal "*invalid*", followed by every
            ' LocationCode from dtTaxLocation. DisplayStyle Nothing draws the cell as plain text
            ' until it is edited. A stored code missing from Items raises DataError, which
            ' dgvImport_DataError cancels.
            Dim TaxLocation As New Forms.DataGridViewComboBoxColumn
            TaxLocation.DataPropertyName = "TaxLocation"
            TaxLocation.Name = "TaxLocation"
            TaxLocation.HeaderText = "Code"
            TaxLocation.Width = 85

            TaxLocation.DisplayStyle = Forms.DataGridViewComboBoxDisplayStyle.Nothing
            TaxLocation.Items.Add("*invalid*")
            For i As Integer = 0 To dtTaxLocation.Rows.Count - 1
                TaxLocation.Items.Add(dtTaxLocation.Rows(i)("LocationCode"))
            Next

            .Columns.Add(TaxLocation)

            Dim Street As New Forms.DataGridViewTextBoxColumn
            Street.DataPropertyName = "Street"
            Street.Name = "Street"
            Street.HeaderText = "Street"
            .Columns.Add(Street)

            Dim Town As New Forms.DataGridViewTextBoxColumn
            Town.DataPropertyName = "Town"
            Town.Name = "Town"
            Town.HeaderText = "Town"
            .Columns.Add(Town)

            Dim State As New Forms.DataGridViewTextBoxColumn
            State.DataPropertyName = "State"
            State.Name = "State"
            State.HeaderText = "State"
            .Columns.Add(State)

            Dim Zip As New Forms.DataGridViewTextBoxColumn
            Zip.DataPropertyName = "Zip"
            Zip.Name = "Zip"
            Zip.HeaderText = "Zip"
            .Columns.Add(Zip)

            Dim Country As New Forms.DataGridViewTextBoxColumn
            Country.DataPropertyName = "Country"
            Country.Name = "Country"
            Country.HeaderText = "Country"
            .Columns.Add(Country)

            Dim Tel As New Forms.DataGridViewTextBoxColumn
            Tel.DataPropertyName = "Tel"
            Tel.Name = "Tel"
            Tel.HeaderText = "Tel"
            .Columns.Add(Tel)

            Dim EMail As New Forms.DataGridViewTextBoxColumn
            EMail.DataPropertyName = "EMail"
            EMail.Name = "EMail"
            EMail.HeaderText = "EMail"
            .Columns.Add(EMail)

            Dim Contact As New Forms.DataGridViewTextBoxColumn
            Contact.DataPropertyName = "Contact"
            Contact.Name = "Contact"
            Contact.HeaderText = "Contact"
            .Columns.Add(Contact)

            If m_Ledger = "SL" Then
                Dim ShipToStreet As New Forms.DataGridViewTextBoxColumn
                ShipToStreet.DataPropertyName = "ShipToStreet"
                ShipToStreet.Name = "ShipToStreet"
                ShipToStreet.HeaderText = "ShipToStreet"
                .Columns.Add(ShipToStreet)

                Dim ShipToTown As New Forms.DataGridViewTextBoxColumn
                ShipToTown.DataPropertyName = "ShipToTown"
                ShipToTown.Name = "ShipToTown"
                ShipToTown.HeaderText = "ShipToTown"
                .Columns.Add(ShipToTown)

                Dim ShipToState As New Forms.DataGridViewTextBoxColumn
                ShipToState.DataPropertyName = "ShipToState"
                ShipToState.Name = "ShipToState"
                ShipToState.HeaderText = "ShipToState"
                .Columns.Add(ShipToState)

                Dim ShipToZip As New Forms.DataGridViewTextBoxColumn
                ShipToZip.DataPropertyName = "ShipToZip"
                ShipToZip.Name = "ShipToZip"
                ShipToZip.HeaderText = "ShipToZip"
                .Columns.Add(ShipToZip)

                Dim ShipToCountry As New Forms.DataGridViewTextBoxColumn
                ShipToCountry.DataPropertyName = "ShipToCountry"
                ShipToCountry.Name = "ShipToCountry"
                ShipToCountry.HeaderText = "ShipToCountry"
                .Columns.Add(ShipToCountry)

                Dim ShipToTel As New Forms.DataGridViewTextBoxColumn
                ShipToTel.DataPropertyName = "ShipToTel"
                ShipToTel.Name = "ShipToTel"
                ShipToTel.HeaderText = "ShipToTel"
                .Columns.Add(ShipToTel)

                Dim ShipToEMail As New Forms.DataGridViewTextBoxColumn
                ShipToEMail.DataPropertyName = "ShipToEMail"
                ShipToEMail.Name = "ShipToEMail"
                ShipToEMail.HeaderText = "ShipToEMail"
                .Columns.Add(ShipToEMail)

                Dim ShipToContact As New Forms.DataGridViewTextBoxColumn
                ShipToContact.DataPropertyName = "ShipToContact"
                ShipToContact.Name = "ShipToContact"
                ShipToContact.HeaderText = "ShipToContact"
                .Columns.Add(ShipToContact)
            End If
        End With

        ' Binding after the columns exist lets each grid column attach to its table column through
        ' DataPropertyName.
        dgvImport.DataSource = dtImport
        setErrorStatus()

    End Sub
    ''' <summary>
    ''' Counts rows with errors, plus each tracked column's errors, into the caption. A row counts
    ''' once in errLines however many columns fail. For customers, ShipToEMail errors are added to
    ''' the EMail count. OpeningBal errors count only in errLines. For example, one row with a blank
    ''' name and a bad e-mail gives "Error lines:  1   Column Errors -   Account Name: 1   EMail:
    ''' 1".
    ''' </summary>
    Private Sub setErrorStatus()

        Dim errAccountName As Integer = 0
        Dim errLines As Integer = 0
        Dim errTaxLocation As Integer = 0
        Dim errEMail As Integer = 0
        Dim errUserName As Integer = 0

        For i = 0 To dtImport.Rows.Count - 1
            If dtImport.Rows(i).HasErrors Then
                errLines = errLines + 1
                ' GetColumnError returns an empty string for a column with no error, so the <> ""
                ' test counts only marked columns.
                If dtImport.Rows(i).GetColumnError("AccountName").ToString <> "" Then
                    errAccountName = errAccountName + 1
                End If
                If dtImport.Rows(i).GetColumnError("UserName").ToString <> "" Then
                    errUserName = errUserName + 1
                End If
                If dtImport.Rows(i).GetColumnError("TaxLocation").ToString <> "" Then
                    errTaxLocation = errTaxLocation + 1

                End If
                If dtImport.Rows(i).GetColumnError("EMail").ToString <> "" Then
                    errEMail = errEMail + 1
                End If

                If m_Ledger = "SL" Then
                    If dtImport.Rows(i).GetColumnError("ShipToEMail").ToString <> "" Then
                        errEMail = errEMail + 1
                    End If
                End If
            End If
        Next

        Dim errWarning As String = "   Column Errors -"
        If errAccountName > 0 Then
            errWarning = errWarning & "   Account Name: " & errAccountName.ToString
        End If

        If errTaxLocation > 0 Then
            errWarning = errWarning & "   Tax Location: " & errTaxLocation.ToString
        End If

        If errEMail > 0 Then
            errWarning = errWarning & "   EMail: " & errEMail.ToString
        End If

        If errUserName > 0 Then
            errWarning = errWarning & "   UserName: " & errUserName.ToString
        End If

        txtCaptionErrors.Text = "Error lines:  " & errLines.ToString & errWarning

        ' With no selected row, idx stays -1 and the label reads "Row 0 of N".
        Dim idx As Integer = -1
        If dgvImport.SelectedRows.Count > 0 Then
            idx = dgvImport.SelectedRows(0).Index
        End If
        lblRowImport.Text = "Row " & (idx + 1).ToString & " of " & dtImport.Rows.Count.ToString

    End Sub
    Private Sub dgvImport_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles dgvImport.SelectionChanged
        setErrorStatus()
    End Sub
    Private Sub reset()
        txtCaptionText.Text = "Preview"
        btnImportSave.IsEnabled = True
    End Sub
    ''' <summary>
    ''' Moving CurrentCell in full-row selection mode selects the next row and raises
    ''' SelectionChanged, which refreshes the row label. The bound check stops at the last row.
    ''' </summary>
    Private Sub btnNextImport_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If dgvImport.SelectedRows.Count > 0 Then
            If dgvImport.SelectedRows(0).Index < dgvImport.Rows.Count - 1 Then
                dgvImport.CurrentCell = dgvImport.Rows(dgvImport.CurrentCell.RowIndex + 1).Cells(0)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Mirror of the Next button: it stops at row 0 and otherwise moves the current cell up one
    ''' row.
    ''' </summary>
    Private Sub btnPreviousImport_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If dgvImport.SelectedRows.Count > 0 Then
            If dgvImport.SelectedRows(0).Index > 0 Then
                dgvImport.CurrentCell = dgvImport.Rows(dgvImport.CurrentCell.RowIndex - 1).Cells(0)
            End If
        End If
    End Sub
    Private Sub btnClearAll_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Clears the rows but keeps the schema, then refreshes the counts and re-enables saving.
        dtImport.Clear()
        setErrorStatus()
        reset()
    End Sub
    Private Sub btnRemoveImport_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If dgvImport.SelectedRows.Count = 0 Then
            Return
        End If
        ' Removing the grid row deletes the bound DataRow. AcceptChanges then drops that deleted
        ' row from dtImport.Rows instead of leaving it there marked Deleted.
        dgvImport.Rows.RemoveAt(dgvImport.SelectedRows(0).Index)
        dtImport.AcceptChanges()
        reset()
    End Sub
    Private Sub txtNewItem_Keydown(sender As Object, e As KeyEventArgs)

        ' Enter or Escape adds the typed name as a row and returns focus to the box for the next
        ' entry.
        If e.Key = Key.Escape Or e.Key = Key.Escape Or e.Key = Key.Enter Then
            NewItemEntry()
            txtNewItem.Focus()
            e.Handled = True
        End If

    End Sub
    Private Sub btnGo_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        NewItemEntry()
        txtNewItem.Focus()
    End Sub
    ''' <summary>
    ''' Adds one row at the top of the table and grid, using the default tax code and currency and
    ''' zero balance and limit. All six attribute combos must be selected first. A name already in
    ''' the table breaks the unique AccountName constraint and is logged as "Unable to add record."
    ''' A blank name is accepted here, and validate marks it later.
    ''' </summary>
    Private Sub NewItemEntry()

        Try
            If Not verifyAttributes() Then
                Return
            End If

            Dim dr As DataRow = dtImport.NewRow()
            dr.Item("AccountName") = txtNewItem.Text
            ' Takes the code from the dtTaxLocation row at the combo's index, which depends on
            ' both lists sharing the same order.
            dr.Item("TaxLocation") = dtTaxLocation.Rows(cmbTaxCode.SelectedIndex).Item("LocationCode")
            dr.Item("CurrencyID") = cmbCurrency.SelectedValue   ' this is the datasource value and not necessarily cmbCurrency.SelectedIndex
            dr.Item("OpeningBal") = 0
            dr.Item("Limit") = 0
            dtImport.Rows.InsertAt(dr, 0)
        Catch ex As Exception
            Dim msg As String = "Unable to add record. "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try

    End Sub
    ''' <summary>
    ''' The template header is the non-hidden columns in schema order: the same names the Excel
    ''' import matches and the order the CSV import assumes.
    ''' </summary>
    Private Sub btnTemplateExcel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim xls As New ExcelPrintData
        Dim importColumns As New ArrayList
        For i = 0 To dtImport.Columns.Count - 1
            If dtImport.Columns(i).ColumnMapping <> System.Data.MappingType.Hidden Then
                importColumns.Add(dtImport.Columns(i).ColumnName)
            End If
        Next
        xls.ImportTemplate(importColumns)
    End Sub
    Private Sub btnImportFile_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        Dim sMsg As New cu_admin_import_record_select_dlg

        ' Centres the choice dialog on the primary screen using its own height and width.
        sMsg.Top = (SystemParameters.PrimaryScreenHeight - sMsg.Height) / 2
        sMsg.Left = (SystemParameters.PrimaryScreenWidth - sMsg.Width) / 2

        If m_Ledger = "PL" Then
            sMsg.lblDescriptionLine4.Text = "AccountName,OpeningBal,UserName,Password plus Invoice Address"
        End If

        sMsg.ShowDialog()
        If sMsg.DialogResult = True Then
            ' chk1 selects the two-field CSV, chk2 the four-field CSV and chk4 an Excel worksheet.
            If sMsg.chk1.IsChecked = True Then
                selectfile("csvNameOnly")

            ElseIf sMsg.chk2.IsChecked = True Then
                selectfile("csvInvoice")

            ElseIf sMsg.chk4.IsChecked = True Then

                Dim dlg As New Microsoft.Win32.OpenFileDialog()
                dlg.Filter = "2003 Excel files (*.xls)|*.xls|Excel files (*.xlsx)|*.xlsx|All files (*.*)|*.*"
                dlg.FilterIndex = 2
                If dlg.ShowDialog = True Then

                    Dim MyConnection As OleDbConnection = Nothing
                    Dim MyCommand As OleDbDataAdapter
                    Dim ConStr As String
                    Try
                        ' The ACE provider is the default. A name ending in ".xls" (an EndsWith
                        ' test, which is case-sensitive) switches to the Jet 4.0 provider. HDR=YES
                        ' takes column names from the first sheet row.
                        ConStr = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & dlg.FileName & ";Persist Security Info=False;Extended Properties=""Excel 12.0 Xml;HDR=YES"";"
                        If dlg.FileName.EndsWith(".xls") Then
                            ConStr = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & dlg.FileName & ";Extended Properties=""Excel 8.0;HDR=YES;MAXSCANROWS=16;"";"
                        End If

                        MyConnection = New OleDbConnection(ConStr)
                        ' The worksheet name goes inside brackets with a trailing "$", and any "]"
                        ' is stripped so it cannot close the bracket early. Fill matches sheet
                        ' columns to dtImport columns by name, and under the default
                        ' missing-schema action it adds sheet columns the table lacks.
                        MyCommand = New OleDbDataAdapter("Select * from [" & sMsg.txtWorkSheetName.Text.Replace("]", "") & "$]", MyConnection)

                        MyConnection.Open()
                        MyCommand.Fill(dtImport)
                        MyConnection.Close()

                    Catch ex As Exception
                        ErrorLog.WriteMsg(StringsE.UnableToReadFileForImport(Me.Title), ex, False)
                    Finally
                        If MyConnection IsNot Nothing Then MyConnection.Dispose()
                    End Try

                    ' Runs after a failed read too, so rows added before the failure are still
                    ' checked and marked.
                    validate()
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Reads the whole chosen file and matches each line with a multiline regex. Lines that do not
    ''' fit the pattern are skipped without notice. A first field equal to "AccountName", in any
    ''' case, is taken as the header and skipped. The first opening balance that fails verifyDecimal
    ''' stops the import with a message, and rows already loaded stay in the table.
    ''' </summary>
    Private Sub selectfile(filetype As String)
        Cursor = Windows.Input.Cursors.Wait
        Dim strLine As String

        ' import the name of the customer from csv file
        Try
            If filetype = "csvNameOnly" Then

                Dim dlg As New Microsoft.Win32.OpenFileDialog()
                dlg.Filter = "All files (*.*)|*.*|csv files (*.csv)|*.csv"
                dlg.FilterIndex = 2
                If dlg.ShowDialog = True Then

                    Dim sr As System.IO.StreamReader = New System.IO.StreamReader(dlg.OpenFile)
                    If sr Is Nothing Then
                        Forms.MessageBox.Show("No data loaded ", "Import CSV", Forms.MessageBoxButtons.OK, Forms.MessageBoxIcon.Information)
                        Return
                    End If
                    ' stream read file
                    strLine = sr.ReadToEnd()
                    sr.Close()

                    dtImport.BeginLoadData()

                    Dim regreturn As New Regex("^([^,]+)$")

                    Dim restr As String
                    ' The first field must be non-empty and the second may be empty, with no
                    ' further comma and an optional trailing carriage return. "Acme Ltd,150.00"
                    ' gives groups "Acme Ltd" and "150.00", while "Acme,1,2" does not match.
                    restr = "^([^,\r\n]+),([^,\r\n]*)\r?$"

                    If Regex.Matches(strLine, restr, RegexOptions.Multiline).Count = 0 Then
                        Forms.MessageBox.Show("Data not selected - verify import file matches required columns ", "Import CSV", Forms.MessageBoxButtons.OK, Forms.MessageBoxIcon.Information)
                        Return
                    End If


                    For Each m As Match In Regex.Matches(strLine, restr, RegexOptions.Multiline)
                        If m.Groups(1).Value <> "AccountName" Then
                            Dim ob As String = m.Groups(2).Value
                            Dim obd As Decimal = 0.0
                            If Not verifyDecimal.valid(ob, obd) Then
                                Forms.MessageBox.Show("Opening balance must be a value ", "Import CSV", Forms.MessageBoxButtons.OK, Forms.MessageBoxIcon.Information)
                                Return
                            Else
                                Dim records1 As Object() = {m.Groups(1).Value, m.Groups(2).Value}
                                ' With no primary key on dtImport, LoadDataRow always appends,
                                ' filling columns by position. False leaves the row in the Added
                                ' state.
                                dtImport.LoadDataRow(records1, False)
                            End If
                        End If
                    Next

                    Try

                        ' BeginLoadData suspends constraints, so duplicate AccountName values from
                        ' the file are only checked here, and a failed check is logged.
                        dtImport.EndLoadData()

                    Catch ex As Exception
                        ErrorLog.WriteMsg(StringsE.UnableToReadFileForImport(Me.Title), ex, False)
                    End Try

                End If

            ElseIf filetype = "csvInvoice" Then

                Dim dlg As New Microsoft.Win32.OpenFileDialog()
                dlg.Filter = "All files (*.*)|*.*|csv files (*.csv)|*.csv"
                dlg.FilterIndex = 2
                If dlg.ShowDialog = True Then

                    Dim sr As System.IO.StreamReader = New System.IO.StreamReader(dlg.OpenFile)
                    If sr Is Nothing Then
                        Forms.MessageBox.Show("No data loaded ", "Import CSV", Forms.MessageBoxButtons.OK, Forms.MessageBoxIcon.Information)
                        Return
                    End If
                    ' stream read file
                    strLine = sr.ReadToEnd()
                    sr.Close()

                    dtImport.BeginLoadData()

                    Dim regreturn As New Regex("^([^,]+)$")

                    Dim restr As String
                    ' Four fields, only the first required. "Acme Ltd,0,acmeuser,secret1" loads
                    ' AccountName, OpeningBal, UserName and Password in that order.
                    restr = "^([^,\r\n]+),([^,\r\n]*),([^,\r\n]*),([^,\r\n]*)\r?$"

                    If Regex.Matches(strLine, restr, RegexOptions.Multiline).Count = 0 Then
                        Forms.MessageBox.Show("Data not selected - verify import file matches required columns ", "Import CSV", Forms.MessageBoxButtons.OK, Forms.MessageBoxIcon.Information)
                        Return
                    End If


                    For Each m As Match In Regex.Matches(strLine, restr, RegexOptions.Multiline)
                        If m.Groups(1).Value <> "AccountName" Then
                            Dim ob As String = m.Groups(2).Value
                            Dim obd As Decimal = 0.0
                            If Not verifyDecimal.valid(ob, obd) Then
                                Forms.MessageBox.Show("Opening balance must be a value ", "Import CSV", Forms.MessageBoxButtons.OK, Forms.MessageBoxIcon.Information)
                                Return
                            Else
                                Dim records1 As Object() = {m.Groups(1).Value, m.Groups(2).Value,
                                   m.Groups(3).Value, m.Groups(4).Value}
                                dtImport.LoadDataRow(records1, False)
                            End If
                        End If
                    Next

                    Try

                        dtImport.EndLoadData()

                    Catch ex As Exception
                        ErrorLog.WriteMsg(StringsE.UnableToReadFileForImport(Me.Title), ex, False)
                    End Try

                End If


            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToReadFileForImport(Me.Title), ex, False)
        End Try

    End Sub
    ''' <summary>
    ''' Blanking every tax code makes validate give each row the default code from cmbTaxCode.
    ''' </summary>
    Private Sub btnResetDefault_Click(sender As Object, e As RoutedEventArgs)
        For Each dr As DataRow In dtImport.Rows
            dr.Item("TaxLocation") = ""
        Next
        validate()
    End Sub
    Private Sub btnValidateAll_Click(sender As Object, e As RoutedEventArgs)
        txtCaptionText.Text = Strings1.StatusTransactionStarted()
        validate()
    End Sub
    ''' <summary>
    ''' Each combo is checked separately, with no early exit, so every unselected combo gets its own
    ''' marking before False is returned.
    ''' </summary>
    Private Function verifyAttributes() As Boolean

        Dim ok As Boolean = True

        If Not ControlValidations.cmbSelected(cmbType) Then ok = False
        If Not ControlValidations.cmbSelected(cmbStatus) Then ok = False
        If Not ControlValidations.cmbSelected(cmbRegion) Then ok = False
        If Not ControlValidations.cmbSelected(cmbDefaultShipMethod) Then ok = False
        If Not ControlValidations.cmbSelected(cmbTaxCode) Then ok = False
        If Not ControlValidations.cmbSelected(cmbCurrency) Then ok = False

        verifyAttributes = ok

    End Function
    ''' <summary>
    ''' Fills nulls, applies the combo defaults and credit limit, resolves tax codes, address types
    ''' and the opening-balance total, and marks column errors on each row. It returns False on a
    ''' missing combo selection, on any exception (including a non-numeric credit limit or a failed
    ''' service check), or when any row has errors.
    ''' </summary>
    Private Function validate() As Boolean

        Try

            If Not verifyAttributes() Then
                Return False
            End If

            ' commit changes on first line to ensure null error not raised against first line
            dgvImport.CommitEdit(Forms.DataGridViewDataErrorContexts.Commit)

            ' The view is sorted on LocationCode because DataView.Find searches the sort key; Find
            ' gives -1 when a code is absent.
            Dim dv As New DataView(dtTaxLocation)
            dv.Sort = "LocationCode"
            Dim dvidx As Integer
            ' Default tax location for rows with no code, taken from the dtTaxLocation row at the
            ' combo's index.
            Dim LocationCodeID As Integer = Convert.ToInt32(dtTaxLocation.Rows(cmbTaxCode.SelectedIndex).Item("LocationCodeID"))
            Dim LocationCode As String = dtTaxLocation.Rows(cmbTaxCode.SelectedIndex).Item("LocationCode").ToString
            Dim dtp As New DataTable

            Cursor = Windows.Input.Cursors.Wait

            balanceTotal = 0.0

            For Each dr As DataRow In dtImport.Rows
                ' Errors from an earlier run are cleared so each run marks only current problems.
                dr.ClearErrors()

                If IsDBNull(dr.Item("AccountName")) Then
                    dr.Item("AccountName") = ""
                End If

                If IsDBNull(dr.Item("TaxLocation")) Then
                    dr.Item("TaxLocation") = ""
                End If

                If IsDBNull(dr.Item("OpeningBal")) Then
                    dr.Item("OpeningBal") = 0
                End If

                ' Every row gets the same limit from the text box. Text that Convert.ToDecimal
                ' cannot parse throws, and validate fails through its catch.
                dr.Item("Limit") = Convert.ToDecimal(txtCreditLimit.Text)

                If IsDBNull(dr.Item("Street")) Then
                    dr.Item("Street") = ""
                End If

                If IsDBNull(dr.Item("Town")) Then
                    dr.Item("Town") = ""
                End If

                If IsDBNull(dr.Item("State")) Then
                    dr.Item("State") = ""
                End If

                If IsDBNull(dr.Item("Zip")) Then
                    dr.Item("Zip") = ""
                End If

                If IsDBNull(dr.Item("Country")) Then
                    dr.Item("Country") = ""
                End If

                If IsDBNull(dr.Item("Tel")) Then
                    dr.Item("Tel") = ""
                End If

                If IsDBNull(dr.Item("EMail")) Then
                    dr.Item("EMail") = ""
                End If

                If IsDBNull(dr.Item("Contact")) Then
                    dr.Item("Contact") = ""
                End If

                If IsDBNull(dr.Item("UserName")) Then
                    dr.Item("UserName") = ""
                End If

                If IsDBNull(dr.Item("Password")) Then
                    dr.Item("Password") = ""
                End If

                If IsDBNull(dr.Item("TaxNo")) Then
                    dr.Item("TaxNo") = ""
                End If

                ' Status, ship method, type, region and currency come from the combos and
                ' overwrite any imported values on every row.
                dr.Item("StatusID") = cmbStatus.SelectedValue
                dr.Item("ShipMethodID") = cmbDefaultShipMethod.SelectedValue
                dr.Item("TypeID") = cmbType.SelectedValue

                ' A blank user name is allowed. One of 1 to 5 characters is marked short. A longer
                ' name is checked first against the server for the ledger, then within the table:
                ' two rows both holding "jsmith01" each count 2 matches and each get "preview
                ' duplicate".
                If dr.Item("UserName").ToString.Length > 0 Then

                    If dr.Item("UserName").ToString.Length < 6 Then
                        dr.SetColumnError("UserName", "Minimum 6 characters")
                    Else
                        If m_Ledger = "SL" Then

                            If CustomerUserNameVerify(dr.Item("UserName").ToString).Rows.Count > 0 Then
                                dr.SetColumnError("UserName", "duplicate")
                            Else
                                Dim targetUserName As String = dr.Item("UserName").ToString
                                Dim results = From order In dtImport Where order.Field(Of String)("UserName") = _
                                targetUserName Select New With {.UserName = order.Field(Of String)("UserName")}
                                If results.Count > 1 Then
                                    dr.SetColumnError("UserName", "preview duplicate")
                                End If
                            End If

                        ElseIf m_Ledger = "PL" Then
                            If SupplierUserNameVerify(dr.Item("UserName").ToString).Rows.Count > 0 Then
                                dr.SetColumnError("UserName", "duplicate")
                            Else
                                Dim targetUserName As String = dr.Item("UserName").ToString
                                Dim results = From order In dtImport Where order.Field(Of String)("UserName") = _
                                targetUserName Select New With {.UserName = order.Field(Of String)("UserName")}
                                If results.Count > 1 Then
                                    dr.SetColumnError("UserName", "preview duplicate")
                                End If
                            End If

                        End If
                    End If
                End If

                If dr.Item("AccountName").ToString.Length = 0 Then
                    dr.SetColumnError("AccountName", "blank")
                End If

                ' Runs after the blank check and can replace its message with "duplicate" when the
                ' server already holds the name.
                If Not verifyAccNameNewDB(dr.Item("AccountName").ToString) Then
                    dr.SetColumnError("AccountName", "duplicate")
                End If

                dr.Item("RegionID") = cmbRegion.SelectedValue

                dr.Item("CurrencyID") = cmbCurrency.SelectedValue   ' this is the datasource value and not necessarily cmbCurrency.SelectedIndex

                ' A blank code takes the default code and ID. Otherwise the code is looked up, and
                ' an unknown code is marked "not defined" with LocCodeID 0.
                If dr.Item("TaxLocation").ToString = "" Then
                    dr.Item("TaxLocation") = LocationCode
                    dr.Item("LocCodeID") = LocationCodeID
                Else
                    dvidx = dv.Find(dr.Item("TaxLocation"))
                    If dvidx < 0 Then
                        dr.SetColumnError("TaxLocation", "not defined")
                        dr.Item("LocCodeID") = 0
                    Else
                        dr.Item("LocCodeID") = dv(dvidx).Item("LocationCodeID")
                    End If
                End If

                If IsDBNull(dr.Item("Street")) Then
                    dr.Item("Street") = ""
                End If

                If IsDBNull(dr.Item("Town")) Then
                    dr.Item("Town") = ""
                End If

                ' The invoice address counts (type 1) only when both street and town are
                ' non-empty; otherwise AdrTypeID is 0.
                If dr.Item("Street").ToString <> "" And dr.Item("Town").ToString <> "" Then
                    dr.Item("AdrTypeID") = 1
                Else
                    dr.Item("AdrTypeID") = 0
                End If

                ' The stored balance is re-parsed from its text form, and only parsable values
                ' join the total. Balances 100, -40 and 25 give 85, so saving checks the default
                ' accounts; 100 and -100 give 0, and no check runs.
                Dim txtOpeningBalance As String = dr.Item("OpeningBal").ToString
                Dim decOpeningBalance As Decimal = 0.0


                If Not verifyDecimal.valid(txtOpeningBalance, decOpeningBalance) Then
                    dr.SetColumnError("OpeningBal", "Entry must be a value")
                Else
                    balanceTotal = Convert.ToDecimal(dr.Item("OpeningBal")) + balanceTotal
                End If

                ' DataTable column lookup falls back to a case-insensitive match, so "Email"
                ' reaches the EMail column that setErrorStatus counts.
                If Not EMail.valid(dr.Item("Email").ToString) Then
                    dr.SetColumnError("Email", "invalid format")
                End If

                If m_Ledger = "SL" Then

                    If IsDBNull(dr.Item("ShipToStreet")) Then
                        dr.Item("ShipToStreet") = ""
                    End If

                    If IsDBNull(dr.Item("ShipToTown")) Then
                        dr.Item("ShipToTown") = ""
                    End If

                    If IsDBNull(dr.Item("ShipToState")) Then
                        dr.Item("ShipToState") = ""
                    End If

                    If IsDBNull(dr.Item("ShipToZip")) Then
                        dr.Item("ShipToZip") = ""
                    End If

                    If IsDBNull(dr.Item("ShipToCountry")) Then
                        dr.Item("ShipToCountry") = ""
                    End If

                    If IsDBNull(dr.Item("ShipToTel")) Then
                        dr.Item("ShipToTel") = ""
                    End If

                    If IsDBNull(dr.Item("ShipToEMail")) Then
                        dr.Item("ShipToEMail") = ""
                    End If

                    If IsDBNull(dr.Item("ShipToContact")) Then
                        dr.Item("ShipToContact") = ""
                    End If

                    ' With copying on and a usable invoice address, the invoice fields are copied
                    ' to the ship-to fields with the shipping address type. The ship-to e-mail is
                    ' not checked again, since it is the invoice e-mail checked above.
                    If chkCopyInvoiceAddress.IsChecked Then
                        If Convert.ToInt32(dr.Item("AdrTypeID")) > 0 Then
                            dr.Item("AdrShipTypeID") = ReportEnums.AddressTypes.Shipping_Address
                            dr.Item("ShipToStreet") = dr.Item("Street")
                            dr.Item("ShipToTown") = dr.Item("Town")
                            dr.Item("ShipToState") = dr.Item("State")
                            dr.Item("ShipToZip") = dr.Item("Zip")
                            dr.Item("ShipToCountry") = dr.Item("Country")
                            dr.Item("ShipToTel") = dr.Item("Tel")
                            dr.Item("ShipToEMail") = dr.Item("EMail")
                            dr.Item("ShipToContact") = dr.Item("Contact")
                        Else
                            dr.Item("AdrShipTypeID") = 0
                        End If
                    Else
                        ' Without copying, the ship-to address counts only when its street and
                        ' town are both non-empty, and its e-mail gets its own format check.
                        dr.Item("AdrShipTypeID") = 0

                        If Not EMail.valid(dr.Item("ShipToEmail").ToString) Then
                            dr.SetColumnError("ShipToEmail", "email address format incorrect")
                        End If
                        If dr.Item("ShipToStreet").ToString <> "" And dr.Item("ShipToTown").ToString <> "" Then
                            dr.Item("AdrShipTypeID") = ReportEnums.AddressTypes.Shipping_Address
                        Else
                            dr.Item("AdrShipTypeID") = 0
                        End If
                    End If
                End If

            Next
            ' Commits the values filled in by the loop before the error count and the HasErrors
            ' test read the table.
            dtImport.AcceptChanges()
            Cursor = Windows.Input.Cursors.Arrow
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToValidate(Me.Title), ex, False)
            Return False
        End Try
        setErrorStatus()
        txtCaptionText.Text = "Records Validated: " & dtImport.Rows.Count.ToString

        ' Any row still carrying an error blocks the caller; btnImportSave_Click returns before
        ' contacting the service.
        If dtImport.HasErrors = True Then
            Forms.MessageBox.Show("Errors found", Me.Title, Forms.MessageBoxButtons.OK, Forms.MessageBoxIcon.Error)
            Return False
        End If

        Return True

    End Function
    ''' <summary>
    ''' Checks that the default control account (debtors for customers, creditors for suppliers) and
    ''' the opening-balance account are set. It stores each AccountID right after its check, because
    ''' the single glDefault instance holds only the last verified account. Another ledger returns
    ''' True without setting either ID.
    ''' </summary>
    Private Function validateAccountDefaults() As Boolean

        If m_Ledger = "SL" Then

            Dim defaults As New glDefault

            If Not defaults.verifyDebtors Then
                Return False
            Else
                ControlAccountID = defaults.AccountID
            End If

            If Not defaults.verifyOpeningBalance Then
                Return False
            Else
                EquityAccountID = defaults.AccountID
            End If

        ElseIf m_Ledger = "PL" Then

            Dim defaults As New glDefault

            If Not defaults.verifyCreditors Then
                Return False
            Else
                ControlAccountID = defaults.AccountID
            End If

            If Not defaults.verifyOpeningBalance Then
                Return False
            Else
                EquityAccountID = defaults.AccountID
            End If

            Return True
        End If
        Return True
    End Function
    ''' <summary>
    ''' Returns True when the server finds no account with this name. A channel error aborts the
    ''' channel and rethrows, so validate fails through its catch. A ledger other than SL or PL
    ''' leaves dt empty and returns True.
    ''' </summary>
    Private Function verifyAccNameNewDB(str As String) As Boolean
        Dim dt As New DataTable

        If m_Ledger = "SL" Then
            Dim svcCustomer = ChannelFactoryS.CreateChannel
            Try
                dt = svcCustomer.CustomerNameVerify(str, My.Settings.UserID, m_UserS)
                CType(svcCustomer, System.ServiceModel.Channels.IChannel).Close()
            Catch
                CType(svcCustomer, System.ServiceModel.Channels.IChannel).Abort()
                Throw
            End Try

        ElseIf m_Ledger = "PL" Then
            Dim svcSupplier = ChannelFactoryOp.CreateChannel
            Try
                dt = svcSupplier.SupplierNameVerify(str, My.Settings.UserID, m_UserS)
                CType(svcSupplier, System.ServiceModel.Channels.IChannel).Close()
            Catch
                CType(svcSupplier, System.ServiceModel.Channels.IChannel).Abort()
                Throw
            End Try
        End If

        If dt.Rows.Count > 0 Then
            Return False
        End If
        Return True

    End Function
    ''' <summary>
    ''' Saves the whole table after a confirmation and a full validate. The default accounts are
    ''' checked only for a positive balance total. Customers send the invoice and shipping address
    ''' types; suppliers send the invoice type and the copy-address flag. Success disables saving
    ''' until reset re-enables it and clears the cached account index; a server-side failure leaves
    ''' the button enabled.
    ''' </summary>
    Private Sub btnImportSave_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        If dtImport.Rows.Count = 0 Then
            Return
        End If

        Dim myResult As Forms.DialogResult = Forms.MessageBox.Show("Save new records?", Me.Title, Forms.MessageBoxButtons.OKCancel, Forms.MessageBoxIcon.Question)
        If myResult = Forms.DialogResult.OK Then


            txtCaptionText.Text = Strings1.StatusTransactionStarted()

            If validate() = False Then
                Return
            End If

            Dim results As Boolean

            Try

                If balanceTotal > 0.0 Then
                    If Not validateAccountDefaults() Then
                        Return
                    End If
                End If

                Cursor = Cursors.Wait

                If m_Ledger = "SL" Then

                    Dim svcCustomer = ChannelFactoryS.CreateChannel
                    Try
                        ' The whole table goes in one call, including the hidden ID columns that
                        ' validate filled.
                        results = svcCustomer.CustomerImport(dtImport, Addresses.Type(ReportEnums.AddressTypes.Invoice_Address), Addresses.Type(ReportEnums.AddressTypes.Shipping_Address),
                        ControlAccountID, EquityAccountID, My.Settings.UserID, m_UserS)
                        CType(svcCustomer, System.ServiceModel.Channels.IChannel).Close()
                    Catch
                        CType(svcCustomer, System.ServiceModel.Channels.IChannel).Abort()
                        Throw
                    End Try

                ElseIf m_Ledger = "PL" Then

                    Dim svcSupplier = ChannelFactoryOp.CreateChannel
                    Try
                        results = svcSupplier.SupplierImport(dtImport, Addresses.Type(ReportEnums.AddressTypes.Invoice_Address),
                        ControlAccountID, EquityAccountID, Convert.ToBoolean(chkCopyInvoiceAddress.IsChecked), My.Settings.UserID, m_UserS)
                        CType(svcSupplier, System.ServiceModel.Channels.IChannel).Close()
                    Catch
                        CType(svcSupplier, System.ServiceModel.Channels.IChannel).Abort()
                        Throw
                    End Try


                End If
                Cursor = Cursors.Arrow
                If results = False Then
                    txtCaptionText.Text = StringsE.TrnFailedAtServer

                Else

                    btnImportSave.IsEnabled = False
                    txtCaptionText.Text = Strings1.TransactionSaved()
                    clearIndexCache(m_Ledger)

                End If

            Catch ex As Exception
                ErrorLog.WriteMsg(StringsE.UnableToSaveTransaction(Me.Title), ex, False)
            End Try
        End If

    End Sub
    ''' <summary>
    ''' Chooses the cache to clear from m_Ledger.
    ''' </summary>
    Private Sub clearIndexCache(Ledger As String)
        If m_Ledger = "SL" Then
            AttributeCache.clearCustomerAccountIndexCache()
        ElseIf m_Ledger = "PL" Then
            AttributeCache.clearSupplierAccountIndexCache()
        End If
    End Sub
    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
        ' Saves the combo selections, then the rows, so returning to the page or reopening it
        ' restores both.
        saveIndexes()
        saveData()
    End Sub
    Private Sub saveData()
        ' Writes to the same path that readData reads, and WriteSchema stores the column
        ' definitions with the rows.
        dtImport.WriteXml(filepaths.LocalUserProgramData & "\" & Me.Name & "_" & m_Ledger & ".xml", XmlWriteMode.WriteSchema)
    End Sub
    ''' <summary>
    ''' Stores each combo's selected index as a string, with the copy flag as "True" or "False". If
    ''' the key is missing, it is created under Software, one level at a time. Any failure is
    ''' swallowed, so unloading continues.
    ''' </summary>
    Private Sub saveIndexes()

        Try
            Dim rk As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" &
               Me.Name & m_Ledger, True)
            If rk IsNot Nothing Then
                rk.SetValue("type", cmbType.SelectedIndex.ToString)
                rk.SetValue("status", cmbStatus.SelectedIndex.ToString)
                rk.SetValue("region", cmbRegion.SelectedIndex.ToString)
                rk.SetValue("currency", cmbCurrency.SelectedIndex.ToString)
                rk.SetValue("tax", cmbTaxCode.SelectedIndex.ToString)
                rk.SetValue("ship", cmbDefaultShipMethod.SelectedIndex.ToString)
                rk.SetValue("copyaddress", chkCopyInvoiceAddress.IsChecked.ToString)
                rk.SetValue("creditlimit", txtCreditLimit.Text)
                rk.Close()
            Else
                Dim sk1 = Registry.CurrentUser.OpenSubKey("Software", True)
                Dim sk2 As RegistryKey = sk1.CreateSubKey("Beltevex")
                Dim sk3 As RegistryKey = sk2.CreateSubKey(Me.Name & m_Ledger)
                sk3.SetValue("type", cmbType.SelectedIndex.ToString)
                sk3.SetValue("status", cmbStatus.SelectedIndex.ToString)
                sk3.SetValue("region", cmbRegion.SelectedIndex.ToString)
                sk3.SetValue("currency", cmbCurrency.SelectedIndex.ToString)
                sk3.SetValue("tax", cmbTaxCode.SelectedIndex.ToString)
                sk3.SetValue("ship", cmbDefaultShipMethod.SelectedIndex.ToString)
                sk3.SetValue("copyaddress", chkCopyInvoiceAddress.IsChecked.ToString)
                sk3.SetValue("creditlimit", txtCreditLimit.Text)
                sk3.Close()
                sk2.Close()
                sk1.Close()
            End If

        Catch ex As Exception

        End Try

    End Sub
    Private Sub BackKey_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Back Then
            'Navigation disabled
            'Window shortcut keys disabled
            e.Handled = True
        End If
    End Sub
End Class
