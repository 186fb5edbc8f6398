Imports Microsoft.Office.Interop
Public Class ExcelPrintData
    ''' <summary>
    ''' Exports the visible columns of dt to a new Excel sheet: title in A2, current date in A4,
    ''' column names on row 6 and data from row 7. Any failure shows a message box instead of
    ''' raising.
    ''' </summary>
    Public Sub CopyToExcel(ByVal dt As DataTable, Optional ByVal Title As String = "")
        Try
            Dim oExcel As Excel.Application
            ' Commits pending edits so rows marked Deleted leave Rows, since reading a deleted
            ' row's values below would throw. This also resets the row states in the caller's
            ' table.
            dt.AcceptChanges()
            ' Starts a new Excel instance through late binding, which stays hidden until the sheet
            ' is filled.
            oExcel = CreateObject("Excel.Application")
            oExcel.Workbooks.Add(Excel.XlWBATemplate.xlWBATWorksheet)
            Dim workbook As Excel.Workbook = oExcel.Workbooks(1)
            Dim workSheet As Excel.Worksheet = workbook.Worksheets(1)
            workSheet.Columns.HorizontalAlignment = Excel.XlHAlign.xlHAlignLeft
            workSheet.Cells.ColumnWidth = 17
            workSheet.Cells(2, 1) = Title
            ' The _Worksheet cast exposes the Range indexer, used here to select the single title
            ' cell.
            Dim r As Excel.Range = DirectCast(workSheet, Excel._Worksheet)("A2", "A2")
            ' make the A2 font smaller, just to fit more text  
            r.Font.Size = 8
            r.Font.Name = "Arial"
            r.Font.Bold = True
            workSheet.Cells(4, 1) = "Date:  " & Now.ToLongDateString
            Dim j As Integer = 1
            ' j counts output columns separately from c, so hidden columns leave no gap: with
            ' columns A, B (hidden) and C, the headers land in Excel columns 1 and 2.
            For c As Integer = 0 To dt.Columns.Count - 1
                If dt.Columns(c).ColumnMapping <> MappingType.Hidden Then
                    workSheet.Cells(6, j) = dt.Columns(c).ColumnName
                    j += 1
                End If
            Next
            For i As Integer = 0 To dt.Rows.Count - 1
                j = 1
                For c As Integer = 0 To dt.Columns.Count - 1
                    If dt.Columns(c).ColumnMapping <> MappingType.Hidden Then
                        ' Row i of the table goes to sheet row i + 7, so the first data row sits
                        ' directly under the header row 6.
                        workSheet.Cells(i + 7, j) = dt.Rows(i)(c)
                        j += 1
                    End If
                Next
            Next
            oExcel.Visible = True
        Catch ex As Exception
            MsgBox("Copy to Excel , Error  - unable to copy:  " & ex.Message, vbOKOnly, "Copy to Excel")
        End Try
    End Sub
    ''' <summary>
    ''' Writes each list item as a header in row 1, item 0 in column A; an empty list gives a blank
    ''' formatted sheet.
    ''' </summary>
    Public Sub ImportTemplate(ByVal it As ArrayList)
        Try
            Dim oExcel As Excel.Application
            oExcel = CreateObject("Excel.Application")
            oExcel.Workbooks.Add(Excel.XlWBATemplate.xlWBATWorksheet)
            Dim workbook As Excel.Workbook = oExcel.Workbooks(1)
            Dim workSheet As Excel.Worksheet = workbook.Worksheets(1)

            workSheet.Cells.ColumnWidth = 17
            workSheet.Columns.HorizontalAlignment = Excel.XlHAlign.xlHAlignLeft

            For c As Integer = 0 To it.Count - 1
                workSheet.Cells(1, c + 1) = it.Item(c)
            Next
            oExcel.Visible = True
        Catch ex As Exception
            MsgBox("Copy to Excel , Error  - unable to create template", vbOKOnly, "Copy to Excel")
        End Try
    End Sub
    
End Class
