' Draws a strip chart of one property along the flow path of the selected source, with one plotted
' point for each non-blank row of the view model's source table. The constructor calls
' InitializePlotUI, which checks the current scenario and source and then hands the table to
' GenerateSeriesData. That method rebuilds the series and stores the plotted points in _ListStack,
' which myPlot_MouseMove reads to label its tooltip. For pressure and temperature, limit series
' are added along the same points. The context-menu handler reshapes the plot's menu so that its
' scooter entries call AddVerticalScooter and AddHorizontalScooter, which attach scooters to
' graphNew.
Imports System.Globalization
Imports FnetResources
Imports System.Windows.Media.Brushes
Imports System.Windows.Media
Imports System.Windows
Imports System.Runtime
Imports DataModels
Imports BelneLia.Visualisation.Controls.Plot
Imports BelneLia.Visualisation.Controls.Support
Imports Infragistics.Controls.Charts
Imports System.Windows.Input
Imports FlarenetFramework
Partial Public Class StripChartProfile
    Public plot As IPlot
    Public plotObj As PlotCtrl
    ''' <summary>
    ''' Graph that both scooter handlers add to, so it must be set before either menu action runs.
    ''' </summary>
    Public graphNew As Graph
    Private _viewmodel As ViewProfileViewModel
    Private _SourceTable As DataTable
    ''' <summary>
    ''' GenerateSeriesData reads each row's name from column 0 and the value of the chosen property
    ''' from column index + 1.
    ''' </summary>
    Public Property SourceTable As DataTable
        Get
            Return _SourceTable
        End Get
        Set(value As DataTable)
            _SourceTable = value
        End Set
    End Property
    Public _FlowPathDict As IDictionary(Of SourceBase, IList(Of Pipe))
    Dim _TipDict As IDictionary(Of SourceBase, FlareTip)
    Private _ProfilePolt As FrameworkElement
    ''' <summary>
    ''' Points currently plotted, in plot order. GenerateSeriesData replaces it on each call, and
    ''' myPlot_MouseMove indexes it by mouse x position.
    ''' </summary>
    Private _ListStack As New List(Of SeriesItemObject)()

    ''' <summary>
    ''' InitializePlotUI runs here, so the scenario and source checks happen as soon as the control
    ''' is built. The context-menu handler is attached only when plotObj is already set at this
    ''' point.
    ''' </summary>
    Public Sub New(ByVal theViewModel As ViewProfileViewModel)

        Me.InitializeComponent()
        Me._viewmodel = theViewModel
        InitializePlotUI()
        If Not plotObj Is Nothing Then
            AddHandler plotObj.GetContextActions, AddressOf plot_GetContextActions
        End If
        _ProfilePolt = gridProfilePlot
    End Sub
    Public Property ProfilePlot As FrameworkElement
        Get
            Return _ProfilePolt
        End Get
        Set(value As FrameworkElement)
            _ProfilePolt = value
        End Set
    End Property
    ''' <summary>
    ''' Builds the Y axis title as the name followed by the unit in brackets, for example index 0
    ''' gives "Pressure(" plus the pressure unit plus ")". Mach number and noise return fixed text,
    ''' and total pressure reuses the pressure unit. An index below 0 or above 7 gives an empty
    ''' string.
    ''' </summary>
    Private Function GetAxisTitle(index As Integer) As String
        Dim ytext As String = "{0}({1})"
        Select Case index
            Case 0
                ytext = String.Format(ytext, "Pressure", XmlUtility.GetUnitString("Pressure"))
            Case 1
                ytext = String.Format(ytext, "Temperature", XmlUtility.GetUnitString("Temperature"))
            Case 2
                ytext = String.Format(ytext, "MassFlow", XmlUtility.GetUnitString("MassFlow"))
            Case 3
                ytext = String.Format(ytext, "MolarFlow", XmlUtility.GetUnitString("MolarFlow"))
            Case 4
                Return "Mach No.()"
            Case 5
                Return "Noise(dB)"
            Case 6
                ytext = String.Format(ytext, "RVS", XmlUtility.GetUnitString("RVS"))
            Case 7
                ytext = String.Format(ytext, "TotalPressure", XmlUtility.GetUnitString("Pressure"))
            Case Else
                Return ""

        End Select
        Return ytext
    End Function
    ''' <summary>
    ''' Chooses among three states. With no scenario or a dirty one, the calculation-incomplete text
    ''' is shown and no series are built. With a source that passes ValidateSource, the text is
    ''' hidden and the series for index are rebuilt. Otherwise the plot is hidden and the
    ''' no-flow-path text is shown. The default index 0 plots pressure.
    ''' </summary>
    Public Sub InitializePlotUI(Optional index As Integer = 0)
        Dim theScen As Scenario = FlarenetApplication.Instance.CurrentCase.CurrentScenario

        If theScen Is Nothing OrElse theScen.Dirty Then
            myPlot.Visibility = Windows.Visibility.Visible
            myTB.Visibility = Windows.Visibility.Visible
            myTB.Text = ResourcesXaml.Label_CalIncomplete
            Return

        End If
        If ValidateSource(_viewmodel.SelectedSource, theScen) Then
            myPlot.Visibility = Windows.Visibility.Visible
            myTB.Visibility = Windows.Visibility.Collapsed
            SourceTable = _viewmodel.SourcesTable
            myPlot.Title = "Strip Chart Of Profile"
            GenerateSeriesData(index)
        Else
            myTB.Visibility = Visibility.Visible
            myPlot.Visibility = Windows.Visibility.Collapsed
            myTB.Text = ResourcesXaml.Label_NoFlowPath

        End If

    End Sub

    ''' <summary>
    ''' Entries are removed by position, so each index depends on the removals before it. The four
    ''' RemoveAt(0) calls take off the first four entries, and RemoveAt(4) then takes the entry that
    ''' was at position 8 at the start. e.Actions(2) is then the entry first at position 6, whose
    ''' first two subitems are replaced by the two scooter actions. Any change to the plot's default
    ''' menu order shifts all of these.
    ''' </summary>
    Private Sub plot_GetContextActions(sender As Object, e As GetActionsEventArgs(Of PlotClickEventArgs))
        e.Actions.RemoveAt(0)       'copy
        e.Actions.RemoveAt(0)       'Simple view 
        e.Actions.RemoveAt(0)       'Old Presets
        e.Actions.RemoveAt(0)       'New Presets
        e.Actions.RemoveAt(4)       'delete all scooters

        Dim VerticalScooter As ActionMenu(Of PlotClickEventArgs) = New ActionMenu(Of PlotClickEventArgs)("Add vertical scooter", "AddVerticalScooter", AddressOf AddVerticalScooter)
        Dim HorizontalScooter As ActionMenu(Of PlotClickEventArgs) = New ActionMenu(Of PlotClickEventArgs)("Add horizontal scooter", "AddHorizontalScooter", AddressOf AddHorizontalScooter)

        e.Actions(2).Subitems.RemoveAt(0)                                    'remove the add scooter action menu
        e.Actions(2).Subitems.RemoveAt(0)                                    'remove the legend placement action menu
        e.Actions(2).Subitems.Insert(0, VerticalScooter)   'add the vertical scooter  after the horizontal divider
        e.Actions(2).Subitems.Insert(1, HorizontalScooter) 'add the horizontal scooter  after the horizontal divider
    End Sub
    ''' <summary>
    ''' The vertical scooter is linked to the stacked X axis so it moves across the points, and the
    ''' user may move, format or delete it.
    ''' </summary>
    Private Sub AddVerticalScooter(sender As Object, e As DoActionEventArgs(Of PlotClickEventArgs))
        Dim OverAllScooter As GraphScooter

        OverAllScooter = New GraphScooter(graphNew)
        OverAllScooter.LinkedAxis = graphNew.Axes.GetAxis(PlotAxisID.stackedX)
        OverAllScooter.LinkedAxisId = PlotAxisID.stackedX
        OverAllScooter.UserCanDelete = True
        OverAllScooter.UserCanFormat = True
        OverAllScooter.UserMoveable = True

        graphNew.ScooterCollection.Add(OverAllScooter)

    End Sub

    ''' <summary>
    ''' Same as AddVerticalScooter but linked to the stacked Y axis, giving a line at a value level.
    ''' </summary>
    Private Sub AddHorizontalScooter(sender As Object, e As DoActionEventArgs(Of PlotClickEventArgs))
        Dim OverAllScooter As GraphScooter

        OverAllScooter = New GraphScooter(graphNew)
        OverAllScooter.LinkedAxis = graphNew.Axes.GetAxis(PlotAxisID.stackedY)
        OverAllScooter.LinkedAxisId = PlotAxisID.stackedY
        OverAllScooter.UserCanDelete = True
        OverAllScooter.UserCanFormat = True
        OverAllScooter.UserMoveable = True

        graphNew.ScooterCollection.Add(OverAllScooter)

    End Sub
    ''' <summary>
    ''' Rebuilds all series for property index 0 to 7, which matches table column index + 1. Points
    ''' come only from rows whose value in that column is not blank. pointRows records the table row
    ''' of each point so that the limit series can be matched back to rows.
    ''' </summary>
    Private Sub GenerateSeriesData(index As Integer)

        myPlot.Series.Clear()
        Dim listStack = New List(Of SeriesItemObject)()
        _ListStack = listStack
        ' The table row of each plotted point, parallel to listStack.
        Dim pointRows = New List(Of Integer)()
        ' A negative index leaves the plot with no series, since they were cleared above.
        If index >= 0 Then


            Dim theTable As DataTable = SourceTable
            Dim propertySeries As LineSeries = New LineSeries()
            Dim seriestitle As String
            Select Case index

                Case 0
                    seriestitle = String.Format(CultureInfo.InvariantCulture, "{0} {1}", FnetResources.Resources.Caption_Node, ResourcesProperty.Property_Pressure)

                Case 1
                    seriestitle = String.Format(CultureInfo.InvariantCulture, "{0} {1}", FnetResources.Resources.Caption_Node, ResourcesProperty.Property_Temperature)
                Case 2
                    seriestitle = ResourcesProperty.Property_MassFlow
                Case 3
                    seriestitle = ResourcesProperty.Property_MolarFlow
                Case 4
                    seriestitle = ResourcesProperty.Property_MachNo
                Case 5
                    seriestitle = ResourcesProperty.Property_Noise
                Case 6
                    seriestitle = ResourcesProperty.Property_RhoV2
                Case 7
                    seriestitle = ResourcesProperty.Property_PresTotal
                Case Else
                    seriestitle = String.Empty
            End Select
            propertySeries.Title = seriestitle
            propertySeries.Thickness = 1
            propertySeries.MarkerType = MarkerType.Circle
            propertySeries.MarkerBrush = New SolidColorBrush(System.Windows.Media.Colors.Red)
            propertySeries.Brush = New SolidColorBrush(System.Windows.Media.Colors.Red)
            propertySeries.IsHighlightingEnabled = True
            propertySeries.IsTransitionInEnabled = True
            ' Labels depend on row parity: even rows get "(in)" and odd rows get "(out)". Row 1
            ' drops its suffix when row 0 has no value. The last row, if even, drops its suffix
            ' when the row before it has no value.
            For rowIndex As Integer = 0 To SourceTable.Rows.Count - 1
                Dim newitem As SeriesItemObject = New SeriesItemObject

                If rowIndex Mod 2 = 0 Then
                    If rowIndex = SourceTable.Rows.Count - 1 AndAlso SourceTable.Rows(SourceTable.Rows.Count - 2).Item(index + 1).ToString = "" Then
                        newitem.NoteName = SourceTable.Rows(rowIndex).Item(0).ToString
                    Else
                        newitem.NoteName = SourceTable.Rows(rowIndex).Item(0).ToString + "(in)"
                    End If
                Else
                    If rowIndex = 1 AndAlso SourceTable.Rows(0).Item(index + 1).ToString = "" Then
                        newitem.NoteName = SourceTable.Rows(rowIndex).Item(0).ToString
                    Else
                        newitem.NoteName = SourceTable.Rows(rowIndex).Item(0).ToString + "(out)"
                    End If
                End If
                ' A row with a blank value is not plotted, so listStack positions drift from row
                ' indexes. For example, with row 2 blank, rows 0, 1, 3 and 4 become points 0 to 3,
                ' and pointRows holds {0, 1, 3, 4}.
                If index + 1 < SourceTable.Rows(rowIndex).ItemArray.Count AndAlso SourceTable.Rows(rowIndex).Item(index + 1).ToString <> "" Then    ' it could be a blank string for profile cutoff
                    newitem.SeriesItemValue = Double.Parse(SourceTable.Rows(rowIndex).Item(index + 1).ToString)
                    listStack.Add(newitem)
                    pointRows.Add(rowIndex)
                End If

            Next
            ' Interval 1 gives each point its own category label on the X axis. One TitleSettings
            ' instance with black text is shared by both axes.
            ScatterLineXAxis.ItemsSource = listStack
            Dim tt As TitleSettings = New TitleSettings
            tt.Foreground = New SolidColorBrush(Colors.Black)
            ScatterLineXAxis.TitleSettings = tt
            ScatterLineXAxis.LabelSettings.Visibility = Visibility.Visible
            ScatterLineXAxis.Interval = 1
            ScatterLineYAxis.Title = GetAxisTitle(index)
            ScatterLineYAxis.TitleSettings = tt

            propertySeries.ItemsSource = listStack
            propertySeries.ValueMemberPath = "SeriesItemValue"

            propertySeries.XAxis = ScatterLineXAxis
            propertySeries.YAxis = ScatterLineYAxis
            myPlot.Series.Add(propertySeries)

            ' For pressure, a blue series draws the source's allowable pressure as a flat line,
            ' with one entry per plotted point. With no selected source the series is still added,
            ' but empty and with no axes.
            If index = 0 Then
                Dim pressureAllowPoints As List(Of SeriesItemObject) = New List(Of SeriesItemObject)
                Dim pressureAllowSeries As LineSeries = New LineSeries()
                pressureAllowSeries.Brush = New SolidColorBrush(Colors.Blue)
                pressureAllowSeries.MarkerBrush = New SolidColorBrush(Colors.Blue)
                pressureAllowSeries.MarkerType = MarkerType.Diamond
                pressureAllowSeries.Thickness = 1
                pressureAllowSeries.IsHighlightingEnabled = True
                pressureAllowSeries.IsTransitionInEnabled = True
                pressureAllowSeries.Title = FnetResources.Resources.Label_PressureAllow
                If _viewmodel.SelectedSource IsNot Nothing Then
                    Dim pallow = _viewmodel.SelectedSource.SrcData.PresAllow.Value
                    Dim allowPoint = New SeriesItemObject
                    For pointIndex As Integer = 0 To listStack.Count - 1
                        allowPoint.NoteName = listStack(pointIndex).NoteName
                        allowPoint.SeriesItemValue = pallow
                        pressureAllowPoints.Add(allowPoint)
                    Next
                    pressureAllowSeries.ItemsSource = pressureAllowPoints
                    pressureAllowSeries.ValueMemberPath = "SeriesItemValue"


                    pressureAllowSeries.XAxis = ScatterLineXAxis
                    pressureAllowSeries.YAxis = ScatterLineYAxis

                End If
                myPlot.Series.Add(pressureAllowSeries)
            ElseIf index = 1 Then
                ' The solver's limits at index 0 apply to pipes of gas material, and those at
                ' index 1 apply to all other materials.
                Dim minTemp As Double = FlarenetApplication.Instance.CurrentCase.GetCurrentSolver.MinTemp(0).Value
                Dim maxTemp As Double = FlarenetApplication.Instance.CurrentCase.GetCurrentSolver.MaxTemp(0).Value
                Dim solidMinTemp As Double = FlarenetApplication.Instance.CurrentCase.GetCurrentSolver.MinTemp(1).Value
                Dim solidMaxTemp As Double = FlarenetApplication.Instance.CurrentCase.GetCurrentSolver.MaxTemp(1).Value
                Dim maxTempSeries As LineSeries = New LineSeries()
                maxTempSeries.Brush = New SolidColorBrush(Colors.Black)
                maxTempSeries.MarkerBrush = New SolidColorBrush(Colors.Black)
                maxTempSeries.MarkerType = MarkerType.Square
                maxTempSeries.Title = FnetResources.Resources.Label_TemperatureMaxAllow
                Dim minTempSeries As LineSeries = New LineSeries()
                minTempSeries.Brush = New SolidColorBrush(Colors.Green)
                minTempSeries.MarkerBrush = New SolidColorBrush(Colors.Green)
                minTempSeries.MarkerType = MarkerType.Diamond
                minTempSeries.Title = FnetResources.Resources.Label_TemperatureMinAllow
                Dim minTempPoints As List(Of SeriesItemObject) = New List(Of SeriesItemObject)
                Dim maxTempPoints As List(Of SeriesItemObject) = New List(Of SeriesItemObject)


                ' count steps by 2 because each pipe takes two table rows, its inlet and its
                ' outlet; row 0 is the source. For example, the third pipe has rows 5 and 6. A
                ' row left out of listStack as blank gets no limits, so the limit points stay
                ' in step with the plotted points.
                Dim count As Integer = 1
                ' The selected source must be a key in the view model's flow path dictionary. For
                ' the second pipe, count is 3, so rows 3 and 4 are looked up. If row 3 was blank,
                ' IndexOf returns -1 and only row 4's point gets min and max entries.
                For Each pp In _viewmodel._FlowPathDict(_viewmodel.SelectedSource)
                    For Each point As Integer In {pointRows.IndexOf(count), pointRows.IndexOf(count + 1)}
                        If point < 0 Then Continue For
                        Dim maxPoint = New SeriesItemObject
                        Dim minPoint = New SeriesItemObject
                        maxPoint.NoteName = listStack(point).NoteName
                        minPoint.NoteName = listStack(point).NoteName
                        If pp.Material = Common.en_Material.GAS_MATERIAL Then
                            maxPoint.SeriesItemValue = maxTemp
                            minPoint.SeriesItemValue = minTemp
                        Else
                            maxPoint.SeriesItemValue = solidMaxTemp
                            minPoint.SeriesItemValue = solidMinTemp
                        End If
                        minTempPoints.Add(minPoint)
                        maxTempPoints.Add(maxPoint)
                    Next
                    count += 2

                Next
                maxTempSeries.ItemsSource = maxTempPoints
                maxTempSeries.ValueMemberPath = "SeriesItemValue"
                maxTempSeries.XAxis = ScatterLineXAxis
                maxTempSeries.YAxis = ScatterLineYAxis

                minTempSeries.ItemsSource = minTempPoints
                minTempSeries.ValueMemberPath = "SeriesItemValue"


                minTempSeries.XAxis = ScatterLineXAxis
                minTempSeries.YAxis = ScatterLineYAxis

                myPlot.Series.Add(maxTempSeries)
                myPlot.Series.Add(minTempSeries)
            End If

        End If


    End Sub

    ''' <summary>
    ''' Returns false when there is no source. Otherwise it runs a topology analysis of the scenario
    ''' and rejects looped networks. Beyond the Nothing check, the source is not read.
    ''' </summary>
    Private Function ValidateSource(ByVal source As SourceBase, ByVal scen As Scenario) As Boolean
        If source Is Nothing Then Return False
        Dim topo As NetworkSolver.TopologyAnalysis = New NetworkSolver.TopologyAnalysis()
        topo.AnalyzeNetworkForSingleScenario(scen)

        If topo.isLooped(scen) Then

            Return False
        Else
            Return True

        End If
    End Function
    ''' <summary>
    ''' Maps the mouse position, taken relative to the first series, back to axis values using the
    ''' viewer's window rect and a screen rect the size of the axes. The X value is rounded up and
    ''' then reduced by one, so an unscaled 2.3 gives x = 2, the third plotted point, whose name
    ''' fills the X line of the tooltip.
    ''' </summary>
    Private Sub myPlot_MouseMove(sender As Object, e As MouseEventArgs)
        If myPlot.Series.Count <> 0 AndAlso myPlot.Series(0) IsNot Nothing Then
            Dim point0 = e.GetPosition(myPlot.Series(0))

            Dim screenRect0 = New Rect(0, 0, ScatterLineXAxis.ActualWidth, ScatterLineYAxis.ActualHeight)

            Dim _WindowRect0 = myPlot.Series(0).SeriesViewer.WindowRect

            Dim inversed = ScatterLineXAxis.IsInverted
            Dim params0 = New ScalerParams(_WindowRect0, screenRect0, inversed)
            Dim x As Integer = CInt(Math.Ceiling(ScatterLineXAxis.GetUnscaledValue(point0.X, params0)) - 1)

            ' x indexes the plotted points, so any value outside 0..Count-1 closes off the
            ' handler before the lookup.
            If x < 0 Or x > _ListStack.Count - 1 Then
                Exit Sub
            End If
            inversed = ScatterLineYAxis.IsInverted
            params0 = New ScalerParams(_WindowRect0, screenRect0, inversed)
            ' The Y value round-trips through a string before it is formatted with "#.000". That
            ' format shows three decimals and drops a leading zero, so 0.5 shows as ".500".
            Dim y As String = CStr(ScatterLineYAxis.GetUnscaledValue(point0.Y, params0))

            TootiptextBoxX.Text = ScatterLineXAxis.Title + " =" + _ListStack(x).NoteName
            TootiptextBoxY.Text = ScatterLineYAxis.Title + "=" + Format(CommonExtension.ToDouble(y), "#.000")
            Tooltip.IsOpen = True
            Tooltip.Placement = Controls.Primitives.PlacementMode.Mouse
        End If
    End Sub
End Class
