' Shows one serial-numbered stock record on a tabbed WPF page, with a details tab and a
' serialised-shipping tab, and lets the user look records up, print them, export them, delete them
' or update them. The constructor stores a record ID, and Page_Loaded then calls loadPage for the
' selected tab. On the details tab, getHeader fetches a three-table result through getHeaderDB,
' fills the text boxes and moves the record to the top of a search-history table. That table is
' read from an XML file on load and written back on unload. The shipping tab loads dtRecords,
' which the copy, Excel and print buttons use. Handlers check lf and return while it is 0, and the
' load steps set it to 0 while they change controls. Option Compare Text makes the tab-name
' comparisons below case-insensitive.
Option Compare Text
Imports System.ServiceModel
Imports additional_functions_contr
Imports cs_functions
Imports System.Xml.Serialization
Imports System.IO
Imports System.Xml
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Navigation
Imports mireto
Imports gartara
Imports pelrirex
Imports dl_sp1
Imports System.Drawing.Text
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Printing
Imports System.Windows.Xps.Packaging
Imports System.Windows.Xps
Imports System.Windows.Markup
Imports Microsoft.Win32
Imports VR.PrintPreview
Imports System.Drawing.Printing
Imports System.Data.OleDb
Imports System.ServiceModel.Channels

Partial Public Class InventorySerialRecordPage

#Region " Declarations"
    ''' <summary>
    ''' Selection and key handlers return early while this is 0. Page_Loaded, getHeader and
    ''' btnRefresh_Click set it to 0 and back to 1 around their work.
    ''' </summary>
    Private lf As Integer
#End Region

    ''' <summary>
    ''' Search history with LineNo, Account and KeyID columns. It backs cmbSearchIndex, keeps the
    ''' newest lookup at row 0, and is saved to a per-page XML file when the page unloads.
    ''' </summary>
    Private dtSearchHistory As New DataTable("search")

#Region " Query String Parameters, Members, Constructor"
    ''' <summary>
    ''' The current record's key. When it is above 0, getHeaderDB looks the record up by this value
    ''' and ignores m_recordNo; when it is 0, the typed serial number is used instead.
    ''' </summary>
    Private m_RecordID As Integer
    Private m_recordNo As String = ""
    Private ds As DataSet = New DataSet()

    ''' <summary>
    ''' Set from the shipping table of the header result, or reset by clearValues when a header
    ''' loads. loadSerialisedShipping passes it to the service.
    ''' </summary>
    Private m_ShipRecordID As Integer
    ''' <summary>
    ''' Rows shown on the shipping tab. The clipboard, Excel and print buttons read this table, so
    ''' it holds whatever loadSerialisedShipping fetched last.
    ''' </summary>
    Dim dtRecords As New DataTable

    ''' <summary>
    ''' Only stores the ID. The record is fetched when the page loads and loadPage runs for the
    ''' selected tab.
    ''' </summary>
    Public Sub New(ByVal RecordID As Integer)

        m_RecordID = RecordID

        ' This call is required by the designer.
        InitializeComponent()

    End Sub
#End Region


#Region " Page Load and other Window Events and Methods"

    Private Sub Page_Loaded()
        ' KeepAlive is set to True before navigating to the item page, so when the user navigates
        ' back to this same instance, Loaded fires again but the record is not reloaded and the
        ' fields keep their values.
        If KeepAlive Then
            Exit Sub
        End If
        Try
            ' History is loaded with lf at 0, so rebinding the combo cannot trigger a lookup. lf
            ' must be 1 before loadPage, which returns straight away when it is 0.
            lf = 0
            loadOEStat99()
            statBarSettings()
            lf = 1
            Dim selectedTab As TabItem = tab1.SelectedItem
            Call loadPage(selectedTab.Name, selectedTab.Header)

        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
        End Try
    End Sub

    Private Sub statBarSettings()

    End Sub

    ''' <summary>
    ''' Reloads whichever tab is selected, so the details tab fetches the header again and the
    ''' shipping tab fetches its rows again.
    ''' </summary>
    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        lf = 0
        lf = 1
        Dim selectedTab As TabItem = tab1.SelectedItem
        Call loadPage(selectedTab.Name, selectedTab.Header)
    End Sub
#End Region

#Region "Help"

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub getHelpFile()
        ' Opens the manual window without blocking, centred on screen, and returns straight away.
        Dim diaChooseFile As New ManualWindow(UserManual.InventoryIndex, Me.WindowTitle)
        diaChooseFile.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
        diaChooseFile.Show()
    End Sub
#End Region

#Region " Close"

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        closeEventNav()
    End Sub
    Private Sub closeEventNav()
        ' The page goes back in navigation history when it can. Otherwise it closes the window
        ' that hosts it, which requires its Parent to be a Window.
        If Me.NavigationService.CanGoBack Then
            Me.NavigationService.GoBack()
        Else
            Dim win As Window = Me.Parent
            win.Close()
        End If
    End Sub
#End Region

#Region " Copy and Print"
    Private Sub btnCopyToClipBoard_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim selectedTab As TabItem = tab1.SelectedItem
        ' Only the shipping tab has table data to copy. On other tabs the button does nothing.
        ' Passing True keeps the data on the clipboard after the application exits.
        If selectedTab.Name = "TabPageSerialisedShipping" Then
            Clipboard.SetDataObject(dtRecords, True)
        End If
    End Sub

    Private Sub btnExcelDatatable_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim selectedTab As TabItem = tab1.SelectedItem
        ' Exports to Excel only from the shipping tab; other tabs ignore the button.
        If selectedTab.Name = "TabPageSerialisedShipping" Then
            Dim cp As New ExcelPrintData
            cp.CopyToExcel(dtRecords, "")
        End If
    End Sub

    Private Sub btnPrintDatatable_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim selectedTab As TabItem = tab1.SelectedItem
        ' The shipping tab prints a copy of dtRecords as a grid. Any other tab prints the
        ' single-page detail sheet drawn by PrintJobNo_PrintPage.
        If selectedTab.Name = "TabPageSerialisedShipping" Then
            Dim p As New PrintGrids
            p.SourceTable = dtRecords.Copy
            p.PrintDatatable(Title, Me.txtRecordNo.Text, selectedTab.Header, txtCaptionText.Text, False, True)
        Else
            PrintJobNo()
        End If
    End Sub
    Private Sub PrintJobNo()
        Dim p As New Printing.PrintDocument
        p.DefaultPageSettings.Landscape = False
        p.DocumentName = Title
        ' The PrintPage handler draws the whole sheet and never sets HasMorePages, so the document
        ' is always one page.
        AddHandler p.PrintPage, AddressOf PrintJobNo_PrintPage
        AddHandler p.BeginPrint, AddressOf BeginPrint
        Dim PrintPreviewDialog1 As New EnhancedPrintPreviewDialog()
        ' The preview is sized to 65% of the primary screen. On a 1920×1080 screen this gives
        ' 1248×702.
        PrintPreviewDialog1.Width = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width * 0.65
        PrintPreviewDialog1.Height = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height * 0.65
        PrintPreviewDialog1.PrintPreviewControl.Zoom = 1
        PrintPreviewDialog1.Document = p
        Dim result As System.Windows.Forms.DialogResult = PrintPreviewDialog1.ShowDialog
        ' The document is sent to the printer only when the preview dialog returns OK. Closing the
        ' preview any other way prints nothing.
        If result = System.Windows.Forms.DialogResult.OK Then
            p.Print()
        End If
    End Sub

    Private Sub BeginPrint(ByVal sender As Object, ByVal e As PrintEventArgs)
    End Sub
    ''' <summary>
    ''' Lays the detail fields out top to bottom from the top margin, labels on the left and values
    ''' in a second column, using the text boxes' current contents. It therefore prints whatever the
    ''' details tab last showed.
    ''' </summary>
    Private Sub PrintJobNo_PrintPage(ByVal sender As Object, ByVal e As Printing.PrintPageEventArgs)
        ' This is the main print event for Document, e.Graphics already exists
        Try

            Dim printFont As New Font("Arial", 12, System.Drawing.FontStyle.Bold)
            Dim printFont1 As New Font("Arial", 8)
            Dim italicFont As New Font("Arial", 8, System.Drawing.FontStyle.Italic)
            Dim boldFont As New Font("Arial", 8, System.Drawing.FontStyle.Bold)

            Dim PrintW As Single = 0
            Dim leftMargin As Single = e.MarginBounds.Left
            Dim topMargin As Single = e.MarginBounds.Top

            Dim LineHeight As Single = printFont1.GetHeight(e.Graphics)
            Dim LineHeightBig As Single = printFont.GetHeight(e.Graphics)

            e.Graphics.DrawString(Title, printFont, Brushes.Black, leftMargin, topMargin)

            'List code continues...
            PrintW = (e.MarginBounds.Right - e.MarginBounds.Left) / 6
            Dim x2 = PrintW + e.MarginBounds.Left
            Dim x3 = 3 * PrintW + e.MarginBounds.Left
            Dim x4 As Single = 3.5 * PrintW + e.MarginBounds.Left
            Dim cx As Single = e.MarginBounds.Left + ((e.MarginBounds.Right - e.MarginBounds.Left) / 2)
            Dim t1 As Single = cx + 125

            Dim img() As Byte
            img = AttributeCache.CompanyLogo
            ' A logo is drawn only when the cache holds image bytes. It is placed one large line
            ' above the top margin so that it sits level with the title.
            If img Is Nothing = False Then
                Dim stream1 As New MemoryStream(img)
                stream1.Position = 0
                Dim theImage As System.Drawing.Image
                theImage = System.Drawing.Image.FromStream(stream1)
                e.Graphics.DrawImage(theImage, t1, topMargin - (LineHeightBig), theImage.Width, theImage.Height)
            End If

            ' Three large lines and one small line separate the title block from the first field.
            topMargin = topMargin + LineHeightBig

            topMargin = topMargin + LineHeightBig
            topMargin = topMargin + LineHeightBig
            topMargin = topMargin + LineHeight
            e.Graphics.DrawString("Serial No: ", printFont1, Brushes.Black, leftMargin, topMargin)
            e.Graphics.DrawString(txtRecordNo.Text, printFont1, Brushes.Black, x2, topMargin)
            ' Each field row moves the cursor down two small line heights, leaving a blank line
            ' between rows.
            topMargin = topMargin + LineHeight
            topMargin = topMargin + LineHeight
            e.Graphics.DrawString("Item No: ", printFont1, Brushes.Black, leftMargin, topMargin)
            e.Graphics.DrawString(txtItemNumber.Text, printFont1, Brushes.Black, x2, topMargin)
            topMargin = topMargin + LineHeight
            topMargin = topMargin + LineHeight
            e.Graphics.DrawString("Description: ", printFont1, Brushes.Black, leftMargin, topMargin)
            e.Graphics.DrawString(txtItemDescription.Text, printFont1, Brushes.Black, x2, topMargin)
            topMargin = topMargin + LineHeight
            topMargin = topMargin + LineHeight
            e.Graphics.DrawString("Created: ", printFont1, Brushes.Black, leftMargin, topMargin)
            e.Graphics.DrawString(txtDateCreated.Text, printFont1, Brushes.Black, x2, topMargin)
            topMargin = topMargin + LineHeight
            topMargin = topMargin + LineHeight
            e.Graphics.DrawString("Location: ", printFont1, Brushes.Black, leftMargin, topMargin)
            e.Graphics.DrawString(txtCurrentWarehouse.Text & "  " & txtCurrentLocation.Text, printFont1, Brushes.Black, x2, topMargin)
            topMargin = topMargin + LineHeight
            topMargin = topMargin + LineHeight
            e.Graphics.DrawString("Status: ", printFont1, Brushes.Black, leftMargin, topMargin)
            e.Graphics.DrawString(Me.txtStatus.Text, printFont1, Brushes.Black, x2, topMargin)

            topMargin = topMargin + LineHeight
            topMargin = topMargin + LineHeight
            ' A full-width rule closes the current-status block before the receiving section.
            Dim p1 As New System.Drawing.Point(e.MarginBounds.Left, topMargin)
            Dim p2 As New System.Drawing.Point(e.MarginBounds.Right, topMargin)
            e.Graphics.DrawLine(Pens.Black, p1, p2)
            topMargin = topMargin + LineHeight

            e.Graphics.DrawString("Receiving Details: ", italicFont, Brushes.Black, leftMargin, topMargin)
            topMargin = topMargin + LineHeight

            topMargin = topMargin + LineHeight
            e.Graphics.DrawString("Location: ", printFont1, Brushes.Black, leftMargin, topMargin)
            e.Graphics.DrawString(txtReceivedWarehouse.Text & "  " & txtReceivedLocation.Text, printFont1, Brushes.Black, x2, topMargin)
            topMargin = topMargin + LineHeight
            topMargin = topMargin + LineHeight

            e.Graphics.DrawString("Date: ", printFont1, Brushes.Black, leftMargin, topMargin)
            e.Graphics.DrawString(txtDateReceived.Text, printFont1, Brushes.Black, x2, topMargin)
            e.Graphics.DrawString("Line No: ", italicFont, Brushes.Black, x3, topMargin)
            e.Graphics.DrawString(txtReceivedLineNo.Text, printFont1, Brushes.Black, x4, topMargin)
            topMargin = topMargin + LineHeight
            topMargin = topMargin + LineHeight

            e.Graphics.DrawString("Supplier: ", printFont1, Brushes.Black, leftMargin, topMargin)
            e.Graphics.DrawString(txtReceivedSupplier.Text, printFont1, Brushes.Black, x2, topMargin)
            topMargin = topMargin + LineHeight
            topMargin = topMargin + LineHeight

            e.Graphics.DrawString("Delivery Note: ", printFont1, Brushes.Black, leftMargin, topMargin)
            e.Graphics.DrawString(txtReceivedDelNote.Text, printFont1, Brushes.Black, x2, topMargin)
            topMargin = topMargin + LineHeight

            topMargin = topMargin + LineHeight
            ' A second rule separates the receiving section from the shipping section.
            Dim p19 As New System.Drawing.Point(e.MarginBounds.Left, topMargin)
            Dim p20 As New System.Drawing.Point(e.MarginBounds.Right, topMargin)
            e.Graphics.DrawLine(Pens.Black, p19, p20)
            topMargin = topMargin + LineHeight

            e.Graphics.DrawString("Shipping Details: ", italicFont, Brushes.Black, leftMargin, topMargin)
            topMargin = topMargin + LineHeight

            topMargin = topMargin + LineHeight
            e.Graphics.DrawString("Location: ", printFont1, Brushes.Black, leftMargin, topMargin)
            e.Graphics.DrawString(txtShippedWarehouse.Text & "  " & txtShippedLocation.Text, printFont1, Brushes.Black, x2, topMargin)
            topMargin = topMargin + LineHeight
            topMargin = topMargin + LineHeight

            e.Graphics.DrawString("Date: ", printFont1, Brushes.Black, leftMargin, topMargin)
            e.Graphics.DrawString(txtShippedDate.Text, printFont1, Brushes.Black, x2, topMargin)
            e.Graphics.DrawString("Line No: ", italicFont, Brushes.Black, x3, topMargin)
            e.Graphics.DrawString(txtShippedLineNo.Text, printFont1, Brushes.Black, x4, topMargin)
            topMargin = topMargin + LineHeight
            topMargin = topMargin + LineHeight

            e.Graphics.DrawString("Customer: ", printFont1, Brushes.Black, leftMargin, topMargin)
            e.Graphics.DrawString(txtShippedCustomer.Text, printFont1, Brushes.Black, x2, topMargin)
            topMargin = topMargin + LineHeight
            topMargin = topMargin + LineHeight

            e.Graphics.DrawString("Ship No: ", printFont1, Brushes.Black, leftMargin, topMargin)
            e.Graphics.DrawString(txtShipNo.Text, printFont1, Brushes.Black, x2, topMargin)
            topMargin = topMargin + LineHeight
            topMargin = topMargin + LineHeight

            printStandardFooter(1, 1, e)
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToPrint(Me.Title), ex, False)
        End Try
    End Sub
#End Region

#Region " Search Items "
    ''' <summary>
    ''' Rebuilds the history table's three columns before reading the saved file, so ReadXml fills a
    ''' known schema. When no file exists, the combo is bound to the empty table.
    ''' </summary>
    Private Sub loadOEStat99()
        Try
            dtSearchHistory.Clear()
            dtSearchHistory.Columns.Clear()

            dtSearchHistory.Columns.Add("LineNo", GetType(System.String))
            dtSearchHistory.Columns.Add("Account", GetType(System.String))
            dtSearchHistory.Columns.Add("KeyID", GetType(System.Int32))

            ' The file name comes from the page's Name, so pages with different names keep
            ' separate history files; saveIndexes writes to the same path.
            Dim filenam As String = System.IO.Path.Combine(filepaths.LocalUserProgramData, Name & "_search.xml")
            cmbSearchIndex.SelectedValuePath = "KeyID"
            If My.Computer.FileSystem.FileExists(filenam) Then
                dtSearchHistory.ReadXml(filenam)
                cmbSearchIndex.ItemsSource = dtSearchHistory.DefaultView
            Else
                cmbSearchIndex.ItemsSource = dtSearchHistory.DefaultView
            End If
            ' The combo starts with nothing selected, so the first real choice raises
            ' SelectionChanged.
            cmbSearchIndex.SelectedIndex = -1
        Catch ex As Exception
            Dim strStatus1 As String = Title & " , Error  - Unable to read saved values "
            ErrorLog.WriteMsg(strStatus1, ex, False)
        End Try
    End Sub

    Private Sub cmbSearchIndex_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        ' Only a choice made from the open drop-down triggers a lookup. Selection changes caused
        ' by code, such as setting the text or rebinding, are ignored.
        If cmbSearchIndex.IsDropDownOpen = False Then Exit Sub
        ' SelectedValue is the row's KeyID, so the lookup goes by ID and getHeaderDB clears any
        ' typed serial number.
        m_RecordID = cmbSearchIndex.SelectedValue
        tab1.SelectedIndex = 0
        getHeader()
        e.Handled = True

    End Sub
    Private Sub cmbSearchIndex_KeyDown(sender As Object, e As KeyEventArgs)
        If lf = 0 Then Exit Sub
        ' Pressing Enter searches by the typed text. Setting m_RecordID to 0 makes getHeaderDB
        ' search by m_recordNo instead of by ID.
        If e.Key = Key.Enter Or e.Key = Key.Return Or e.Key = Key.Return Then
            tab1.SelectedIndex = 0
            m_RecordID = 0
            m_recordNo = cmbSearchIndex.Text
            getHeader()
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Deletes the first row whose KeyID equals the argument or is DBNull, then calls itself again
    ''' and leaves the loop, because deleting shifts the row indexes. The recursion ends on a pass
    ''' that finds no match, so every duplicate and null-key row is removed. It always returns True.
    ''' </summary>
    Private Function removeItemSearchValue(ByVal KeyID As Integer) As Boolean
        'removes current record from datatable
        For r As Integer = 0 To dtSearchHistory.Rows.Count - 1
            If IsDBNull(dtSearchHistory.Rows(r)("KeyID")) Then
                'trap for DBNul values
                dtSearchHistory.Rows(r).Delete()
                dtSearchHistory.AcceptChanges()
                removeItemSearchValue(KeyID)
                Exit For
            ElseIf (dtSearchHistory.Rows(r)("KeyID") = KeyID) Then
                dtSearchHistory.Rows(r).Delete()
                dtSearchHistory.AcceptChanges()
                removeItemSearchValue(KeyID)
                Exit For
            End If
        Next
        Return True
    End Function

#End Region

#Region " Database Access"

    'tables : 0 Serial header  1= Receive data 2 = dispatch data
    Private Sub getHeader()
        Try
            ' getHeaderDB replaces ds with the service result. clearValues then empties every
            ' field, so sections with no rows show blank.
            ds.Clear()
            getHeaderDB()
            clearValues()
            ' Exactly one header row counts as found. Zero rows, or several rows left over after
            ' the choice dialog was cancelled, fall to the not-found branch.
            If ds.Tables(0).Rows.Count = 1 Then
                lf = 0
                m_recordNo = ds.Tables(0).Rows(0)("SerialNo")

                m_RecordID = ds.Tables(0).Rows(0)("SerialID")
                txtStock.Text = ds.Tables(0).Rows(0)("ItemNumber")
                txtItemNumber.Text = ds.Tables(0).Rows(0)("ItemNumber")
                txtItemDescription.Text = ds.Tables(0).Rows(0)("Description")
                txtCurrentWarehouse.Text = ds.Tables(0).Rows(0)("Warehouse")
                txtCurrentLocation.Text = ds.Tables(0).Rows(0)("Location")
                txtStatus.Text = ds.Tables(0).Rows(0)("Status")
                ' Any existing history entry for this ID is removed before the new row is inserted
                ' at index 0. The history therefore has no duplicates and is ordered from most
                ' recent down.
                removeItemSearchValue(m_RecordID)

                Dim newRow = dtSearchHistory.NewRow
                newRow("KeyID") = m_RecordID
                newRow("LineNo") = m_recordNo
                newRow("Account") = txtItemNumber.Text & "  " & txtItemDescription.Text
                dtSearchHistory.Rows.InsertAt(newRow, 0)
                dtSearchHistory.AcceptChanges()
                ' The typed search text is cleared while lf is still 0, so the combo change does
                ' not start another lookup.
                cmbSearchIndex.Text = ""

                lf = 1
                txtRecordNo.Background = System.Windows.Media.Brushes.White
                txtRecordNo.ToolTip = Strings1.RecordFound
                txtRecordNo.Text = m_recordNo

                txtDateCreated.Text = ds.Tables(0).Rows(0)("DateRaised")

                ' Receiving and shipping sections are filled only when their tables have a row,
                ' and only the first row of each is used. Supplier and customer are shown as "Name
                ' (AccountNo)".
                If ds.Tables(1).Rows.Count > 0 Then
                    txtDateReceived.Text = ds.Tables(1).Rows(0)("DateReceived")
                    txtReceivedWarehouse.Text = ds.Tables(1).Rows(0)("Warehouse")
                    txtReceivedLocation.Text = ds.Tables(1).Rows(0)("Location")
                    txtReceivedLineNo.Text = ds.Tables(1).Rows(0)("LineNo")
                    txtReceivedSupplier.Text = ds.Tables(1).Rows(0)("Name") + " (" + ds.Tables(1).Rows(0)("AccountNo").ToString + ")"
                    txtReceivedDelNote.Text = ds.Tables(1).Rows(0)("DelNoteNo")
                End If
                If ds.Tables(2).Rows.Count > 0 Then
                    ' Kept for loadSerialisedShipping. When there is no shipping row, it keeps the
                    ' reset value set by clearValues.
                    m_ShipRecordID = ds.Tables(2).Rows(0)("ShipRecordID")
                    txtShippedDate.Text = ds.Tables(2).Rows(0)("DateShipped")
                    txtShippedWarehouse.Text = ds.Tables(2).Rows(0)("Warehouse")
                    txtShippedLocation.Text = ds.Tables(2).Rows(0)("Location")
                    txtShippedLineNo.Text = ds.Tables(2).Rows(0)("LineNo")
                    txtShippedCustomer.Text = ds.Tables(2).Rows(0)("Name") + " (" + ds.Tables(2).Rows(0)("AccountNo").ToString + ")"
                    txtShipNo.Text = ds.Tables(2).Rows(0)("ShipNo")
                End If
            Else
                lf = 0
                ' On a failed lookup, the ID just searched is dropped from history. The ID and
                ' serial number are then cleared, and the record-number box turns yellow and shows
                ' the not-found text.
                removeItemSearchValue(m_RecordID)

                lf = 1
                m_recordNo = ""
                m_RecordID = 0
                txtRecordNo.Background = System.Windows.Media.Brushes.Yellow
                txtRecordNo.ToolTip = Strings1.RecordNotFound
                txtRecordNo.Text = txtRecordNo.ToolTip
                txtStock.Text = ""
                txtDateCreated.Text = ""
                txtItemNumber.Text = ""
                txtItemDescription.Text = ""
            End If
        Catch ex As Exception
            Dim strStatus1 As String = Title & " , Error - Unable to load record details  "
            ErrorLog.WriteMsg(strStatus1, ex, False)
        End Try
    End Sub
    Private Sub clearValues()
        ' Reset value for the shipping record ID. getHeader overwrites it only when the shipping
        ' table has a row.
        m_ShipRecordID = -9999999
        txtDateCreated.Text = ""
        txtStock.Text = ""
        txtItemNumber.Text = ""
        txtItemDescription.Text = ""
        txtCurrentWarehouse.Text = ""
        txtCurrentLocation.Text = ""
        txtStatus.Text = ""
        txtDateReceived.Text = ""
        txtReceivedWarehouse.Text = ""
        txtReceivedLocation.Text = ""
        txtReceivedLineNo.Text = ""
        txtReceivedSupplier.Text = ""
        txtReceivedDelNote.Text = ""
        txtShippedDate.Text = ""
        txtShippedWarehouse.Text = ""
        txtShippedLocation.Text = ""
        txtShippedLineNo.Text = ""
        txtShippedCustomer.Text = ""
        txtShipNo.Text = ""
    End Sub

#Region "Header Details - Serial Header record"
    Private Sub getHeaderDB()
        ' A positive ID takes priority. The serial number is cleared so the service looks up by ID
        ' alone, while an ID of 0 leaves the typed number as the key.
        If m_RecordID > 0 Then m_recordNo = ""
        Dim oeH As IOperations = ChannelFactoryOp.CreateChannel
        ds = oeH.SerialRecord(m_RecordID, m_recordNo, "header_full", My.Settings.UserID, m_UserS)
        CType(oeH, IChannel).Close()
        ' When a serial number matches several records, the user picks one in a dialog centred on
        ' the primary screen. The chosen key replaces m_RecordID and the lookup repeats by ID. If
        ' the dialog is cancelled, ds keeps all the matches.
        If ds.Tables(0).Rows.Count > 1 Then
            Dim diaManage = New multiple_record_select_dlg(ds.Tables(0), m_recordNo)
            diaManage.Top = (SystemParameters.PrimaryScreenHeight - diaManage.Height) / 2
            diaManage.Left = (SystemParameters.PrimaryScreenWidth - diaManage.Width) / 2
            If diaManage.ShowDialog = True Then
                m_RecordID = diaManage.returnKeyID
                getHeaderDB()
            End If
        End If
    End Sub
#End Region

#End Region

#Region " Tab Load and Index Changed"

    Private Sub tab1_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Switching tabs loads that tab's data, but only while lf is 1. Tab changes made while
        ' fields are being set do not reload anything.
        If lf = 0 Then Exit Sub
        tab1.Focus()
        Dim selectedTab As TabItem = tab1.SelectedItem
        Call loadPage(selectedTab.Name, selectedTab.Header)
        e.Handled = True
    End Sub
    Private Sub loadPage(ByVal tabname As String, ByVal tabheader As String)
        If lf = 0 Then Exit Sub
        ' The details tab fetches the header again each time it is shown, and the caption reports
        ' whether one record was found. The shipping tab loads its list. Other tab names do
        ' nothing.
        If tabname = "TabPageDetails" Then
            getHeader()
            If ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count = 1 Then
                txtCaptionText.Text = Strings1.RecordFound
            Else
                txtCaptionText.Text = Strings1.RecordNotFound
            End If
        ElseIf tabname = "TabPageSerialisedShipping" Then
            loadSerialisedShipping()
        End If
    End Sub
#End Region

    Private Sub lv1_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub

#Region " Invoice List View Methods"

#Region "Record Delete"
    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim strResult As String = MessageBox.Show("Delete Serial Record?", Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
        ' The delete request is sent only after OK. A zero result from the service is reported as
        ' a server failure, and the page is left unchanged.
        If strResult = MessageBoxResult.OK Then
            Try
                Me.Cursor = Cursors.Wait
                Dim intRes As Integer
                Dim inv As gartara.IOperations = ChannelFactoryOp.CreateChannel
                intRes = inv.SerialHeaderUpdate(m_RecordID, 0, "", "", 0, "delete", My.Settings.UserID, m_UserS)
                CType(inv, IChannel).Close()
                Me.Cursor = Cursors.Arrow
                If intRes = 0 Then
                    txtCaptionText.Text = StringsE.TrnFailedAtServer
                    Exit Sub
                End If
                ' After a delete, the toolbar is disabled and the record number turns yellow, so
                ' no further actions run against the deleted record.
                txtCaptionText.Text = Strings1.RecordDeleted
                txtRecordNo.Background = System.Windows.Media.Brushes.Yellow
                toolBar1.IsEnabled = False
            Catch ex As Exception
                Dim strStatus1 As String = Title & " , Error  - unable to delete item "
                ErrorLog.WriteMsg(strStatus1, ex, False)
            End Try
        End If
    End Sub

#End Region

    Private Sub chkIsLotNo_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Try
            Me.Cursor = Cursors.Wait
            Dim intRes As Integer
            Dim inv As gartara.IOperations = ChannelFactoryOp.CreateChannel
            ' Sends the current ID and serial number with the "update" mode. A zero result is
            ' shown as a server failure, and any other value as updated.
            intRes = inv.LotHeaderUpdate(m_RecordID, 0, "", m_recordNo, "update", My.Settings.UserID, m_UserS)
            CType(inv, IChannel).Close()
            Me.Cursor = Cursors.Arrow
            If intRes = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer
                Exit Sub
            End If
            txtCaptionText.Text = Strings1.RecordUpdated
        Catch ex As Exception
            Dim strStatus1 As String = Title & " , Error  - unable to update "
            ErrorLog.WriteMsg(strStatus1, ex, False)
        End Try

    End Sub

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' After OK, this marks the record with the "update_completed" mode. On success, the
        ' toolbar is disabled as it is after a delete.
        Dim strResult As String = MessageBox.Show("Complete Lot Record?", Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
        If strResult = MessageBoxResult.OK Then
            Try
                Me.Cursor = Cursors.Wait
                Dim intRes As Integer
                Dim inv As gartara.IOperations = ChannelFactoryOp.CreateChannel
                intRes = inv.LotHeaderUpdate(m_RecordID, 0, "", "", "update_completed", My.Settings.UserID, m_UserS)
                CType(inv, IChannel).Close()
                Me.Cursor = Cursors.Arrow
                If intRes = 0 Then
                    txtCaptionText.Text = StringsE.TrnFailedAtServer
                    Exit Sub
                End If
                txtCaptionText.Text = Strings1.RecordUpdated
                txtRecordNo.Background = System.Windows.Media.Brushes.Yellow
                toolBar1.IsEnabled = False
            Catch ex As Exception
                Dim strStatus1 As String = Title & " , Error  - unable to update"
                ErrorLog.WriteMsg(strStatus1, ex, False)
            End Try
        End If
    End Sub

#End Region

#Region "HyperLink Navigation"
    Private Sub MouseUp_HyperLinkItemNumber(sender As Object, e As MouseButtonEventArgs)
        Dim tb As TextBlock = CType(e.Source, TextBlock)
        ' KeepAlive is set before navigating, so this page instance is kept in the journal, and
        ' Page_Loaded skips reloading it when the user comes back.
        KeepAlive = True
        Dim navService As NavigationService = NavigationService.GetNavigationService(Me)
        Dim page As New ItemDetailsPage(tb.Text)
        navService.Navigate(page)
        ' The clicked number turns dark red to show the link was followed.
        tb.Foreground = System.Windows.Media.Brushes.DarkRed
    End Sub
    Private Sub MouseEnter_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim tb As TextBlock = CType(e.Source, TextBlock)
        tb.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(sender As Object, e As MouseEventArgs)
        Dim tb As TextBlock = CType(e.Source, TextBlock)
        tb.TextDecorations = Nothing
    End Sub

#End Region

#Region "Serialised lot Shipping"
    Private Sub loadSerialisedShipping()
        Dim inv1 As IOperations = ChannelFactoryOp.CreateChannel
        ' Depends on getHeader having set m_RecordID and m_ShipRecordID first. If it has not, the
        ' request carries the reset or zero values.
        dtRecords = inv1.SerialShippingSerialisedLoad(0, m_ShipRecordID, m_RecordID, My.Settings.UserID, m_UserS)
        ' These three ID columns are set to Hidden mapping, which keeps them out of any XML
        ' written from the table.
        dtRecords.Columns("WorkOrderID").ColumnMapping = MappingType.Hidden
        dtRecords.Columns("IssueID").ColumnMapping = MappingType.Hidden
        dtRecords.Columns("SerialID").ColumnMapping = MappingType.Hidden
        CType(inv1, IChannel).Close()
        lvSerialisedShipping.ItemsSource = dtRecords.DefaultView
        ' The caption shows the number of rows now in the list view.
        txtCaptionText.Text = Strings1.RecordsFound(Me.lvSerialisedShipping.Items.Count)
    End Sub
    Private Sub lvChange_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub
#End Region

    Private Sub Page_UnLoaded()
        ' The history is written on every unload, including when the page is left for the item
        ' page with KeepAlive set.
        saveIndexes()
    End Sub
    Private Sub saveIndexes()
        settings.saveSearchIndexTable(dtSearchHistory, System.IO.Path.Combine(filepaths.LocalUserProgramData, Name & "_search.xml"))
    End Sub
End Class
