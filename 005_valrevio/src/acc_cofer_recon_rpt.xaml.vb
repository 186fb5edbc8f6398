' Shows imported records from a chosen XML file in a read-only grid, and prints or exports them.
' On load the page reads a saved folder from the current user's registry, gives the data table its
' three columns and binds the grid to it, so the grid's columns come from that schema. Choosing a
' file clears the table, reloads it from the XML and refreshes the caption and count labels.
' Printing pages through the grid using the lp and pc fields, which are reset before each job, and
' the folder is written back to the registry when the page unloads. Option Compare Text makes the
' file's string = comparisons ignore case.
Option Compare Text

Imports System.Windows.Documents
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Drawing.Printing
Imports System.Windows
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports Neodynamic.WinControls
Imports System.Data.OleDb
Imports pelrirex.StringsE
Imports pelrirex.StringsA
Imports pelrirex.StringsG


Partial Public Class ReconciliationReportPage

    ''' <summary>
    ''' lp is the index of the next grid row to print and pc the number of pages printed so far;
    ''' both carry over between PrintPage calls and are set to zero by AssemblyStatus before each
    ''' job.
    ''' </summary>
    Private lp, pc, lf As Integer
    ''' <summary>
    ''' Folder the file and folder dialogs start in; loaded from and saved to the registry value
    ''' filepath.
    ''' </summary>
    Private filepath As String = ""
    Private fullpath As String = ""
    ''' <summary>
    ''' Backing table for the grid; tableSchema defines its columns, readData replaces its rows, and
    ''' setCaptionText counts them.
    ''' </summary>
    Private dtUnReconciledImports As New DataTable("Reconciled")

    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        'load and initialize setting or parse settings
        Try
            Dim rkey As Microsoft.Win32.RegistryKey
            ' A missing key returns Nothing and leaves filepath empty, and any registry error also
            ' resets it to empty; the dialogs then keep their own default starting folder because
            ' DirectoryExists fails.
            rkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\ReconciliationRpt", True)
            If Not (rkey Is Nothing) Then
                filepath = rkey.GetValue("filepath", "")
            End If
        Catch ex As Exception
            filepath = ""
        End Try
        btnFilePath.ToolTip = "filepath: " + filepath
        ' tableSchema runs before gridStyle because the grid generates its columns from the table
        ' at the moment it is bound.
        Call tableSchema()
        Call gridStyle()
        setCaptionText("no file selected")
    End Sub

    Private Sub statBarSettings()
        Dim msg As String
        Try

        Catch ex As Exception
            msg = Me.Title + "  Error - unable to apply settngs  "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
    End Sub

    Private Sub mnuClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        'close and do not save any modifications to database
        'return to main menu

        Try
            ' Returns to the previous page when navigation history exists, otherwise opens a new
            ' dashboard; any navigation error is ignored.
            If Me.NavigationService.CanGoBack = True Then
                Me.NavigationService.GoBack()
            Else
                Dim ns1 As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
                Dim u1 As New valrevio.DashboardPage
                ns1.Navigate(u1)
            End If
        Catch
        End Try
    End Sub

    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        'exit and do not save any modifications to database
        'return to operating system
        System.Windows.Application.Current.Shutdown()
    End Sub

    Private Sub mnuAdminHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        'display help dialog
        Call getHelpFile()

    End Sub

    Private Sub mnuAdminAbout_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        'about dialog
        Dim fa As New frmAbout()
        fa.Show()
    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        'display help dialog
        getHelpFile()
    End Sub

    Private Sub getHelpFile()

        'display help dialog
        Dim ah As New ManualWindow(UserManual.BankIndex, Me.WindowTitle)
        ah.WindowStartupLocation = WindowStartupLocation.CenterScreen
        ah.Show()

    End Sub

    ''' <summary>
    ''' Same navigation as mnuClose_Click, but without the error guard.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        'return to main menu

        If Me.NavigationService.CanGoBack = True Then
            Me.NavigationService.GoBack()
        Else
            Dim ns1 As System.Windows.Navigation.NavigationService = System.Windows.Navigation.NavigationService.GetNavigationService(Me)
            Dim u1 As New valrevio.DashboardPage
            ns1.Navigate(u1)
        End If
    End Sub

    Private Sub btnExcelDatatable_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' send datasource on grid to excel
        Dim TransferData As New ExcelPrintData
        ' The DirectCast holds because the grid's data source is the table bound in gridStyle.
        TransferData.CopyToExcel(DirectCast(dgv1.DataSource, DataTable), "")

    End Sub

    Private Sub btnPrintDatatable_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Call AssemblyStatus()
    End Sub

    Private Sub AssemblyStatus()

        'this is a datasource bound grid so everything in columns should be printed as if a complete report
        'set up the printdocument for landscape and use the assyS_printpage event to print the grid
        Dim assyS As New System.Drawing.Printing.PrintDocument
        ' Landscape gives the widest margin area, which PrintPage splits evenly among the visible
        ' columns.
        assyS.DefaultPageSettings.Landscape = True
        assyS.DocumentName = Me.Title

        AddHandler assyS.PrintPage, AddressOf Me.assyS_PrintPage
        Dim pdg As New System.Windows.Forms.PrintDialog
        pdg.Document = assyS
        Dim print_result As System.Windows.Forms.DialogResult
        print_result = pdg.ShowDialog()
        If (print_result = System.Windows.Forms.DialogResult.OK) Then
            ' The counters persist across PrintPage calls, so they are reset here; otherwise a
            ' second print job would start at the row where the last one ended.
            lp = 0
            pc = 0
            assyS.Print()
        End If

    End Sub

    ''' <summary>
    ''' Called once per page; each call redraws the title block and column headers, prints rows
    ''' starting at lp, and sets HasMorePages until every row has been printed.
    ''' </summary>
    Private Sub assyS_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        'print screen to lprinter
        Try

        ' This local lf starts at zero on every page and hides the field of the same name.
        Dim intCellWidth, i, j, lf As Integer
        Dim fontPrint As System.Drawing.Font = New System.Drawing.Font("Times New Roman", 14, System.Drawing.FontStyle.Bold)
        Dim fontPrint1 As System.Drawing.Font = New System.Drawing.Font("Arial", 10)
        Dim fontPrint2 As System.Drawing.Font = New System.Drawing.Font("Arial", 7)
        ' Drawing starts at the top-left of the margin area; yPos moves down after each block and
        ' xPos moves across for each column.
        Dim xPos As Single = e.MarginBounds.Left
        Dim yPos As Single = e.MarginBounds.Top
        Dim lineHeight1 As Single = fontPrint2.GetHeight(e.Graphics)
        Dim lineHeight10 As Single = fontPrint1.GetHeight(e.Graphics)
            Dim linesPerPage As Integer
            Dim totalPages As Integer

            'start page 1 print account name at top
            e.Graphics.DrawString(My.Settings.AccountName, fontPrint, System.Drawing.Brushes.Black, xPos, yPos)
            ' Despite the page 1 and page 2 notes, this title block and the header row are drawn
            ' on every page, above that page's rows.
            yPos += lineHeight10
            yPos += lineHeight10
            'print report_name here
            e.Graphics.DrawString(Me.Title, fontPrint1, System.Drawing.Brushes.Black, xPos, yPos)
            yPos += lineHeight10
            yPos += lineHeight1
            'print selected filename
            e.Graphics.DrawString("file name:  " + txtCaptionText.Text, fontPrint2, System.Drawing.Brushes.Black, xPos, yPos)
            yPos += lineHeight10
            Dim pt1 As New System.Drawing.Point(e.MarginBounds.Left, CInt(yPos))
            Dim pt2 As New System.Drawing.Point(e.MarginBounds.Right, CInt(yPos))
            e.Graphics.DrawLine(System.Drawing.Pens.Black, pt1, pt2)
            yPos += lineHeight1
            'end page 1

            'begin page 2 to end of items in list

            'now determine width of page for desired columns to print
            For i = 0 To dgv1.Columns.Count - 1
                If dgv1.Columns(i).Visible = True Then
                    lf += 1
                End If
            Next
            'get width of columns to print
            intCellWidth = e.MarginBounds.Right - e.MarginBounds.Left
            ' Each visible column gets an equal share of the margin width, e.g. 900 units across 3
            ' visible columns gives 300 each. With no visible column the division gives infinity,
            ' Convert.ToInt32 throws, and the Catch logs the failure.
            intCellWidth = Convert.ToInt32(intCellWidth / lf)

            'loop to print headerstrings or column names
            Dim clipRect As System.Drawing.RectangleF
            Dim sf As New System.Drawing.StringFormat
            ' Ellipsis trimming keeps header text from running into the next cell.
            sf.Trimming = System.Drawing.StringTrimming.EllipsisCharacter

            For j = 0 To dgv1.Columns.Count - 1
                If dgv1.Columns(j).Visible = True Then
                    clipRect = New System.Drawing.RectangleF(xPos, yPos, intCellWidth, lineHeight1)
                    e.Graphics.DrawString(dgv1.Columns(j).HeaderText.ToString(), fontPrint2, System.Drawing.Brushes.Black, clipRect, sf)
                    xPos += clipRect.Width
                End If
            Next
            yPos += lineHeight10
            xPos = e.MarginBounds.Left
            ' Each row takes two small-font line heights, and 40 units above the bottom margin are
            ' left for the footer. With the bottom at 750, yPos at 200 and a line height of 11,
            ' (710 - 200) / 22 is about 23.2, so 23 rows fit; Convert.ToInt32 rounds to the
            ' nearest whole number.
            linesPerPage = Convert.ToInt32(((e.MarginBounds.Bottom - 40) - yPos) / (lineHeight1 + lineHeight1))
            'end page 2

            'determine number of pages
            totalPages = Math.Ceiling((dgv1.Rows.Count) * lineHeight1 * 2 / (e.MarginBounds.Bottom - 40 - yPos))

            ' totalPages is the same space estimate rounded up: 50 rows need 50 * 22 = 1100 units,
            ' and 1100 / 510 is about 2.16, giving 3. i counts rows on this page, while lp keeps
            ' counting across pages and ends the loop early at the last row.
            i = 0
            While i < linesPerPage
                If lp = dgv1.Rows.Count Then
                    Exit While
                End If
                For j = 0 To dgv1.Columns.Count - 1
                    If dgv1.Columns(j).Visible = True Then
                        Dim clipRectif = New System.Drawing.RectangleF(xPos, yPos, intCellWidth, lineHeight1)

                        ' Only the column with the highest index prints untrimmed, so if that
                        ' column is hidden every visible column is trimmed.
                        If j < dgv1.Columns.Count - 1 Then
                            sf.Trimming = System.Drawing.StringTrimming.EllipsisCharacter
                        Else
                            sf.Trimming = System.Drawing.StringTrimming.None
                        End If
                        ' Date cells are reparsed from their displayed text and printed as a short
                        ' date; Option Compare Text makes this type-name test ignore case.
                        If dgv1.Rows(lp).Cells(j).ValueType.ToString() = "System.DateTime" Then
                            e.Graphics.DrawString(DateTime.Parse(dgv1.Rows(lp).Cells(j).FormattedValue.ToString()).ToShortDateString(), fontPrint2, System.Drawing.Brushes.Black, clipRectif, sf)
                        Else
                            e.Graphics.DrawString(dgv1.Rows(lp).Cells(j).FormattedValue.ToString(), fontPrint2, System.Drawing.Brushes.Black, clipRectif, sf)
                        End If
                        xPos += clipRectif.Width
                    End If
                Next
                yPos += lineHeight1
                yPos += lineHeight1
                xPos = e.MarginBounds.Left
                i += 1
                lp += 1
            End While
            ' HasMorePages makes the PrintDocument raise PrintPage again, which resumes at the row
            ' lp now holds.
            If lp < dgv1.Rows.Count Then
                e.HasMorePages = True
            Else
                e.HasMorePages = False
            End If

            Dim pt3 As New System.Drawing.Point(e.MarginBounds.Left, e.MarginBounds.Bottom - 15)
            Dim pt4 As New System.Drawing.Point(e.MarginBounds.Right, e.MarginBounds.Bottom - 15)
            e.Graphics.DrawLine(System.Drawing.Pens.Black, pt3, pt4)
            ' pc is counted before the footer is drawn, so it shows the page just printed, e.g. 2
            ' of 3.
            pc += 1
            e.Graphics.DrawString(pc.ToString & " of " & totalPages.ToString, fontPrint2, System.Drawing.Brushes.Black, e.MarginBounds.Right - 50, e.MarginBounds.Bottom)
            e.Graphics.DrawString("Date Printed: " & Now, fontPrint2, System.Drawing.Brushes.Black, e.MarginBounds.Left, e.MarginBounds.Bottom)
            'End page n until all pages remaining are printed

        Catch ex As Exception
            Call ErrorLog.WriteMsg(UnableToPrint(Me.Title), ex, False)
        End Try
    End Sub

    Private Sub tableSchema()

        ' Clearing first lets the schema be set again without a duplicate-column error.
        dtUnReconciledImports.Columns.Clear()
        ' Date is typed DateTime so the grid and the printout treat it as a date; Value stays
        ' text.
        dtUnReconciledImports.Columns.Add("Date", GetType(DateTime))
        dtUnReconciledImports.Columns.Add("Description", GetType(String))
        dtUnReconciledImports.Columns.Add("Value", GetType(String))

    End Sub

    Private Sub gridStyle()

        With dgv1
            ' Existing columns are dropped so that AutoGenerateColumns rebuilds them from the
            ' table assigned as DataSource at the end.
            .Columns.Clear()
            .EditMode = DataGridViewEditMode.EditOnEnter
            .SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
            .AllowUserToAddRows = False
            .ScrollBars = ScrollBars.Both
            .AllowUserToDeleteRows = False
            .RowsDefaultCellStyle.BackColor = System.Drawing.Color.White
            .AlternatingRowsDefaultCellStyle.BackColor = System.Drawing.Color.AliceBlue
            .AlternatingRowsDefaultCellStyle.ForeColor = System.Drawing.Color.Black
            .BackgroundColor = System.Drawing.SystemColors.Window
            .BorderStyle = System.Windows.Forms.BorderStyle.None
            .ForeColor = System.Drawing.Color.Black
            .DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
            .DefaultCellStyle.SelectionBackColor = System.Drawing.Color.LightBlue
            .AutoGenerateColumns = True
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            .ReadOnly = True
            .RowHeadersDefaultCellStyle.ForeColor = System.Drawing.Color.Black
            .RowHeadersDefaultCellStyle.BackColor = System.Drawing.Color.Silver
            .RowHeadersDefaultCellStyle.SelectionBackColor = System.Drawing.Color.LightBlue
            .ColumnHeadersDefaultCellStyle.ForeColor = System.Drawing.Color.Black
            .ColumnHeadersDefaultCellStyle.BackColor = System.Drawing.Color.Silver
        End With

        dgv1.DataSource = dtUnReconciledImports

    End Sub

    Private Sub btnFilePath_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim FB As New FolderBrowserDialog()
        ' The dialog opens at the saved folder only while it still exists; a chosen folder updates
        ' filepath and the tooltip and is saved to the registry when the page unloads.
        If My.Computer.FileSystem.DirectoryExists(filepath) Then
            FB.SelectedPath = filepath
        End If
        If FB.ShowDialog() = Forms.DialogResult.OK Then
            filepath = FB.SelectedPath()
            btnFilePath.ToolTip = "filepath: " + filepath
        End If
    End Sub

    Private Sub btnSelectFile_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim ofd As New Microsoft.Win32.OpenFileDialog()
        ofd.Filter = "Xml Files (*.xml)|*.xml| All Files (*.*)|*.*"
        If My.Computer.FileSystem.DirectoryExists(filepath) Then
            ofd.InitialDirectory = filepath
        End If
        ' The WPF dialog returns a nullable Boolean, so only an explicit True loads the file.
        If ofd.ShowDialog() = True Then
            readData(ofd.FileName)
        End If
    End Sub

    ''' <summary>
    ''' The parameter hides the field of the same name, so loading a file does not change the saved
    ''' folder. A path that does not exist leaves the table and labels unchanged; a read error is
    ''' logged after the table has already been cleared.
    ''' </summary>
    Private Sub readData(ByVal filepath As String)
        Try
            If My.Computer.FileSystem.FileExists(filepath) Then
                ' ReadXml adds the file's rows to whatever the table holds, so an earlier load is
                ' cleared first.
                dtUnReconciledImports.Clear()
                dtUnReconciledImports.ReadXml(filepath)
                Call setCaptionText(filepath)
            End If
        Catch ex As Exception
            Call ErrorLog.WriteMsg(UnableToReadSavedIndexFile(Me.Title), ex, False)
        End Try

    End Sub

    Private Sub setCaptionText(ByVal filename As String)
        'counters
        Dim iNM As Integer = 0

        ' The loop adds one per row, so Not Matched shows the same number as Import Records.
        For i = 0 To dtUnReconciledImports.Rows.Count - 1
            iNM += 1
        Next

        txtFileRecordsFounds.Text = "Import Records: " + dtUnReconciledImports.Rows.Count.ToString
        txtFileRecordsNotMatched.Text = "Not Matched: " + iNM.ToString
        txtFileRecordsMatched.Text = ""
        txtCaptionText.Text = "File: " + filename + " loaded"
        ' On page load the caption passed in is "no file selected", and GetFileName returns that
        ' text unchanged for this label.
        txtAccountID.Text = System.IO.Path.GetFileName(filename)

    End Sub

    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        'save index settings values
        Call saveIndexes()
    End Sub

    Private Sub saveIndexes()
        Dim rkey As Microsoft.Win32.RegistryKey
        Try
            ' Any registry error is swallowed, so unloading the page never fails over settings.
            rkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\ReconciliationRpt", True)
            If Not (rkey Is Nothing) Then
                rkey.SetValue("filepath", filepath)
                rkey.Close()
            Else
                ' On first use, Software\Beltevex\ReconciliationRpt is created. CreateSubKey also
                ' opens a key that already exists.
                Dim sw, key As RegistryKey
                ' Reached only when the key does not exist yet; the chain creates Beltevex and
                ' ReconciliationRpt under Software before the value is written.
                sw = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                key = sw.CreateSubKey("Beltevex")
                rkey = key.CreateSubKey("ReconciliationRpt")
                rkey.SetValue("filepath", filepath)
                rkey.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class
