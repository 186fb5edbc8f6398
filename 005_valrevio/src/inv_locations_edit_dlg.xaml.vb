' Lets the user search stock locations by a text value, show the results in a list, and copy,
' print, export or print a label for them. Loading restores the search-mode checkbox from the
' current user's registry, labels it, and runs a first search. Every search path (Go, Enter,
' toggling the mode) goes through loadPage, which picks a report type and calls
' loadLocationsSearch. loadLocationsSearch replaces dtLocation, the table that the clipboard,
' print, Excel and label handlers all read from. Unloading writes the checkbox state back to the
' registry.
Option Compare Text
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.ServiceModel
Imports Microsoft.Win32
Imports gartara.ReportEnums
Imports pelrirex.Strings1
Imports pelrirex.Strings2
Imports pelrirex.StringsE
Public Class inv_locations_edit_dlg
    Dim lf As Integer
    Dim lp As Integer
    Dim pc As Integer
    Public returnLoc As String = "No location"
    Public returnItem As String = ""
    Public returnWarehouse As String = ""
    Dim dtLocation As New DataTable

    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        statBarSettings()
        'Load from registry
        Dim registryKey As RegistryKey
        ' The key path ends in the window's Name, so each differently named window keeps its own
        ' setting. If the key does not exist yet, the checkbox keeps its markup default.
        registryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name, True)
        If Not registryKey Is Nothing Then
            ' if already present then
            chkSearchBy.IsChecked = Convert.ToBoolean(registryKey.GetValue("search", 0))
            registryKey.Close()
        End If
        ' Setting the label before loadPage keeps the caption in step with the restored state. On
        ' first load the search box is normally empty, so loadPage only highlights the search box.
        setSearchFormat()
        lf = 1
        loadPage()
    End Sub

    Private Sub statBarSettings()
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.DialogResult = True
    End Sub

    Private Sub btnCopyToClipBoard_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Clipboard.SetDataObject(Strings2.TableToString(dtLocation, True), True)
    End Sub
    Private Sub btnPrintDatatable_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim pd As New PrintGrids
        'First Make a copy of the dataset and hide the LastUpdated column
        pd.SourceTable = dtLocation.Copy
        If pd.SourceTable.Columns.Contains("LastUpdated") Then
            pd.SourceTable.Columns("LastUpdated").ColumnMapping = MappingType.Hidden
        End If
        pd.PrintDatatable(Title, chkSearchBy.ToolTip, "Search Value: " & txtSearchValue.Text, "", False, True, 2, 5)
    End Sub

    Private Sub btnExcelDatatable_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim pd As New ExcelPrintData
        pd.CopyToExcel(dtLocation, "")
    End Sub

    Private Sub loadPage()
        txtSearchValue.Background = Brushes.White
        Dim counter As Integer = 1
        ' An empty search value never reaches the service. The box turns yellow and the previous
        ' results stay bound.
        If txtSearchValue.Text = "" Then
            txtSearchValue.ToolTip = "Enter search value"
            txtSearchValue.Background = Brushes.Yellow
            Exit Sub
        End If
        Cursor = Cursors.Wait
        ' Checked runs the StoreLocations report and unchecked runs ItemSearch. setSearchFormat
        ' captions these two cases "ItemNumber Search" and "Location Search" respectively.
        If chkSearchBy.IsChecked Then
            ToolBar1.Visibility = Windows.Visibility.Visible
            'Run the store locations report
            loadLocationsSearch(StockReport.StoreLocations)
            setCaption()
        Else
            ToolBar1.Visibility = Windows.Visibility.Visible
            loadLocationsSearch(StockReport.ItemSearch)
            setCaption()
        End If
        Cursor = Cursors.Arrow

    End Sub

    Private Sub lvIndexSelectionChanged(ByVal Sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        e.Handled = True
    End Sub



#Region "Document Header"


    Private Sub btnPrevious_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' With no selection the index is -1, so both this check and the first item stop the move.
        If lvIndex.SelectedIndex > 0 Then
            lvIndex.SelectedIndex -= 1
        Else
            Exit Sub
        End If
    End Sub
    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' On an empty list the index is -1 and Count - 1 is also -1, so nothing moves. On a list
        ' of 3 items, the index stops at 2.
        If lvIndex.SelectedIndex <> lvIndex.Items.Count - 1 Then
            lvIndex.SelectedIndex += 1
        Else
            Exit Sub
        End If
    End Sub
#End Region

#Region "Caption and Status"
    Private Sub setCaption()
        lblCaptionText.Text = RecordsFound(lvIndex.Items.Count)
    End Sub
#End Region

#Region "Datagrid changes"
    Private Sub btnPrintLoc_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        'Print labels here
        Dim cLoc As Integer = lvIndex.SelectedIndex
        If cLoc < 0 Then Exit Sub

        'Print the label for the selected row
        Dim pdCode As New frmStoresLocPrintDLG
        pdCode.locLocation = dtLocation.Rows(cLoc)("Location")
        pdCode.locCode = dtLocation.Rows(cLoc)("Type")
        pdCode.locItemNumber = dtLocation.Rows(cLoc)("ItemNumber")
        pdCode.locDescription = dtLocation.Rows(cLoc)("Description")
        pdCode.StoreName = dtLocation.Rows(cLoc)("Warehouse")

        pdCode.ShowDialog()
        If pdCode.DialogResult = Forms.DialogResult.OK Then
        End If
    End Sub

#End Region

#Region "Search"
    Private Sub chkSearchBy_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Relabel first, then search again with the current text under the new report type.
        setSearchFormat()
        loadPage()
    End Sub
    Private Sub setSearchFormat()
        If Not chkSearchBy.IsChecked Then
            chkSearchBy.Content = "Location Search"
            chkSearchBy.ToolTip = "Location Search"
        Else
            chkSearchBy.Content = "ItemNumber Search"
            chkSearchBy.ToolTip = "ItemNumber Search"
        End If
    End Sub

    Private Sub txtSearchValue_Keydown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Enter Or e.Key = Key.Return Or e.Key = Key.Enter Then
            loadPage()
            e.Handled = True
        End If
    End Sub

    Private Sub btnGo_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        loadPage()
    End Sub

    Public Sub loadLocationsSearch(ByVal rpt As StockReport)
        Dim pcp As gartara.ICompany = Nothing
        Try
            Cursor = Cursors.Wait
            ' A new service channel is opened for each search. It is closed after a successful
            ' load and aborted on any failure, so no channel is left open.
            pcp = ChannelFactoryC.CreateChannel

            ' The copy gives the form its own table, separate from the result returned by the
            ' service. A missing LocationID or UnitValue column throws here and ends up in the
            ' Catch block.
            dtLocation = pcp.StockLocationsRpt(txtSearchValue.Text, rpt, 0, False, My.Settings.UserID, m_UserS).Copy
            'Hide unwanted columns
            dtLocation.Columns("LocationID").ColumnMapping = MappingType.Hidden
            dtLocation.Columns("UnitValue").ColumnMapping = MappingType.Hidden
            ' SelectedValue then returns the ItemNumber of the chosen row.
            lvIndex.SelectedValuePath = "ItemNumber"
            lvIndex.ItemsSource = dtLocation.DefaultView
            CType(pcp, ICommunicationObject).Close()
            Cursor = Cursors.Arrow
        Catch ex As Exception
            If pcp IsNot Nothing Then CType(pcp, ICommunicationObject).Abort()
            Cursor = Cursors.Arrow
            WriteMsg(UnableToLoad(Title), ex, False)
        End Try
    End Sub

    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        saveKeys()
    End Sub

    ''' <summary>
    ''' Any registry failure is swallowed, so closing the window never fails because of settings
    ''' storage.
    ''' </summary>
    Private Sub saveKeys()
        Try
            Dim subKeyName As String
            subKeyName = "SOFTWARE\Beltevex\" & Name
            Dim registryKey As RegistryKey
            ' OpenSubKey returns Nothing when the key does not exist yet; the path below creates
            ' Software\Beltevex\<Name> on first save.
            registryKey = Registry.CurrentUser.OpenSubKey(subKeyName, True)
            ' An existing key is updated in place, and the method returns before the create path
            ' below.
            If Not registryKey Is Nothing Then
                ' if already present then
                registryKey.SetValue("search", chkSearchBy.IsChecked.ToString)
                registryKey.Close()
                Exit Sub
            End If
            ' open the base registry key where you want to enter 
            Dim softwareKey As RegistryKey
            softwareKey = Registry.CurrentUser.OpenSubKey("Software", True)
            ' Add a "Beltevex" subkey under the Software key.
            ' This stores all the settings for this application.
            Dim schieKey2 As RegistryKey
            ' CreateSubKey opens the key if it already exists, so this also works when Beltevex
            ' exists but the per-window key does not.
            schieKey2 = softwareKey.CreateSubKey("Beltevex")
            Dim subFormKey As RegistryKey
            subFormKey = schieKey2.CreateSubKey(Name)
            ' Add the  value under the  key.
            subFormKey.SetValue("search", chkSearchBy.IsChecked.ToString)
            subFormKey.Close()
            schieKey2.Close()
            softwareKey.Close()
        Catch ex As Exception
            ' ignore
        End Try
    End Sub

#End Region

End Class
