Imports System.Data
Imports System.IO
Imports ClosedXML.Excel
Imports Xunit

Public Class ExcelExportTests

    <Fact>
    Public Sub CopyToExcelWritesTitleHeadersAndRowsButNoHiddenColumns()
        Dim dt As New DataTable
        dt.Columns.Add("ItemNumber", GetType(String))
        ' RecordID is marked Hidden so the test can see the export leave it out: only ItemNumber
        ' and Stock should reach the sheet, which the empty cell at row 6, column 3 checks.
        dt.Columns.Add("RecordID", GetType(Integer)).ColumnMapping = MappingType.Hidden
        dt.Columns.Add("Stock", GetType(Decimal))
        dt.Rows.Add("A100", 7, 12.5D)
        dt.Rows.Add("B200", 8, 3D)
        ' The Book*.xlsx files already in the temp folder, so the one file CopyToExcel adds can be
        ' picked out after the call; Single fails when no new file or more than one appears.
        Dim before As New HashSet(Of String)(Directory.GetFiles(Path.GetTempPath(), "Book*.xlsx"))

        Call New valrevio.ExcelPrintData().CopyToExcel(dt, "Stock list")

        Dim written As String = Directory.GetFiles(Path.GetTempPath(), "Book*.xlsx").Single(Function(f) Not before.Contains(f))
        Try
            Using book As New XLWorkbook(written)
                Dim sheet As IXLWorksheet = book.Worksheet(1)
                Assert.Equal("Stock list", sheet.Cell(2, 1).GetString())
                ' The title cell itself carries the small bold Arial font.
                Assert.True(sheet.Cell(2, 1).Style.Font.Bold)
                Assert.Equal(8, sheet.Cell(2, 1).Style.Font.FontSize)
                Assert.Equal("Arial", sheet.Cell(2, 1).Style.Font.FontName)
                ' The expected layout puts the title in row 2, the headers in row 6 and the data
                ' from row 7, so B200, the second row, lands in row 8.
                Assert.Equal("ItemNumber", sheet.Cell(6, 1).GetString())
                Assert.Equal("Stock", sheet.Cell(6, 2).GetString())
                Assert.Equal("B200", sheet.Cell(8, 1).GetString())
                Assert.Equal(3, sheet.Cell(8, 2).GetDouble())
                Assert.True(sheet.Cell(6, 3).IsEmpty())
            End Using
        Finally
            ' Deleted in Finally so a failed assertion does not leave the workbook behind in the
            ' temp folder.
            File.Delete(written)
        End Try
    End Sub

End Class
