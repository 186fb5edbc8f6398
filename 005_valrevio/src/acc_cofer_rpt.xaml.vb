' Shows a paged report of bank and credit-card transactions from the accounts service, for one
' day, one month or a range picked in a dialog, under one of seven report filters. Page_Loaded
' restores the filter and day/month mode from the registry and calls loadPage. loadPage fetches
' rows into dtRecords, which splits the signed Value into PaidIn and PaidOut text columns;
' setTotals then writes the caption totals and drops whichever column the filter hides; setContent
' then draws one 15-row page into dg1. The lf flag blocks loadPage while settings or the date
' picker are being changed in code. The two link handlers set KeepAlive so that coming back skips
' the reload, and Unloaded saves the settings.
Option Compare Text

Imports gartara
Imports System.ServiceModel
Imports System.Windows.Markup.XamlReader
Imports Microsoft.Win32
Imports valrevio.globals1
Imports valrevio.globals4
Imports mireto
Imports mireto.Strings2
Imports valrevio.globals2
Imports pelrirex.Strings1
Imports pelrirex.StringsE
Imports System.IO
Imports System.Uri
Imports System.Windows.Markup
Imports valrevio.globals
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation

Public Class BankTransactionPage

    Inherits Page

    ''' <summary>
    ''' lf is the load gate: while it is 0, loadPage and the date-change handler return at once, so
    ''' control events raised while the page changes its own controls do not start a fetch.
    ''' </summary>
    Dim lp, pc, lf As Integer
    ''' <summary>
    ''' dtRecords is the current report table. The grid, totals, sorting, clipboard, print and Excel
    ''' export all read it, and the account links store row indexes into it.
    ''' </summary>
    Dim dtRecords As New DataTable
    Dim fromDate As Date = Now()
    Dim tillDate As Date = Now()
    ''' <summary>
    ''' pagerowstartcount is the zero-based index of the first row on the shown page. setBody draws
    ''' rows from it up to, but not including, pagerowendcount.
    ''' </summary>
    Dim pagerowstartcount As Integer
    Dim pagerowendcount As Integer
    ''' <summary>
    ''' rowspan is the number of rows per page. It is used for page stepping, for the page-number
    ''' box and for the jump to the last page.
    ''' </summary>
    Dim rowspan As Integer = 15

    ''' <summary>
    ''' Runs each time the page is loaded, including when the user navigates back to it.
    ''' </summary>
    Sub Page_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
        ' KeepAlive is set before following an account or journal link. A page kept alive in that
        ' way returns with its table and page position intact instead of fetching again.
        If Me.KeepAlive = True Then Exit Sub
        ' lf is held at 0 here, so setting the filter index and the date picker below does not
        ' start a load through their change events. The single loadPage call at the end does the
        ' fetch.
        lf = 0
        Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
        If key IsNot Nothing Then
            ' saveIndexes stores these values as the strings "True"/"False" and the index as text.
            ' Convert turns them back, and the default 0 gives False and the first filter.
            Me.chkMonthInterval.IsChecked = Convert.ToBoolean(key.GetValue("month", 0))
            cmbMainFilter.SelectedIndex = Convert.ToInt32(key.GetValue("filter", 0))
            key.Close()
        End If
        statBarSettings()
        setDateFormat()
        DatePickerTransaction.SelectedDate = Now()
        lf = 1
        loadPage()
    End Sub

    Private Sub statBarSettings()
    End Sub

    '
    '  help file
    '
    Private Sub btnHelp_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub

    Private Sub getHelpFile()
        ' Opens the manual at the bank section, centred on screen, as a modeless window.
        Dim y As New ManualWindow(UserManual.BankIndex, Me.WindowTitle)
        y.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
        y.Show()
    End Sub

    Private Sub btnOK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        ' Returns to the previous page when there is history; otherwise opens a new dashboard
        ' page.
        If Me.NavigationService.CanGoBack = True Then
            Me.NavigationService.GoBack()
        Else
            Dim ns As NavigationService = NavigationService.GetNavigationService(Me)
            Dim uri As New DashboardPage
            ns.Navigate(uri)
        End If
    End Sub

    Private Sub btnCopyToClipBoard_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' The table is copied as text. Passing True to SetDataObject keeps the data on the
        ' clipboard after the application exits.
        Clipboard.SetDataObject(Strings2.TableToString(dtRecords, True), True)
    End Sub

    Private Sub btnPrintDatatable_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        stdprint()
    End Sub

    Private Sub stdprint()
        Dim pd As New PrintGrids
        ' The printer receives a copy, so nothing it does to its table reaches dtRecords.
        pd.SourceTable = dtRecords.Copy
        ' The title line joins the interval caption and the record count; the filter text and the
        ' totals caption are passed alongside it.
        pd.PrintDatatable(Me.Title, cmbMainFilter.Text, txtCaptionText.Text, pelrirex.Strings1.DateInterval(txtInterval.Text) & "   " & RecordsFound(dtRecords.Rows.Count), True, True, 5, 2)
    End Sub

    Private Sub btnExcelDatatable_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        stdexcel()

    End Sub

    Private Sub stdexcel()
        Dim pe As New ExcelPrintData
        pe.CopyToExcel(dtRecords, "")

    End Sub

    '
    ' general routines
    '
#Region "Mouse Move"

    ''' <summary>
    ''' Underlines the text block that raised the event while the mouse is over it; the leave
    ''' handler below removes the underline.
    ''' </summary>
    Private Sub MouseEnter_HyperLinkUnderline(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim txtblock As Controls.TextBlock = e.Source
        txtblock.TextDecorations = TextDecorations.Underline
    End Sub

    Private Sub MouseLeave_HyperLinkUnderline(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim txtblock As Controls.TextBlock = e.Source
        txtblock.TextDecorations = Nothing
    End Sub

    ''' <summary>
    ''' Jumps to the page number typed into the box when Enter is pressed. Non-numeric text and an
    ''' empty table are ignored.
    ''' </summary>
    Private Sub lblCurrentPage_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)

        If e.Key = Key.Return Or e.Key = Key.Enter Or e.Key = Key.Enter Then
            If isWholeNumber.valid(lblCurrentPage.Text) Then
                If dtRecords.Rows.Count = 0 Then Exit Sub
                Dim t As Integer = CInt(lblCurrentPage.Text)
                ' A page past the end is clamped to the last page. For example, 40 rows at 15 per
                ' page gives Ceiling(40/15) = 3 pages, so typing 5 becomes 3.
                If t > Math.Ceiling(dtRecords.Rows.Count / rowspan) Then
                    t = Math.Ceiling(dtRecords.Rows.Count / rowspan)
                End If
                ' Converts the one-based page number to a start row. For example, page 3 becomes t
                ' = 2, so the start row is 15 * 2 = 30.
                t -= 1
                Me.pagerowstartcount = rowspan * (t)
                ' Nothing converts to False here, so the start row just set is kept rather than
                ' reset to 0.
                setContent(Nothing)
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves to the last page. With 40 rows the start row is (3 - 1) * 15 = 30. With no rows it
    ''' becomes -15, and setBody then draws no body.
    ''' </summary>
    Private Sub MouseUp_NavEndPage(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim QuotientValue As Integer = CInt(Math.Ceiling(dtRecords.Rows.Count / rowspan).ToString)
        QuotientValue -= 1
        pagerowstartcount = CInt(rowspan * (QuotientValue))
        setContent(False)
        e.Handled = True
    End Sub

#End Region

#Region "set layout and body"

    ''' <summary>
    ''' Rebuilds the grid for the current page: the page controls first, then column sizes, headers,
    ''' a separator rule in row 1, and finally the body rows.
    ''' </summary>
    Private Sub setContent(ByVal resetPageCount As Boolean)

        If resetPageCount = True Then
            Me.pagerowstartcount = 0
            Me.pagerowendcount = 0
        End If
        ' setBody reads pagerowendcount after this call to know where the page ends.
        RGrid.SetUpContentGrid(dg1, rowspan, Me.pagerowstartcount,
                                                pagerowendcount, dtRecords.Rows.Count,
                                                txtRowCount, lblCurrentPage, lblPageCount,
                                                hypNext, hypPrevious)

        Dim counter, columnoffset As Integer
        columnoffset = 2
        ' With columnoffset 2 the loop stops one column short of the end, so the table's last
        ' column is never drawn. getBankTransactionsAllAccountsDB inserts PaidIn and PaidOut ahead
        ' of that column, so it stays last.
        For e = 0 To dtRecords.Columns.Count - columnoffset
            counter += 1
            Dim colDefinition As New ColumnDefinition()
            If dtRecords.Columns(e).ColumnName = "Name" Then
                colDefinition.Width = New GridLength(1, GridUnitType.Auto)
                colDefinition.MinWidth = 110
                dg1.ColumnDefinitions.Add(colDefinition)
            ElseIf dtRecords.Columns(e).ColumnName = "Description" Then
                colDefinition.Width = New GridLength(1, GridUnitType.Star)
                dg1.ColumnDefinitions.Add(colDefinition)
            ElseIf dtRecords.Columns(e).ColumnName = "Narrative" Then
                colDefinition.Width = New GridLength(1, GridUnitType.Auto)
                colDefinition.MinWidth = 110
                dg1.ColumnDefinitions.Add(colDefinition)
            ElseIf dtRecords.Columns(e).ColumnName = "PaidIn" Then
                colDefinition.Width = New GridLength(1, GridUnitType.Auto)
                colDefinition.MinWidth = 105
                dg1.ColumnDefinitions.Add(colDefinition)
            ElseIf dtRecords.Columns(e).ColumnName = "PaidOut" Then
                colDefinition.Width = New GridLength(1, GridUnitType.Auto)
                colDefinition.MinWidth = 105
                dg1.ColumnDefinitions.Add(colDefinition)
            ElseIf dtRecords.Columns(e).ColumnName = "Type" Then
                colDefinition.Width = New GridLength(1, GridUnitType.Auto)
                colDefinition.MinWidth = 50
                dg1.ColumnDefinitions.Add(colDefinition)
            Else
                colDefinition.Width = New GridLength(1, GridUnitType.Auto)
                dg1.ColumnDefinitions.Add(colDefinition)

            End If

        Next
        ' With no columns drawn, the separator still spans two grid columns.
        If counter = 0 Then counter = 2

        ' Header cells go in grid row 0 at the same index as the table column. The sort menus on
        ' each header reuse that index to pick the column to sort.
        For e = 0 To dtRecords.Columns.Count - columnoffset
            If dtRecords.Columns(e).ColumnName.ToString = "AccountNo" Then
                dg1.Children.Add(getColHeaderTextblock(0, e, "A/c", True, "Account No"))
            ElseIf dtRecords.Columns(e).ColumnName.ToString = "PaidIn" Or dtRecords.Columns(e).ColumnName.ToString = "PaidOut" Then
                dg1.Children.Add(getColHeaderTextblock(0, e, Strings2.setMiddleSpace(dtRecords.Columns(e).ColumnName.ToString), False, Strings2.setMiddleSpace(dtRecords.Columns(e).ColumnName.ToString)))
            Else
                dg1.Children.Add(getColHeaderTextblock(0, e, Strings2.setMiddleSpace(dtRecords.Columns(e).ColumnName.ToString), True, Strings2.setMiddleSpace(dtRecords.Columns(e).ColumnName.ToString)))
            End If
        Next
        ' A dark-grey rule across every drawn column, in grid row 1, between the headers and the
        ' first data row.
        Dim r As New Shapes.Rectangle
        r.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        r.Stroke = Brushes.DarkGray
        r.StrokeThickness = 2
        Grid.SetRow(r, 1)
        Grid.SetColumn(r, 0)
        Grid.SetColumnSpan(r, counter)
        dg1.Children.Add(r)
        ' counter is passed on as the column span of each row background.
        setBody(columnoffset, counter)
    End Sub

    ''' <summary>
    ''' Adds one grid row per table row in the page window. The backgrounds alternate between two
    ''' element kinds, and the cells are placed at the same column indexes as the headers.
    ''' </summary>
    Private Sub setBody(ByVal columnoffset As Integer, ByVal colspan As Integer)
        ' A negative start row, which can come from an empty table or stepping back past the first
        ' page, draws no body. An empty window draws none either.
        If pagerowstartcount < 0 Then Exit Sub
        If pagerowstartcount = pagerowendcount Then Exit Sub
        ' Body rows start at grid row 2, below the header row and the rule.
        Dim counterrow As Integer = 2
        For i = pagerowstartcount To pagerowendcount - 1
            If counterrow Mod 2 = 0 Then
                dg1.Children.Add(RGrid.StackPanel(counterrow, 0, colspan))
            Else
                dg1.Children.Add(RGrid.Border(counterrow, 0, colspan))
            End If
            For x = 0 To dtRecords.Columns.Count - columnoffset
                Select Case dtRecords.Columns(x).ColumnName.ToString
                    Case "Date"
                        ' The Date value is parsed from its text form and shown as a short date.
                        dg1.Children.Add(RGrid.ContentTextblock(counterrow, x, (Date.Parse(CStr(dtRecords.Rows(i).Item(x)))).ToShortDateString, HorizontalAlignment.Left, True))
                    Case "Jr"
                        dg1.Children.Add(getTextblockJournalHyperLink(counterrow, x, CLng(dtRecords.Rows(i).Item("Jr"))))
                    Case "AccountNo"
                        ' The link stores i, the row's index in dtRecords, not its grid row.
                        dg1.Children.Add(getTextblockAccountNoHyperLink(counterrow, x, dtRecords.Rows(i).Item("AccountNo"), i))
                    Case "PaidIn"
                        dg1.Children.Add(RGrid.ContentTextblock(counterrow, x, dtRecords.Rows(i).Item(x).ToString, HorizontalAlignment.Right, True))
                    Case "PaidOut"
                        dg1.Children.Add(RGrid.ContentTextblock(counterrow, x, dtRecords.Rows(i).Item(x).ToString, HorizontalAlignment.Right, True))
                    Case Else
                        dg1.Children.Add(RGrid.ContentTextblock(counterrow, x, dtRecords.Rows(i).Item(x).ToString, HorizontalAlignment.Left, True))
                End Select
            Next
            counterrow += 1
        Next
    End Sub

    ''' <summary>
    ''' Builds a blue account-number cell that underlines on hover. Its Tag holds a dtRecords row
    ''' index, so the table must not be reordered without redrawing, or the link would open a
    ''' different row's account.
    ''' </summary>
    Private Function getTextblockAccountNoHyperLink(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal linkrow As Integer) As TextBlock
        Dim txtblock As New Controls.TextBlock
        txtblock.ToolTip = "View account details"
        txtblock.Tag = linkrow
        txtblock.Foreground = Brushes.Blue
        AddHandler txtblock.MouseUp, AddressOf HyperLinkforAccountNo_MouseUp
        AddHandler txtblock.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
        AddHandler txtblock.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave
        txtblock.Text = Text
        txtblock.Margin = New Thickness(5, 0, 10, 0)
        txtblock.HorizontalAlignment = Windows.HorizontalAlignment.Left
        txtblock.VerticalAlignment = Windows.VerticalAlignment.Center
        Grid.SetRow(txtblock, row)
        Grid.SetColumn(txtblock, col)
        Return txtblock
    End Function

    ''' <summary>
    ''' Opens reconciliation for the account in the linked row and marks the link as visited in dark
    ''' red.
    ''' </summary>
    Private Sub HyperLinkforAccountNo_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim txtblock As Controls.Textblock = e.Source
        Dim a As Integer = txtblock.Tag
        ' Keeps this page alive so that going back returns to the same table and page without a
        ' reload (see Page_Loaded).
        Me.KeepAlive = True

        Dim p As New ReconciliationPage(CInt(dtRecords.Rows(a).Item("AccountNo")), False)
        Me.NavigationService.Navigate(p)
        txtblock.Foreground = Brushes.DarkRed
    End Sub

    Private Sub TextBlockforHyperLink_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim txtblock As Controls.TextBlock = e.Source
        txtblock.TextDecorations = TextDecorations.Underline
    End Sub

    Private Sub TextBlockforHyperLink_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim txtblock As Controls.Textblock = e.Source
        txtblock.TextDecorations = Nothing
    End Sub

#End Region

#Region "Headers - sort"

    ''' <summary>
    ''' Builds a header cell whose context menu offers ascending and descending sorts. Each menu
    ''' item's Tag holds the column index col.
    ''' </summary>
    Private Function getColHeaderTextblock(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal alignleft As Boolean, ByVal Tooltip As String) As Controls.TextBlock
        Dim tb As New Controls.TextBlock
        tb.Margin = New Thickness(5, 0, 10, 0)
        tb.Text = Text
        tb.ToolTip = Tooltip
        If alignleft = True Then
            tb.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Else
            tb.HorizontalAlignment = Windows.HorizontalAlignment.Right
        End If

        tb.VerticalAlignment = Windows.VerticalAlignment.Center
        tb.FontSize = 12
        tb.FontWeight = Windows.FontWeights.Normal
        Dim m As New ContextMenu
        Dim m11 As New MenuItem
        m11.Tag = col
        m11.Header = "Ascending"
        AddHandler m11.Click, AddressOf ContextMenuSortAscending_Click
        Dim m22 As New MenuItem
        m22.Tag = col
        m22.Header = "Descending"
        AddHandler m22.Click, AddressOf ContextMenuSortDescending_Click
        m.Items.Add(m11)
        m.Items.Add(m22)
        tb.ContextMenu = m
        Grid.SetRow(tb, row)
        Grid.SetColumn(tb, col)
        Return tb
    End Function

    ''' <summary>
    ''' Sorting replaces dtRecords with a sorted copy and redraws from the first page. Redrawing
    ''' keeps the row indexes held by the account links in step with the new order.
    ''' </summary>
    Private Sub ContextMenuSortAscending_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim mnu As MenuItem = e.Source
        dtRecords = tableSort.sorted(dtRecords, CInt(mnu.Tag), True, Nothing).Copy
        setContent(True)
    End Sub

    Private Sub ContextMenuSortDescending_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim mnu As MenuItem = e.Source
        dtRecords = tableSort.sorted(dtRecords, CInt(mnu.Tag), False, Nothing).Copy
        setContent(True)
    End Sub

#End Region

#Region "next/previous"

    ''' <summary>
    ''' Steps back one page by moving the start row back by rowspan. Clearing KeepAlive lets a later
    ''' Loaded event run the full reload.
    ''' </summary>
    Private Sub hypPrevious_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.KeepAlive = False
        pagerowstartcount -= rowspan
        setContent(Nothing)
    End Sub

    ''' <summary>
    ''' Steps forward one page in the same way as hypPrevious_Click.
    ''' </summary>
    Private Sub hypNext_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.KeepAlive = False
        pagerowstartcount += rowspan
        setContent(Nothing)
    End Sub

#End Region

#Region "Set the body data"

    ''' <summary>
    ''' Builds a blue journal-number cell. Unlike the account link, its Tag holds the journal number
    ''' itself, so sorting does not affect where it leads.
    ''' </summary>
    Private Function getTextblockJournalHyperLink(ByVal row As Integer, ByVal col As Integer, ByVal Jr As Long) As TextBlock
        Dim txtblock As New Controls.TextBlock
        txtblock.ToolTip = "View journal transaction"
        txtblock.Tag = Jr
        txtblock.Foreground = Brushes.Blue
        AddHandler txtblock.MouseUp, AddressOf HyperLinkforJournalNo_MouseUp
        AddHandler txtblock.MouseEnter, AddressOf TextBlockforHyperLink_MouseEnter
        AddHandler txtblock.MouseLeave, AddressOf TextBlockforHyperLink_MouseLeave
        txtblock.Text = Jr
        txtblock.Margin = New Thickness(5, 0, 10, 0)
        txtblock.HorizontalAlignment = Windows.HorizontalAlignment.Left
        txtblock.VerticalAlignment = Windows.VerticalAlignment.Center
        Grid.SetRow(txtblock, row)
        Grid.SetColumn(txtblock, col)
        Return txtblock
    End Function

    ''' <summary>
    ''' Opens the journal entry held in the clicked cell's Tag, keeping this page alive for the
    ''' return, and marks the link dark red.
    ''' </summary>
    Private Sub HyperLinkforJournalNo_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Me.KeepAlive = True
        Dim txtblock As Controls.Textblock = e.Source
        Dim a As Long = txtblock.Tag
        Dim p As New JournalEntryPage(a)
        Me.KeepAlive = True
        Dim y As NavigationService = NavigationService.GetNavigationService(Me)
        y.Navigate(p)
        txtblock.Foreground = Brushes.DarkRed
    End Sub

#End Region

#Region "minterval / interval buttons / day"

    ''' <summary>
    ''' Resets the range to today before loading, so a range picked in the dialog is dropped when
    ''' the filter changes.
    ''' </summary>
    Private Sub cmbMainFilter_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        fromDate = Now()
        tillDate = Now()
        loadPage()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' The order matters: fetch, then the interval caption, then setTotals, which may remove PaidIn
    ''' or PaidOut, and only then setContent(True) draws page one from the final columns.
    ''' </summary>
    Private Sub loadPage()
        If lf = 0 Then Exit Sub
        Dim rp As serviceDataContracts.glData
        ' settings.DateInterval turns the picker, the day/month mode and fromDate/tillDate into
        ' the service request rp. When it returns False, nothing is fetched and the current table
        ' stays.
        If settings.DateInterval(DatePickerTransaction, rp, Convert.ToBoolean(chkMonthInterval.IsChecked), fromDate, tillDate, False) = False Then Exit Sub
        Me.Cursor = Cursors.Wait
        getBankTransactionsAllAccountsDB(rp)
        txtInterval.Text = Strings2.DateCaption(fromDate, tillDate)
        setTotals()
        setContent(True)
        Me.Cursor = Cursors.Arrow
    End Sub

    Private Sub btnGoIndex_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        loadPage()
    End Sub

    ''' <summary>
    ''' Any date change reloads unless lf is 0, which is the case while the page is adjusting the
    ''' picker itself.
    ''' </summary>
    Private Sub DatePickerTransaction_SelectedDateChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        loadPage()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Switches between day and month mode. lf is 0 while the picker's date is cleared and
    ''' restored, so the picker shows its date again after the format change without those changes
    ''' loading twice; a single loadPage follows.
    ''' </summary>
    Private Sub chkMonthInterval_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        lf = 0
        setDateFormat()
        Dim dt1 As Date = DatePickerTransaction.SelectedDate
        DatePickerTransaction.SelectedDate = Nothing

        DatePickerTransaction.SelectedDate = dt1
        lf = 1
        loadPage()
    End Sub

    ''' <summary>
    ''' Sets the format parameter of the strFormat2 provider: the configured display format in day
    ''' mode, or month name and year in month mode. The check box caption and tooltip are updated to
    ''' match.
    ''' </summary>
    Private Sub setDateFormat()
        Dim x2 As ObjectDataProvider = Resources("strFormat2")
        If chkMonthInterval.IsChecked <> True Then
            chkMonthInterval.Content = "Day"
            chkMonthInterval.ToolTip = "day interval"
            x2.MethodParameters(0) = settings.getDisplayDateformat()
        Else
            chkMonthInterval.Content = "Month"
            chkMonthInterval.ToolTip = "month interval"
            x2.MethodParameters(0) = "MMMM  yyyy"
        End If
        ' NOTE: Don't forget to Refresh, otherwise changes won't appear until the next ProviderRefresh    
        x2.Refresh()
    End Sub

    ''' <summary>
    ''' Asks for a custom range in a dialog centred on the primary screen and preloaded with the
    ''' current range. On OK, the picker is dimmed and the chosen dates go through loadPage into
    ''' settings.DateInterval.
    ''' </summary>
    Private Sub btnSelectNewDate_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim y As New CmpFromToDialog
        y.Top = (SystemParameters.PrimaryScreenHeight - y.Height) / 2
        y.Left = (SystemParameters.PrimaryScreenWidth - y.Width) / 2
        y.DateFrom.SelectedDate = fromDate
        y.DateTo.SelectedDate = tillDate
        y.ShowDialog()
        If y.DialogResult = True Then
            DatePickerTransaction.Opacity = 0.1
            fromDate = y.DateFrom.SelectedDate
            tillDate = y.DateTo.SelectedDate
            loadPage()
        End If
    End Sub

    ''' <summary>
    ''' Steps the picker back one day or one month. The date change itself triggers the reload.
    ''' </summary>
    Private Sub btnPreviousDay_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If chkMonthInterval.IsChecked <> True Then
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddDays(-1)
        Else
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddMonths(-1)
        End If
    End Sub

    Private Sub btnNextDay_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If chkMonthInterval.IsChecked <> True Then
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddDays(1)
        Else
            DatePickerTransaction.SelectedDate = DatePickerTransaction.SelectedDate.Value.AddMonths(1)
        End If
    End Sub

#End Region

    '
    ' display data
    '
#Region "global"

    ''' <summary>
    ''' Fetches the report chosen by the filter index over a service channel. Indexes 0 to 6 each
    ''' map to one report kind; any other index leaves dtRecords as it was.
    ''' </summary>
    Private Sub getBankTransactionsAllAccountsDB(ByVal rp As serviceDataContracts.glData)
        Dim bk As IAccounts
        Try
            bk = ChannelFactoryA.CreateChannel
            If cmbMainFilter.SelectedIndex = 0 Then
                dtRecords = bk.rptBankCreditCardTransactions(ReportEnums.BankReports.AllBankTransactions, rp, My.Settings.UserID, m_UserS).Tables(0)
            ElseIf cmbMainFilter.SelectedIndex = 1 Then
                dtRecords = bk.rptBankCreditCardTransactions(ReportEnums.BankReports.CreditCardsTransactions, rp, My.Settings.UserID, m_UserS).Tables(0)
            ElseIf cmbMainFilter.SelectedIndex = 2 Then
                dtRecords = bk.rptBankCreditCardTransactions(ReportEnums.BankReports.IncomeBankTransactions, rp, My.Settings.UserID, m_UserS).Tables(0)
            ElseIf cmbMainFilter.SelectedIndex = 3 Then
                dtRecords = bk.rptBankCreditCardTransactions(ReportEnums.BankReports.RecoupableCardPayments, rp, My.Settings.UserID, m_UserS).Tables(0)
            ElseIf cmbMainFilter.SelectedIndex = 4 Then
                dtRecords = bk.rptBankCreditCardTransactions(ReportEnums.BankReports.BankTransfers, rp, My.Settings.UserID, m_UserS).Tables(0)
            ElseIf cmbMainFilter.SelectedIndex = 5 Then
                dtRecords = bk.rptBankCreditCardTransactions(ReportEnums.BankReports.GeneralExpensesBankTransactions, rp, My.Settings.UserID, m_UserS).Tables(0)
            ElseIf cmbMainFilter.SelectedIndex = 6 Then
                dtRecords = bk.rptBankCreditCardTransactions(ReportEnums.BankReports.UnknownBankTransactions, rp, My.Settings.UserID, m_UserS).Tables(0)
            End If
            ' The channel is closed on success and aborted in the Catch, so it is ended on both
            ' paths.
            CType(bk, Channels.IChannel).Close()
            ' Value is hidden from the table's mapping, but it stays in the table and is still
            ' read for the sign and the totals.
            dtRecords.Columns("Value").ColumnMapping = MappingType.Hidden
            ' Each SetOrdinal(Count - 2) places the new column just before the current last
            ' column. The table ends ..., PaidIn, PaidOut, last column, and setContent skips only
            ' that last column.
            dtRecords.Columns.Add("PaidIn", GetType(System.String))
            dtRecords.Columns("PaidIn").SetOrdinal(dtRecords.Columns.Count - 2)
            dtRecords.Columns.Add("PaidOut", GetType(System.String))
            dtRecords.Columns("PaidOut").SetOrdinal(dtRecords.Columns.Count - 2)
            For n As Integer = 0 To dtRecords.Rows.Count - 1
                ' A negative Value is money paid in and shown as its absolute value; zero or
                ' positive is paid out. For example, -12.5 gives PaidIn "12.50" and 40 gives
                ' PaidOut "40.00"; the other cell stays empty.
                If dtRecords.Rows(n).Item("Value") < 0 Then
                    dtRecords.Rows(n).Item("PaidIn") = Convert.ToDecimal(Math.Abs(dtRecords.Rows(n).Item("Value"))).ToString("N2")
                Else
                    dtRecords.Rows(n).Item("PaidOut") = Convert.ToDecimal(dtRecords.Rows(n).Item("Value")).ToString("N2")
                End If

            Next
            ' Commits the filled-in amounts so every row is left unchanged in state.
            dtRecords.AcceptChanges()

        Catch ex As Exception
            If bk IsNot Nothing Then CType(bk, Channels.IChannel).Abort()
            ' On failure the table is empty but still has PaidIn and PaidOut. setTotals can then
            ' remove them, and its loop over zero rows never reads Value.
            dtRecords = New DataTable
            dtRecords.Columns.Add("PaidIn", GetType(System.String))
            dtRecords.Columns.Add("PaidOut", GetType(System.String))
            ErrorLog.WriteMsg(UnableToLoad(Title), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the caption totals and removes the amount column the current filter does not use.
    ''' Because the column is removed from dtRecords, the grid, clipboard, print and Excel output
    ''' all lack it too.
    ''' </summary>
    Private Sub setTotals()
        Dim showPin As Boolean = True
        Dim showPout As Boolean = True
        ' Filters 0, 2 and 4 show only paid in; 1, 3 and 5 show only paid out; 6 and any other
        ' index show both.
        If cmbMainFilter.SelectedIndex = 0 Then
            showPout = False
        ElseIf cmbMainFilter.SelectedIndex = 1 Then
            showPin = False
        ElseIf cmbMainFilter.SelectedIndex = 2 Then
            showPout = False
        ElseIf cmbMainFilter.SelectedIndex = 3 Then
            showPin = False
        ElseIf cmbMainFilter.SelectedIndex = 4 Then
            showPout = False
        ElseIf cmbMainFilter.SelectedIndex = 5 Then
            showPin = False
        End If

        ' Paid in sums the absolute negative Values. Paid out sums the PaidOut text converted back
        ' to Decimal. For example, Values -10, -2.5 and 40 give 12.50 in and 40.00 out.
        Dim Pin, Pout As Decimal
        For x = 0 To dtRecords.Rows.Count - 1
            If dtRecords.Rows(x).Item("Value") < 0 Then
                Pin += Math.Abs(dtRecords.Rows(x).Item("Value"))
            Else
                Pout += dtRecords.Rows(x).Item("PaidOut")
            End If
        Next
        dtRecords.AcceptChanges()
        txtCaptionText.Inlines.Clear()
        Dim txtpinames As Inline
        Dim txtpinvalu As Inline
        Dim txtpoutname As Inline
        Dim txtpoutvalu As Inline
        txtpinames = New Run("Paid In ")
        DirectCast(txtpinames, Run).FontStyle = FontStyles.Italic
        txtpinvalu = New Run(My.Settings.CurrencySymbol & Pin.ToString("N2") & "   ")
        DirectCast(txtpinvalu, Run).Foreground = Brushes.Green
        txtpoutname = New Run("Paid Out ")
        DirectCast(txtpoutname, Run).FontStyle = FontStyles.Italic
        txtpoutvalu = New Run(My.Settings.CurrencySymbol & Pout.ToString("N2"))
        DirectCast(txtpoutvalu, Run).Foreground = Brushes.DarkRed
        ' The "Paid In"/"Paid Out" labels appear only when both totals are shown; a single total
        ' appears as its amount alone.
        If showPin = True Then
            If showPout = True Then
                txtCaptionText.Inlines.Add(txtpinames)
            End If
            txtCaptionText.Inlines.Add(txtpinvalu)
        End If
        If showPout = True Then
            If showPin = True Then
                txtCaptionText.Inlines.Add(txtpoutname)
            End If
            txtCaptionText.Inlines.Add(txtpoutvalu)
        End If
        ' Removing these columns still leaves the last original column last, so setContent's
        ' column skip still hides it.
        If showPin = False Then
            dtRecords.Columns.Remove("PaidIn")
        End If
        If showPout = False Then
            dtRecords.Columns.Remove("PaidOut")
        End If
    End Sub

#End Region

#Region "save index"

    ''' <summary>
    ''' Runs whenever the page unloads, including when a link navigates away, so settings are saved
    ''' each time.
    ''' </summary>
    Private Sub Page_UnLoaded(sender As System.Object, e As System.Windows.RoutedEventArgs)
        saveData()
        saveIndexes()
    End Sub

    Private Sub saveIndexes()

        Try

            Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
            If key IsNot Nothing Then
                ' Stored as text: the check state as "True"/"False" and the filter as its index.
                ' Page_Loaded converts them back.
                key.SetValue("month", chkMonthInterval.IsChecked.ToString())
                key.SetValue("filter", cmbMainFilter.SelectedIndex.ToString())
                key.Close()
            Else
                ' On the first save this creates Software\Beltevex\<page name> under the current
                ' user. Any registry error is ignored.
                Dim softwareKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software", True)
                Dim UseLabKey As RegistryKey = softwareKey.CreateSubKey("Beltevex")
                Dim newKey As RegistryKey = UseLabKey.CreateSubKey(Me.Name)
                newKey.SetValue("month", chkMonthInterval.IsChecked.ToString())
                newKey.SetValue("filter", cmbMainFilter.SelectedIndex.ToString())
                newKey.Close()
                UseLabKey.Close()
                softwareKey.Close()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub saveData()

    End Sub
#End Region

End Class
