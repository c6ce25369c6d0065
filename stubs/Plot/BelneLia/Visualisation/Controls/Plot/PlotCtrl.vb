' Stands in for the second plot control's types (BelneLia.Visualisation.Controls.Plot). Only code
' that never runs names them, so they keep what is set on them but draw no graph. PlotCtrl raises
' GetContextActions on a right-click with the menu positions of AspenTech.Visualisation.Controls.Plot
' .PlotCtrl; the entries that need a drawn graph (1-5, 7 and Legend placement) are shown disabled.

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports BelneLia.Visualisation.Controls.Support
Imports ActionMenus = AspenTech.Visualisation.Controls.Support.ActionMenus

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
            Me.Graph = graph
        End Sub

        ''' <summary>
        ''' The graph the scooter belongs to.
        ''' </summary>
        Public ReadOnly Property Graph As Graph

        Public Property LinkedAxis As IGraphAxis
        Public Property LinkedAxisId As PlotAxisID
        Public Property UserCanDelete As Boolean
        Public Property UserCanFormat As Boolean
        Public Property UserMoveable As Boolean
    End Class

    ''' <summary>
    ''' Where a right-click fell, in pixels of the control.
    ''' </summary>
    Public Class PlotClickEventArgs
        Inherits EventArgs

        Friend Sub New(ByVal position As Point)
            Me.Position = position
        End Sub

        Public ReadOnly Property Position As Point
    End Class

    Public Class PlotCtrl
        Inherits Border
        Implements IPlot

        Public Event GetContextActions As EventHandler(Of GetActionsEventArgs(Of PlotClickEventArgs))

        Public Sub New()
            Me.Background = Brushes.White
        End Sub

        Public ReadOnly Property Graph As New Graph() Implements IPlot.Graph

        Protected Overrides Sub OnMouseRightButtonUp(ByVal e As MouseButtonEventArgs)
            MyBase.OnMouseRightButtonUp(e)
            If e.Handled Then Return
            e.Handled = True
            Dim click As New PlotClickEventArgs(e.GetPosition(Me))
            Dim scooters As New ActionMenu(Of PlotClickEventArgs)("Scooters", "Scooters", Nothing)
            scooters.Subitems.Add(New ActionMenu(Of PlotClickEventArgs)("Add scooter", "AddScooter",
                Sub(s, a) Me.Graph.ScooterCollection.Add(New GraphScooter(Me.Graph) With {
                    .LinkedAxis = Me.Graph.Axes.GetAxis(PlotAxisID.stackedX), .LinkedAxisId = PlotAxisID.stackedX,
                    .UserCanDelete = True, .UserCanFormat = True, .UserMoveable = True})))
            scooters.Subitems.Add(New ActionMenu(Of PlotClickEventArgs)("Legend placement", "LegendPlacement", Nothing))
            Dim disabled = Function(caption As String) New ActionMenu(Of PlotClickEventArgs)(caption, caption.Replace(" ", ""), Nothing)
            Dim actions As New List(Of ActionMenu(Of PlotClickEventArgs)) From {
                New ActionMenu(Of PlotClickEventArgs)("Copy", "Copy", Sub(s, a) ActionMenus.CopyImage(Me)),
                disabled("Simple view"), disabled("Old presets"), disabled("New presets"), disabled("Grid lines"), disabled("Copy data"),
                scooters,
                disabled("Symbols"),
                New ActionMenu(Of PlotClickEventArgs)("Delete all scooters", "DeleteAllScooters", Sub(s, a) Me.Graph.ScooterCollection.Clear())}
            Dim args As New GetActionsEventArgs(Of PlotClickEventArgs)(actions)
            RaiseEvent GetContextActions(Me, args)
            ActionMenus.Show(Me, args.Actions, click)
        End Sub
    End Class

End Namespace
