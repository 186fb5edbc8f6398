' Shows an inventory category tree beside a paged grid of item records for the selected category,
' in a mode fixed by the constructor: "inv" lists items, and "catalog" lists sale prices by price
' type. Loading runs loadPage, then loadCategoryIndex (server fetch, depth-first ordering in
' expandTree, tree controls in setContentCategory), then loadList, whose records setContent and
' setBody page and draw. selectedIndex names a dtTree row and, offset by one, a dgTree child; the
' lf flag mutes combo handlers during code-driven changes. Unloading saves recent item numbers to
' a file and view settings to the registry. Option Compare Text makes string = and > comparisons
' case-insensitive.
Option Compare Text
Imports System.ServiceModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports pelrirex
Imports mireto
Imports gartara

Partial Public Class InventoryCatalogPage
    Inherits Page

    '************************************************************************
    '*   Index Page for Inventory category
    '************************************************************************

    Private dtTree As New DataTable

    ''' <summary>
    ''' First DataTable row index of the current page in m_dtRecords; setContent sets it to -1 for
    ''' an empty record set so setBody draws nothing and the label reads "0 - 0".
    ''' </summary>
    Private pagerowstartcount As Integer
    ''' <summary>
    ''' One past the last row shown, clamped by setContent to the record count; for 43 records at 20
    ''' per page, page 3 runs from 40 to 43.
    ''' </summary>
    Private pagerowendcount As Integer
    Private recordsfound As Integer
    ''' <summary>
    ''' Flat category list from the server; expandTree adds a Depth column to it and copies its rows
    ''' into dtTree in display order.
    ''' </summary>
    Private dtCategory As New DataTable
    ''' <summary>
    ''' Index into dtTree of the highlighted category, or -1 when none; setContentCategory resets it
    ''' on every rebuild.
    ''' </summary>
    Private selectedIndex As Integer = -1
    ''' <summary>
    ''' Set by updateCategory after any completed server call so that Page_UnLoaded flushes the
    ''' cached category tree view.
    ''' </summary>
    Private purgeCacheOnUpdate As Boolean = False
    ''' <summary>
    ''' Records currently listed; sorting replaces it with a sorted copy, and the detail links and
    ''' popups index it by the row number stored in their Tag.
    ''' </summary>
    Private m_dtRecords As New DataTable
    ''' <summary>
    ''' Records per page, set by setContent to 5 in image view and 20 in list view.
    ''' </summary>
    Private rowspan As Integer = 5
    Private rowSpanCategory As Integer = 21
    ''' <summary>
    ''' Either "inv" or "catalog"; any other value leaves the headers untouched and is loaded
    ''' through the catalog path by loadList.
    ''' </summary>
    Private m_rptType As String = String.Empty

    Private dtPriceTypes As New DataTable
    ''' <summary>
    ''' 0 while code fills or reorders cmbItemNo or loads the price types, so the SelectionChanged
    ''' handlers return instead of reloading the list; 1 otherwise.
    ''' </summary>
    Private lf As Integer
    ''' <summary>
    ''' Deepest tree level reached by expandOnNode; it only grows, as nothing here resets it.
    ''' </summary>
    Private maxDepth As Integer = 0
    ''' <summary>
    ''' Category breadcrumb for print headers, rebuilt by setContent; "&gt;&gt;" means no category
    ''' is selected.
    ''' </summary>
    Private CategoryFilterPrint As String = ">>"

    ''' <summary>
    ''' m_rptType must be set here because Page_Loaded reads it to pick the headers, the registry
    ''' key, the recent-items file and which server list to load.
    ''' </summary>
    Public Sub New(ByVal rptType As String)
        InitializeComponent()
        m_rptType = rptType
    End Sub

    ''' <summary>
    ''' setheaders runs first so Title is final before loadPage uses it in error messages.
    ''' </summary>
    Private Sub Page_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        setheaders()
        loadPage()

    End Sub

    Private Sub loadPage()
        ' Hyperlink handlers set KeepAlive to True before navigating to a detail page; when the
        ' user comes back, Loaded fires again on the same instance and this check keeps the
        ' current list, selection, sort and page instead of reloading.
        If KeepAlive = False Then
            Try
                ' lf stays 0 while the recent-items combo and the price types are filled, so their
                ' SelectionChanged handlers do not call loadList before the category tree exists.
                lf = 0
                loadValueRanges()
                loadInvStat99()
                lf = 1
                ' Builds dtTree and the tree controls; this resets selectedIndex to -1, so the
                ' saved index is read only afterwards.
                loadCategoryIndex(0)

                ' The report type is part of the key, so the inv and catalog views keep separate
                ' settings.
                Dim regpath As String = "SOFTWARE\Beltevex\" + Me.Name + m_rptType
                Dim regKey As Microsoft.Win32.RegistryKey
                regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(regpath, True)
                If regKey IsNot Nothing Then
                    ' saveKeys stores every value as a string such as "True" or "3"; the Convert
                    ' calls parse those back, and the defaults 0 and -1 apply when a value is
                    ' missing.
                    chkImageView.IsChecked = Convert.ToBoolean(regKey.GetValue("image", 0))
                    selectedIndex = Convert.ToInt32(regKey.GetValue("index", -1))
                    ' lf is already 1 here, so when this changes the price type selection the
                    ' price-type handler runs and calls loadCategoryList.
                    cmbPriceType.SelectedIndex = Convert.ToInt32(regKey.GetValue("pricetype", -1))
                    regKey.Close()
                End If

                ' With categories present and nothing saved, the first tree row is chosen; a saved
                ' index past the end, such as 7 when only 5 categories remain, is dropped to -1.
                If dtCategory.Rows.Count > 0 And selectedIndex < 0 Then selectedIndex = 0
                If selectedIndex > dtCategory.Rows.Count - 1 Then selectedIndex = -1
                setSelectedValueOnLoad()

                ' An empty item number loads every record of the selected category, or of category
                ' 0 when none is selected.
                loadList("")
                statBarSettings()

                cmbItemNo.Text = ""
                cmbItemNo.Focus()
            Catch ex As Exception
                ' A failure anywhere above, including a server error rethrown by
                ' loadCategoryIndex, is only logged, leaving the page as far as it got.
                ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
            End Try
        End If
    End Sub

    Private Sub setheaders()

        ' The price type selector applies only to sale prices, so it is collapsed in inv mode.
        If m_rptType = "inv" Then
            sepPriceType.Visibility = Windows.Visibility.Collapsed
            cmbPriceType.Visibility = Windows.Visibility.Collapsed
            Title = "Inventory Catalog"
            WindowTitle = "Inventory Catalog"
        ElseIf m_rptType = "catalog" Then
            sepPriceType.Visibility = Windows.Visibility.Visible
            cmbPriceType.Visibility = Windows.Visibility.Visible
            Title = "Sale Price Catalog"
            WindowTitle = "Sale Price Catalog"
        End If

    End Sub

    Private Sub statBarSettings()

    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    ''' <summary>
    ''' setContentCategory clears selectedIndex while rebuilding the tree, so the index is kept in
    ''' regrest and put back before highlighting and reloading; it points at the same category only
    ''' when the refreshed tree keeps the same row order.
    ''' </summary>
    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        KeepAlive = False
        Dim regrest As Integer = selectedIndex
        loadCategoryIndex(0)
        selectedIndex = regrest
        setSelectedValueOnLoad()
        loadList("")

    End Sub

    Private Sub getHelpFile()

        ' Opens the manual in a separate non-modal window centred on the screen.
        Dim hlpPopup As ManualWindow = New ManualWindow(UserManual.InventoryIndex, WindowTitle)
        hlpPopup.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
        hlpPopup.Show()

    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim nav As System.Windows.Navigation.NavigationService = NavigationService.GetNavigationService(Me)

        ' Empties the journal so Back cannot return to this page or earlier ones once the main
        ' page is shown; setting KeepAlive to False stops this instance from being kept.
        While nav.CanGoBack
            nav.RemoveBackEntry()
        End While

        KeepAlive = False
        Dim optionspage As New InventoryMainPage
        nav.Navigate(optionspage)

    End Sub

    Private Sub btnPrintDatatable_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim RGrid As New PrintGrids
        ' Works on a copy so hiding columns for print does not change ColumnMapping on
        ' m_dtRecords, which setContent reads to decide what to show.
        RGrid.SourceTable = m_dtRecords.Copy
        '********************************************
        If m_rptType = "inv" Then


            ' In inv mode the record set is expected to carry an Image column, because it is
            ' reached without a Contains check; the other columns are hidden only when present.
            RGrid.SourceTable.Columns("Image").ColumnMapping = MappingType.Hidden

            If RGrid.SourceTable.Columns.Contains("Description2") Then
                RGrid.SourceTable.Columns("Description2").ColumnMapping = MappingType.Hidden
            End If

            If RGrid.SourceTable.Columns.Contains("RelativePath") Then
                RGrid.SourceTable.Columns("RelativePath").ColumnMapping = MappingType.Hidden
            End If

            RGrid.PrintDatatable(Me.Title, "", "Category: " & CategoryFilterPrint, pelrirex.Strings.RecordsFound(m_dtRecords.Rows.Count), False, True, 1, 3)

        ElseIf m_rptType = "catalog" Then

            If RGrid.SourceTable.Columns.Contains("Image") Then
                RGrid.SourceTable.Columns("Image").ColumnMapping = MappingType.Hidden
            End If

            If RGrid.SourceTable.Columns.Contains("RelativePath") Then
                RGrid.SourceTable.Columns("RelativePath").ColumnMapping = MappingType.Hidden
            End If

            '****************************************************************
            '   Get sales grid rowview for price type
            '****************************************************************
            Dim drv As DataRowView = cmbPriceType.SelectedItem
            ' cmbPriceType is bound to dtPriceTypes.DefaultView, so its selected item is a
            ' DataRowView whose Type column names the price type; a price type must be selected
            ' for this line to work.
            RGrid.PrintDatatable(Me.Title, "Category: " & CategoryFilterPrint, "Price Type: " + drv.Item("Type"), pelrirex.Strings.RecordsFound(m_dtRecords.Rows.Count), False, True, 1, 5)

        End If


    End Sub

    Private Sub btnExcelDatatable_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim ExcelPrint As New ExcelPrintData
        ' In catalog mode MinQuantity gets the Attribute mapping on a copy before export, leaving
        ' the mapping of the on-screen table as it is.
        If m_rptType = "catalog" Then
            Dim dttmp As New DataTable
            dttmp = m_dtRecords.Copy
            If dttmp.Columns.Contains("MinQuantity") Then
                dttmp.Columns("MinQuantity").ColumnMapping = MappingType.Attribute
            End If
            ExcelPrint.CopyToExcel(dttmp, "")

        Else
            ExcelPrint.CopyToExcel(m_dtRecords, "")
        End If

    End Sub

    ''' <summary>
    ''' Same split as the Excel export, but the table goes to the clipboard as text through
    ''' TableToString.
    ''' </summary>
    Private Sub btnCopyToClipBoard_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If m_rptType = "catalog" Then
            Dim dttmp As New DataTable
            dttmp = m_dtRecords.Copy
            If dttmp.Columns.Contains("MinQuantity") Then
                dttmp.Columns("MinQuantity").ColumnMapping = MappingType.Attribute
            End If
            Clipboard.SetDataObject(TableToString(dttmp, True), True)

        Else
            Clipboard.SetDataObject(TableToString(m_dtRecords, True), True)
        End If

    End Sub

    ''' <summary>
    ''' Fills cmbItemNo with the recent item numbers that saveKeys wrote on the last unload, one per
    ''' line, from a file named after the page and the report type; returns False after logging if
    ''' reading fails.
    ''' </summary>
    Private Function loadInvStat99() As Boolean

        Try
            If My.Computer.FileSystem.FileExists(filepaths.LocalUserProgramData + "\" + Me.Name + "_" + m_rptType + "_index99.txt") Then
                Me.cmbItemNo.Items.Clear()
                Dim Reader As StreamReader
                Reader = New StreamReader(filepaths.LocalUserProgramData + "\" + Me.Name + "_" + m_rptType + "_index99.txt", True)
                ' Peek returns -1 at the end of the stream, so every line, blank ones included,
                ' becomes a combo item.
                Do While Reader.Peek() <> -1
                    Me.cmbItemNo.Items.Add(Reader.ReadLine)
                Loop
                Reader.Close()

            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToReadSavedIndexFile(Me.Title), ex, False)
            Return False
        End Try

        Return True
    End Function

    Private Sub btnGoGetItem_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        loadList(cmbItemNo.Text)
    End Sub

    ''' <summary>
    ''' Runs the additional search dialog modally and loads its item only when the dialog closed
    ''' with OK and its find flag is set; the dialog is disposed either way.
    ''' </summary>
    Private Sub btnViewAdditionalSearch_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim s As New frmInvSearch1
        s.ShowDialog()
        If s.DialogResult = System.Windows.Forms.DialogResult.OK AndAlso s.find Then
            loadList(s.findItem)
        End If
        s.Dispose()
    End Sub

    Private Sub cmbItemNo_Keydown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs)
        ' In WPF Key.Return and Key.Enter have the same value, so this reacts to the Enter key
        ' alone.
        If e.Key = Key.Enter Or e.Key = Key.Return Or e.Key = Key.Return Then
            'selection made
            loadList(cmbItemNo.Text)
            e.Handled = True
        End If
    End Sub

    Private Sub cmbItemNo_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Ignores selection changes caused by code, such as the Insert calls made while lf is 0.
        If lf = 0 Then Return
        loadList(e.AddedItems(0).ToString)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Resolves the typed text to one item before loading: ItemSearch must return exactly one row,
    ''' whose ItemNumber then replaces the text and moves to the top of the recent list. Any other
    ''' count, zero or several, falls back to "", so a partial number that matches three items lists
    ''' the whole selected category instead.
    ''' </summary>
    Private Sub loadList(ByVal itemno As String)

        If itemno <> "" Then
            Dim dtItemSearch As New DataTable
            dtItemSearch.MinimumCapacity = 1
            cmbItemNo.Focus()
            dtItemSearch = ItemSearch(itemno).Copy()
            If dtItemSearch.Rows.Count = 1 Then
                itemno = dtItemSearch.Rows(0).Item("ItemNumber")
                ' lf is 0 around the combo edits so the Insert does not raise a SelectionChanged
                ' that would call loadList again.
                lf = 0
                removeItemSearchValue(itemno)
                Me.cmbItemNo.Items.Insert(0, itemno)
                lf = 1
            Else
                itemno = ""
            End If

        End If
        ' Anything other than "inv" takes the catalog path.
        If m_rptType = "inv" Then
            loadInvBasicList(itemno)
        Else
            loadCategoryList(itemno)
        End If

    End Sub

    ''' <summary>
    ''' Items.Remove drops only the first match, so the method calls itself until no copy is left.
    ''' Items.Contains uses object equality, so Option Compare Text does not apply, and "ab-1" and
    ''' "AB-1" count as different entries. The method always returns True.
    ''' </summary>
    Private Function removeItemSearchValue(ByVal searchStr As String) As Boolean
        If cmbItemNo.Items.Contains(searchStr) Then
            cmbItemNo.Items.Remove(searchStr)
            removeItemSearchValue(searchStr)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Opens an empty item page in inv mode, or the sale price page with no item in catalog mode;
    ''' with KeepAlive False, a later Back builds this page afresh.
    ''' </summary>
    Private Sub btnNewRecord_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Try
            KeepAlive = False
            If m_rptType = "inv" Then

                Dim nav As System.Windows.Navigation.NavigationService = NavigationService.GetNavigationService(Me)
                Dim stocks As New ItemDetailsPage("newrecordmode")
                nav.Navigate(stocks)

            ElseIf m_rptType = "catalog" Then
                Dim nav As System.Windows.Navigation.NavigationService = NavigationService.GetNavigationService(Me)
                Dim salesprice As New ItemSalePricesPage("", "sales")
                nav.Navigate(salesprice)
            End If

        Catch ex As Exception
            Dim msg As String = Me.Title + " ,  Error - unable to navigate   "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Runs only in catalog mode and only while dtPriceTypes is empty, so the price types are
    ''' fetched once per page instance.
    ''' </summary>
    Private Function loadValueRanges() As Boolean

        Try

            If m_rptType = "catalog" Then
                If dtPriceTypes.Rows.Count = 0 Then
                    '******************************************************************
                    '   Sale Price Types
                    '******************************************************************
                    dtPriceTypes = SalePriceTypes().Copy

                    ' Adds an "*All Prices*" entry with TypeID 0 after the server rows; a
                    ' SelectedValue of 0 then reaches CatPriceList as the price type filter.
                    Dim r As DataRow = dtPriceTypes.NewRow()
                    r.Item("Type") = "*All Prices*"
                    r.Item("TypeID") = 0
                    dtPriceTypes.Rows.Add(r)
                    dtPriceTypes.AcceptChanges()
                    cmbPriceType.SelectedValuePath = ("TypeID")
                    cmbPriceType.DisplayMemberPath = ("Type")
                    cmbPriceType.ItemsSource = dtPriceTypes.DefaultView
                    ' Index 0 is the first server price type; it is "*All Prices*" only when the
                    ' server returned none, since the extra row is added last.
                    cmbPriceType.SelectedIndex = 0
                End If

            End If

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title, "Price Types"), ex, False)
            Return False
        End Try

        Return True

    End Function

    '------------------------------------------------------------------------
    '   Load the category branch from the server
    '------------------------------------------------------------------------
    Private Sub loadCategoryIndex(ByVal ParentCategoryID As Integer)

        ' Always asks the server for branch 0, whatever ParentCategoryID holds. On success the
        ' channel is closed. On any error the channel is aborted, because Close can throw on a
        ' faulted channel, and the exception is passed on to the caller.
        Dim myOp As IOperations = ChannelFactoryOp.CreateChannel
        Try
            dtCategory = myOp.CategoryBranchLoad(0, My.Settings.UserID, m_UserS).Tables(0)
            myOp.Close()
        Catch
            CType(myOp, ICommunicationObject).Abort()
            Throw
        End Try
        '********************************************************************
        '   BuildTree datatable, dtTree
        '********************************************************************
        expandTree()
        setContentCategory()


    End Sub

    ''' <summary>
    ''' Orders categories depth-first for display: each root, whose ParentCategoryID is 0, is
    ''' followed by its whole subtree. With A(1, root), B(2, under 1), C(3, root) and D(4, under 2),
    ''' dtTree becomes A at depth 0, B at depth 1, D at depth 2, then C at depth 0. A category whose
    ''' parent chain never reaches 0 does not appear in dtTree.
    ''' </summary>
    Private Sub expandTree()
        ' dtCategory comes fresh from the server on every load, so the Depth column is added once
        ' per table; Clone then copies the schema, Depth included, without any rows.
        dtCategory.Columns.Add("Depth", GetType(Integer))
        dtTree = dtCategory.Clone

        For Each r As DataRow In dtCategory.Rows
            If r.Item("ParentCategoryID") = 0 Then
                ' Depth is written before ImportRow so that the imported copy carries it.
                r.Item("Depth") = 0
                dtTree.ImportRow(r)
                expandOnNode(r.Item("CategoryID"), 1)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Scans all of dtCategory for children of CategoryID and recurses into each one, so siblings
    ''' keep server order and the work grows with the square of the category count.
    ''' </summary>
    Private Sub expandOnNode(ByVal CategoryID As Integer, ByVal depth As Integer)

        If maxDepth < depth Then maxDepth = depth
        For Each r As DataRow In dtCategory.Rows
            If r.Item("ParentCategoryID") = CategoryID Then
                r.Item("Depth") = depth
                dtTree.ImportRow(r)
                expandOnNode(r.Item("CategoryID"), depth + 1)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds a breadcrumb by prepending " &gt; " and the name while walking up through the
    ''' parents. For D under B under A it goes " &gt; D", then " &gt; B &gt; D", then " &gt; A &gt;
    ''' B &gt; D". An ID not found in dtTree returns str unchanged.
    ''' </summary>
    Private Function getParentCategoryString(ByVal str As String, ByVal CategoryID As Integer) As String
        For Each r As DataRow In dtTree.Rows
            If r.Item("CategoryID") = CategoryID Then
                str = " > " + r.Item("Category") + str
                If r.Item("ParentCategoryID") > 0 Then
                    str = getParentCategoryString(str, r.Item("ParentCategoryID"))
                Else
                    Return str
                End If
            End If
        Next
        Return str
    End Function

    ''' <summary>
    ''' Rebuilds the tree grid from dtTree: row 0 holds a header button with a context menu for
    ''' top-level actions, then one subgrid per category from row 1 onward, in the middle of three
    ''' columns.
    ''' </summary>
    Private Sub setContentCategory()

        ' The old index may not match the rebuilt rows, so the selection is cleared; callers that
        ' keep it, such as btnRefresh_Click, restore it afterwards.
        selectedIndex = -1

        Me.dgTree.Children.Clear()
        Me.dgTree.ColumnDefinitions.Clear()
        Me.dgTree.RowDefinitions.Clear()

        Dim row As Integer = 0
        ' With 6 categories the loop below makes rows 0 to 7: the header, six category rows and
        ' one spare.
        rowSpanCategory = dtTree.Rows.Count()

        ' set row definitions -ge depth must be increased by one
        ' in case new branch entry is created
        For i As Integer = 0 To rowSpanCategory + 1

            Dim rwDef As New RowDefinition
            If i = 0 Then
                rwDef.Height = New GridLength(1, GridUnitType.Auto)
                rwDef.MinHeight = 48
                Me.dgTree.RowDefinitions.Add(rwDef)
            Else
                rwDef.Height = New GridLength(1, GridUnitType.Auto)
                rwDef.MinHeight = 24
                Me.dgTree.RowDefinitions.Add(rwDef)
            End If
        Next

        For i As Integer = 0 To 2
            Dim colDef As New ColumnDefinition
            If i = 0 Then
                colDef.Width = New GridLength(1, GridUnitType.Auto)
                Me.dgTree.ColumnDefinitions.Add(colDef)
            ElseIf i = 1 Then
                colDef.Width = New GridLength(1, GridUnitType.Star)
                Me.dgTree.ColumnDefinitions.Add(colDef)
            ElseIf i = 2 Then
                colDef.Width = New GridLength(1, GridUnitType.Auto)
                Me.dgTree.ColumnDefinitions.Add(colDef)
            End If

        Next

        Dim sp As New StackPanel
        sp.Margin = New Thickness(0, 0, 0, 0)
        sp.HorizontalAlignment = Windows.HorizontalAlignment.Center
        sp.VerticalAlignment = Windows.VerticalAlignment.Center
        sp.Orientation = Orientation.Vertical

        Dim imgTop As New Image
        ' Pack URI to an image compiled into a referenced assembly; TryCast leaves Source as
        ' Nothing if the conversion does not yield an ImageSource.
        Dim relPath As String = "pack://application:,,,/pelrirex;component/images/catalog_top.png"
        Dim imgsrc As New ImageSourceConverter
        imgTop.Source = TryCast(imgsrc.ConvertFromString(relPath), ImageSource)
        imgTop.Stretch = Stretch.None

        Dim btn As New Button
        btn.Content = sp
        btn.ToolTip = "Right click to add new toplevel Category"
        ' The toolbar button style gives the header a flat look instead of a standard button.
        btn.Style = FindResource(ToolBar.ButtonStyleKey)
        btn.Margin = New Thickness(0, 18, 0, 0)
        btn.HorizontalAlignment = HorizontalAlignment.Stretch
        '---------------------------------------------------
        '   Setup Context Menu
        '---------------------------------------------------
        Dim myContextMenu As New ContextMenu

        ' New adds a root category; Copy, Print and Excel export the whole indented structure
        ' built by setCategoryStructureForCopying.
        Dim mnuCntxtNew As New MenuItem
        mnuCntxtNew.Header = "New"
        relPath = "pack://application:,,,/pelrirex;component/images/FolderOpen.png"
        mnuCntxtNew.Icon = New Image() With {.Source = New BitmapImage(New Uri(relPath, UriKind.Absolute))}
        myContextMenu.Items.Add(mnuCntxtNew)
        AddHandler mnuCntxtNew.Click, New RoutedEventHandler(AddressOf NewTopLevelCatery_Click)

        Dim MnuCntxtSeparator As New Separator
        myContextMenu.Items.Add(MnuCntxtSeparator)

        Dim MnuCntxtCopy As New MenuItem
        MnuCntxtCopy.Header = "Copy"
        relPath = "pack://application:,,,/pelrirex;component/images/copy_clipboard.png"
        MnuCntxtCopy.Icon = New Image() With {.Source = New BitmapImage(New Uri(relPath, UriKind.Absolute))}
        myContextMenu.Items.Add(MnuCntxtCopy)
        AddHandler MnuCntxtCopy.Click, New RoutedEventHandler(AddressOf ContextMenuCategoryStructureCopy_Click)

        Dim MnuCntxtPrint As New MenuItem
        MnuCntxtPrint.Header = "Print"
        relPath = "pack://application:,,,/pelrirex;component/images/Print.png"
        MnuCntxtPrint.Icon = New Image() With {.Source = New BitmapImage(New Uri(relPath, UriKind.Absolute))}
        myContextMenu.Items.Add(MnuCntxtPrint)
        AddHandler MnuCntxtPrint.Click, New RoutedEventHandler(AddressOf ContextMenuCategoryStructurePrint_Click)

        Dim MnuCntxtExcel As New MenuItem
        MnuCntxtExcel.Header = "Excel"
        relPath = "pack://application:,,,/pelrirex;component/images/excel_v3.jpg"
        MnuCntxtExcel.Icon = New Image() With {.Source = New BitmapImage(New Uri(relPath, UriKind.Absolute))}
        myContextMenu.Items.Add(MnuCntxtExcel)
        AddHandler MnuCntxtExcel.Click, New RoutedEventHandler(AddressOf ContextMenuCategoryStructureExcel_Click)

        btn.ContextMenu = myContextMenu

        sp.Children.Add(imgTop)

        ' The hint appears only when dtTree has exactly one row, and the extra bottom margin adds
        ' space below it.
        If dtTree.Rows.Count = 1 Then
            Dim Txt As New TextBlock
            Txt.Text = "Right click for New Category"
            Txt.Margin = New Thickness(0, 0, 0, 5)
            sp.Children.Add(Txt)
            sp.Margin = New Thickness(0, 0, 0, 22)
        End If

        ' The button must be the first child of dgTree: category subgrid i then sits at Children(i
        ' + 1), which setSelectedValueOnLoad, getSelectedCategory and unSelectCategory rely on.
        Grid.SetRow(btn, 0)
        Grid.SetColumn(btn, 0)
        Grid.SetColumnSpan(btn, 3)

        dgTree.Children.Add(btn)

        setCategoryBody()


    End Sub

    Private Sub ContextMenuCategoryStructureCopy_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Clipboard.SetDataObject(TableToString(setCategoryStructureForCopying(dtTree), True), True)
    End Sub

    Private Sub ContextMenuCategoryStructurePrint_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim PGrid As New PrintGrids
        PGrid.SourceTable = setCategoryStructureForCopying(dtTree)
        PGrid.PrintDatatable(Me.Title, "Category Structure", "", "", False, True)
    End Sub

    ''' <summary>
    ''' Prepares a copy of the tree for export: the ID and child count columns are hidden, and each
    ''' name below the root level is prefixed with the indent from IndentedBOMStructure for its
    ''' depth plus three spaces. The parameter shadows the dtTree field.
    ''' </summary>
    Private Function setCategoryStructureForCopying(ByVal dtTree As DataTable) As DataTable
        Dim dt As New DataTable

        dt = dtTree.Copy

        dt.Columns("CategoryID").ColumnMapping = MappingType.Hidden
        dt.Columns("ParentCategoryID").ColumnMapping = MappingType.Hidden
        dt.Columns("ChildCount").ColumnMapping = MappingType.Hidden

        ' Depth 0 names are written back as plain strings; deeper names get the prefix.
        For j As Integer = 0 To dt.Rows.Count - 1
            If dt.Rows(j).Item("Depth") = 0 Then
                dt.Rows(j).Item("Category") = dt.Rows(j).Item("Category").ToString
            Else
                dt.Rows(j).Item("Category") = IndentedBOMStructure(CType(dt.Rows(j).Item("Depth"), Integer), True, True) + "   " + dt.Rows(j).Item("Category").ToString
            End If

        Next

        Return dt
    End Function

    Private Sub ContextMenuCategoryStructureExcel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim ExcelPrint As New ExcelPrintData
        ExcelPrint.CopyToExcel(setCategoryStructureForCopying(dtTree), "")
    End Sub

    ''' <summary>
    ''' Adds one subgrid per dtTree row from grid row 1 onward, indented by 10 pixels per level, so
    ''' a depth-2 category gets a left margin of 20.
    ''' </summary>
    Private Sub setCategoryBody()

        Dim Row As Integer = 1

        For i As Integer = 0 To dtTree.Rows.Count - 1

            Me.dgTree.Children.Add(categorySubGrid(Row, 1, 1, i, dtTree.Rows(i).Item("Depth") * 10))
            Row += 1
        Next i

    End Sub

    ''' <summary>
    ''' Each category row has four columns: a spacer at least 8 wide, the "+" marker, the folder
    ''' icon and the name textbox. Children are added in the order marker, icon, textbox, so the
    ''' textbox is always Children.Item(2), which the mouse, selection, rename and copy handlers
    ''' read.
    ''' </summary>
    Private Function categorySubGrid(ByVal row As Integer, ByVal column As Integer, ByVal colspan As Integer, ByVal tablerow As Integer, ByVal LeftMargin As Integer) As Grid

        Dim subGrid As New Grid

        For i As Integer = 0 To 3
            Dim colDef As New ColumnDefinition
            If i = 0 Then
                colDef.Width = New GridLength(1, GridUnitType.Auto)
                colDef.MinWidth = 8
                subGrid.ColumnDefinitions.Add(colDef)
            ElseIf i = 1 Then
                colDef.Width = New GridLength(1, GridUnitType.Auto)
                subGrid.ColumnDefinitions.Add(colDef)
            ElseIf i = 2 Then
                colDef.Width = New GridLength(1, GridUnitType.Auto)
                subGrid.ColumnDefinitions.Add(colDef)
            ElseIf i = 3 Then
                colDef.Width = New GridLength(1, GridUnitType.Star)
                subGrid.ColumnDefinitions.Add(colDef)
            End If

        Next

        subGrid.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        subGrid.VerticalAlignment = Windows.VerticalAlignment.Stretch
        subGrid.VerticalAlignment = Windows.VerticalAlignment.Stretch

        ' Categories without children keep a Hidden marker, which still takes up space, so names
        ' at the same depth stay lined up.
        If dtTree.Rows(tablerow).Item("ChildCount") = 0 Then
            subGrid.Children.Add(getContentTextblockCategory(0, 1, True, LeftMargin))
        Else
            subGrid.Children.Add(getContentTextblockCategory(0, 1, False, LeftMargin))
        End If

        Dim myContextMenu As New ContextMenu
        '---------------------------------------------------
        '   Setup Context Menu
        '---------------------------------------------------
        Dim mnuCntxtNew As New MenuItem
        ' The menu items carry the dtTree row index so the click handlers can find the category's
        ' IDs and counts.
        mnuCntxtNew.Tag = tablerow
        mnuCntxtNew.Header = "New"
        Dim relPath As String = "pack://application:,,,/pelrirex;component/images/FolderOpen.png"
        mnuCntxtNew.Icon = New Image() With {.Source = New BitmapImage(New Uri(relPath, UriKind.Absolute))}
        mnuCntxtNew.ToolTip = "Add new child category"
        myContextMenu.Items.Add(mnuCntxtNew)
        AddHandler mnuCntxtNew.Click, New RoutedEventHandler(AddressOf ContextMenuCategoryNewEntry_Click)

        Dim MnuCntxtSeparator As New Separator
        myContextMenu.Items.Add(MnuCntxtSeparator)

        Dim mnuCntxtDelete As New MenuItem
        mnuCntxtDelete.Tag = tablerow
        mnuCntxtDelete.Header = "Delete"
        mnuCntxtDelete.ToolTip = "Remove this category"
        myContextMenu.Items.Add(mnuCntxtDelete)
        AddHandler mnuCntxtDelete.Click, New RoutedEventHandler(AddressOf ContextMenuCategoryDelete_Click)

        Dim mnuCntxtRename As New MenuItem
        mnuCntxtRename.Tag = tablerow
        mnuCntxtRename.Header = "Rename"
        mnuCntxtRename.ToolTip = "Rename this category"
        myContextMenu.Items.Add(mnuCntxtRename)
        AddHandler mnuCntxtRename.Click, New RoutedEventHandler(AddressOf ContextMenuCategoryRename_Click)

        Dim MnuCntxtCopy As New MenuItem
        MnuCntxtCopy.Tag = tablerow
        MnuCntxtCopy.Header = "Copy"
        MnuCntxtCopy.ToolTip = "Copy"
        myContextMenu.Items.Add(MnuCntxtCopy)
        AddHandler MnuCntxtCopy.Click, New RoutedEventHandler(AddressOf ContextMenuCategoryCopy_Click)

        subGrid.ContextMenu = myContextMenu
        '----------------------------------------------------------
        '   end
        '----------------------------------------------------------

        subGrid.Children.Add(getFolderImage(0, 2))

        ' The textbox Tag holds the same dtTree row index, used for the item-count tooltip and for
        ' rename.
        subGrid.Children.Add(getContentTextboxCategory(0, 3, dtTree.Rows(tablerow).Item("Category").ToString, tablerow))

        Grid.SetRow(subGrid, row)
        ' Hover styling is attached to the whole row grid rather than to the textbox.
        AddHandler subGrid.MouseEnter, AddressOf GridCategory_MouseEnter
        AddHandler subGrid.MouseLeave, AddressOf GridCategory_MouseLeave

        Grid.SetColumn(subGrid, column)
        Grid.SetColumnSpan(subGrid, colspan)

        Return subGrid

    End Function

    ''' <summary>
    ''' A read-only textbox acts as the category label and becomes the edit box for rename, so one
    ''' control serves both; its Tag carries the dtTree row index.
    ''' </summary>
    Private Function getContentTextboxCategory(ByVal gridrow As Integer, ByVal col As Integer, ByVal Text As String, ByVal tablerow As Integer, Optional ByVal isBold As Boolean = False) As TextBox
        Dim Txt As New TextBox
        Txt.IsUndoEnabled = False
        Txt.Text = Text
        Txt.Margin = New Thickness(0, 0, 0, 0)
        Txt.Padding = New Thickness(0, 0, 5, 0)
        Txt.IsReadOnly = True
        Txt.Tag = tablerow
        Txt.Foreground = Brushes.Black
        Txt.Background = Brushes.Transparent
        Txt.HorizontalContentAlignment = HorizontalAlignment.Stretch

        AddHandler Txt.KeyDown, AddressOf TextBoxCategory_KeyDown
        ' The Preview (tunneling) event runs before the TextBox's own mouse handling, so selection
        ' works on a click anywhere on the label.
        AddHandler Txt.PreviewMouseLeftButtonDown, AddressOf TextBoxCategory_MouseLeftButtonDown

        Txt.TextWrapping = TextWrapping.NoWrap
        Txt.BorderBrush = Brushes.LightBlue
        Txt.BorderThickness = New Thickness(0)
        Txt.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        Txt.VerticalContentAlignment = Windows.VerticalAlignment.Bottom
        Txt.VerticalAlignment = Windows.VerticalAlignment.Center
        If isBold Then
            Txt.FontWeight = FontWeights.Bold
        Else
            Txt.FontWeight = FontWeights.Normal
        End If

        Grid.SetRow(Txt, gridrow)
        Grid.SetColumn(Txt, col)
        Return Txt

    End Function

    ''' <summary>
    ''' e.Source is the row grid, whose third child is the name textbox. Only unselected rows, shown
    ''' in normal weight, get the hover colours; every row gets a tooltip with its ItemCount from
    ''' dtTree.
    ''' </summary>
    Private Sub GridCategory_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim u As Grid = e.Source
        Dim t As TextBox = u.Children.Item(2)
        If t.FontWeight = FontWeights.Normal Then
            t.Foreground = Brushes.DarkOrange
            u.Background = Brushes.AliceBlue
            t.TextDecorations = TextDecorations.Underline
        End If
        t.ToolTip = ("Records: " & dtTree.Rows(t.Tag).Item("ItemCount").ToString)
    End Sub

    ''' <summary>
    ''' Restores unselected rows to black on white, leaving the LightBlue selection alone, and puts
    ''' the textbox back to read-only, which ends a rename in progress without sending it to the
    ''' server.
    ''' </summary>
    Private Sub GridCategory_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim u As Grid = e.Source
        Dim t As TextBox = u.Children.Item(2)
        If t.FontWeight = FontWeights.Normal Then
            t.Foreground = Brushes.Black
            u.Background = Brushes.White
        End If

        t.IsReadOnly = True
        t.BorderThickness = New Thickness(0)
        t.VerticalContentAlignment = Windows.VerticalAlignment.Bottom
        t.TextDecorations = Nothing
        t.Background = Brushes.Transparent
        t.ToolTip = Nothing

    End Sub

    Private Sub TextBoxCategory_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim t As TextBox = e.Source

        If t.IsReadOnly Then
            If t.FontWeight = FontWeights.Normal Then
                t.Foreground = Brushes.DarkOrange
            End If

            t.ToolTip = ("Records: " & dtTree.Rows(t.Tag).Item("ItemCount").ToString)
            t.TextDecorations = TextDecorations.Underline
            t.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Highlights dtTree row selectedIndex; the + 1 skips the header button at child 0.
    ''' </summary>
    Private Sub setSelectedValueOnLoad()
        If selectedIndex >= 0 Then
            Dim u As Grid = dgTree.Children.Item(selectedIndex + 1)
            u.Background = Brushes.LightBlue
            Dim t As TextBox = u.Children.Item(2)
            t.Foreground = Brushes.Black
            t.FontWeight = FontWeights.Bold
        End If
    End Sub

    ''' <summary>
    ''' Acts only while the label is read-only, so during a rename a click places the caret instead
    ''' of changing the selection. It clears the old highlight, marks this row, takes the index from
    ''' the Tag and reloads the full list for the category.
    ''' </summary>
    Private Sub TextBoxCategory_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim t As TextBox = e.Source
        Dim c As String = t.Text
        If t.IsReadOnly Then
            unSelectCategory(selectedIndex)
            Dim u As Grid = t.Parent
            u.Background = Brushes.LightBlue
            t.Foreground = Brushes.Black
            t.FontWeight = FontWeights.Bold
            selectedIndex = t.Tag
            loadList("")
        End If
    End Sub

    ''' <summary>
    ''' Selects the tree row with the given CategoryID, as after an item search; unlike a click, it
    ''' sets bold text and focus but not the LightBlue background.
    ''' </summary>
    Private Sub getSelectedCategory(ByVal CategoryID As Integer)
        unSelectCategory(selectedIndex)
        For i As Integer = 0 To dtTree.Rows.Count - 1
            If dtTree.Rows(i).Item("CategoryID") = CategoryID Then
                selectedIndex = i
                Dim u As Grid = dgTree.Children.Item(selectedIndex + 1)
                Dim t As TextBox = u.Children.Item(2)
                t.Foreground = Brushes.Black
                t.FontWeight = FontWeights.Bold
                t.Focus()
            End If
        Next
    End Sub

    Private Sub unSelectCategory(ByVal categoryIndex As Integer)
        ' -1 means nothing is selected, so there is no row to reset.
        If categoryIndex < 0 Then Return

        Dim u As Grid = dgTree.Children.Item(categoryIndex + 1)
        u.Background = Brushes.White
        Dim t As TextBox = u.Children.Item(2)
        t.Foreground = Brushes.Black
        t.FontWeight = FontWeights.Normal

        t.IsReadOnly = True
        t.BorderThickness = New Thickness(0)

    End Sub

    ''' <summary>
    ''' While renaming, Enter commits: the name is made unique among the siblings under the same
    ''' parent, excluding this row, then sent to the server, and written to dtTree and the label
    ''' only on a positive response. On failure the textbox stays editable.
    ''' </summary>
    Private Sub TextBoxCategory_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        Dim t As TextBox = e.Source
        If Not t.IsReadOnly Then
            If e.Key = Key.Enter OrElse e.Key = Key.Return OrElse e.Key = Key.Return Then
                Dim s As String = verifyUniqueCategory(t.Text, dtTree.Rows(t.Tag).Item("ParentCategoryID"), t.Tag)
                Dim intupdateresponse As Integer = updateCategory(0, dtTree.Rows(t.Tag).Item("CategoryID"), s, "rename")
                If intupdateresponse > 0 Then
                    dtTree.Rows(t.Tag).Item("Category") = s
                    t.IsReadOnly = True
                    t.Text = s
                    t.BorderThickness = New Thickness(0)
                End If
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns a name unique among the children of the parent passed in as CategoryID. With
    ''' tablerow -1 (a new category) it counts siblings whose first 12 characters are "New
    ''' Category"; with siblings "New Category" and "New Category (2)", r reaches 3 and the result
    ''' is "New Category (3)". Otherwise it counts siblings with the same name, ignoring the row
    ''' being renamed.
    ''' </summary>
    Private Function verifyUniqueCategory(ByVal str As String, ByVal CategoryID As Integer, ByVal tablerow As Integer) As String

        ' An empty name becomes "New Category"; the insert callers pass "" to take this path.
        If str = "" Then str = "New Category"

        Dim r As Integer = 1
        For i As Integer = 0 To dtTree.Rows.Count - 1
            If CategoryID = dtTree.Rows(i).Item("ParentCategoryID") Then
                Dim str1 As String = dtTree.Rows(i).Item("Category")
                If tablerow = -1 Then
                    ' The length test keeps Substring(0, 12) in range for shorter names.
                    If str1.Length > 11 And str = "New Category" Then
                        If str = CType(str1.Substring(0, 12), String) Then r += 1
                    End If
                Else
                    ' With Option Compare Text, "saws" and "Saws" count as the same name.
                    If str = str1 And i <> tablerow Then r += 1
                End If
            End If
        Next
        If r > 1 Then

            str = str + " (" + r.ToString + ")"
            ' For a rename, the suffixed name is checked again. Renaming to "Saws"
            ' beside an existing "Saws" gives "Saws (2)", and if that name also exists, "Saws (2)
            ' (2)".
            If tablerow >= 0 Then
                Return verifyUniqueCategory(str, CategoryID, tablerow)
            End If

        End If

        Return str

    End Function

    ''' <summary>
    ''' Refuses to delete a category that still has child categories or items. On a positive server
    ''' response both tables are cleared and the tree is reloaded, which also clears the selection.
    ''' </summary>
    Private Sub ContextMenuCategoryDelete_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim mnuItem As MenuItem = e.Source

        If dtTree.Rows(mnuItem.Tag).Item("ChildCount") > 0 Then
            MessageBox.Show("Child categories must be deleted first", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        If dtTree.Rows(mnuItem.Tag).Item("ItemCount") > 0 Then
            MessageBox.Show("Category items must be removed first", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If


        ' For a delete the name argument is the fixed text "New Category"; the parent and category
        ' IDs identify the row.
        Dim intupdateresponse As Integer = updateCategory(dtTree.Rows(mnuItem.Tag).Item("ParentCategoryID"), dtTree.Rows(mnuItem.Tag).Item("CategoryID"), "New Category", "delete")
        If intupdateresponse > 0 Then
            dtTree.Clear()
            dtCategory.Clear()

            loadCategoryIndex(0)
        End If
        Dim ix As Integer = mnuItem.Tag

    End Sub

    ''' <summary>
    ''' Inserts a child under the clicked category, with CategoryID 0 and a unique "New Category"
    ''' name, then reloads the tree on a positive response.
    ''' </summary>
    Private Sub ContextMenuCategoryNewEntry_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim mnuItem As MenuItem = e.Source

        Dim intupdateresponse As Integer = updateCategory(dtTree.Rows(mnuItem.Tag).Item("CategoryID"), 0, verifyUniqueCategory("", dtTree.Rows(mnuItem.Tag).Item("CategoryID"), -1), "insert")
        If intupdateresponse > 0 Then

            loadCategoryIndex(0)

        End If

    End Sub

    ''' <summary>
    ''' Same as a child insert but with parent 0, which places the new category at the root.
    ''' </summary>
    Private Sub NewTopLevelCatery_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim intupdateresponse As Integer = updateCategory(0, 0, verifyUniqueCategory("", 0, -1), "insert")
        If intupdateresponse > 0 Then
            loadCategoryIndex(0)
        End If

    End Sub

    ''' <summary>
    ''' The menu item's parent is the ContextMenu, which is not in the visual tree of the row grid,
    ''' so GetOwner finds the grid. Its name textbox is then made editable with a visible border.
    ''' TextBoxCategory_KeyDown commits on Enter, and leaving the row ends the edit.
    ''' </summary>
    Private Sub ContextMenuCategoryRename_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim mnuItem As MenuItem = e.Source

        Dim myContextMenu As ContextMenu = mnuItem.Parent

        Dim dgr As Grid = GetOwner(myContextMenu)

        Dim t As TextBox = dgr.Children.Item(2)
        t.BorderThickness = New Thickness(1, 1, 1, 1)
        t.Background = Brushes.White
        t.Height = 20
        t.IsReadOnly = False
        t.VerticalContentAlignment = Windows.VerticalAlignment.Stretch
        t.Foreground = Brushes.Black
        t.TextDecorations = Nothing

    End Sub

    ''' <summary>
    ''' Copies only the displayed name of the clicked category, found the same way as for rename.
    ''' </summary>
    Private Sub ContextMenuCategoryCopy_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim mnuItem As MenuItem = e.Source

        Dim myContextMenu As ContextMenu = mnuItem.Parent

        Dim dgr As Grid = GetOwner(myContextMenu)


        Dim t As TextBox = dgr.Children.Item(2)
        Clipboard.SetDataObject(t.Text, True)


    End Sub


    ''' <summary>
    ''' Finds the element a context menu was opened on by scanning the menu's local property values
    ''' for the "Owner" property whose owning type is PopupControlService; returns Nothing if none
    ''' is set. Callers cast the result to the row grid.
    ''' </summary>
    Private Shared Function GetOwner(ByVal menu As ContextMenu) As Object

        Dim entry As LocalValueEntry
        Dim enumerator As LocalValueEnumerator = menu.GetLocalValueEnumerator
        Do While enumerator.MoveNext
            entry = enumerator.Current
            If entry.Property.Name = "Owner" Then
                If enumerator.Current.Property.OwnerType.Name = "PopupControlService" Then
                    Return enumerator.Current.Value
                End If
            End If
        Loop

        Return Nothing
    End Function

    '************************************************************
    '   Get hyperlink 
    '************************************************************
    Private Function getContentTextblockCategory(ByVal row As Integer, ByVal col As Integer, ByVal hidden As Boolean, ByVal LeftMargin As Integer) As TextBlock

        ' The "+" marker flags categories that have children; it gets the same underline-on-hover
        ' handlers as the hyperlinks.
        Dim Txt As New TextBlock
        Txt.Text = "+"
        Txt.HorizontalAlignment = Windows.HorizontalAlignment.Center
        Txt.Foreground = Brushes.Black
        If hidden Then
            Txt.Visibility = Visibility.Hidden
        Else
            Txt.Visibility = Visibility.Visible
        End If
        Txt.Margin = New Thickness(LeftMargin, 0, 0, 0)
        AddHandler Txt.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
        AddHandler Txt.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave
        Grid.SetRow(Txt, row)
        Grid.SetColumn(Txt, col)
        Return Txt

    End Function

    ''' <summary>
    ''' Sends an insert, rename or delete to the server and returns its result. 0 means failure:
    ''' either the server reported it, and the message is shown in txtRowCount, or an exception
    ''' occurred, and it is logged after the channel is aborted. Callers treat any value above 0 as
    ''' success.
    ''' </summary>
    Private Function updateCategory(ByVal ParentCategoryID As Integer, ByVal CategoryID As Integer, ByVal Category As String, ByVal updateAction As String) As Integer

        Dim result As Integer = 99
        Dim channelOp As IOperations = Nothing

        Try

            channelOp = ChannelFactoryOp.CreateChannel()
            result = channelOp.CategoryUpdateAction(ParentCategoryID, CategoryID, Category, updateAction, My.Settings.UserID, m_UserS)
            channelOp.Close()
            ' Set after every completed call, including one that returns 0, so the cached tree
            ' view is flushed on unload.
            purgeCacheOnUpdate = True
            If result = 0 Then
                txtRowCount.Text = StringsE.TrnFailedAtServer
                Return 0
            End If

        Catch ex As Exception
            If channelOp IsNot Nothing Then CType(channelOp, ICommunicationObject).Abort()
            result = 0
            Dim msg As String = Me.Title + " Unable to update category."
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
        Return result
    End Function

    Private Function getFolderImage(ByVal row As Integer, ByVal col As Integer) As Image
        Dim itemimage As New Image
        itemimage.Stretch = Stretch.None
        Dim relPath As String = "pack://application:,,,/pelrirex;component/images/FolderOpen.png"
        Dim imgsrc As New ImageSourceConverter
        itemimage.Source = TryCast(imgsrc.ConvertFromString(relPath), ImageSource)
        itemimage.Margin = New Thickness(3, 0, 3, 0)
        itemimage.HorizontalAlignment = Windows.HorizontalAlignment.Center
        itemimage.VerticalAlignment = Windows.VerticalAlignment.Center


        Grid.SetRow(itemimage, row)
        Grid.SetColumn(itemimage, col)
        Return itemimage
    End Function

    ''' <summary>
    ''' Runs only when lf is 1; it starts again at the first page and reloads the catalog for the
    ''' new price type.
    ''' </summary>
    Private Sub cmbPriceType_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        If lf = 0 Then Return
        pagerowstartcount = 0
        pagerowendcount = 0
        loadCategoryList("")
        setContent()
    End Sub

    ''' <summary>
    ''' Switching the view changes rowspan in setContent, so paging restarts at the first page; the
    ''' records are redrawn, not fetched again.
    ''' </summary>
    Private Sub chkImageView_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        pagerowstartcount = 0
        pagerowendcount = 0
        setContent()
    End Sub

    '----------------------------------------------------
    '   Load record set - No category table
    '----------------------------------------------------
    Private Sub loadInvBasicList(ByVal itemno As String)
        ' Fetches the inv record set for the selected category, or for 0 when none is selected,
        ' optionally filtered by one item number. The CategoryID column is hidden so the grid
        ' skips it. After an item search with results, the tree selection moves to the first
        ' record's category before setContent runs, so the breadcrumb shows that category.
        Dim channelOp As IOperations = Nothing

        Try

            Dim x As Integer = 0
            If selectedIndex >= 0 Then x = dtTree.Rows(selectedIndex).Item("CategoryID")

            pagerowstartcount = 0
            pagerowendcount = 0
            ' The wait cursor is reset on both the success and the error path; the server call
            ' runs on the UI thread.
            Cursor = Cursors.Wait
            channelOp = ChannelFactoryOp.CreateChannel()
            m_dtRecords = channelOp.ItemListBasic(x, itemno, My.Settings.UserID, m_UserS)
            m_dtRecords.Columns("CategoryID").ColumnMapping = MappingType.Hidden

            channelOp.Close()
            Cursor = Cursors.Arrow
            If itemno <> "" And m_dtRecords.Rows.Count > 0 Then
                getSelectedCategory(m_dtRecords.Rows(0).Item("CategoryID"))
            End If
            setContent()

        Catch ex As Exception
            If channelOp IsNot Nothing Then CType(channelOp, ICommunicationObject).Abort()
            Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
        End Try

    End Sub

    '----------------------------------------------------
    '   Load record set - Catalog table
    '----------------------------------------------------
    Private Sub loadCategoryList(ByVal itemno As String)
        ' Catalog counterpart of loadInvBasicList: the request adds the TypeID of the selected
        ' price type, which is 0 for "*All Prices*". Here setContent runs before the tree
        ' selection moves to the found item's category.
        Dim channelOp As IOperations = Nothing

        Try
            Dim x As Integer = 0
            If selectedIndex >= 0 Then x = dtTree.Rows(selectedIndex).Item("CategoryID")

            pagerowstartcount = 0
            pagerowendcount = 0
            Cursor = Cursors.Wait
            channelOp = ChannelFactoryOp.CreateChannel()
            m_dtRecords = channelOp.CatPriceList(x, cmbPriceType.SelectedValue(), itemno, My.Settings.UserID, m_UserS)
            channelOp.Close()
            m_dtRecords.Columns("CategoryID").ColumnMapping = MappingType.Hidden
            Cursor = Cursors.Arrow
            ''''''''''''''''''''''''''''''''''''''''''
            '   Set display
            ''''''''''''''''''''''''''''''''''''''''''
            setContent()

            If itemno <> "" And m_dtRecords.Rows.Count > 0 Then
                getSelectedCategory(m_dtRecords.Rows(0).Item("CategoryID"))
            End If

        Catch ex As Exception
            If channelOp IsNot Nothing Then CType(channelOp, ICommunicationObject).Abort()
            Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
        End Try


    End Sub

    ''' <summary>
    ''' Enter jumps to the typed page, capped at the last page. With 43 records at 20 per page,
    ''' Ceiling gives 3 pages; typing 9 becomes 3, and the start row is 20 times 2, which is 40.
    ''' </summary>
    Private Sub lblCurrentPage_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)

        If (e.Key = Key.Enter Or e.Key = Key.Return Or e.Key = Key.Return) AndAlso isWholeNumber.valid(lblCurrentPage.Text) Then
            If m_dtRecords.Rows.Count = 0 Then Return
            Dim pageNumber As Integer = CType(lblCurrentPage.Text, Integer)
            If pageNumber > Math.Ceiling(m_dtRecords.Rows.Count / rowspan) Then pageNumber = Math.Ceiling(m_dtRecords.Rows.Count / rowspan)
            pageNumber -= 1
            pagerowstartcount = rowspan * pageNumber
            setContent()
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Goes to the last page: 43 records at 20 per page gives a Ceiling of 3, so the start row is
    ''' 40.
    ''' </summary>
    Private Sub MouseUp_NavEndPage(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        Dim pageNumber As Integer = CType(Math.Ceiling(m_dtRecords.Rows.Count / rowspan).ToString, Integer)
        pageNumber -= 1
        pagerowstartcount = rowspan * pageNumber
        setContent()
        e.Handled = True
    End Sub


    ''' <summary>
    ''' Draws the current page into dg1: grid rows and columns, the breadcrumb, column headers with
    ''' sort menus, then the records through setBody. For a start of 40 and 43 records at 20 per
    ''' page, the end is clamped to 43, the label reads "41 - 43 of 43", and the page label shows
    ''' Ceiling(41 / 20), which is 3.
    ''' </summary>
    Private Sub setContent()

        Me.Cursor = Cursors.Wait

        If chkImageView.IsChecked Then
            rowspan = 5
        Else
            rowspan = 20
        End If

        pagerowendcount = pagerowstartcount + rowspan
        If pagerowendcount > m_dtRecords.Rows.Count Then pagerowendcount = m_dtRecords.Rows.Count

        ' An empty record set gives a start of 0 and an end of 0; the start becomes -1, so the
        ' label reads "0 - 0 of 0" and setBody draws no rows.
        If pagerowstartcount = 0 And pagerowendcount = 0 Then pagerowstartcount = -1

        '********************************************************************
        '   Set controls
        '********************************************************************
        txtRowCount.Text = "Records Found: " + (pagerowstartcount + 1).ToString + " - " + pagerowendcount.ToString + " of " + m_dtRecords.Rows.Count.ToString
        lblCurrentPage.Text = CType(Math.Ceiling((pagerowstartcount + 1) / rowspan), String)
        lblPageCount.Text = Math.Ceiling(m_dtRecords.Rows.Count / rowspan).ToString

        ' Next is enabled only while rows remain after the current page.
        If m_dtRecords.Rows.Count < pagerowendcount Then
            hypNext.IsEnabled = False
        ElseIf pagerowendcount >= m_dtRecords.Rows.Count Then
            hypNext.IsEnabled = False
        Else
            hypNext.IsEnabled = True
        End If

        ' Previous is disabled on the first page and when nothing is shown.
        If pagerowstartcount <= 0 Then
            hypPrevious.IsEnabled = False
        Else
            hypPrevious.IsEnabled = True
        End If

        dg1.Children.Clear()
        dg1.ColumnDefinitions.Clear()
        dg1.RowDefinitions.Clear()

        Dim c As Integer = 0
        Dim rD As RowDefinition
        Dim cD As ColumnDefinition


        ' Row 0 holds the breadcrumb, row 1 the headers, row 2 the divider line, and rows 3 to
        ' rowspan + 2 hold one record each, so 20 per page gives 23 rows.
        For cCount As Integer = 0 To rowspan + 2

            rD = New RowDefinition
            If cCount = 0 Then
                rD.Height = New GridLength(1, GridUnitType.Auto)
                rD.MinHeight = 36
            ElseIf cCount = 1 Then
                rD.Height = New GridLength(1, GridUnitType.Auto)
                rD.MinHeight = 22
            ElseIf cCount = 2 Then
                rD.Height = New GridLength(1, GridUnitType.Auto)
            Else
                rD.Height = New GridLength(1, GridUnitType.Star)
            End If
            dg1.RowDefinitions.Add(rD)
        Next

        ' With an offset of 1, the column loops run to Columns.Count - 1 and so cover every data
        ' column.
        Dim coffset As Integer = 1

        ' Column 0 holds the record number.
        cD = New ColumnDefinition
        cD.Width = New GridLength(1, GridUnitType.Auto)
        cD.MinWidth = 20
        dg1.ColumnDefinitions.Add(cD)
        c += 1
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '   Columns - From row Definition or Datatable
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        For i As Integer = 0 To m_dtRecords.Columns.Count - coffset

            ' c counts every data column, hidden ones included, and becomes the span of the
            ' breadcrumb, the divider and each record's background grid.
            c += 1

            ' Hidden columns and RelativePath get no grid column; RelativePath is read only to
            ' build image paths.
            If m_dtRecords.Columns(i).ColumnMapping <> MappingType.Hidden Then
                If m_dtRecords.Columns(i).ColumnName = "RelativePath" Then
                    Continue For
                End If

                cD = New ColumnDefinition

                ' Description takes the leftover width; ItemNumber gets at least 140, Image gets
                ' at least 125 in image view, and other columns get at least 80.
                If m_dtRecords.Columns(i).ColumnName = "Description" Then
                    cD.Width = New GridLength(1, GridUnitType.Star)
                    dg1.ColumnDefinitions.Add(cD)
                ElseIf m_dtRecords.Columns(i).ColumnName = "ItemNumber" Then
                    cD.Width = New GridLength(1, GridUnitType.Auto)
                    cD.MinWidth = 140
                    dg1.ColumnDefinitions.Add(cD)
                Else
                    If chkImageView.IsChecked AndAlso m_dtRecords.Columns(i).ColumnName = "Image" Then
                        cD.Width = New GridLength(1, GridUnitType.Auto)
                        cD.MinWidth = 125
                        dg1.ColumnDefinitions.Add(cD)
                    Else
                        cD.Width = New GridLength(1, GridUnitType.Auto)
                        cD.MinWidth = 80
                        dg1.ColumnDefinitions.Add(cD)
                    End If
                End If '   End - If m_dtRecords.Columns(i).ColumnName = "Description" Then
            End If '   end if column not hidden

        Next

        '   Multi-index with items grouped by locations

        '-----------------------------------------------------------------------
        '   Labels
        '-----------------------------------------------------------------------
        Dim TxtB As New TextBlock

        TxtB.HorizontalAlignment = Windows.HorizontalAlignment.Left
        TxtB.VerticalAlignment = Windows.VerticalAlignment.Center
        TxtB.Foreground = Brushes.Black
        ' Splits the breadcrumb at its last ">" so the ancestors show in plain gray and the
        ' selected name in bold. " > A > B > D" gives " > A > B >" and " D"; the full string is
        ' kept for the print header.
        If selectedIndex >= 0 Then

            Dim str As String

            str = getParentCategoryString("", dtTree.Rows(selectedIndex).Item("CategoryID"))

            Dim lastindex As Integer = str.LastIndexOf(">")

            Dim r1 As New Run(str.Substring(0, lastindex + 1))
            r1.Foreground = Brushes.Gray
            TxtB.Inlines.Add(r1)

            Dim r2 As New Run(str.Substring(lastindex + 1))
            r2.FontWeight = FontWeights.Bold
            r2.Foreground = Brushes.Gray
            TxtB.Inlines.Add(r2)

            CategoryFilterPrint = r1.Text + r2.Text

        Else
            TxtB.Text = ">>"
            CategoryFilterPrint = TxtB.Text
        End If

        TxtB.Margin = New Thickness(20, 26, 0, 8)

        Grid.SetRow(TxtB, 0)
        Grid.SetColumn(TxtB, 0)
        Grid.SetColumnSpan(TxtB, c)
        dg1.Children.Add(TxtB)


        ' Header cells go in row 1 at grid column i + 1, matching the body cells; the record
        ' number column is headed "No".
        dg1.Children.Add(getColHeaderTextblock(1, 0, "", HorizontalAlignment.Center, "No", VerticalAlignment.Top))
        For i As Integer = 0 To m_dtRecords.Columns.Count - coffset
            If m_dtRecords.Columns(i).ColumnMapping <> MappingType.Hidden Then

                If m_dtRecords.Columns(i).ColumnName = "RelativePath" Then
                    Continue For
                End If
                '   Have group title and column separator
                If m_dtRecords.Columns(i).ColumnName = "Image" Then
                    ' Image and Unit headers are centred, MinQuantity is headed "Quantity", and
                    ' the others are left aligned; each header gets a splitter on its right edge
                    ' for resizing.
                    dg1.Children.Add(getColHeaderTextblock(1, i + 1, setMiddleSpace(m_dtRecords.Columns(i).ColumnName.ToString), HorizontalAlignment.Center, setMiddleSpace(m_dtRecords.Columns(i).ColumnName.ToString), VerticalAlignment.Center))
                    dg1.Children.Add(getGridSplitter(1, i + 1))
                Else
                    If m_dtRecords.Columns(i).ColumnName = "Unit" Then
                        dg1.Children.Add(getColHeaderTextblock(1, i + 1, setMiddleSpace(m_dtRecords.Columns(i).ColumnName.ToString), HorizontalAlignment.Center, setMiddleSpace(m_dtRecords.Columns(i).ColumnName.ToString), VerticalAlignment.Center))
                        dg1.Children.Add(getGridSplitter(1, i + 1))
                    ElseIf m_dtRecords.Columns(i).ColumnName = "MinQuantity" Then
                        dg1.Children.Add(getColHeaderTextblock(1, i + 1, "Quantity", HorizontalAlignment.Center, setMiddleSpace(m_dtRecords.Columns(i).ColumnName.ToString), VerticalAlignment.Center))
                        dg1.Children.Add(getGridSplitter(1, i + 1))
                    Else
                        dg1.Children.Add(getColHeaderTextblock(1, i + 1, setMiddleSpace(m_dtRecords.Columns(i).ColumnName.ToString), HorizontalAlignment.Left, setMiddleSpace(m_dtRecords.Columns(i).ColumnName.ToString), VerticalAlignment.Center))
                        dg1.Children.Add(getGridSplitter(1, i + 1))
                    End If

                End If


            End If
        Next

        dg1.Children.Add(RGrid.rectangle(2, 0, c, VerticalAlignment.Bottom))

        ' Record cells use the data column index + 1 as their grid column, the same as the
        ' headers.
        setBody(coffset, c)

        Me.Cursor = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' A 1-pixel splitter on the right edge of a header cell lets the user drag the column width.
    ''' </summary>
    Private Function getGridSplitter(ByVal row As Integer, ByVal col As Integer) As GridSplitter

        Dim GrdSplitter As New GridSplitter
        GrdSplitter.Width = 1
        GrdSplitter.HorizontalAlignment = Windows.HorizontalAlignment.Right
        GrdSplitter.Margin = New Thickness(0, 5, 0, 5)
        GrdSplitter.Background = Brushes.LightGray
        Grid.SetRow(GrdSplitter, row)
        Grid.SetColumn(GrdSplitter, col)

        Return GrdSplitter

    End Function
    '************************************************************************
    '               body dgList
    '************************************************************************
    Private Sub setBody(ByVal columnoffset As Integer, ByVal colspan As Integer)

        ' Draws records pagerowstartcount to pagerowendcount - 1, starting at grid row 3. It draws
        ' nothing for an empty set (start -1) or an empty window (start equal to end). In image
        ' view, cells align to the top and records are separated by lines, except after the last
        ' one on the page.
        If pagerowstartcount < 0 Then
            Exit Sub
        End If

        Dim row As Integer = 3
        Dim VerticalAlignment As VerticalAlignment = VerticalAlignment.Center
        If chkImageView.IsChecked Then VerticalAlignment = VerticalAlignment.Top


        If pagerowstartcount = pagerowendcount Then Exit Sub

        For i As Integer = pagerowstartcount To pagerowendcount - 1

            dg1.Children.Add(SelectedRow(row, 0, colspan))
            If chkImageView.IsChecked AndAlso i < pagerowendcount - 1 Then
                dg1.Children.Add(RGrid.rectangle(row, 0, colspan, VerticalAlignment.Bottom))
            End If

            ' The number is i + 1 counted across all pages, so the first record on page 3 at 20
            ' per page shows 41.
            dg1.Children.Add(getContentTextblock(row, 0, (i + 1).ToString, HorizontalAlignment.Center, VerticalAlignment, Brushes.LightGray))

            For c As Integer = 0 To m_dtRecords.Columns.Count - columnoffset

                If m_dtRecords.Columns(c).ColumnMapping <> MappingType.Hidden Then

                    If m_dtRecords.Columns(c).ColumnName = "RelativePath" Then
                        Continue For

                    End If


                    ' Cells are chosen by column name: ItemNumber and UnitPrice become links,
                    ' Image becomes a thumbnail, Unit and MinQuantity become centred text,
                    ' Description becomes text that can open the popup, and all other columns
                    ' become plain text.
                    If m_dtRecords.Columns(c).ColumnName = "ItemNumber" Then

                        dg1.Children.Add(getTextblockItemNoHyperLink(row, c + 1, m_dtRecords.Rows(i).Item("ItemNumber"), i))

                    ElseIf m_dtRecords.Columns(c).ColumnName = "Image" Then
                        ' The thumbnail is an icon in list view and full size in image view.
                        dg1.Children.Add(getcatalogImage(row, c + 1, i, Not chkImageView.IsChecked))

                    ElseIf m_dtRecords.Columns(c).ColumnName = "MinQuantity" Then
                        dg1.Children.Add(getContentTextblock(row, c + 1, m_dtRecords.Rows(i).Item(c).ToString, HorizontalAlignment.Center, VerticalAlignment, Brushes.Black))
                    ElseIf m_dtRecords.Columns(c).ColumnName = "UnitPrice" Then
                        ' UnitPrice uses N2 formatting, two decimals with group separators in the
                        ' current culture, so 1234.5 shows as 1,234.50 in an English culture.
                        Dim x As Decimal = Convert.ToDecimal(m_dtRecords.Rows(i).Item(c))
                        dg1.Children.Add(getTextblockUnitPriceHyperLink(row, c + 1, x.ToString("N2"), i))
                    ElseIf m_dtRecords.Columns(c).ColumnName = "Unit" Then
                        dg1.Children.Add(getContentTextblock(row, c + 1, m_dtRecords.Rows(i).Item(c).ToString, HorizontalAlignment.Center, VerticalAlignment, Brushes.Black))
                    ElseIf m_dtRecords.Columns(c).ColumnName = "Description" Then
                        dg1.Children.Add(getContentTextblockDescription(row, c + 1, m_dtRecords.Rows(i).Item(c).ToString, HorizontalAlignment.Left, VerticalAlignment, i))
                    Else
                        dg1.Children.Add(getContentTextblock(row, c + 1, m_dtRecords.Rows(i).Item(c).ToString, HorizontalAlignment.Left, VerticalAlignment, Brushes.Black))
                    End If


                End If
            Next
            row += 1
        Next

    End Sub

    ''' <summary>
    ''' A transparent grid spanning the whole record row, added before the cells so it sits behind
    ''' them; its Tag keeps the grid row.
    ''' </summary>
    Public Function SelectedRow(ByVal row As Integer, ByVal column As Integer, ByVal colspan As Integer) As Grid

        Dim g As New Grid
        g.Tag = row
        g.Background = Brushes.Transparent

        Grid.SetRow(g, row)
        Grid.SetColumn(g, column)
        Grid.SetColumnSpan(g, colspan)

        Return g

    End Function

    ''' <summary>
    ''' Adjusts a text block from RGrid.ContentTextblock: top-aligned cells get a 6-pixel top margin
    ''' to line up beside images, and centred cells get none.
    ''' </summary>
    Private Function getContentTextblock(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal HorizontalAlignment As HorizontalAlignment, ByVal VerticalAlignment As VerticalAlignment, ByVal textBrush As Brush) As TextBlock

        Dim txt As TextBlock = RGrid.ContentTextblock(row, col, Text, HorizontalAlignment, True)
        txt.VerticalAlignment = VerticalAlignment
        txt.TextWrapping = TextWrapping.Wrap
        txt.Foreground = textBrush
        If VerticalAlignment = Windows.VerticalAlignment.Top Then
            txt.Margin = New Thickness(5, 6, 5, 0)
            txt.VerticalAlignment = VerticalAlignment.Top
        Else
            txt.Margin = New Thickness(5, 0, 5, 0)
            txt.VerticalAlignment = VerticalAlignment.Center
        End If

        txt.TextWrapping = TextWrapping.Wrap
        Return txt

    End Function

    ''' <summary>
    ''' The description opens the item popup only in list view, where cells are centred; image view
    ''' already shows the larger picture.
    ''' </summary>
    Private Function getContentTextblockDescription(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal HorizontalAlignment As HorizontalAlignment, ByVal VerticalAlignment As VerticalAlignment, ByVal tablerow As Integer) As TextBlock


        Dim TxtBlock As TextBlock = getContentTextblock(row, col, Text, HorizontalAlignment, VerticalAlignment, Brushes.Black)
        TxtBlock.Tag = tablerow


        If VerticalAlignment = Windows.VerticalAlignment.Center Then

            AddHandler TxtBlock.MouseDown, AddressOf descriptionPop_MouseDown

        End If


        Return TxtBlock

    End Function

    ''' <summary>
    ''' Item number cell styled as a link; the Tag holds the m_dtRecords row index so the click
    ''' handler can read the item number.
    ''' </summary>
    Private Function getTextblockItemNoHyperLink(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal tablerow As Integer) As TextBlock

        Dim h_Link As TextBlock = RGrid.ContentTextblock(row, col, Text, HorizontalAlignment, True)
        h_Link.ToolTip = "View item details"
        h_Link.Tag = tablerow
        h_Link.HorizontalAlignment = Windows.HorizontalAlignment.Left
        If chkImageView.IsChecked Then
            h_Link.Margin = New Thickness(5, 6, 5, 0)
            h_Link.VerticalAlignment = VerticalAlignment.Top
        Else
            h_Link.Margin = New Thickness(5, 0, 5, 0)
            h_Link.VerticalAlignment = VerticalAlignment.Center
        End If
        h_Link.Foreground = Brushes.Blue

        ' MouseLeftButtonUp opens the item page for this record.
        AddHandler h_Link.MouseLeftButtonUp, AddressOf HyperLinkforItemNo_MouseUp
        AddHandler h_Link.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
        AddHandler h_Link.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave

        Return h_Link
    End Function

    ''' <summary>
    ''' Price link, right aligned, with the same row index in its Tag; it opens the item's sale
    ''' price page.
    ''' </summary>
    Private Function getTextblockUnitPriceHyperLink(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal tablerow As Integer) As TextBlock

        Dim h_Link As TextBlock = RGrid.ContentTextblock(row, col, Text, HorizontalAlignment, True)
        h_Link.ToolTip = "View price details"
        h_Link.Tag = tablerow
        If chkImageView.IsChecked Then
            h_Link.Margin = New Thickness(5, 6, 5, 0)
            h_Link.VerticalAlignment = VerticalAlignment.Top
        Else
            h_Link.Margin = New Thickness(5, 0, 5, 0)
            h_Link.VerticalAlignment = VerticalAlignment.Center
        End If
        h_Link.Foreground = Brushes.DarkBlue

        AddHandler h_Link.MouseUp, AddressOf HyperLinkforSalePrices_MouseUp
        AddHandler h_Link.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
        AddHandler h_Link.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave

        h_Link.HorizontalAlignment = Windows.HorizontalAlignment.Right
        Return h_Link
    End Function
    '************************************************************
    '   ItemImage Hyperlink
    '************************************************************
    Private Sub HyperLinkforItemNo_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)


        ' Moves the clicked item to the top of the recent list (lf at 0 keeps SelectionChanged
        ' quiet), sets KeepAlive so a return reuses this page as it stands, and opens the item
        ' page for the mode; catalog mode also passes the selected price type. DarkRed marks the
        ' link as visited.
        Dim hlink As TextBlock = e.Source
        Dim i As Integer = hlink.Tag

        KeepAlive = True
        lf = 0
        removeItemSearchValue(m_dtRecords.Rows(i).Item("ItemNumber"))
        Me.cmbItemNo.Items.Insert(0, m_dtRecords.Rows(i).Item("ItemNumber"))
        lf = 1

        If m_rptType = "inv" Then
            Dim itemList As New ItemDetailsPage(m_dtRecords.Rows(i).Item("ItemNumber"))
            Me.NavigationService.Navigate(itemList)
            hlink.Foreground = Brushes.DarkRed
        ElseIf m_rptType = "catalog" Then
            Dim saleitemInfo As New ItemCatalogPage(m_dtRecords.Rows(i).Item("ItemNumber"), cmbPriceType.SelectedValue)
            Me.NavigationService.Navigate(saleitemInfo)
            hlink.Foreground = Brushes.DarkRed
        End If

    End Sub

    '************************************************************
    '   PriceType Hyperlink
    '************************************************************
    Private Sub HyperLinkforSalePrices_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        ' Opens the sale price page for the row in the Tag; KeepAlive True keeps this page, its
        ' list and its paging for the return.
        Dim hlink As TextBlock = e.Source
        Dim ix As Integer = hlink.Tag


        KeepAlive = True
        Dim saleitemInfo As New ItemSalePricesPage(m_dtRecords.Rows(ix).Item("ItemNumber"), "sales")
        Me.NavigationService.Navigate(saleitemInfo)
        hlink.Foreground = Brushes.DarkRed

    End Sub

    ''' <summary>
    ''' Shared by the "+" markers and the link text blocks; e.Source is the text block itself.
    ''' </summary>
    Private Sub TextBlockforHyperLink_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim h As TextBlock = e.Source
        h.TextDecorations = TextDecorations.Underline
    End Sub

    Private Sub TextBlockforHyperLink_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim h As TextBlock = e.Source
        h.TextDecorations = Nothing
    End Sub


    ''' <summary>
    ''' Header text with a sort menu. The menu Tag is col - 1, which is the DataTable column index,
    ''' because data column i sits in grid column i + 1; the "No" header at column 0 gets -1.
    ''' </summary>
    Private Function getColHeaderTextblock(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal HorizontalAlignment As HorizontalAlignment, ByVal toolTipText As String, ByVal VerticalAlignment As VerticalAlignment) As TextBlock

        Dim txt As TextBlock = RGrid.ContentTextblock(row, col, Text, HorizontalAlignment, False)
        txt.ToolTip = toolTipText
        txt.VerticalAlignment = VerticalAlignment
        txt.Foreground = Brushes.Gray

        ' Create the menu and menu items. 
        Dim myContextMenu As New ContextMenu
        ' Create the menu item to assign to the menu.
        Dim mnu1 As New MenuItem
        mnu1.Tag = col - 1
        mnu1.Header = "Ascending"
        AddHandler mnu1.Click, New RoutedEventHandler(AddressOf ContextMenuSortAscending_Click)


        Dim mnu2 As New MenuItem
        mnu2.Tag = col - 1
        mnu2.Header = "Descending"
        AddHandler mnu2.Click, New RoutedEventHandler(AddressOf ContextMenuSortDescending_Click)


        myContextMenu.Items.Add(mnu1)
        myContextMenu.Items.Add(mnu2)

        txt.ContextMenu = myContextMenu

        Return txt

    End Function

    ''' <summary>
    ''' Replaces m_dtRecords with a copy of the sorted table and redraws from the first page.
    ''' </summary>
    Private Sub ContextMenuSortAscending_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim mnu As MenuItem = e.Source
        m_dtRecords = tableSort.sorted(m_dtRecords, CType(mnu.Tag, Integer), True, Nothing).Copy
        pagerowstartcount = 0
        pagerowendcount = 0
        setContent()

    End Sub

    ''' <summary>
    ''' Same as the ascending sort, but in descending order.
    ''' </summary>
    Private Sub ContextMenuSortDescending_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim mnu As MenuItem = e.Source
        m_dtRecords = tableSort.sorted(m_dtRecords, CType(mnu.Tag, Integer), False, Nothing).Copy
        pagerowstartcount = 0
        pagerowendcount = 0

        setContent()
    End Sub


    ''' <summary>
    ''' Loads a record's picture: in list view, an 18-pixel icon that opens the popup on click; in
    ''' image view, a 70-pixel image whose tooltip is its file name, or "image not specified". An
    ''' exception while building the image shows the not-found picture; a decode failure later
    ''' raises ImageFailed instead.
    ''' </summary>
    Private Function getcatalogImage(ByVal row As Integer, ByVal col As Integer, ByVal tablerow As Integer, ByVal isIcon As Boolean) As Image
        Dim itemimage As New Image
        itemimage.Stretch = Stretch.None

        Try
            itemimage.Source = getImage(m_dtRecords.Rows(tablerow).Item("RelativePath"), m_dtRecords.Rows(tablerow).Item("Image"), isIcon)
            If m_dtRecords.Rows(tablerow).Item("Image") <> "" Then
                itemimage.ToolTip = Path.GetFileName(itemimage.Source.ToString)
            Else
                itemimage.ToolTip = "image not specified"
            End If
        Catch ex As Exception
            itemimage.Source = getImageNotFound(isIcon)
            itemimage.ToolTip = "file " + m_dtRecords.Rows(tablerow).Item("Image") + " not found"
        End Try

        AddHandler itemimage.ImageFailed, AddressOf ItemImage_ImageFailed
        itemimage.Tag = tablerow
        itemimage.Margin = New Thickness(3, 0, 3, 0)
        itemimage.HorizontalAlignment = Windows.HorizontalAlignment.Center
        itemimage.VerticalAlignment = Windows.VerticalAlignment.Center
        If isIcon Then
            AddHandler itemimage.MouseDown, AddressOf imgPop_MouseDown
            ' Icons drop the tooltip; a click opens the popup instead.
            itemimage.ToolTip = Nothing
        End If
        Grid.SetRow(itemimage, row)
        Grid.SetColumn(itemimage, col)

        Return itemimage

    End Function

    ''' <summary>
    ''' Steps back one page; the button is disabled on the first page, so the start stays at 0 or
    ''' more.
    ''' </summary>
    Private Sub hypPrevious_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        KeepAlive = False
        pagerowstartcount = pagerowstartcount - rowspan
        setContent()

    End Sub

    ''' <summary>
    ''' Steps forward one page; setContent clamps the end to the record count.
    ''' </summary>
    Private Sub hypNext_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        KeepAlive = False
        pagerowstartcount = pagerowstartcount + rowspan
        setContent()

    End Sub


    Private Sub ItemImage_ImageFailed(ByVal sender As Object, ByVal e As System.Windows.ExceptionRoutedEventArgs)

        Dim i As Image = e.Source
        ' Replaces the picture unless the fallback is already shown, at the decode height of the
        ' current view.
        If i.Source Is Nothing OrElse Not i.Source.ToString.EndsWith("image_download_failed.png") Then

            Dim bmp As New BitmapImage
            bmp.BeginInit()
            bmp.CacheOption = BitmapCacheOption.OnLoad
            bmp.UriSource = New Uri(Path.Combine(My.Application.Info.DirectoryPath, "images", "image_download_failed.png"))
            If chkImageView.IsChecked = False Then
                bmp.DecodePixelHeight = 18
            Else
                bmp.DecodePixelHeight = 70
            End If
            bmp.EndInit()
            i.Source = bmp
            ' List-view icons have no tooltip, so Nothing is replaced by an empty string before
            ' the prefix is added.
            If i.ToolTip Is Nothing Then i.ToolTip = ""
            i.ToolTip = "download failed for " + i.ToolTip

        End If
        e.Handled = True
    End Sub


    ''' <summary>
    ''' Builds a bitmap for an item image. A non-empty ImageID is combined with the catalog image
    ''' path setting and RelativePath, then passed to ImageCache.FromUrl, whose returned string is
    ''' the URI loaded; an empty ImageID uses default_item.png from the application folder. OnLoad
    ''' reads the whole image at EndInit, and setting only DecodePixelHeight keeps the aspect ratio,
    ''' so a 400 by 300 picture decoded at 70 comes out about 93 wide.
    ''' </summary>
    Private Function getImage(ByVal RelativePath As String, ByVal ImageID As String, ByVal isIcon As Boolean) As BitmapImage

        Me.Cursor = Cursors.Wait
        '******************************************
        '  create a BitmapImage object
        '******************************************
        Dim bmp As New BitmapImage
        bmp.BeginInit()
        bmp.CacheOption = BitmapCacheOption.OnLoad
        '******************************************
        '  set the binding path as the URI
        '******************************************

        If ImageID.Length > 0 Then

            Dim img As New Uri(Path.Combine(My.Settings.CatalogImagePath, RelativePath, ImageID), UriKind.RelativeOrAbsolute)
            bmp.UriSource = New Uri(ImageCache.FromUrl(img.ToString))

        Else

            bmp.UriSource = New Uri(Path.Combine(My.Application.Info.DirectoryPath, "images", "default_item.png"), UriKind.RelativeOrAbsolute)

        End If

        If isIcon Then

            bmp.DecodePixelHeight = 18
        Else

            bmp.DecodePixelHeight = 70
        End If

        bmp.EndInit()
        Me.Cursor = Cursors.Arrow

        Return bmp


    End Function

    ''' <summary>
    ''' Same size rules as getImage, but always loads image_notfound.png from the application
    ''' folder.
    ''' </summary>
    Private Function getImageNotFound(ByVal isIcon As Boolean) As BitmapImage

        '******************************************
        '  create a BitmapImage object
        '******************************************
        Dim bmp As New BitmapImage
        Me.Cursor = Cursors.Wait
        bmp.BeginInit()
        bmp.CacheOption = BitmapCacheOption.OnLoad
        '******************************************
        '  set the binding path as the URI
        '******************************************

        bmp.UriSource = New Uri(Path.Combine(My.Application.Info.DirectoryPath, "images", "image_notfound.png"), UriKind.RelativeOrAbsolute)
        If isIcon Then

            bmp.DecodePixelHeight = 18
        Else

            bmp.DecodePixelHeight = 70
        End If
        bmp.EndInit()
        Me.Cursor = Cursors.Arrow
        Return bmp

    End Function

    ''' <summary>
    ''' Both popup handlers pass the m_dtRecords row index held in the Tag.
    ''' </summary>
    Private Sub imgPop_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim i As Image = e.Source
        loadPopUp(i.Tag)

    End Sub

    Private Sub descriptionPop_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim t As TextBlock = e.Source
        loadPopUp(t.Tag)
    End Sub
    ''' <summary>
    ''' Closes the popup if it is already open and reopens it for row i, showing the item number,
    ''' the description and a 70-pixel image; any failure while loading the image shows the
    ''' not-found picture, with the file name in the tooltip.
    ''' </summary>
    Private Sub loadPopUp(ByVal i As Integer)

        If imgPop.IsOpen Then
            imgPop.IsOpen = False
        End If
        imgPop.IsOpen = True
        imgPop.Focus()
        Try
            txtItemNo1.Text = m_dtRecords.Rows(i).Item("ItemNumber")
            txtItemDesc1.Text = m_dtRecords.Rows(i).Item("Description")
            imgPopDisplay.Source = getImage(m_dtRecords.Rows(i).Item("RelativePath"), m_dtRecords.Rows(i).Item("Image"), False)
            If m_dtRecords.Rows(i).Item("Image") <> "" Then
                imgPopDisplay.ToolTip = imgPopDisplay.Source.ToString
            Else
                imgPopDisplay.ToolTip = "image not found"
            End If

        Catch
            imgPopDisplay.Source = getImageNotFound(False)
            imgPopDisplay.ToolTip = "file " + m_dtRecords.Rows(i).Item("Image") + " not found"
        End Try
        imgPop.ToolTip = imgPopDisplay.ToolTip

    End Sub


    Private Sub btnPopUpCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        imgPop.IsOpen = False
    End Sub

    ''' <summary>
    ''' Unloaded also fires when navigating to a detail page, so the settings and the recent list
    ''' are saved on each navigation away, and the cached tree view is flushed after any category
    ''' change.
    ''' </summary>
    Private Sub Page_UnLoaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        If purgeCacheOnUpdate Then
            AttributeCache.flushInventoryCategoryIndentedTreeView()
        End If

        Me.saveIndex()
        Me.saveKeys()
    End Sub

    Private Sub saveIndex()

    End Sub

    ''' <summary>
    ''' Writes the recent item numbers to the file read by loadInvStat99 and the view settings to
    ''' the registry values read by loadPage; errors in either part are ignored.
    ''' </summary>
    Private Sub saveKeys()

        Try
            '*************************************************
            '       lbl.txt file
            '*************************************************
            Dim i As Integer
            ' With an empty combo, the old file is left as it is.
            If Me.cmbItemNo.Items.Count > 0 Then

                Dim lbl As New StreamWriter(filepaths.LocalUserProgramData + "\" + Me.Name + "_" + m_rptType + "_index99.txt", False)

                ' Stops after 24 items, blank ones included, so at most 24 lines are written;
                ' newest entries are inserted at index 0, so with 30 items the six oldest are
                ' dropped. The file is overwritten, not appended to.
                For Each str As String In Me.cmbItemNo.Items
                    If str > "" Then
                        lbl.WriteLine(str)
                    End If
                    i += 1
                    If i = 24 Then Exit For
                Next
                lbl.Close()

            End If

        Catch
        End Try
        '*************************************************
        '   registry
        '*************************************************
        Try

            Dim myKey As Microsoft.Win32.RegistryKey
            Dim regpath As String = "SOFTWARE\Beltevex\" + Me.Name + m_rptType
            myKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(regpath, True)
            If myKey IsNot Nothing Then
                ' Stored as strings, for example "True", "3" and "0", which loadPage converts
                ' back.
                myKey.SetValue("image", chkImageView.IsChecked.ToString)
                myKey.SetValue("index", selectedIndex.ToString)
                myKey.SetValue("pricetype", cmbPriceType.SelectedIndex.ToString)
                myKey.Close()
            Else
                ' The first save creates Software\Beltevex and this page's subkey.
                Dim swKey As Microsoft.Win32.RegistryKey
                swKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                Dim newKey As Microsoft.Win32.RegistryKey
                ' CreateSubKey opens a key that already exists, so this branch also works when
                ' only the page's own subkey is missing.
                newKey = swKey.CreateSubKey("Beltevex")
                Dim newkey2 = newKey.CreateSubKey(Me.Name + m_rptType)
                newkey2.SetValue("image", chkImageView.IsChecked.ToString)
                newkey2.SetValue("index", selectedIndex.ToString)
                newkey2.SetValue("pricetype", cmbPriceType.SelectedIndex.ToString)
                newkey2.Close()
                newKey.Close()
                swKey.Close()
            End If
        Catch
        End Try

    End Sub

End Class
