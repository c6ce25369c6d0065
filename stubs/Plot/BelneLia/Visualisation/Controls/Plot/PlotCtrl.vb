' Stands in for the second plot control's types (BelneLia.Visualisation.Controls.Plot). Only code
' that never runs names them (nothing creates PlotCtrl), so they keep what is set on them and
' draw nothing.

Imports System.Windows.Controls
Imports BelneLia.Visualisation.Controls.Support

Namespace BelneLia.Visualisation.Controls.Plot

    Public Enum PlotAxisID
        stackedX
        stackedY
    End Enum

    Public Interface IPlot
        ReadOnly Property Graph As Graph
    End Interface

    Public Interface IGraphAxis
        ReadOnly Property Id As PlotAxisID
    End Interface

    Public Class GraphAxes
        Private ReadOnly m_Axes As New Dictionary(Of PlotAxisID, IGraphAxis)

        Friend Sub New()
        End Sub

        ''' <summary>
        ''' The graph's axis with that id, the same object on every call.
        ''' </summary>
        Public Function GetAxis(ByVal id As PlotAxisID) As IGraphAxis
            If Not Me.m_Axes.ContainsKey(id) Then Me.m_Axes.Add(id, New GraphAxis(id))
            Return Me.m_Axes(id)
        End Function

        Private Class GraphAxis
            Implements IGraphAxis

            Public Sub New(ByVal id As PlotAxisID)
                Me.Id = id
            End Sub

            Public ReadOnly Property Id As PlotAxisID Implements IGraphAxis.Id
        End Class
    End Class

    Public Class Graph
        Public ReadOnly Property Axes As New GraphAxes()
        Public ReadOnly Property ScooterCollection As IList(Of GraphScooter) = New List(Of GraphScooter)
    End Class

    Public Class GraphScooter
        Public Sub New(ByVal graph As Graph)
        End Sub

        Public Property LinkedAxis As IGraphAxis
        Public Property LinkedAxisId As PlotAxisID
        Public Property UserCanDelete As Boolean
        Public Property UserCanFormat As Boolean
        Public Property UserMoveable As Boolean
    End Class

    Public Class PlotClickEventArgs
        Inherits EventArgs
    End Class

    Public Class PlotCtrl
        Inherits Border
        Implements IPlot

        Public Event GetContextActions As EventHandler(Of GetActionsEventArgs(Of PlotClickEventArgs))

        Public ReadOnly Property Graph As New Graph() Implements IPlot.Graph
    End Class

End Namespace
