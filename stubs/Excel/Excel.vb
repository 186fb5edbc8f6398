' Stand-in for Excel as the program drives it through Microsoft.Office.Interop.Excel: an
' Application (ProgId Excel.Application, so CreateObject makes it) whose Workbooks, Worksheets,
' Cells, Columns, ranges and fonts take what ExcelPrintData writes. ClosedXML holds the workbook.
' Making the application Visible shows the workbook the only way this stand-in can: it is saved
' as BookN.xlsx in the temp folder and opened with the program the system gives .xlsx files.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.IO
Imports System.Runtime.InteropServices
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlWBATemplate
        xlWBATWorksheet = -4167
    End Enum

    Public Enum XlHAlign
        xlHAlignLeft = -4131
    End Enum

    <ProgId("Excel.Application")>
    Public Class Application
        Private m_Visible As Boolean

        Public ReadOnly Property Workbooks As New Workbooks

        ''' <summary>Setting True saves each workbook and opens it.</summary>
        Public Property Visible As Boolean
            Get
                Return m_Visible
            End Get
            Set(value As Boolean)
                m_Visible = value
                If value Then
                    For Each book As Workbook In Workbooks.Books
                        book.Show()
                    Next
                End If
            End Set
        End Property
    End Class

    Public Class Workbooks
        Friend ReadOnly Books As New List(Of Workbook)

        ''' <summary>A new workbook of one worksheet.</summary>
        Public Function Add(Optional Template As Object = Nothing) As Workbook
            Dim book As New Workbook
            Books.Add(book)
            Return book
        End Function

        ''' <summary>The workbook at a 1-based index.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Workbook
            Get
                Return Books(CInt(Index) - 1)
            End Get
        End Property
    End Class

    Public Class Workbook
        Private ReadOnly m_Book As New XLWorkbook
        Public ReadOnly Property Worksheets As Sheets

        Public Sub New()
            Worksheets = New Sheets(m_Book)
            m_Book.AddWorksheet("Sheet1")
        End Sub

        ''' <summary>Saves the workbook under the next free BookN.xlsx name in the temp folder and opens it.</summary>
        Friend Sub Show()
            Dim n As Integer = 1
            Dim fileName As String
            Do
                fileName = Path.Combine(Path.GetTempPath(), "Book" & n & ".xlsx")
                n += 1
            Loop While File.Exists(fileName)
            m_Book.SaveAs(fileName)
            Try
                Process.Start(New ProcessStartInfo(fileName) With {.UseShellExecute = True})
            Catch ex As Win32Exception
                ' No program opens .xlsx files here: the saved workbook stays for the user.
            End Try
        End Sub
    End Class

    Public Class Sheets
        Private ReadOnly m_Book As XLWorkbook

        Friend Sub New(book As XLWorkbook)
            m_Book = book
        End Sub

        ''' <summary>The worksheet at a 1-based index.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Worksheet
            Get
                Return New Worksheet(m_Book.Worksheet(CInt(Index)))
            End Get
        End Property
    End Class

    Public Interface _Worksheet
        Default ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
    End Interface

    Public Class Worksheet
        Implements _Worksheet
        Private ReadOnly m_Sheet As IXLWorksheet

        Friend Sub New(sheet As IXLWorksheet)
            m_Sheet = sheet
        End Sub

        ''' <summary>Every cell of the sheet.</summary>
        Public ReadOnly Property Cells As Range
            Get
                Return New Range(m_Sheet, Nothing)
            End Get
        End Property

        ''' <summary>Every column of the sheet.</summary>
        Public ReadOnly Property Columns As Range
            Get
                Return New Range(m_Sheet, Nothing)
            End Get
        End Property

        ''' <summary>The cells from Cell1 to Cell2, given as addresses such as "A1".</summary>
        Default Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range Implements _Worksheet.Range
            Get
                Return New Range(m_Sheet, m_Sheet.Range(CStr(Cell1), CStr(If(Cell2, Cell1))))
            End Get
        End Property
    End Class

    ''' <summary>A block of cells, or the whole sheet when it has no range.</summary>
    Public Class Range
        Private ReadOnly m_Sheet As IXLWorksheet
        Private ReadOnly m_Range As IXLRange

        Friend Sub New(sheet As IXLWorksheet, range As IXLRange)
            m_Sheet = sheet
            m_Range = range
        End Sub

        Private ReadOnly Property Style As IXLStyle
            Get
                Return If(m_Range Is Nothing, m_Sheet.Style, m_Range.Style)
            End Get
        End Property

        ''' <summary>Reads as the cell at (RowIndex, ColumnIndex), 1-based within the range; set, it takes the value.</summary>
        Default Public Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Object
            Get
                Return New Range(m_Sheet, Cell(RowIndex, ColumnIndex).AsRange())
            End Get
            Set(value As Object)
                Cell(RowIndex, ColumnIndex).Value = XLCellValue.FromObject(If(TypeOf value Is DBNull, Nothing, value))
            End Set
        End Property

        Private Function Cell(row As Object, column As Object) As IXLCell
            If m_Range Is Nothing Then Return m_Sheet.Cell(CInt(row), CInt(column))
            Return m_Range.Cell(CInt(row), CInt(column))
        End Function

        Public WriteOnly Property HorizontalAlignment As Object
            Set(value As Object)
                If CInt(value) = XlHAlign.xlHAlignLeft Then Style.Alignment.Horizontal = XLAlignmentHorizontalValues.Left
            End Set
        End Property

        ''' <summary>Width of the columns, in characters.</summary>
        Public WriteOnly Property ColumnWidth As Object
            Set(value As Object)
                If m_Range Is Nothing Then
                    m_Sheet.ColumnWidth = CDbl(value)
                Else
                    m_Range.Worksheet.Columns(m_Range.RangeAddress.FirstAddress.ColumnNumber, m_Range.RangeAddress.LastAddress.ColumnNumber).Width = CDbl(value)
                End If
            End Set
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return New Font(Style.Font)
            End Get
        End Property
    End Class

    Public Class Font
        Private ReadOnly m_Font As IXLFont

        Friend Sub New(font As IXLFont)
            m_Font = font
        End Sub

        Public WriteOnly Property Size As Object
            Set(value As Object)
                m_Font.FontSize = CDbl(value)
            End Set
        End Property

        Public WriteOnly Property Name As Object
            Set(value As Object)
                m_Font.FontName = CStr(value)
            End Set
        End Property

        Public WriteOnly Property Bold As Object
            Set(value As Object)
                m_Font.Bold = CBool(value)
            End Set
        End Property
    End Class

End Namespace
