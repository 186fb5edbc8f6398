Imports System.Drawing
Imports System.Drawing.Printing

''' <summary>
''' Page totals and the "page x of y" footer for the PrintDocument pages. The counts follow the
''' pages' own rule: a page holds Fix((bottom - top of its first row - footerH) / rowH) rows, and
''' one more page is printed when less than footerH + headerH stays free under the last row.
''' </summary>
Public Module PrintFunctions

    Public Function getPagePTCount(rows As Integer, rowH As Single, headerH As Single, footerH As Single, firstRowTop As Single, bottom As Single) As Integer
        Return getPagePTCountWithDifferentLengths(rows, rowH, headerH, footerH, firstRowTop, bottom, firstRowTop)
    End Function

    ''' <summary>
    ''' As getPagePTCount, for a first page whose rows start at firstRowTop and later pages whose
    ''' rows start at nextRowTop.
    ''' </summary>
    Public Function getPagePTCountWithDifferentLengths(rows As Integer, rowH As Single, headerH As Single, footerH As Single, firstRowTop As Single, bottom As Single, nextRowTop As Single) As Integer
        Dim firstRows As Integer = Math.Max(1, CInt(Fix((bottom - firstRowTop - footerH) / rowH)))
        Dim nextRows As Integer = Math.Max(1, CInt(Fix((bottom - nextRowTop - footerH) / rowH)))
        Dim pages As Integer = 1
        Dim lastRows As Integer = Math.Min(rows, firstRows)
        Dim lastTop As Single = firstRowTop
        If rows > firstRows Then
            Dim more As Integer = CInt(Math.Ceiling((rows - firstRows) / nextRows))
            pages += more
            lastRows = rows - firstRows - (more - 1) * nextRows
            lastTop = nextRowTop
        End If
        If bottom - (lastTop + lastRows * rowH) < footerH + headerH Then pages += 1
        Return pages
    End Function

    Public Sub printStandardFooter(pageNo As Integer, pageTotal As Integer, e As PrintPageEventArgs)
        Using printFont As New Font("Arial", 8)
            e.Graphics.DrawString("Date Printed: " & Now, printFont, System.Drawing.Brushes.Black, e.MarginBounds.Left, e.MarginBounds.Bottom)
            e.Graphics.DrawString("page " & pageNo & " of " & pageTotal, printFont, System.Drawing.Brushes.Black, e.MarginBounds.Right - 75, e.MarginBounds.Bottom)
        End Using
    End Sub

End Module
