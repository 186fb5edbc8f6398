' Lists purchase order header totals per supplier, either as printed orders or as orders not yet
' printed, in a Windows Forms DataGridView. On load the page sets its captions, builds fixed grid
' columns and fetches a DataTable from a service channel. It then marks inactive suppliers and
' shows a record count and a total value. Clicking an account number opens a lines page and sets
' KeepAlive, so returning to this page skips the rebuild and reload. The export buttons send the
' bound table to Excel, the printer or the clipboard, and Refresh reloads the data.
Option Compare Text

Imports System.Drawing
Imports System.Windows.Forms
Imports System.ServiceModel
Imports pelrirex.Strings1
Imports gartara
Imports mireto

Partial Public Class PurchaseOrderIndexPage
    Private lp, pc As Integer
    Private m_ShowPrintedList As Boolean = True   'true=printed list, false=draft order list
    ''' <summary>
    ''' Passed unchanged to the service query in loadPage, along with the list mode.
    ''' </summary>
    Private m_AccountID As Integer

    ''' <summary>
    ''' Both arguments must be stored here, before Loaded fires, because statBarSettings, gridStyle,
    ''' loadPage and the click handler all read them.
    ''' </summary>
    Sub New(ShowPrintedList As Boolean, OptionalAccountID As Integer) 'optional accountid
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        m_ShowPrintedList = ShowPrintedList
        m_AccountID = OptionalAccountID                     'this is filled in if called from within the pur_supp_supp form.

    End Sub

    ''' <summary>
    ''' Loaded fires again when navigating back. Captions are always reapplied, but once a
    ''' drill-down has set KeepAlive, the columns and rows from the first load are kept until
    ''' Refresh is used.
    ''' </summary>
    Private Sub Page_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
        statBarSettings()
        If Not KeepAlive Then
            gridStyle()
            loadPage()
        End If
    End Sub
    Private Sub statBarSettings()
        Try
            Me.Title = "Purchase Order Headers"
            WindowTitle = "Purchase Order Headers"
            If m_ShowPrintedList = False Then
                txtDocuments.Text = "Orders Not Printed"
            Else
                txtDocuments.Text = "Printed Orders"
            End If
        Catch ex As Exception
            ' Failures are only logged; the page keeps loading without its captions.
            ErrorLog.WriteMsg(Me.Title & "  Error - unable to apply settngs  ", ex, False)
        End Try
    End Sub

    Private Sub btnHelp_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub getHelpFile()
        ' This local copy of the page title is handed to the manual window along with the
        ' purchasing topic.
        Dim WindowTitle As String = Me.WindowTitle
        Dim usrHelp As New ManualWindow(UserManual.PurchasingIndex, WindowTitle)
        usrHelp.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
        usrHelp.Show()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Goes back if there is navigation history; a page opened directly falls back to the
        ' dashboard.
        If NavigationService.CanGoBack Then   'return to the caller form/page
            NavigationService.GoBack()
        Else
            Dim NavService As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
            Dim m As New DashboardPage
            NavService.Navigate(m)
        End If
    End Sub

    Private Sub btnExcelDatatable_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim dt1 As New DataTable
        ' The New table is discarded; dt1 becomes the grid's bound table itself, so the mappings
        ' set below stay on that table.
        dt1 = dgv1.DataSource

        ' Hides the table column at the same index as each invisible grid column, which relies on
        ' both having the same column order.
        For i As Integer = 0 To dgv1.Columns.Count - 1
            If dgv1.Columns(i).Visible = False Then
                dt1.Columns(i).ColumnMapping = MappingType.Hidden
            End If
        Next

        Dim ExcelPrint As New ExcelPrintData
        ExcelPrint.CopyToExcel(dt1, "")
    End Sub
    Private Sub btnPrintDatatable_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim PrintData As New PrintGrids
        PrintData.SourceTable = dgv1.DataSource
        ' IsActive has no grid column, so it is hidden by name before the index-based loop.
        PrintData.SourceTable.Columns("IsActive").ColumnMapping = MappingType.Hidden
        For i As Integer = 0 To dgv1.Columns.Count - 1
            If dgv1.Columns(i).Visible = False Then
                PrintData.SourceTable.Columns(i).ColumnMapping = MappingType.Hidden
            End If
        Next
        ' The page title, the list caption and the total text become the printout's headings.
        PrintData.PrintDatatable(Me.Title, txtDocuments.Text, txtStock.Text, "", False, False)
    End Sub
    Private Sub btnCopyToClipBoard_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' The second True keeps the copied text on the clipboard after the application exits.
        System.Windows.Forms.Clipboard.SetDataObject(Strings2.TableToString(dgv1.DataSource, True), True)
    End Sub

    ''' <summary>
    ''' Clears any columns, then adds nine bound columns by DataPropertyName, three of them hidden.
    ''' Because AutoGenerateColumns is False, table columns without a match, such as IsActive, never
    ''' appear.
    ''' </summary>
    Private Sub gridStyle()
        Dim dgv As DataGridView = dgv1
        dgv.Columns.Clear()

        With dgv
            .EditMode = DataGridViewEditMode.EditOnEnter
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .AllowUserToAddRows = False
            .ScrollBars = System.Windows.Forms.ScrollBars.Both
            .AllowUserToDeleteRows = False    'prevent to delete any rows
            .RowsDefaultCellStyle.BackColor = Color.White
            .AlternatingRowsDefaultCellStyle.BackColor = Color.AliceBlue
            .AlternatingRowsDefaultCellStyle.ForeColor = Color.Black
            .BackgroundColor = SystemColors.Window
            .BorderStyle = BorderStyle.None
            .ForeColor = Global.System.Drawing.Color.Black
            .DefaultCellStyle.SelectionForeColor = Color.Black
            .DefaultCellStyle.SelectionBackColor = Color.LightBlue
            '
            .AutoGenerateColumns = False                      'prevent creating columns based on the dataset
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            .ReadOnly = True
            .RowHeadersDefaultCellStyle.ForeColor = Color.Black
            .RowHeadersDefaultCellStyle.BackColor = Color.Silver
            .RowHeadersDefaultCellStyle.SelectionBackColor = Color.LightBlue
            .ColumnHeadersDefaultCellStyle.ForeColor = Color.Black
            .ColumnHeadersDefaultCellStyle.BackColor = Color.Silver
        End With

        With dgv1
            .EditMode = DataGridViewEditMode.EditOnEnter
            .BorderStyle = BorderStyle.None
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .AllowUserToAddRows = False
            .ScrollBars = System.Windows.Forms.ScrollBars.Both
            .AllowUserToDeleteRows = False              'prevent to delete any rows
            .RowsDefaultCellStyle.BackColor = Color.White
            .AlternatingRowsDefaultCellStyle.BackColor = Color.AliceBlue
            .AlternatingRowsDefaultCellStyle.ForeColor = Color.Black
            .BackgroundColor = SystemColors.Window
            .ForeColor = Color.Black
            .DefaultCellStyle.SelectionForeColor = Color.Black
            .DefaultCellStyle.SelectionBackColor = Color.LightBlue
            '
            .AutoGenerateColumns = False                      'prevent creating columns based on the dataset
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            .ReadOnly = True

            .RowHeadersDefaultCellStyle.ForeColor = Color.Black
            .RowHeadersDefaultCellStyle.BackColor = Color.Silver
            .RowHeadersDefaultCellStyle.SelectionBackColor = Color.LightBlue

            .ColumnHeadersDefaultCellStyle.ForeColor = Color.Black
            .ColumnHeadersDefaultCellStyle.BackColor = Color.Silver
            ' A link column makes account number clicks raise CellContentClick, which opens the
            ' lines page.
            Dim LinkColumn As New DataGridViewLinkColumn()
            LinkColumn.HeaderText = "Account No"
            LinkColumn.FillWeight = 75
            LinkColumn.Name = "AccountNo"
            LinkColumn.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            LinkColumn.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            LinkColumn.DataPropertyName = "AccountNo"

            LinkColumn.ActiveLinkColor = Color.White
            LinkColumn.LinkBehavior = LinkBehavior.HoverUnderline
            LinkColumn.LinkColor = Color.Blue
            ' Visited links turn dark red, showing which suppliers were already opened while the
            ' page stays alive.
            LinkColumn.TrackVisitedState = True
            LinkColumn.VisitedLinkColor = Color.DarkRed
            Me.dgv1.Columns.Add(LinkColumn)

            '--------Name--------
            Dim NameColumn As New DataGridViewTextBoxColumn()
            NameColumn.DataPropertyName = "Name"
            NameColumn.Name = "Name"

            ' Unprinted orders show the supplier as proposed rather than as ordered.
            If m_ShowPrintedList = False Then
                NameColumn.HeaderText = "Proposed Supplier"   'indicate tha they are proposed orders not ordered
            Else
                NameColumn.HeaderText = "Supplier"
            End If
            NameColumn.FillWeight = 200
            dgv1.Columns.Add(NameColumn)

            '--------Lines--------
            Dim LinesColumn As New DataGridViewTextBoxColumn()
            LinesColumn.DataPropertyName = "Lines"
            LinesColumn.Name = "Lines"
            LinesColumn.HeaderText = "Lines"
            LinesColumn.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            LinesColumn.FillWeight = 50
            dgv1.Columns.Add(LinesColumn)

            '--------NetValue--------
            Dim NetValueColumn As New DataGridViewTextBoxColumn()
            NetValueColumn.DataPropertyName = "NetValue"
            NetValueColumn.HeaderText = "Net Value"
            NetValueColumn.Name = "NetValue"
            ' N2 shows a value of 1234.5 as 1,234.50.
            NetValueColumn.DefaultCellStyle.Format = "N2"
            NetValueColumn.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            NetValueColumn.FillWeight = 100
            dgv1.Columns.Add(NetValueColumn)

            '--------ship method--------
            Dim ShipMethColumn As New DataGridViewTextBoxColumn()
            ShipMethColumn.DataPropertyName = "ShipMethod"
            ShipMethColumn.Name = "ShipMethod"
            ShipMethColumn.HeaderText = "Ship Method"
            ShipMethColumn.FillWeight = 75
            dgv1.Columns.Add(ShipMethColumn)

            '----CODE---- 
            Dim CodeColumn As New DataGridViewTextBoxColumn()   'user code/name (PO/SI etc)
            CodeColumn.DataPropertyName = "Code"
            CodeColumn.Name = "Code"
            CodeColumn.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            CodeColumn.HeaderText = "Code"
            CodeColumn.FillWeight = 65
            dgv1.Columns.Add(CodeColumn)

            '--------hidden shipping method id--------
            Dim ShipMethIDColumn As New DataGridViewTextBoxColumn()
            ShipMethIDColumn.DataPropertyName = "ShipMethodID"
            ShipMethIDColumn.Name = "ShipMethodID"
            ShipMethIDColumn.Visible = False
            dgv1.Columns.Add(ShipMethIDColumn)

            '----hidden addressid---- 
            Dim AddressIDColumn As New DataGridViewTextBoxColumn()
            AddressIDColumn.DataPropertyName = "AddressID"
            AddressIDColumn.Name = "AddressID"
            AddressIDColumn.Visible = False
            dgv1.Columns.Add(AddressIDColumn)

            '----hidden default supplier line field---- 
            Dim dsLineColumn As New DataGridViewTextBoxColumn()
            dsLineColumn.DataPropertyName = "dsLine"
            dsLineColumn.Name = "dsLine"
            dsLineColumn.Visible = False
            dgv1.Columns.Add(dsLineColumn)

        End With
    End Sub

    Private Sub loadPage()
        Dim dt1 As New DataTable
        Dim TotalCost As Decimal
        ' The channel is closed after a successful call. On any failure it is aborted instead, and
        ' the exception is rethrown to the caller.
        Dim proxy As IOperations = ChannelFactoryOp.CreateChannel
        Try
            ' Copy detaches the grid's table from the object returned by the service call.
            dt1 = proxy.poLinesAccountIndex("byvalue", m_ShowPrintedList, m_AccountID, My.Settings.UserID, m_UserS).Copy()
            CType(proxy, System.ServiceModel.Channels.IChannel).Close()
        Catch
            CType(proxy, System.ServiceModel.Channels.IChannel).Abort()
            Throw
        End Try
        ' Hidden so the exports leave out IsActive.
        dt1.Columns("IsActive").ColumnMapping = MappingType.Hidden

        ' Binding comes before the loop, so the name edits below go through the bound table and
        ' show in the grid.
        dgv1.DataSource = dt1

        ' Sums NetValue over every row. Each row must have non-null NetValue and IsActive values,
        ' or the addition or the Not will throw.
        For i As Integer = 0 To dt1.Rows.Count - 1  'add up the totals
            TotalCost += dt1.Rows(i)("NetValue")
            If Not dt1.Rows(i)("IsActive") Then
                ' An inactive supplier named "Supplier A" is shown as "*Supplier A   *Inactive*".
                ' The altered name also goes into the exports.
                dt1.Rows(i)("Name") = "*" + dt1.Rows(i)("Name") + "   *Inactive*"     'Visually indicate that this supplier is inactive.
            End If
        Next

        ' Counts the grid's rows. With AllowUserToAddRows False, no blank new row is included.
        lblCaptionText.Text = RecordsFound(dgv1.Rows.Count)
        ' Printed orders are totalled as a commitment, and unprinted ones as an estimate.
        If m_ShowPrintedList = True Then
            setTotalCost("Commitment", TotalCost)
        Else
            setTotalCost("Estimated", TotalCost)
        End If
    End Sub


    ''' <summary>
    ''' Replaces the total's text with two runs. For example, "Commitment" and 1234.5 give an italic
    ''' "Commitment:  " followed by the currency symbol and 1,234.50 in dark blue.
    ''' </summary>
    Private Sub setTotalCost(ByVal prefix As String, ByVal value As Decimal)
        txtStock.Text = ""
        txtStock.Inlines.Clear()

        Dim rStockRun As New System.Windows.Documents.Run(prefix & ":  ") With {
            .FontStyle = System.Windows.FontStyles.Italic
            }

        Dim rStockRun2 As New System.Windows.Documents.Run(My.Settings.CurrencySymbol & value.ToString("N2")) With {
            .Foreground = System.Windows.Media.Brushes.DarkBlue
            }
        txtStock.Inlines.Add(rStockRun)
        txtStock.Inlines.Add(rStockRun2)
    End Sub

    Private Sub dgv1_CellContentClick(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgv1.CellContentClick
        ' Ignores header clicks, whose index is -1, and clicks outside the link column. Option
        ' Compare Text makes the name comparison case-insensitive.
        If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 AndAlso dgv1.Columns(e.ColumnIndex).Name = "AccountNo" Then
            If m_ShowPrintedList = True Then
                Dim NavService As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
                ' KeepAlive keeps this instance in the journal, so going back shows the same rows
                ' without calling the service.
                KeepAlive = True
                ' Opens the lines page with the selected row's account number and its hidden
                ' address, ship method and line values.
                Dim m As New PurchaseLinesPage(dgv1.SelectedRows(0).Cells("AccountNo").Value, m_ShowPrintedList, dgv1.SelectedRows(0).Cells("AddressID").Value, dgv1.SelectedRows(0).Cells("ShipMethodID").Value, dgv1.SelectedRows(0).Cells("dsLine").Value)  'pass in the account no and line no of the supplier
                NavService.Navigate(m)
            Else
                Dim NavService As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
                KeepAlive = True
                ' Unprinted orders pass zero for the address, ship method and line values.
                Dim m As New PurchaseLinesPage(dgv1.SelectedRows(0).Cells("AccountNo").Value, m_ShowPrintedList, 0, 0, 0)
                NavService.Navigate(m)
            End If
        End If
    End Sub

    Private Sub Page_UnLoaded(sender As Object, e As System.Windows.RoutedEventArgs)
    End Sub

    ''' <summary>
    ''' Fetches the data again into the existing columns. This is the only way to see new data after
    ''' returning to a kept-alive page.
    ''' </summary>
    Private Sub btnRefresh_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        loadPage()
    End Sub

End Class
