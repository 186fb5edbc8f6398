' Shows account defaults from a WCF service in the grid dg1 and saves each edited row to the
' server as soon as it changes. loadDefaults fetches the table, binds it and hooks Row_Changed.
' Row_Changed checks whether values really changed, saves through UpdateDefault and stamps
' LastUpdated while the BlockEvents flag keeps that write from saving again. Any successful save
' sets update, which makes unloading flush the "Attributes" cache. Delete sets a task's account to
' 0 and reloads, and the print, Excel and clipboard buttons export the loaded table.
Option Compare Text
Imports gartara
Imports System.ServiceModel
Imports System.Data
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Navigation
Imports pelrirex
Imports valrevio.globals1
Imports mireto.mireto
Imports Microsoft.Practices.EnterpriseLibrary.Caching
Imports valrevio.globals2
Imports valrevio.globals3
Imports valrevio.ErrorLog
Imports valrevio.globals4

Class AccountDefaultsPage

  ''' <summary>
  ''' Replaced by a new table on every load, and Row_Changed is attached to each new table.
  ''' </summary>
  Private m_dtRecords As New DataTable
  ''' <summary>
  ''' Set only by a successful UpdateDefault and read in Page_UnLoaded.
  ''' </summary>
  Dim update As Boolean = False

  Private Event RowChanged As DataRowChangeEventHandler


  Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
    Try
      statBarSettings()
      loadDefaults()
    Catch ex As Exception
      WriteMsg(StringsE.UnableToLoad(Title), ex, False)
    End Try
  End Sub
  Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Try
      If HasUpdatedRow() Then
        ' Cancel keeps the user on the page with the unsaved rows; OK leaves anyway.
        Dim Balance As String = MessageBox.Show(Strings1.ChangesHaveNotBeenSavedl(), Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
        If Balance = 2 Then Exit Sub
      End If
      If NavigationService.CanGoBack Then
        NavigationService.GoBack()
      Else
        NavigationService.GetNavigationService(Me).Navigate(New DashboardPage)
      End If
    Catch ex As Exception
      Dim ErrorMsg = Title & " , Error  - unable to close "
      WriteMsg(ErrorMsg, ex, False)
    End Try

  End Sub

  ''' <summary>
  ''' A row stays Modified only when its save failed, because Row_Changed calls AcceptChanges after
  ''' every other change.
  ''' </summary>
  Private Function HasUpdatedRow() As Boolean
    Dim x As Integer = 0
    For x = 0 To m_dtRecords.Rows.Count - 1
      If m_dtRecords.Rows(x).RowState = DataRowState.Modified Then
        Return True
      End If
    Next
    Return False
  End Function
  Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
    getHelpFile()
  End Sub

  Private Sub getHelpFile()
    Dim accountsIndex As New ManualWindow(UserManual.AccountsIndex, WindowTitle) With {.WindowStartupLocation = WindowStartupLocation.CenterScreen}
    accountsIndex.Show()
  End Sub

  Private Sub statBarSettings()
  End Sub
  Private Sub btnPrintDatatable_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    ' Checks for printers before any print grid is built.
    If System.Drawing.Printing.PrinterSettings.InstalledPrinters.Count <= 0 Then
      MsgBox("No installed printers found", MsgBoxStyle.OkOnly, Title)
      Exit Sub
    End If
    stdprint()
  End Sub
  Private Sub stdprint()
    Dim printGrid As New PrintGrids
    ' The copy keeps printing away from the table bound to the grid.
    printGrid.SourceTable = m_dtRecords.Copy
    printGrid.PrintDatatable(Me.Title, "Account Defaults", txtBalance.Text, "", False, True)
  End Sub

  Private Sub btnExcelDatatable_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    stdexcel()
  End Sub
  Private Sub stdexcel()
    Dim excel As New ExcelPrintData
    excel.CopyToExcel(m_dtRecords, "")
  End Sub
  Private Sub btnCopyToClipBoard_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    ' Selects every cell with headers, copies them through the Copy command, then clears the
    ' selection; the selection mode stays Extended afterwards.
    dg1.SelectionMode = DataGridSelectionMode.Extended
    dg1.SelectAllCells()
    dg1.ClipboardCopyMode = DataGridClipboardCopyMode.IncludeHeader
    ApplicationCommands.Copy.Execute(DBNull.Value, dg1)
    dg1.UnselectAll()
  End Sub

  Private Sub btnRefresh_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
    ' KeepAlive is turned off, so the page is no longer kept alive in the navigation history.
    KeepAlive = False
    loadDefaults()
  End Sub

  Private Sub loadDefaults()
    Dim client As gartara.IAccounts = Nothing
    Try
      client = ChannelFactoryA.CreateChannel
      ' Only the first table of the returned data set is used.
      m_dtRecords = client.glDefaultsLoad(My.Settings.UserID, m_UserS).Tables(0)
      ' The channel is closed on success; if any step fails, the catch aborts it instead.
      CType(client, ICommunicationObject).Close()
      ' SelectedValue returns the task name.
      dg1.SelectedValuePath = "TaskName"
      m_dtRecords.Columns("TaskName").ColumnMapping = MappingType.Hidden
      dg1.ItemsSource = m_dtRecords.DefaultView
      ' Attached after binding, so saving starts only with edits made after the load.
      AddHandler m_dtRecords.RowChanged, AddressOf Row_Changed
      setTextPositionsPreview()
    Catch ex As Exception
      If client IsNot Nothing Then CType(client, ICommunicationObject).Abort()
      WriteMsg(StringsE.UnableToLoad(Title), ex, False)
    End Try
  End Sub
  Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Dim row As DataRowView
    row = TryCast(dg1.SelectedItem, DataRowView)
    If row Is Nothing Then Exit Sub
    Dim taskName As String = CStr(row.Row.Item("TaskName"))
    ' Account 0 is what this page sends for a deleted default; the reload replaces the table and
    ' resets row states.
    UpdateDefault(taskName, 0)
    loadDefaults()
  End Sub

  Private Sub Row_Changed(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
    ' A missing BlockEvents property converts to False, so events run on a freshly loaded table.
    If Convert.ToBoolean(CType(sender, DataTable).ExtendedProperties("BlockEvents")) Then Exit Sub

    ' Only a Change action passes, because the second test is always true when the first is.
    If (e.Action = DataRowAction.Change) And (e.Action <> DataRowAction.Delete) Then
      Dim x As Integer
      Dim flg As Boolean = False
      ' Null current values are skipped. With Option Compare Text, string comparison ignores case,
      ' so changing "abc" to "ABC" saves nothing. A null original value counts as a change.
      For x = 0 To e.Row.ItemArray.Count - 1
        If Not IsDBNull(e.Row.Item(x)) Then
          If IsDBNull(e.Row.Item(x, DataRowVersion.Original)) OrElse e.Row.Item(x, DataRowVersion.Original) <> e.Row.Item(x, DataRowVersion.Current) Then
            flg = True
          End If
        End If

      Next
      If flg = True Then
        Dim row As DataRow = e.Row
        ' The task name comes from the changed row itself.
        Dim result As Boolean = UpdateDefault(CStr(row.Item("TaskName")), CInt(row.Item("AccountNo")))

        If result Then
          ' Guarded so that writing LastUpdated does not raise a second save through this handler.
          m_dtRecords.ExtendedProperties("BlockEvents") = True
          row.Item("LastUpdated") = Now()
          m_dtRecords.ExtendedProperties("BlockEvents") = False
        Else
          ' A failed save leaves the row modified.
          Exit Sub
        End If
      End If
      ' This runs unless the save failed. It makes the Original values equal the
      ' Current ones, so the next edit compares against this value and HasUpdatedRow no longer
      ' counts the row as modified.
      e.Row.AcceptChanges()

    End If
  End Sub
  Private Function UpdateDefault(ByVal TaskName As String, ByVal AccountID As Integer) As Boolean
    Dim server As gartara.IAccounts = Nothing
    Try
      ' Without permission the save returns False and shows no message, so Row_Changed leaves the
      ' row modified.
      If UserPermissions.BankAndGLUpdates() = False Then Return False
      server = ChannelFactoryA.CreateChannel
      Dim iret As Integer = server.glDefaultUpdate(AccountID, TaskName, My.Settings.UserID, m_UserS)
      CType(server, ICommunicationObject).Close()
      ' A return of 0 from the server counts as a failed save.
      If iret = 0 Then
        lblCaptionText.Text = StringsE.TrnFailedAtServer()
        Return False
      End If
      lblCaptionText.Text = Strings1.RecordUpdated()
      update = True
      Return True
    Catch ex As Exception
      If server IsNot Nothing Then CType(server, ICommunicationObject).Abort()
      Dim ErrorMsg As String = Me.Title & ",  Error - unable to update details.  "
      WriteMsg(ErrorMsg, ex, False)
      Return False
    End Try
  End Function


  Private Sub setTextPositionsPreview()
    txtBalance.Text = Strings1.RecordsFound(m_dtRecords.Rows.Count)
    lblCaptionText.Text = txtBalance.Text
  End Sub
  Private Sub btnPreviousPreview_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    If dg1.Items.Count > 0 Then
      ' An index of 0, or -1 when nothing is selected, stops here.
      If dg1.SelectedIndex < 1 Then Exit Sub
      dg1.SelectedIndex -= 1
    End If
  End Sub

  Private Sub btnNextPreview_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    If dg1.Items.Count > 0 Then
      ' Stops at the last row, so selection never runs past the end.
      If dg1.SelectedIndex >= dg1.Items.Count - 1 Then Exit Sub
      dg1.SelectedIndex += 1
    End If
  End Sub

  Private Sub dg1_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
    setTextPositionsPreview()
  End Sub
  Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
    ' The cache is flushed only if at least one save succeeded while the page was open.
    If update Then
      Dim curCache = CacheFactory.GetCacheManager("Attributes")
      curCache.Flush()
    End If
  End Sub
End Class
