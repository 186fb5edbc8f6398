' Loads chart and contract data for an account page and handles the editing of contracts. Each
' chart loader first calls loadChartData. That call clears chart1 and refills the shared dtChart
' field from the accounts service. The loader then builds column series bound to
' dtChart.DefaultView. The two clipboard handlers reuse dtChart, or the chart as it is currently
' drawn. loadContracts fills dtContracts from the sales service. The three ways to add an item
' (Enter key, Go button, search dialog) all end in NewItemEntry, which adds a row to dtContracts
' only after the server confirms the insert. Option Compare Text makes string tests such as the
' Journal and rptype matches case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.DataVisualization
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Navigation
Imports gartara.serviceDataContracts


Partial Public Class AccountPage
    Inherits System.Windows.Controls.Page


    'uom is listed here so that we don;t have to load it at every catalog load.

#Region "paramo Chart Loads"

    ''' <summary>
    ''' Draws two column series from the same dtChart view, one from column Net and one from Net2,
    ''' and Journal picks their titles and colours. For example, "sjpj" gives blue Sales and green
    ''' Purchase columns. A journal that matches no case gets untitled series, and oSeries1 keeps
    ''' the default style.
    ''' </summary>
    Private Sub loadChart2JournalData(fromDate As DateTime, tillDate As DateTime, Journal As String)
        Try
            ' On False the chart has already been cleared or was never touched, so nothing stale
            ' is redrawn.
            If (Not loadChartData(fromDate, tillDate, Journal)) Then Exit Sub

            Dim oSeries2 As New Charting.ColumnSeries

            oSeries2.DataPointStyle = CType(Me.Resources("ColumnDataPointBlue"), Style)
            oSeries2.DependentValueBinding = New System.Windows.Data.Binding("Net")
            ' When the six-month box is ticked the service returns monthly rows, so the axis binds
            ' to Month; otherwise it returns daily rows and binds to Day.
            If chk6Months.IsChecked Then
                oSeries2.IndependentValueBinding = New System.Windows.Data.Binding("Month")
            Else
                oSeries2.IndependentValueBinding = New System.Windows.Data.Binding("Day")
            End If

            oSeries2.ItemsSource = dtChart.DefaultView


            ' The blue Net series is added before oSeries1, so it is drawn as the first series.
            chart1.Series.Add(oSeries2)

            Dim oSeries1 As New Charting.ColumnSeries
            oSeries1.DependentValueBinding = New System.Windows.Data.Binding("Net2")
            If chk6Months.IsChecked Then
                oSeries1.IndependentValueBinding = New System.Windows.Data.Binding("Month")
            Else
                oSeries1.IndependentValueBinding = New System.Windows.Data.Binding("Day")
            End If

            oSeries1.ItemsSource = dtChart.DefaultView

            Select Case Journal
                Case ("sjpj")
                    oSeries2.Title = "Sales Net (" + m_CurrencySymbol + ")"
                    oSeries1.Title = "Purchase Net (" + m_CurrencySymbol + ")"
                    oSeries1.DataPointStyle = CType(Me.Resources("ColumnDataPointGreen"), Style)
                Case ("sjcn")
                    oSeries2.Title = "Invoices Net (" + m_CurrencySymbol + ")"
                    oSeries1.Title = "Returns Net (" + m_CurrencySymbol + ")"
                    oSeries1.DataPointStyle = CType(Me.Resources("ColumnDataPointRed"), Style)
                Case ("pjdn")
                    oSeries2.Title = "Invoices Net (" + m_CurrencySymbol + ")"
                    oSeries1.Title = "Returns Net (" + m_CurrencySymbol + ")"
                    oSeries2.DataPointStyle = CType(Me.Resources("ColumnDataPointGreen"), Style)
                    oSeries1.DataPointStyle = CType(Me.Resources("ColumnDataPointRed"), Style)
            End Select

            chart1.Series.Add(oSeries1)

            ''Header 
            txtChartSubTitle.Text = fromDate.ToString("MMMM yyyy") + " to " + tillDate.ToString("MMMM yyyy")

        Catch ex As Exception
            ' Failures are logged and swallowed, so the chart may be left with only the series
            ' added so far.
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Title, "Chart Data"), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' chart custom data neeed to be opened tp avoid data being overwritten by coming from a reporting perid selection
    ''' </summary>
    Private Function loadChartData(fromDate As DateTime, tillDate As DateTime, Journal As String) As Boolean
        Try
            ' A zero _isReady means the page is not ready yet, and the function returns without
            ' clearing the chart or calling the service.
            If _isReady = 0 Then Return False

            Me.Cursor = Cursors.Wait

            ' Clearing happens before the service call, so a failed load leaves an empty chart
            ' rather than series bound to old data.
            chart1.Series.Clear()
            Dim oGLData As New glData

            oGLData.fromDate = fromDate
            oGLData.tillDate = tillDate

            Dim opfClient As gartara.IAccounts = ChannelFactoryA.CreateChannel
            Try
                ' The fourth argument is the inverse of the six-month box, so unticked means daily
                ' data, which matches the Day binding in the chart loaders.
                dtChart = opfClient.jrTrendsload(oGLData, Journal, m_accountID, Not chk6Months.IsChecked, My.Settings.UserID, m_UserS)
            Catch
                ' A failed call aborts the channel instead of closing it, then rethrows to the
                ' outer handler, which restores the cursor and logs.
                CType(opfClient, ServiceModel.IClientChannel).Abort()
                Throw
            End Try
            CType(opfClient, ServiceModel.IClientChannel).Close()

            Me.Cursor = Cursors.Arrow
            Return True
        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Title, "Chart Data"), ex, False)
            Return False
        End Try
    End Function

    Private Sub loadChartDataAgeing(rptype As String)
        Try
            ' Ageing ignores the date range and passes Now twice, and the report type alone
            ' selects the data.
            If Not loadChartData(Now, Now, rptype) Then Exit Sub

            ' "sj_age" and "pj_age" each draw one Total-by-Days series, in blue and green.
            ' "sjpj_age" draws separate Sales and Purchasing columns. Any other type loads data
            ' but adds no series, although the subtitle is still set.
            If rptype = "sj_age" Then
                Dim oSeries1 As New Charting.ColumnSeries
                oSeries1.Title = m_CurrencySymbol
                oSeries1.DataPointStyle = CType(Me.Resources("AgeingDataPointBlue"), Style)
                oSeries1.DependentValueBinding = New System.Windows.Data.Binding("Total")
                oSeries1.IndependentValueBinding = New System.Windows.Data.Binding("Days")
                oSeries1.ItemsSource = dtChart.DefaultView
                chart1.Series.Add(oSeries1)

            ElseIf rptype = "pj_age" Then
                Dim oSeries1 As New Charting.ColumnSeries

                oSeries1.Title = m_CurrencySymbol
                oSeries1.DataPointStyle = CType(Me.Resources("AgeingDataPointGreen"), Style)
                oSeries1.DependentValueBinding = New System.Windows.Data.Binding("Total")
                oSeries1.IndependentValueBinding = New System.Windows.Data.Binding("Days")
                oSeries1.ItemsSource = dtChart.DefaultView
                chart1.Series.Add(oSeries1)

            ElseIf rptype = "sjpj_age" Then
                Dim oSeriesSales As New Charting.ColumnSeries
                oSeriesSales.Title = "Sales (" + m_CurrencySymbol + ")"
                oSeriesSales.DataPointStyle = CType(Me.Resources("AgeingDataPointBlueSales"), Style)
                oSeriesSales.DependentValueBinding = New System.Windows.Data.Binding("Sales")
                oSeriesSales.IndependentValueBinding = New System.Windows.Data.Binding("Days")
                oSeriesSales.ItemsSource = dtChart.DefaultView
                chart1.Series.Add(oSeriesSales)

                Dim oSeriesPurchasing As New Charting.ColumnSeries
                oSeriesPurchasing.Title = "Purchasing (" + m_CurrencySymbol + ")"
                oSeriesPurchasing.DataPointStyle = CType(Me.Resources("AgeingDataPointGreenPurchasing"), Style)
                oSeriesPurchasing.DependentValueBinding = New System.Windows.Data.Binding("Purchasing")
                oSeriesPurchasing.IndependentValueBinding = New System.Windows.Data.Binding("Days")
                oSeriesPurchasing.ItemsSource = dtChart.DefaultView
                chart1.Series.Add(oSeriesPurchasing)
            End If


            ' The subtitle shows the print time in the configured display format, followed by the
            ' account name.
            txtChartSubTitle.Text = "Days Outstanding Invoiced Date     Printed: " + Now.ToString(settings.getDisplayDateformat()) + "   " + My.Settings.AccountName
        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Title, "Chart Ageing Invoices"), ex, False)
        End Try
    End Sub


    ''' <summary>
    ''' Copies the data behind the current chart, not the picture. The True passed to SetDataObject
    ''' keeps the text on the clipboard after the application exits.
    ''' </summary>
    Private Sub Click_chartDataCopyToClipBoard(sender As Object, e As RoutedEventArgs)
        Dim clpboardstring As String = TableToString(dtChart, True)
        Clipboard.SetDataObject(clpboardstring, True)
    End Sub

    Private Sub Click_chartCopyToClipBoard(sender As Object, e As RoutedEventArgs)
        ' The bitmap size is the chart's laid-out size truncated to whole pixels. At 96 DPI one
        ' device-independent unit maps to one pixel.
        Dim chartHeight As Integer = CInt(chart1.ActualHeight)
        Dim charWidth As Integer = CInt(chart1.ActualWidth)
        Dim myImage As New RenderTargetBitmap(charWidth, chartHeight, 96, 96, PixelFormats.Pbgra32)

        myImage.Render(chart1)
        Dim mydataObject As New DataObject()
        mydataObject.SetData(DataFormats.Bitmap, myImage, True)
        Clipboard.SetDataObject(mydataObject, True)
    End Sub
#End Region

    ''' <summary>
    ''' txtNext acts as the marker for the whole group of pager controls. If it already has the
    ''' requested visibility, the other four are assumed to match and nothing is set. The five
    ''' controls must therefore be shown or hidden together through this method.
    ''' </summary>
    Private Sub PageCountVisibility(visible As Boolean)
        If visible Then
            If txtNext.Visibility = Visibility.Visible Then
                Exit Sub
            End If
            txtPrevious.Visibility = Visibility.Visible
            lblCurrentPage.Visibility = Visibility.Visible
            lblOF.Visibility = Visibility.Visible
            lblPageCount.Visibility = Visibility.Visible
            txtNext.Visibility = Visibility.Visible
        Else
            If txtNext.Visibility = Visibility.Collapsed Then
                Exit Sub
            End If
            txtPrevious.Visibility = Visibility.Collapsed
            lblCurrentPage.Visibility = Visibility.Collapsed
            lblOF.Visibility = Visibility.Collapsed
            lblPageCount.Visibility = Visibility.Collapsed
            txtNext.Visibility = Visibility.Collapsed
        End If
    End Sub


    ''' <summary>
    ''' Treats the clicked text as an item number and opens its details page.
    ''' </summary>
    Private Sub MouseUp_HyperLinkItemNumber(sender As Object, e As Input.MouseButtonEventArgs)

        Dim clickedTextBlock As TextBlock = CType(e.Source, TextBlock)

        Dim currentNavigationService As NavigationService = NavigationService.GetNavigationService(Me)
        ' KeepAlive keeps this page instance in the navigation journal, so going back returns to
        ' the same state, including the dark red colour marking the visited link.
        KeepAlive = True
        currentNavigationService.Navigate(New ItemDetailsPage(clickedTextBlock.Text))
        clickedTextBlock.Foreground = Brushes.DarkRed
        Exit Sub

    End Sub

    Private Sub loadContracts()
        'sometimes the Components pages are created before the materials pages, force an uom load from cache 
        If _uomTable.Rows.Count = 0 Then _uomTable = Functions1.ItemUOM

        ' TransactionID and uomID are set to Hidden so that XML written from the table leaves them
        ' out. AcceptChanges makes the loaded rows an unchanged baseline.
        Try

            Dim oSales As gartara.ISales = ChannelFactoryS.CreateChannel
            dtContracts = oSales.ContractsLoad(m_accountID, m_Ledger, My.Settings.UserID, m_UserS)
            CType(oSales, ServiceModel.IClientChannel).Close()

            dtContracts.Columns("TransactionID").ColumnMapping = MappingType.Hidden
            dtContracts.Columns("uomID").ColumnMapping = MappingType.Hidden
            dtContracts.AcceptChanges()

        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Title, "Contracts"), ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Only sets the status text and stops the click from bubbling further.
    ''' </summary>
    Private Sub chkDefault_Click(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        txtRowCount.Text = pelrirex.Strings1.RecordUpdated
    End Sub

    ''' <summary>
    ''' Marks the selection change handled so that it does not bubble on to enclosing selector
    ''' controls.
    ''' </summary>
    Private Sub dgCatalog_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Same as the grid handler: the combo's selection change is stopped from bubbling to parent
    ''' selectors.
    ''' </summary>
    Private Sub cmbUnitSelectionRequired_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        e.Handled = True
    End Sub

    Private Sub txtNewItem_Keydown(sender As Object, e As Input.KeyEventArgs)
        ' In WPF Key.Return and Key.Enter are the same value, so this tests only for the Enter
        ' key.
        If e.Key = Input.Key.Enter Or e.Key = Input.Key.Return Or e.Key = Input.Key.Return Then
            Dim dtItem As New DataTable

            dtItem = Functions1.ItemSearch(txtNewItem.Text).Copy

            ' An item is added only when the search finds exactly one match. Zero or several
            ' matches turn the box yellow and keep the text so the user can refine it.
            If dtItem.Rows.Count = 1 Then
                NewItemEntry(CStr(dtItem.Rows(0).Item("ItemNumber")), CStr(dtItem.Rows(0).Item("ItemDesc")), CInt(dtItem.Rows(0).Item("uomID")))
                txtNewItem.Background = Brushes.White
                txtNewItem.Text = ""
            Else
                txtNewItem.Background = Brushes.Yellow
            End If
            txtNewItem.Focus()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' The button version of the Enter-key search, with the same one-match rule and feedback.
    ''' </summary>
    Private Sub btnGoItemAdd_Click(sender As Object, e As RoutedEventArgs)
        Dim dtItem As New DataTable

        dtItem = Functions1.ItemSearch(txtNewItem.Text).Copy


        If dtItem.Rows.Count = 1 Then
            NewItemEntry(CStr(dtItem.Rows(0).Item("ItemNumber")), CStr(dtItem.Rows(0).Item("ItemDesc")), CInt(dtItem.Rows(0).Item("uomID")))
            txtNewItem.Background = Brushes.White
            txtNewItem.Text = ""
        Else
            txtNewItem.Background = Brushes.Yellow
        End If
        txtNewItem.Focus()
    End Sub

    ''' <summary>
    ''' The search dialog returns an item number and description, and ItemHeader is queried only to
    ''' get the item's uomID from its first row.
    ''' </summary>
    Private Sub btnViewAdditionalSearch_Click(sender As Object, e As RoutedEventArgs)

        Dim newForm As New frmInvSearch1
        newForm.ShowDialog()

        If newForm.DialogResult = Forms.DialogResult.OK Then
            Dim dtItem As New DataTable
            dtItem = Functions1.ItemHeader(newForm.findItem, False).Copy
            NewItemEntry(newForm.findItem, newForm.ItemDesc, CInt(dtItem.Rows(0).Item("uomID")))
        End If
        'clean up 
        newForm.Dispose()
    End Sub

    'new item added to the contracts table
    Private Sub NewItemEntry(itemno As String, itemdesc As String, itemuomID As Integer)
        ' The row is built in a clone of dtContracts, so the visible table changes only after the
        ' server accepts the insert.
        Try

            ' An empty item number adds nothing and makes no service call.
            If itemno = "" Then Exit Sub

            Dim dtTrn As New DataTable
            dtTrn = dtContracts.Clone
            Dim nRow As DataRow

            nRow = dtTrn.NewRow

            nRow("ContractNo") = ""
            ' On the "SL" ledger the blank ContractNo is flagged with a column error so the grid
            ' prompts for it. Other ledgers also set DefaultContract to 0.
            If m_Ledger = "SL" Then
                nRow.SetColumnError("ContractNo", "Contract No not specified")
            End If
            nRow("ItemNumber") = itemno
            nRow("Description") = itemdesc
            nRow("UnitPrice") = "0"
            nRow("MinQuantity") = 1
            nRow("LeadTime") = 2
            ' -1 marks the row as not yet saved until the server returns its real ID.
            nRow("TransactionID") = -1
            nRow("LastUpdated") = Now
            If m_Ledger = "SL" Then
                nRow("uomID") = itemuomID
            Else
                nRow("DefaultContract") = 0
                nRow("uomID") = itemuomID
            End If

            dtTrn.Rows.Add(nRow)
            dtTrn.AcceptChanges()

            Try

                Dim oContract As gartara.ISales = ChannelFactoryS.CreateChannel
                Dim inserted As Integer = oContract.ContractsInsert(dtTrn, m_Ledger, m_accountID, My.Settings.UserID, m_UserS)
                CType(oContract, ServiceModel.IClientChannel).Close()

                ' ContractsInsert returns the new TransactionID. Zero means the server refused,
                ' and the local table is left unchanged.
                If inserted = 0 Then
                    txtRowCount.Text = pelrirex.StringsE.TrnFailedAtServer
                    Exit Sub
                End If
                ' dtTrn.Rows(0) is nRow itself, so the ID set here is what the copy loop below
                ' puts into the new row.
                dtTrn.Rows(0).Item("TransactionID") = inserted
                Dim R As DataRow = dtContracts.NewRow
                Dim i As Integer

                ' Copying by index works because dtTrn is a clone of dtContracts with the same
                ' column order.
                For i = 0 To R.ItemArray.Count - 1
                    R(i) = nRow(i)
                Next i
                ' Column errors are not part of ItemArray, so the ContractNo warning has to be
                ' copied on its own.
                R.SetColumnError("ContractNo", nRow.GetColumnError("ContractNo"))

                ' InsertAt 0 puts the new contract at the top of the list, and AcceptChanges keeps
                ' it from counting as a pending change.
                dtContracts.Rows.InsertAt(R, 0)
                dtContracts.AcceptChanges()
                setCatalogContent(True, False)
                txtRowCount.Text = pelrirex.Strings1.RecordSaved
            Catch ex As Exception
                ErrorLog.WriteMsg(pelrirex.StringsE.UnableToSaveRecord(Title), ex, False)
            End Try

        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToAddRecord(Title), ex, False)
        End Try

    End Sub

    Private Sub btnDeleteAllPrices_Click(sender As Object, e As RoutedEventArgs)
        Dim cResult As String
        ' MessageBoxResult.OK is 1 and Cancel is 2. Converting the result to a number and then to
        ' a string lets it be compared with vbOK, which is 1.
        cResult = CStr(CInt(MessageBox.Show("Delete all existing contracts?", Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)))
        'cResult = 1 ok
        'cresult = 2 cancel
        If cResult = vbOK Then

            Try
                Me.Cursor = Cursors.Wait
                Dim success As Integer
                Dim oContract As gartara.ISales = ChannelFactoryS.CreateChannel
                ' A "delete" action with zeroed item fields is the request sent to remove every
                ' contract for this account and ledger.
                success = oContract.ContractUpdate(0, m_accountID, "", 0, 0, 0, False, m_Ledger, 0, "delete", My.Settings.UserID, m_UserS)
                CType(oContract, ServiceModel.IClientChannel).Close()

                If success = 0 Then
                    txtRowCount.Text = pelrirex.StringsE.TrnFailedAtServer
                    Me.Cursor = Cursors.Arrow
                    Exit Sub
                End If
                ' Clear empties the local rows without recording deletions, so the table matches
                ' the server after a successful delete.
                dtContracts.Clear()
                txtRowCount.Text = "All contracts deleted"
                Me.Cursor = Cursors.Arrow
            Catch ex As Exception
                Me.Cursor = Cursors.Arrow
                Dim newS As String = Me.Title + " , Error  - unable to delete all records. "
                ErrorLog.WriteMsg(newS, ex, False)
            End Try
        End If

    End Sub
End Class
