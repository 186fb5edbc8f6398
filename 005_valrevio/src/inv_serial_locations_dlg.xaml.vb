' Shows the issued serial numbers of one item in a list filled by a service call, and works in one
' of two modes chosen at construction. In ship mode the user picks a row, and OK hands back its
' serial number, serial ID and location ID through the public return fields. Otherwise the dialog
' adds serials to the given location, typed in or fetched as the next system number, with the
' location's stock as a limit. Rows can also be flagged on pick, moved to another location or
' opened in a record page. The table dtLoc backs the list, and handlers read rows by the list's
' selected index, so list order and row order must match. With text comparison, string equality
' checks in this file ignore case.
Option Compare Text
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Navigation
Imports pelrirex
Public Class inv_serial_locations_dlg
    ''' <summary>
    ''' Filled only by OK in ship mode, from the selected row; in the other mode they keep their
    ''' defaults.
    ''' </summary>
    Public returnSerialNo As String
    Public returnSerialID As Integer
    Public returnLocationID As Integer
    Dim m_ItemNumber As String
    Dim m_Description As String
    Dim m_LocationID As Integer
    Dim m_Location As String
    Dim m_warehouse As String
    Dim m_SerialID As Integer
    ''' <summary>
    ''' True selects the pick-a-row behaviour; False selects the add-serials behaviour, which needs
    ''' a location ID above zero.
    ''' </summary>
    Dim m_ShipMode As Boolean
    ''' <summary>
    ''' Replaced on each load, and shared by every handler as the list's source and the place where
    ''' local edits are written after the server accepts them.
    ''' </summary>
    Dim dtLoc As New DataTable
    Dim bmpOK As New BitmapImage
    Dim bmpNotPosted As New BitmapImage
    ''' <summary>
    ''' Total stock at the fixed location, set only by setMode outside ship mode; it limits how many
    ''' serial rows that location may hold.
    ''' </summary>
    Dim m_LocationStock As Integer


    ''' <summary>
    ''' Only stores the arguments; no data is loaded until the window's loaded handler runs.
    ''' </summary>
    Public Sub New(ItemNo As String, Description As String, LocationID As Integer,
            Warehouse As String, Location As String, SerialID As Integer, ShipMode As Boolean)

        ' This call is required by the designer.

        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        m_ItemNumber = ItemNo
        m_Description = Description
        m_LocationID = LocationID
        m_Location = Location
        m_warehouse = Warehouse
        m_SerialID = SerialID
        m_ShipMode = ShipMode
    End Sub
    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        Title = "Issued Serial No List for: " & m_ItemNumber
        lblLocation.Text = m_warehouse & "   " & m_Location

        ' Loading comes first, so that setMode's label text replaces the simpler text set above
        ' and the selection step has rows to search.
        loadLocs()
        setMode()
        If m_SerialID > 0 Then
            setInitialSerialSelection()

        End If


    End Sub

    ''' <summary>
    ''' Selects the first row whose SerialID matches, so a preselected serial is shown when the
    ''' dialog opens.
    ''' </summary>
    Private Sub setInitialSerialSelection()
        For i = 0 To dtLoc.Rows.Count - 1
            If m_SerialID = dtLoc.Rows(i)("SerialID") Then
                lv1.SelectedIndex = i
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' In ship mode the manual entry controls are hidden and the location label is shown as a
    ''' plain, disabled caption. In the other mode the label shows warehouse, location and stock in
    ''' N0 format, so stock of 1234 reads as "1,234".
    ''' </summary>
    Private Sub setMode()
        If m_ShipMode = True Then
            lblLocation.Text = "All Locations"
            lblLocation.IsEnabled = False
            btnCancel.Visibility = Windows.Visibility.Visible
            btnOK.ToolTip = "OK / Use selected row"
            lblUseSelection.Text = "Use Selected Row"
            lblSerialNo.Visibility = Windows.Visibility.Collapsed
            txtSerialNo.Visibility = Windows.Visibility.Collapsed
            btngetSerialNo.Visibility = Windows.Visibility.Collapsed
            lblLocation.TextDecorations = Nothing
            lblLocation.Text = "All Locations"
        Else
            lblSerialNo.Visibility = Windows.Visibility.Visible
            txtSerialNo.Visibility = Windows.Visibility.Visible
            btngetSerialNo.Visibility = Windows.Visibility.Visible
            btnOK.ToolTip = "OK"
            lblUseSelection.Text = ""
            ' Reset first, so that a missing location or an unexpected header result leaves zero
            ' stock and blocks every insert.
            m_LocationStock = 0

            If m_LocationID > 0 Then
                Dim dt As DataTable = getLocationHeader()
                If dt.Rows.Count = 1 Then
                    ' Stock is the sum of the header's two stock columns, for example 10 and 2
                    ' give 12; it is used only when exactly one header row comes back.
                    m_LocationStock = dt.Rows(0)("LocStock") + dt.Rows(0)("RStock")
                    lblLocation.Text = m_warehouse & "    " & m_Location & " ;     " & Convert.ToDecimal(m_LocationStock).ToString("N0")
                End If
            End If

        End If
    End Sub
    ''' <summary>
    ''' Asks the service to verify the stored location ID and returns its header table. On failure
    ''' the channel is aborted, the error is logged, and an empty table is returned, which setMode
    ''' reads as zero stock.
    ''' </summary>
    Private Function getLocationHeader() As DataTable
        Dim LocationHeader As New DataTable
        Dim client = ChannelFactoryC.CreateChannel()
        Try
            LocationHeader = client.ItemLocationVerify("", "", 0, m_LocationID, My.Settings.UserID, m_UserS)
            DirectCast(client, ServiceModel.ICommunicationObject).Close()
        Catch ex As Exception
            DirectCast(client, ServiceModel.ICommunicationObject).Abort()
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Locations"), ex, False)
        End Try
        Return LocationHeader
    End Function
    ''' <summary>
    ''' Fetches the item's serial rows, binds them to the list, shows the record count and reselects
    ''' the stored serial ID. It is also called after the add dialog closes with OK, so it must cope
    ''' with being run again.
    ''' </summary>
    Private Sub loadLocs()
        Dim comm As ServiceModel.ICommunicationObject = Nothing
        Try
            Dim client = ChannelFactoryOp.CreateChannel()
            comm = DirectCast(client, ServiceModel.ICommunicationObject)

            ' Copy gives the dialog its own table, so the local edits and column settings below
            ' touch only this copy.
            dtLoc = client.SerialHeaderbyLocation(0, m_ItemNumber, 34, My.Settings.UserID, m_UserS).Copy
            DirectCast(client, ServiceModel.ICommunicationObject).Close()


            dtLoc.Columns("SerialID").ColumnMapping = System.Data.MappingType.Hidden
            dtLoc.Columns("LocationID").ColumnMapping = System.Data.MappingType.Hidden
            ' Accepting changes here and after each local edit keeps every row in the unchanged
            ' state.
            dtLoc.AcceptChanges()

            ' The default view is left unsorted and unfiltered, which keeps the list's selected
            ' index equal to the row index in dtLoc.
            lv1.ItemsSource = dtLoc.DefaultView
            lblCaptionText.Text = Strings1.RecordsFound(dtLoc.Rows.Count)
            getSelectedSerialNo(m_SerialID)


        Catch ex As Exception
            If comm IsNot Nothing Then comm.Abort()
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Locations"), ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' The clicked checkbox's row is selected first, because UpdatePickStatus reads the selected
    ''' index; without this the flag would be written to whatever row was selected before.
    ''' </summary>
    Private Sub UpdateDefault_Click(sender As Object, e As RoutedEventArgs)
        Dim chk As CheckBox = e.Source
        Dim isPicked As Boolean = chk.IsChecked
        Dim lvi As ListViewItem = TryCast(ItemsControl.ContainerFromElement(lv1, chk), ListViewItem)
        If lvi IsNot Nothing Then
            lvi.IsSelected = True
        End If
        UpdatePickStatus(isPicked)
    End Sub
    ''' <summary>
    ''' Sends the pick flag as 1 or 0 for the selected row's serial ID. Only when the server reports
    ''' affected rows is OnPick copied into the table; otherwise the list is redrawn from the
    ''' unchanged table and the caption shows the failure.
    ''' </summary>
    Private Sub UpdatePickStatus(isPicked As Boolean)
        Dim comm As ServiceModel.ICommunicationObject = Nothing
        Try
            Dim intPick As Integer = 0
            If isPicked = True Then intPick = 1
            Dim i As Integer = lv1.SelectedIndex
            Dim SerialID As Integer = dtLoc.Rows(i)("SerialID")
            Dim n As Integer
            Me.Cursor = Cursors.Wait
            Dim client = ChannelFactoryOp.CreateChannel()
            comm = DirectCast(client, ServiceModel.ICommunicationObject)
            n = client.SerialHeaderUpdate(SerialID, 0, "", "", intPick, "update_pickstatus", My.Settings.UserID, m_UserS)
            DirectCast(client, ServiceModel.ICommunicationObject).Close()
            Me.Cursor = Cursors.Arrow
            If n > 0 Then
                dtLoc.Rows(i)("OnPick") = isPicked
                dtLoc.AcceptChanges()
            Else
                lv1.Items.Refresh()
                lblCaptionText.Text = StringsE.TrnFailedAtServer()
            End If

        Catch ex As Exception
            If comm IsNot Nothing Then comm.Abort()
            Dim strCaption As String = Me.Title & " , Error  - unable to update location  "
            ErrorLog.WriteMsg(strCaption, ex, False)
            Me.Cursor = Cursors.Arrow
        End Try

    End Sub
    ''' <summary>
    ''' Unlike setInitialSerialSelection it does not stop at a match, so with duplicate IDs the last
    ''' matching row ends up selected. An ID of zero matches no loaded row and leaves the selection
    ''' alone.
    ''' </summary>
    Private Sub getSelectedSerialNo(SerialID As Integer)

        For i = 0 To dtLoc.Rows.Count - 1

            If dtLoc.Rows(i)("SerialID") = SerialID Then
                lv1.SelectedIndex = i
            End If

        Next
    End Sub
    Private Sub lv1_SelectionChanged(Sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs)

        ' Any selection change puts the record count back in the caption, replacing earlier error
        ' text; marking the event handled keeps it from reaching parent elements.
        lblCaptionText.Text = Strings1.RecordsFound(dtLoc.Rows.Count)
        e.Handled = True


    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
    End Sub
    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)

    End Sub
    ''' <summary>
    ''' Outside ship mode OK just closes with a true result. In ship mode a row must be selected,
    ''' and a row already on pick is refused unless it is the serial this dialog was opened with.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        If m_ShipMode Then
            If lv1.SelectedIndex >= 0 Then
                ' For example, opened with serial 7, a picked row with ID 7 is accepted, while a
                ' picked row with ID 9 is refused.
                If (dtLoc.Rows(lv1.SelectedIndex)("OnPick") And m_SerialID <> dtLoc.Rows(lv1.SelectedIndex)("SerialID")) Then
                    MessageBox.Show("Selection on Pick", Title, MessageBoxButton.OK, MessageBoxImage.Information)
                    Exit Sub
                End If
                returnSerialNo = dtLoc.Rows(lv1.SelectedIndex)("SerialNo")
                returnSerialID = dtLoc.Rows(lv1.SelectedIndex)("SerialID")
                returnLocationID = dtLoc.Rows(lv1.SelectedIndex)("LocationID")
            Else
                MessageBox.Show("No record selected", Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If
        End If
        DialogResult = True
    End Sub


    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        Clipboard.SetDataObject(TableToString(dtLoc, True), True)
    End Sub

    Private Sub btnPrintDatatable_Click(sender As Object, e As RoutedEventArgs)
        Dim prt As New PrintGrids
        ' A copy is handed to the printer so the printing code cannot alter the bound table.
        prt.SourceTable = dtLoc.Copy
        prt.PrintDatatable("Issued Serial No List", "Item: " & m_ItemNumber & "  " & m_Description, "Location: " & lblLocation.Text, lblCaptionText.Text, False, True)
    End Sub
    ''' <summary>
    ''' A selected row is required, though the whole table is passed to the add dialog. The dialog
    ''' is centred on the primary screen, for example height 400 on a 1080 screen gives a top of
    ''' 340, and an OK result reloads the list from the server.
    ''' </summary>
    Private Sub btnAddSerialNo_Click(sender As Object, e As RoutedEventArgs)
        Dim selRow As Integer = lv1.SelectedIndex
        If selRow < 0 Then Exit Sub
        Dim dlg = New AddSerialNosDialog(dtLoc)

        dlg.Top = (SystemParameters.PrimaryScreenHeight - dlg.Height) / 2
        dlg.Left = (SystemParameters.PrimaryScreenWidth - dlg.Width) / 2

        Dim view = dlg.ShowDialog()
        If (view.GetValueOrDefault() = True) Then
            loadLocs()
        End If

    End Sub

    ''' <summary>
    ''' Fills the text box with the next system serial number and goes straight on to insert it. If
    ''' an insert check fails, the fetched number stays in the box for the user.
    ''' </summary>
    Private Sub btngetSerialNo_Click(sender As Object, e As RoutedEventArgs)

        Dim comm As ServiceModel.ICommunicationObject = Nothing
        Try
            Me.Cursor = Cursors.Wait

            Dim client = ChannelFactoryC.CreateChannel()
            comm = DirectCast(client, ServiceModel.ICommunicationObject)
            txtSerialNo.Text = client.SerialNoGetNextSystem(My.Settings.AccountID, False, My.Settings.UserID, m_UserS)
            DirectCast(client, ServiceModel.ICommunicationObject).Close()
            Me.Cursor = Cursors.Arrow
            insertSerialNo()

        Catch ex As Exception
            If comm IsNot Nothing Then comm.Abort()
            Dim strCaption As String = Me.Title & " , Error  - unable to get no "
            ErrorLog.WriteMsg(strCaption, ex, False)
            Me.Cursor = Cursors.Arrow
        End Try

    End Sub
    ''' <summary>
    ''' Counts the serial rows already at the fixed location and allows an insert only if stock
    ''' exceeds that count. Stock 5 with 3 rows gives a balance of 2 and allows it; stock 3 with 3
    ''' rows gives 0 and refuses it. Each row inserted locally raises the count, so repeated inserts
    ''' run down the balance.
    ''' </summary>
    Private Function checkifStockAvailable() As Boolean
        Dim count As Integer = 0
        For i = 0 To dtLoc.Rows.Count - 1
            If dtLoc.Rows(i)("LocationID") = m_LocationID Then
                count += 1
            End If
        Next
        Dim balance As Integer = m_LocationStock - count
        If balance > 0 Then
            Return True
        End If
        Return False

    End Function
    ''' <summary>
    ''' Checks run in order: location present, serial number entered, stock left. The highlight from
    ''' an earlier failed attempt is cleared first, so it shows only for the current attempt.
    ''' </summary>
    Private Sub insertSerialNo()
        Dim comm As ServiceModel.ICommunicationObject = Nothing
        Try
            txtSerialNo.Background = Brushes.White
            txtSerialNo.ToolTip = Nothing
            If m_LocationID = 0 Then
                MessageBox.Show("No location specified", Title, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            If txtSerialNo.Text = "" Then
                txtSerialNo.Background = Brushes.Yellow
                txtSerialNo.ToolTip = "Serial No required"
                lblCaptionText.Text = txtSerialNo.ToolTip
                Exit Sub
            End If
            If checkifStockAvailable() = False Then
                MessageBox.Show("No stock at this location available", Title, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            Dim intRowsAffected As Integer

            Dim client = ChannelFactoryOp.CreateChannel()
            comm = DirectCast(client, ServiceModel.ICommunicationObject)


            ' The service is called only after all three local checks pass; a zero or negative
            ' result counts as a server failure.
            intRowsAffected = client.SerialHeaderUpdate(0, m_LocationID, m_ItemNumber, txtSerialNo.Text, 34, "insert", My.Settings.UserID, m_UserS)

            DirectCast(client, ServiceModel.ICommunicationObject).Close()
            Me.Cursor = Cursors.Arrow
            If intRowsAffected > 0 Then
                Dim rowI As DataRow
                ' The insert returns the new serial's RecordID, which the row keeps as its SerialID.
                rowI = dtLoc.NewRow
                rowI("SerialID") = intRowsAffected
                rowI("DateIssued") = Now
                rowI("SerialNo") = txtSerialNo.Text
                rowI("OnPick") = False
                rowI("LocationID") = m_LocationID
                rowI("Location") = m_Location
                rowI("Warehouse") = m_warehouse

                ' The new row goes in at index 0, so it appears at the top of the list, and the
                ' text box is cleared for the next entry.
                dtLoc.Rows.InsertAt(rowI, 0)
                dtLoc.AcceptChanges()
                txtSerialNo.Text = ""
                lblCaptionText.Text = Strings1.RecordsFound(dtLoc.Rows.Count)

            Else
                lblCaptionText.Text = StringsE.TrnFailedAtServer()
            End If

        Catch ex As Exception
            If comm IsNot Nothing Then comm.Abort()
            Dim strCaption As String = Me.Title & " , Error  - unable to get no "
            ErrorLog.WriteMsg(strCaption, ex, False)
        End Try

    End Sub
    Private Sub txtSerialNo_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        ' Enter inserts the typed serial and marks the key handled, so the key press goes no
        ' further.
        If e.Key = Key.Enter Or e.Key = Key.Return Or e.Key = Key.Return Then
            insertSerialNo()
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Together with the leave handler, this underlines a link-style text block only while the
    ''' mouse is over it.
    ''' </summary>
    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)

        Dim t As TextBlock = e.Source
        t.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As System.Windows.Input.MouseEventArgs)

        Dim t As TextBlock = e.Source
        t.TextDecorations = Nothing

    End Sub
    ''' <summary>
    ''' Selects the clicked row, lets the user pick a new stock location starting from the row's
    ''' current one, and sends the move to the service. The row's location ID, location and
    ''' warehouse are updated locally only when the server reports affected rows.
    ''' </summary>
    Private Sub MouseUp_HyperLinkLocation(sender As Object, e As MouseButtonEventArgs)
        Dim t As TextBlock = e.Source
        Dim lvi As ListViewItem = TryCast(ItemsControl.ContainerFromElement(lv1, t), ListViewItem)
        If lvi IsNot Nothing Then
            lvi.IsSelected = True
        End If

        Dim selRow As Integer = lv1.SelectedIndex

        If selRow < 0 Then
            MessageBox.Show("Serial No not selected", Title, MessageBoxButton.OK)
            Exit Sub
        End If

        Dim LocDlg As New inv_find_location_win_dlg(m_ItemNumber, dtLoc.Rows(selRow)("LocationID"))

        Dim dr = LocDlg.ShowDialog()
        If (dr.GetValueOrDefault() = True) Then
            Dim comm As ServiceModel.ICommunicationObject = Nothing
            Try
                Dim serialRowID As Integer
                serialRowID = dtLoc.Rows(selRow)("SerialID")

                Me.Cursor = Cursors.Wait
                Dim rowsAffected As Integer
                Dim client = ChannelFactoryOp.CreateChannel()
                comm = DirectCast(client, ServiceModel.ICommunicationObject)

                rowsAffected = client.SerialHeaderUpdate(serialRowID, LocDlg.returnStockLocationID, "", "", 0, "update_serial_location", My.Settings.UserID, m_UserS)

                DirectCast(client, ServiceModel.ICommunicationObject).Close()
                Me.Cursor = Cursors.Arrow
                If rowsAffected > 0 Then
                    dtLoc.Rows(selRow)("LocationID") = LocDlg.returnStockLocationID
                    dtLoc.Rows(selRow)("Location") = LocDlg.returnLoc
                    dtLoc.Rows(selRow)("Warehouse") = LocDlg.returnWarehouse

                    dtLoc.AcceptChanges()
                Else
                    lblCaptionText.Text = StringsE.TrnFailedAtServer()
                End If

            Catch ex As Exception
                If comm IsNot Nothing Then comm.Abort()
                Dim strCaption As String = Me.Title & " , Error  - unable to update location  "
                ErrorLog.WriteMsg(strCaption, ex, False)
                Me.Cursor = Cursors.Arrow

            End Try
        Else : lblCaptionText.Text = StringsE.TrnFailedAtServer()
        End If
    End Sub
    ''' <summary>
    ''' Opens the selected serial's record page in its own 928 by 628 navigation window, centred on
    ''' the screen. The window is shown without waiting, so this dialog stays usable.
    ''' </summary>
    Private Sub MouseUp_HyperLinkSerialNo(sender As Object, e As MouseButtonEventArgs)
        Dim t As TextBlock = e.Source
        Dim lvi As ListViewItem = TryCast(ItemsControl.ContainerFromElement(lv1, t), ListViewItem)
        If lvi IsNot Nothing Then
            lvi.IsSelected = True
        End If

        Dim selRow As Integer = lv1.SelectedIndex

        If selRow < 0 Then
            MessageBox.Show("Serial No not selected", Title, MessageBoxButton.OK)
            Exit Sub
        End If
        Dim navWin = New NavigationWindow()
        navWin.Content = New InventorySerialRecordPage(dtLoc.Rows(selRow)("SerialID"))
        navWin.WindowStartupLocation = WindowStartupLocation.CenterScreen
        navWin.Height = 628
        navWin.Width = 928
        navWin.Show()
    End Sub
End Class
