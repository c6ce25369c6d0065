' Shows a data logger's recorded variable histories as a line chart that scrolls as new samples
' arrive. The constructor stores the logger, window and name, and OnInitialized then builds the
' graph, loads the samples already logged, sets the search start index, works out the plotting
' interval and subscribes to window events. RefreshData queues RefreshDataInternal on the UI
' thread, and that method appends one new point per series, found by matching times in TimeArray.
' The fields iIndex and interval link these steps, and the event handlers rebuild the series,
' retitle the graph or recompute the interval.
Imports AspenTech.Visualisation.CommonShell
Imports AspenTech.Visualisation.Controls
Imports AspenTech.Visualisation.Controls.Plot
Imports FlarenetFramework
Imports System.ComponentModel
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports FlarenetInfrastructure
Imports Microsoft.Practices.Composite

Partial Public Class StripChart
    Inherits UserControl

    Private m_MainWindow As CommonShellWindow = Nothing
    Public Property MainWindow() As CommonShellWindow
        Get
            Return m_MainWindow
        End Get
        Set(value As CommonShellWindow)
            m_MainWindow = value
        End Set
    End Property
    ''' <summary>
    ''' Seconds between plotted points: the smallest common multiple of the logger's sample interval
    ''' and the solver's display interval. GetTimeIndex adds it to the last plotted time to get the
    ''' next time to look for.
    ''' </summary>
    Private interval As Double
    ''' <summary>
    ''' Shared, so every StripChart instance reads and writes the same value; UpdateStripChart sets
    ''' it to the current TimeArray length.
    ''' </summary>
    Shared count As Integer = 0
    Public plot As IPlot
    Public plotObj As PlotCtrl

    Dim currentSolver As DynamicSolver
    Dim graphNew As Graph

    Private m_DataLoggerObject As DataLoggerObject
    Public Property Data() As DataLoggerObject
        Get
            Return m_DataLoggerObject
        End Get
        Set(value As DataLoggerObject)
            m_DataLoggerObject = value
        End Set
    End Property
    Private m_name As String
    Public Property LoggerName() As String

        Get
            Return m_name
        End Get
        Set(value As String)
            m_name = value
        End Set

    End Property
    Dim random As New Random
    ''' <summary>
    ''' Position in TimeArray where GetTimeIndex starts its search. It moves past each match and
    ''' goes back to 0 whenever the points are cleared or rebuilt.
    ''' </summary>
    Public iIndex As Integer = 0

    ''' <summary>
    ''' The fields are assigned before InitializeComponent because OnInitialized reads Data and
    ''' MainWindow.
    ''' </summary>
    Public Sub New(name As String, myWinodw As CommonShellWindow, myDataLogger As DataLoggerObject)

        m_name = name
        m_MainWindow = myWinodw
        m_DataLoggerObject = myDataLogger

        ' This call is required by the designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The order matters: InitializePlotUI creates graphNew, which InitializeDataOfPlot fills;
    ''' GetiIndex reads the series that were just loaded; and GetTheInterval needs currentSolver.
    ''' </summary>
    Protected Overrides Sub OnInitialized(e As EventArgs)
        MyBase.OnInitialized(e)

        currentSolver = FlarenetApplication.Instance.GetSolver.Dynamic

        Call InitializePlotUI()

        Call InitializeDataOfPlot()

        Call GetiIndex()
        Call GetTheInterval()
        Call SubscribeWindowEvent()
    End Sub

    Private Sub InitializePlotUI()
        plotObj = myPlot
        plot = myPlot.Plot

        ' Rewrites the plot's default right-click menu each time it is opened.
        AddHandler plotObj.GetContextActions, AddressOf plot_GetContextActions

        graphNew = New Graph
        graphNew.Title = "Strip Chart" + " - " + Data.Name

        ' The unit rectangle makes the single frame fill the whole plot area.
        Dim dataFrame As IPlotFrame = plot.CreateFrame(New Rect(0.0, 0.0, 1.0, 1.0), graphNew.GraphLayout)
        dataFrame.GraphLayout.LegendPosition = GraphElementPosition.Left
        dataFrame.GraphLayout.TitlePosition = GraphTitlePosition.Centred
        dataFrame.GraphLayout.ScrollBarVisibility = ScrollBarVisibility.Visible

        ' set the x axis title...
        Dim x_Axis As IGraphAxis = graphNew.Axes.GetAxis(PlotAxisID.BottomX)
        x_Axis.SetVisualElementColour(PlotAxisVisualElements.GridLines, Colors.LightGray)
        x_Axis.Title = "Time [seconds]"

        ' set the y axis title...
        Dim y_Axis As IGraphAxis = graphNew.Axes.GetAxis(PlotAxisID.LeftY)
        y_Axis.SetVisualElementColour(PlotAxisVisualElements.GridLines, Colors.LightGray)
        y_Axis.Title = "Value"
    End Sub

    ''' <summary>
    ''' Edits the default menu by position: it removes the first two entries, then the entry that
    ''' was originally ninth. In the entry now at index 4, it replaces the first two subitems with
    ''' the scooter actions, so this depends on the default menu's order and length.
    ''' </summary>
    Private Sub plot_GetContextActions(sender As Object, e As Support.GetActionsEventArgs(Of PlotClickEventArgs))

        e.Actions.RemoveAt(0)
        e.Actions.RemoveAt(0)
        e.Actions.RemoveAt(6)

        Dim vGroup = New Support.ActionMenu(Of PlotClickEventArgs)("Add vertical scooter", "AddVerticalScooter", AddressOf AddVerticalScooter)
        Dim hGroup = New Support.ActionMenu(Of PlotClickEventArgs)("Add horizontal scooter", "AddHorizontalScooter", AddressOf AddHorizontalScooter)

        e.Actions(4).Subitems.RemoveAt(0)
        e.Actions(4).Subitems.RemoveAt(0)
        e.Actions(4).Subitems.Insert(0, vGroup)
        e.Actions(4).Subitems.Insert(1, hGroup)
    End Sub

    Private Sub AddVerticalScooter(sender As Object, e As Support.DoActionEventArgs(Of PlotClickEventArgs))
        ' The scooter is a marker the user can move, format or delete, tied to the bottom time
        ' axis.
        Dim scooter As New GraphScooter(graphNew)
        scooter.LinkedAxis = graphNew.Axes.GetAxis(PlotAxisID.BottomX)
        scooter.LinkedAxisId = PlotAxisID.BottomX
        scooter.UserCanDelete = True
        scooter.UserCanFormat = True
        scooter.UserMoveable = True
        graphNew.ScooterCollection.Add(scooter)
        myPlot.Refresh()
    End Sub

    Private Sub AddHorizontalScooter(sender As Object, e As Support.DoActionEventArgs(Of PlotClickEventArgs))
        ' The same as AddVerticalScooter, but the marker is tied to the left value axis.
        Dim scooter As New GraphScooter(graphNew)
        scooter.LinkedAxis = graphNew.Axes.GetAxis(PlotAxisID.LeftY)
        scooter.LinkedAxisId = PlotAxisID.LeftY
        scooter.UserCanDelete = True
        scooter.UserCanFormat = True
        scooter.UserMoveable = True
        graphNew.ScooterCollection.Add(scooter)
        myPlot.Refresh()

    End Sub

    Private Sub InitializeDataOfPlot()

        Dim iCountOfData As Integer = 0

        ' With no variables, no series are created, but the plot is still refreshed.
        If Data.VariableHistoryList IsNot Nothing AndAlso Data.VariableHistoryList.Count > 0 Then

            iCountOfData = Data.TimeArray.Count

            For Each varInfo As VariableHistory In Data.VariableHistoryList
                ' Only checked variables are plotted, here and in UpdateStripChart.
                If varInfo.VariableReference.IsChecked = True Then

                    Dim iFirstIndex As Integer = 0
                    ' Only the newest LoggerSize samples are loaded. For example, with 150 samples
                    ' and LoggerSize 100, iFirstIndex is 50 and indices 50 to 149 are plotted.
                    If iCountOfData > Data.LoggerSize Then
                        iFirstIndex = iCountOfData - Data.LoggerSize
                    End If

                    Dim dataSeries As IDataSeries
                    dataSeries = graphNew.NewDataSeries
                    dataSeries.SymbolStyle = SymbolStyle.None
                    ' RefreshDataInternal finds a variable's series by this exact
                    ' object-and-property string.
                    dataSeries.Tag = varInfo.VariableReference.ObjectName + " " + varInfo.VariableReference.PropertyFriendlyName
                    dataSeries.Label = varInfo.VariableReference.TagForPlotLegend
                    ' Colours are random, so each rebuild gives a series a new colour.
                    dataSeries.LineColour = GetRandomColor()
                    dataSeries.SymbolColour = dataSeries.LineColour

                    Dim psource As IPlotDataStore = TryCast(dataSeries.DataSource, IPlotDataStore)

                    If iCountOfData > 0 Then

                        For i As Integer = iFirstIndex To iCountOfData - 1

                            Dim sampleTime As Double
                            Dim val As Double
                            ' A history value of -32767 marks a missing sample; it is plotted as 0
                            ' at that sample's time.
                            If varInfo.Histrory(i) <> -32767 Then
                                sampleTime = Data.TimeArray(i)
                                val = varInfo.Histrory(i)
                            Else
                                sampleTime = Data.TimeArray(i)
                                val = 0
                            End If

                            psource.AddPoint(sampleTime, val)

                        Next
                    End If

                End If
            Next
        End If

        myPlot.Refresh()
    End Sub

    Private Sub GetiIndex()
        ' With 0 or 1 points in the first series, iIndex stays as it is. Otherwise it becomes that
        ' series' last point index; for example, 100 points give 99.
        If plot.Frames(0).GraphLayout.Graph.DataSeriesCollection.Count > 0 AndAlso plot.Frames(0).GraphLayout.Graph.DataSeriesCollection(0).DataSource.Count > 1 Then
            iIndex = plot.Frames(0).GraphLayout.Graph.DataSeriesCollection(0).DataSource.Count - 1
        End If
    End Sub

    Private Sub GetTheInterval()

        ' SampleInterval is read as "h:m:s"; for example, "00:01:30" gives 90 seconds. A string
        ' with fewer than three parts throws.
        Dim time() As String = Data.SampleInterval.Split(":")
        Dim SampleInterval As Double = Double.Parse(Convert.ToInt32(time(0)) * 3600 + Convert.ToInt32(time(1)) * 60 + Convert.ToInt32(time(2)))
        Dim updateInterval As Double = currentSolver.Integrator.DisplayInterval.Value

        ' The search starts at the larger interval and returns the first value divisible by both.
        ' For example, a 90 s sample interval and a 60 s display interval give bgin 90, an upper
        ' limit of 5400, and interval 180. If nothing matches, interval keeps its previous value.
        Dim bgin As Integer = If(SampleInterval > updateInterval, SampleInterval, updateInterval)

        For i As Integer = bgin To CInt(SampleInterval * updateInterval)

            If i Mod SampleInterval = 0 AndAlso i Mod updateInterval = 0 Then
                interval = i
                Return
            End If

        Next

    End Sub

    Public Sub SubscribeWindowEvent()

        ' UpdateStripChart handles both the UI-update and the variable-deletion events, so either
        ' one rebuilds every series.
        MainWindow.EventAggregator.GetEvent(Of UpdateDataLoggerUIEvent).Subscribe(AddressOf UpdateStripChart)
        MainWindow.EventAggregator.GetEvent(Of UpdateDataLoggerNameEvent).Subscribe(AddressOf UpdateDataLoggerName)
        MainWindow.EventAggregator.GetEvent(Of UpdateDataLoggerSampleIntervalEvent).Subscribe(AddressOf UpdateDataLoggerSampleInterval)

        MainWindow.EventAggregator.GetEvent(Of DeleteDataLoggerVariablesEvent).Subscribe(AddressOf UpdateStripChart)


    End Sub

    Public Function GetRandomColor() As Color
        ' Random.Next excludes its upper bound, so each channel ranges from 0 to 254.
        Return Color.FromRgb(random.Next(0, 255), random.Next(0, 255), random.Next(0, 255))
    End Function

    ''' <summary>
    ''' Returns 0 when there are no series or the first series has no points. Otherwise it returns
    ''' the TimeArray index whose value equals the expected next time, or -1 if no such time has
    ''' been logged yet.
    ''' </summary>
    Private Function GetTimeIndex() As Integer

        Dim iTimeIndex As Integer = 0

        If plot.Frames(0).GraphLayout.Graph.DataSeriesCollection.Count > 0 AndAlso plot.Frames(0).GraphLayout.Graph.DataSeriesCollection(0).DataSource.Count > 0 Then

            iTimeIndex = -1
            Dim DataIndex As Integer = plot.Frames(0).GraphLayout.Graph.DataSeriesCollection(0).DataSource.Count - 1
            ' CInt rounds to the nearest integer, and halves go to the even number. For example, a
            ' last time of 180 with interval 180 looks for 360.
            Dim newTime As Integer = CInt(plot.Frames(0).GraphLayout.Graph.DataSeriesCollection(0).DataSource(DataIndex).X + interval)

            For i As Integer = iIndex To m_DataLoggerObject.TimeArray.Count - 1
                If CDbl(m_DataLoggerObject.TimeArray(i)) = newTime Then
                    iTimeIndex = i
                    ' Moving past the match stops the next call from scanning the same samples
                    ' again.
                    iIndex = i + 1
                    Exit For
                End If
            Next

        End If

        Return iTimeIndex

    End Function

    Public Sub DeleteData()
        ' Only the points are cleared; the series, their tags and their colours stay, so
        ' RefreshDataInternal can keep adding points to them.
        For Each ds As IDataSeries In plot.Frames(0).GraphLayout.Graph.DataSeriesCollection
            CType(ds.DataSource, IPlotDataStore).Clear()
        Next
        iIndex = 0
        myPlot.Refresh()
    End Sub

    Public Sub RefreshData()
        ' The work is queued on the control's dispatcher at the priority set in preferences, so
        ' callers on other threads can use this method. It returns before the chart changes.
        Me.Dispatcher.BeginInvoke(New Action(AddressOf RefreshDataInternal),
                                   FlarenetApplication.Instance.GetPreferences.Priority)
    End Sub

    Private Sub RefreshDataInternal()

        If Data.VariableHistoryList IsNot Nothing AndAlso Data.VariableHistoryList.Count > 0 AndAlso Data.TimeArray.Count > 0 Then

            Dim iTimeIndex As Integer = 0

            iTimeIndex = GetTimeIndex()

            ' -1 means the next expected time is not in TimeArray yet, so no points are added and
            ' the plot is not refreshed.
            If iTimeIndex = -1 Then
                Exit Sub
            End If

            ' Every variable is checked against every series. Unchecked variables have no series,
            ' so nothing matches for them.
            For Each varInfo As VariableHistory In Data.VariableHistoryList

                Dim currentGraph = CType(plot.Frames(0).GraphLayout.Graph, Graph)
                For Each ds As IDataSeries In plot.Frames(0).GraphLayout.Graph.DataSeriesCollection
                    If ds.Tag.ToString() = varInfo.VariableReference.ObjectName + " " + varInfo.VariableReference.PropertyFriendlyName Then
                        Dim psource As IPlotDataStore = DirectCast(ds.DataSource, IPlotDataStore)
                        Dim sampleTime As Double
                        Dim val As Double
                        If varInfo.Histrory(iTimeIndex) <> -32767 Then
                            sampleTime = Data.TimeArray(iTimeIndex)
                            val = varInfo.Histrory(iTimeIndex)
                        Else
                            sampleTime = Data.TimeArray(iTimeIndex)
                            val = 0
                        End If

                        ' Keeps a sliding window: once a series holds LoggerSize points, the
                        ' oldest point is removed before each new one is added.
                        If psource.Count < Data.LoggerSize Then
                            psource.AddPoint(sampleTime, val)
                        Else
                            psource.RemoveAt(0)
                            psource.AddPoint(sampleTime, val)
                        End If

                    End If
                Next
            Next

        End If
        myPlot.Refresh()
    End Sub

    ''' <summary>
    ''' Rebuilds every series from scratch from the logger's current data, following the same rules
    ''' as InitializeDataOfPlot but on the graph held by the first frame.
    ''' </summary>
    Public Sub UpdateStripChart()

        Dim currentGraph = CType(plot.Frames(0).GraphLayout.Graph, Graph)

        ' clear any data already plotted...
        currentGraph.DataSeriesCollection.Clear()
        ' The kept samples may be fewer than before, so the next time search starts from the
        ' beginning of TimeArray.
        iIndex = 0
        If Data.VariableHistoryList IsNot Nothing AndAlso Data.VariableHistoryList.Count > 0 Then

            count = Data.TimeArray.Count

            For Each varInfo As VariableHistory In Data.VariableHistoryList
                If Not varInfo.VariableReference.IsChecked Then Continue For

                Dim iFirstIndex As Integer = 0
                If count > Data.LoggerSize Then
                    iFirstIndex = count - Data.LoggerSize
                End If

                Dim dataSeries As IDataSeries
                dataSeries = currentGraph.NewDataSeries
                dataSeries.SymbolStyle = SymbolStyle.None
                dataSeries.Tag = varInfo.VariableReference.ObjectName + " " + varInfo.VariableReference.PropertyFriendlyName
                dataSeries.Label = varInfo.VariableReference.TagForPlotLegend
                dataSeries.LineColour = GetRandomColor()
                dataSeries.SymbolColour = dataSeries.LineColour

                Dim psource As IPlotDataStore = TryCast(dataSeries.DataSource, IPlotDataStore)

                If count > 0 Then

                    For i As Integer = iFirstIndex To count - 1

                        Dim sampleTime As Double
                        Dim val As Double
                        If varInfo.Histrory(i) <> -32767 Then
                            sampleTime = Data.TimeArray(i)
                            val = varInfo.Histrory(i)
                        Else
                            sampleTime = Data.TimeArray(i)
                            val = 0
                        End If

                        psource.AddPoint(sampleTime, val)

                    Next
                End If
            Next
        End If

        myPlot.Refresh()
    End Sub

    Private Sub UpdateDataLoggerName(newName As String)
        Dim currentGraph = CType(plot.Frames(0).GraphLayout.Graph, Graph)
        ' Uses the same title format as InitializePlotUI, but with the name passed in by the event
        ' instead of Data.Name.
        currentGraph.Title = "Strip Chart - " + newName
        myPlot.Refresh()
    End Sub

    ''' <summary>
    ''' Repeats GetTheInterval's search, reading the current solver again, so that later
    ''' GetTimeIndex calls use the new sample interval.
    ''' </summary>
    Private Sub UpdateDataLoggerSampleInterval()
        Dim currentSolver = FlarenetApplication.Instance.GetSolver.Dynamic
        Dim time() As String = m_DataLoggerObject.SampleInterval.Split(":")
        Dim SampleInterval As Double = Double.Parse(Convert.ToInt32(time(0)) * 3600 + Convert.ToInt32(time(1)) * 60 + Convert.ToInt32(time(2)))
        Dim updateInterval As Double = currentSolver.Integrator.DisplayInterval.Value

        Dim bgin As Integer = If(SampleInterval > updateInterval, SampleInterval, updateInterval)

        For i As Integer = bgin To CInt(SampleInterval * updateInterval)

            If i Mod SampleInterval = 0 AndAlso i Mod updateInterval = 0 Then
                interval = i
                Exit For
            End If

        Next
        myPlot.Refresh()
    End Sub

End Class
