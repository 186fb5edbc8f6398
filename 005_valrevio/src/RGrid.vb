' Shared helpers that build WPF elements already placed in a grid cell, and that prepare a paged
' content grid. The text block helpers can attach a Copy context menu; the menu item keeps the
' text in its Tag, and the click handler copies that to the clipboard. SetUpContentGrid works out
' a page's first and last record from the start index and page size, updates the paging labels and
' links, then clears the grid and rebuilds its rows. Because it clears the grid's children,
' content must be added after it runs.
Option Compare Text
Imports System.Windows.Controls
Imports System.Windows

Public Class RGrid
    ''' <summary>
    ''' Returns a horizontal stack panel that stretches over its cells and has an AliceBlue
    ''' background.
    ''' </summary>
    Public Shared Function StackPanel(ByVal row As Integer, ByVal column As Integer, ByVal colspan As Integer) As StackPanel
        Dim sp As New StackPanel
        sp.Orientation = Orientation.Horizontal
        sp.HorizontalAlignment = HorizontalAlignment.Stretch
        sp.VerticalAlignment = VerticalAlignment.Stretch
        sp.Background = Media.Brushes.AliceBlue
        Grid.SetRow(sp, row)
        Grid.SetColumn(sp, column)
        Grid.SetColumnSpan(sp, colspan)
        Return sp
    End Function
    ''' <summary>
    ''' The rectangle gets no Fill, so only its 1-pixel LightBlue outline is drawn.
    ''' </summary>
    Public Shared Function rectangle(ByVal row As Integer, ByVal col As Integer, ByVal colspan As Integer, ByVal VerticalAlignment As VerticalAlignment) As Shapes.Rectangle
        Dim rect As New Shapes.Rectangle
        rect.StrokeThickness = 1
        rect.VerticalAlignment = VerticalAlignment
        rect.Stroke = Media.Brushes.LightBlue
        Grid.SetRow(rect, row)
        Grid.SetColumn(rect, col)
        Grid.SetColumnSpan(rect, colspan)
        Return rect
    End Function
    Public Shared Function Border(ByVal row As Integer, ByVal column As Integer, ByVal colspan As Integer) As Border
        Dim myBorder As New Border
        myBorder.BorderBrush = Media.Brushes.LightGray
        ' With zero thickness the LightGray brush draws nothing until a caller sets a
        ' BorderThickness.
        myBorder.BorderThickness = New Thickness(0, 0, 0, 0)
        Grid.SetRow(myBorder, row)
        Grid.SetColumn(myBorder, column)
        Grid.SetColumnSpan(myBorder, colspan)
        Return myBorder
    End Function
    ''' <summary>
    ''' The Copy item's Tag is set from Text when the block is built, so a later change to the
    ''' block's Text is not what gets copied.
    ''' </summary>
    Public Shared Function ContentTextblock(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal HorizontalAlignment As HorizontalAlignment, Optional ByVal AddCopyHandler As Boolean = True) As TextBlock
        Dim txtblock As New TextBlock
        txtblock.Text = Text
        txtblock.Margin = New Thickness(5, 0, 10, 0)
        txtblock.TextWrapping = TextWrapping.NoWrap
        txtblock.HorizontalAlignment = HorizontalAlignment
        txtblock.VerticalAlignment = VerticalAlignment.Center
        If AddCopyHandler = True Then
            Dim ctxMenu As New ContextMenu
            Dim cmdCopy As New MenuItem
            cmdCopy.Tag = Text
            cmdCopy.Header = "Copy"
            ctxMenu.Items.Add(cmdCopy)
            txtblock.ContextMenu = ctxMenu
            AddHandler cmdCopy.Click, AddressOf ContextMenuCopyTextBlockToClipBoard_Click
        End If
        Grid.SetRow(txtblock, row)
        Grid.SetColumn(txtblock, col)
        Return txtblock
    End Function
    Public Shared Function ContentTextblock(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal HorizontalAlignment As HorizontalAlignment, ByVal fontWeight As FontWeight) As TextBlock
        ' Both styled overloads go through the base overload, so they always get the Copy menu.
        Dim txtblock As TextBlock = ContentTextblock(row, col, Text, HorizontalAlignment)
        txtblock.FontWeight = fontWeight
        Return txtblock
    End Function
    Public Shared Function ContentTextblock(ByVal row As Integer, ByVal col As Integer, ByVal Text As String, ByVal HorizontalAlignment As HorizontalAlignment, ByVal foreGround As Media.Brush) As TextBlock
        Dim txtblockforeGround As TextBlock = ContentTextblock(row, col, Text, HorizontalAlignment)
        txtblockforeGround.Foreground = foreGround
        Return txtblockforeGround
    End Function
    Private Shared Sub ContextMenuCopyTextBlockToClipBoard_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' e.Source is the clicked MenuItem, and its Tag holds the text captured in
        ' ContentTextblock.
        Dim cmd As MenuItem = e.Source
        Clipboard.SetText(cmd.Tag.ToString)
    End Sub
    ''' <summary>
    ''' Intended as a MouseEnter handler on a TextBox: hovering gives the box a border, makes it
    ''' focusable and gives it focus.
    ''' </summary>
    Public Shared Sub TextBoxEditMode_MouseEnter(ByVal sender As Object, ByVal e As Input.MouseEventArgs)
        Dim t As TextBox = e.Source
        t.BorderBrush = Media.Brushes.LightBlue
        t.BorderThickness = New Thickness(1)
        t.Focusable = True
        t.Cursor = Input.Cursors.IBeam
        t.Focus()
    End Sub
    Public Shared Sub SetUpContentGrid(ByRef dg1 As Grid, ByRef rowSpan As Integer, ByRef pagerowstartcount As Integer, ByRef pagerowendcount As Integer, RecordsCount As Integer, ByRef txtRowCount As TextBlock, lblCurrentPage As TextBox, ByRef lblPageCount As TextBlock, ByRef hypNext As Documents.Hyperlink, _
                ByRef hypPrevious As Documents.Hyperlink)
        ' Example: start 20, rowSpan 10, RecordsCount 25 gives an end of 30, clipped to 25. The
        ' label reads "Records Found: 21 - 25 of 25", the current page is Ceiling(21/10) = 3 and
        ' the page count is 3. Next is disabled because end >= count, and Previous is enabled
        ' because start > 0.
        pagerowendcount = pagerowstartcount + rowSpan
        If pagerowendcount > RecordsCount Then
            pagerowendcount = RecordsCount
        End If
        ' With no records the caller's start becomes -1 (it is ByRef). The label then reads "0 - 0
        ' of 0", the current page shows 0 and Previous stays disabled.
        If pagerowstartcount = 0 And pagerowendcount = 0 Then
            pagerowstartcount = -1
        End If
        txtRowCount.Text = "Records Found: " & (pagerowstartcount + 1).ToString & " - " & pagerowendcount.ToString & " of " & RecordsCount.ToString
        lblCurrentPage.Text = (Math.Ceiling((pagerowstartcount + 1) / rowSpan)).ToString
        lblPageCount.Text = (Math.Ceiling(RecordsCount / rowSpan)).ToString
        If RecordsCount < pagerowendcount Then
            hypNext.IsEnabled = False
        ElseIf pagerowendcount >= RecordsCount Then
            hypNext.IsEnabled = False
        Else
            hypNext.IsEnabled = True
        End If
        If pagerowstartcount <= 0 Then
            hypPrevious.IsEnabled = False
        Else
            hypPrevious.IsEnabled = True
        End If
        dg1.Children.Clear()
        dg1.ColumnDefinitions.Clear()
        dg1.RowDefinitions.Clear()
        ' Builds rowSpan + 2 rows, which is 12 rows for a rowSpan of 10. Index 1 sizes to its
        ' content, and every other row shares the remaining height equally.
        For index As Integer = 0 To rowSpan + 1
            Dim r As New RowDefinition
            If index = 1 Then
                r.Height = New GridLength(1, GridUnitType.Auto)
            Else
                r.Height = New GridLength(1, GridUnitType.Star)
            End If
            dg1.RowDefinitions.Add(r)
        Next
    End Sub
    ''' <summary>
    ''' Gives the same page bounds and row rebuild as the overload above, but leaves the paging
    ''' labels and links untouched.
    ''' </summary>
    Public Shared Sub SetUpContentGrid(ByRef dg1 As Grid, ByRef rowSpan As Integer, ByRef pagerowstartcount As Integer, ByRef pagerowendcount As Integer, RecordsCount As Integer)
        pagerowendcount = pagerowstartcount + rowSpan
        If pagerowendcount > RecordsCount Then
            pagerowendcount = RecordsCount
        End If
        If pagerowstartcount = 0 And pagerowendcount = 0 Then
            pagerowstartcount = -1
        End If
        dg1.Children.Clear()
        dg1.ColumnDefinitions.Clear()
        dg1.RowDefinitions.Clear()
        For index As Integer = 0 To rowSpan + 1
            Dim r As New RowDefinition
            If index = 1 Then
                r.Height = New GridLength(1, GridUnitType.Auto)
            Else
                r.Height = New GridLength(1, GridUnitType.Star)
            End If
            dg1.RowDefinitions.Add(r)
        Next
    End Sub
    ''' <summary>
    ''' Shows the date in short-date form and turns the background yellow when the date is before
    ''' Now. Now includes the time of day, so a date for today at midnight is already highlighted.
    ''' </summary>
    Public Shared Function ContentTextblockOrderLate(row As Integer, col As Integer, DateReq As Date, HorizontalAlignment As HorizontalAlignment) As TextBlock
        Dim txtblockLate As TextBlock = ContentTextblock(row, col, DateReq.ToString("d"), HorizontalAlignment)
        If DateReq < Now Then
            txtblockLate.Background = Media.Brushes.Yellow
        Else
            txtblockLate.FontWeight = FontWeights.Normal
        End If
        Return txtblockLate
    End Function
End Class
