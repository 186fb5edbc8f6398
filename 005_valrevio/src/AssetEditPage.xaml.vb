Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports gartara
Imports pelrirex

''' <summary>
''' One plant asset (eq_ref): read with PlantEquipmentHdr, a new one (EquipID 0) created with
''' PlantEquipNewRecords, then saved with PlantEquipHdrUpdate; deleted, and its image stored or
''' cleared, with PlantEquipHdrDelete and PlantEquipImageinsert.
''' </summary>
Partial Public Class AssetEditPage

    ''' <summary>
    ''' 0 marks an asset not yet stored. The first save sets it from PlantEquipNewRecords, and a
    ''' delete sets it back to 0, so setMode and btnSave_Click both branch on it.
    ''' </summary>
    Private m_equipID As Integer

    Public Sub New(ByVal equipID As Integer)
        InitializeComponent()
        m_equipID = equipID
    End Sub

    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            ' The display and value paths are set before ItemsSource, so SelectedValue is a
            ' CategoryID. If the load fails, loadAsset still runs, but its SelectedValue can then
            ' match no item and validFields rejects the save.
            cmbCategory.DisplayMemberPath = "Display"
            cmbCategory.SelectedValuePath = "CategoryID"
            cmbCategory.ItemsSource = AttributeCache.EquipmentCategoryAsIndentedTreeStructure().DefaultView
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Categories"), ex, False)
        End Try
        loadAsset()
    End Sub

    Private Sub loadAsset()
        ' setMode runs before either branch, so the buttons follow m_equipID whether the page is
        ' new, found or not found.
        setMode()
        If m_equipID = 0 Then
            dpDateInstalled.SelectedDate = Today
            txtElapsedHours.Text = "0"
            txtNetCost.Text = "0"
            txtCaptionText.Text = Strings1.RecordNewRecordMode
            Exit Sub
        End If
        Try
            Dim pc As ICompany = ChannelFactoryC.CreateChannel
            Dim dt As DataTable = pc.PlantEquipmentHdr(m_equipID, "", My.Settings.UserID, m_UserS)
            CType(pc, ICommunicationObject).Close()
            ' With no row, the fields keep whatever they showed before, and only the caption
            ' changes.
            If dt.Rows.Count = 0 Then
                txtCaptionText.Text = Strings1.RecordNotFound
                Exit Sub
            End If
            Dim r As DataRow = dt.Rows(0)
            txtTagNo.Text = r("TagNo").ToString
            txtTagName.Text = r("TagName").ToString
            cmbCategory.SelectedValue = r("EquipTypeID")
            txtLocation.Text = r("Location").ToString
            txtInputRange.Text = r("InputRange").ToString
            txtOutputRange.Text = r("OutputRange").ToString
            txtManufacturer.Text = r("Manufacturer").ToString
            txtSupplier.Text = r("Supplier").ToString
            ' A DBNull date leaves the picker on its previous date rather than clearing it.
            If Not IsDBNull(r("DateInstalled")) Then dpDateInstalled.SelectedDate = CDate(r("DateInstalled"))
            txtElapsedHours.Text = r("ElapsedHours").ToString
            txtNetCost.Text = r("NetCost").ToString
            txtAddDetails.Text = r("AddDetails").ToString
            ' The image is cleared first, so a record without a stored image never keeps the
            ' previous record's picture.
            imgEquip.Source = Nothing
            If Not IsDBNull(r("EquipImage")) Then
                Dim bmp As New BitmapImage
                bmp.BeginInit()
                ' OnLoad makes EndInit read the whole stream, so the bitmap no longer depends on
                ' the MemoryStream after this block.
                bmp.CacheOption = BitmapCacheOption.OnLoad
                bmp.StreamSource = New IO.MemoryStream(CType(r("EquipImage"), Byte()))
                bmp.EndInit()
                imgEquip.Source = bmp
            End If
            txtCaptionText.Text = Strings1.RecordFound
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Asset"), ex, False)
        End Try
    End Sub

    ''' <summary>Delete and the image need a stored record; a new asset is saved first.</summary>
    Private Sub setMode()
        btnDelete.IsEnabled = m_equipID > 0
        btnAddImage.IsEnabled = m_equipID > 0
        btnDeleteImage.IsEnabled = m_equipID > 0
        ' The tag can only be typed for a new asset. That is also the only case in which
        ' btnSave_Click checks it with PlantEquipTagValidate.
        txtTagNo.IsReadOnly = m_equipID > 0
    End Sub

    Private Function validFields(ByRef hours As Decimal, ByRef cost As Decimal) As Boolean
        ' The backgrounds are reset first and every check runs, so each bad field turns yellow in
        ' one pass. hours and cost come back through ByRef. For example, "12.5" gives 12.5, while
        ' "abc" marks the field and leaves the value 0.
        validFields = True
        txtTagNo.Background = Media.Brushes.White
        txtElapsedHours.Background = Media.Brushes.White
        txtNetCost.Background = Media.Brushes.White
        If txtTagNo.Text.Trim = "" Then txtTagNo.Background = Media.Brushes.Yellow : validFields = False
        If Not Decimal.TryParse(txtElapsedHours.Text, hours) Then txtElapsedHours.Background = Media.Brushes.Yellow : validFields = False
        If Not Decimal.TryParse(txtNetCost.Text, cost) Then txtNetCost.Background = Media.Brushes.Yellow : validFields = False
        If cmbCategory.SelectedIndex < 0 Then
            txtCaptionText.Text = "Category must be selected"
            validFields = False
        End If
    End Function

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim hours, cost As Decimal
        If Not validFields(hours, cost) Then Exit Sub
        ' With no date picked, both the insert and the update use today.
        Dim installed As Date = If(dpDateInstalled.SelectedDate, Today)
        Try
            Cursor = Input.Cursors.Wait
            Dim pc As ICompany = ChannelFactoryC.CreateChannel
            If m_equipID = 0 Then
                ' Any returned row means the tag is already used. The channel is closed before
                ' leaving, and no record is written.
                If pc.PlantEquipTagValidate(txtTagNo.Text, My.Settings.UserID, m_UserS).Rows.Count > 0 Then
                    CType(pc, ICommunicationObject).Close()
                    Cursor = Input.Cursors.Arrow
                    txtTagNo.Background = Media.Brushes.Yellow
                    txtCaptionText.Text = "Tag No exists"
                    Exit Sub
                End If
                ' The Rows.Add call fills the columns by position: seven strings, then category,
                ' date, hours and cost, in the order they are added here. AddDetails is not in
                ' this table. It is written by the PlantEquipHdrUpdate that follows.
                Dim dt As New DataTable("newrecord")
                For Each c As String In {"TagNo", "TagName", "Location", "InputRange", "OutputRange", "Manufacturer", "Supplier"}
                    dt.Columns.Add(c, GetType(String))
                Next
                dt.Columns.Add("EquipTypeID", GetType(Integer))
                dt.Columns.Add("DateInstalled", GetType(Date))
                dt.Columns.Add("ElapsedHours", GetType(Decimal))
                dt.Columns.Add("NetCost", GetType(Decimal))
                dt.Rows.Add(txtTagNo.Text, txtTagName.Text, txtLocation.Text, txtInputRange.Text, txtOutputRange.Text, txtManufacturer.Text, txtSupplier.Text,
                            cmbCategory.SelectedValue, installed, hours, cost)
                ' A returned id of 0 or less skips the update below. result then stays 0, and
                ' succeeded reports the failure.
                m_equipID = pc.PlantEquipNewRecords(dt, My.Settings.UserID, m_UserS)
            End If
            Dim result As Integer = 0
            If m_equipID > 0 Then
                ' The update runs for new and existing assets alike, so a new record gets its
                ' AddDetails in the same save.
                result = pc.PlantEquipHdrUpdate(m_equipID, txtTagNo.Text, txtTagName.Text, txtManufacturer.Text, txtSupplier.Text, installed, hours,
                                                txtInputRange.Text, txtOutputRange.Text, txtAddDetails.Text, CInt(cmbCategory.SelectedValue), txtLocation.Text, cost)
            End If
            CType(pc, ICommunicationObject).Close()
            Cursor = Input.Cursors.Arrow
            ' setMode runs before the result is checked. A new asset with a positive id therefore
            ' enables delete and image buttons even if the update returned 0.
            setMode()
            If Not succeeded(result) Then Exit Sub
            AttributeCache.flushEquipmentCategoryIndentedTreeView()
            txtCaptionText.Text = Strings1.RecordSaved(txtTagNo.Text)
        Catch ex As Exception
            Cursor = Input.Cursors.Arrow
            ErrorLog.WriteMsg(StringsE.UnableToSaveRecord(Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' The attribute is passed to the server as given. "ref" is used for deleting the asset and
    ''' "image" for clearing its image. Channel exceptions reach the caller's Catch.
    ''' </summary>
    Private Function deleteAttribute(ByVal attribute As String) As Boolean
        Dim pc As ICompany = ChannelFactoryC.CreateChannel
        Dim result As Integer = pc.PlantEquipHdrDelete(m_equipID, attribute, My.Settings.UserID, m_UserS)
        CType(pc, ICommunicationObject).Close()
        Return succeeded(result)
    End Function

    ''' <summary>The server's answer: 0 is a failure, shown in the caption.</summary>
    Private Function succeeded(ByVal result As Integer) As Boolean
        ' Any non-zero value, negative ones included, counts as success.
        If result = 0 Then txtCaptionText.Text = StringsE.TrnFailedAtServer
        Return result <> 0
    End Function

    Private Sub btnDelete_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If MessageBox.Show("Delete " & txtTagNo.Text & "?", Title, MessageBoxButton.OKCancel, MessageBoxImage.Question) <> MessageBoxResult.OK Then Exit Sub
        Try
            If Not deleteAttribute("ref") Then Exit Sub
            AttributeCache.flushEquipmentCategoryIndentedTreeView()
            txtCaptionText.Text = Strings1.RecordDeleted(txtTagNo.Text)
            ' With the id back at 0, the page is in new-record mode but keeps the typed values. A
            ' further save goes through the tag check and creates a new record.
            m_equipID = 0
            setMode()
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToDelete(Title), ex, False)
        End Try
    End Sub

    Private Sub btnAddImage_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim dlg As New Microsoft.Win32.OpenFileDialog
        dlg.Filter = "Image Files (JPEG,GIF,BMP,PNG)|*.jpg;*.jpeg;*.gif;*.bmp;*.png"
        ' ShowDialog returns a nullable Boolean, so cancelling and a Nothing result both exit
        ' here.
        If dlg.ShowDialog <> True Then Exit Sub
        Try
            Dim bytes As Byte() = IO.File.ReadAllBytes(dlg.FileName)
            Dim pc As ICompany = ChannelFactoryC.CreateChannel
            ' The whole file is sent as bytes together with its length and its file name without
            ' the folder.
            Dim result As Integer = pc.PlantEquipImageinsert(m_equipID, bytes, bytes.Length, IO.Path.GetFileName(dlg.FileName))
            CType(pc, ICommunicationObject).Close()
            ' Reloading shows the image as stored. It also resets every field to the stored
            ' values, so unsaved edits are lost.
            If succeeded(result) Then loadAsset()
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToAddRecord(Title), ex, False)
        End Try
    End Sub

    Private Sub btnDeleteImage_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            ' The displayed image is cleared only when the server reports success.
            If deleteAttribute("image") Then imgEquip.Source = Nothing
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToDelete(Title), ex, False)
        End Try
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Leaving with OK does not save; it only goes back when there is a page to return to.
        If NavigationService.CanGoBack Then NavigationService.GoBack()
    End Sub

End Class
