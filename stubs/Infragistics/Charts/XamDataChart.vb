' Stands in for the Infragistics WPF data chart for this project: a category x axis, a numeric
' y axis fitted to the series' values, line series with markers, a title and a legend.
Imports System.Collections
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace Infragistics.Controls.Charts

    ''' <summary>Base of the chart: the zoom window (0,0,1,1 when not zoomed).</summary>
    Public Class SeriesViewer
        Inherits Control

        ''' <summary>
        ''' The window is always the full, unzoomed one here, so GetUnscaledValue always maps over
        ''' the whole axis range; the Infragistics chart changes WindowRect as the user zooms or
        ''' pans.
        ''' </summary>
        Public ReadOnly Property WindowRect As Rect
            Get
                Return New Rect(0, 0, 1, 1)
            End Get
        End Property
    End Class

    ''' <summary>A chart: title on top, y axis left, x axis below, series over the plot area.</summary>
    Public Class XamDataChart
        Inherits SeriesViewer

        Public Shared ReadOnly LegendProperty As DependencyProperty = DependencyProperty.Register("Legend", GetType(Legend), GetType(XamDataChart), New FrameworkPropertyMetadata(Nothing, Sub(d, e) CType(d, XamDataChart).Refresh()))

        Private ReadOnly m_Series As New ObservableCollection(Of Series)
        Private ReadOnly m_Axes As New ObservableCollection(Of Axis)
        Private ReadOnly m_Layout As New Grid()
        Private ReadOnly m_Title As New TextBlock() With {.HorizontalAlignment = HorizontalAlignment.Center, .FontWeight = FontWeights.Bold, .Margin = New Thickness(4)}
        Private ReadOnly m_Plot As New Grid() With {.ClipToBounds = True}

        Public Sub New()
            m_Layout.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
            m_Layout.RowDefinitions.Add(New RowDefinition())
            m_Layout.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
            m_Layout.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})
            m_Layout.ColumnDefinitions.Add(New ColumnDefinition())
            Grid.SetColumnSpan(m_Title, 2)
            Grid.SetRow(m_Plot, 1)
            Grid.SetColumn(m_Plot, 1)
            m_Layout.Children.Add(m_Title)
            m_Layout.Children.Add(m_Plot)
            AddVisualChild(m_Layout)
            AddHandler m_Series.CollectionChanged, Sub() Me.PlaceChildren()
            AddHandler m_Axes.CollectionChanged, Sub() Me.PlaceChildren()
        End Sub

        Public ReadOnly Property Series As ObservableCollection(Of Series)
            Get
                Return m_Series
            End Get
        End Property

        Public ReadOnly Property Axes As ObservableCollection(Of Axis)
            Get
                Return m_Axes
            End Get
        End Property

        ''' <summary>
        ''' Only the text is kept: a title set to any object reads back as its string in the current
        ''' culture, while the Infragistics chart keeps the object itself.
        ''' </summary>
        Public Property Title As Object
            Get
                Return m_Title.Text
            End Get
            Set(value As Object)
                m_Title.Text = Convert.ToString(value, CultureInfo.CurrentCulture)
            End Set
        End Property

        Public Property Legend As Legend
            Get
                Return CType(GetValue(LegendProperty), Legend)
            End Get
            Set(value As Legend)
                SetValue(LegendProperty, value)
            End Set
        End Property

        ''' <summary>Places the axes and series in the layout.</summary>
        Private Sub PlaceChildren()
            For Each el In m_Layout.Children.OfType(Of Axis)().ToList()
                m_Layout.Children.Remove(el)
            Next
            m_Plot.Children.Clear()
            For Each a In m_Axes
                a.Chart = Me
                Dim isX = TypeOf a Is CategoryXAxis
                Grid.SetRow(a, If(isX, 2, 1))
                Grid.SetColumn(a, If(isX, 1, 0))
                m_Layout.Children.Add(a)
            Next
            For Each s In m_Series
                s.Chart = Me
                m_Plot.Children.Add(s)
            Next
            Me.Refresh()
        End Sub

        ''' <summary>Redraws axes, series and the legend.</summary>
        Friend Sub Refresh()
            For Each a In m_Axes
                a.InvalidateVisual()
            Next
            For Each s In m_Series
                s.InvalidateVisual()
            Next
            If Me.Legend IsNot Nothing Then Me.Legend.Fill(m_Series)
        End Sub

        Protected Overrides ReadOnly Property VisualChildrenCount As Integer
            Get
                Return 1
            End Get
        End Property

        Protected Overrides Function GetVisualChild(ByVal index As Integer) As Visual
            Return m_Layout
        End Function

        Friend Shared Function Text(ByVal s As String, ByVal size As Double, ByVal brush As Brush, ByVal v As Visual) As FormattedText
            Return New FormattedText(s, CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface("Segoe UI"), size, brush, VisualTreeHelper.GetDpi(v).PixelsPerDip)
        End Function
    End Class

    ''' <summary>Foreground of an axis title.</summary>
    Public Class TitleSettings
        Public Property Foreground As Brush = Brushes.Black
    End Class

    ''' <summary>Visibility of an axis' labels.</summary>
    Public Class AxisLabelSettings
        Public Property Visibility As Visibility = Visibility.Visible
    End Class

    ''' <summary>The zoom window, the pixel viewport and the direction used to convert positions.</summary>
    Public Class ScalerParams
        Friend ReadOnly Window As Rect
        Friend ReadOnly Viewport As Rect
        Friend ReadOnly Inverted As Boolean

        Public Sub New(ByVal windowRect As Rect, ByVal viewportRect As Rect, ByVal isInverted As Boolean)
            Me.Window = windowRect
            Me.Viewport = viewportRect
            Me.Inverted = isInverted
        End Sub
    End Class

    ''' <summary>Base of the axes: title and conversion from pixels to axis values.</summary>
    Public MustInherit Class Axis
        Inherits FrameworkElement
        Friend Chart As XamDataChart

        Public Property Title As Object
        Public Property TitleSettings As TitleSettings
        Public Property IsInverted As Boolean

        ''' <summary>The axis range (minimum, maximum) in unscaled units.</summary>
        Friend MustOverride Function Range() As Point

        ''' <summary>The axis value at a pixel position of the viewport.</summary>
        Public Function GetUnscaledValue(ByVal value As Double, ByVal p As ScalerParams) As Double
            Dim isX = TypeOf Me Is CategoryXAxis
            Dim frac = If(isX, (value - p.Viewport.Left) / p.Viewport.Width, 1 - (value - p.Viewport.Top) / p.Viewport.Height)
            If p.Inverted Then frac = 1 - frac
            frac = If(isX, p.Window.Left + frac * p.Window.Width, (1 - p.Window.Bottom) + frac * p.Window.Height)
            Dim r = Me.Range()
            Return r.X + frac * (r.Y - r.X)
        End Function

        ''' <summary>Pixel position of a value along a length.</summary>
        Friend Function Scale(ByVal value As Double, ByVal length As Double) As Double
            Dim r = Me.Range()
            Dim frac = If(r.Y = r.X, 0.5, (value - r.X) / (r.Y - r.X))
            If Me.IsInverted Then frac = 1 - frac
            Return If(TypeOf Me Is CategoryXAxis, frac * length, (1 - frac) * length)
        End Function

        Protected ReadOnly Property TitleBrush As Brush
            Get
                Return If(Me.TitleSettings Is Nothing, Brushes.Black, Me.TitleSettings.Foreground)
            End Get
        End Property
    End Class

    ''' <summary>X axis of categories: item i spans (i, i+1]; labels from the Label path, e.g. "{NoteName}".</summary>
    Public Class CategoryXAxis
        Inherits Axis
        Private m_ItemsSource As IEnumerable
        Private ReadOnly m_LabelSettings As New AxisLabelSettings()

        Public Sub New()
            Me.Height = 60
        End Sub

        Public Property ItemsSource As IEnumerable
            Get
                Return m_ItemsSource
            End Get
            Set(value As IEnumerable)
                m_ItemsSource = value
                If Me.Chart IsNot Nothing Then Me.Chart.Refresh()
            End Set
        End Property

        Public Property Label As Object
        Public Property Interval As Double = 1

        Public ReadOnly Property LabelSettings As AxisLabelSettings
            Get
                Return m_LabelSettings
            End Get
        End Property

        Friend Function Items() As List(Of Object)
            Return If(m_ItemsSource Is Nothing, New List(Of Object), m_ItemsSource.Cast(Of Object)().ToList())
        End Function

        Friend Overrides Function Range() As Point
            Return New Point(0, Me.Items().Count)
        End Function

        Private Function LabelOf(ByVal item As Object) As String
            Dim path = Convert.ToString(Me.Label)
            If String.IsNullOrEmpty(path) Then Return Convert.ToString(item)
            Dim name = path.Trim("{"c, "}"c)
            Dim pd = TypeDescriptor.GetProperties(item).Find(name, True)
            Return If(pd Is Nothing, path, Convert.ToString(pd.GetValue(item), CultureInfo.CurrentCulture))
        End Function

        Protected Overrides Sub OnRender(ByVal dc As DrawingContext)
            dc.DrawLine(New Pen(Brushes.Gray, 1), New Point(0, 0), New Point(ActualWidth, 0))
            Dim items = Me.Items()
            Dim stepBy = Math.Max(1, CInt(Math.Round(Me.Interval)))
            If Me.LabelSettings.Visibility = Visibility.Visible Then
                For i = 0 To items.Count - 1 Step stepBy
                    Dim ft = XamDataChart.Text(Me.LabelOf(items(i)), 10, Brushes.Black, Me)
                    ft.MaxTextWidth = Math.Max(10, ActualWidth / Math.Max(1, items.Count) * stepBy)
                    ft.MaxLineCount = 2
                    dc.DrawText(ft, New Point(Me.Scale(i + 0.5, ActualWidth) - ft.Width / 2, 4))
                Next
            End If
            Dim t = XamDataChart.Text(Convert.ToString(Me.Title), 12, Me.TitleBrush, Me)
            dc.DrawText(t, New Point((ActualWidth - t.Width) / 2, ActualHeight - t.Height))
        End Sub
    End Class

    ''' <summary>Y axis of numbers, fitted to the values of the series drawn on it.</summary>
    Public Class NumericYAxis
        Inherits Axis

        Public Sub New()
            Me.Width = 80
        End Sub

        ''' <summary>
        ''' The range is always fitted to the data, and this stub has no MinimumValue or
        ''' MaximumValue to set it, unlike the Infragistics axis. Values 10 to 30 give a pad of 1,
        ''' so 9 to 31. A single value v gets a pad of max(1, 5% of |v|). No values give 0 to 1.
        ''' </summary>
        Friend Overrides Function Range() As Point
            Dim values = If(Me.Chart Is Nothing, New List(Of Double), Me.Chart.Series.OfType(Of LineSeries)().Where(Function(s) s.YAxis Is Me).SelectMany(Function(s) s.Values()).ToList())
            If values.Count = 0 Then Return New Point(0, 1)
            Dim lo = values.Min(), hi = values.Max()
            Dim pad = If(hi > lo, (hi - lo) * 0.05, Math.Max(1, Math.Abs(hi) * 0.05))
            Return New Point(lo - pad, hi + pad)
        End Function

        Protected Overrides Sub OnRender(ByVal dc As DrawingContext)
            dc.DrawLine(New Pen(Brushes.Gray, 1), New Point(ActualWidth, 0), New Point(ActualWidth, ActualHeight))
            Dim r = Me.Range()
            For i = 0 To 5
                Dim v = r.X + (r.Y - r.X) * i / 5
                Dim ft = XamDataChart.Text(v.ToString("G4", CultureInfo.CurrentCulture), 10, Brushes.Black, Me)
                Dim y = Me.Scale(v, ActualHeight)
                dc.DrawText(ft, New Point(ActualWidth - ft.Width - 4, y - ft.Height / 2))
            Next
            Dim t = XamDataChart.Text(Convert.ToString(Me.Title), 12, Me.TitleBrush, Me)
            dc.PushTransform(New RotateTransform(-90))
            dc.DrawText(t, New Point(-(ActualHeight + t.Width) / 2, 0))
            dc.Pop()
        End Sub
    End Class

    ''' <summary>Base of the series, laid over the plot area.</summary>
    Public MustInherit Class Series
        Inherits FrameworkElement
        Friend Chart As XamDataChart

        Public ReadOnly Property SeriesViewer As SeriesViewer
            Get
                Return Me.Chart
            End Get
        End Property

        ''' <summary>Text shown in the legend.</summary>
        Public Property Title As Object
    End Class

    ''' <summary>Marker drawn at each point of a line series.</summary>
    Public Enum MarkerType
        ''' <summary>
        ''' Only these four marker kinds exist here, and None draws nothing in DrawMarker; the
        ''' Infragistics enumeration has more kinds, such as Triangle.
        ''' </summary>
        None
        Circle
        Diamond
        Square
    End Enum

    ''' <summary>A line through the ValueMemberPath values of ItemsSource, one point per category.</summary>
    Public Class LineSeries
        Inherits Series

        Public Property Thickness As Double = 1
        Public Property MarkerType As MarkerType = MarkerType.Circle
        Public Property MarkerBrush As Brush
        Public Property Brush As Brush = Brushes.Black
        ''' <summary>Accepted; no hover highlight here.</summary>
        Public Property IsHighlightingEnabled As Boolean
        ''' <summary>Accepted; no animation here.</summary>
        Public Property IsTransitionInEnabled As Boolean
        Public Property ItemsSource As IEnumerable
        Public Property ValueMemberPath As String
        Public Property XAxis As CategoryXAxis
        Public Property YAxis As NumericYAxis

        Friend Function Values() As List(Of Double)
            Dim result As New List(Of Double)
            If Me.ItemsSource Is Nothing Then Return result
            For Each item In Me.ItemsSource
                Dim pd = TypeDescriptor.GetProperties(item).Find(Me.ValueMemberPath, True)
                result.Add(If(pd Is Nothing, Double.NaN, Convert.ToDouble(pd.GetValue(item), CultureInfo.CurrentCulture)))
            Next
            Return result.Where(Function(v) Not Double.IsNaN(v)).ToList()
        End Function

        Protected Overrides Sub OnRender(ByVal dc As DrawingContext)
            If Me.XAxis Is Nothing OrElse Me.YAxis Is Nothing Then Return
            Dim pts = Me.Values().Select(Function(v, i) New Point(Me.XAxis.Scale(i + 0.5, ActualWidth), Me.YAxis.Scale(v, ActualHeight))).ToList()
            Dim pen As New Pen(Me.Brush, Me.Thickness)
            For i = 1 To pts.Count - 1
                dc.DrawLine(pen, pts(i - 1), pts(i))
            Next
            For Each p In pts
                DrawMarker(dc, Me.MarkerType, If(Me.MarkerBrush, Me.Brush), p)
            Next
        End Sub

        Friend Shared Sub DrawMarker(ByVal dc As DrawingContext, ByVal kind As MarkerType, ByVal fill As Brush, ByVal p As Point)
            Select Case kind
                Case MarkerType.Circle
                    dc.DrawEllipse(fill, Nothing, p, 3.5, 3.5)
                Case MarkerType.Square
                    dc.DrawRectangle(fill, Nothing, New Rect(p.X - 3.5, p.Y - 3.5, 7, 7))
                Case MarkerType.Diamond
                    Dim g As New StreamGeometry()
                    Using ctx = g.Open()
                        ctx.BeginFigure(New Point(p.X, p.Y - 4.5), True, True)
                        ctx.PolyLineTo({New Point(p.X + 4.5, p.Y), New Point(p.X, p.Y + 4.5), New Point(p.X - 4.5, p.Y)}, False, False)
                    End Using
                    dc.DrawGeometry(fill, Nothing, g)
            End Select
        End Sub
    End Class

    ''' <summary>Lists each series' title beside its line colour and marker.</summary>
    Public Class Legend
        Inherits Control
        Private ReadOnly m_Panel As New StackPanel()

        Public Sub New()
            AddVisualChild(m_Panel)
        End Sub

        Friend Sub Fill(ByVal series As IEnumerable(Of Series))
            m_Panel.Children.Clear()
            ' Only line series are listed, each as a 20-pixel line in its brush beside its title,
            ' with no marker drawn; the Infragistics legend also shows each series' marker.
            For Each s In series.OfType(Of LineSeries)()
                Dim row As New StackPanel() With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(2)}
                row.Children.Add(New Shapes.Line() With {.X2 = 20, .Y1 = 7, .Y2 = 7, .Stroke = s.Brush, .StrokeThickness = 2})
                row.Children.Add(New TextBlock() With {.Text = Convert.ToString(s.Title), .Margin = New Thickness(4, 0, 0, 0)})
                m_Panel.Children.Add(row)
            Next
        End Sub

        Protected Overrides ReadOnly Property VisualChildrenCount As Integer
            Get
                Return 1
            End Get
        End Property

        Protected Overrides Function GetVisualChild(ByVal index As Integer) As Visual
            Return m_Panel
        End Function
    End Class

End Namespace
