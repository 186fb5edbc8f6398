' Builds a page-sized WPF grid for printing and later puts the on-screen grid back.
' getPrintGridVisual detaches grid1 from MainGrid and places it in the stretching middle row of a
' new 9-row, 3-column grid, between header and footer text lines and two separator rectangles. It
' then forces layout so the grid can be rendered without being shown in a window.
' getPrintGridVisual overwrites grid1's row and span, so returnPrintGrid must be called afterwards
' with the original cell values.
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Media

Public Class PrintWPFFunctions
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Puts grid1 back in MainGrid at its page cell after a print, failed or not, wherever
    ''' getPrintGridVisual left it.
    ''' </summary>
    Public Shared Sub returnPrintGrid(ByVal MainGrid As Grid, ByVal grid1 As Grid, ByVal row As Integer, ByVal column As Integer, ByVal columnSpan As Integer)
        ' If grid1 already sits in MainGrid, adding it again would fail, because a WPF element can
        ' have only one parent.
        If grid1.Parent Is MainGrid Then Return
        ' grid1 has to leave its current parent before MainGrid can take it. A non-Panel parent
        ' gives Nothing here, and then nothing is removed.
        Dim printGrid As Panel = TryCast(grid1.Parent, Panel)
        If printGrid IsNot Nothing Then printGrid.Children.Remove(grid1)
        Grid.SetRow(grid1, row)
        Grid.SetColumn(grid1, column)
        Grid.SetColumnSpan(grid1, columnSpan)
        MainGrid.Children.Add(grid1)
    End Sub
    Public Shared Function getPrintGridVisual(ByVal Title As String, ByRef MainGrid As Grid, ByRef grid1 As Grid, ByVal pagemargin As Integer, ByVal pagesize As Size) As Grid


        Dim MainPrintGrid As New Grid
        ' Row 3 gets all the leftover height for grid1. The other eight rows size to their content
        ' but never go below 20, so together they take at least 160 of the page height.
        For i As Integer = 0 To 8
            Dim r As New RowDefinition
            If i = 3 Then
                r.Height = New GridLength(1, GridUnitType.Star)
            Else
                r.Height = New GridLength(1, GridUnitType.Auto)
                r.MinHeight = 20
            End If
            MainPrintGrid.RowDefinitions.Add(r)
        Next

        ' Only the middle column stretches, which pushes the column 0 and column 2 texts to the
        ' page edges.
        For i As Integer = 0 To 2
            Dim r As New ColumnDefinition
            If i = 1 Then
                r.Width = New GridLength(1, GridUnitType.Star)
            Else
                r.Width = New GridLength(1, GridUnitType.Auto)
            End If

            MainPrintGrid.ColumnDefinitions.Add(r)
        Next
        MainPrintGrid.Height = pagesize.Height
        MainPrintGrid.Width = pagesize.Width

        'Text
        MainPrintGrid.Children.Add(getHeaderFooterTextblock(1, 0, Title, True))
        'Text
        MainPrintGrid.Children.Add(getHeaderFooterTextblock(1, 2, My.Settings.AccountName, False))

        Dim rectangle1 As New Shapes.Rectangle
        rectangle1.HorizontalAlignment = HorizontalAlignment.Stretch
        rectangle1.Stroke = Brushes.Black
        rectangle1.Margin = New Thickness(0, 10, 0, 10)
        rectangle1.StrokeThickness = 1
        Grid.SetRow(rectangle1, 2)
        Grid.SetColumn(rectangle1, 0)
        Grid.SetColumnSpan(rectangle1, 3)

        MainPrintGrid.Children.Add(rectangle1)


        ' grid1 disappears from the screen from here until returnPrintGrid runs.
        MainGrid.Children.Remove(grid1)
        Grid.SetRow(grid1, 3)
        Grid.SetColumnSpan(grid1, 3)
        MainPrintGrid.Children.Add(grid1)

        Dim rectangle2 As New Shapes.Rectangle
        rectangle2.HorizontalAlignment = HorizontalAlignment.Stretch
        rectangle2.Stroke = Brushes.Black
        Grid.SetColumnSpan(rectangle2, 3)
        rectangle2.Margin = New Thickness(0, 10, 0, 10)
        rectangle2.StrokeThickness = 1
        Grid.SetRow(rectangle2, 4)
        Grid.SetColumn(rectangle2, 0)
        MainPrintGrid.Children.Add(rectangle2)

        MainPrintGrid.Children.Add(getHeaderFooterTextblock(5, 0, My.Settings.Website, True))
        MainPrintGrid.Children.Add(getHeaderFooterTextblock(5, 2, "page 1 of 1", False))

        MainPrintGrid.Children.Add(getHeaderFooterTextblock(6, 0, "Date printed: " & Now.ToString, True))


        ' The grid is not hosted anywhere, so layout is forced here. Arrange offsets it by
        ' pagemargin on both axes at full page size.
        MainPrintGrid.Measure(pagesize)
        MainPrintGrid.Arrange(New Rect(pagemargin, pagemargin, pagesize.Width, pagesize.Height))

        Return MainPrintGrid
    End Function
    ''' <summary>
    ''' Builds one Arial 10 line spanning two columns from col. When alignLeft is False the line is
    ''' right-aligned.
    ''' </summary>
    Private Shared Function getHeaderFooterTextblock(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, Optional ByVal alignLeft As Boolean = True) As TextBlock
        Dim block As New TextBlock
        If alignLeft Then
            block.Margin = New Thickness(0, 0, 0, 0)
        Else
            block.HorizontalAlignment = Windows.HorizontalAlignment.Right
            block.Margin = New Thickness(0, 0, 0, 0)
        End If
        block.Text = Text
        block.VerticalAlignment = Windows.VerticalAlignment.Center
        block.FontSize = 10
        block.FontWeight = FontWeights.Normal
        block.FontFamily = New FontFamily("Arial")
        Grid.SetRow(block, row)
        Grid.SetColumn(block, col)
        Grid.SetColumnSpan(block, 2)
        Return block
    End Function
End Class
