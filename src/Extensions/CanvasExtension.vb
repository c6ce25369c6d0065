' Positions marker blocks on a Canvas using two attached Point properties, mapping each coordinate
' onto log-scaled pixel axes. Setting UpstreamCoordinate or DownstreamCoordinate fires a change
' callback. If either component is zero or negative, the callback clears the canvas. Otherwise it
' finds or creates the matching block and moves it. Both properties share GetX, GetY and the scale
' constants, so they use one plot geometry.
Imports System.Windows
Imports System.Windows.Controls

Namespace Extensions
Public Class CanvasExtension

#Region "Static Members"

    ''' <summary>
    ''' Pixel offset of the Y baseline, from which GetY measures upward, so a Y of 0.01 lands at
    ''' 411.
    ''' </summary>
    Public Const PixelHeight As Double = 411
    ''' <summary>
    ''' Pixels per tenfold step along X, so GetX(1) is 301 and GetX(10) is 602.
    ''' </summary>
    Public Const WidthUnitLength As Double = 301
    Public Const HeightUnitLength As Double = 121

    Public Shared ReadOnly UpstreamCoordinateProperty As System.Windows.DependencyProperty = DependencyProperty.RegisterAttached("UpstreamCoordinate", GetType(Point), GetType(CanvasExtension), New PropertyMetadata(AddressOf UpstreamCoordinateChanged))
    Public Shared ReadOnly DownstreamCoordinateProperty As DependencyProperty = DependencyProperty.RegisterAttached("DownstreamCoordinate", GetType(Point), GetType(CanvasExtension), New PropertyMetadata(AddressOf DownstreamCoordinateChanged))

#End Region

#Region "Static Methods"

    Public Shared Function GetUpstreamCoordinate(ByVal canvas As Canvas) As Point
        Dim result As Object = canvas.GetValue(CanvasExtension.UpstreamCoordinateProperty)
        ' Returning Nothing from a Point function yields Point (0, 0).
        If result Is Nothing Then Return Nothing
        Return CType(result, Point)
    End Function

    Public Shared Sub SetUpstreamCoordinate(ByVal canvas As Canvas, ByVal point As Point)
        canvas.SetValue(CanvasExtension.UpstreamCoordinateProperty, point)
    End Sub

    Public Shared Function GetDownstreamCoordinate(ByVal canvas As Canvas) As Point
        Dim result As Object = canvas.GetValue(CanvasExtension.DownstreamCoordinateProperty)
        If result Is Nothing Then Return Nothing
        Return CType(result, Point)
    End Function

    Public Shared Sub SetDownstreamCoordinate(ByVal canvas As Canvas, ByVal point As Point)
        canvas.SetValue(CanvasExtension.DownstreamCoordinateProperty, point)
    End Sub

    Private Shared Sub UpstreamCoordinateChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim canvas As Canvas = CType(d, Canvas)
        Dim point As Point = CType(e.NewValue, Point)

        ' Log10 has no real value at zero or below, so such a point removes every child, including
        ' the other property's block.
        If point.X <= 0 OrElse point.Y <= 0 Then
            canvas.Children.Clear()
        Else
            ' Reusing the first existing block moves one marker instead of adding another on each
            ' change.
            Dim block As UpstreamBlock = canvas.Children.OfType(Of UpstreamBlock)().FirstOrDefault()

            If block Is Nothing Then
                block = New UpstreamBlock
                canvas.Children.Add(block)
            End If

            block.Left = GetX(point.X)
            block.Top = GetY(point.Y)
        End If

    End Sub

    Private Shared Sub DownstreamCoordinateChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim canvas As Canvas = CType(d, Canvas)
        Dim point As Point = CType(e.NewValue, Point)

        If point.X <= 0 OrElse point.Y <= 0 Then
            canvas.Children.Clear()
        Else
            Dim block As DownstreamBlock = canvas.Children.OfType(Of DownstreamBlock)().FirstOrDefault()

            If block Is Nothing Then
                block = New DownstreamBlock
                canvas.Children.Add(block)
            End If

            block.Left = GetX(point.X)
            block.Top = GetY(point.Y)
        End If
    End Sub

    Private Shared Function GetX(ByVal value As Double) As Double
        ' Adding 1 puts a value of 0.1 at the left edge, X = 0.
        Return (Math.Log10(value) + 1) * CanvasExtension.WidthUnitLength
    End Function

    Private Shared Function GetY(ByVal value As Double) As Double
        ' Canvas Y grows downward, so the scaled log is subtracted from the baseline: GetY(10) =
        ' 411 - 3*121 = 48.
        Return CanvasExtension.PixelHeight - (Math.Log10(value) + 2) * CanvasExtension.HeightUnitLength
    End Function

#End Region

End Class
End Namespace
