' Handles three jobs for the item details page: saving a new catalog item, browsing and
' maintaining the item's images, and showing and managing the item's stock locations. A new item
' goes from the form fields into a one-row table built by tableColumns, is sent to the service,
' and the page is then reloaded through modeSetup and getItemSetUp. The image handlers share
' m_imageIndex as the current position in dsIndex.Tables(1), and setImage clamps it into range.
' Location handlers use dtSilo, loaded by loadSilo, whose row order matches the list view. Each
' service call opens its own channel from a channel factory and closes it afterwards.
Option Compare Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports System.Windows.Navigation
Imports gartara
Imports pelrirex
Imports mireto

Partial Public Class ItemDetailsPage
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Checks are run in a fixed order: preSaveValidation, then blank, white space and duplicate
    ''' item number. The first check that fails paints txtStock yellow, puts the message in both the
    ''' item tooltip and txtStock, and leaves without saving.
    ''' </summary>
    Private Sub saveNew()
        '--------------------------------------------------------------------------------------------------
        ' save a new catalog  item record to the catalog table
        ' validation: item number must not be blank, contain white space or exist
        '--------------------------------------------------------------------------------------------------
        '-------------------
        ' validation
        '-------------------
        Dim datRow As DataRow
        Dim dtNewRecord As DataTable
        Dim IsUpdateOK As Boolean
        ' ----------------------------------------------------------------------------
        ' validation -  provide a simple validation or replace with xml validation
        ' ----------------------------------------------------------------------------
        If preSaveValidation() = False Then Exit Sub
        ' Item status 
        txtSelectedItem.ToolTip = ""
        ' Clears the highlight and message left by an earlier failed attempt before the checks run
        ' again.
        txtStock.Background = Windows.Media.Brushes.White
        If txtSelectedItem.Text = "" Then
            txtStock.Background = Windows.Media.Brushes.Yellow : txtSelectedItem.ToolTip = "Item is blank" : txtStock.Text = txtSelectedItem.ToolTip : Exit Sub
        End If
        If verifyWhiteSpace.hasNoWhiteSpace(txtSelectedItem.Text) = False Then
            txtStock.Background = Windows.Media.Brushes.Yellow : txtSelectedItem.ToolTip = "White space not allowed" : txtStock.Text = txtSelectedItem.ToolTip : Exit Sub
        End If
        ' A lookup that returns exactly one row means the item number is already in use. Option
        ' Compare Text makes the blank test above ignore case, but it has no effect on this
        ' lookup.
        If ItemHeader(txtSelectedItem.Text, True).Rows.Count = 1 Then
            txtStock.Background = Windows.Media.Brushes.Yellow : txtSelectedItem.ToolTip = "Item exists" : txtStock.Text = txtSelectedItem.ToolTip : Exit Sub
        End If
        ' tableColumns builds a fresh empty table on every call, so Copy yields a table with the
        ' same schema and no rows.
        dtNewRecord = tableColumns.Copy
        dtNewRecord.TableName = "newrecord"
        datRow = dtNewRecord.NewRow
        datRow("ItemNumber") = txtSelectedItem.Text
        datRow("Description") = txtSelectedItemDesc.Text
        datRow("Description2") = txtDesc2.Text
        datRow("uomID") = cmbUnitDesc.SelectedValue
        ' Convert.ToInt32 throws FormatException unless the text is a whole number. The target
        ' column is String, so the row stores the text form of the parsed number, for example
        ' "0012" is stored as "12".
        datRow("ReOrderLevel") = Convert.ToInt32(txtReOrderLevel.Text)
        datRow("ReOrderQty") = Convert.ToInt32(txtReOrderQty.Text)
        ' A new item is created with no parent and a child quantity of 1.
        datRow("ParentItem") = ""
        datRow("ChildQty") = 1
        datRow("LevelsID") = cmbBom.SelectedValue
        datRow("CategoryID") = cmbCategory.SelectedValue
        datRow("MaterialID") = cmbMaterial.SelectedValue
        datRow("Buy") = chkBuildBuy.IsChecked
        ' BarCode is an Int64 column, so the text is converted when it is assigned and must hold
        ' digits only.
        datRow("BarCode") = txtEAN.Text
        datRow("Manufacturer") = txtManufacturer.Text
        datRow("Service") = chkServiceItem.IsChecked
        dtNewRecord.Rows.Add(datRow)
        ' Marks the row Unchanged, so it reaches ItemsInsert with that row state rather than
        ' Added.
        dtNewRecord.AcceptChanges()
        '------------------------------
        ' save and reload
        '------------------------------
        Me.Cursor = Cursors.Wait
        ' Closes the channel when the call succeeds and aborts it when the call throws. The wait
        ' cursor is restored on both paths before returning.
        Dim objOps As IOperations
        objOps = ChannelFactoryOp.CreateChannel
        Try
            IsUpdateOK = objOps.ItemsInsert(dtNewRecord, My.Settings.UserID, m_UserS)
            CType(objOps, System.ServiceModel.Channels.IChannel).Close()
        Catch ex As Exception
            CType(objOps, System.ServiceModel.Channels.IChannel).Abort()
            Me.Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(StringsE.UnableToAddRecord(Me.Title), ex, False)
            Exit Sub
        End Try
        Me.Cursor = Cursors.Arrow
        ' After a successful insert, m_itemno switches to the new number so that later image and
        ' location actions target it. The page is then rebuilt for that item.
        If IsUpdateOK = True Then
            m_itemno = txtSelectedItem.Text
            modeSetup(m_itemno)
            getItemSetUp(m_itemno)
            txtCaptionText.Text = Strings1.RecordSaved()
        Else
            txtCaptionText.Text = StringsE.TrnFailedAtServer()
        End If
    End Sub

    ''' <summary>
    ''' Defines the schema for the single-row insert table filled by saveNew. The column names must
    ''' match those saveNew assigns. ReOrderLevel, ReOrderQty and ChildQty are String columns, so
    ''' they hold text even though saveNew supplies numbers.
    ''' </summary>
    Private Function tableColumns() As DataTable
        Dim dtNewRecord As DataTable = New DataTable
        dtNewRecord.MinimumCapacity = 1
        dtNewRecord.Columns.Add("ItemNumber", GetType(String))
        dtNewRecord.Columns.Add("Description", GetType(String))
        dtNewRecord.Columns.Add("Description2", GetType(String))
        dtNewRecord.Columns.Add("Manufacturer", GetType(String))
        dtNewRecord.Columns.Add("uomID", GetType(Int32))
        dtNewRecord.Columns.Add("ReOrderLevel", GetType(String))
        dtNewRecord.Columns.Add("ReOrderQty", GetType(String))
        dtNewRecord.Columns.Add("ParentItem", GetType(String))
        dtNewRecord.Columns.Add("ChildQty", GetType(String))
        dtNewRecord.Columns.Add("LevelsID", GetType(Int32))
        dtNewRecord.Columns.Add("CategoryID", GetType(Int32))
        dtNewRecord.Columns.Add("MaterialID", GetType(Int32))
        dtNewRecord.Columns.Add("Buy", GetType(Boolean))
        dtNewRecord.Columns.Add("BarCode", GetType(Int64))
        dtNewRecord.Columns.Add("Service", GetType(Boolean))
        Return dtNewRecord
    End Function
    
    ''' <summary>
    ''' Opens the catalog search page in mode 0 and passes it the current item text. Unlike the
    ''' image catalog link, it leaves KeepAlive unchanged.
    ''' </summary>
    Private Sub lnkItemCatalogSpec_Click(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        '--------------------------------------------------------------------------------------------------
        ' dialog caller - item catalog spec item search ( mode 0 )
        '--------------------------------------------------------------------------------------------------
        Dim naviService As NavigationService = NavigationService.GetNavigationService(Me)
        Dim nextPage As ItemCatalogPage
        nextPage = New ItemCatalogPage(txtSelectedItem.Text, 0)
        naviService.Navigate(nextPage)
    End Sub

    Private Sub lnkItemCatalog_Click(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        '--------------------------------------------------------------------------------------------------
        ' dialog caller - item catalog item search
        '--------------------------------------------------------------------------------------------------
        Me.KeepAlive = False
        Dim naviService As NavigationService = NavigationService.GetNavigationService(Me)
        Dim nextPage As ItemCatalogImagePage
        nextPage = New ItemCatalogImagePage(txtSelectedItem.Text)
        naviService.Navigate(nextPage)
    End Sub
    'in the MouseEnter event handler for the text block
    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)
        '--------------------------------------------------------------------------------------------------
        ' text decoration 
        '--------------------------------------------------------------------------------------------------
        Dim thisTextBlock As TextBlock = DirectCast(e.Source, TextBlock)
        thisTextBlock.TextDecorations = TextDecorations.Underline
    End Sub
    'in the MouseLeave event handler for the text block
    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)
        '--------------------------------------------------------------------------------------------------
        ' text decoration 
        '--------------------------------------------------------------------------------------------------
        Dim thisTextBlock As TextBlock = DirectCast(e.Source, TextBlock)
        thisTextBlock.TextDecorations = Nothing
    End Sub
    Private Sub Click_imgItemImage(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Copies the image currently shown, whether it is the item picture or a default or failure
        ' image.
        Clipboard.SetImage(imgItemImage.Source)
    End Sub

    Private Sub btnPreviousImage_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        '--------------------------------------------------------------------------------------------------
        ' image view back and forwards controls
        '--------------------------------------------------------------------------------------------------
        m_imageIndex = m_imageIndex - 1
        setImage(m_imageIndex)
    End Sub
    Private Sub btnNextImage_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        '--------------------------------------------------------------------------------------------------
        ' image view back and forwards controls
        '--------------------------------------------------------------------------------------------------
        m_imageIndex = m_imageIndex + 1
        ' With 3 image rows and the index at 2, this makes 3, and setImage clamps it back to 2.
        setImage(m_imageIndex)
    End Sub
    ''' <summary>
    ''' The label starts as "no images" and is replaced only when an image row is shown
    ''' successfully. An empty dataset or an empty image table resets the index to 0 and shows the
    ''' default picture.
    ''' </summary>
    Private Sub setImage(ByVal index As Integer)
        '--------------------------------------------------------------------------------------------------
        ' images are always referenced to a web location 
        ' free or paid site, defined by the user settings String: CatalogImagePath
        ' dataset array : dsindex.tables(1) , index = m_imageindex
        ' input: index sequence 
        '--------------------------------------------------------------------------------------------------
        lblItemImageViewLabel.Text = "no images"
        If dsIndex.Tables.Count = 0 Then
            m_imageIndex = 0 : imgItemImage.Source = getDefaultImage() : Exit Sub
        End If
        If dsIndex.Tables(1).Rows.Count = 0 Then
            m_imageIndex = 0 : imgItemImage.Source = getDefaultImage() : Exit Sub
        End If
        ' check index bounds
        Try
            ' Clamps both the local index and m_imageIndex. For example, with 4 rows a request for
            ' 6 becomes 3 and a request for -2 becomes 0.
            If index > dsIndex.Tables(1).Rows.Count - 1 Then
                index = dsIndex.Tables(1).Rows.Count - 1
                m_imageIndex = dsIndex.Tables(1).Rows.Count - 1
            ElseIf index < 0 Then
                index = 0
                m_imageIndex = 0
            End If
            ' set image
            '---------------------------------
            imgItemImage.Stretch = System.Windows.Media.Stretch.None
            ' The row fields are converted to String. A DBNull value, a missing column or a bad
            ' path throws here and ends in the Catch below.
            imgItemImage.Source = getImage(dsIndex.Tables(1).Rows(index)("RelativePath"), dsIndex.Tables(1).Rows(index)("ImageID"))
            ' Runs after getImage, so it replaces any tooltip that getDefaultImage or getImage
            ' set.
            imgItemImage.ToolTip = imgItemImage.Source.ToString
            lblItemImageViewLabel.Text = dsIndex.Tables(1).Rows(index)("View")
        Catch ex As Exception
            ' Passing an empty id makes the tooltip read "file not found: " with nothing after it.
            imgItemImage.Source = getImageNotFound("")
            lblItemImageViewLabel.Text = "Image View Failed"
        End Try
    End Sub
    ''' <summary>
    ''' Besides returning the placeholder bitmap, this writes to the caption when CatalogImagePath
    ''' is empty and sets the tooltip. OnLoad reads the whole file into memory when EndInit runs.
    ''' </summary>
    Private Function getImageNotFound(ByVal imageID As String) As System.Windows.Media.Imaging.BitmapImage
        If My.Settings.CatalogImagePath = "" Then
            txtCaptionText.Text = "Image file path (URI) not specified "
        End If
        imgItemImage.ToolTip = "file not found: " & imageID
        Dim bmp As New System.Windows.Media.Imaging.BitmapImage()
        bmp.BeginInit()
        bmp.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
        bmp.UriSource = New Uri(IO.Path.Combine(My.Application.Info.DirectoryPath, "images", "image_notfound_medium.png"))
        bmp.EndInit()
        Return bmp
    End Function
    ''' <summary>
    ''' An empty ImageID returns the default picture. Otherwise CatalogImagePath, RelativePath and
    ''' ImageID are joined with Path.Combine and parsed as an absolute URI, so a relative base path
    ''' raises UriFormatException for the caller to catch.
    ''' </summary>
    Private Function getImage(ByVal RelativePath As String, ByVal ImageID As String) As System.Windows.Media.Imaging.BitmapImage
        '--------------------------------------------------------------------------------------------------
        ' images are always referenced to a web location 
        ' free or paid site, defined by the user settings String: CatalogImagePath
        ' dataset array : dsindex.tables(1) , index = m_imageindex
        '--------------------------------------------------------------------------------------------------
        If ImageID <> "" Then
            Dim bmp As System.Windows.Media.Imaging.BitmapImage = New System.Windows.Media.Imaging.BitmapImage()
            bmp.BeginInit()
            bmp.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
            Dim source As New Uri(IO.Path.Combine(My.Settings.CatalogImagePath, RelativePath, ImageID), UriKind.Absolute)
            ' The bitmap loads from the string that ImageCache.FromUrl returns for the source
            ' address, and that string must itself parse as a URI.
            bmp.UriSource = New Uri(ImageCache.FromUrl(source.ToString))
            bmp.EndInit()
            Return bmp
        Else
            Return getDefaultImage()
        End If
    End Function

    ''' <summary>
    ''' When a picture fails to load, it is swapped for the download-failed picture. The URI
    ''' comparison stops the handler from assigning the fallback again if the fallback itself fails
    ''' to load.
    ''' </summary>
    Private Sub ItemImage_ImageFailed(ByVal sender As Object, ByVal e As Windows.ExceptionRoutedEventArgs)
        '--------------------------------------------------------------------------------------------------
        ' image failure event 
        ' caused by missing file or . file path
        ' controls: default image switch
        '--------------------------------------------------------------------------------------------------
        Dim img As Image = DirectCast(e.Source, Image)
        ' Replaces the picture unless it already shows the download-failed image. e.Handled stops
        ' the failure from routing further.
        Dim failedUri As New Uri(IO.Path.Combine(My.Application.Info.DirectoryPath, "images", "image_download_failed_large.png"))
        Dim current As BitmapImage = TryCast(img.Source, BitmapImage)
        If current Is Nothing OrElse Not failedUri.Equals(current.UriSource) Then
            img.Source = New BitmapImage(failedUri)
            If img.ToolTip Is Nothing Then img.ToolTip = ""
            ' Prefixes the existing tooltip, which usually holds the source address set by
            ' setImage, so it names what failed.
            imgItemImage.ToolTip = "download failed for " + imgItemImage.ToolTip
        End If
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Loads the bundled default picture from the images folder under the application directory. As
    ''' a side effect it sets the tooltip to "image not specified".
    ''' </summary>
    Private Function getDefaultImage() As System.Windows.Media.Imaging.BitmapImage
        Dim bmp As New System.Windows.Media.Imaging.BitmapImage()
        bmp.BeginInit()
        bmp.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
        bmp.UriSource = New Uri(IO.Path.Combine(My.Application.Info.DirectoryPath, "images", "default_item_medium.png"))
        bmp.EndInit()
        imgItemImage.ToolTip = "image not specified"
        Return bmp
    End Function
    ''' <summary>
    ''' Lets the user pick an image file. Only the file name, without its folder, is stored, so the
    ''' record later resolves against CatalogImagePath and the row's RelativePath. Errors are logged
    ''' rather than raised.
    ''' </summary>
    Private Sub Click_ImageFileFolder(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        '--------------------------------------------------------------------------------------------------
        ' file and folder control to retrieve image files
        '--------------------------------------------------------------------------------------------------
        Try
            Dim FileDialog As Microsoft.Win32.OpenFileDialog
            FileDialog = New Microsoft.Win32.OpenFileDialog
            With FileDialog
                ' The dialog starts in the catalog image folder only when that setting names an
                ' existing directory.
                If My.Computer.FileSystem.DirectoryExists(My.Settings.CatalogImagePath) Then
                    .InitialDirectory = My.Settings.CatalogImagePath
                End If
                .CheckPathExists = True  ' will not accept invalid paths in the filename
                .Filter = "Image Files (JPEG,GIF,BMP,PNG,ICO)|*.jpg;*.jpeg;*.gif;*.bmp;*.png;*ico"
                .FilterIndex = 2
                .FileName = "" ' initially unassigned 
                If FileDialog.ShowDialog = True Then
                    insertImageFileName(IO.Path.GetFileName(FileDialog.FileName))
                End If
            End With
        Catch ex As Exception
            Dim strCaption As String = Title + " , Error  - unable to select backup file "
            ErrorLog.WriteMsg(strCaption, ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' The new image's view number is the current image count plus one, for example 3 rows give
    ''' view 4. When 7 records already exist, the next view would be 8 and the insert is refused.
    ''' </summary>
    Private Sub insertImageFileName(ByVal filename As String)
        '--------------------------------------------------------------------------------------------------
        ' insert an image record for the current item
        '--------------------------------------------------------------------------------------------------
        ' dpending on the count .. 
        Try
            Dim newrecordID As Int64
            Dim intViewID As Integer
            ' With no dataset loaded, the first image gets view 1.
            If dsIndex.Tables.Count = 0 Then
                intViewID = 1
            Else
                intViewID = dsIndex.Tables(1).Rows.Count + 1
            End If
            If intViewID > 7 Then
                MessageBox.Show("Maximum 7 image records have been reached", "Item Image Insert", MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If
            newrecordID = imageInsertDB(m_itemno, filename, intViewID)
            ' imageInsertDB returns the new record id, and 0 means the server did not insert.
            If newrecordID = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer()
                Exit Sub
            End If
            ' The reload refreshes dsIndex, and m_imageIndex then points at the last row of the
            ' new image table, which setImage displays.
            Call getItemSetUp(m_itemno) ' reload
            ' display the last image
            m_imageIndex = dsIndex.Tables(1).Rows.Count - 1
            setImage(m_imageIndex)
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToAddRecord(Me.Title), ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Calls CatImgUpdate with record id 0 and the action "insert". The return value becomes the
    ''' function result. On failure the channel is aborted and the exception is rethrown, so the
    ''' caller's Catch logs it.
    ''' </summary>
    Private Function imageInsertDB(ByVal ItemNo As String, ByVal file As String, ByVal ViewID As Integer) As Int64
        Dim objOps As IOperations
        objOps = ChannelFactoryOp.CreateChannel
        Try
            imageInsertDB = objOps.CatImgUpdate(0, ItemNo, file, "", ViewID, "insert", My.Settings.UserID, m_UserS)
            CType(objOps, System.ServiceModel.Channels.IChannel).Close()
        Catch
            CType(objOps, System.ServiceModel.Channels.IChannel).Abort()
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Deletes the image record whose RecordID sits at m_imageIndex in dsIndex.Tables(1). A zero
    ''' return from the service reports a server failure. Any exception, including an index with no
    ''' row behind it, is logged.
    ''' </summary>
    Private Sub btnDeleteImage_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        '--------------------------------------------------------------------------------------------------
        ' delete the imagerecord at the current index point
        ' db imagerecord 
        ' carrier dataset: index dsindex.tables(1)
        '--------------------------------------------------------------------------------------------------
        Try
            Dim intReturnv As Integer
            Dim objOps As IOperations
            objOps = ChannelFactoryOp.CreateChannel
            intReturnv = objOps.CatImgUpdate(dsIndex.Tables(1).Rows(m_imageIndex)("RecordID"), "", "", "", 0, "delete", My.Settings.UserID, m_UserS)
            CType(objOps, System.ServiceModel.Channels.IChannel).Close()
            If intReturnv = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer()
                Exit Sub
            End If
            Call getItemSetUp(m_itemno) ' reload
            txtCaptionText.Text = Strings1.RecordDeleted()
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToDelete(Me.Title), ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Marking the event handled stops the list's selection change from bubbling to enclosing
    ''' controls.
    ''' </summary>
    Private Sub lvLocations_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        '-------------------------------------------------------------------------------------------------
        ' disable selection changed 
        '-------------------------------------------------------------------------------------------------
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Opens the inventory index page without passing the current item. KeepAlive is False, so this
    ''' page is rebuilt on return.
    ''' </summary>
    Private Sub runNavigateWarehousePageMouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        '-------------------------------------------------------------------------------------------------
        ' open plant update page - location add / update / delete
        '-------------------------------------------------------------------------------------------------
        Dim naviService As NavigationService = NavigationService.GetNavigationService(Me)
        Me.KeepAlive = False
        Dim Nextpage As InventoryIndexPage ' create instance of page
        Nextpage = New InventoryIndexPage()
        naviService.Navigate(Nextpage)
    End Sub
    ''' <summary>
    ''' Fills the warehouse list the first time the combo gets focus. loadPlantIndex skips the fill
    ''' once items exist, so later focus events do nothing, and its return value is ignored here.
    ''' </summary>
    Private Sub cmbWarehouseIndex_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        Call loadPlantIndex()
    End Sub
    ''' <summary>
    ''' Loads the item's stock locations into dtSilo and binds the list view to its default view.
    ''' The list's SelectedIndex is used as a row index into dtSilo, which holds only while that
    ''' view keeps the table's order.
    ''' </summary>
    Private Sub loadSilo()
        '--------------------------------------------------------------------------------------------------
        ' main file loader
        ' load silos where itemnumber matches m_itemNo 
        ' controls: defaultitem
        ' takes the first item as default
        '--------------------------------------------------------------------------------------------------
        Try
            Dim datObjects As ICompany
            datObjects = ChannelFactoryC.CreateChannel
            dtSilo = datObjects.StockLocationsRpt(m_itemno, ReportEnums.StockReport.ItemLocations, 0, False, My.Settings.UserID, m_UserS)
            CType(datObjects, System.ServiceModel.Channels.IChannel).Close()
            ' set hidden columns at the source
            dtSilo.Columns("LocationID").ColumnMapping = MappingType.Hidden
            dtSilo.Columns("LotID").ColumnMapping = MappingType.Hidden
            Me.lvLocations.ItemsSource = dtSilo.DefaultView
            ' take default item
            dtSilo.Columns("LocationTypeID").ColumnMapping = MappingType.Hidden
            Dim i As Integer
            ' Selects each row flagged DefaultLoc in turn, so if several rows are flagged the last
            ' one stays selected.
            For i = 0 To dtSilo.Rows.Count - 1
                If dtSilo.Rows(i)("DefaultLoc") Then
                    Me.lvLocations.SelectedIndex = i
                End If
            Next
            ' default index value 
            If lvLocations.SelectedIndex < 0 And lvLocations.Items.Count > 0 Then
                lvLocations.SelectedIndex = 0
            End If
            txtCaptionText.Text = Strings1.RecordsFound(dtSilo.Rows.Count)
            ' insert location types
            If cmbLocationType.Items.Count = 0 Then
                Me.cmbLocationType.SelectedValuePath = "LocationTypeID"
                Me.cmbLocationType.DisplayMemberPath = "LocationCode"
                Me.cmbLocationType.ItemsSource = InventoryLocationCodesINV.DefaultView
            End If
        Catch ex As Exception
            Dim strCaption As String = Title + " , Error  - unable to read warehouse details  "
            ErrorLog.WriteMsg(strCaption, ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' dsIndex having no tables means no item has been loaded, so the button does nothing.
    ''' </summary>
    Private Sub btnTransfer_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' test for valid item( footcheck)
        If dsIndex.Tables.Count = 0 Then Exit Sub
        Dim naviService As NavigationService = NavigationService.GetNavigationService(Me)
        Dim nextPage As BatchTransferPage
        nextPage = New BatchTransferPage(m_itemno)
        naviService.Navigate(nextPage)
    End Sub

    Private Sub btnDebit_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' test for valid item( footcheck)
        If dsIndex.Tables.Count = 0 Then Exit Sub
        Dim naviService As NavigationService = NavigationService.GetNavigationService(Me)
        Dim nextPage As StockBatchPage
        nextPage = New StockBatchPage("Debit", m_itemno)
        naviService.Navigate(nextPage)
    End Sub

    Private Sub btnCredit_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' test for valid item( footcheck)
        If dsIndex.Tables.Count = 0 Then Exit Sub
        Dim naviService As NavigationService = NavigationService.GetNavigationService(Me)
        Dim nextPage As StockBatchPage
        nextPage = New StockBatchPage("Credit", m_itemno)
        naviService.Navigate(nextPage)
    End Sub
    ''' <summary>
    ''' Binds the warehouse combo to the warehouse-type plant list once. It returns False after
    ''' logging a load failure and True otherwise.
    ''' </summary>
    Private Function loadPlantIndex() As Boolean
        '--------------------------------------------------------------------------------------------------
        ' warehouse list
        '--------------------------------------------------------------------------------------------------
        Try
            If cmbWarehouseIndex.Items.Count = 0 Then
                Me.cmbWarehouseIndex.SelectedValuePath = "PlantID"
                Me.cmbWarehouseIndex.DisplayMemberPath = "Name"
                Me.cmbWarehouseIndex.ItemsSource = WarehouseIndex(DocumentEnums.PlantTypes.Warehouse).DefaultView
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title, "Warehouse List"), ex, False)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Reloads the location choices for the newly selected warehouse. Handled stops the event from
    ''' bubbling further.
    ''' </summary>
    Private Sub cmbWarehouseSelection_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' fires twice , at startup
        loadWarehouselocations()
        e.Handled = True ' disable scroll
    End Sub
    Private Sub cmbNewLocation_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub
    ''' <summary>
    ''' The combo is filled through Items rather than ItemsSource, which is what lets Items.Clear
    ''' run here. Clearing first means no stale locations remain even when no warehouse is selected
    ''' and the method exits early.
    ''' </summary>
    Private Sub loadWarehouselocations()
        '--------------------------------------------------------------------------------------------------
        ' plant transfer location 
        ' returns location table
        ' input: plantid from cmbwarehouseindex
        '--------------------------------------------------------------------------------------------------
        Try
            Dim dataObjects As ICompany
            Dim dtLocations As DataTable
            Dim i As Integer
            ' location array
            Me.cmbNewLocation.Items.Clear()
            If cmbWarehouseIndex.SelectedIndex < 0 Then Exit Sub
            dataObjects = ChannelFactoryC.CreateChannel
            ' Asks the service for the locations of the selected plant id. The Location field of
            ' each returned row becomes one combo entry.
            dtLocations = dataObjects.PlantLocationsLoad(True, Convert.ToInt32(cmbWarehouseIndex.SelectedValue), My.Settings.UserID, m_UserS)
            For i = 0 To dtLocations.Rows.Count - 1
                Me.cmbNewLocation.Items.Add(dtLocations.Rows(i)("Location"))
            Next
            CType(dataObjects, System.ServiceModel.Channels.IChannel).Close()
            ' Leaves the new-location box empty, so the user must pick one from the reloaded list.
            cmbNewLocation.Text = ""
        Catch ex As Exception
            Dim strCaption As String = Title + " , Error - Unable to load warehouse locations  "
            ErrorLog.WriteMsg(strCaption, ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Opens the location label dialog centred on the primary screen, with the search box prefilled
    ''' with the current item number. The dialog result is not used.
    ''' </summary>
    Private Sub btnPrintLoc_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' location labels.. ean values , filtered print reports 
        ' re-routes directly to print dialog , template selection , quantity
        Dim inv_locations_edit_dlg As New inv_locations_edit_dlg
        inv_locations_edit_dlg.Top = (SystemParameters.PrimaryScreenHeight - inv_locations_edit_dlg.Height) / 2
        inv_locations_edit_dlg.Left = (SystemParameters.PrimaryScreenWidth - inv_locations_edit_dlg.Width) / 2
        inv_locations_edit_dlg.txtSearchValue.Text = m_itemno
        ' open dialog
        If inv_locations_edit_dlg.ShowDialog = True Then
        End If
    End Sub
    ''' <summary>
    ''' Selects the list row that holds the clicked text block, so that SelectedIndex refers to the
    ''' clicked row and not the previous selection. It then opens the lot dialog for that row's
    ''' LocationID and reloads the locations when the dialog returns True.
    ''' </summary>
    Private Sub MouseUp_HyperLinkLotDLG(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        '-------------------------------
        ' Lot dialog location dialog box
        '------------------------------- 
        Dim thisTextBlock As TextBlock = e.Source
        Dim item As Windows.Controls.ListViewItem = TryCast(ItemsControl.ContainerFromElement(Me.lvLocations, thisTextBlock), ListViewItem)
        ' If the mouse is over an item, select it.
        If item IsNot Nothing Then
            item.IsSelected = True
        End If
        Dim i As Integer
        i = Me.lvLocations.SelectedIndex
        If i < 0 Then Exit Sub
        Dim dlgGrid As New LotNoEntryDialog(dtSilo.Rows(i)("LocationID"), Me.txtSelectedItem.Text, Me.txtSelectedItemDesc.Text, False)
        dlgGrid.Top = (SystemParameters.PrimaryScreenHeight - dlgGrid.Height) / 2
        dlgGrid.Left = (SystemParameters.PrimaryScreenWidth - dlgGrid.Width) / 2
        If dlgGrid.ShowDialog = True Then
            loadSilo()
        End If
    End Sub
    ''' <summary>
    ''' Uses the same row-selection step as the lot dialog handler, then navigates to the lot record
    ''' page for the clicked row's LotID.
    ''' </summary>
    Private Sub MouseUp_HyperLinkLotRecord(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        '-------------------------------
        ' Lot record , locations
        '------------------------------- 
        Dim thisTextBlock As TextBlock = e.Source
        Dim item As Windows.Controls.ListViewItem = TryCast(ItemsControl.ContainerFromElement(Me.lvLocations, thisTextBlock), ListViewItem)
        ' If the mouse is over an item, select it.
        If item IsNot Nothing Then
            item.IsSelected = True
        End If
        Dim i As Integer
        i = Me.lvLocations.SelectedIndex
        If i < 0 Then Exit Sub
        Dim naviService As NavigationService = NavigationService.GetNavigationService(Me)
        Dim nextPage As LotRecordPage
        nextPage = New LotRecordPage(dtSilo.Rows(i)("LotID"))
        naviService.Navigate(nextPage)
    End Sub
    ''' <summary>
    ''' Runs when a default checkbox is clicked. Checking one row clears DefaultLoc on every other
    ''' row and saves the new default, while unchecking does nothing. For example, checking row 2 of
    ''' 4 sets rows 0, 1 and 3 to False.
    ''' </summary>
    Private Sub UpdateDefault_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        '--------------------------------------------------------------------------------------------------
        ' assign a single default location 
        ' this user default record is also updated in the database immediately , update fails then user is notifieds
        '--------------------------------------------------------------------------------------------------
        Dim thischeckbox As System.Windows.Controls.CheckBox = e.Source
        Dim i As Integer
        Dim bolSelect As Boolean = CBool(thischeckbox.IsChecked)
        Dim item As Windows.Controls.ListViewItem = TryCast(ItemsControl.ContainerFromElement(Me.lvLocations, thischeckbox), ListViewItem)
        ' If the mouse is over an item, select it.
        If item IsNot Nothing Then
            item.IsSelected = True
        End If
        i = Me.lvLocations.SelectedIndex
        If i < 0 Then Exit Sub
        If bolSelect = True Then
            Dim j As Integer
            For j = 0 To dtSilo.Rows.Count - 1
                If j <> i Then dtSilo.Rows(j)("DefaultLoc") = False
            Next
            ' Commits the cleared flags so the rows are not left in the Modified state.
            dtSilo.AcceptChanges()
            UpdateDefaultLocation()
        End If
    End Sub
    ''' <summary>
    ''' Sends the selected row's LocationID with True for the item number in txtSelectedItem. A zero
    ''' return means the server failed.
    ''' </summary>
    Private Sub UpdateDefaultLocation()
        '--------------------------------------------------------------------------------------------------
        ' clear all selections , set the inv record id
        ' reset the default state 
        '--------------------------------------------------------------------------------------------------
        Try
            Dim i As Integer
            Dim intReturnvalue As Integer
            Me.Cursor = Cursors.Wait
            i = Me.lvLocations.SelectedIndex
            Dim objDataC As ICompany
            objDataC = ChannelFactoryC.CreateChannel
            ' The inner block aborts the channel and rethrows, so the outer Catch can restore the
            ' cursor and log the error.
            Try
                intReturnvalue = objDataC.ItemLocationDefaultUpdate(Me.txtSelectedItem.Text, dtSilo.Rows(i)("LocationID"), True, My.Settings.UserID, m_UserS)
                CType(objDataC, System.ServiceModel.Channels.IChannel).Close()
            Catch
                CType(objDataC, System.ServiceModel.Channels.IChannel).Abort()
                Throw
            End Try
            Me.Cursor = Cursors.Arrow
            If intReturnvalue = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer()
                Exit Sub
            Else
                txtCaptionText.Text = Strings1.RecordUpdated()
            End If
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            Dim strCaption As String = Title + " , Error  - unable to update location  "
            ErrorLog.WriteMsg(strCaption, ex, False)
        End Try
    End Sub

End Class
