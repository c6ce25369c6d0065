' Stands in for the WPF plot control (AspenTech.Visualisation.Controls.Plot.PlotCtrl, which is also
' its IPlot). A plain control: Refresh() redraws every frame - title, legend, axes scaled to the
' data, grid lines, each series as a line with its symbols, and the scooters - and may be called
' from any thread. A right-click raises GetContextActions with a fresh default menu, then shows it.
' Default menu (the callers fix positions 0, 6 and 8; the rest is this stand-in's choice):
' 0 Copy (image), 1 Simple view (hides title and legend), 2 Old presets (restores the view options
' saved by 3), 3 New presets, 4 Grid lines, 5 Copy data (tab-separated points), 6 Scooters >
' (Add scooter, Legend placement > Left / Bottom), 7 Symbols, 8 Delete all scooters.
' A scooter is dragged with the left button when moveable; its right-click menu offers Colour
' (when formattable) and Delete (when deletable). PlotClickEventArgs carries the click in data units;
' DoActionEventArgs carries the PlotClickEventArgs of its menu. A frame always fits its data, so
' GraphLayout.ScrollBarVisibility has nothing to scroll and draws no bar.

Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports AspenTech.Visualisation.Controls.Support

Namespace AspenTech.Visualisation.Controls.Plot

    Public Class PlotCtrl
        Inherits UserControl
        Implements IPlot

        Private ReadOnly m_Canvas As New Canvas With {.ClipToBounds = True}
        Private ReadOnly m_Frames As New List(Of IPlotFrame)
        ''' <summary>
        ''' The frames as drawn by the last Refresh, to turn mouse positions into data values.
        ''' </summary>
        Private ReadOnly m_Drawn As New List(Of DrawnFrame)
        Private m_Dragged As GraphScooter
        Private m_ShowGrid As Boolean = True
        Private m_ShowSymbols As Boolean = True
        Private m_Simple As Boolean
        Private m_Preset As Boolean() = {True, True, False}

        Public Event GetContextActions As EventHandler(Of GetActionsEventArgs(Of PlotClickEventArgs))

        Public Sub New()
            Me.Background = Brushes.White
            Me.Content = Me.m_Canvas
            AddHandler Me.SizeChanged, Sub() Me.Refresh()
        End Sub

#Region "IPlot"

        Public ReadOnly Property Plot As IPlot
            Get
                Return Me
            End Get
        End Property

        Private Function CreateFrame(ByVal bounds As Rect, ByVal layout As GraphLayout) As IPlotFrame Implements IPlot.CreateFrame
            Dim frame As New PlotFrame(bounds, layout)
            Me.m_Frames.Add(frame)
            Return frame
        End Function

        Private ReadOnly Property Frames As IList(Of IPlotFrame) Implements IPlot.Frames
            Get
                Return Me.m_Frames.AsReadOnly()
            End Get
        End Property

        Private Property BackgroundColour As Brush Implements IPlot.BackgroundColour
            Get
                Return Me.Background
            End Get
            Set(ByVal value As Brush)
                Me.Background = value
            End Set
        End Property

#End Region

#Region "Drawing"

        ''' <summary>
        ''' Redraws every frame; from another thread it is queued on the control's thread.
        ''' </summary>
        Public Sub Refresh()
            If Not Me.Dispatcher.CheckAccess() Then
                Me.Dispatcher.BeginInvoke(New Action(AddressOf Me.Refresh))
                Return
            End If
            Me.m_Canvas.Children.Clear()
            Me.m_Drawn.Clear()
            If Me.ActualWidth <= 0 OrElse Me.ActualHeight <= 0 Then Return
            For Each frame As PlotFrame In Me.m_Frames
                Me.DrawFrame(frame)
            Next
        End Sub

        Private Sub DrawFrame(ByVal frame As PlotFrame)
            Dim layout As GraphLayout = frame.GraphLayout
            Dim graph As Graph = layout.Graph
            Dim box As New Rect(frame.Bounds.X * Me.ActualWidth, frame.Bounds.Y * Me.ActualHeight,
                                frame.Bounds.Width * Me.ActualWidth, frame.Bounds.Height * Me.ActualHeight)
            Dim series As IDataSeries() = graph.DataSeriesCollection.ToArray()
            Dim top As Double = box.Top + 4
            If Not Me.m_Simple AndAlso Not String.IsNullOrEmpty(graph.Title) Then
                top += Me.DrawText(graph.Title, box.Left + box.Width / 2, top, 0.5, 0, 15).DesiredSize.Height
            End If

            ' The legend lists the labelled series, left of or under the plot.
            Dim legendWidth, legendHeight As Double
            Dim legend As Panel = If(layout.LegendPosition = GraphElementPosition.Left, New StackPanel(), New WrapPanel With {.Width = Math.Max(0, box.Width - 8)})
            For Each s As IDataSeries In series
                If Not Me.m_Simple AndAlso Not String.IsNullOrEmpty(s.Label) Then
                    Dim entry As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(4, 1, 8, 1)}
                    entry.Children.Add(New Line With {.X2 = 18, .Y1 = 8, .Y2 = 8, .Stroke = New SolidColorBrush(s.LineColour), .StrokeThickness = 2, .Margin = New Thickness(0, 0, 4, 0)})
                    entry.Children.Add(New TextBlock With {.Text = s.Label})
                    legend.Children.Add(entry)
                End If
            Next
            If legend.Children.Count > 0 Then
                legend.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
                If layout.LegendPosition = GraphElementPosition.Left Then
                    legendWidth = legend.DesiredSize.Width
                    Me.Place(legend, box.Left + 2, top + 8)
                Else
                    legendHeight = legend.DesiredSize.Height
                    Me.Place(legend, box.Left + 4, box.Bottom - legendHeight - 2)
                End If
            End If

            Dim area As New Rect(box.Left + legendWidth + 64, top + 8, Math.Max(0, box.Width - legendWidth - 80), Math.Max(0, box.Bottom - legendHeight - 44 - top - 8))
            If area.Width < 20 OrElse area.Height < 20 Then Return

            ' Axes scale to the finite points of every series.
            Dim points(series.Length - 1)() As PlotPoint
            Dim xLow, yLow As Double, xHigh, yHigh As Double
            xLow = Double.PositiveInfinity : yLow = Double.PositiveInfinity
            xHigh = Double.NegativeInfinity : yHigh = Double.NegativeInfinity
            For i As Integer = 0 To series.Length - 1
                points(i) = DirectCast(series(i).DataSource, PlotDataStore).ToArray().Where(Function(p) IsFinite(p.X) AndAlso IsFinite(p.Y)).ToArray()
                For Each p As PlotPoint In points(i)
                    xLow = Math.Min(xLow, p.X) : xHigh = Math.Max(xHigh, p.X)
                    yLow = Math.Min(yLow, p.Y) : yHigh = Math.Max(yHigh, p.Y)
                Next
            Next
            Dim xs As New AxisScale(xLow, xHigh, area.Left, area.Width, False)
            Dim ys As New AxisScale(yLow, yHigh, area.Top, area.Height, True)
            Dim xAxis As GraphAxis = graph.Axes.Axis(PlotAxisID.Bottom)
            Dim yAxis As GraphAxis = graph.Axes.Axis(PlotAxisID.Left)

            For Each v As Double In xs.Ticks()
                Dim px As Double = xs.ToPixel(v)
                If Me.m_ShowGrid Then Me.AddLine(px, area.Top, px, area.Bottom, xAxis.GridColour, 1)
                Me.DrawText(v.ToString("G6"), px, area.Bottom + 3, 0.5, 0)
            Next
            For Each v As Double In ys.Ticks()
                Dim py As Double = ys.ToPixel(v)
                If Me.m_ShowGrid Then Me.AddLine(area.Left, py, area.Right, py, yAxis.GridColour, 1)
                Me.DrawText(v.ToString("G6"), area.Left - 4, py, 1, 0.5)
            Next
            Dim border As New Rectangle With {.Width = area.Width, .Height = area.Height, .Stroke = Brushes.Black}
            Me.Place(border, area.Left, area.Top)
            Me.DrawText(xAxis.Title, area.Left + area.Width / 2, area.Bottom + 22, 0.5, 0)
            Me.DrawText(yAxis.Title, box.Left + legendWidth + 2, area.Top + area.Height / 2, 0, 0.5, angle:=-90)

            For i As Integer = 0 To series.Length - 1
                Dim line As New Polyline With {.Stroke = New SolidColorBrush(series(i).LineColour), .StrokeThickness = 1.5}
                For Each p As PlotPoint In points(i)
                    line.Points.Add(New Point(xs.ToPixel(p.X), ys.ToPixel(p.Y)))
                Next
                Me.m_Canvas.Children.Add(line)
                If Me.m_ShowSymbols AndAlso series(i).SymbolStyle <> SymbolStyle.None Then
                    Dim geometry As New StreamGeometry()
                    Using context As StreamGeometryContext = geometry.Open()
                        For Each p As Point In line.Points
                            AddSymbol(context, series(i).SymbolStyle, p)
                        Next
                    End Using
                    Me.m_Canvas.Children.Add(New Path With {.Data = geometry, .Stroke = New SolidColorBrush(series(i).SymbolColour)})
                End If
            Next

            For Each scooter As GraphScooter In graph.ScooterCollection
                Me.DrawScooter(scooter, area, xs, ys)
            Next
            Me.m_Drawn.Add(New DrawnFrame With {.Layout = layout, .Area = area, .X = xs, .Y = ys})
        End Sub

        Private Sub DrawScooter(ByVal scooter As GraphScooter, ByVal area As Rect, ByVal xs As AxisScale, ByVal ys As AxisScale)
            Dim vertical As Boolean = scooter.LinkedAxisId = PlotAxisID.Bottom
            Dim scale As AxisScale = If(vertical, xs, ys)
            If Double.IsNaN(scooter.Value) Then scooter.Value = (scale.Min + scale.Max) / 2
            If scooter.Value < scale.Min OrElse scooter.Value > scale.Max Then Return
            Dim p As Double = scale.ToPixel(scooter.Value)
            Dim line As Line = If(vertical, Me.AddLine(p, area.Top, p, area.Bottom, scooter.Colour, 3),
                                            Me.AddLine(area.Left, p, area.Right, p, scooter.Colour, 3))
            If scooter.UserMoveable Then
                line.Cursor = If(vertical, Cursors.SizeWE, Cursors.SizeNS)
                AddHandler line.MouseLeftButtonDown, Sub(sender As Object, e As MouseButtonEventArgs)
                                                         Me.m_Dragged = scooter
                                                         Me.CaptureMouse()
                                                         e.Handled = True
                                                     End Sub
            End If
            AddHandler line.MouseRightButtonUp, Sub(sender As Object, e As MouseButtonEventArgs)
                                                    Me.ShowScooterMenu(scooter, e)
                                                End Sub
            Dim text As String = scooter.Value.ToString("G6")
            If scooter.LinkedAxis IsNot Nothing AndAlso Not String.IsNullOrEmpty(scooter.LinkedAxis.Title) Then text = scooter.LinkedAxis.Title + ": " + text
            Dim label As TextBlock = If(vertical, Me.DrawText(text, p + 4, area.Top + 2, 0, 0), Me.DrawText(text, area.Right - 4, p - 2, 1, 1))
            label.Foreground = New SolidColorBrush(scooter.Colour)
        End Sub

        Private Shared Sub AddSymbol(ByVal context As StreamGeometryContext, ByVal style As SymbolStyle, ByVal p As Point)
            Const r As Double = 3.5
            Select Case style
                Case SymbolStyle.Circle
                    context.BeginFigure(New Point(p.X - r, p.Y), False, True)
                    context.ArcTo(New Point(p.X + r, p.Y), New Size(r, r), 0, False, SweepDirection.Clockwise, True, False)
                    context.ArcTo(New Point(p.X - r, p.Y), New Size(r, r), 0, False, SweepDirection.Clockwise, True, False)
                Case SymbolStyle.Diamond
                    context.BeginFigure(New Point(p.X - r, p.Y), False, True)
                    context.PolyLineTo({New Point(p.X, p.Y - r), New Point(p.X + r, p.Y), New Point(p.X, p.Y + r)}, True, False)
                Case Else
                    ' Cross and Star draw the diagonals, Plus and Star the upright strokes.
                    If style <> SymbolStyle.Plus Then
                        AddStroke(context, p.X - r, p.Y - r, p.X + r, p.Y + r)
                        AddStroke(context, p.X - r, p.Y + r, p.X + r, p.Y - r)
                    End If
                    If style <> SymbolStyle.Cross Then
                        AddStroke(context, p.X - r, p.Y, p.X + r, p.Y)
                        AddStroke(context, p.X, p.Y - r, p.X, p.Y + r)
                    End If
            End Select
        End Sub

        Private Shared Sub AddStroke(ByVal context As StreamGeometryContext, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double)
            context.BeginFigure(New Point(x1, y1), False, False)
            context.LineTo(New Point(x2, y2), True, False)
        End Sub

        Private Shared Function IsFinite(ByVal value As Double) As Boolean
            Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
        End Function

        Private Function AddLine(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal colour As Color, ByVal thickness As Double) As Line
            Dim line As New Line With {.X1 = x1, .Y1 = y1, .X2 = x2, .Y2 = y2, .Stroke = New SolidColorBrush(colour), .StrokeThickness = thickness}
            Me.m_Canvas.Children.Add(line)
            Return line
        End Function

        ''' <summary>
        ''' Adds a text whose anchor (0 to 1 of its width and height) sits at x, y.
        ''' </summary>
        Private Function DrawText(ByVal text As String, ByVal x As Double, ByVal y As Double, ByVal anchorX As Double, ByVal anchorY As Double,
                                 Optional ByVal fontSize As Double = 11, Optional ByVal angle As Double = 0) As TextBlock
            Dim block As New TextBlock With {.Text = text, .FontSize = fontSize, .LayoutTransform = New RotateTransform(angle)}
            block.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
            Me.Place(block, x - anchorX * block.DesiredSize.Width, y - anchorY * block.DesiredSize.Height)
            Return block
        End Function

        Private Sub Place(ByVal element As UIElement, ByVal x As Double, ByVal y As Double)
            Canvas.SetLeft(element, x)
            Canvas.SetTop(element, y)
            Me.m_Canvas.Children.Add(element)
        End Sub

#End Region

#Region "Mouse"

        Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            If Me.m_Dragged Is Nothing Then Return
            Dim drawn As DrawnFrame = Me.m_Drawn.Find(Function(d) d.Layout.Graph Is Me.m_Dragged.Graph)
            If drawn Is Nothing Then Return
            Dim vertical As Boolean = Me.m_Dragged.LinkedAxisId = PlotAxisID.Bottom
            Dim scale As AxisScale = If(vertical, drawn.X, drawn.Y)
            Dim position As Point = e.GetPosition(Me)
            Me.m_Dragged.Value = Math.Max(scale.Min, Math.Min(scale.Max, scale.ToValue(If(vertical, position.X, position.Y))))
            Me.Refresh()
        End Sub

        Protected Overrides Sub OnMouseLeftButtonUp(ByVal e As MouseButtonEventArgs)
            MyBase.OnMouseLeftButtonUp(e)
            If Me.m_Dragged IsNot Nothing Then
                Me.m_Dragged = Nothing
                Me.ReleaseMouseCapture()
            End If
        End Sub

        Protected Overrides Sub OnMouseRightButtonUp(ByVal e As MouseButtonEventArgs)
            MyBase.OnMouseRightButtonUp(e)
            If e.Handled Then Return
            e.Handled = True
            Dim click As PlotClickEventArgs = Me.ClickAt(e)
            Dim args As New GetActionsEventArgs(Of PlotClickEventArgs)(click, Me.DefaultActions())
            RaiseEvent GetContextActions(Me, args)
            ActionMenus.Show(Me, args.Actions, click)
        End Sub

        ''' <summary>
        ''' The click in data units of the frame under the mouse, else of the first frame drawn.
        ''' </summary>
        Private Function ClickAt(ByVal e As MouseEventArgs) As PlotClickEventArgs
            Dim position As Point = e.GetPosition(Me)
            Dim drawn As DrawnFrame = Me.m_Drawn.Find(Function(d) d.Area.Contains(position))
            If drawn Is Nothing AndAlso Me.m_Drawn.Count > 0 Then drawn = Me.m_Drawn(0)
            If drawn Is Nothing Then Return New PlotClickEventArgs(Double.NaN, Nothing)
            Return New PlotClickEventArgs(drawn.X.ToValue(position.X), drawn.Layout)
        End Function

        Private Sub ShowScooterMenu(ByVal scooter As GraphScooter, ByVal e As MouseButtonEventArgs)
            e.Handled = True
            Dim items As New List(Of ActionMenu(Of PlotClickEventArgs))
            If scooter.UserCanFormat Then
                Dim colour As New ActionMenu(Of PlotClickEventArgs)("Colour", "ScooterColour", Nothing)
                For Each name As String In {"Black", "Red", "Blue", "Green", "DarkMagenta"}
                    Dim chosen As Color = DirectCast(ColorConverter.ConvertFromString(name), Color)
                    colour.Subitems.Add(Me.Item(name, "Scooter" + name, Sub() scooter.Colour = chosen))
                Next
                items.Add(colour)
            End If
            If scooter.UserCanDelete Then items.Add(Me.Item("Delete scooter", "DeleteScooter", Sub() scooter.Graph.ScooterCollection.Remove(scooter)))
            ActionMenus.Show(Me, items, Me.ClickAt(e))
        End Sub

#End Region

#Region "Default menu"

        ''' <summary>
        ''' A menu item whose action is followed by a redraw.
        ''' </summary>
        Private Function Item(ByVal caption As String, ByVal key As String, ByVal action As Action(Of PlotClickEventArgs)) As ActionMenu(Of PlotClickEventArgs)
            Return New ActionMenu(Of PlotClickEventArgs)(caption, key,
                Sub(sender As Object, e As DoActionEventArgs(Of PlotClickEventArgs))
                    action(e.Click)
                    Me.Refresh()
                End Sub)
        End Function

        Private Function DefaultActions() As IList(Of ActionMenu(Of PlotClickEventArgs))
            Dim scooters As New ActionMenu(Of PlotClickEventArgs)("Scooters", "Scooters", Nothing)
            Dim legend As New ActionMenu(Of PlotClickEventArgs)("Legend placement", "LegendPlacement", Nothing)
            scooters.Subitems.Add(Me.Item("Add scooter", "AddScooter", AddressOf Me.AddScooter))
            scooters.Subitems.Add(legend)
            legend.Subitems.Add(Me.Item("Left", "LegendLeft", Sub(c) If c.Layout IsNot Nothing Then c.Layout.LegendPosition = GraphElementPosition.Left))
            legend.Subitems.Add(Me.Item("Bottom", "LegendBottom", Sub(c) If c.Layout IsNot Nothing Then c.Layout.LegendPosition = GraphElementPosition.Bottom))
            Return New List(Of ActionMenu(Of PlotClickEventArgs)) From {
                Me.Item("Copy", "Copy", Sub(c) ActionMenus.CopyImage(Me)),
                Me.Item("Simple view", "SimpleView", Sub(c) Me.m_Simple = Not Me.m_Simple),
                Me.Item("Old presets", "OldPresets", Sub(c) Me.SetView(Me.m_Preset)),
                Me.Item("New presets", "NewPresets", Sub(c) Me.m_Preset = {Me.m_ShowGrid, Me.m_ShowSymbols, Me.m_Simple}),
                Me.Item("Grid lines", "GridLines", Sub(c) Me.m_ShowGrid = Not Me.m_ShowGrid),
                Me.Item("Copy data", "CopyData", Sub(c) Me.CopyData()),
                scooters,
                Me.Item("Symbols", "Symbols", Sub(c) Me.m_ShowSymbols = Not Me.m_ShowSymbols),
                Me.Item("Delete all scooters", "DeleteAllScooters", Sub(c) Me.m_Frames.ForEach(Sub(f) f.GraphLayout.Graph.ScooterCollection.Clear()))}
        End Function

        Private Sub SetView(ByVal options As Boolean())
            Me.m_ShowGrid = options(0)
            Me.m_ShowSymbols = options(1)
            Me.m_Simple = options(2)
        End Sub

        ''' <summary>
        ''' Adds a moveable, deletable scooter on the x axis where the menu was opened.
        ''' </summary>
        Private Sub AddScooter(ByVal click As PlotClickEventArgs)
            If click.Layout Is Nothing Then Return
            Dim graph As Graph = click.Layout.Graph
            graph.ScooterCollection.Add(New GraphScooter(graph) With {
                .LinkedAxis = graph.Axes.GetAxis(PlotAxisID.Bottom), .LinkedAxisId = PlotAxisID.Bottom, .Value = click.X,
                .UserCanDelete = True, .UserCanFormat = True, .UserMoveable = True})
        End Sub

        ''' <summary>
        ''' Copies every series as its label followed by one tab-separated X, Y line per point.
        ''' </summary>
        Private Sub CopyData()
            Dim text As New StringBuilder()
            For Each frame As IPlotFrame In Me.m_Frames
                For Each series As IDataSeries In frame.GraphLayout.Graph.DataSeriesCollection
                    text.AppendLine(series.Label)
                    For Each p As PlotPoint In DirectCast(series.DataSource, PlotDataStore)
                        text.AppendLine(p.X.ToString() + vbTab + p.Y.ToString())
                    Next
                Next
            Next
            Clipboard.SetText(text.ToString())
        End Sub

#End Region

        Private Class DrawnFrame
            Public Layout As GraphLayout
            Public Area As Rect
            Public X As AxisScale
            Public Y As AxisScale
        End Class

    End Class

    ''' <summary>
    ''' Maps one axis between data values and pixels, over a range widened to whole tick steps.
    ''' </summary>
    Friend Class AxisScale
        Public ReadOnly Min As Double
        Public ReadOnly Max As Double
        Private ReadOnly m_Interval As Double
        Private ReadOnly m_Start As Double
        Private ReadOnly m_Length As Double
        Private ReadOnly m_Inverted As Boolean

        Public Sub New(ByVal low As Double, ByVal high As Double, ByVal start As Double, ByVal length As Double, ByVal inverted As Boolean)
            If low > high Then
                low = 0
                high = 1
            ElseIf high - low <= Math.Abs(high) * 0.000000000001 Then
                Dim spread As Double = If(high = 0, 1, Math.Abs(high) * 0.1)
                low -= spread
                high += spread
            End If
            Dim rough As Double = (high - low) / 5
            Dim magnitude As Double = Math.Pow(10, Math.Floor(Math.Log10(rough)))
            Dim fraction As Double = rough / magnitude
            Me.m_Interval = magnitude * If(fraction <= 1, 1, If(fraction <= 2, 2, If(fraction <= 5, 5, 10)))
            Me.Min = Math.Floor(low / Me.m_Interval) * Me.m_Interval
            Me.Max = Math.Ceiling(high / Me.m_Interval) * Me.m_Interval
            Me.m_Start = start
            Me.m_Length = length
            Me.m_Inverted = inverted
        End Sub

        Public Function ToPixel(ByVal value As Double) As Double
            Dim fraction As Double = (value - Me.Min) / (Me.Max - Me.Min)
            Return Me.m_Start + Me.m_Length * If(Me.m_Inverted, 1 - fraction, fraction)
        End Function

        Public Function ToValue(ByVal pixel As Double) As Double
            Dim fraction As Double = (pixel - Me.m_Start) / Me.m_Length
            Return Me.Min + (Me.Max - Me.Min) * If(Me.m_Inverted, 1 - fraction, fraction)
        End Function

        Public Iterator Function Ticks() As IEnumerable(Of Double)
            For i As Integer = 0 To CInt(Math.Round((Me.Max - Me.Min) / Me.m_Interval))
                Yield Me.Min + i * Me.m_Interval
            Next
        End Function
    End Class

End Namespace
