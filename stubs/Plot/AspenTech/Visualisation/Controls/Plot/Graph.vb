' Stands in for the graph model of the plot control (AspenTech.Visualisation.Controls.Plot):
' graphs with their layout, axes, data series and scooters, the frame and plot interfaces, and the
' enums the screens name (with both spellings where they use two).

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace AspenTech.Visualisation.Controls.Plot

#Region "Enums"

    Public Enum PlotAxisID
        Bottom = 0
        BottomX = 0
        Left = 1
        LeftY = 1
    End Enum

    Public Enum PlotAxisVisualElements
        GridLines = 0
        MajorGridLines = 0
    End Enum

    Public Enum GraphElementPosition
        Left
        Bottom
    End Enum

    ''' <summary>
    ''' Both names put the title centred above the plot.
    ''' </summary>
    Public Enum GraphTitlePosition
        Centred = 0
        TopCentre = 0
    End Enum

    Public Enum SymbolStyle
        None
        Cross
        Circle
        Diamond
        Plus
        Star
    End Enum

#End Region

#Region "Interfaces"

    Public Interface IPlot
        ''' <summary>
        ''' Adds a frame showing the layout's graph; bounds are relative (0 to 1) to the control.
        ''' </summary>
        Function CreateFrame(ByVal bounds As Rect, ByVal layout As GraphLayout) As IPlotFrame
        ReadOnly Property Frames As IList(Of IPlotFrame)
        Property BackgroundColour As Brush
    End Interface

    Public Interface IPlotFrame
        ReadOnly Property GraphLayout As GraphLayout
    End Interface

    Public Interface IGraphAxis
        Property Title As String
        Sub SetVisualElementColour(ByVal element As PlotAxisVisualElements, ByVal colour As Color)
    End Interface

    Public Interface IDataSeries
        Property SymbolStyle As SymbolStyle
        Property Tag As Object
        Property Label As String
        Property LineColour As Color
        Property SymbolColour As Color
        ReadOnly Property DataSource As IPlotDataStore
    End Interface

#End Region

    Friend Class PlotFrame
        Implements IPlotFrame

        Public ReadOnly Bounds As Rect

        Public Sub New(ByVal bounds As Rect, ByVal layout As GraphLayout)
            Me.Bounds = bounds
            Me.GraphLayout = layout
        End Sub

        Public ReadOnly Property GraphLayout As GraphLayout Implements IPlotFrame.GraphLayout
    End Class

    ''' <summary>
    ''' How a frame places its graph's legend and title.
    ''' </summary>
    Public Class GraphLayout
        Friend Sub New(ByVal graph As Graph)
            Me.Graph = graph
        End Sub

        Public ReadOnly Property Graph As Graph
        Public Property LegendPosition As GraphElementPosition = GraphElementPosition.Left
        Public Property TitlePosition As GraphTitlePosition = GraphTitlePosition.Centred
        Public Property ScrollBarVisibility As ScrollBarVisibility = ScrollBarVisibility.Auto
    End Class

    ''' <summary>
    ''' One 2-D graph: title, an x and a y axis scaled to the data, data series and scooters.
    ''' </summary>
    Public Class Graph
        Public Sub New()
            Me.GraphLayout = New GraphLayout(Me)
        End Sub

        Public Property Title As String = ""
        Public ReadOnly Property GraphLayout As GraphLayout
        Public ReadOnly Property Axes As New GraphAxes()
        Public ReadOnly Property DataSeriesCollection As New GraphItemCollection(Of IDataSeries)
        Public ReadOnly Property ScooterCollection As New GraphItemCollection(Of GraphScooter)

        ''' <summary>
        ''' Creates a series with an empty store, adds it to the graph and returns it.
        ''' </summary>
        Public Function NewDataSeries() As IDataSeries
            Dim series As New DataSeries()
            Me.DataSeriesCollection.Add(series)
            Return series
        End Function
    End Class

    ''' <summary>
    ''' The x (bottom) and y (left) axes of a graph.
    ''' </summary>
    Public Class GraphAxes
        Private ReadOnly m_Axes() As GraphAxis = {New GraphAxis(), New GraphAxis()}

        Friend Sub New()
        End Sub

        Public Function GetAxis(ByVal id As PlotAxisID) As IGraphAxis
            Return Me.m_Axes(id)
        End Function

        Friend ReadOnly Property Axis(ByVal id As PlotAxisID) As GraphAxis
            Get
                Return Me.m_Axes(id)
            End Get
        End Property
    End Class

    Friend Class GraphAxis
        Implements IGraphAxis

        Public Property Title As String = "" Implements IGraphAxis.Title
        Public Property GridColour As Color = Colors.Gainsboro

        Public Sub SetVisualElementColour(ByVal element As PlotAxisVisualElements, ByVal colour As Color) Implements IGraphAxis.SetVisualElementColour
            Select Case element
                Case PlotAxisVisualElements.GridLines
                    Me.GridColour = colour
            End Select
        End Sub
    End Class

    Friend Class DataSeries
        Implements IDataSeries

        Public Property SymbolStyle As SymbolStyle = SymbolStyle.None Implements IDataSeries.SymbolStyle
        Public Property Tag As Object Implements IDataSeries.Tag
        Public Property Label As String = "" Implements IDataSeries.Label
        Public Property LineColour As Color = Colors.Black Implements IDataSeries.LineColour
        Public Property SymbolColour As Color = Colors.Black Implements IDataSeries.SymbolColour

        Public ReadOnly Property DataSource As IPlotDataStore = New PlotDataStore() Implements IDataSeries.DataSource
    End Class

    ''' <summary>
    ''' A marker line across the plot at a value of its axis: vertical for the x axis, horizontal
    ''' for the y axis. It starts mid-range and shows its value.
    ''' </summary>
    Public Class GraphScooter
        Public Sub New(ByVal graph As Graph)
            Me.Graph = graph
        End Sub

        Friend ReadOnly Property Graph As Graph
        Public Property LinkedAxis As IGraphAxis
        Public Property LinkedAxisId As PlotAxisID
        Public Property UserCanDelete As Boolean
        Public Property UserCanFormat As Boolean
        Public Property UserMoveable As Boolean

        ''' <summary>
        ''' The value on the linked axis; NaN until first drawn.
        ''' </summary>
        Friend Property Value As Double = Double.NaN
        Friend Property Colour As Color = Colors.DarkMagenta
    End Class

    ''' <summary>
    ''' Where a right-click fell: its x in the data units of the frame under it.
    ''' </summary>
    Public Class PlotClickEventArgs
        Inherits EventArgs

        Friend Sub New(ByVal x As Double, ByVal layout As GraphLayout)
            Me.X = x
            Me.Layout = layout
        End Sub

        Public ReadOnly Property X As Double
        ''' <summary>
        ''' The layout of the frame clicked; Nothing when the plot has no frame.
        ''' </summary>
        Friend ReadOnly Property Layout As GraphLayout
    End Class

End Namespace
