Imports System.Globalization

Namespace SimpleChart.Charts

    ''' <summary>The bar a user clicked: its tooltip text, the value it shows under its label.</summary>
    Public Class BarEventArgs
        Inherits EventArgs
        ''' <summary>
        ''' Each bar's click handler sets this to that bar's tooltip string, so a listener gets the
        ''' text, not the data row.
        ''' </summary>
        Public Property BarObject As Object
    End Class

    ''' <summary>
    ''' A bar chart of the first table of DataSource: one group of bars per row, labelled from
    ''' XAxisField, one bar per ValueField column. Generate draws it, and it redraws when resized.
    ''' </summary>
    Public Class BarChart
        Inherits UserControl

        ''' <summary>
        ''' Colours follow the field's position in ValueField and wrap round, so a fifth field takes
        ''' the first colour again.
        ''' </summary>
        Private Shared ReadOnly Fills As Brush() = {Brushes.SteelBlue, Brushes.SeaGreen, Brushes.Goldenrod, Brushes.Firebrick}
        ''' <summary>
        ''' Clipping keeps tick and value labels placed near the edges from drawing outside the plot
        ''' area.
        ''' </summary>
        Private ReadOnly m_Plot As New Canvas With {.ClipToBounds = True}
        Private ReadOnly m_Title As New TextBlock With {.FontWeight = FontWeights.Bold, .HorizontalAlignment = HorizontalAlignment.Center}
        Private ReadOnly m_XAxis As New TextBlock With {.HorizontalAlignment = HorizontalAlignment.Center}

        Public Property Title As String
        Public Property XAxisText As String
        Public Property XAxisField As String
        ''' <summary>The columns drawn as bars.</summary>
        Public Property ValueField As New List(Of String)
        ''' <summary>Tooltip of a bar; {field} stands for the bar's value.</summary>
        Public Property ToolTipText As String
        Public Property DataSource As DataSet
        ''' <summary>Thins the axis labels out so that they do not overlap.</summary>
        Public Property SmartAxisLabel As Boolean
        Public Property ShowHorizontalGridLine As Boolean
        Public Property ShowValueOnBar As Boolean

        Public Event BarClickHandler(sender As Object, e As BarEventArgs)

        Public Sub New()
            ' Title over the bars over the axis caption.
            Dim root As New Grid
            For Each element As UIElement In {m_Title, m_Plot, m_XAxis}
                ' The plot row takes all the remaining height, and the title and caption rows size
                ' to their text.
                root.RowDefinitions.Add(New RowDefinition With {.Height = If(element Is m_Plot, New GridLength(1, GridUnitType.Star), GridLength.Auto)})
                ' Children.Add returns the new child's index, which is also its row here: title 0,
                ' plot 1, caption 2.
                Grid.SetRow(element, root.Children.Add(element))
            Next
            Content = root
            ' Draw sizes everything from the plot's actual size, which is zero before layout. A
            ' Generate called before the control is shown therefore draws nothing until this
            ' handler runs.
            AddHandler m_Plot.SizeChanged, Sub(sender, e) Draw()
        End Sub

        ''' <summary>Clears the bars and the settings, ValueField included.</summary>
        Public Sub Reset()
            ValueField.Clear()
            Title = "" : XAxisText = "" : XAxisField = "" : ToolTipText = ""
            DataSource = Nothing
            SmartAxisLabel = False : ShowHorizontalGridLine = False : ShowValueOnBar = False
            ' With DataSource Nothing, this empties the title, the caption and the plot.
            Generate()
        End Sub

        Public Sub Generate()
            m_Title.Text = Title
            m_XAxis.Text = XAxisText
            Draw()
        End Sub

        Private Function Label(text As String, size As Double) As TextBlock
            Return New TextBlock With {.Text = text, .FontSize = size}
        End Function

        Private Sub Draw()
            m_Plot.Children.Clear()
            ' The plot is cleared first, so every early return leaves it blank instead of showing
            ' old bars.
            If DataSource Is Nothing OrElse DataSource.Tables.Count = 0 OrElse ValueField.Count = 0 Then Return
            Dim rows As DataRowCollection = DataSource.Tables(0).Rows
            ' 18 pixels under the bars are kept for the axis labels, which are placed at h + 2.
            Dim w As Double = m_Plot.ActualWidth, h As Double = m_Plot.ActualHeight - 18
            If rows.Count = 0 OrElse w <= 0 OrElse h <= 0 Then Return
            Dim high As Double = 0
            For Each row As DataRow In rows
                For Each field As String In ValueField
                    ' The tallest value over all rows and drawn fields scales every bar. Nulls are
                    ' skipped, and because high starts at 0, negative values never lower it.
                    If Not IsDBNull(row(field)) Then high = Math.Max(high, Convert.ToDouble(row(field)))
                Next
            Next
            ' If all values are zero, null or negative, high stays 0 and the heights would divide
            ' by zero, so 1 is used instead.
            If high = 0 Then high = 1
            If ShowHorizontalGridLine Then
                For t As Integer = 1 To 4
                    ' Four lines at quarter heights: with h = 200 they sit at y 150, 100, 50 and
                    ' 0, labelled high/4 up to high.
                    Dim y As Double = h - h * t / 4
                    m_Plot.Children.Add(New Line With {.X1 = 0, .X2 = w, .Y1 = y, .Y2 = y, .Stroke = Brushes.LightGray})
                    Dim tick As TextBlock = Label((high * t / 4).ToString("N0"), 9)
                    Canvas.SetTop(tick, y)
                    m_Plot.Children.Add(tick)
                Next
            End If
            Dim band As Double = w / rows.Count
            ' Each row gets an equal band, and its bars share the middle 80% of it. For example, w
            ' = 600 with 3 rows gives 200-pixel bands; with 2 fields each bar is 80 wide and
            ' starts 20 into its band.
            Dim barWidth As Double = band * 0.8 / ValueField.Count
            ' This gives about one label per 50 pixels: 30 rows over 600 pixels gives Ceiling(2.5)
            ' = 3, so rows 0, 3, 6 and so on are labelled. Without SmartAxisLabel every row is
            ' labelled.
            Dim every As Integer = If(SmartAxisLabel, CInt(Math.Ceiling(rows.Count * 50 / w)), 1)
            For r As Integer = 0 To rows.Count - 1
                If r Mod every = 0 AndAlso Not String.IsNullOrEmpty(XAxisField) Then
                    Dim axisLabel As TextBlock = Label(Convert.ToString(rows(r)(XAxisField)), 10)
                    Canvas.SetLeft(axisLabel, band * r + 2)
                    Canvas.SetTop(axisLabel, h + 2)
                    m_Plot.Children.Add(axisLabel)
                End If
                For f As Integer = 0 To ValueField.Count - 1
                    ' A null value is drawn as a bar of zero height.
                    Dim value As Double = If(IsDBNull(rows(r)(ValueField(f))), 0, Convert.ToDouble(rows(r)(ValueField(f))))
                    Dim shown As String = value.ToString("N2", CultureInfo.CurrentCulture)
                    ' With no ToolTipText the tooltip is the value alone; otherwise each {field}
                    ' is replaced, so "Sales {field}" with 1234.5 reads "Sales 1,234.50" in an
                    ' English culture.
                    Dim tip As String = If(String.IsNullOrEmpty(ToolTipText), shown, ToolTipText.Replace("{field}", shown))
                    ' Negative values give zero height, because a Rectangle's Height cannot be
                    ' negative.
                    Dim bar As New Rectangle With {.Width = barWidth, .Height = Math.Max(h * value / high, 0),
                        .Fill = Fills(f Mod Fills.Length), .ToolTip = tip, .Cursor = Cursors.Hand}
                    Dim left As Double = band * r + band * 0.1 + barWidth * f
                    Canvas.SetLeft(bar, left)
                    Canvas.SetTop(bar, h - bar.Height)
                    ' tip is declared inside the loop, so each handler keeps its own bar's text.
                    AddHandler bar.MouseLeftButtonUp, Sub(sender, e) RaiseEvent BarClickHandler(Me, New BarEventArgs With {.BarObject = tip})
                    m_Plot.Children.Add(bar)
                    If ShowValueOnBar Then
                        Dim text As TextBlock = Label(value.ToString("N0"), 9)
                        Canvas.SetLeft(text, left)
                        ' The value sits 12 pixels above its bar and is held at the top edge for
                        ' bars that reach it.
                        Canvas.SetTop(text, Math.Max(h - bar.Height - 12, 0))
                        m_Plot.Children.Add(text)
                    End If
                Next
            Next
        End Sub
    End Class

End Namespace
