' Handles the item details page's warehouse locations, supply source, production notes and
' date-driven tab reloads. Each save or delete opens a service channel from a channel factory,
' makes one call, closes the channel, and treats a zero result as a server failure shown in the
' caption. Location rows are read from dtSilo by the list view's selected index, so lvLocations
' and dtSilo must keep the same row order. Navigation links set KeepAlive first: True keeps this
' page instance in the journal so going back restores it, while False makes going back build a new
' page.
Option Compare Text

Imports System.ServiceModel.Channels
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports gartara
Imports pelrirex
Imports mireto

Partial Public Class ItemDetailsPage
   Inherits Page

   Private Sub btnNewLoc_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
      Try
         ' Option Compare Text makes string comparisons in this file case-insensitive. A blank
         ' location stops the save before the warehouse check, so the user sees one message at a
         ' time.
         If cmbNewLocation.Text = "" Then
            MessageBox.Show("Location must be entered", Me.Title, MessageBoxButton.OK)
            Exit Sub
         End If
         If cmbWarehouseIndex.SelectedIndex < 0 Then
            MessageBox.Show("Warehouse must be selected", Me.Title, MessageBoxButton.OK)
            Exit Sub
         End If
         'check item number
         Dim dtItem As New DataTable
         ' The item must still exist. A copy of the header table is checked for rows before any
         ' location call is made.
         dtItem = Functions1.ItemHeader(m_itemno, True).Copy
         If dtItem.Rows.Count = 0 Then
            MessageBox.Show("Item Number invalid.", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
         End If
         Dim results As Boolean
         Dim dtlocation As New DataTable("nodata")
         Dim wcf As ICompany = ChannelFactoryC.CreateChannel
         ' The trailing 0 is passed as it stands. Any returned row means this item, location and
         ' warehouse combination already exists, so the insert is skipped and the channel is
         ' closed before leaving.
         dtlocation = wcf.ItemLocationVerify(m_itemno, cmbNewLocation.Text, CInt(cmbWarehouseIndex.SelectedValue), 0, My.Settings.UserID, m_UserS)
         If dtlocation.Rows.Count > 0 Then
            MessageBox.Show("The item-location is already loaded.", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Dim wcpClose As ICommunicationObject = wcf
            wcpClose.Close()
            Exit Sub
         End If
         ' The channel opened above is only used for the verify call. It stays open during the
         ' insert and is closed after it returns, whatever the result.
         results = InsertNewLocationRecord(CInt(cmbWarehouseIndex.SelectedValue), m_itemno, cmbNewLocation.Text, CInt(cmbLocationType.SelectedValue), 0, 0)
         Dim wcpClose2 As ICommunicationObject = wcf
         wcpClose2.Close()
         If results = False Then
            txtCaptionText.Text = StringsE.TrnFailedAtServer
            Exit Sub
         End If
         ' The silo list is reloaded only after a successful insert, so the new location shows up
         ' with its server-side values.
         Call loadSilo()
         txtCaptionText.Text = Strings1.RecordSaved(m_itemno & "  -  " & cmbNewLocation.Text)
      Catch ex As Exception
         Call WriteMsg(StringsE.UnableToSaveRecord(Me.Title), ex, False)
      End Try
   End Sub
   Private Sub cmbLocationType_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
      ' Marks the event handled so the combo's selection change does not bubble to handlers
      ' further up the tree.
      e.Handled = True
   End Sub
   Private Sub Click_DeleteWarehouseRecord(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
      ' select item and proceed
      Dim btn As Button = CType(e.Source, Button)
      ' The button lives inside a list row. Selecting that row makes lvLocations.SelectedIndex
      ' point at the clicked record, because the delete routine reads the row by that index. A
      ' click outside any row leaves the current selection unchanged.
      Dim item As ListViewItem = TryCast(ItemsControl.ContainerFromElement(lvLocations, btn), ListViewItem)
      If item IsNot Nothing Then
         item.IsSelected = True
      End If
      Call deleteItemWarehouseLocation()
   End Sub
   Private Sub Click_UpdateWarehouseRecord(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
      Dim btn As Button = CType(e.Source, Button)
      Dim item As ListViewItem = TryCast(ItemsControl.ContainerFromElement(lvLocations, btn), ListViewItem)
      If item IsNot Nothing Then
         item.IsSelected = True
      End If
      Try
         ' The index is used directly as a dtSilo row number. For example, the third visible row
         ' (index 2) sends dtSilo.Rows(2)'s LocationID, Location and LocationTypeID.
         Dim ix As Integer = lvLocations.SelectedIndex()
         If (ix < 0) Then Exit Sub
         Dim results As Long
         Me.Cursor = Cursors.Wait
         Dim wcf As ICompany = ChannelFactoryC.CreateChannel
         ' The row's current values, including any edits made through the list, are sent with the
         ' update action. A zero result means the server rejected it.
         results = wcf.ItemLocationUpdate(CInt(dtSilo.Rows(ix)("LocationID")), CStr(dtSilo.Rows(ix)("Location")), CInt(dtSilo.Rows(ix)("LocationTypeID")), DocumentEnums.UpdateAction.update, My.Settings.UserID, m_UserS)
         Dim wcpClose As ICommunicationObject = wcf
         wcpClose.Close()
         'writes back data to dttable
         If results = 0 Then
            txtCaptionText.Text = StringsE.TrnFailedAtServer
            Me.Cursor = Cursors.Arrow
            Exit Sub
         End If
         ' Commits the local edits only after the server confirms them, so the table's row states
         ' match what was saved.
         dtSilo.AcceptChanges()
         txtCaptionText.Text = Strings1.RecordUpdated()
         Me.Cursor = Cursors.Arrow
      Catch ex As Exception
         Call WriteMsg(StringsE.UnableToUpdateRecord(Me.Title), ex, False)
      End Try
   End Sub
   Private Sub deleteItemWarehouseLocation()
      ' MsgBox returns the OK result, whose value is 1, so a string "1" passes the msg = 1 test
      ' below and Cancel skips everything.
      Dim msg As String = MsgBox("Delete record ? ", MsgBoxStyle.OkCancel, Me.Title)
      If msg = 1 Then
         Try
            Dim ix As Integer = lvLocations.SelectedIndex()
            If (ix < 0) Then Exit Sub
            Dim results As Long
            Dim sLoc As String = dtSilo.Rows(ix)("Location")

            ' A location that still holds stock cannot be deleted. Any Stock value above zero
            ' stops the delete before the server is called.
            If dtSilo.Rows(ix)("Stock") > 0 Then
               MessageBox.Show("Stock at this location must be removed first", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
               Exit Sub
            End If

            Me.Cursor = Cursors.Wait
            Dim wcf As ICompany = ChannelFactoryC.CreateChannel
            ' Only the LocationID matters for a delete, so an empty location name and type 0 are
            ' sent with the delete action.
            results = wcf.ItemLocationUpdate(CInt(dtSilo.Rows(ix)("LocationID")), "", 0, DocumentEnums.UpdateAction.delete, My.Settings.UserID, m_UserS)
            Dim wcpClose As ICommunicationObject = wcf
            wcpClose.Close()
            'writes back data to dttable
            If results = 0 Then
               txtCaptionText.Text = StringsE.TrnFailedAtServer
               Me.Cursor = Cursors.Arrow
               Exit Sub
            End If
            ' The row is removed and committed locally only after the server reports success. This
            ' keeps dtSilo and the list in step with the database.
            dtSilo.Rows(ix).Delete()
            dtSilo.AcceptChanges()
            txtCaptionText.Text = Strings1.RecordDeleted
            Me.Cursor = Cursors.Arrow
         Catch ex As Exception
            Call WriteMsg(StringsE.UnableToDelete(Me.Title), ex, False)
         End Try
      End If
   End Sub
   Private Sub btnWhereUsed_Click(sender As Object, e As RoutedEventArgs)
      ' Opens the where-used page for the item code currently shown in txtSelectedItem.
      Dim ns As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
      Dim obj As New WhereUsedPage(txtSelectedItem.Text)
      ns.Navigate(obj)
   End Sub
   Private Sub btnRemoveReservedStock_Click(sender As Object, e As RoutedEventArgs)
      Try
         Dim reserved As Int32
         For i As Int32 = 0 To dtSilo.Rows.Count - 1
            ' Scans the rows for the first non-zero Reserved value. With Reserved values 0, 3, 5,
            ' the loop stops at 3. The value only decides whether there is anything to remove.
            If dtSilo.Rows(i)("Reserved") <> 0 Then
               reserved = CInt(dtSilo.Rows(i)("Reserved"))
               Exit For
            End If
         Next
         If reserved = 0 Then
            MessageBox.Show("No reserved stock found", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
         End If
         ' KeepAlive False means going back from the report builds a fresh page, so it will not
         ' show the reserved quantities from before the removal.
         KeepAlive = False
         Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
         Dim obj As New RptNoDatesPage(ReportEnums.RptNoDates.item_reserve_remove, m_itemno, 0)
         ns.Navigate(obj)
      Catch ex As Exception
         Dim msg As String = Me.Title & "  Error - unable to removed reserved stock "
         Call WriteMsg(msg, ex, False)
      End Try
   End Sub
   Private Sub lnkPickRecords_Click(sender As Object, e As RoutedEventArgs)
      ' Opens the pick records report for the current item, and a new page instance is built when
      ' the user comes back.
      KeepAlive = False
      Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
      Dim obj As New RptNoDatesPage(ReportEnums.RptNoDates.item_pick_records, m_itemno, 0)
      ns.Navigate(obj)
   End Sub
   Private Sub btnSerialNos_Click(sender As Object, e As RoutedEventArgs)
      Dim ix As Integer = lvLocations.SelectedIndex()
      Dim sLoc As String = ""
      Dim lgLoc As Integer
      Dim sWhse As String = ""
      ' With no row selected, the dialog gets location ID 0 and empty warehouse and location
      ' names, so it opens without a location filter from this page.
      If ix >= 0 Then
         lgLoc = dtSilo.Rows(ix)("LocationID")
         sLoc = dtSilo.Rows(ix)("Location")
         sWhse = dtSilo.Rows(ix)("Warehouse")
      End If
      Dim obj As New inv_serial_locations_dlg(m_itemno, txtSelectedItemDesc.Text, lgLoc, sWhse, sLoc, 0, False)
      ' Centres the dialog on the primary screen. On a 1080-pixel-high screen, a 400-pixel dialog
      ' gets Top = (1080 - 400) / 2 = 340.
      obj.Top = (SystemParameters.PrimaryScreenHeight - obj.Height) / 2
      obj.Left = (SystemParameters.PrimaryScreenWidth - obj.Width) / 2
      obj.ShowDialog()
   End Sub
   Private Sub lnkItemSerialActivity_Click(sender As Object, e As RoutedEventArgs)
      Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
      Dim obj As New ReportPage(ReportEnums.ReportKind.serial_activity, 0, m_itemno)
      ns.Navigate(obj)
   End Sub
   Private Sub lnkCurrentSupplierModify_Click(sender As Object, e As Input.MouseButtonEventArgs)
      Dim obj As New su_item_altvnd_dlg(txtSelectedItem.Text, 0)
      obj.Top = (SystemParameters.PrimaryScreenHeight - obj.Height) / 2
      obj.Left = (SystemParameters.PrimaryScreenWidth - obj.Width) / 2
      obj.ShowDialog()
      ' The source fields change only when the dialog was confirmed and the chosen supplier is
      ' flagged as default. A non-default supplier change leaves the displayed source as it was.
      If obj.DialogResult = True AndAlso obj.isDefault Then
         txtSource.Tag = obj.AccountID
         txtSource.Text = obj.AccountName
         ' The unit price is shown with two decimals after the supplier's own currency symbol, not
         ' the app-wide symbol.
         txtUnitPricePurch.Text = obj.CurrencySymbol & obj.UnitPrice.ToString("N2")
         txtPOunit.Text = obj.Unit
      End If
   End Sub
   Private Sub lnkSalesPricesModify_Click(sender As Object, e As Input.MouseButtonEventArgs)
      Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
      ' KeepAlive True keeps this page instance, so coming back from the price page shows the same
      ' state without a reload.
      KeepAlive = True
      Dim obj As New ItemSalePricesPage(m_itemno, "sales")
      ns.Navigate(obj)
   End Sub
   Private Sub lnkItemBuildCostsModify_Click(sender As Object, e As Input.MouseButtonEventArgs)
      Dim sItem As String = txtSelectedItem.Text
      Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
      KeepAlive = True
      Dim obj As New ItemCostPage(sItem)
      ns.Navigate(obj)
   End Sub
   Private Sub lnkSimilar_Click(sender As Object, e As Input.MouseButtonEventArgs)
      Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
      KeepAlive = True
      Dim obj As New SimilarItemsPage(m_itemno)
      ns.Navigate(obj)
   End Sub
   Private Sub lnkItemUsage_Click(sender As Object, e As RoutedEventArgs)
      Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
      KeepAlive = True
      ' Opens the stock orders combo report for the current item and keeps this page alive for the
      ' return trip.
      Dim obj As New ReportComboPage(ReportEnums.RptCombo3.stockorders, m_itemno)
      ns.Navigate(obj)
   End Sub
   Private Sub cmbSimilarItems_SelectionChanged(sender As Object, e As RoutedEventArgs)
      ' Stops the selection change from bubbling to parent handlers such as the tab control.
      e.Handled = True
   End Sub
   Private Sub btnSaveFormChangesAdditionalDescription_Click(sender As Object, e As RoutedEventArgs)
      ' dsIndex has no tables until an item has been loaded. Until then the save does nothing.
      If dsIndex.Tables.Count = 0 Then Exit Sub
      Dim mlt As Decimal
      txtBuildLeadTime.Background = Brushes.White
      txtAvgInvValue.Background = Brushes.White
      Dim results As Int32
      Try

         ' Both fields must pass validation before anything is sent. A failed check writes the
         ' error text into the box itself, replacing the user's entry, so it has to be retyped.
         If isWholeNumber.valid(txtBuildLeadTime.Text) = False Then
            txtBuildLeadTime.Background = Brushes.Yellow
            txtBuildLeadTime.Text = "Lead must be a whole number"
            Exit Sub
         End If
         If verifyDecimal.valid(txtAvgInvValue.Text, mlt) = False Then
            txtAvgInvValue.Background = Brushes.Yellow
            txtAvgInvValue.Text = "Error  - Entry must be a value."
            Exit Sub
         End If
         Me.Cursor = Cursors.Wait
         Dim wcf As IOperations = globals2.ChannelFactoryOp.CreateChannel
         ' The lead time has already passed the whole-number check, so Convert.ToInt32 works on
         ' it. The checkboxes' nullable IsChecked values are passed as they are.
         results = wcf.ItemSourceDetailsUpdate(m_itemno, Convert.ToInt32(txtBuildLeadTime.Text), chkUpdateWhenOrderComplete.IsChecked, chkDiscontinued.IsChecked, txtManufacturer.Text, My.Settings.UserID, m_UserS)
         Dim wcpClose As ICommunicationObject = wcf
         wcpClose.Close()
         Me.Cursor = Cursors.Arrow
         If results = 0 Then
            txtCaptionText.Text = StringsE.TrnFailedAtServer
            Exit Sub
         End If
         txtCaptionText.Text = Strings1.RecordUpdated()
      Catch ex As Exception
         Call WriteMsg(StringsE.UnableToUpdateRecord(Me.Title), ex, False)
      End Try
   End Sub
   Private Sub btnUpdateAvgValue_Click(sender As Object, e As RoutedEventArgs)
      If dsIndex.Tables.Count = 0 Then Exit Sub
      Dim results As Int32
      ' MessageBox.Show's OK result has the value 1, so the msg = 1 comparison below lets only OK
      ' through.
      Dim msg As String = MessageBox.Show("Overwrite existing Value?", Me.Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
      If msg = 1 Then
         Try
            Dim mlt As Decimal
            If verifyDecimal.valid(txtAvgInvValue.Text, mlt) = False Then
               MessageBox.Show("Entry must be a value.", Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
               Exit Sub
            End If
            Me.Cursor = Cursors.Wait
            Dim wcf As IOperations = globals2.ChannelFactoryOp.CreateChannel
            ' mlt holds the decimal parsed by verifyDecimal.valid, and that value is what gets
            ' sent, not the raw text.
            results = wcf.ItemAvgInvValUpdate(m_itemno, mlt, My.Settings.UserID, m_UserS)
            Dim wcpClose As ICommunicationObject = wcf
            wcpClose.Close()
            Me.Cursor = Cursors.Arrow
            If results = 0 Then
               txtCaptionText.Text = StringsE.TrnFailedAtServer
               Exit Sub
            End If
            txtCaptionText.Text = Strings1.RecordUpdated()
         Catch ex As Exception
            Dim msg1 As String = Me.Title & " , Error  - unable to update inv avg unit value"
            Call WriteMsg(msg1, ex, False)
         End Try
      End If
   End Sub
   Private Sub readSourceDetails(dsSource As DataSet)
      Try
         ' Table 0 holds the purchase source row and table 1 holds the sale, fixed cost and
         ' similar-item summary. When table 0 has no rows, the fields are reset to blanks or
         ' zeros, and the checkboxes and sale unit keep their previous values.
         If dsSource.Tables.Count = 0 Then Exit Sub
         If dsSource.Tables(0).Rows.Count = 0 Then
            txtSource.Text = ""
            txtUnitPricePurch.Text = "0"
            txtBuildProcessID.Text = ""
            txtAvgInvValue.Text = "0"
            txtPOunit.Text = ""
            txtManufacturer.Text = ""
            txtFixedBuildCosts.Text = ""
            txtStandardSellingPrice.Text = "0"
            txtSimilarItems.Text = "0"
            txtBuildLeadTime.Text = "0"
            Exit Sub
         End If
         txtSource.Text = dsSource.Tables(0).Rows(0).Item("AccountName")
         ' The supplier's currency symbol is put in front of the price formatted with N2, so a
         ' UnitPrice of 12.5 shows as the symbol followed by 12.50.
         txtUnitPricePurch.Text = dsSource.Tables(0).Rows(0).Item("CurrencySymbol") + Convert.ToDecimal(dsSource.Tables(0).Rows(0).Item("UnitPrice")).ToString("N2")
         txtPOunit.Text = dsSource.Tables(0).Rows(0).Item("POUnit")
         txtBuildLeadTime.Text = dsSource.Tables(0).Rows(0).Item("LeadTimeB")
         chkUpdateWhenOrderComplete.IsChecked = dsSource.Tables(0).Rows(0).Item("ReSetCostsOnOrderComp")
         txtAvgInvValue.Text = (Convert.ToDecimal(dsSource.Tables(0).Rows(0).Item("AvgVal"))).ToString("N2")
         chkDiscontinued.IsChecked = dsSource.Tables(0).Rows(0).Item("Discontinued")
         txtManufacturer.Text = dsSource.Tables(0).Rows(0).Item("Manufacturer")
         ' Values from table 1 use the app-wide currency symbol. Table 1 must have a row here, or
         ' the exception is caught below and the remaining fields are left as they were.
         txtFixedBuildCosts.Text = My.Settings.CurrencySymbol & Convert.ToDecimal(dsSource.Tables(1).Rows(0).Item("OtherCostsFixed")).ToString("N2")
         txtSaleUnit.Text = dsSource.Tables(1).Rows(0).Item("SSPUM")
         txtStandardSellingPrice.Text = My.Settings.CurrencySymbol & Convert.ToDecimal(dsSource.Tables(1).Rows(0).Item("SSP")).ToString("N2")
         txtSimilarItems.Text = dsSource.Tables(1).Rows(0).Item("SimilarCount")
         txtCaptionText.Text = Strings1.RecordFound
      Catch ex As Exception
         Dim msg As String = Me.Title & " , Error  - unable to read source  "
         Call WriteMsg(msg, ex, False)
      End Try
   End Sub
   Private Sub loadSourceDetails()
      Dim ds As New DataSet
      Try
         Dim wcf As IOperations = ChannelFactoryOp.CreateChannel
         ' The returned DataSet is copied before the channel is closed, and the copy is handed to
         ' readSourceDetails for display.
         ds = wcf.ItemSourceDetailsLoad(m_itemno, My.Settings.UserID, m_UserS).Copy
         Dim wcpClose As ICommunicationObject = wcf
         wcpClose.Close()
         Call readSourceDetails(ds)
      Catch ex As Exception
         Call WriteMsg(StringsE.UnableToLoad(Me.Title, "Product Header"), ex, False)
      End Try
   End Sub
   Private Sub lnkUsage_Click(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
      Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
      KeepAlive = True
      ' Opens the same price page as the sales link, but in its stockorders mode.
      Dim obj As New ItemSalePricesPage(m_itemno, "stockorders")
      ns.Navigate(obj)
   End Sub
   Private Sub btnSaveProductionChanges_Click(sender As Object, e As RoutedEventArgs)
      If dsIndex.Tables.Count = 0 Then Exit Sub
      Try
         Dim results As Int32
         Me.Cursor = Cursors.Wait
         Dim wcf As IOperations = ChannelFactoryOp.CreateChannel
         ' The production notes, revision number and process ID are sent as entered, with no
         ' validation beyond the 2500-character cap applied while typing.
         results = wcf.ItemBuildDetailsUpdate(m_itemno, txtBuildDetails.Text, txtBuildRevisionNo.Text, txtBuildProcessID.Text, My.Settings.UserID, m_UserS)
         Dim wcpClose As ICommunicationObject = wcf
         wcpClose.Close()
         Me.Cursor = Cursors.Arrow
         If results = 0 Then
            txtCaptionText.Text = StringsE.TrnFailedAtServer
            Exit Sub
         End If
         txtCaptionText.Text = Strings1.RecordUpdated()
      Catch ex As Exception
         Call WriteMsg(StringsE.UnableToUpdateRecord(Me.Title), ex, False)
      End Try
   End Sub
   Private Sub readProduction(dt As DataTable)
      Try
         ' When the item has no build record, the fields are cleared and the caption still shows
         ' the record-found text.
         If dt.Rows.Count = 0 Then
            txtBuildProcessID.Text = ""
            txtBuildRevisionNo.Text = ""
            txtBuildDetails.Text = ""
            txtCaptionText.Text = Strings1.RecordFound
            Exit Sub
         End If
         txtBuildRevisionNo.Text = dt.Rows(0).Item("RevisionNo")
         txtBuildProcessID.Text = dt.Rows(0).Item("ProcessID")
         txtBuildDetails.Text = dt.Rows(0).Item("BuildInstr")
         ' The last-updated value is appended to the caption as it came from the table.
         txtCaptionText.Text = "Last Updated: " + dt.Rows(0).Item("LastUpdated")
      Catch ex As Exception
         Dim msg As String = Me.Title & " , Error  - unable to read Build / Buy data  "
         Call WriteMsg(msg, ex, False)
      End Try
   End Sub
   Private Sub loadBuildDetails()
      Try
         Dim dt As DataTable
         Dim wcf As IOperations = ChannelFactoryOp.CreateChannel
         ' The table is copied before the channel closes, then shown by readProduction.
         dt = wcf.ItemBuildDetailsLoad(m_itemno, My.Settings.UserID, m_UserS).Copy
         Dim wcpClose As ICommunicationObject = wcf
         wcpClose.Close()
         Call readProduction(dt)
      Catch ex As Exception
         Call WriteMsg(StringsE.UnableToLoad(Me.Title, "Product Header"), ex, False)
      End Try
   End Sub
   Private Sub txtBuildDetails_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
      ' The label counts down from 2500, so 2490 characters shows "Characters Remaining 10" and
      ' 2503 briefly shows -3.
      lblAdditionalDescription.Text = "Production Notes (Characters Remaining " & (2500 - txtBuildDetails.Text.Length).ToString() & ")"
      ' The length string is compared numerically with 2500. Over the limit, the text is cut back
      ' to 2500 and the caret moved to the end. That assignment raises TextChanged again, and at
      ' exactly 2500 neither branch runs, so the yellow background stays until the text drops
      ' below 2500.
      If (txtBuildDetails.Text.Length.ToString) > 2500 Then
         txtBuildDetails.ToolTip = "Too many characters"
         txtBuildDetails.Background = Brushes.Yellow
         txtBuildDetails.Text = txtBuildDetails.Text.Substring(0, 2500)
         txtBuildDetails.SelectionStart = 2500 'sets cursor to end
      ElseIf (txtBuildDetails.Text.Length.ToString) < 2500 Then
         txtBuildDetails.ToolTip = ""
         txtBuildDetails.Background = Brushes.White
      End If
   End Sub
   Private Sub DatePickerTransaction_SelectedDateChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)


      ' _initialized is 0 while chkMonthInterval_Click resets the date, and this guard stops that
      ' reset from triggering its own reload.
      If _initialized = 0 Then Return
      DatePickerTransaction.IsEnabled = True

      Dim t As TabItem
      t = tab1.SelectedItem
      ' Reloads whichever tab is selected, passing the tab's Name so loadPage knows which data to
      ' fetch.
      loadPage(t.Name)

      e.Handled = True
   End Sub
   Private Sub chkMonthInterval_Click(sender As Object, e As RoutedEventArgs)
      ' The guard is lowered first so the date changes below do not each reload the page.
      _initialized = 0
      Call setDateFormat1()
      Dim dt As Date = DatePickerTransaction.SelectedDate
      ' Clearing the date and setting it back makes the picker show the same date again in the
      ' format just set by setDateFormat1.
      DatePickerTransaction.SelectedDate = Nothing
      DatePickerTransaction.SelectedDate = dt
      _initialized = 1

      Dim t As TabItem
      t = tab1.SelectedItem
      ' With the guard back at 1, the current tab is reloaded once so its data matches the new
      ' month-interval setting.
      loadPage(t.Name)

   End Sub
End Class
