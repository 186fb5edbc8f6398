' Lets a user build a list of stock-location rows, set a quantity and a destination location on
' each, check them against a service, and send the whole list as one location transfer. Rows come
' from a single-item lookup or from a filtered report fetched through service channels. They are
' held in dtRecords, which setContent and setBody redraw by hand into the grid dg1, one page of
' rowspan rows at a time. The field lf is set to 0 while code changes combo boxes, which stops
' their selection handlers from reloading. Settings and a preview copy of the table are restored
' in Page_Loaded and written back in Page_UnLoaded, and btnPrintAll_Click must run
' validateTransfer before it sends. With Option Compare Text, every string compared with = or <>,
' such as the column names in setContent and setBody, is compared without regard to case.
Option Compare Text
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports Microsoft.Win32
Imports mireto
Imports gartara
Imports gartara.serviceDataContracts
Imports pelrirex
Public Class BatchTransferPage
    Inherits Page
#Region "vars"

    ''' <summary>
    ''' Backing table for the grid and for every export. Sorting, LoadFilteredReport and
    ''' LoadLocationsbyItemNumber may replace it with a new table, so handlers must always reach it
    ''' through this field and never hold an older reference. The code relies on the columns
    ''' ItemNumber, Description, from, to, Quantity, Stock, Reserved, LocationID and LocationIDTo.
    ''' </summary>
    Private dtRecords As New DataTable
    ''' <summary>
    ''' Item number given to the constructor. When it is not empty, Page_Loaded opens in item mode
    ''' and loads only this item.
    ''' </summary>
    Private m_itemNo As String = String.Empty

    ''' <summary>
    ''' Reload guard: while it is 0, the selection handlers and loadPage return at once. Code sets
    ''' it to 0 around its own changes to combo boxes and back to 1 afterwards.
    ''' </summary>
    Private lf As Integer
    ''' <summary>
    ''' Date range handed to settings.DateInterval when the date filter (main filter index 9) is
    ''' active.
    ''' </summary>
    Private fromDate As Date
    Private tillDate As Date
    ''' <summary>
    ''' Zero-based window of rows shown on the current page, passed to RGrid.SetUpContentGrid.
    ''' setBody draws rows from the start up to the end minus one, and draws nothing when the two
    ''' are equal or the start is negative.
    ''' </summary>
    Private pagerowstartcount As Integer
    Private pagerowendcount As Integer
    ''' <summary>
    ''' Rows per page. Page n starts at row 15*(n-1); for example 31 rows give Ceiling(31/15) = 3
    ''' pages, and the last page starts at row 30.
    ''' </summary>
    Private rowspan As Integer = 15
    ''' <summary>
    ''' Holds the service the Navigating handler was attached to, so that Page_UnLoaded detaches it
    ''' from that same object.
    ''' </summary>
    Private m_navigationService As NavigationService
    ''' <summary>
    ''' False only while navigating to the item details page, so HasUpdatedRow skips the
    ''' unsaved-changes prompt. Page_Loaded sets it back to True.
    ''' </summary>
    Private m_MainFormClosing As Boolean = True
    Private dtWareHouse As New DataTable
#End Region
#Region "read linked item"
    ''' <summary>
    ''' An empty item number gives the normal mode, which uses the saved filters and the preview.
    ''' </summary>
    Public Sub New(itemNo As String)

        InitializeComponent()
        m_itemNo = itemNo

    End Sub
#End Region
#Region " load form"
    ''' <summary>
    ''' Runs on every load, including a return from the item details page. The Navigating handler is
    ''' attached every time, and Page_UnLoaded detaches it every time, so the page never holds two
    ''' subscriptions.
    ''' </summary>
    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        m_navigationService = NavigationService
        AddHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating

        ' KeepAlive is True only when the page is coming back from the item details page. In that
        ' case all setup is skipped and the list, paging and filters stay as the user left them.
        If Not KeepAlive Then
            ' Held at 0 through the setup so that the text, index and date changes below do not
            ' start loadPage through their change handlers.
            lf = 0
            fromDate = Now
            tillDate = Now
            DatePickerTransaction.SelectedDate = Now


            loadInvStat99()
            cmbItemNo.Text = ""

            getPlantIndex()

            Dim filter2 As Integer = -1
            ' Reads the per-page settings that saveIndexes writes, under a key named after the
            ' page. saveIndexes stores the flags as the strings "True" or "False", which
            ' Convert.ToBoolean parses back. A missing value falls back to the default shown
            ' (print on, main filter 0, sub-filter -1). When the key does not exist at all, the
            ' controls keep their designer values.
            Dim regKeyAppRoot As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)

            If Not regKeyAppRoot Is Nothing Then
                txtReference.Text = regKeyAppRoot.GetValue("reference", "")
                chkAlwaysPrint.IsChecked = Convert.ToBoolean(regKeyAppRoot.GetValue("print", 1))
                cmbMainFilter.SelectedIndex = Convert.ToInt32(regKeyAppRoot.GetValue("main", 0))
                filter2 = Convert.ToInt32(regKeyAppRoot.GetValue("filter2", -1))
                txtReference.Text = regKeyAppRoot.GetValue("reference", "")
                chkPreview.IsChecked = Convert.ToBoolean(regKeyAppRoot.GetValue("preview", 0))
                chkItemAdditive.IsChecked = Convert.ToBoolean(regKeyAppRoot.GetValue("itemadditive", 0))
                regKeyAppRoot.Close()

            End If
            lf = 0

            ' Item mode: the main filter is forced to the item lookup, and the item is loaded
            ' through getItem. getItem sets lf to 1 when it finishes, whether or not the item is
            ' found.
            If Not (m_itemNo = "") Then
                cmbMainFilter.SelectedIndex = 0
                dtRecords.Clear()
                getItem(m_itemNo)
                ' Marks the loaded rows Unchanged, so HasUpdatedRow only prompts after the user
                ' has edited a row.
                dtRecords.AcceptChanges()
            Else
                ' Preview mode restores the table that saveData wrote when the page last unloaded.
                If chkPreview.IsChecked Then
                    readData()
                End If
                loadFilter()
                ' loadFilter has just filled the sub-filter list, and setFilterBackGround may
                ' already have selected its first entry. The saved index overrides that choice; -1
                ' clears it. Because lf is still 0, this change does not reload anything.
                cmbFilter.SelectedIndex = filter2
                lf = 1
                ' A fresh load runs only when the preview gave no rows, so a restored preview is
                ' not overwritten.
                If dtRecords.Rows.Count = 0 Then
                    loadPage()
                    reset()
                End If
                cmbItemNo.Text = ""
                cmbItemNo.Focus()
                dtRecords.AcceptChanges()

            End If
        End If
        ' Cleared so that a normal navigation away saves the data and settings on unload, and so
        ' that the prompt applies again.
        KeepAlive = False
        m_MainFormClosing = True

    End Sub
    ''' <summary>
    ''' Cancelling the navigation keeps the user on the page when they choose Cancel in the
    ''' unsaved-changes prompt.
    ''' </summary>
    Private Sub NavigationService_Navigating(sender As Object, e As NavigatingCancelEventArgs)
        If HasUpdatedRow() = MessageBoxResult.Cancel Then
            e.Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Returns OK without asking while navigating to item details. Otherwise it shows the prompt at
    ''' the first row whose state is Modified and returns the user's choice. Added or deleted rows
    ''' never trigger the prompt.
    ''' </summary>
    Private Function HasUpdatedRow() As MessageBoxResult
        ' the purpose to handle the system back function 
        If Not m_MainFormClosing Then Return MessageBoxResult.OK

        If dtRecords.Rows.Count > 0 Then
            For i As Integer = 0 To dtRecords.Rows.Count - 1
                If dtRecords.Rows(i).RowState = DataRowState.Modified Then
                    Return MessageBox.Show(Strings1.ChangesHaveNotBeenSavedl(), Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
                End If
            Next
        End If
        Return MessageBoxResult.OK
    End Function

    Private Sub statBarSettings()
    End Sub

#End Region
#Region "menu"
    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        getHelpFile()
    End Sub

    ''' <summary>
    ''' The manual window opens without blocking, centred on the screen.
    ''' </summary>
    Private Sub getHelpFile()
        Dim noteWindows As New ManualWindow(UserManual.InventoryIndex, WindowTitle)
        noteWindows.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
        noteWindows.Show()
    End Sub


    ''' <summary>
    ''' Goes back in the navigation history when there is one, and otherwise opens a new dashboard
    ''' page.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)

        If NavigationService.CanGoBack Then
            NavigationService.GoBack()
        Else
            Dim nav As NavigationService = NavigationService.GetNavigationService(Me)
            Dim pg As New DashboardPage()
            nav.Navigate(pg)
        End If
    End Sub


#End Region
#Region "menuContext"

    ''' <summary>
    ''' Fills the destination warehouse list with own-company plants from the attribute cache. The
    ''' index is set to -1 so that no location list is fetched until the user picks a warehouse.
    ''' Returns False after a message box if the cache call throws.
    ''' </summary>
    Private Function getPlantIndex() As Boolean
        Try

            cmbWarehouseTransfer.SelectedValuePath = "PlantID"
            cmbWarehouseTransfer.DisplayMemberPath = "Name"

            cmbWarehouseTransfer.ItemsSource = AttributeCache.WarehouseIndex(DocumentEnums.PlantTypes.OwnCompany).DefaultView
            cmbWarehouseTransfer.SelectedIndex = -1

        Catch ex As Exception
            MsgBox("Database error - unable to load warehouse index")
            Return False
        End Try
        Return True
    End Function
#End Region
#Region "combo warehouse"
    ''' <summary>
    ''' Each change of destination warehouse refetches that warehouse's locations.
    ''' </summary>
    Private Sub cmbWarehouseTransfer_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        loadlocations()
        e.Handled = True
    End Sub

    Private Sub cmbWarehouseTransferLocation_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        e.Handled = True
    End Sub

    ''' <summary>
    ''' Clears the location list first, so it stays empty when no warehouse is selected or the
    ''' service call fails. Otherwise it asks the service for the selected plant's locations and
    ''' adds each value of the Location column as a plain item. The text is blanked afterwards, so
    ''' the user must choose or type a location.
    ''' </summary>
    Private Sub loadlocations()
        Dim dtL As DataTable
        Try
            cmbWarehouseTransferLocation.Items.Clear()
            If cmbWarehouseTransfer.SelectedIndex < 0 Then Exit Sub
            dtL = New DataTable
            Dim client As ICompany = globals1.ChannelFactoryC.CreateChannel()
            dtL = client.PlantLocationsLoad(True, cmbWarehouseTransfer.SelectedValue, My.Settings.UserID, globals1.m_UserS).Copy
            For i As Integer = 0 To dtL.Rows.Count - 1
                cmbWarehouseTransferLocation.Items.Add(dtL.Rows(i)("Location"))
            Next
            CType(client, System.ServiceModel.ICommunicationObject).Close()
            cmbWarehouseTransferLocation.Text = ""

        Catch ex As Exception
            Dim msg As String = Title & " , Error - Unable to load locations  "
            ErrorLog.WriteMsg(msg, ex, False)
            Exit Sub
        End Try
    End Sub
#End Region
#Region "save/copy to clipboard/excel/print "
    ''' <summary>
    ''' The id and reserved columns are marked Hidden on a copy only. The on-screen grid, which also
    ''' skips Hidden columns in setContent and setBody, keeps its own mapping unchanged.
    ''' </summary>
    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        Dim dt As New DataTable
        dt = dtRecords.Copy
        dt.Columns("LocationID").ColumnMapping = MappingType.Hidden
        dt.Columns("LocationIDTo").ColumnMapping = MappingType.Hidden
        dt.Columns("Reserved").ColumnMapping = MappingType.Hidden
        Clipboard.SetDataObject(Strings2.TableToString(dt, True), True)
    End Sub
    ''' <summary>
    ''' Same column hiding as the clipboard copy, applied to a copy that is passed to the Excel
    ''' export.
    ''' </summary>
    Private Sub btnExcelDatatable_Click(sender As Object, e As RoutedEventArgs)
        Dim ExcelPrintData As New ExcelPrintData

        Dim dt As New DataTable
        dt = dtRecords.Copy
        dt.Columns("LocationID").ColumnMapping = MappingType.Hidden
        dt.Columns("LocationIDTo").ColumnMapping = MappingType.Hidden
        dt.Columns("Reserved").ColumnMapping = MappingType.Hidden
        ExcelPrintData.CopyToExcel(dt, "")
    End Sub
    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        PrintNote()
    End Sub


#End Region
#Region "print"
    ''' <summary>
    ''' Prints a copy of the table with the id, stock and reserved columns marked Hidden.
    ''' </summary>
    Private Sub PrintNote()
        Dim m_DGridToPrint As New PrintGrids
        m_DGridToPrint.SourceTable = dtRecords.Copy
        m_DGridToPrint.SourceTable.Columns("LocationID").ColumnMapping = MappingType.Hidden
        m_DGridToPrint.SourceTable.Columns("Stock").ColumnMapping = MappingType.Hidden
        m_DGridToPrint.SourceTable.Columns("Reserved").ColumnMapping = MappingType.Hidden
        m_DGridToPrint.SourceTable.Columns("LocationIDTo").ColumnMapping = MappingType.Hidden
        Dim ref1 As String = txtReference.Text
        ' While the transfer button is still enabled, nothing has been sent, so the printout is
        ' labelled with the preview status instead of the reference. A successful transfer
        ' disables the button, and the real reference is then printed.
        If btnPrintAll.IsEnabled Then
            ref1 = Strings1.StatusPreview()
        End If
        m_DGridToPrint.PrintDatatable(Title, "Reference: " & ref1, "Status: " & txtCaptionText.Text, "", True, True, 1, 0)
    End Sub

#End Region
#Region "read/write"

    ''' <summary>
    ''' Loads the table that saveData wrote, which includes its schema, and returns the grid to page
    ''' one. If the file is absent the table stays empty. Read errors are logged, and the page
    ''' continues with whatever rows were read.
    ''' </summary>
    Private Sub readData()
        Try
            dtRecords.Clear()
            Dim datatable_path As String = System.IO.Path.Combine(filepaths.LocalUserProgramData(), "stock_transfer.xml")
            If My.Computer.FileSystem.FileExists(datatable_path) Then
                dtRecords.ReadXml(datatable_path)
                txtCaptionText.Text = Strings1.StatusPreview()

            End If
            setContent(True)
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToReadSavedIndexFile(Title), ex, False)
            Exit Sub
        End Try

    End Sub
    ''' <summary>
    ''' Refills the item combo with the recent item numbers, one per line. saveIndexes keeps at most
    ''' 12 of them. The file is optional.
    ''' </summary>
    Private Function loadInvStat99() As Boolean
        Try
            If My.Computer.FileSystem.FileExists(filepaths.LocalUserProgramData() & "\" & Me.Name & "_index99.txt") Then
                cmbItemNo.Items.Clear()
                Dim f As New System.IO.StreamReader(filepaths.LocalUserProgramData() & "\" & Me.Name & "_index99.txt", True)
                While f.Peek <> -1
                    cmbItemNo.Items.Add(f.ReadLine())
                End While
                f.Close()
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToReadSavedIndexFile(Title), ex, False)
            Return False
        End Try
        Return True
    End Function
#End Region
#Region "filters"
#Region "misc"
    ''' <summary>
    ''' Sub-filter source for the warehouse (1) and supplier (3) main filters. The source is cleared
    ''' first, so any other value leaves the sub-filter empty.
    ''' </summary>
    Private Function getPlantIndex(typeID As Integer) As Boolean
        Try
            cmbFilter.ItemsSource = Nothing

            cmbFilter.SelectedValuePath = "PlantID"
            cmbFilter.DisplayMemberPath = "Name"
            If typeID = 1 Then
                cmbFilter.ItemsSource = AttributeCache.WarehouseIndex(DocumentEnums.PlantTypes.Warehouse).DefaultView
            ElseIf typeID = 3 Then
                cmbFilter.ItemsSource = AttributeCache.WarehouseIndex(DocumentEnums.PlantTypes.Supplier).DefaultView
            End If

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Warehouse List"), ex, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Both a destination location and a destination warehouse are required before
    ''' validateDefaultReceiving applies them to the rows. A location type of 1 is passed for any
    ''' location record it creates.
    ''' </summary>
    Private Sub btnGoApplyReceiving_Click(sender As Object, e As RoutedEventArgs)
        If cmbWarehouseTransferLocation.Text = "" Then
            MessageBox.Show("Transfer location must be entered", Title, MessageBoxButton.OK)
            Exit Sub
        End If
        If cmbWarehouseTransfer.SelectedIndex < 0 Then
            MessageBox.Show("Transfer warehouse must be selected", Title, MessageBoxButton.OK)
            Exit Sub
        End If
        validateDefaultReceiving(cmbWarehouseTransfer.SelectedValue, cmbWarehouseTransferLocation.Text, Convert.ToInt32(1))
    End Sub
    ''' <summary>
    ''' Applies one destination to every row whose quantity is above 0 and clears the errors on all
    ''' rows. For each such row it looks up the item at that location in the plant. If there is no
    ''' match, it creates the location record and looks it up again. A single match sets
    ''' LocationIDTo and the "to" text; more than one match leaves the row unchanged. If a record
    ''' cannot be created, it stops with a message and returns False, leaving earlier rows already
    ''' updated.
    ''' </summary>
    Private Function validateDefaultReceiving(defaultPlantID As Integer, defaultLocation As String, LocTypeID As Integer) As Boolean
        Dim dt As New DataTable
        Try
            Dim loccount As Integer = 0
            Dim qcount As Integer = 0
            Dim client As ICompany = globals1.ChannelFactoryC.CreateChannel()

            ' Example: quantities 5, 0 and 2 give qcount 2, and if both lookups return one row
            ' each, loccount is 2 and the caption reads "2 Locations added".
            For Each r As DataRow In dtRecords.Rows

                r.ClearErrors()
                If r("Quantity") > 0 Then
                    qcount += 1
                    dt = client.ItemLocationVerify(r("ItemNumber").ToString, defaultLocation, defaultPlantID, 0, My.Settings.UserID, globals1.m_UserS).Copy
                    If dt.Rows.Count = 0 Then
                        Dim b As Boolean = UpdateFunctions.InsertNewLocationRecord(defaultPlantID, r("ItemNumber").ToString, defaultLocation, LocTypeID, 0, 0D)
                        If Not b Then MessageBox.Show("Unable to add new location record for: " & r("ItemNumber").ToString, Title, MessageBoxButton.OK) : CType(client, System.ServiceModel.ICommunicationObject).Close() : Return False
                        dt = client.ItemLocationVerify(r("ItemNumber").ToString, defaultLocation, defaultPlantID, 0, My.Settings.UserID, globals1.m_UserS).Copy
                    End If
                    If dt.Rows.Count = 1 Then
                        loccount += 1
                        r("LocationIDTo") = dt.Rows(0)("LocationID")
                        r("to") = cmbWarehouseTransfer.Text & " - " & defaultLocation
                    End If
                End If
            Next
            CType(client, System.ServiceModel.ICommunicationObject).Close()
            ' The message is only a hint; no rows were changed, because rows without a quantity
            ' are skipped above.
            If qcount = 0 Then MessageBox.Show("Please add transfer quantity before setting transfer location", Title)
            If loccount > 0 Then
                ' The redraw keeps the current page, because paging is not reset here.
                setContent(False)
                txtCaptionText.Text = loccount.ToString & " Locations added"

            End If

        Catch ex As Exception
            Dim msg As String = Title & " , Error  - unable to fill default locations "
            ErrorLog.WriteMsg(msg, ex, False)
            Return False
        End Try
        Return True
    End Function
#End Region
#Region "nav control"
    Private Sub cmbWarehouses_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Jumps to the page typed into the box. A number past the end is clamped to the last page. For
    ''' example, 40 rows with 9 typed gives Ceiling(40/15) = 3, so the start row is 30.
    ''' </summary>
    Private Sub lblCurrentPage_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        If (e.Key = Key.Enter Or e.Key = Key.Return Or e.Key = Key.Return) AndAlso isWholeNumber.valid(lblCurrentPage.Text) Then
            If dtRecords.Rows.Count = 0 Then Exit Sub
            Dim actualpage As Integer = CInt(lblCurrentPage.Text)

            If actualpage > Math.Ceiling(dtRecords.Rows.Count / rowspan) Then actualpage = Math.Ceiling(dtRecords.Rows.Count / rowspan)
            actualpage -= 1
            pagerowstartcount = rowspan * actualpage
            setContent(False)
            e.Handled = True
        End If
    End Sub
    Private Sub MouseUp_NavEndPage(sender As Object, e As MouseButtonEventArgs)
        ' The last page starts at rowspan times (pages - 1); 31 rows give 3 pages and start row
        ' 30. With an empty table the start becomes -15, and setBody then draws nothing.
        Dim pageCount As Integer = Math.Ceiling(dtRecords.Rows.Count / rowspan).ToString
        pageCount -= 1
        pagerowstartcount = rowspan * pageCount
        setContent(False)
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Rebuilds the grid from dtRecords. The column layout is: an auto column for the check boxes,
    ''' one column for each data column including hidden ones, so that data column j always sits in
    ''' grid column j+1, and a trailing auto column for the remove buttons. Passing True returns to
    ''' page one.
    ''' </summary>
    Private Sub setContent(resetPageCount As Boolean)

        If resetPageCount Then
            pagerowstartcount = 0
            pagerowendcount = 0
        End If
        RGrid.SetUpContentGrid(dg1, rowspan, pagerowstartcount, pagerowendcount, dtRecords.Rows.Count, txtRowCount, lblCurrentPage, lblPageCount, hypNext, hypPrevious)
        Dim columnoffset As Integer = 1
        Dim col1 As ColumnDefinition = New ColumnDefinition
        col1.Width = New GridLength(1, GridUnitType.Auto)
        dg1.ColumnDefinitions.Add(col1)
        ' colspan ends as the number of data columns plus 2. For example, 9 data columns give 11,
        ' and the separator and row backgrounds span that many columns.
        Dim colspan As Integer = 0
        colspan += 1
        For i As Integer = 0 To dtRecords.Columns.Count - columnoffset
            colspan += 1

            Dim col As ColumnDefinition = New ColumnDefinition
            If dtRecords.Columns(i).ColumnName = "ItemNumber" Then
                col.Width = New GridLength(1, GridUnitType.Auto)
                col.MinWidth = 110
                dg1.ColumnDefinitions.Add(col)
            ElseIf dtRecords.Columns(i).ColumnName = "Description" Then
                col.Width = New GridLength(1, GridUnitType.Star)
                dg1.ColumnDefinitions.Add(col)
            ElseIf dtRecords.Columns(i).ColumnName = "from" Then
                col.Width = New GridLength(1, GridUnitType.Star)
                dg1.ColumnDefinitions.Add(col)
            ElseIf dtRecords.Columns(i).ColumnName = "to" Then
                col.Width = New GridLength(1, GridUnitType.Star)
                dg1.ColumnDefinitions.Add(col)
            ElseIf dtRecords.Columns(i).ColumnName = "Quantity" Then
                col.Width = New GridLength(1, GridUnitType.Auto)
                col.MinWidth = 100
                dg1.ColumnDefinitions.Add(col)
            Else
                col.Width = New GridLength(1, GridUnitType.Auto)

                dg1.ColumnDefinitions.Add(col)
            End If
        Next
        If colspan = 0 Then colspan = 1
        Dim coldload As ColumnDefinition = New ColumnDefinition
        coldload.Width = New GridLength(1, GridUnitType.Auto)
        dg1.ColumnDefinitions.Add(coldload)
        colspan += 1
        ' Headers are drawn only for the six visible columns that setBody fills. Any other visible
        ' column gets an empty grid column.
        For i As Integer = 0 To dtRecords.Columns.Count - columnoffset
            If dtRecords.Columns(i).ColumnMapping <> MappingType.Hidden Then
                ' Stock and Quantity headers are centred, because alignCentre overrides the left
                ' alignment.
                If dtRecords.Columns(i).ColumnName.ToString = "Stock" OrElse dtRecords.Columns(i).ColumnName.ToString = "Quantity" Then
                    dg1.Children.Add(getColHeaderTextblock(0, (i + 1), Strings2.setMiddleSpace(dtRecords.Columns(i).ColumnName.ToString), True, Strings2.setMiddleSpace(dtRecords.Columns(i).ColumnName.ToLower), True))
                ElseIf dtRecords.Columns(i).ColumnName.ToString = "ItemNumber" OrElse dtRecords.Columns(i).ColumnName.ToString = "Description" OrElse dtRecords.Columns(i).ColumnName.ToString = "from" OrElse dtRecords.Columns(i).ColumnName.ToString = "to" Then
                    dg1.Children.Add(getColHeaderTextblock(0, (i + 1), Strings2.setMiddleSpace(dtRecords.Columns(i).ColumnName.ToString), True, Strings2.setMiddleSpace(dtRecords.Columns(i).ColumnName.ToLower)))
                End If
            End If
        Next

        ' The separator line fills grid row 1, which is why data rows start at grid row 2.
        Dim r As System.Windows.Shapes.Rectangle = New System.Windows.Shapes.Rectangle()
        r.HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch
        r.Stroke = System.Windows.Media.Brushes.DarkGray
        r.StrokeThickness = 2
        Grid.SetRow(r, 1)
        Grid.SetColumn(r, 0)
        Grid.SetColumnSpan(r, colspan)
        dg1.Children.Add(r)
        setBody(columnoffset, colspan)
    End Sub
    ''' <summary>
    ''' Draws rows from pagerowstartcount to pagerowendcount - 1, one grid row each, starting at
    ''' grid row 2. Every control stores its dtRecords row index in Tag, and the click and edit
    ''' handlers use it to find their row, so the Tags must match the row order of the current
    ''' table.
    ''' </summary>
    Private Sub setBody(columnoffset As Integer, colspan As Integer)
        If pagerowstartcount < 0 Then Exit Sub
        If pagerowstartcount = pagerowendcount Then Exit Sub
        Dim row As Integer = 2
        Dim j As Integer
        For i As Integer = pagerowstartcount To pagerowendcount - 1

            ' Even grid rows get a StackPanel background and odd rows a Border, both spanning
            ' colspan columns, which gives the alternating row look.
            If row Mod 2 = 0 Then
                dg1.Children.Add(RGrid.StackPanel(row, 0, colspan))
            Else
                dg1.Children.Add(RGrid.Border(row, 0, colspan))
            End If

            dg1.Children.Add(getCheckBox(row, 0, "", "", i))
            ' When this loop ends, j equals Columns.Count, so the remove button added after it
            ' lands in the trailing column that setContent created last.
            For j = 0 To dtRecords.Columns.Count - columnoffset
                If dtRecords.Columns(j).ColumnMapping <> MappingType.Hidden Then
                    If dtRecords.Columns(j).ColumnName = "ItemNumber" Then
                        dg1.Children.Add(getTextblockItemNoHyperLink(row, j + 1, dtRecords.Rows(i).Item("ItemNumber"), i))
                    ElseIf dtRecords.Columns(j).ColumnName = "from" Then
                        dg1.Children.Add(getTextblockItemFromLocationsHyperLink(row, j + 1, dtRecords.Rows(i).Item("from"), dtRecords.Rows(i).Item("ItemNumber"), i))
                    ElseIf dtRecords.Columns(j).ColumnName = "to" Then
                        dg1.Children.Add(getTextblockItemLocationsHyperLink(row, j + 1, dtRecords.Rows(i).Item("to"), dtRecords.Rows(i).Item("ItemNumber"), i))
                    ElseIf dtRecords.Columns(j).ColumnName = "Quantity" Then
                        dg1.Children.Add(getContentTextbox(row, j + 1, Convert.ToDecimal(dtRecords.Rows(i).Item(j)).ToString("N0"), i, HorizontalAlignment.Left))
                    ElseIf dtRecords.Columns(j).ColumnName = "Stock" Then
                        dg1.Children.Add(RGrid.ContentTextblock(row, j + 1, Convert.ToDecimal(dtRecords.Rows(i).Item(j)).ToString("N0"), HorizontalAlignment.Center, System.Windows.Media.Brushes.Gray))
                    ElseIf dtRecords.Columns(j).ColumnName = "from" OrElse dtRecords.Columns(j).ColumnName = "Description" Then
                        dg1.Children.Add(RGrid.ContentTextblock(row, j + 1, dtRecords.Rows(i).Item(j).ToString, HorizontalAlignment.Left, True))
                    End If
                End If
            Next


            dg1.Children.Add(getRemoveBtn(row, j + 1, i))
            row += 1
        Next
    End Sub

    ''' <summary>
    ''' Editable quantity cell. It is green when a quantity above 0 is set, and yellow with the
    ''' error text as tooltip when validateTransfer has flagged Quantity. The error check comes
    ''' second, so it wins.
    ''' </summary>
    Private Function getContentTextbox(gridrow As Integer, col As Integer, Text As String, linkrow As Integer, HorizontalAlignment As HorizontalAlignment) As TextBox

        Dim txtbox As TextBox = New TextBox

        txtbox.IsUndoEnabled = False
        txtbox.Text = Text
        txtbox.ToolTip = "Enter transfer quantity "
        txtbox.Tag = linkrow
        txtbox.Foreground = System.Windows.Media.Brushes.DarkBlue
        txtbox.Background = System.Windows.Media.Brushes.Transparent
        ' Both Enter and moving the mouse away commit the typed value through updateQuantity.
        AddHandler txtbox.KeyDown, AddressOf TextBoxEditMode_KeyDown
        AddHandler txtbox.MouseEnter, AddressOf RGrid.TextBoxEditMode_MouseEnter
        AddHandler txtbox.MouseLeave, AddressOf TextBoxEditMode_MouseLeave
        txtbox.Margin = New Thickness(5, 0, 10, 0)
        If dtRecords.Rows(linkrow)("Quantity") > 0 Then
            txtbox.Background = System.Windows.Media.Brushes.LightGreen
            txtbox.ToolTip = "transfer preview"

        End If
        If dtRecords.Rows(linkrow).GetColumnError("Quantity") <> "" Then
            txtbox.Background = System.Windows.Media.Brushes.Yellow
            txtbox.ToolTip = dtRecords.Rows(linkrow).GetColumnError("Quantity").ToString
        End If
        txtbox.TextWrapping = TextWrapping.NoWrap

        txtbox.BorderBrush = System.Windows.Media.Brushes.LightBlue
        txtbox.BorderThickness = New Thickness(0)
        txtbox.VerticalAlignment = VerticalAlignment.Stretch
        txtbox.VerticalContentAlignment = VerticalAlignment.Center
        txtbox.HorizontalAlignment = HorizontalAlignment.Stretch
        txtbox.HorizontalContentAlignment = HorizontalAlignment.Center
        Grid.SetRow(txtbox, gridrow)
        Grid.SetColumn(txtbox, col)

        Return txtbox
    End Function
    Private Sub TextBoxEditMode_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Enter Then
            Dim txt As TextBox = e.Source
            updateQuantity(txt)
            e.Handled = True
        End If
    End Sub

    Private Sub TextBoxEditMode_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim txt As TextBox = e.Source
        updateQuantity(txt)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Writes a parsed whole number into the row only when it differs from the stored quantity,
    ''' which leaves the row Modified for HasUpdatedRow. The grid is not redrawn; only this box's
    ''' colour and tooltip change.
    ''' </summary>
    Private Sub updateQuantity(ByRef txt As TextBox)
        Dim r As Integer = Convert.ToInt32(txt.Tag)

        Dim a As Integer
        If isWholeNumber.TryParse(txt.Text, a) Then
            If a <> dtRecords.Rows(r)(("Quantity")) Then
                txt.ToolTip = Strings1.StatusPreview()
                txt.Background = System.Windows.Media.Brushes.LightGreen
                dtRecords.Rows(r)("Quantity") = -1
                dtRecords.Rows(r)("Quantity") = a
            End If
            txt.BorderThickness = New Thickness(0)
        ElseIf a < 0 Then
            txt.Background = System.Windows.Media.Brushes.Yellow
            txt.ToolTip = "Value must be a number"
        Else
            If dtRecords.Rows(r)("Quantity") <> 0 Then
                dtRecords.Rows(r)("Quantity") = a
            End If

            txt.Background = System.Windows.Media.Brushes.Transparent
            txt.ToolTip = "Enter quantity "
            txt.BorderThickness = New Thickness(0)
        End If

    End Sub
    ''' <summary>
    ''' Item number cell. Clicking it opens the item details page. It turns yellow when
    ''' validateTransfer has set an error on ItemNumber.
    ''' </summary>
    Private Function getTextblockItemNoHyperLink(row As Integer, col As Integer, Text As String, linkrow As Integer) As TextBlock
        Dim txt As TextBlock = New TextBlock
        txt.ToolTip = "View item details"
        txt.Tag = linkrow
        txt.Foreground = System.Windows.Media.Brushes.Black
        AddHandler txt.MouseLeftButtonUp, AddressOf HyperLinkforItemNo_MouseUp
        AddHandler txt.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
        AddHandler txt.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave
        txt.Text = Text
        txt.Margin = New Thickness(5, 0, 10, 0)
        ' test if record has been edited get cell error
        If dtRecords.Rows(linkrow).GetColumnError("ItemNumber") <> "" Then
            txt.Background = System.Windows.Media.Brushes.Yellow
            txt.ToolTip = dtRecords.Rows(linkrow).GetColumnError("ItemNumber").ToString
        End If
        txt.HorizontalAlignment = HorizontalAlignment.Left
        txt.VerticalAlignment = VerticalAlignment.Center
        Grid.SetRow(txt, row)
        Grid.SetColumn(txt, col)

        Return txt
    End Function

    ''' <summary>
    ''' Destination cell, drawn blue as a link. Clicking it opens the location chooser. It turns
    ''' yellow with the error text when validateTransfer has set an error on "to".
    ''' </summary>
    Private Function getTextblockItemLocationsHyperLink(row As Integer, col As Integer, Text As String, ItemNumber As String, linkrow As Integer) As TextBlock
        Dim txt As TextBlock = New TextBlock
        txt.ToolTip = "View item location details"
        txt.Tag = linkrow
        txt.Foreground = System.Windows.Media.Brushes.Blue
        AddHandler txt.MouseLeftButtonUp, AddressOf ItemLocationsHyperLinko_MouseUp
        AddHandler txt.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
        AddHandler txt.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave
        txt.Text = Text
        txt.Margin = New Thickness(5, 0, 10, 0)
        ' test if record has been edited get cell error
        If dtRecords.Rows(linkrow).GetColumnError("to") <> "" Then
            txt.Background = System.Windows.Media.Brushes.Yellow
            txt.ToolTip = dtRecords.Rows(linkrow).GetColumnError("to").ToString
        End If

        txt.HorizontalAlignment = HorizontalAlignment.Left
        txt.VerticalAlignment = VerticalAlignment.Center
        Grid.SetRow(txt, row)
        Grid.SetColumn(txt, col)

        Return txt
    End Function

    ''' <summary>
    ''' Source cell. Clicking it only shows the source location; errors set on "from" are not shaded
    ''' here.
    ''' </summary>
    Private Function getTextblockItemFromLocationsHyperLink(row As Integer, col As Integer, Text As String, ItemNumber As String, linkrow As Integer) As TextBlock
        Dim txt As TextBlock = New TextBlock
        txt.ToolTip = "View item location details"
        txt.Tag = linkrow
        txt.Foreground = System.Windows.Media.Brushes.Black
        AddHandler txt.MouseLeftButtonUp, AddressOf ItemLocationsFromHyperLink_MouseUp
        AddHandler txt.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
        AddHandler txt.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave
        txt.Text = Text
        txt.Margin = New Thickness(5, 0, 10, 0)

        txt.HorizontalAlignment = HorizontalAlignment.Left
        txt.VerticalAlignment = VerticalAlignment.Center
        Grid.SetRow(txt, row)
        Grid.SetColumn(txt, col)

        Return txt
    End Function

    ''' <summary>
    ''' KeepAlive = True and m_MainFormClosing = False must be set before Navigate runs.
    ''' Page_UnLoaded then skips saving, HasUpdatedRow skips the prompt, and Page_Loaded on return
    ''' skips all setup.
    ''' </summary>
    Private Sub HyperLinkforItemNo_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim Clicked As TextBlock = e.Source
        Dim linkrow As Integer = Clicked.Tag
        KeepAlive = True
        m_MainFormClosing = False
        Dim itemWindows As ItemDetailsPage = New ItemDetailsPage(dtRecords.Rows(linkrow)("ItemNumber"))
        NavigationService.Navigate(itemWindows)
        Clicked.Foreground = System.Windows.Media.Brushes.DarkRed
    End Sub

    ''' <summary>
    ''' Shows the source location modally, centred on the primary screen. The dialog result is not
    ''' used.
    ''' </summary>
    Private Sub ItemLocationsFromHyperLink_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

        Dim Clicked As TextBlock = e.Source
        Dim frm As inv_find_location_win_dlg = New inv_find_location_win_dlg(dtRecords.Rows(Clicked.Tag)("ItemNumber"), dtRecords.Rows(Clicked.Tag)("LocationID"))

        frm.Top = (SystemParameters.PrimaryScreenHeight - frm.Height) / 2
        frm.Left = (SystemParameters.PrimaryScreenWidth - frm.Width) / 2

        Dim isActivated As Boolean? = True
        If frm.ShowDialog = isActivated Then

        End If
        Clicked.Foreground = System.Windows.Media.Brushes.DarkRed
    End Sub
    ''' <summary>
    ''' Lets the user pick a destination location for the row. A choice equal to the row's source
    ''' LocationID is refused, and the row stays unchanged.
    ''' </summary>
    Private Sub ItemLocationsHyperLinko_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

        Dim Clicked As TextBlock = e.Source
        Dim frm As inv_find_location_win_dlg = New inv_find_location_win_dlg(dtRecords.Rows(Clicked.Tag)("ItemNumber"), dtRecords.Rows(Clicked.Tag)("LocationIDto"))

        frm.Top = (SystemParameters.PrimaryScreenHeight - frm.Height) / 2
        frm.Left = (SystemParameters.PrimaryScreenWidth - frm.Width) / 2

        Dim isActivated As Boolean? = True
        If frm.ShowDialog = isActivated Then
            If frm.returnStockLocationID = dtRecords.Rows(Clicked.Tag)("LocationID") Then
                MessageBox.Show("Location Error - From Location is the same as To Location", Title, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            ' DataTable looks up column names without regard to case, so "LocationIDto" here
            ' addresses the LocationIDTo column. The white background only clears the yellow on
            ' screen; the row's column error stays until the next validation.
            dtRecords.Rows(Clicked.Tag)("LocationIDto") = frm.returnStockLocationID
            dtRecords.Rows(Clicked.Tag)("to") = frm.returnWarehouse & " - " & frm.returnLoc
            Clicked.Text = frm.returnWarehouse & " - " & frm.returnLoc
            Clicked.Background = System.Windows.Media.Brushes.White
        End If
        Clicked.Foreground = System.Windows.Media.Brushes.DarkRed
    End Sub

    ''' <summary>
    ''' Checked when the row's quantity equals its stock, meaning the whole stock is being
    ''' transferred.
    ''' </summary>
    Private Function getCheckBox(row As Integer, col As Integer, Text As String, ItemNumber As String, linkrow As Integer) As CheckBox
        Dim chk As CheckBox = New CheckBox
        chk.ToolTip = "transfer all"
        chk.Tag = linkrow
        chk.Foreground = System.Windows.Media.Brushes.Black
        AddHandler chk.Click, AddressOf chkTransfer_Click
        chk.Margin = New Thickness(5, 0, 10, 0)
        If dtRecords.Rows(linkrow)("Stock") = dtRecords.Rows(linkrow)("Quantity") Then chk.IsChecked = True
        chk.HorizontalAlignment = HorizontalAlignment.Left
        chk.VerticalAlignment = VerticalAlignment.Center
        Grid.SetRow(chk, row)
        Grid.SetColumn(chk, col)

        Return chk
    End Function

    ''' <summary>
    ''' Ticking sets the quantity to the full stock, and unticking sets it to 0. The visible
    ''' quantity box is updated directly, without a redraw.
    ''' </summary>
    Private Sub chkTransfer_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim chk As CheckBox = e.Source
        Dim linkrow As Integer = chk.Tag
        If chk.IsChecked Then
            dtRecords.Rows(linkrow)("Quantity") = dtRecords.Rows(linkrow)("Stock")
        Else
            dtRecords.Rows(linkrow)("Quantity") = 0
        End If
        ' Finds the quantity box as the sixth child added after this row's check box. This offset
        ' depends on the column order and on which columns setBody draws a cell for, so changing
        ' either means changing this number.
        Dim txt As TextBox = dg1.Children(dg1.Children.IndexOf(chk) + 6)
        txt.Text = Convert.ToDecimal(dtRecords.Rows(linkrow)("Quantity")).ToString("N0")
        If dtRecords.Rows(linkrow)("Quantity") = 0 Then
            txt.Background = System.Windows.Media.Brushes.Transparent
            txt.ToolTip = "Enter transfer quantity "


        Else
            txt.Background = System.Windows.Media.Brushes.LightGreen
            txt.ToolTip = "transfer preview"

        End If

    End Sub


    Private Sub TextBlockforHyperLink_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim Clicked As TextBlock = e.Source
        Clicked.TextDecorations = System.Windows.TextDecorations.Underline
    End Sub

    Private Sub TextBlockforHyperLink_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim Clicked As TextBlock = e.Source
        Clicked.TextDecorations = Nothing
    End Sub

    ''' <summary>
    ''' Column header with a right-click menu for sorting. Both menu items store the grid column
    ''' number (data column index plus one) in Tag, and the sort handlers pass that number to
    ''' tableSort.sorted.
    ''' </summary>
    Private Function getColHeaderTextblock(row As Integer, col As Integer, Text As String, alignleft As Boolean, Tooltip As String, Optional alignCentre As Boolean = False) As TextBlock
        ' declare new text block
        Dim txtBlock As TextBlock = New TextBlock
        txtBlock.Margin = New Thickness(5, 0, 10, 0)
        txtBlock.Text = Text
        txtBlock.ToolTip = Tooltip


        If alignleft Then
            txtBlock.HorizontalAlignment = HorizontalAlignment.Left
        Else
            txtBlock.HorizontalAlignment = HorizontalAlignment.Right
        End If
        If alignCentre Then txtBlock.HorizontalAlignment = HorizontalAlignment.Center
        txtBlock.VerticalAlignment = VerticalAlignment.Center
        txtBlock.FontSize = 12
        txtBlock.FontWeight = FontWeights.Normal
        ' the sort functions
        Dim contextMenu As ContextMenu = New ContextMenu()
        Dim menuItemAsc As MenuItem = New MenuItem
        menuItemAsc.Tag = col
        menuItemAsc.Header = "Ascending"
        AddHandler menuItemAsc.Click, AddressOf ContextMenuSortAscending_Click
        Dim menuItemDesc As MenuItem = New MenuItem
        menuItemDesc.Tag = col
        menuItemDesc.Header = "Descending"
        AddHandler menuItemDesc.Click, AddressOf ContextMenuSortDescending_Click
        contextMenu.Items.Add(menuItemAsc)
        contextMenu.Items.Add(menuItemDesc)
        txtBlock.ContextMenu = contextMenu
        Grid.SetRow(txtBlock, row)
        Grid.SetColumn(txtBlock, col)

        Return txtBlock
    End Function

    ''' <summary>
    ''' Replaces dtRecords with a sorted copy and returns to page one. The Tag indexes of the old
    ''' controls no longer match once the table is reordered, which is why the grid is fully
    ''' redrawn.
    ''' </summary>
    Private Sub ContextMenuSortAscending_Click(sender As Object, e As RoutedEventArgs)
        Dim clickedItem As MenuItem = e.Source
        dtRecords = tableSort.sorted(dtRecords, clickedItem.Tag, True, Nothing).Copy()
        setContent(True)
    End Sub

    Private Sub ContextMenuSortDescending_Click(sender As Object, e As RoutedEventArgs)
        Dim clickedItem As MenuItem = e.Source
        dtRecords = tableSort.sorted(dtRecords, clickedItem.Tag, False, Nothing).Copy()
        setContent(True)
    End Sub

    ''' <summary>
    ''' Moves the window back one page. There is no bounds check here; the new start goes straight
    ''' to setContent.
    ''' </summary>
    Private Sub hypPrevious_Click(sender As Object, e As RoutedEventArgs)
        KeepAlive = False
        pagerowstartcount -= rowspan

        setContent(False)
    End Sub
    Private Sub hypNext_Click(sender As Object, e As RoutedEventArgs)
        KeepAlive = False
        pagerowstartcount += rowspan
        setContent(False)
    End Sub

    ''' <summary>
    ''' Remove button with an icon loaded from a pack URI. Tag holds the dtRecords row index.
    ''' </summary>
    Private Function getRemoveBtn(row As Integer, col As Integer, linkrow As Integer) As Button
        Dim btn As Button = New Button

        btn.Style = FindResource(ToolBar.ButtonStyleKey)
        btn.ToolTip = Strings1.ToolTipRemoveFromPreview()

        Dim img As Image = New Image
        Dim pack As String = "pack://application:,,,/pelrirex;component/images/delete_16_d.png"

        Dim imgs As ImageSource = TryCast(New ImageSourceConverter().ConvertFromString(pack), ImageSource)
        img.Source = imgs
        btn.Content = img
        btn.Tag = linkrow
        AddHandler btn.Click, AddressOf btnRemove_Click
        btn.Margin = New Thickness(10, 0, 15, 0)
        btn.HorizontalAlignment = HorizontalAlignment.Stretch
        btn.VerticalAlignment = VerticalAlignment.Stretch
        Grid.SetRow(btn, row)
        Grid.SetColumn(btn, col)

        Return btn
    End Function

    ''' <summary>
    ''' Delete followed by AcceptChanges removes the row from the table for good, so every later row
    ''' moves down one index. The full redraw then gives the remaining controls new Tags. Both ends
    ''' of the page window are moved back by one and floored at 0.
    ''' </summary>
    Private Sub btnRemove_Click(sender As Object, e As RoutedEventArgs)
        Dim clickedItem As Button = e.Source
        Dim i As Integer = clickedItem.Tag
        dtRecords.Rows(i).Delete()
        dtRecords.Rows(i).AcceptChanges()
        dg1.Children.RemoveAt(i + 2)
        pagerowstartcount -= 1
        pagerowendcount -= 1
        If pagerowstartcount < 0 Then pagerowstartcount = 0
        If pagerowendcount < 0 Then pagerowendcount = 0
        setContent(False)
    End Sub
#End Region
#Region "item"
    Private Sub btnGoGetItem_Click(sender As Object, e As RoutedEventArgs)
        getItem(cmbItemNo.Text)
    End Sub

    ''' <summary>
    ''' The search dialog is a Windows Forms dialog. lf is 0 while the combo text is set, so that
    ''' change does not also call getItem; getItem then loads the chosen item once.
    ''' </summary>
    Private Sub btnViewAdditionalSearch_Click(sender As Object, e As RoutedEventArgs)
        Dim frm As New frmInvSearch1
        frm.ShowDialog()
        If frm.DialogResult = Forms.DialogResult.OK Then
            lf = 0
            cmbItemNo.Text = frm.findItem
            lf = 1
            getItem(frm.findItem)
        End If
        frm.Dispose()
    End Sub

    ''' <summary>
    ''' Picking an entry from the recent-items list loads that item. The handler is ignored while lf
    ''' is 0.
    ''' </summary>
    Private Sub cmbItemNo_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        If e.AddedItems.Count > 0 Then getItem(e.AddedItems(0).ToString)
        e.Handled = True
    End Sub
    Private Sub cmbItemNo_Keydown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Enter Or e.Key = Key.Return Or e.Key = Key.Return Then
            getItem(cmbItemNo.Text)
            cmbItemNo.Focus()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Tries an exact item header lookup first, then a search. Only a single match is accepted.
    ''' That item is moved to the top of the recent list, with any duplicates removed, and the
    ''' filters and list are reloaded. loadPage in item mode reads Items(0), which is why the insert
    ''' at index 0 comes before it. Zero or several matches put the typed text back and set a
    ''' not-found tooltip.
    ''' </summary>
    Private Function getItem(ItemNo As String) As Boolean
        If ItemNo Is Nothing Then ItemNo = ""
        Try
            cmbItemNo.Focus()
            Dim dt As New DataTable
            dt.MinimumCapacity = 1
            dt = Functions1.ItemHeader(ItemNo, False)
            If dt.Rows.Count = 0 Then
                cmbItemNo.Focus()
                dt = Functions1.ItemSearch(ItemNo).Copy
            End If
            If dt.Rows.Count = 1 Then
                ' lf is held at 0 while the combo is edited, so its SelectionChanged handler does
                ' not call getItem again.
                lf = 0
                cmbItemNo.ToolTip = Strings1.RecordFound()
                ItemNo = dt.Rows(0)("ItemNumber")
                cmbItemNo.Text = ""
                removeSearchValue(dt.Rows(0)("ItemNumber"))
                cmbItemNo.Items.Insert(0, dt.Rows(0)("ItemNumber"))
                lf = 1
                loadFilter()

                loadPage()


            Else
                lf = 0
                cmbItemNo.Text = ItemNo
                cmbItemNo.ToolTip = Strings1.RecordNotFound()
                lf = 1
            End If


        Catch ex As Exception
            Dim msg As String = Title & " , Error  - unable to get item data (2)  "
            ErrorLog.WriteMsg(msg, ex, False)
            Return False

        End Try

        Return True

    End Function

    ''' <summary>
    ''' Items.Remove takes out one occurrence at a time, so the method calls itself until no copy of
    ''' the value remains.
    ''' </summary>
    Private Function removeSearchValue(searchStr As String) As Boolean

        If cmbItemNo.Items.Contains(searchStr) Then
            cmbItemNo.Items.Remove(searchStr)
            removeSearchValue(searchStr)
        End If
        Return True
    End Function
#End Region
#End Region
#Region "refresh data"
    ''' <summary>
    ''' loadFilter runs with lf at 0, so selection changes it makes in the sub-filter do not reload.
    ''' The list is then loaded once with the new filter.
    ''' </summary>
    Private Sub cmbMainFilter_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        lf = 0
        loadFilter()
        lf = 1
        loadPage()
        e.Handled = True
    End Sub
    Private Sub cmbFilter_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        loadPage()
    End Sub
    Private Sub preFilterCheck() ' for future using 
        loadPage()
    End Sub
    ''' <summary>
    ''' Clears the list and reloads it for the current filter.
    ''' </summary>
    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs)
        KeepAlive = False
        dtRecords.Clear()
        loadPage()
    End Sub
    ''' <summary>
    ''' Picks the service report type from the main filter; the numbers are report type codes passed
    ''' to the service. Index 0 loads the newest recent item. Its rows are added to the existing
    ''' list when additive is ticked, and the list is cleared first otherwise. With no recent items
    ''' it returns without redrawing. Indexes 1 and 4 use the same report type and differ only in
    ''' the sub-filter list that loadFilter fills. Index 9 does not clear first, but
    ''' LoadFilteredReport replaces the table anyway.
    ''' </summary>
    Private Sub loadPage()
        If lf = 0 Then Exit Sub
        If cmbMainFilter.SelectedIndex = 0 Then
            Dim itm As String = ""
            If cmbItemNo.Items.Count > 0 Then
                itm = cmbItemNo.Items(0).ToString
                If Not chkItemAdditive.IsChecked Then dtRecords.Clear()
                LoadLocationsbyItemNumber(3001, itm)
            Else
                Exit Sub
            End If
        ElseIf cmbMainFilter.SelectedIndex = 1 Then
            dtRecords.Clear()
            LoadFilteredReport(2199)
        ElseIf cmbMainFilter.SelectedIndex = 2 Then
            dtRecords.Clear()
            LoadFilteredReport(3009)
        ElseIf cmbMainFilter.SelectedIndex = 3 Then
            dtRecords.Clear()
            LoadFilteredReport(3111)
        ElseIf cmbMainFilter.SelectedIndex = 4 Then
            dtRecords.Clear()
            LoadFilteredReport(2199)
        ElseIf cmbMainFilter.SelectedIndex = 5 Then
            dtRecords.Clear()
            LoadFilteredReport(3113)
        ElseIf cmbMainFilter.SelectedIndex = 6 Then
            dtRecords.Clear()
            LoadFilteredReport(3115)
        ElseIf cmbMainFilter.SelectedIndex = 7 Then
            dtRecords.Clear()
            LoadFilteredReport(3117)
        ElseIf cmbMainFilter.SelectedIndex = 8 Then
            dtRecords.Clear()
            LoadFilteredReport(3119)
        ElseIf cmbMainFilter.SelectedIndex = 9 Then
            LoadFilteredReport(4001)
        End If
        ' Any reload re-enables the transfer button and returns to page one.
        reset()
        setContent(True)
    End Sub

    ''' <summary>
    ''' Shows the controls that the main filter needs and fills the sub-filter list. The date
    ''' controls and the sub-filter are hidden first; setFilterDisplayMode then shows either the
    ''' sub-filter or the item controls.
    ''' </summary>
    Private Sub loadFilter()


        setFilterDisplayModeDatePicker(False)
        If cmbMainFilter.SelectedIndex = 0 Then

            setFilterDisplayMode(False)
        ElseIf cmbMainFilter.SelectedIndex = 1 Then
            getPlantIndex(1)

            setFilterDisplayMode(True)
        ElseIf cmbMainFilter.SelectedIndex = 2 Then
            setFilterDisplayMode(True)
            cmbFilter.SelectedValuePath = "CategoryID"
            cmbFilter.DisplayMemberPath = "Display"

            cmbFilter.ItemsSource = AttributeCache.ItemCategoryAsIndentedTreeStructure().DefaultView
        ElseIf cmbMainFilter.SelectedIndex = 3 Then
            setFilterDisplayMode(True)
            cmbFilter.SelectedValuePath = "LevelsID"
            cmbFilter.DisplayMemberPath = "Levels"
            cmbFilter.ItemsSource = Functions1.InventoryBOMCodes().DefaultView
        ElseIf cmbMainFilter.SelectedIndex = 4 Then
            setFilterDisplayMode(True)
            getPlantIndex(3)
        ElseIf cmbMainFilter.SelectedIndex = 5 Then
            setFilterDisplayMode(True)
            cmbFilter.SelectedValuePath = "CodeID"
            cmbFilter.DisplayMemberPath = "CodeName"
            cmbFilter.ItemsSource = Functions1.ItemBrandCodes().DefaultView
        ElseIf cmbMainFilter.SelectedIndex = 6 Then
            setFilterDisplayMode(True)
            cmbFilter.SelectedValuePath = "CodeID"
            cmbFilter.DisplayMemberPath = "CodeName"
            cmbFilter.ItemsSource = Functions1.ItemSizeCodes().DefaultView
        ElseIf cmbMainFilter.SelectedIndex = 7 Then
            setFilterDisplayMode(True)
            cmbFilter.SelectedValuePath = "CodeID"
            cmbFilter.DisplayMemberPath = "CodeName"
            cmbFilter.ItemsSource = Functions1.ItemColorCodes().DefaultView
        ElseIf cmbMainFilter.SelectedIndex = 8 Then
            setFilterDisplayMode(True)
            cmbFilter.SelectedValuePath = "MaterialID"
            cmbFilter.DisplayMemberPath = "Material"
            cmbFilter.ItemsSource = Functions1.ItemMaterial().DefaultView

        ElseIf cmbMainFilter.SelectedIndex = 9 Then
            ' Date mode hides the item controls and the sub-filter and shows the date picker with
            ' its day buttons. The stored range is reset to now.
            fromDate = Now
            tillDate = Now
            btnViewAdditionalSearch.Visibility = Windows.Visibility.Collapsed
            cmbItemNo.Visibility = Windows.Visibility.Collapsed
            chkItemAdditive.Visibility = Windows.Visibility.Collapsed
            setFilterDisplayModeDatePicker(True)
        End If
        setFilterBackGround()
    End Sub
    ''' <summary>
    ''' Turns the sub-filter yellow when its list is empty, and otherwise selects its first entry
    ''' when nothing is selected. The tooltip uses the content of the main filter's current item, so
    ''' that item must be a ComboBoxItem. When lf is 1, selecting the first entry fires
    ''' cmbFilter_SelectionChanged and a reload.
    ''' </summary>
    Private Sub setFilterBackGround()
        Dim selecteditem As ComboBoxItem = CType(cmbMainFilter.SelectedItem, ComboBoxItem)
        If cmbFilter.Items.Count > 0 Then
            cmbFilter.Background = System.Windows.Media.Brushes.White
            cmbFilter.ToolTip = "selected " & selecteditem.Content.ToString.ToLower
        Else
            cmbFilter.Background = System.Windows.Media.Brushes.Yellow
            cmbFilter.ToolTip = "no " & selecteditem.Content.ToString.ToLower & " records found"
        End If
        If cmbFilter.Items.Count > 0 And cmbFilter.SelectedIndex < 0 Then cmbFilter.SelectedIndex = 0

    End Sub
    Private Sub setFilterDisplayMode(combofilter As Boolean)
        btnNextDay.Visibility = Windows.Visibility.Collapsed
        btnPreviousDay.Visibility = Windows.Visibility.Collapsed
        DatePickerTransaction.Visibility = Windows.Visibility.Collapsed
        cmbFilter.Background = System.Windows.Media.Brushes.White

        If combofilter Then
            cmbFilter.Visibility = Windows.Visibility.Visible
            btnViewAdditionalSearch.Visibility = Windows.Visibility.Collapsed
            cmbItemNo.Visibility = Windows.Visibility.Collapsed
            chkItemAdditive.Visibility = Windows.Visibility.Collapsed

        Else
            cmbFilter.Visibility = Windows.Visibility.Collapsed
            btnViewAdditionalSearch.Visibility = Windows.Visibility.Visible
            cmbItemNo.Visibility = Windows.Visibility.Visible
            chkItemAdditive.Visibility = Windows.Visibility.Visible
        End If

    End Sub
    Private Sub setFilterDisplayModeDatePicker(display As Boolean)
        If display Then
            btnNextDay.Visibility = Windows.Visibility.Visible
            btnPreviousDay.Visibility = Windows.Visibility.Visible
            DatePickerTransaction.Visibility = Windows.Visibility.Visible

        Else
            btnNextDay.Visibility = Windows.Visibility.Collapsed
            btnPreviousDay.Visibility = Windows.Visibility.Collapsed
            DatePickerTransaction.Visibility = Windows.Visibility.Collapsed
        End If
        cmbFilter.Visibility = Windows.Visibility.Collapsed

    End Sub
    ''' <summary>
    ''' Returns the page to its unsent state, so the transfer can be run and the printout shows the
    ''' preview label.
    ''' </summary>
    Private Sub reset()
        txtCaptionText.Text = Strings1.StatusPreview()
        btnPrintAll.IsEnabled = True
    End Sub


#Region "date picker"
    ''' <summary>
    ''' Each date change reloads. The day buttons below change the date, so they reload through this
    ''' handler.
    ''' </summary>
    Private Sub DatePickerTransaction_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub

        loadPage()
    End Sub

    Private Sub btnPreviousDay_Click(sender As Object, e As RoutedEventArgs)
        ' With the picker cleared by the user there is no date to step from, and the click does
        ' nothing. Changing the date reloads through SelectedDateChanged.
        If Not DatePickerTransaction.SelectedDate.HasValue Then Return
        DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddDays(-1)
    End Sub

    Private Sub btnNextDay_Click(sender As Object, e As RoutedEventArgs)
        If Not DatePickerTransaction.SelectedDate.HasValue Then Return
        DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddDays(1)
    End Sub
#End Region
    Private Sub btnGetItemDefaultLocations_Click(sender As Object, e As RoutedEventArgs)
        GetItemDefaultLocation()
    End Sub

    ''' <summary>
    ''' Asks the service, one channel per row, for each item's default location, and copies the
    ''' first returned location into LocationIDTo and the "to" text, clearing that row's errors.
    ''' Rows with no default keep their current destination. The grid then returns to page one.
    ''' </summary>
    Private Function GetItemDefaultLocation() As Boolean
        Try

            Me.Cursor = System.Windows.Input.Cursors.Wait
            For i As Integer = 0 To dtRecords.Rows.Count - 1
                Dim client As gartara.ICompany = globals1.ChannelFactoryC.CreateChannel()
                Dim dt As New DataTable
                dt = client.ItemDefaultLocationLoad(dtRecords.Rows(i)("ItemNumber"), My.Settings.UserID, globals1.m_UserS)
                CType(client, System.ServiceModel.ICommunicationObject).Close()
                If dt.Rows.Count > 0 Then
                    dtRecords.Rows(i).ClearErrors()
                    dtRecords.Rows(i)("LocationIDTo") = dt.Rows(0)("LocationID")
                    dtRecords.Rows(i)("to") = dt.Rows(0)("Warehouse") + " - " + dt.Rows(0)("Location")
                End If
            Next
            setContent(True)
            Me.Cursor = System.Windows.Input.Cursors.Arrow
        Catch ex As Exception
            Dim msg As String = Title & " , Error  - unable to fill locations "
            ErrorLog.WriteMsg(msg, ex, False)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Replaces dtRecords with the report table. The sub-filter value is 0 when nothing is
    ''' selected. In date mode, the range comes from the picker through settings.DateInterval; if
    ''' that returns False, nothing is loaded and the method returns False.
    ''' </summary>
    Private Function LoadFilteredReport(ReportType As Integer) As Boolean
        Try

            Dim filterTypeID As Integer = 0
            If cmbFilter.SelectedValue IsNot Nothing Then filterTypeID = cmbFilter.SelectedValue
            Dim data As New glData
            data.fromDate = Now
            data.tillDate = Now

            If cmbMainFilter.SelectedIndex = 9 Then
                If Not settings.DateInterval(DatePickerTransaction, data, False, fromDate, tillDate, False) Then Return False
            End If

            Dim client As ICompany = globals1.ChannelFactoryC.CreateChannel()
            dtRecords = client.StockLocationsRptForTransfer(data, "", ReportType, filterTypeID, My.Settings.UserID, globals1.m_UserS)
            CType(client, System.ServiceModel.ICommunicationObject).Close()
            ' Every row starts with the destination text "no location". AcceptChanges then keeps
            ' these placeholder writes from counting as unsaved edits.
            For i As Integer = 0 To dtRecords.Rows.Count - 1
                dtRecords.Rows(i)("to") = "no location"
            Next
            dtRecords.AcceptChanges()

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Records"), ex, False)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Fetches the stock locations of one item. If dtRecords is empty it adopts the result's column
    ''' layout through Clone. Each result row is then inserted at the top, so the returned rows A,
    ''' B, C end up in the order C, B, A above any existing rows. Loading the same item twice in
    ''' additive mode gives duplicate source rows, which validateTransfer flags once they have
    ''' quantities.
    ''' </summary>
    Private Function LoadLocationsbyItemNumber(ReportType As Integer, itemNo As String) As Boolean
        Try

            Dim data As New glData
            data.fromDate = Now
            data.tillDate = Now
            Dim dtW As New DataTable
            Dim client As ICompany = globals1.ChannelFactoryC.CreateChannel()
            dtW = client.StockLocationsRptForTransfer(data, itemNo, ReportType, 0, My.Settings.UserID, globals1.m_UserS)
            CType(client, System.ServiceModel.ICommunicationObject).Close()
            If dtRecords.Rows.Count = 0 Then
                dtRecords = dtW.Clone
            End If
            For i As Integer = 0 To dtW.Rows.Count - 1
                dtW.Rows(i)("to") = "no location"
            Next
            For Each r As DataRow In dtW.Rows

                Dim nr As DataRow = dtRecords.NewRow
                nr.ItemArray = r.ItemArray
                dtRecords.Rows.InsertAt(nr, 0)
            Next
            dtRecords.AcceptChanges()

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Records"), ex, False)
            Return False
        End Try
        Return True
    End Function
#End Region
#Region "validation"
    ''' <summary>
    ''' After validation the grid is redrawn from page one, so the error colours set on rows are
    ''' shown.
    ''' </summary>
    Private Sub btnValidate_Click(sender As Object, e As RoutedEventArgs)
        validateTransfer()
        setContent(True)
    End Sub
    ''' <summary>
    ''' Checks every row that has a quantity or a destination and sets column errors that the grid
    ''' draws in yellow. e_count counts each failed check, so one row can add several. Returns False
    ''' when any row has an error, and True otherwise, including for an empty table.
    ''' </summary>
    Private Function validateTransfer() As Boolean
        Dim dt1 As New DataTable
        dt1.MinimumCapacity = 1
        Dim e_count As Integer = 0
        Dim qty_count As Integer = 0
        Dim i_count As Integer = 0

        Dim client As ICompany = globals1.ChannelFactoryC.CreateChannel()

        For Each r As DataRow In dtRecords.Rows
            Dim l1 As Integer = 0
            Dim l2 As Integer = 0
            Dim os As Integer = 0
            r.ClearErrors()

            If r("Quantity") > 0 OrElse r("LocationIDTo") > 0 Then

                i_count += 1
                ' A destination equal to the source is an error.
                If r("LocationID") = r("LocationIDTo") Then
                    e_count += 1
                    r.SetColumnError("to", "Transfer to same location not allowed")
                End If
                ' Looks up the source location by id and refreshes Stock (free plus reserved) and
                ' Reserved from it. A missing source leaves l1 at 0.
                dt1 = client.ItemLocationVerify("", "", 0, r("LocationID"), My.Settings.UserID, globals1.m_UserS).Copy
                If dt1.Rows.Count = 0 Then
                    e_count += 1
                    r.SetColumnError("from", "Warehouse Location does not exist")
                Else
                    r("Stock") = dt1.Rows(0)("LocStock") + dt1.Rows(0)("RStock")
                    r("Reserved") = dt1.Rows(0)("RStock")
                    l1 = dt1.Rows(0)("LotID")
                    ' Example: with LocStock 10 and RStock 4, Stock becomes 14. A quantity of 12
                    ' passes and os = 12 - 10 = 2, meaning 2 units come from reserved stock. A
                    ' quantity of 15 fails.
                    If r("Quantity") > dt1.Rows(0)("LocStock") + r("Reserved") Then
                        e_count += 1
                        r.SetColumnError("Quantity", "Invalid Quantity Transfer")
                    End If
                    If r("Quantity") <= dt1.Rows(0)("LocStock") + r("Reserved") AndAlso r("Quantity") > dt1.Rows(0)("LocStock") Then ' reserved stock
                        os = r("Quantity") - dt1.Rows(0)("LocStock")

                    End If
                End If

                Dim LocationId As Integer = r("LocationID")
                ' Counts rows with a quantity above 0 that share this row's source location. More
                ' than one such row marks each of them as a duplicate source.
                Dim query = (From order In dtRecords Where order.Field(Of Integer)("LocationID") = LocationId And order.Field(Of Integer)("Quantity") > 0 Select order.Field(Of Integer)("LocationID"))
                If query.Count > 1 Then

                    r.SetColumnError("to", "duplicate from location")
                    e_count += 1
                End If

                ' Looks up the destination location. When reserved stock is moving (os > 0), the
                ' destination must have LocationTypeID 1.
                dt1 = client.ItemLocationVerify("", "", 0, r("LocationIDTo"), My.Settings.UserID, globals1.m_UserS).Copy
                If dt1.Rows.Count = 0 Then
                    e_count += 1
                    r.SetColumnError("to", "Item - location does not exist")
                Else
                    l2 = dt1.Rows(0)("LotID")
                    If os > 0 AndAlso dt1.Rows(0)("LocationTypeID") <> 1 Then
                        e_count += 1
                        r.SetColumnError("to", "Reserve stock cannot transfer to Non-Inventory location")
                    End If
                End If
                ' When the destination carries a lot (l2 > 0), it must match the source's lot. A
                ' missing source leaves l1 at 0, so the check fails whenever the destination has a
                ' lot.
                If l2 > 0 And l1 <> l2 Then
                    e_count += 1
                    r.SetColumnError("to", "Lot - Location Incompatible")
                End If
            End If

        Next
        CType(client, System.ServiceModel.ICommunicationObject).Close()

        If dtRecords.HasErrors Then setContent(True)
        ' The caption reports the rows checked and the error counts; the branch picks which counts
        ' to show.
        If e_count > 0 And qty_count > 0 Then
            txtCaptionText.Text = "Records Selected: " & i_count.ToString & " - Location Errors: " & e_count.ToString & " - Transfer Quantity Errors: " & qty_count.ToString

        ElseIf e_count > 0 Then
            txtCaptionText.Text = "Records Selected: " & i_count.ToString & " - Location Errors: " & e_count.ToString

        ElseIf qty_count > 0 Then
            txtCaptionText.Text = "Records Selected: " & i_count.ToString & " - Quantity Errors: " & qty_count.ToString

        Else
            txtCaptionText.Text = "Records Selected and Validated: " & i_count.ToString

        End If
        If dtRecords.HasErrors Then MessageBox.Show("Errors found", Title, MessageBoxButton.OK, MessageBoxImage.Error) : Return False

        If dtRecords.Rows.Count = 0 Then
            MessageBox.Show("No transfer records found")
        End If
        Return True
    End Function

#End Region
#Region "transfer to locations"
    ''' <summary>
    ''' Validates, then permanently removes every row that lacks either a quantity or a destination.
    ''' The loop runs backwards because each removal shifts the later rows. The remaining rows are
    ''' sent in one call. These removals stay in place even if the server then rejects the transfer.
    ''' </summary>
    Private Sub btnPrintAll_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim records As Integer
            If Not validateTransfer() Then Exit Sub
            Dim i As Integer
            For i = dtRecords.Rows.Count - 1 To 0 Step -1
                If dtRecords.Rows(i)("Quantity") > 0 And dtRecords.Rows(i)("LocationIDTo") > 0 Then
                    records += 1
                Else
                    dtRecords.Rows(i).Delete()
                    dtRecords.Rows(i).AcceptChanges()
                End If
            Next
            ' If nothing is left to send, it stops with a message before any service call.
            If records = 0 Then MessageBox.Show("No transfer records found", Title, MessageBoxButton.OK, MessageBoxImage.Information) : Exit Sub
            setContent(True)
            dtRecords.AcceptChanges()
            Me.Cursor = System.Windows.Input.Cursors.Wait
            Dim client As IOperations = globals2.ChannelFactoryOp.CreateChannel()
            Dim i1 As Integer
            ' The service returns a status code. 99 means the transfer completed; 1, 2, 3, 5 and
            ' 61 map to the reasons shown in the caption, and any other value shows only the
            ' generic failure.
            i1 = client.ItemLocationTransfer(dtRecords, txtReference.Text, 5, My.Settings.UserID, globals1.m_UserS)
            CType(client, System.ServiceModel.ICommunicationObject).Close()
            Me.Cursor = System.Windows.Input.Cursors.Arrow
            If i1 = 99 Then ' transfer completed
                dtRecords.AcceptChanges()
                txtCaptionText.Text = Strings1.TransactionSaved()
                ' Disabling the button marks the list as sent. PrintNote then prints the real
                ' reference, and reset enables the button again on the next reload.
                btnPrintAll.IsEnabled = False
            ElseIf i1 = 1 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer() & " - invalid location"
                Exit Sub
            ElseIf i1 = 2 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer() & " - invalid negative quantity "
                Exit Sub
            ElseIf i1 = 3 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer() & " - invalid item "
                Exit Sub
            ElseIf i1 = 5 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer() & " - Lot No conflict "
                Exit Sub
            ElseIf i1 = 61 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer() & " - stock item on pick  "
                Exit Sub
            Else
                txtCaptionText.Text = StringsE.TrnFailedAtServer()
                Exit Sub
            End If


            ' Printing happens only after a transfer with code 99, because every other code leaves
            ' the handler earlier.
            If chkAlwaysPrint.IsChecked Then PrintNote()
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToSaveTransaction(Title), ex, False)
        End Try
    End Sub

#End Region


    ''' <summary>
    ''' Saving is skipped while going to item details, so the page comes back exactly as it was
    ''' left. The handler is always detached, because Page_Loaded attaches it again on every load.
    ''' </summary>
    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
        If Not KeepAlive Then
            saveData()
            saveIndexes()
        End If
        RemoveHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating
    End Sub
    ''' <summary>
    ''' Writes the recent item numbers, at most the first 12, overwriting the file; write errors are
    ''' ignored. It then writes the settings that Page_Loaded reads back, opening the key or
    ''' creating it under Software when it is missing. Flags are stored as the strings "True" or
    ''' "False", and indexes as numbers in text form. All errors are swallowed.
    ''' </summary>
    Private Sub saveIndexes()
        Try

            Try
                If cmbItemNo.Items.Count > 0 Then
                    Dim f As New System.IO.StreamWriter(filepaths.LocalUserProgramData() & "\" & Me.Name & "_index99.txt", False)

                    Dim i As Integer
                    For Each m As String In cmbItemNo.Items
                        f.WriteLine(m)
                        i += 1
                        If i = 12 Then Exit For
                    Next
                    f.Close()
                End If
            Catch ex As Exception

            End Try
            Dim regKeyAppRoot As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)

            If Not regKeyAppRoot Is Nothing Then
                regKeyAppRoot.SetValue("print", chkAlwaysPrint.IsChecked.ToString)
                regKeyAppRoot.SetValue("reference", txtReference.Text)
                regKeyAppRoot.SetValue("main", cmbMainFilter.SelectedIndex.ToString)
                regKeyAppRoot.SetValue("filter2", cmbFilter.SelectedIndex.ToString)
                regKeyAppRoot.SetValue("itemadditive", chkItemAdditive.IsChecked.ToString)
                regKeyAppRoot.SetValue("reference", txtReference.Text)
                regKeyAppRoot.SetValue("preview", chkPreview.IsChecked.ToString)
                regKeyAppRoot.Close()
            Else
                Dim regKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software", True)
                Dim regSoftwareKey As RegistryKey = regKey.CreateSubKey("Beltevex")
                Dim regKeyAppRoots As RegistryKey = regSoftwareKey.CreateSubKey(Me.Name)

                regKeyAppRoots.SetValue("preview", chkPreview.IsChecked.ToString)

                regKeyAppRoots.SetValue("print", chkAlwaysPrint.IsChecked.ToString)
                regKeyAppRoots.SetValue("reference", txtReference.Text)
                regKeyAppRoots.SetValue("main", cmbMainFilter.SelectedIndex.ToString)
                regKeyAppRoots.SetValue("filter2", cmbFilter.SelectedIndex.ToString)
                regKeyAppRoots.SetValue("itemadditive", chkItemAdditive.IsChecked.ToString)
                regKeyAppRoots.SetValue("reference", txtReference.Text)
                regKeyAppRoots.Close()
                regSoftwareKey.Close()
                regKey.Close()

            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' When preview is off, the table is cleared first, so the file keeps only the schema and
    ''' Page_Loaded finds no rows. WriteXml needs a table name, hence the fallback name. The schema
    ''' is written so that readData can rebuild the columns.
    ''' </summary>
    Private Sub saveData()
        Dim b As Boolean = False
        If chkPreview.IsChecked = b Then dtRecords.Clear()

        If dtRecords.TableName = "" Then dtRecords.TableName = "nodata"
        dtRecords.WriteXml(filepaths.LocalUserProgramData() & "\stock_transfer.xml", XmlWriteMode.WriteSchema)

    End Sub

End Class
