' Lets the block be placed on a Canvas by its center: setting Left or Top moves the Canvas
' position back by half a size. Each constructor re-measures the shared defaultSize, so every
' instance uses the width of the last one built.
Imports System.Windows.Markup
Imports System.Windows
Imports System.Windows.Shapes
Imports System.Windows.Controls

Partial Public Class DownstreamBlock

    ''' <summary>
    ''' Shared by all instances and overwritten by each constructor.
    ''' </summary>
    Shared defaultSize As Size

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        defaultSize = MeasureCore(New Size(Double.MaxValue, Double.MaxValue))
        End Sub

    Public Shared ReadOnly LeftProperty As DependencyProperty =
    DependencyProperty.Register(
    "Left", GetType(Double), GetType(DownstreamBlock),
    New PropertyMetadata(Double.NaN, New PropertyChangedCallback(AddressOf LeftChanged)))

    Public Shared ReadOnly TopProperty As DependencyProperty =
        DependencyProperty.Register(
            "Top", GetType(Double), GetType(DownstreamBlock),
            New PropertyMetadata(Double.NaN, New PropertyChangedCallback(AddressOf TopChanged)))

    Public Property Left() As Double
        Get
            Return CDbl(GetValue(LeftProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(LeftProperty, value)
        End Set
    End Property

    Public Property Top() As Double
        Get
            Return CDbl(GetValue(TopProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(TopProperty, value)
        End Set
    End Property

    Private Shared Sub LeftChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' Example: Left 100 with a measured width of 20 puts the Canvas left edge at 90.
        Dim newLeft As Double = CDbl(e.NewValue) - defaultSize.Width / 2
        Canvas.SetLeft(d, newLeft)
    End Sub

    Private Shared Sub TopChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim thisObject As DownstreamBlock = CType(d, DownstreamBlock)
        ' Vertical centering uses the ellipse's height, not defaultSize, so it follows that
        ' element alone.
        Dim newTop As Double = CDbl(e.NewValue) - thisObject.ellipse.Height / 2
        Canvas.SetTop(d, newTop)
    End Sub
End Class
