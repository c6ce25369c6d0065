Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Marker of a pipe's upstream end on the flow map: a red square, where DownstreamBlock is a
''' dark-blue dot. Left and Top are the centre of the marker.
''' </summary>
Partial Public Class UpstreamBlock

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

    Public Shared ReadOnly LeftProperty As DependencyProperty =
        DependencyProperty.Register(
            "Left", GetType(Double), GetType(UpstreamBlock),
            New PropertyMetadata(Double.NaN, New PropertyChangedCallback(AddressOf LeftChanged)))

    Public Shared ReadOnly TopProperty As DependencyProperty =
        DependencyProperty.Register(
            "Top", GetType(Double), GetType(UpstreamBlock),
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
        Dim thisObject As UpstreamBlock = CType(d, UpstreamBlock)
        Canvas.SetLeft(d, CDbl(e.NewValue) - thisObject.rectangle.Width / 2)
    End Sub

    Private Shared Sub TopChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim thisObject As UpstreamBlock = CType(d, UpstreamBlock)
        Canvas.SetTop(d, CDbl(e.NewValue) - thisObject.rectangle.Height / 2)
    End Sub
End Class
