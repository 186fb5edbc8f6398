''' <summary>
''' Dialog that lets the user pick a tax location from a cached table and returns its
''' LocationCodeID. The constructor stores the preselected ID. Page_Loaded fills the list from a
''' copy of AttributeCache.TaxLocations and then selects that ID. OK copies the chosen row's ID into
''' returnCodeID before closing with DialogResult True.
''' </summary>
Public Class TaxLocationDialog
    Public returnCodeID As Integer
    Private dtIndex As New DataTable
    Private m_initialCodeID As Integer
    Public Sub New(ByVal InitialCodeID As Integer)

        InitializeComponent()
        m_initialCodeID = InitialCodeID

    End Sub
    Private Sub Page_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try

            getTaxLocationsDB()
            ' Must follow loading, since SelectedValue is matched against LocationCodeID values
            ' only once ItemsSource and SelectedValuePath are set.
            LocationList.SelectedValue = m_initialCodeID

        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Title), ex)
        End Try
    End Sub
    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        Clipboard.SetDataObject(Strings2.TableToString(dtIndex, True), True)
    End Sub
    Private Sub ListBox1_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        e.Handled = True
    End Sub

    Private Sub getTaxLocationsDB()
        Try
            ' A copy, so changes to the dialog's table cannot alter the shared cache.
            dtIndex = AttributeCache.TaxLocations.Copy
            LocationList.SelectedValuePath = "LocationCodeID"
            LocationList.ItemsSource = dtIndex.DefaultView
            txtCaptionText.Text = pelrirex.Strings1.RecordsFound(dtIndex.Rows.Count)
        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Title, "List"), ex)
        End Try

    End Sub

    Private Sub Page_UnLoaded(sender As System.Object, e As System.Windows.RoutedEventArgs)
        savePosition()
    End Sub
    Private Sub savePosition()
    End Sub

    Private Sub btnOK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim selectedIndex As Integer = LocationList.SelectedIndex
        If selectedIndex >= 0 Then
            ' Uses the list position as a row index, relying on the view showing rows in table
            ' order.
            returnCodeID = dtIndex.Rows(selectedIndex).Item("LocationCodeID")
        Else
            MessageBox.Show("No record selected", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        DialogResult = True
    End Sub
    Private Sub btnCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        DialogResult = False
    End Sub
End Class
