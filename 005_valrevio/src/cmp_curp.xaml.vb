' A WPF page for maintaining the company's trading currencies. loadCurrency fetches every currency
' from the ICompany service, shows the base currency only in the header and lists the others in
' dg1. loadRegionInfo builds a pick list of regions from the installed .NET cultures for adding
' new ones. Inserts, updates and deletes each go to the service first and change the local table
' only when the server reports success; each success sets m_update so the shared "Attributes"
' cache is flushed when the page unloads. Text comparison mode makes the <> test in loadRegionInfo
' ignore case.
Option Compare Text
Imports gartara
Imports mireto
Imports cs_functions
Imports pelrirex
Imports System.ServiceModel
Imports Microsoft.Practices.EnterpriseLibrary.Caching
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation

Public Class CurrencyPage
    ''' <summary>
    ''' Holds only the non-base currency rows and backs dg1 through its DefaultView. loadCurrency
    ''' replaces the whole table, so anything holding the old instance goes stale.
    ''' </summary>
    Private m_dtCurrency As New DataTable
    ''' <summary>
    ''' Backs cmbCodes. btnInsertNewRecord_Click reads Rows by the combo's SelectedIndex, which only
    ''' works while the view keeps the same order as Rows.
    ''' </summary>
    Private dtRegion As New DataTable
    ''' <summary>
    ''' Set after any successful server change; Page_UnLoaded reads it to decide whether to flush
    ''' the cache.
    ''' </summary>
    Private m_update As Boolean = False

    ''' <summary>
    ''' KeepAlive is set to True just before the page navigates to a report, so on return the
    ''' retained instance skips the reload and keeps its unsaved edits. The Navigating handler is
    ''' attached on every load and detached in Page_UnLoaded, so the two stay paired.
    ''' </summary>
    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If KeepAlive = False Then
            Try
                statBarSettings()
                loadRegionInfo()
                loadCurrency()
            Catch ex As Exception
                ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
            End Try
        End If

        ' Keeps the service the handler was attached to, so Page_UnLoaded detaches it from that
        ' same instance.
        m_navigationService = NavigationService
        AddHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating
    End Sub

    Private m_navigationService As NavigationService

    Private Sub NavigationService_Navigating(sender As Object, e As System.Windows.Navigation.NavigatingCancelEventArgs)
        ' Cancel in the unsaved-changes prompt keeps the user on this page; OK, or no pending
        ' edits, lets navigation go ahead.
        If HasUpdatedRow() = MessageBoxResult.Cancel Then
            e.Cancel = True
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Returns to the previous page when history exists; otherwise it falls back to a new
        ' DashboardPage.
        If NavigationService.CanGoBack = True Then
            NavigationService.GoBack()
        Else
            Dim navService As NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)

            Dim dest As New DashboardPage
            navService.Navigate(dest)
        End If
    End Sub

    ''' <summary>
    ''' Stops at the first row in Modified state and asks once. Rows saved or inserted through this
    ''' page are accepted straight away, so only unsaved grid edits trigger the prompt.
    ''' </summary>
    Private Function HasUpdatedRow() As MessageBoxResult
        Dim i As Integer = 0
        For i = 0 To m_dtCurrency.Rows.Count - 1
            Dim dr As DataRow = m_dtCurrency.Rows(i)
            If dr.RowState = DataRowState.Modified Then
                Return MessageBox.Show(Strings1.ChangesHaveNotBeenSavedl, Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
            End If
        Next

        Return MessageBoxResult.OK
    End Function

    Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub getHelpFile()
        Dim helpform As New ManualWindow(UserManual.HomePage, WindowTitle)
        helpform.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen

        helpform.Show()
    End Sub

    Private Sub statBarSettings()
        ' On first load this runs before loadCurrency, while m_dtCurrency is still the empty
        ' initial table. The count therefore reads 0 until loadCurrency overwrites both labels.
        If My.Settings.AccountID > 0 Then
            Me.txtAccountName.Text = "No Base Currency Found"
            Me.txtAccountName.ToolTip = "Base currency"
            Me.txtBalance.Text = "Trading currency records: " & Me.m_dtCurrency.Rows.Count.ToString
            Me.txtBalance.ToolTip = "Trading currency records"
        End If
    End Sub

    Private Sub btnRefresh_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        loadCurrency()
    End Sub

    Private Sub btnPrintDatatable_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        stdprint()
    End Sub

    Private Sub stdprint()
        Dim p As New PrintGrids
        ' Printing works on a copy of the table, so the bound grid data is left as it is.
        p.SourceTable = m_dtCurrency.Copy
        p.PrintDatatable(Title, txtAccountName.Text, txtBalance.Text, "", False, True)
    End Sub

    Private Sub btnExcelDatatable_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        stdexcel()
    End Sub

    Private Sub stdexcel()
        Dim e As New ExcelPrintData
        e.CopyToExcel(m_dtCurrency, "")
    End Sub

    Private Sub btnCopyToClipBoard_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Selects every cell, copies it with column headers and then clears the selection. The
        ' grid stays in Extended selection mode afterwards.
        dg1.SelectionMode = DataGridSelectionMode.Extended
        dg1.SelectAllCells()
        dg1.ClipboardCopyMode = DataGridClipboardCopyMode.IncludeHeader
        ApplicationCommands.Copy.Execute(DBNull.Value, dg1)
        dg1.UnselectAll()
    End Sub

    Private Sub loadRegionInfo()
        Try
            dtRegion.Columns.Clear()
            dtRegion.Columns.Add("Combined", GetType(String))
            dtRegion.Columns.Add("Region", GetType(String))
            dtRegion.Columns.Add("Currency", GetType(String))
            dtRegion.Columns.Add("CurrencySymbol", GetType(String))

            Dim lastRegion As String = ""
            Dim ci As System.Globalization.CultureInfo
            ' Several specific cultures can map to one region. Only a region equal to the one just
            ' added is skipped, so duplicates that are not next to each other stay in the list.
            For Each ci In System.Globalization.CultureInfo.GetCultures(System.Globalization.CultureTypes.SpecificCultures)
                'Create a RegionInfo object
                Dim ri As New System.Globalization.RegionInfo(ci.Name)
                If lastRegion <> ri.EnglishName Then
                    Dim dr As DataRow = dtRegion.NewRow
                    dr("Region") = ri.EnglishName
                    dr("Currency") = ri.CurrencyEnglishName
                    dr("CurrencySymbol") = ri.CurrencySymbol
                    dr("Combined") = ri.EnglishName & "  " & ri.CurrencyEnglishName & "  " & ri.CurrencySymbol
                    dtRegion.Rows.Add(dr)

                    lastRegion = ri.EnglishName
                End If
            Next

            ' The sorted result replaces dtRegion, so the combo binds to the returned table rather
            ' than the one filled above.
            dtRegion = tableSort.SortTableColName(dtRegion, "Region", True, True)
            dtRegion.AcceptChanges()

            cmbCodes.DisplayMemberPath = "Combined"
            cmbCodes.ItemsSource = dtRegion.DefaultView
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title, "Regions"), ex, False)
        End Try
    End Sub

    Private Sub loadCurrency()
        Try

            Dim ds As New DataSet
            ' Each service call uses its own channel. Close runs on success; on failure Abort runs
            ' and the exception is rethrown to the outer Catch, which logs it.
            Dim currencyClient As gartara.ICompany = ChannelFactoryC.CreateChannel()
            Try
                ds = currencyClient.getCurrencies(My.Settings.UserID, m_UserS)
                CType(currencyClient, ICommunicationObject).Close()
            Catch
                CType(currencyClient, ICommunicationObject).Abort()
                Throw
            End Try

            ' Clone copies only the schema. The loop below imports every row except the base
            ' currency, so the grid shows trading currencies only.
            m_dtCurrency = ds.Tables(0).Clone

            For Each dr As DataRow In ds.Tables(0).Rows
                If Not dr.Item("BaseCurrency") Then m_dtCurrency.ImportRow(dr)
            Next

            m_dtCurrency.Columns("CurrencyID").ColumnMapping = MappingType.Hidden
            m_dtCurrency.Columns("BaseCurrency").ColumnMapping = MappingType.Hidden
            dg1.SelectedValuePath = "CurrencyID"
            dg1.ItemsSource = m_dtCurrency.DefaultView

            ' The header stays dark red with "No Base Currency" unless a base row exists. The
            ' first base row found supplies the text and stops the scan.
            Me.txtAccountName.Foreground = Brushes.DarkRed
            Me.txtAccountName.Text = "No Base Currency"
            For Each dr As DataRow In ds.Tables(0).Rows
                If dr.Item("BaseCurrency") Then
                    Me.txtAccountName.Text = dr.Item("RegionName") + " " + dr.Item("Currency") + " (" + dr.Item("CurrencySymbol") + ")"
                    Me.txtAccountName.Foreground = Brushes.Black
                    Exit For
                End If
            Next

            setTextPositionsPreview()
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title, "List"), ex, False)
        End Try
    End Sub

    Private Sub btnUpdateRecord_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        UpdateCurrency()
    End Sub

    Private Function UpdateCurrency() As Boolean
        Try
            ' Pushes any pending cell edit into the row before its values are read. With no
            ' selected row, drw is Nothing, the indexer throws and the Catch logs it.
            dg1.CommitEdit()

            Dim drw As DataRowView = dg1.SelectedItem
            If Not UserPermissions.CurrencySettingsUpdate Then Return False

            Dim id As Integer
            Dim currencyClient As gartara.ICompany = ChannelFactoryC.CreateChannel()
            Try
                ' Sends only the selected row's symbol and rate. Other modified rows stay Modified
                ' and still trigger the navigation prompt.
                id = currencyClient.CurrencyUpdate(dg1.SelectedValue, drw("CurrencySymbol"), drw("ConversionRate"), "update", My.Settings.UserID, m_UserS)
                CType(currencyClient, ICommunicationObject).Close()
            Catch
                CType(currencyClient, ICommunicationObject).Abort()
                Throw
            End Try

            ' The server returns 0 to signal failure. The row then stays Modified, so the user is
            ' still warned before leaving.
            If id = 0 Then
                lblCaptionText.Text = StringsE.TrnFailedAtServer
                Return False
            End If

            m_update = True
            ' LastUpdated is stamped locally before AcceptChanges, so the row shows the new time
            ' without counting as an unsaved edit.
            drw.Item("LastUpdated") = Now
            drw.Row.AcceptChanges()

            lblCaptionText.Text = Strings1.RecordUpdated(drw.Item("CurrencySymbol"))
            Return True
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(Me.Title), ex, False)
            Return False
        End Try
    End Function

    Private Sub setTextPositionsPreview()
        ' SelectedIndex is -1 with no selection, giving for example "Row 0 of 5" when five rows
        ' are listed.
        Dim i As Integer = dg1.SelectedIndex
        Me.lblPreviewRow.Text = "Row " + (i + 1).ToString + " of " + dg1.Items.Count.ToString

        Me.txtBalance.Text = "Trading currency records: " & Me.m_dtCurrency.Rows.Count.ToString
        lblCaptionText.Text = txtBalance.Text
    End Sub

    Private Sub btnPreviousPreview_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Moves up one row but never above the first one; the Next handler below stops at the
        ' last.
        If dg1.Items.Count > 0 AndAlso dg1.SelectedIndex >= 1 Then dg1.SelectedIndex -= 1
    End Sub

    Private Sub btnNextPreview_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If dg1.Items.Count > 0 AndAlso dg1.SelectedIndex < dg1.Items.Count - 1 Then dg1.SelectedIndex += 1
    End Sub

    Private Sub dg1_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        setTextPositionsPreview()
        ' Marks the routed event handled so it does not bubble on to parent selectors.
        e.Handled = True
    End Sub

    Private Sub btnDelete_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If dg1.SelectedIndex < 0 Then Exit Sub
        If Not UserPermissions.CurrencySettingsUpdate Then Exit Sub

        Dim drw As DataRowView = dg1.SelectedItem
        Dim q As String = drw("CurrencySymbol")
        ' The user confirms before the association check, so a currency still in use is refused
        ' only after they say OK.
        Dim p As String = MessageBox.Show("Delete currency? " & q, "Delete Record", MessageBoxButton.OKCancel, MessageBoxImage.Question)

        If p = MessageBoxResult.Cancel Then
            e.Handled = True
            Exit Sub
        End If

        ' Deletion is blocked while any supplier or customer uses the currency. For example, 2
        ' suppliers and 0 customers give 2, and the row is kept.
        Dim c As Integer = drw.Item("Suppliers") + drw.Item("Customers")
        If c > 0 Then
            MessageBox.Show("Customer / Supplier associations must be removed first", "Delete Record", MessageBoxButton.OK, MessageBoxImage.Information)
            e.Handled = True
            Exit Sub
        End If

        Dim CurrencyID As Integer = dg1.SelectedValue
        ' The local row is removed only after the server confirms the delete.
        If Not deleteRecord(CurrencyID) Then Exit Sub

        ' Delete followed by AcceptChanges removes the row from the table entirely rather than
        ' leaving it marked Deleted.
        drw.Row.Delete()
        drw.Row.AcceptChanges()
        m_update = True
        lblCaptionText.Text = Strings1.RecordDeleted(q)
    End Sub

    Private Function deleteRecord(ByVal CurrencyID As Integer) As Boolean
        Try
            Dim id As Integer
            Dim currencyClient As gartara.ICompany = ChannelFactoryC.CreateChannel()
            Try
                ' Deletion reuses CurrencyUpdate with the "delete" action, passing an empty symbol
                ' and a zero rate.
                id = currencyClient.CurrencyUpdate(CurrencyID, "", 0, "delete", My.Settings.UserID, m_UserS)
                CType(currencyClient, ICommunicationObject).Close()
            Catch
                CType(currencyClient, ICommunicationObject).Abort()
                Throw
            End Try

            ' 99 means deleted; 0 is an error and 49 a refusal for a currency still in use.
            If id <> 99 Then
                lblCaptionText.Text = StringsE.TrnFailedAtServer
                Return False
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToDelete(Me.Title), ex, False)
            Return False
        End Try

        Return True
    End Function

    Private Sub MouseUp_HyperLinkLastUpdated(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim sourceTextBlock As TextBlock = CType(e.Source, TextBlock)
        Dim navService As NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)

        ' Keeps this instance alive so that returning from the report does not reload the data.
        KeepAlive = True
        Dim drw As DataRowView = dg1.SelectedItem
        ' The report title and currency ID come from the selected row, not from the clicked text
        ' block.
        Dim dest As New RptNoDatesPage(ReportEnums.RptNoDates.CurrencyUpdates, drw("RegionName").ToString & "   " & drw("Currency").ToString & " (" & drw("CurrencySymbol").ToString & ")", dg1.SelectedValue)
        navService.Navigate(dest)
        ' Turns the link dark red after use.
        sourceTextBlock.Foreground = Brushes.DarkRed
    End Sub

    Private Sub MouseEnter_HyperLinkUnderline(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim sourceTextBlock As TextBlock = CType(e.Source, TextBlock)
        sourceTextBlock.TextDecorations = TextDecorations.Underline
    End Sub

    Private Sub MouseLeave_HyperLinkUnderline(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim sourceTextBlock As TextBlock = CType(e.Source, TextBlock)
        sourceTextBlock.TextDecorations = Nothing
    End Sub

    Private Sub MouseUp_HyperLinkSupplierList(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim sourceTextBlock As TextBlock = CType(e.Source, TextBlock)
        Dim navService As NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)

        KeepAlive = True
        Dim drw As DataRowView = dg1.SelectedItem
        ' Opens the same CurrencyLedgers report as the customer link, passing "PL" where that one
        ' passes "SL".
        Dim dest As New RptNoDatesPage(ReportEnums.RptNoDates.CurrencyLedgers, "PL", dg1.SelectedValue)
        navService.Navigate(dest)
        sourceTextBlock.Foreground = Brushes.DarkRed
    End Sub

    Private Sub MouseUp_HyperLinkCustomerList(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim sourceTextBlock As TextBlock = CType(e.Source, TextBlock)
        Dim navService As NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)

        KeepAlive = True
        Dim drw As DataRowView = dg1.SelectedItem
        Dim dest As New RptNoDatesPage(ReportEnums.RptNoDates.CurrencyLedgers, "SL", dg1.SelectedValue)
        navService.Navigate(dest)
        sourceTextBlock.Foreground = Brushes.DarkRed
    End Sub

    Private Sub btnInsertNewRecord_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Not UserPermissions.CurrencySettingsUpdate Then Exit Sub
        ' An AccountID of 0 blocks the insert with a message.
        If My.Settings.AccountID = 0 Then
            MessageBox.Show("Company must be defined", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        If cmbCodes.SelectedIndex < 0 Then
            MessageBox.Show("Currency must be selected", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        Dim idxRow As Integer = cmbCodes.SelectedIndex
        If idxRow < 0 Then Exit Sub

        ' Region is the duplicate key. A case-insensitive match against any loaded RegionName
        ' stops the insert, so adding France twice is refused.
        Dim rname As String = dtRegion.Rows(idxRow).Item("Region")

        Dim i As Integer
        For i = 0 To m_dtCurrency.Rows.Count - 1
            If String.Compare(rname, m_dtCurrency.Rows(i).Item("RegionName"), True) = 0 Then
                MessageBox.Show("Currency region already loaded.")
                Exit Sub
            End If
        Next

        Try
            Me.Cursor = Cursors.Wait

            Dim id As Integer
            Dim currencyClient As gartara.ICompany = ChannelFactoryC.CreateChannel()
            Try
                ' A new currency is never created as the base currency and starts at a conversion
                ' rate of 1.
                id = currencyClient.insertCurrency(rname, dtRegion.Rows(idxRow).Item("Currency"), dtRegion.Rows(idxRow).Item("CurrencySymbol"), False, 1, My.Settings.UserID, m_UserS)
                CType(currencyClient, ICommunicationObject).Close()
            Catch
                CType(currencyClient, ICommunicationObject).Abort()
                Throw
            End Try

            ' A positive id is the new CurrencyID. The local row is built to match, placed at the
            ' top of the grid and accepted so it does not count as an unsaved edit.
            If id > 0 Then
                Dim dr As DataRow = m_dtCurrency.NewRow
                dr.Item("RegionName") = rname
                dr.Item("CurrencyID") = id
                dr.Item("Currency") = dtRegion.Rows(idxRow).Item("Currency")
                dr.Item("CurrencySymbol") = dtRegion.Rows(idxRow).Item("CurrencySymbol")
                dr.Item("ConversionRate") = 1
                dr.Item("LastUpdated") = Now
                dr.Item("Suppliers") = 0
                dr.Item("Customers") = 0
                dr.Item("BaseCurrency") = False
                m_dtCurrency.Rows.InsertAt(dr, 0)
                dr.AcceptChanges()

                lblCaptionText.Text = Strings1.RecordSaved(dtRegion.Rows(idxRow).Item("Currency"))
                m_update = True
            Else
                lblCaptionText.Text = StringsE.TrnFailedAtServer
            End If

            ' The wait cursor is reset on success, on server failure and in the Catch.
            Me.Cursor = Cursors.Arrow
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(StringsE.UnableToAddRecord(Me.Title), ex, False)
        End Try
    End Sub

    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Detaches the handler added in Page_Loaded, so each load attaches it only once.
        RemoveHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating

        ' Clears every item in the "Attributes" cache manager only if this page changed any
        ' currency.
        If m_update Then
            Dim cmCurrency As CacheManager
            cmCurrency = CacheFactory.GetCacheManager("Attributes")
            cmCurrency.Flush()
        End If
    End Sub
End Class
