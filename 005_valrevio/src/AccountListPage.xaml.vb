' Shows a paged list of supplier accounts when the ledger code is "PL" or customer accounts when
' it is "SL", in one of four modes picked in cmbMainFilter: plain list, detailed list, search, or
' address list. loadPage sends each request to the loader for the current mode, which fills
' dtRecords and adds formatted balance columns, and setContent then builds the grid cell by cell,
' 15 rows per page. The lf flag is shared by the handlers and loaders and stops any reload while
' the combo boxes are being refilled. Selector indices are kept in the registry and the search
' history in a text file, both saved on unload and read back on load. Option Compare Text makes
' every string comparison here ignore case, including the ledger codes, "invoices" and matching
' against the search history.
Option Compare Text

Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports Microsoft.Win32
Imports gartara
Imports pelrirex.Strings1
Imports pelrirex.StringsE
Imports mireto
Imports mireto.tableSort

Public Class AccountListPage
    ''' <summary>
    ''' Load flag: while 0, the selection handlers, loadPage and the loaders return at once; it must
    ''' be 1 for any data to load.
    ''' </summary>
    Private lf As Integer = 0
    ''' <summary>
    ''' Result set now on screen; every load or sort replaces it, and printing, export, paging and
    ''' the account hyperlinks all read it by absolute row index.
    ''' </summary>
    Private dtRecords As New DataTable
    ''' <summary>
    ''' Row range of the current page, zero based; setBody draws rows from start up to end minus
    ''' one, so end is exclusive.
    ''' </summary>
    Private pagerowstartcount, pagerowendcount As Integer
    ''' <summary>
    ''' Rows per page, so page n (counting from 1) starts at row 15 * (n - 1); page 3 starts at row
    ''' 30.
    ''' </summary>
    Private rowspan As Integer = 15
    ''' <summary>
    ''' Report type passed through to the loaders; the value "invoices" adds a GLBalance column and
    ''' changes how many trailing columns setContent leaves out.
    ''' </summary>
    Private m_rptType As String = String.Empty
    ''' <summary>
    ''' Ledger code: "PL" selects suppliers and "SL" customers; any other value leaves the entity
    ''' label empty and no loader branch runs.
    ''' </summary>
    Private m_Ledger As String = String.Empty
    ''' <summary>
    ''' Selector index last picked in modes 0 and 1; AddressIndex below holds the one for mode 3, so
    ''' switching modes brings back each mode's own choice.
    ''' </summary>
    Private StatusIndex As Int32
    Private AddressIndex As Int32
    ''' <summary>
    ''' Search terms, newest first, in a single "Index" column added by getSearches; row 0 is the
    ''' default search that getSearchStr returns.
    ''' </summary>
    Private dtSearchHistory As New DataTable("search")
    ''' <summary>
    ''' Ledger picks suppliers or customers; rptType is kept as given and passed to each data
    ''' request.
    ''' </summary>
    Sub New(ByVal Ledger As String, ByVal rptType As String)
        ' This call is required by the designer.
        InitializeComponent()
        m_rptType = rptType
        m_Ledger = Ledger
        ' Add any initialization after the InitializeComponent() call.
    End Sub
    ''' <summary>
    ''' Runs each time the page is shown, including on return by back navigation; when KeepAlive is
    ''' True the kept page keeps its data, sort and page position, so only the header is refreshed.
    ''' </summary>
    Private Sub Page_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Suppresses the selection handlers while the combos are filled and given their saved
        ' indices below.
        lf = 0
        setHeader()
        If KeepAlive = False Then
            dtSearchHistory.Clear()
            setMainFilter()
            Dim rKey As RegistryKey
            ' The key name joins the page name and ledger, so PL and SL lists keep separate
            ' settings; if the key is missing the defaults from setMainFilter and the zeroed index
            ' fields stay.
            rKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & m_Ledger, True)
            If (Not rKey Is Nothing) Then
                ' Values are stored as strings by Page_UnLoaded and parsed back here; setting the
                ' index while lf is 0 does not start a load.
                cmbMainFilter.SelectedIndex = Convert.ToInt32(rKey.GetValue("main", 0))
                Me.StatusIndex = Convert.ToInt32(rKey.GetValue("filter", 0))
                Me.AddressIndex = Convert.ToInt32(rKey.GetValue("address", 0))
                rKey.Close()
            End If
            ' Fills cmbSelector2 for the restored mode, applying StatusIndex or AddressIndex.
            filter2Select()
            ' lf must be 1 before loadPage, since loadPage and every loader return at once while
            ' it is 0.
            lf = 1
            loadPage(getSearchStr)
        End If
        lf = 1
    End Sub
    Private Sub setHeader()
        Me.Title = getEntityType.ToString & " Lists"
        Me.WindowTitle = getEntityType.ToString & " Lists"
    End Sub
    ''' <summary>
    ''' The order of these four items fixes the mode indices used throughout: 0 list, 1 detailed
    ''' list, 2 search, 3 address list.
    ''' </summary>
    Private Sub setMainFilter()
        Me.cmbMainFilter.Items.Clear()
        Me.cmbMainFilter.Items.Add(getEntityType.ToString & " List")
        Me.cmbMainFilter.Items.Add(getEntityType.ToString & " List Detailed")
        Me.cmbMainFilter.Items.Add(getEntityType.ToString & " Search")
        Me.cmbMainFilter.Items.Add(getEntityType.ToString & " Address List")
        Me.cmbMainFilter.SelectedIndex = 0
    End Sub
    Private Sub mnuAdminAbout_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim n As New frmAbout
        n.Show()
    End Sub
    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.getHelpFile()
    End Sub
    Private Sub getHelpFile()
        Dim wnd As New valrevio.ManualWindow(valrevio.UserManual.HomePage, Me.WindowTitle)
        wnd.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
        wnd.Show()
    End Sub
    ''' <summary>
    ''' Returns to the previous page when there is history, otherwise opens the dashboard in the
    ''' same navigation host.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If Me.NavigationService.CanGoBack = True Then
            Me.NavigationService.GoBack()
        Else
            Dim nav As Windows.Navigation.NavigationService = Windows.Navigation.NavigationService.GetNavigationService(Me)
            Dim startPage As New valrevio.DashboardPage
            nav.Navigate(startPage)
        End If
    End Sub
    Private Sub btnCopyToClipBoard_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Copies the whole result set, not only the page on screen.
        Clipboard.SetDataObject(Strings2.TableToString(dtRecords, True), True)
    End Sub
    Private Sub btnExcelDatatable_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim x As New ExcelPrintData
        x.CopyToExcel(dtRecords, "")
    End Sub
    Private Sub btnPrintDatatable_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If dtRecords.Rows.Count = 0 Then Exit Sub
        AssemblyStatus()
    End Sub
    ''' <summary>
    ''' Prints a copy of dtRecords so hiding columns for print leaves the screen unchanged. Modes 0
    ''' to 2 hide the raw numeric balances and keep the formatted Balance text; mode 0 also hides
    ''' Lines and Invoices and passes fit as False. The subtitle pairs the selector caption with the
    ''' selector text, or with the newest search term in mode 2. Mode 3 hides FaxNo and calls the
    ''' shorter overload.
    ''' </summary>
    Private Sub AssemblyStatus()
        Dim rpt As New PrintGrids
        rpt.SourceTable = dtRecords.Copy
        'clean up the datatable
        Dim fit As Boolean = True
        If cmbMainFilter.SelectedIndex <= 2 Then
            If cmbMainFilter.SelectedIndex = 0 Then
                If rpt.SourceTable.Columns.Contains("Lines") Then
                    rpt.SourceTable.Columns("Lines").ColumnMapping = MappingType.Hidden
                End If
                If rpt.SourceTable.Columns.Contains("Invoices") Then
                    rpt.SourceTable.Columns("Invoices").ColumnMapping = MappingType.Hidden
                End If
                fit = False
            End If
            ' Not guarded by Contains: the loaders for modes 0 to 2 read BalanceValue from every
            ' row, and printing runs only when there is at least one row.
            rpt.SourceTable.Columns("BalanceValue").ColumnMapping = MappingType.Hidden
            If rpt.SourceTable.Columns.Contains("GLBalanceValue") Then
                rpt.SourceTable.Columns("GLBalanceValue").ColumnMapping = MappingType.Hidden
            End If
            If rpt.SourceTable.Columns.Contains("GLBalance") Then
                rpt.SourceTable.Columns("GLBalance").ColumnMapping = MappingType.Hidden
            End If
            Dim s As String = Me.cmbSelector2.Text
            If cmbMainFilter.SelectedIndex = 2 Then
                s = getSearchStr()
            End If
            rpt.PrintDatatable(Me.cmbMainFilter.Text, Me.txtFilter2.Text & ": " & s, "", "active acccounts filter : " & Me.chkActiveAccountsFilter.IsChecked.ToString, fit, True, True)
        Else
            If rpt.SourceTable.Columns.Contains("FaxNo") Then
                rpt.SourceTable.Columns("FaxNo").ColumnMapping = MappingType.Hidden
            End If
            rpt.PrintDatatable(Me.cmbMainFilter.Text, Me.txtFilter2.Text & ": " & cmbSelector2.Text, "", "active acccounts filter : " & Me.chkActiveAccountsFilter.IsChecked.ToString, True, True)
        End If
    End Sub
    ''' <summary>
    ''' Gives the newest search term only in search mode; in every other mode it returns an empty
    ''' string, which the list and address loaders never read.
    ''' </summary>
    Private Function getSearchStr() As String
        Dim str As String = ""
        If dtSearchHistory.Rows.Count > 0 And cmbMainFilter.SelectedIndex = 2 Then
            str = dtSearchHistory.Rows(0).Item(0)
        End If
        Return str
    End Function
    ''' <summary>
    ''' Stores the user's selector choice in the slot for the current mode; search mode stores
    ''' nothing here because its history is kept in dtSearchHistory.
    ''' </summary>
    Private Sub filter2IndexBind()
        If cmbMainFilter.SelectedIndex <= 1 Then
            Me.StatusIndex = cmbSelector2.SelectedIndex
        ElseIf cmbMainFilter.SelectedIndex = 2 Then

        ElseIf cmbMainFilter.SelectedIndex = 3 Then
            Me.AddressIndex = cmbSelector2.SelectedIndex
        End If
    End Sub
    ''' <summary>
    ''' Refills cmbSelector2 with the choices for the current mode: statuses, saved searches, or
    ''' address types.
    ''' </summary>
    Private Sub filter2Select()
        If cmbMainFilter.SelectedIndex <= 1 Then
            getstatusFilter()
        ElseIf cmbMainFilter.SelectedIndex = 2 Then
            getSearches()
        ElseIf cmbMainFilter.SelectedIndex = 3 Then
            getAddressFilter()
        End If
    End Sub
    ''' <summary>
    ''' In search mode SelectedValue is the history text (SelectedValuePath is "Index"), so picking
    ''' an earlier term runs that search again; the other modes pass an empty string, since their
    ''' loaders read the selector directly.
    ''' </summary>
    Private Sub cmbSelector2_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Ignores the selection changes caused when filter2Select swaps the ItemsSource.
        If lf = 0 Then e.Handled = True : Exit Sub
        filter2IndexBind()
        Dim str As String = ""
        If cmbSelector2.Items.Count > 0 And cmbMainFilter.SelectedIndex = 2 Then
            str = cmbSelector2.SelectedValue
        End If
        loadPage(str)
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Maps the ledger code to a report source for the address request; an unknown code returns 0.
    ''' </summary>
    Private Function getSourceID() As Int32
        Dim SourceID As Int32
        If m_Ledger = "PL" Then
            SourceID = ReportEnums.Source.Supplier
        ElseIf m_Ledger = "SL" Then
            SourceID = ReportEnums.Source.Customer
        End If
        Return SourceID
    End Function
    Private Function getEntityType() As String
        Dim str As String = ""
        If m_Ledger = "PL" Then
            str = EntityHeaderSupplier()
        ElseIf m_Ledger = "SL" Then
            str = EntityHeaderCustomer()
        End If
        Return str
    End Function
    ''' <summary>
    ''' Turning KeepAlive off makes the list reload when the user returns, so a newly saved account
    ''' appears; account number 0 opens AccountPage for a new record.
    ''' </summary>
    Private Sub btnNewRecord_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        KeepAlive = False
        Dim win As New AccountPage(m_Ledger, 0)
        Me.NavigationService.Navigate(win)
    End Sub
    ''' <summary>
    ''' Clears the cached customer index and reloads with the current search term; KeepAlive off
    ''' means the next visit reloads as well.
    ''' </summary>
    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        KeepAlive = False
        AttributeCache.clearCustomerAccountIndexCache()
        loadPage(getSearchStr)
    End Sub
    ''' <summary>
    ''' Copies the cached status table so the added "*All Status*" row (StatusID 0) never changes
    ''' the shared cache. That row is appended last, so index 0 is the first real status, not "all".
    ''' With an unknown ledger dt has no Status column, the assignment throws, and the catch logs it
    ''' and returns False.
    ''' </summary>
    Private Function getstatusFilter() As Boolean
        Try
            Dim nr As DataRow
            Dim dt As New DataTable
            If m_Ledger = "SL" Then
                dt = AttributeCache.CustomerAttributes.Tables(1).Copy
            ElseIf m_Ledger = "PL" Then
                dt = AttributeCache.SupplierAttributes.Tables(1).Copy
            End If

            nr = dt.NewRow
            nr.Item("Status") = "*All Status*"
            nr.Item("StatusID") = 0
            dt.Rows.Add(nr)

            ' The old source is detached before the member paths change, so the new paths are
            ' never applied to the previous mode's rows.
            cmbSelector2.IsEditable = False
            cmbSelector2.ItemsSource = Nothing
            cmbSelector2.DisplayMemberPath = "Status"
            cmbSelector2.SelectedValuePath = "StatusID"
            cmbSelector2.ItemsSource = dt.DefaultView
            ' If the saved index selects nothing (below 0), the first row is used instead.
            cmbSelector2.SelectedIndex = StatusIndex
            If cmbSelector2.SelectedIndex < 0 Then cmbSelector2.SelectedIndex = 0
            txtFilter2.Text = "Status"
        Catch ex As Exception
            ErrorLog.WriteMsg(UnableToLoad(Me.Title, "Attributes"), ex, False)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Lists the address types; loadAdrList maps the selected position 0 to 3 onto an address type
    ''' by order, not by CodeID, so the row order of AddressTypes matters.
    ''' </summary>
    Private Function getAddressFilter() As Boolean
        Try
            cmbSelector2.IsEditable = False
            cmbSelector2.ItemsSource = Nothing
            cmbSelector2.DisplayMemberPath = "Label"
            cmbSelector2.SelectedValuePath = "CodeID"
            cmbSelector2.ItemsSource = Functions1.AddressTypes.DefaultView
            cmbSelector2.SelectedIndex = Me.AddressIndex
            If cmbSelector2.SelectedIndex < 0 Then cmbSelector2.SelectedIndex = 0
            txtFilter2.Text = "Type"
        Catch ex As Exception
            ErrorLog.WriteMsg(UnableToLoad(Me.Title, "Attributes"), ex, False)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Reads the history file only when the table is empty, one term per line in the order saved;
    ''' the combo is made editable so a new term can be typed, and it starts with no selection.
    ''' </summary>
    Private Function getSearches() As Boolean
        Try

            If dtSearchHistory.Columns.Contains("Index") = False Then
                dtSearchHistory.Columns.Add("Index", GetType(System.String))
            End If
            If dtSearchHistory.Rows.Count = 0 Then
                ' Same file name that Page_UnLoaded writes, with a separate file for each ledger.
                If My.Computer.FileSystem.FileExists(filepaths.LocalUserProgramData() & "\" & Me.Name & "_" & m_Ledger & "_items_index99.txt") Then
                    Dim objReader As New System.IO.StreamReader(filepaths.LocalUserProgramData() & "\" & Me.Name & "_" & m_Ledger & "_items_index99.txt", True)
                    Do While objReader.Peek() <> -1
                        dtSearchHistory.Rows.Add(objReader.ReadLine())
                    Loop
                    objReader.Close()
                End If
            End If
            cmbSelector2.IsEditable = True
            cmbSelector2.IsReadOnly = False
            cmbSelector2.ItemsSource = Nothing
            cmbSelector2.DisplayMemberPath = "Index"
            cmbSelector2.SelectedValuePath = "Index"
            cmbSelector2.ItemsSource = dtSearchHistory.DefaultView
            cmbSelector2.SelectedIndex = -1
            txtFilter2.Text = "Search"
        Catch ex As Exception
            ErrorLog.WriteMsg(UnableToLoad(Me.Title, "Attributes"), ex, False)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Enter runs whatever is typed in the selector; a blank entry is ignored. loadPage uses the
    ''' text only in search mode.
    ''' </summary>
    Private Sub cmbSelector2_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Enter Or e.Key = Key.Return Or e.Key = Key.Return Then
            If cmbSelector2.Text = "" Then Exit Sub
            loadPage(cmbSelector2.Text)
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Underlines hover text to look like a link; the matching leave handler removes it.
    ''' </summary>
    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim txtblkChkAll As TextBlock = e.Source
        txtblkChkAll.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim txtblkChkAll As TextBlock = e.Source
        txtblkChkAll.TextDecorations = Nothing
    End Sub
    ''' <summary>
    ''' Jumps to the last page: with 40 rows, Ceiling(40 / 15) = 3, minus 1 is 2, so the start is
    ''' row 30 and rows 30 to 39 show. With no rows the start becomes -15 and setBody draws nothing.
    ''' </summary>
    Private Sub MouseUp_NavEndPage(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim x As Int32 = System.Math.Ceiling(Me.dtRecords.Rows.Count / Me.rowspan)
        x -= 1
        pagerowstartcount = rowspan * x
        setContent(False)
        e.Handled = True
    End Sub
    ''' <summary>
    ''' A typed page number above the last page is cut down to the last page: with 40 rows, typing 9
    ''' becomes 3 and the start is row 30.
    ''' </summary>
    Private Sub lblCurrentPage_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Enter Or e.Key = Key.Return Or e.Key = Key.Return Then
            If isWholeNumber.valid(Me.lblCurrentPage.Text) = True Then
                If dtRecords.Rows.Count = 0 Then
                    Exit Sub
                End If
                Dim pageNo As Int32 = Convert.ToInt32(Me.lblCurrentPage.Text)
                If pageNo > System.Math.Ceiling(Me.dtRecords.Rows.Count / Me.rowspan) Then pageNo = System.Math.Ceiling(Me.dtRecords.Rows.Count / Me.rowspan)
                pageNo -= 1
                Me.pagerowstartcount = rowspan * pageNo
                setContent(False)
                e.Handled = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the grid for the current page; resetPageCount True (after a load or sort) goes back
    ''' to the first page. columnoffset sets how many trailing columns are left out, because the
    ''' loops run to Count - columnoffset inclusive: 1 keeps every column, 3 drops the last two.
    ''' </summary>
    Private Sub setContent(ByVal resetPageCount As Boolean)
        If resetPageCount = True Then pagerowstartcount = 0 : pagerowendcount = 0
        RGrid.SetUpContentGrid(Me.dg1, Me.rowspan, pagerowstartcount, pagerowendcount, dtRecords.Rows.Count, txtRowCount, lblCurrentPage, lblPageCount, hypNext, hypPrevious)
        'Columnheader definitions

        Dim currentrow, j, i, columnoffset, colspan As Int32
        columnoffset = 1 'if you add a column to the datable then offset the row to the right by 1 more as you coded it

        ' In invoice mode 0 the last two columns are not given grid columns.
        If Me.m_rptType = "invoices" And cmbMainFilter.SelectedIndex = 0 Then
            columnoffset = 3
        End If


        ' The three branches differ only in the offset: search results leave out 2 trailing
        ' columns, or 3 with invoices, which matches loadSearchList placing Balance four from the
        ' end.
        If cmbMainFilter.SelectedIndex <= 1 Then
            For i = 0 To dtRecords.Columns.Count - columnoffset
                colspan += 1
                Dim c1 As New ColumnDefinition
                If i = 0 Then c1.MinWidth = 55
                If dtRecords.Columns(i).ColumnName = "Name" Then
                    c1.Width = New GridLength(1, GridUnitType.Star)
                Else

                    c1.Width = New GridLength(1, GridUnitType.Auto)
                End If
                dg1.ColumnDefinitions.Add(c1)
            Next i
        ElseIf cmbMainFilter.SelectedIndex = 2 Then
            columnoffset = 3
            If Me.m_rptType = "invoices" Then
                columnoffset = 4
            End If
            For j = 0 To dtRecords.Columns.Count - columnoffset
                colspan += 1
                Dim c2 As New ColumnDefinition
                If j = 0 Then c2.MinWidth = 55
                If dtRecords.Columns(j).ColumnName = "Name" Then
                    c2.Width = New GridLength(1, GridUnitType.Star)
                Else

                    c2.Width = New GridLength(1, GridUnitType.Auto)
                End If
                dg1.ColumnDefinitions.Add(c2)
            Next j
        Else
            For i = 0 To dtRecords.Columns.Count - columnoffset
                colspan += 1
                Dim c1 As New ColumnDefinition
                If i = 0 Then c1.MinWidth = 55
                If dtRecords.Columns(i).ColumnName = "Name" Then
                    c1.Width = New GridLength(1, GridUnitType.Star)
                Else

                    c1.Width = New GridLength(1, GridUnitType.Auto)
                End If
                dg1.ColumnDefinitions.Add(c1)
            Next i
        End If

        ' At least one column is spanned, so the separator and row stripes still show when too few
        ' columns are defined.
        If colspan = 0 Then colspan = 1
        'Body row header definitions
        For currentrow = 0 To dtRecords.Columns.Count - columnoffset
            ' Hidden columns such as CurrencySymbol still get a column definition but no header,
            ' so each cell's grid column stays equal to its table ordinal.
            If dtRecords.Columns(currentrow).ColumnMapping <> MappingType.Hidden Then
                ' AccountNo gets the short header "No", and BalanceValue gets none, since only the
                ' formatted Balance text is shown.
                If dtRecords.Columns(currentrow).ColumnName = "AccountNo" Then
                    dg1.Children.Add(getColHeaderTextblock(0, currentrow, "No", HorizontalAlignment.Center, Strings2.setMiddleSpace(dtRecords.Columns(currentrow).ColumnName)))
                ElseIf dtRecords.Columns(currentrow).ColumnName = "Balance" Then
                    dg1.Children.Add(getColHeaderTextblock(0, currentrow, "Balance", HorizontalAlignment.Right, Strings2.setMiddleSpace(dtRecords.Columns(currentrow).ColumnName)))
                ElseIf dtRecords.Columns(currentrow).ColumnName = "BalanceValue" Then

                Else
                    dg1.Children.Add(getColHeaderTextblock(0, currentrow, Strings2.setMiddleSpace(dtRecords.Columns(currentrow).ColumnName), HorizontalAlignment.Left, Strings2.setMiddleSpace(dtRecords.Columns(currentrow).ColumnName)))
                End If
            End If
        Next currentrow
        ' Row 0 holds the headers and row 1 this separator line, which is why setBody starts
        ' drawing at grid row 2.
        Dim r1 As New Rectangle
        r1.HorizontalAlignment = HorizontalAlignment.Stretch
        r1.Stroke = Brushes.DarkGray
        r1.StrokeThickness = 2
        Grid.SetRow(r1, 1)
        Grid.SetColumn(r1, 0)
        Grid.SetColumnSpan(r1, colspan)
        dg1.Children.Add(r1)

        setBody(columnoffset, colspan)

    End Sub
    ''' <summary>
    ''' Nothing is drawn when the start is negative (for example the last-page jump on an empty
    ''' list) or equals the end (an empty page). Grid rows alternate between StackPanel and Border
    ''' by parity to stripe them. Modes 0 to 2 add links on AccountNo and Lines and right-align
    ''' balances; the address list links only AccountNo.
    ''' </summary>
    Private Sub setBody(ByVal columnoffset As Int32, ByVal colspan As Int32)
        If pagerowstartcount < 0 Then Exit Sub
        If pagerowstartcount = pagerowendcount Then Exit Sub
        Dim currentrow As Int32
        currentrow = 2
        Dim toolTipDebtor As String = ""
        Dim toolTipCreditor As String = ""
        'Body rows
        For j = pagerowstartcount To pagerowendcount - 1
            If currentrow Mod 2 = 0 Then
                dg1.Children.Add(RGrid.StackPanel(currentrow, 0, colspan))
            Else
                dg1.Children.Add(RGrid.Border(currentrow, 0, colspan))
            End If
            If cmbMainFilter.SelectedIndex <= 2 Then
                'Loop columns in row j
                For i = 0 To dtRecords.Columns.Count - columnoffset
                    If dtRecords.Columns(i).ColumnMapping <> MappingType.Hidden Then
                        If dtRecords.Columns(i).ColumnName = "AccountNo" Then
                            ' j is the absolute row in dtRecords, not the row on the page, so a
                            ' link on page 3 still finds its record.
                            dg1.Children.Add(getTextblockAccountNoHyperLink(currentrow, i, Me.dtRecords.Rows(j).Item("AccountNo").ToString, j, HorizontalAlignment.Center))
                        ElseIf dtRecords.Columns(i).ColumnName = "Lines" Then
                            dg1.Children.Add(getTextblockOrderlinesHyperLink(currentrow, i, Me.dtRecords.Rows(j).Item("Lines").ToString, j, HorizontalAlignment.Center))
                        ElseIf dtRecords.Columns(i).ColumnName = "Balance" OrElse dtRecords.Columns(i).ColumnName = "GLBalance" Then
                            dg1.Children.Add(RGrid.ContentTextblock(currentrow, i, dtRecords.Rows(j).Item(i).ToString, HorizontalAlignment.Right, True))
                        ElseIf dtRecords.Columns(i).ColumnName = "BalanceValue" Then

                        Else
                            dg1.Children.Add(RGrid.ContentTextblock(currentrow, i, dtRecords.Rows(j).Item(i).ToString, HorizontalAlignment.Left, True))
                        End If
                    End If
                Next i
            Else
                For i = 0 To dtRecords.Columns.Count - columnoffset
                    If dtRecords.Columns(i).ColumnMapping <> MappingType.Hidden Then
                        If dtRecords.Columns(i).ColumnName = "AccountNo" Then
                            dg1.Children.Add(getTextblockAccountNoHyperLink(currentrow, i, Me.dtRecords.Rows(j).Item("AccountNo").ToString, j, HorizontalAlignment.Center))
                        Else
                            dg1.Children.Add(RGrid.ContentTextblock(currentrow, i, dtRecords.Rows(j).Item(i).ToString, HorizontalAlignment.Left, True))
                        End If
                    End If
                Next i
            End If

            currentrow += 1
        Next
    End Sub
    Private Sub TextBlockforHeader_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim txtblkChkAll As TextBlock = e.Source
        txtblkChkAll.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub TextBlockforHeader_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim txtblkChkAll As TextBlock = e.Source
        txtblkChkAll.TextDecorations = Nothing
    End Sub
    Private Sub TextBlockforHyperLink_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim txtblkChkAll As TextBlock = e.Source
        txtblkChkAll.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub TextBlockforHyperLink_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim txtblkChkAll As TextBlock = e.Source
        txtblkChkAll.TextDecorations = Nothing
    End Sub
    ''' <summary>
    ''' Each header's sort menu items carry the column ordinal in Tag, which the sort handlers read.
    ''' </summary>
    Private Function getColHeaderTextblock(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal alignment As HorizontalAlignment, ByVal tipText As String) As TextBlock
        Dim ColumnHeaderTextBlock As New TextBlock
        ColumnHeaderTextBlock.Margin = New Thickness(5, 0, 10, 5)
        ColumnHeaderTextBlock.Text = Text
        ColumnHeaderTextBlock.ToolTip = tipText
        ColumnHeaderTextBlock.HorizontalAlignment = alignment
        ColumnHeaderTextBlock.VerticalAlignment = Windows.VerticalAlignment.Bottom
        ColumnHeaderTextBlock.FontSize = 12
        ColumnHeaderTextBlock.FontWeight = FontWeights.Normal

        Dim cntxt As New ContextMenu()
        Dim mnuAsc As New MenuItem() With {.Tag = col, .Header = "Ascending"}
        AddHandler mnuAsc.Click, AddressOf Me.ContextMenuSortAscending_Click
        Dim mnuDesc As New MenuItem() With {.Tag = col, .Header = "Descending"}
        AddHandler mnuDesc.Click, AddressOf Me.ContextMenuSortDescending_Click
        cntxt.Items.Add(mnuAsc)
        cntxt.Items.Add(mnuDesc)
        ColumnHeaderTextBlock.ContextMenu = cntxt


        Grid.SetRow(ColumnHeaderTextBlock, row)
        Grid.SetColumn(ColumnHeaderTextBlock, col)

        Return ColumnHeaderTextBlock
    End Function
    ''' <summary>
    ''' Replaces dtRecords with a sorted copy on the clicked column and returns to page 1; row links
    ''' are rebuilt from the new order, so their row indices stay correct.
    ''' </summary>
    Private Sub ContextMenuSortAscending_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim mnu As MenuItem = e.Source
        dtRecords = sorted(dtRecords, Convert.ToInt32(mnu.Tag), True, Nothing).Copy
        setContent(True)
    End Sub
    Private Sub ContextMenuSortDescending_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim mnu As MenuItem = e.Source
        dtRecords = sorted(dtRecords, Convert.ToInt32(mnu.Tag), False, Nothing).Copy
        setContent(True)
    End Sub
    ''' <summary>
    ''' Tag holds the absolute row index for navigation, and the Copy menu item's Tag holds the
    ''' account number text it copies.
    ''' </summary>
    Private Function getTextblockAccountNoHyperLink(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal linkrow As Integer, ByVal alignment As HorizontalAlignment) As TextBlock
        Dim TextBlock1 As New TextBlock
        TextBlock1.ToolTip = "View account details"
        TextBlock1.Tag = linkrow
        TextBlock1.Foreground = Brushes.Blue
        AddHandler TextBlock1.MouseLeftButtonUp, AddressOf Me.HyperLinkforAccountNo_MouseUp
        AddHandler TextBlock1.MouseEnter, AddressOf Me.TextBlockforHyperLink_MouseEnter
        AddHandler TextBlock1.MouseLeave, AddressOf Me.TextBlockforHyperLink_MouseLeave
        TextBlock1.Text = Text
        TextBlock1.Margin = New Thickness(5, 0, 10, 0)
        TextBlock1.VerticalAlignment = VerticalAlignment.Center
        TextBlock1.HorizontalAlignment = alignment

        Dim cntxt As New ContextMenu()
        Dim mnuCopyCode As New MenuItem() With {.Tag = TextBlock1.Text, .Header = "Copy"}
        cntxt.Items.Add(mnuCopyCode)
        TextBlock1.ContextMenu = cntxt
        AddHandler mnuCopyCode.Click, AddressOf Me.ContextMenuCopyTextBlockToClipBoard_Click

        Grid.SetRow(TextBlock1, row)
        Grid.SetColumn(TextBlock1, col)
        Return TextBlock1
    End Function
    Private Sub ContextMenuCopyTextBlockToClipBoard_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim mnu As MenuItem = e.Source
        Clipboard.SetText(mnu.Tag.ToString)
    End Sub
    ''' <summary>
    ''' KeepAlive True keeps this page instance, so coming back skips the reload and keeps sort and
    ''' position; the DarkRed colour marks the link as visited.
    ''' </summary>
    Private Sub HyperLinkforAccountNo_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim tb As TextBlock = e.Source
        Dim linkrow As Integer = Convert.ToInt32(tb.Tag)
        KeepAlive = True
        Dim ordList As New AccountPage(m_Ledger, Convert.ToInt32(Me.dtRecords.Rows(linkrow).Item("AccountNo")))
        Me.NavigationService.Navigate(ordList)
        tb.Foreground = Brushes.DarkRed
    End Sub
    Private Function getTextblockOrderlinesHyperLink(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal linkrow As Integer, ByVal alignment As HorizontalAlignment) As TextBlock
        Dim TextBlock1 As New TextBlock
        TextBlock1.ToolTip = "View order lines"
        TextBlock1.Tag = linkrow
        TextBlock1.Foreground = Brushes.Blue
        AddHandler TextBlock1.MouseLeftButtonUp, AddressOf Me.HyperLinkforOrderLines_MouseUp
        AddHandler TextBlock1.MouseEnter, AddressOf Me.TextBlockforHyperLink_MouseEnter
        AddHandler TextBlock1.MouseLeave, AddressOf Me.TextBlockforHyperLink_MouseLeave
        TextBlock1.Text = Text
        TextBlock1.Margin = New Thickness(5, 0, 10, 0)
        TextBlock1.VerticalAlignment = VerticalAlignment.Center
        TextBlock1.HorizontalAlignment = alignment

        Grid.SetRow(TextBlock1, row)
        Grid.SetColumn(TextBlock1, col)
        Return TextBlock1
    End Function
    ''' <summary>
    ''' Customers open the account balance page and suppliers the purchase order index, both for the
    ''' row's account number; any other ledger code navigates nowhere.
    ''' </summary>
    Private Sub HyperLinkforOrderLines_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim tb As TextBlock = e.Source
        Dim linkrow As Integer = Convert.ToInt32(tb.Tag)
        KeepAlive = True
        If m_Ledger = "SL" Then
            Dim ordList As New AccountBalancePage(Convert.ToInt32(Me.dtRecords.Rows(linkrow).Item("AccountNo")))
            Me.NavigationService.Navigate(ordList)
        ElseIf m_Ledger = "PL" Then
            Dim ordList As New PurchaseOrderIndexPage(True, Convert.ToInt32(Me.dtRecords.Rows(linkrow).Item("AccountNo")))
            Me.NavigationService.Navigate(ordList)
        End If
        tb.Foreground = Brushes.DarkRed
    End Sub
    ''' <summary>
    ''' lf stays 0 while filter2Select refills the selector, so its own SelectionChanged cannot load
    ''' with a half-set-up selector; then exactly one load runs, with the newest search term when
    ''' entering search mode.
    ''' </summary>
    Private Sub cmbMainFilter_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        If lf = 0 Then e.Handled = True : Exit Sub
        Me.lf = 0
        filter2Select()
        Me.lf = 1
        loadPage(getSearchStr)
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Dispatches on the mode and always redraws from the first page afterwards; when a loader
    ''' fails and returns early, the grid is redrawn from whatever dtRecords still holds.
    ''' </summary>
    Private Sub loadPage(ByVal searchStr As Object)
        If lf = 0 Then Exit Sub
        Me.Cursor = System.Windows.Input.Cursors.Wait
        If cmbMainFilter.SelectedIndex <= 1 Then
            loadFullList()
        ElseIf cmbMainFilter.SelectedIndex = 2 Then
            loadSearchList(searchStr)
        Else
            loadAdrList()
        End If
        setContent(True)
        Me.Cursor = System.Windows.Input.Cursors.Arrow
    End Sub
    Private Sub chkActiveAccountsFilter_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If lf = 0 Then Exit Sub
        loadPage(getSearchStr)
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Mode 0 requests m_rptType and mode 1 requests "detail"; the selector value is the StatusID,
    ''' where 0 is the "all statuses" row. The channel is kept outside the Try so the catch can
    ''' abort it rather than close it.
    ''' </summary>
    Private Sub loadFullList()
        If lf = 0 Then Exit Sub
        Dim channel As ICommunicationObject = Nothing
        Try

            Me.Cursor = System.Windows.Input.Cursors.Wait

            Dim s As String = m_rptType
            If cmbMainFilter.SelectedIndex = 0 Then
                s = m_rptType
            ElseIf cmbMainFilter.SelectedIndex = 1 Then
                s = "detail"
            End If
            If m_Ledger = "SL" Then
                Dim proxy As ISales = globals3.ChannelFactoryS.CreateChannel
                channel = CType(proxy, ICommunicationObject)
                dtRecords = proxy.CustomerListLoad(s,
                Convert.ToInt32(Me.cmbSelector2.SelectedValue),
                Convert.ToBoolean(Me.chkActiveAccountsFilter.IsChecked),
                My.Settings.UserID, globals1.m_UserS)
                CType(proxy, ICommunicationObject).Close()
            ElseIf m_Ledger = "PL" Then
                Dim proxy As gartara.IOperations = globals2.ChannelFactoryOp.CreateChannel
                channel = CType(proxy, ICommunicationObject)
                dtRecords = proxy.SupplierListLoad(s,
                Convert.ToInt32(Me.cmbSelector2.SelectedValue),
                Convert.ToBoolean(Me.chkActiveAccountsFilter.IsChecked),
                My.Settings.UserID, globals1.m_UserS)
                CType(proxy, ICommunicationObject).Close()
            End If
            ' CurrencySymbol is hidden but kept, because the Balance formatting below reads it.
            dtRecords.Columns("CurrencySymbol").ColumnMapping = MappingType.Hidden
            ' Balance is added when the service leaves it out and moved to Count - 3 after adding,
            ' so exactly two columns follow it; with 8 columns it lands at ordinal 5.
            If Not dtRecords.Columns.Contains("Balance") Then
                dtRecords.Columns.Add("Balance", GetType(System.String))
                dtRecords.Columns("Balance").SetOrdinal(dtRecords.Columns.Count - 3)
            End If
            If m_rptType = "invoices" And cmbMainFilter.SelectedIndex = 0 Then
                ' Added GLBalance also goes to Count - 3, which puts it right after Balance with
                ' the same two trailing columns.
                If Not dtRecords.Columns.Contains("GLBalance") Then
                    dtRecords.Columns.Add("GLBalance", GetType(System.String))
                    dtRecords.Columns("GLBalance").SetOrdinal(dtRecords.Columns.Count - 3)
                End If
            End If
            ' Balance uses each account's own currency symbol, while GLBalance uses the symbol
            ' from the application settings.
            For i = 0 To Me.dtRecords.Rows.Count - 1
                Me.dtRecords.Rows(i).Item("Balance") = Strings2.BalanceSuffix(Me.dtRecords.Rows(i).Item("CurrencySymbol").ToString, Convert.ToDecimal(Me.dtRecords.Rows(i).Item("BalanceValue")), "")
                If m_rptType = "invoices" And cmbMainFilter.SelectedIndex = 0 Then
                    Me.dtRecords.Rows(i).Item("GLBalance") = Strings2.BalanceSuffix(My.Settings.CurrencySymbol, Convert.ToDecimal(Me.dtRecords.Rows(i).Item("GLBalanceValue")), "")
                End If
            Next
            dtRecords.AcceptChanges()

        Catch ex As Exception
            If channel IsNot Nothing Then channel.Abort()
            ErrorLog.WriteMsg(UnableToLoad(Me.Title), ex, False)
            Exit Sub
        End Try


    End Sub
    ''' <summary>
    ''' A whole number (zero included) searches with criteria 0, any other text with criteria 1. A
    ''' search with at least one hit moves the term to the top of the history, and lf is 0 meanwhile
    ''' because cmbSelector2 is bound to that table and could raise a reload. Balance goes to Count
    ''' - 4, leaving three columns after it.
    ''' </summary>
    Private Sub loadSearchList(ByVal strSearch As String)
        If lf = 0 Then Exit Sub
        Try
            Dim SearchCriteria As Int32
            If isWholeNumberPlusZero.valid(strSearch) Then
                SearchCriteria = 0
            Else
                SearchCriteria = 1
            End If

            Me.Cursor = System.Windows.Input.Cursors.Wait

            If m_Ledger = "SL" Then
                dtRecords = Functions1.CustomerIndexFind(m_rptType, SearchCriteria, strSearch, False, Me.chkActiveAccountsFilter.IsChecked).Copy
            ElseIf m_Ledger = "PL" Then
                dtRecords = Functions1.SupplierIndexFind(m_rptType, SearchCriteria, strSearch, False, Me.chkActiveAccountsFilter.IsChecked).Copy
            End If
            dtRecords.Columns("CurrencyID").ColumnMapping = MappingType.Hidden
            dtRecords.Columns("CurrencySymbol").ColumnMapping = MappingType.Hidden
            dtRecords.AcceptChanges()
            If dtRecords.Rows.Count > 0 Then
                lf = 0
                removeItemSearchValue(strSearch)
                Dim nr As DataRow = dtSearchHistory.NewRow
                nr.Item(0) = strSearch
                dtSearchHistory.Rows.InsertAt(nr, 0)
                dtSearchHistory.AcceptChanges()
                lf = 1
            End If


            If Not dtRecords.Columns.Contains("Balance") Then
                dtRecords.Columns.Add("Balance", GetType(System.String))
                dtRecords.Columns("Balance").SetOrdinal(dtRecords.Columns.Count - 4)
            End If
            If m_rptType = "invoices" Then
                If Not dtRecords.Columns.Contains("GLBalance") Then
                    dtRecords.Columns.Add("GLBalance", GetType(System.String))
                    dtRecords.Columns("GLBalance").SetOrdinal(dtRecords.Columns.Count - 4)
                End If
            End If
            For i = 0 To Me.dtRecords.Rows.Count - 1
                Me.dtRecords.Rows(i).Item("Balance") = Strings2.BalanceSuffix(Me.dtRecords.Rows(i).Item("CurrencySymbol").ToString, Convert.ToDecimal(Me.dtRecords.Rows(i).Item("BalanceValue")), "")
                If m_rptType = "invoices" Then
                    Me.dtRecords.Rows(i).Item("GLBalance") = Strings2.BalanceSuffix(My.Settings.CurrencySymbol, Convert.ToDecimal(Me.dtRecords.Rows(i).Item("GLBalanceValue")), "")
                End If

            Next


        Catch ex As Exception
            ErrorLog.WriteMsg(UnableToLoad(Me.Title), ex, False)
            Exit Sub
        End Try

    End Sub
    ''' <summary>
    ''' Removes at most one matching entry, scanning from the end; with Option Compare Text an entry
    ''' in different case also matches. Returns True whether or not anything was removed.
    ''' </summary>
    Private Function removeItemSearchValue(ByVal searchStr As String) As Boolean
        For i = dtSearchHistory.Rows.Count - 1 To 0 Step -1
            If searchStr = dtSearchHistory.Rows(i).Item(0) Then
                dtSearchHistory.Rows(i).Delete()
                dtSearchHistory.AcceptChanges()
                Return True
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Only moves the start by one page; going past the first page makes the start negative, and
    ''' setBody then draws nothing.
    ''' </summary>
    Private Sub hypPrevious_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        KeepAlive = False
        Me.pagerowstartcount -= rowspan
        setContent(False)
    End Sub
    Private Sub hypNext_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        KeepAlive = False
        Me.pagerowstartcount += rowspan
        setContent(False)
    End Sub
    ''' <summary>
    ''' Maps the selected position to an address type (0 Contacts, 1 Delivery, 2 Payment, 3 Swift);
    ''' any other index leaves AddressTypeID at its default. No selection skips the request and
    ''' leaves dtRecords as it was. The rows are shown as returned, with no balance formatting.
    ''' </summary>
    Private Sub loadAdrList()
        If lf = 0 Then Exit Sub
        Dim channel As ICommunicationObject = Nothing

        Try
            Dim AddressTypeID As gartara.ReportEnums.AddressTypes
            If cmbSelector2.SelectedIndex < 0 Then Exit Sub
            Me.Cursor = System.Windows.Input.Cursors.Wait
            If cmbSelector2.SelectedIndex = 0 Then
                AddressTypeID = gartara.ReportEnums.AddressTypes.Contacts
            ElseIf cmbSelector2.SelectedIndex = 1 Then
                AddressTypeID = gartara.ReportEnums.AddressTypes.Delivery
            ElseIf cmbSelector2.SelectedIndex = 2 Then
                AddressTypeID = gartara.ReportEnums.AddressTypes.Payment
            ElseIf cmbSelector2.SelectedIndex = 3 Then
                AddressTypeID = gartara.ReportEnums.AddressTypes.Swift
            End If
            Dim proxy As gartara.ICompany = globals1.ChannelFactoryC.CreateChannel
            channel = CType(proxy, ICommunicationObject)
            dtRecords = proxy.address_list(getSourceID(), AddressTypeID, 0, Convert.ToBoolean(Me.chkActiveAccountsFilter.IsChecked), My.Settings.UserID, globals1.m_UserS)
            CType(proxy, ICommunicationObject).Close()
            Me.Cursor = System.Windows.Input.Cursors.Arrow

        Catch ex As Exception
            If channel IsNot Nothing Then channel.Abort()
            ErrorLog.WriteMsg(UnableToLoad(Me.Title), ex, False)
            Exit Sub
        End Try


    End Sub
    ''' <summary>
    ''' Saves the selector indices under the same per-ledger key Page_Loaded reads, creating the key
    ''' path when it is missing. Registry errors are swallowed, so the search history below is
    ''' always saved.
    ''' </summary>
    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Dim rKey As RegistryKey
            rKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & m_Ledger, True)
            If (Not rKey Is Nothing) Then
                rKey.SetValue("filter", Me.StatusIndex.ToString)
                rKey.SetValue("address", Me.AddressIndex.ToString)
                rKey.SetValue("main", Me.cmbMainFilter.SelectedIndex.ToString)
                rKey.Close()
            Else
                Dim rConnection As RegistryKey = CType(Registry.CurrentUser.OpenSubKey("Software", True), RegistryKey)
                Dim rstartup As RegistryKey = rConnection.CreateSubKey("Beltevex")
                Dim rCompany As RegistryKey = rstartup.CreateSubKey(Me.Name & m_Ledger)
                rCompany.SetValue("filter", Me.StatusIndex.ToString)
                rCompany.SetValue("address", Me.AddressIndex.ToString)
                rCompany.SetValue("main", Me.cmbMainFilter.SelectedIndex.ToString)
                rCompany.Close()
                rstartup.Close()
                rConnection.Close()
            End If
        Catch ex As Exception

        End Try
        ' Writes the history to the same file getSearches reads, so recent searches survive a
        ' restart.
        settings.saveSearchIndexTable(dtSearchHistory, filepaths.LocalUserProgramData() & "\" & Me.Name & "_" & m_Ledger & "_items_index99.txt")
    End Sub
End Class
