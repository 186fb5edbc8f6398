' Stand-in for the WPF Toolkit's charting (assembly System.Windows.Controls.DataVisualization.Toolkit,
' namespace System.Windows.Controls.DataVisualization.Charting), with the members the program uses:
' Chart (Series, Title, LegendTitle), ColumnSeries and LineSeries (ItemsSource, IndependentValueBinding,
' DependentValueBinding, Title, DataPointStyle) and the data points that styles target. The chart
' lays out a title, a legend and a plot area that draws the columns and lines of its series.
Imports System.Collections
Imports System.Collections.ObjectModel
Imports System.Globalization

Namespace System.Windows.Controls.DataVisualization.Charting

    Public Class DataPoint
        Inherits Control
    End Class

    Public Class ColumnDataPoint
        Inherits DataPoint
    End Class

    Public Class LineDataPoint
        Inherits DataPoint
    End Class

    ''' <summary>
    ''' A series of points read from ItemsSource through the two bindings. The chart reads it when
    ''' the series is added, as the program sets every property first.
    ''' </summary>
    Public MustInherit Class DataPointSeries
        Public Property IndependentValueBinding As BindingBase
        Public Property DependentValueBinding As BindingBase
        ''' <summary>
        ''' The toolkit makes ItemsSource a dependency property and updates the chart when a
        ''' collection that raises change notifications changes; here it is a plain property read
        ''' only when the plot redraws, so changing it, or the items in it, after the series is
        ''' added does not redraw the chart.
        ''' </summary>
        Public Property ItemsSource As IEnumerable
        Public Property Title As Object
        Public Property DataPointStyle As Style

        Protected MustOverride Function NewDataPoint() As DataPoint

        ''' <summary>The Background that DataPointStyle gives a point, or the fallback.</summary>
        Friend Function Fill(fallback As Brush) As Brush
            ' Only the Background setter of DataPointStyle has any effect here, and it colours the
            ' whole series and its legend entry; the toolkit applies the whole style, templates
            ' included, to every data point.
            If DataPointStyle Is Nothing Then Return fallback
            Dim point As DataPoint = NewDataPoint()
            point.Style = DataPointStyle
            Return If(point.Background, fallback)
        End Function

        ''' <summary>The (category, value) pairs whose dependent value is a number.</summary>
        Friend Function Points() As List(Of KeyValuePair(Of String, Double))
            Dim result As New List(Of KeyValuePair(Of String, Double))
            If ItemsSource Is Nothing Then Return result
            For Each item As Object In ItemsSource
                Dim y As Object = Evaluate(DependentValueBinding, item)
                Dim number As Double
                If y Is Nothing OrElse TypeOf y Is DBNull OrElse
                    Not Double.TryParse(Convert.ToString(y, CultureInfo.InvariantCulture), NumberStyles.Any, CultureInfo.InvariantCulture, number) Then Continue For
                Dim x As Object = Evaluate(IndependentValueBinding, item)
                Dim key As String = If(TypeOf x Is Date, CDate(x).ToShortDateString(), Convert.ToString(x))
                result.Add(New KeyValuePair(Of String, Double)(key, number))
            Next
            Return result
        End Function

        Private Class Probe
            Inherits FrameworkElement
            Public Shared ReadOnly ValueProperty As DependencyProperty =
                DependencyProperty.Register("Value", GetType(Object), GetType(Probe))
        End Class

        Private Shared Function Evaluate(binding As BindingBase, item As Object) As Object
            If binding Is Nothing Then Return item
            Dim p As New Probe With {.DataContext = item}
            BindingOperations.SetBinding(p, Probe.ValueProperty, binding)
            Return p.GetValue(Probe.ValueProperty)
        End Function
    End Class

    Public Class ColumnSeries
        Inherits DataPointSeries
        Protected Overrides Function NewDataPoint() As DataPoint
            Return New ColumnDataPoint()
        End Function
    End Class

    Public Class LineSeries
        Inherits DataPointSeries
        Protected Overrides Function NewDataPoint() As DataPoint
            Return New LineDataPoint()
        End Function
    End Class

    Public Class Chart
        Inherits ContentControl

        Public Shared ReadOnly TitleProperty As DependencyProperty = DependencyProperty.Register(
            "Title", GetType(Object), GetType(Chart), New PropertyMetadata(Nothing, AddressOf OnHeadingChanged))
        Public Shared ReadOnly LegendTitleProperty As DependencyProperty = DependencyProperty.Register(
            "LegendTitle", GetType(Object), GetType(Chart), New PropertyMetadata(Nothing, AddressOf OnHeadingChanged))

        ''' <summary>
        ''' The toolkit takes series colours from the chart's Palette of resource dictionaries,
        ''' which the program can replace; here this fixed list of eight brushes is cycled by series
        ''' index and cannot be changed.
        ''' </summary>
        Private Shared ReadOnly Palette As Brush() = {Brushes.SteelBlue, Brushes.ForestGreen, Brushes.Goldenrod,
            Brushes.Firebrick, Brushes.MediumPurple, Brushes.Teal, Brushes.DarkOrange, Brushes.SlateGray}

        Private ReadOnly m_Series As New ObservableCollection(Of DataPointSeries)
        Private ReadOnly m_TitleHost As New ContentPresenter With {.HorizontalAlignment = HorizontalAlignment.Center}
        Private ReadOnly m_Legend As New StackPanel With {.Margin = New Thickness(8, 4, 4, 4), .VerticalAlignment = VerticalAlignment.Center}
        Private ReadOnly m_Plot As PlotArea

        Public Sub New()
            m_Plot = New PlotArea(Me)
            Dim root As New DockPanel
            DockPanel.SetDock(m_TitleHost, Dock.Top)
            DockPanel.SetDock(m_Legend, Dock.Right)
            root.Children.Add(m_TitleHost)
            root.Children.Add(m_Legend)
            root.Children.Add(m_Plot)
            Content = root
            AddHandler m_Series.CollectionChanged, Sub(sender, e) Refresh()
        End Sub

        Public ReadOnly Property Series As Collection(Of DataPointSeries)
            Get
                Return m_Series
            End Get
        End Property

        Public Property Title As Object
            Get
                Return GetValue(TitleProperty)
            End Get
            Set(value As Object)
                SetValue(TitleProperty, value)
            End Set
        End Property

        Public Property LegendTitle As Object
            Get
                Return GetValue(LegendTitleProperty)
            End Get
            Set(value As Object)
                SetValue(LegendTitleProperty, value)
            End Set
        End Property

        Private Shared Sub OnHeadingChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            DirectCast(d, Chart).Refresh()
        End Sub

        Friend Function SeriesFill(index As Integer) As Brush
            Return m_Series(index).Fill(Palette(index Mod Palette.Length))
        End Function

        ''' <summary>Rebuilds the title and legend and redraws the plot.</summary>
        Friend Sub Refresh()
            m_TitleHost.Content = Title
            m_Legend.Children.Clear()
            If LegendTitle IsNot Nothing Then m_Legend.Children.Add(New TextBlock With {.Text = LegendTitle.ToString(), .FontWeight = FontWeights.Bold})
            For i As Integer = 0 To m_Series.Count - 1
                Dim entry As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 2, 0, 2)}
                entry.Children.Add(New Shapes.Rectangle With {.Width = 10, .Height = 10, .Fill = SeriesFill(i), .Margin = New Thickness(0, 0, 4, 0)})
                entry.Children.Add(New TextBlock With {.Text = Convert.ToString(m_Series(i).Title)})
                m_Legend.Children.Add(entry)
            Next
            m_Plot.InvalidateVisual()
        End Sub

        ''' <summary>Draws the axes, the columns side by side in each category and the lines.</summary>
        Private Class PlotArea
            Inherits FrameworkElement
            Private ReadOnly m_Chart As Chart

            Public Sub New(chart As Chart)
                m_Chart = chart
                ClipToBounds = True
            End Sub

            Private Function Label(text As String) As FormattedText
                Return New FormattedText(text, CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface("Segoe UI"),
                                         10, Brushes.Black, VisualTreeHelper.GetDpi(Me).PixelsPerDip)
            End Function

            Protected Overrides Sub OnRender(dc As DrawingContext)
                Dim all As New List(Of List(Of KeyValuePair(Of String, Double)))
                Dim categories As New List(Of String)
                Dim low As Double = 0, high As Double = 0
                For Each s As DataPointSeries In m_Chart.m_Series
                    Dim pts = s.Points()
                    all.Add(pts)
                    For Each p In pts
                        If Not categories.Contains(p.Key) Then categories.Add(p.Key)
                        low = Math.Min(low, p.Value)
                        high = Math.Max(high, p.Value)
                    Next
                Next
                If categories.Count = 0 Then Return
                If high = low Then high = low + 1
                Const left As Double = 56, bottom As Double = 20, top As Double = 6
                Dim w As Double = ActualWidth - left - 4, h As Double = ActualHeight - bottom - top
                If w <= 0 OrElse h <= 0 Then Return
                Dim yOf = Function(v As Double) top + h - (v - low) / (high - low) * h
                Dim axis As New Pen(Brushes.Gray, 1)
                Dim grid As New Pen(Brushes.LightGray, 0.5)
                For t As Integer = 0 To 5
                    Dim v As Double = low + (high - low) * t / 5
                    dc.DrawLine(grid, New Point(left, yOf(v)), New Point(left + w, yOf(v)))
                    Dim ft = Label(v.ToString("N0"))
                    dc.DrawText(ft, New Point(left - ft.Width - 4, yOf(v) - ft.Height / 2))
                Next
                dc.DrawLine(axis, New Point(left, top), New Point(left, top + h))
                dc.DrawLine(axis, New Point(left, yOf(0)), New Point(left + w, yOf(0)))
                Dim band As Double = w / categories.Count
                Dim columns As Integer = m_Chart.m_Series.Where(Function(s) TypeOf s Is ColumnSeries).Count()
                Dim labelStep As Integer = CInt(Math.Ceiling(categories.Count * 60 / w))
                For c As Integer = 0 To categories.Count - 1 Step Math.Max(1, labelStep)
                    Dim ft = Label(categories(c))
                    dc.DrawText(ft, New Point(left + band * (c + 0.5) - ft.Width / 2, top + h + 3))
                Next
                Dim column As Integer = 0
                For i As Integer = 0 To all.Count - 1
                    Dim fill As Brush = m_Chart.SeriesFill(i)
                    If TypeOf m_Chart.m_Series(i) Is ColumnSeries Then
                        Dim cw As Double = band * 0.8 / columns
                        For Each p In all(i)
                            Dim x As Double = left + band * categories.IndexOf(p.Key) + band * 0.1 + cw * column
                            Dim y1 As Double = yOf(Math.Max(p.Value, 0)), y2 As Double = yOf(Math.Min(p.Value, 0))
                            dc.DrawRectangle(fill, Nothing, New Rect(x, y1, cw, Math.Max(y2 - y1, 0)))
                        Next
                        column += 1
                    Else
                        Dim pen As New Pen(fill, 2)
                        Dim previous As Point? = Nothing
                        For Each p In all(i)
                            Dim pt As New Point(left + band * (categories.IndexOf(p.Key) + 0.5), yOf(p.Value))
                            If previous.HasValue Then dc.DrawLine(pen, previous.Value, pt)
                            dc.DrawEllipse(fill, Nothing, pt, 3, 3)
                            previous = pt
                        Next
                    End If
                Next
            End Sub
        End Class
    End Class

End Namespace
