' Lets the user choose a stock location for one item and returns the choice through public fields.
' When the window loads, it fetches the item's location rows from the company service, adds an
' available-stock column, can narrow the rows, hides empty columns and preselects a row. OK then
' copies the selected row into the return fields and sets DialogResult. m_OrderSourceID and
' m_AddLotNo are read only during loading, so callers set them after construction and before
' showing the window. The list's SelectedIndex is used directly as a row index into dtLoc, so list
' order and table order must match.
Option Compare Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports mireto
Imports pelrirex
Imports pelrirex.StringsE

Partial Class inv_find_location_win_dlg
    Inherits Window

    ''' <summary>
    ''' These keep their defaults unless OK or Direct issue assigns them, so they carry a choice
    ''' only after DialogResult is True.
    ''' </summary>
    Public returnLoc As String = "No location"
    Public returnWarehouse As String = "n.a."
    Public returnLotNo As String
    Public returnAvailableStock As Integer
    Public returnReservedStock As Integer
    Public returnPickList As Integer
    Public returnStock As Integer
    Public returnStockLocationID As Integer
    Public ReturnLotID As Integer
    Private m_ItemNumber As String
    Private m_SelectLocationID As Integer
    ''' <summary>
    ''' Bound to lv1 through its DefaultView; when filtering runs it is replaced before binding, so
    ''' row i here is item i in the list.
    ''' </summary>
    Private dtLoc As DataTable = New DataTable

    ''' <summary>
    ''' At 200 or above, loadLocs keeps only rows whose LocationTypeID is 1.
    ''' </summary>
    Public m_OrderSourceID As Integer
    ''' <summary>
    ''' Shows the Add Lot No button and switches OK into lot checks: an empty lot asks first and a
    ''' row with stock is refused.
    ''' </summary>
    Public m_AddLotNo As Boolean = False

    Public Sub New(ByVal ItemNo As String, ByVal SelectLocationID As Integer)
        InitializeComponent()
        m_ItemNumber = ItemNo
        m_SelectLocationID = SelectLocationID
    End Sub

    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Title = "Stock Locations: " & m_ItemNumber
        loadLocs()
    End Sub
    Private Sub loadLocs()
        Dim rpt As gartara.ICompany = Nothing
        Try
            rpt = ChannelFactoryC.CreateChannel
            ' The channel is closed right after the call; if any later step throws, the catch
            ' aborts it instead.
            dtLoc = rpt.StockLocationsRpt(m_ItemNumber, gartara.ReportEnums.StockReport.LocationStock, 0, False, My.Settings.UserID, m_UserS)
            CType(rpt, System.ServiceModel.IClientChannel).Close()

            dtLoc.Columns.Item("LocationID").ColumnMapping = MappingType.Hidden
            dtLoc.Columns.Item("LotID").ColumnMapping = MappingType.Hidden
            dtLoc.Columns.Item("LocationTypeID").ColumnMapping = MappingType.Hidden
            ' Example: Stock 10 and Reserved 3 give AvailableStock 7; AcceptChanges stops these
            ' fills counting as pending edits.
            If Not dtLoc.Columns.Contains("AvailableStock") Then dtLoc.Columns.Add("AvailableStock", GetType(Integer))

            For x As Integer = 0 To dtLoc.Rows.Count - 1
                dtLoc.Rows(x).Item("AvailableStock") = dtLoc.Rows(x).Item("Stock") - dtLoc.Rows(x).Item("Reserved")
            Next
            dtLoc.AcceptChanges()

            ' Clone copies only the schema and ImportRow copies matching rows, so dtLoc ends up
            ' holding only the filtered rows used by later index lookups.
            If m_OrderSourceID >= 200 Then
                Dim dtTemp As DataTable = New DataTable
                dtTemp = dtLoc.Clone

                For Each row As DataRow In dtLoc.Rows
                    If row("LocationTypeID") = 1 Then dtTemp.ImportRow(row)
                Next
                dtLoc = dtTemp.Copy
            End If

            ' Columns 5 and 4 are positions in the GridView; width 0 hides a column without
            ' removing it.
            If Not hasPickstock() Then
                Dim col As GridViewColumn = CType(lv1.View, GridView).Columns(5)
                col.Width = 0
            End If
            If Not hasReserved() Then
                Dim col As GridViewColumn = CType(lv1.View, GridView).Columns(4)
                col.Width = 0
            End If

            lv1.ItemsSource = dtLoc.DefaultView

            lblCaptionText.Text = RecordsFound(lv1.Items.Count)
            getSelectedLocation()

            If m_AddLotNo Then
                sepLotNo.Visibility = Visibility.Visible
                btnAddLotNo.Visibility = Visibility.Visible
            Else
                sepLotNo.Visibility = Visibility.Collapsed
                btnAddLotNo.Visibility = Visibility.Collapsed
            End If

        Catch ex As Exception
            If rpt IsNot Nothing Then CType(rpt, System.ServiceModel.IClientChannel).Abort()
            ErrorLog.WriteMsg(UnableToLoad(Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' The row with m_SelectLocationID wins, otherwise the first row flagged DefaultLoc; if neither
    ''' exists nothing is selected and OK will refuse.
    ''' </summary>
    Private Sub getSelectedLocation()
        If m_SelectLocationID > 0 Then
            For i As Integer = 0 To dtLoc.Rows.Count - 1
                If dtLoc.Rows(i).Item("LocationID") = m_SelectLocationID Then
                    lv1.SelectedIndex = i
                    Exit Sub
                End If
            Next
        End If

        'If not found, use the default stock location
        For i As Integer = 0 To dtLoc.Rows.Count - 1
            If CBool(dtLoc.Rows(i).Item("DefaultLoc")) Then
                lv1.SelectedIndex = i
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns True at the first PickList above 0; otherwise it falls off the end and returns
    ''' Boolean's default False, which is also the result for an empty table.
    ''' </summary>
    Private Function hasPickstock() As Boolean
        For i As Integer = 0 To dtLoc.Rows.Count - 1
            If dtLoc.Rows(i).Item("PickList") > 0 Then
                Return True
            End If
        Next
    End Function

    Private Function hasReserved() As Boolean
        For i As Integer = 0 To dtLoc.Rows.Count - 1
            If dtLoc.Rows(i).Item("Reserved") > 0 Then
                Return True
            End If
        Next
    End Function

    Private Sub lv1_SelectionChanged(ByVal Sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Marking the routed event handled stops it bubbling to parent elements.
        e.Handled = True
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.DialogResult = False
    End Sub

    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
    End Sub
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If Me.lv1.SelectedIndex < 0 Then
            MessageBox.Show("No record selected", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        Else 'get selected item details
            If m_AddLotNo Then
                ' LotID 0 means the row has no lot; the result converted to a string gives its
                ' number, and 2 is Cancel, which keeps the dialog open.
                If dtLoc.Rows(lv1.SelectedIndex).Item("LotID") = 0 Then
                    Dim ans As String = MessageBox.Show("Lot No not found. Add Lot No later?", Me.Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
                    If CDbl(ans) = 2 Then
                        Exit Sub
                    End If
                End If

                If dtLoc.Rows(lv1.SelectedIndex).Item("Stock") > 0 Then
                    MessageBox.Show("Lot Location in use", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                    Exit Sub
                End If
            End If

            ' The Location and Warehouse fields are filled from the row here; only this path sets
            ' DialogResult True with a chosen row.
            returnLoc = dtLoc.Rows(lv1.SelectedIndex).Item("Location")
            returnWarehouse = dtLoc.Rows(lv1.SelectedIndex).Item("Warehouse")
            returnLotNo = dtLoc.Rows(lv1.SelectedIndex).Item("LotNo")
            returnAvailableStock = dtLoc.Rows(lv1.SelectedIndex).Item("AvailableStock")
            returnReservedStock = dtLoc.Rows(lv1.SelectedIndex).Item("Reserved")
            returnStockLocationID = dtLoc.Rows(lv1.SelectedIndex).Item("LocationID")
            returnPickList = dtLoc.Rows(lv1.SelectedIndex).Item("PickList")
            returnStock = dtLoc.Rows(lv1.SelectedIndex).Item("Stock")
            ReturnLotID = dtLoc.Rows(lv1.SelectedIndex).Item("LotID")
        End If
        DialogResult = True
    End Sub

    Private Sub btnCopyToClipBoard_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The True flag keeps the copied text on the clipboard after the application exits.
        Clipboard.SetDataObject(TableToString(dtLoc, True), True)
    End Sub
    Private Sub btnDirectIssue_Click(sender As Object, e As RoutedEventArgs)
        ' LocationID -3 marks a direct issue; returnPickList and ReturnLotID are left as they
        ' were.
        returnLoc = "direct issue"
        returnWarehouse = "direct issue"
        returnLotNo = ""
        returnAvailableStock = 0
        returnReservedStock = 0
        returnStock = 0
        returnStockLocationID = -3
        DialogResult = True
    End Sub
    Private Sub btnDropShip_Click(sender As Object, e As RoutedEventArgs)
    End Sub
    Private Sub UpdateDefault_Click(sender As Object, e As RoutedEventArgs)
        Dim cb As CheckBox = e.Source
        Dim chk As Boolean = CType(cb.IsChecked, Boolean)
        ' Selecting the row that holds the clicked checkbox makes SelectedIndex point at that
        ' checkbox's row.
        Dim item As ListViewItem = TryCast(ItemsControl.ContainerFromElement(lv1, cb), ListViewItem)
        If item IsNot Nothing Then
            item.IsSelected = True
        End If

        Dim row As Integer = lv1.SelectedIndex
        If row < 0 Then Exit Sub
        ' Only checking acts: the other rows are cleared so one default remains, and the service
        ' is told. Unchecking changes nothing on the server.
        If chk Then 'selected
            For i As Integer = 0 To dtLoc.Rows.Count - 1
                If i <> row Then
                    dtLoc.Rows(i)("DefaultLoc") = False
                End If
            Next
            dtLoc.AcceptChanges()
            UpdateRefLocationReference(row)
        End If
    End Sub
    Private Sub UpdateRefLocationReference(i As Integer)
        Dim company As gartara.ICompany = Nothing
        Try
            Me.Cursor = Cursors.Wait
            company = ChannelFactoryC.CreateChannel
            ' The location is always sent with True, making it the item's default; the cursor
            ' returns to Arrow on both success and failure.
            Dim NewID As Integer = company.ItemLocationDefaultUpdate(m_ItemNumber, CInt(dtLoc.Rows(i).Item("LocationID")), True, My.Settings.UserID, m_UserS)
            CType(company, System.ServiceModel.IClientChannel).Close()
            Me.Cursor = Cursors.Arrow
        Catch ex As Exception
            If company IsNot Nothing Then CType(company, System.ServiceModel.IClientChannel).Abort()
            Me.Cursor = Cursors.Arrow
            Dim msg As String = Me.Title & " , Error  - unable to update location  "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
    End Sub
    Private Sub btnAddLotNo_Click(sender As Object, e As RoutedEventArgs)
        Dim row As Integer = lv1.SelectedIndex
        If row < 0 Then Exit Sub

        ' The new dialog is centred on the primary screen using its own size.
        Dim frm As LotNoEntryDialog = New LotNoEntryDialog(CInt(dtLoc.Rows(row).Item("LocationID")), m_ItemNumber, "", True)
        frm.Top = (SystemParameters.PrimaryScreenHeight - frm.Height) / 2
        frm.Left = (SystemParameters.PrimaryScreenWidth - frm.Width) / 2

        If frm.ShowDialog = True Then
            ' Writing LotID into the row lets a later OK skip the missing-lot question.
            dtLoc.Rows(row).Item("LotNo") = frm.returnLotNo
            dtLoc.Rows(row).Item("LotID") = frm.returnLotID
            dtLoc.AcceptChanges()
        End If
    End Sub

End Class
