' Shows a WPF chart that plots one pipe's detailed results against distance along the pipe. The
' constructor finds the pipe by name and stores the screen kind, shell window, first selection and
' header. OnInitialized then builds the graph, queues a data load and subscribes to
' ChangeTheSeriesOfPlot. Each load fills an expanded table for the screen kind, renames its
' columns to display text and builds a collapsed copy holding only rows with a non-empty first
' cell, then draws the stored selection. Later selections arrive as events and rebuild the series
' from fixed column positions or names. The context menu gains scooter entries, and PrintCommand
' renders the control to JPEG for printing.
Imports FlarenetFramework
Imports System.Data
Imports FlarenetFramework.Common
Imports AspenTech.Visualisation.Controls.Plot
Imports AspenTech.Visualisation.Controls.Support
Imports FnetResources
Imports FnetUtilities
Imports WpfDialogs.ViewProfileViewModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports FlarenetInfrastructure
Imports AspenTech.Visualisation.CommonShell


Partial Public Class StripChartOfPipes

    ''' <summary>
    ''' Set to the plot control at the end of InitializePlotUI, so it stays Nothing until
    ''' OnInitialized has run.
    ''' </summary>
    Public Property UIPolt As FrameworkElement
    Private m_MainWindow As CommonShellWindow = Nothing

    ''' <summary>
    ''' Has the same schema as m_tableExpandedBB but only the rows whose first cell is neither
    ''' DBNull nor empty. The Pressure, Temperature and Heat Transfer plots read one point per row
    ''' from it.
    ''' </summary>
    Private m_tableCollapsedBB As DataTable = Nothing
    ''' <summary>
    ''' Rebuilt on every refresh; the three-series plots read it in blocks of three consecutive
    ''' rows. It stays Nothing until a refresh finds the case, the pipe and its detailed results,
    ''' and GenerateSerieOfPlot checks for that before drawing.
    ''' </summary>
    Private m_tableExpandedBB As DataTable = Nothing
    ''' <summary>
    ''' Nothing when no pipe in the current case matches the constructor's name; RefreshDataInternal
    ''' then loads nothing.
    ''' </summary>
    Private m_pipe As Pipe
    Private m_ScreenParent As en_ScreenParent
    ''' <summary>
    ''' Zero makes the composition view call GetDetailedCompositions with False; any other value
    ''' passes True.
    ''' </summary>
    Private m_Composition As Integer = 0
    Private m_ChartHeader As String

    ''' <summary>
    ''' The selection redrawn after every data refresh; GenerateSerieOfPlot draws incoming events
    ''' without storing them here.
    ''' </summary>
    Private m_MyArgs As ChangeTheSeriesOfPlotEventArgs = Nothing

    Public plot As IPlot
    Public plotObj As PlotCtrl
    ''' <summary>
    ''' All three are set once in InitializePlotUI; graphNew is the single graph whose series and
    ''' scooters every handler below clears, replaces or adds to.
    ''' </summary>
    Public graphNew As Graph

    Public Property ChartHeader() As String
        Get
            Return m_ChartHeader
        End Get
        Set(ByVal value As String)
            m_ChartHeader = value
        End Set
    End Property

    Public Property MyArgs() As ChangeTheSeriesOfPlotEventArgs
        Get
            Return m_MyArgs
        End Get
        Set(ByVal value As ChangeTheSeriesOfPlotEventArgs)
            m_MyArgs = value
        End Set
    End Property


    ''' <summary>
    ''' Read only when the composition view loads its table, so a change takes effect on the next
    ''' RefreshData.
    ''' </summary>
    Public Property Composition() As Integer
        Get
            Return m_Composition
        End Get
        Set(ByVal value As Integer)
            m_Composition = value
        End Set
    End Property

    Public Property MainWindow() As CommonShellWindow
        Get
            Return m_MainWindow
        End Get
        Set(ByVal value As CommonShellWindow)
            m_MainWindow = value
        End Set
    End Property

    Public Property ParentScreen() As en_ScreenParent
        Get
            Return m_ScreenParent
        End Get
        Set(ByVal value As en_ScreenParent)
            m_ScreenParent = value
        End Set
    End Property

    ''' <summary>
    ''' Fields are assigned before InitializeComponent because loading the XAML raises
    ''' OnInitialized, which reads ChartHeader for the graph title and m_MainWindow for the
    ''' subscription. The pipe is matched by name ignoring case and surrounding spaces, and the
    ''' first match wins.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal parent As en_ScreenParent, ByVal myWinodw As CommonShellWindow, ByVal MyArgs As ChangeTheSeriesOfPlotEventArgs, ByVal chartHeader As String)
        m_pipe = FlarenetApplication.Instance.CurrentCase.GetUnitOps.OfType(Of Pipe).FirstOrDefault(Function(p As Pipe) String.Compare(p.Name.Trim(), name.Trim(), True) = 0)
        ParentScreen = parent
        m_MainWindow = myWinodw
        m_MyArgs = MyArgs
        m_ChartHeader = chartHeader
        InitializeComponent()
    End Sub

    Protected Overrides Sub OnInitialized(e As EventArgs)
        MyBase.OnInitialized(e)
        Me.InitializePlotUI()
        ' RefreshData only queues the load on the dispatcher, so the subscription below is in
        ' place before any table exists; events arriving in between are dropped by the Nothing
        ' check in GenerateSerieOfPlot.
        Me.RefreshData()

        ' The handler stays attached until SubscribeEvents is called.
        Me.m_MainWindow.EventAggregator.GetEvent(Of FlarenetInfrastructure.ChangeTheSeriesOfPlot)().Subscribe(AddressOf GenerateSerieOfPlot)

    End Sub

#Region "Subscribe Events "

    ''' <summary>
    ''' Detaches the handler attached in OnInitialized, so later ChangeTheSeriesOfPlot events no
    ''' longer reach this chart.
    ''' </summary>
    Public Sub SubscribeEvents()
        Me.m_MainWindow.EventAggregator.GetEvent(Of FlarenetInfrastructure.ChangeTheSeriesOfPlot)().Unsubscribe(AddressOf GenerateSerieOfPlot)
    End Sub

#End Region

#Region "Refresh Data"
    ''' <summary>
    ''' Refreshes the data.
    ''' </summary>
    Public Sub RefreshData()
        ' Queues the reload at Normal priority and returns at once, so the old tables stay in
        ' place until the dispatcher runs RefreshDataInternal.
        Me.Dispatcher.BeginInvoke(New Action(AddressOf RefreshDataInternal), System.Windows.Threading.DispatcherPriority.Normal)
    End Sub

    ''' <summary>
    ''' Refreshes the data internal.
    ''' </summary>
    Private Sub RefreshDataInternal()
        ' If there is no open case, no matching pipe or no detailed results, both tables and the
        ' plot stay as they were.
        If FlarenetApplication.Instance.IsCaseExists AndAlso Me.m_pipe IsNot Nothing AndAlso m_pipe.DetailedResObj IsNot Nothing Then
            Dim retrieveData As New RetrieveData()
            ' Any other screen kind keeps the previous tables but still goes on to redraw.
            Select Case m_ScreenParent
                Case en_ScreenParent.PhysicalProperties, en_ScreenParent.PressureFlowSummary
                    RefreshDataInternalForPropertyView(retrieveData)

                Case en_ScreenParent.Composition
                    RefreshDataInternalForCompositionView(retrieveData)
            End Select
            '' all the data is refreshed so need to update the plot series

            If MyArgs.SelectedProperty = "" Then
                Exit Sub
            Else

                ' Redraws through the same path as published events, so the screen-kind check
                ' there applies here too.
                GenerateSerieOfPlot(MyArgs)
            End If
        End If
    End Sub

#End Region

#Region "Plot UI"

    Private Sub InitializePlotUI()
        plotObj = myPlot
        plot = myPlot.Plot
        plot.BackgroundColour = Brushes.White
        AddHandler plotObj.GetContextActions, AddressOf plot_GetContextActions

        graphNew = New Graph()
        graphNew.Title = ChartHeader

        ' Legend, title and scroll-bar settings are made on the frame's GraphLayout, which is
        ' created from graphNew's layout.
        Dim frame As IPlotFrame = plot.CreateFrame(New Rect(0, 0, 1, 1), graphNew.GraphLayout)
        frame.GraphLayout.LegendPosition = GraphElementPosition.Bottom
        frame.GraphLayout.TitlePosition = GraphTitlePosition.TopCentre
        frame.GraphLayout.ScrollBarVisibility = System.Windows.Controls.ScrollBarVisibility.Visible

        ' The bottom axis carries distance; every series takes its x value from column 1 of the
        ' table it reads.
        Dim xAxis As IGraphAxis = graphNew.Axes.GetAxis(PlotAxisID.Bottom)
        xAxis.SetVisualElementColour(PlotAxisVisualElements.MajorGridLines, Colors.LightGray)
        xAxis.Title = "Distance along the pipe [m]"

        Dim yAxis As IGraphAxis = graphNew.Axes.GetAxis(PlotAxisID.Left)
        yAxis.SetVisualElementColour(PlotAxisVisualElements.MajorGridLines, Colors.LightGray)
        yAxis.Title = "Value"

        _UIPolt = myPlot
    End Sub

    ''' <summary>
    ''' Edits the plot control's default context menu by position. It removes the first two actions,
    ''' then the action now at index 6 (index 8 before the removals). In the action now at index 4
    ''' it replaces the first two subitems with the two scooter entries. This relies on the
    ''' control's default menu order; a shorter list makes RemoveAt throw.
    ''' </summary>
    Private Sub plot_GetContextActions(ByVal sender As Object, ByVal e As GetActionsEventArgs(Of PlotClickEventArgs))
        e.Actions.RemoveAt(0)
        e.Actions.RemoveAt(0)
        e.Actions.RemoveAt(6)

        Dim addVertical As ActionMenu(Of PlotClickEventArgs) = New ActionMenu(Of PlotClickEventArgs)("Add vertical scooter", "AddVerticalScooter", AddressOf AddVerticalScooter)
        Dim addHorizontal As ActionMenu(Of PlotClickEventArgs) = New ActionMenu(Of PlotClickEventArgs)("Add horizontal scooter", "AddHorizontalScooter", AddressOf AddHorizontalScooter)

        e.Actions(4).Subitems.RemoveAt(0)
        e.Actions(4).Subitems.RemoveAt(0)
        e.Actions(4).Subitems.Insert(0, addVertical)
        e.Actions(4).Subitems.Insert(1, addHorizontal)
    End Sub

    ''' <summary>
    ''' Adds a movable, deletable, formattable scooter tied to the bottom distance axis and redraws;
    ''' each click adds one more, and none are removed here.
    ''' </summary>
    Private Sub AddVerticalScooter(ByVal sender As Object, ByVal e As DoActionEventArgs(Of PlotClickEventArgs))
        Dim scooter As GraphScooter = New GraphScooter(graphNew)
        scooter.LinkedAxis = graphNew.Axes.GetAxis(PlotAxisID.Bottom)
        scooter.LinkedAxisId = PlotAxisID.Bottom
        scooter.UserCanDelete = True
        scooter.UserCanFormat = True
        scooter.UserMoveable = True
        graphNew.ScooterCollection.Add(scooter)
        myPlot.Refresh()
    End Sub

    ''' <summary>
    ''' Same as AddVerticalScooter, but tied to the left value axis.
    ''' </summary>
    Private Sub AddHorizontalScooter(ByVal sender As Object, ByVal e As DoActionEventArgs(Of PlotClickEventArgs))
        Dim scooter As GraphScooter = New GraphScooter(graphNew)
        scooter.LinkedAxis = graphNew.Axes.GetAxis(PlotAxisID.Left)
        scooter.LinkedAxisId = PlotAxisID.Left
        scooter.UserCanDelete = True
        scooter.UserCanFormat = True
        scooter.UserMoveable = True
        graphNew.ScooterCollection.Add(scooter)
        myPlot.Refresh()
    End Sub

#End Region

#Region "Refresh Data Views"

    ''' <param name="retrieveData"></param>
    Private Sub RefreshDataInternalForPropertyView(ByVal retrieveData As RetrieveData)

        ' Physical properties and pressure-flow summary get different tables from RetrieveData but
        ' go through the same renaming and collapsing below.
        If m_ScreenParent = Common.en_ScreenParent.PhysicalProperties Then
            m_tableExpandedBB = retrieveData.GetDetailedPropertiesDataTable(m_pipe)

        Else
            m_tableExpandedBB = retrieveData.GetDetailedResultTable(m_pipe)

        End If

        ' Each column is renamed to its resource text, or its raw name if there is none, plus a
        ' new line and the unit in brackets when its UnitType extended property is set. The series
        ' methods for these views read columns by position, so the new names do not affect them.
        For Each column As DataColumn In m_tableExpandedBB.Columns
            Dim localizedDispText As String = ResourceHelper.GetString("Column_" + column.ColumnName)
            ' The lookup counts as missing when it returns the key itself, compared ignoring case.
            If String.Compare("Column_" + column.ColumnName, localizedDispText, True) = 0 Then
                localizedDispText = column.ColumnName
            End If

            Dim unitTypeName As String = CStr(m_tableExpandedBB.Columns(column.Ordinal).ExtendedProperties("UnitType"))

            If Not String.IsNullOrEmpty(unitTypeName) Then
                localizedDispText &= vbCrLf & "(" & XmlUtility.GetUnitString(unitTypeName) & ")"
            End If

            ' The tests here see the original column names, since renaming happens after them. In
            ' the physical-properties view only the cell, pipedistance and phase columns keep the
            ' full text; every other column loses its first nine characters, so its display text
            ' needs at least nine or Substring throws.
            If m_ScreenParent <> Common.en_ScreenParent.PhysicalProperties OrElse (m_ScreenParent = Common.en_ScreenParent.PhysicalProperties AndAlso (String.Compare(column.ColumnName, "cell", True) = 0 OrElse String.Compare(column.ColumnName, "pipedistance", True) = 0 OrElse String.Compare(column.ColumnName, "phase", True) = 0)) Then
                column.ColumnName = localizedDispText
            Else
                column.ColumnName = localizedDispText.Substring(9)
            End If

        Next

        ' Clone copies the columns, with their new names, but none of the rows.
        m_tableCollapsedBB = m_tableExpandedBB.Clone()

        Dim dr As DataRow
        For Each dr In m_tableExpandedBB.Rows
            ' AndAlso means CStr is reached only for cells that are not DBNull.
            If dr.Item(0) IsNot Convert.DBNull AndAlso CStr(dr.Item(0)) <> "" Then
                m_tableCollapsedBB.ImportRow(dr)
            End If
        Next
        m_tableCollapsedBB.AcceptChanges()
    End Sub

    ''' <param name="retrieveData"></param>
    Private Sub RefreshDataInternalForCompositionView(ByVal retrieveData As RetrieveData)

        ' Unlike the property views, composition columns get no unit suffix and keep their whole
        ' text.
        If Me.Composition = 0 Then
            m_tableExpandedBB = retrieveData.GetDetailedCompositions(False, m_pipe)

        Else

            m_tableExpandedBB = retrieveData.GetDetailedCompositions(True, m_pipe)
        End If

        ' AddDataToSeriesForComposition finds the column whose name equals the selected property,
        ' so that text must match the display name given here.
        For Each column As DataColumn In m_tableExpandedBB.Columns
            Dim localizedDispText As String = ResourceHelper.GetString("Column_" + column.ColumnName)
            If String.Compare("Column_" + column.ColumnName, localizedDispText, True) = 0 Then
                localizedDispText = column.ColumnName
            End If
            column.ColumnName = localizedDispText
        Next

        m_tableCollapsedBB = m_tableExpandedBB.Clone()

        Dim dr As DataRow
        For Each dr In m_tableExpandedBB.Rows
            If dr.Item(0) IsNot Convert.DBNull AndAlso CStr(dr.Item(0)) <> "" Then
                m_tableCollapsedBB.ImportRow(dr)
            End If
        Next
        m_tableCollapsedBB.AcceptChanges()
    End Sub

#End Region

    Private Sub GenerateSerieOfPlot(ByVal args As ChangeTheSeriesOfPlotEventArgs)

        ' Every open chart receives the published event. A chart with no pipe results, or one
        ' showing another screen's tables, has nothing to redraw for it.
        If m_tableExpandedBB Is Nothing OrElse args.ScrParent <> m_ScreenParent Then Return
        ' Each screen kind sends the selected property to its own drawing routine; any other kind
        ' draws nothing and leaves the current series.
        Select Case args.ScrParent
            Case Common.en_ScreenParent.Composition
                GenerateSeriesForComposition(args.SelectedProperty)

            Case Common.en_ScreenParent.PhysicalProperties
                GenerateSeriesForPhysicalProperties(args.SelectedProperty)
            Case Common.en_ScreenParent.PressureFlowSummary
                GenerateSeriesForPressureFlowSummary(args.SelectedProperty)
            Case Else
                Exit Select
        End Select
    End Sub

#Region "add property details into series"

    ''' <summary>
    ''' Clears the graph, then draws one of these. Pressure (column 4) and Temperature (column 5)
    ''' are single series from the collapsed table. Velocity (column 6) and Mass Flow (column 7) are
    ''' three F/V/L series from the expanded table. Hold Up is one series, and Heat Transfer is
    ''' four. An unknown option leaves the graph empty after the refresh.
    ''' </summary>
    Private Sub GenerateSeriesForPressureFlowSummary(ByVal propertyOption As String)
        Me.graphNew.DataSeriesCollection.Clear()
        Select Case propertyOption

            Case "Pressure"

                Dim series As IDataSeries = Me.graphNew.NewDataSeries()
                series.SymbolStyle = SymbolStyle.Cross
                series.Tag = propertyOption + " F"
                series.Label = propertyOption + " F"
                series.LineColour = Colors.Red
                series.SymbolColour = Colors.Red
                Dim dataStore As IPlotDataStore = series.DataSource

                ' One point per collapsed row, at the distance in column 1; a DBNull value drops
                ' the point, and the zero put into yValue is never plotted.
                For i As Integer = 0 To Me.m_tableCollapsedBB.Rows.Count - 1
                    Dim xValue, yValue As Double

                    xValue = CDbl(Me.m_tableCollapsedBB.Rows(i).Item(1))
                    If Me.m_tableCollapsedBB.Rows(i).Item(4) Is Convert.DBNull Then
                        yValue = 0
                    Else
                        yValue = CDbl(Me.m_tableCollapsedBB.Rows(i).Item(4))
                        dataStore.AddPoint(xValue, yValue)
                    End If
                Next

            Case "Temperature"

                Dim series As IDataSeries = Me.graphNew.NewDataSeries()
                series.SymbolStyle = SymbolStyle.Cross
                series.Tag = propertyOption + " F"
                series.Label = propertyOption + " F"
                series.LineColour = Colors.Red
                series.SymbolColour = Colors.Red
                Dim dataStore As IPlotDataStore = series.DataSource

                For i As Integer = 0 To Me.m_tableCollapsedBB.Rows.Count - 1
                    Dim xValue, yValue As Double

                    xValue = CDbl(Me.m_tableCollapsedBB.Rows(i).Item(1))
                    If Me.m_tableCollapsedBB.Rows(i).Item(5) Is Convert.DBNull Then
                        yValue = 0
                    Else
                        yValue = CDbl(Me.m_tableCollapsedBB.Rows(i).Item(5))
                        dataStore.AddPoint(xValue, yValue)
                    End If
                Next

            Case "Velocity"
                ' The helper clears the graph again and redraws on its own before the Refresh at
                ' the end of this method.
                Me.AddDataToSeriesForPhysicalProperties(6, propertyOption)

            Case "Mass Flow"
                Me.AddDataToSeriesForPhysicalProperties(7, propertyOption)

            Case "Hold Up"

                Dim series As IDataSeries = Me.graphNew.NewDataSeries()
                series.SymbolStyle = SymbolStyle.Cross
                series.Tag = propertyOption + " L"
                series.Label = propertyOption + " L"
                series.LineColour = Colors.Red
                series.SymbolColour = Colors.Red
                Dim dataStore As IPlotDataStore = series.DataSource

                '' the holdup data is the same for all phases of a block, so the
                '' holdup data in the last row of each block is plotted, which is shown as liquid
                For i As Integer = 0 To Me.m_tableExpandedBB.Rows.Count - 2 Step 3
                    Dim xValue, yValue As Double

                    ' With 9 rows the loop visits i = 0, 3 and 6, taking distances from rows 0, 3
                    ' and 6 and hold-up values from rows 2, 5 and 8.
                    xValue = CDbl(Me.m_tableExpandedBB.Rows(i).Item(1))
                    If Me.m_tableExpandedBB.Rows(i + 2).Item(8) Is Convert.DBNull Then
                        yValue = 0
                    Else
                        yValue = CDbl(Me.m_tableExpandedBB.Rows(i + 2).Item(8))
                        dataStore.AddPoint(xValue, yValue)
                    End If
                Next
            Case "Heat Transfer"
                ' Adds its four series after the Clear above; AddSeriesForHeatTransfer does not
                ' refresh, so the Refresh below draws them.
                Me.AddSeriesForHeatTransfer()


            Case Else


        End Select
        Me.myPlot.Refresh()
    End Sub

    ''' <summary>
    ''' Each option picks a fixed column position in the expanded table. Clearing and refreshing
    ''' happen in the helper, and an unknown option leaves the previous series on screen.
    ''' </summary>
    Private Sub GenerateSeriesForPhysicalProperties(ByVal propertyOption As String)

        Select Case propertyOption
            Case "Density"
                Me.AddDataToSeriesForPhysicalProperties(3, propertyOption)

            Case "Enthalpy"
                Me.AddDataToSeriesForPhysicalProperties(4, propertyOption)

            Case "Entropy"
                Me.AddDataToSeriesForPhysicalProperties(5, propertyOption)

            Case "Fraction"
                Me.AddDataToSeriesForPhysicalProperties(6, propertyOption)

            Case "Heat Capacity"
                Me.AddDataToSeriesForPhysicalProperties(7, propertyOption)

            Case "Mol Wt"
                Me.AddDataToSeriesForPhysicalProperties(8, propertyOption)

            Case "Surface Tension"
                Me.AddDataToSeriesForPhysicalProperties(9, propertyOption)

            Case "Therm Cond"
                Me.AddDataToSeriesForPhysicalProperties(10, propertyOption)

            Case "Viscosity"
                Me.AddDataToSeriesForPhysicalProperties(11, propertyOption)

            Case "Z Factor"
                Me.AddDataToSeriesForPhysicalProperties(12, propertyOption)

            Case Else


        End Select
    End Sub

    Private Sub GenerateSeriesForComposition(ByVal propertyOption As String)

        Me.AddDataToSeriesForComposition(propertyOption)
    End Sub

    ''' <summary>
    ''' Walks the same three-row blocks as AddDataToSeriesForPhysicalProperties, but looks the
    ''' column up by a name equal to the selected property; a name not in the table makes Item
    ''' throw.
    ''' </summary>
    Private Sub AddDataToSeriesForComposition(ByVal propertyOption As String)
        Me.graphNew.DataSeriesCollection.Clear()
        Dim f As IDataSeries = Me.graphNew.NewDataSeries()
        f.SymbolStyle = SymbolStyle.Cross
        f.Tag = propertyOption + " F"
        f.Label = propertyOption + " F"
        f.LineColour = Colors.Red
        f.SymbolColour = Colors.Red
        Dim dataStoreF As IPlotDataStore = f.DataSource

        Dim v As IDataSeries = Me.graphNew.NewDataSeries()
        v.SymbolStyle = SymbolStyle.Circle
        v.Tag = propertyOption + " V"
        v.Label = propertyOption + " V"
        v.LineColour = Colors.Black
        v.SymbolColour = Colors.Black
        Dim dataStoreV As IPlotDataStore = v.DataSource

        Dim l As IDataSeries = Me.graphNew.NewDataSeries()
        l.SymbolStyle = SymbolStyle.Diamond
        l.Tag = propertyOption + " L"
        l.Label = propertyOption + " L"
        l.LineColour = Colors.Blue
        l.SymbolColour = Colors.Blue
        Dim dataStoreL As IPlotDataStore = l.DataSource

        ' Rows i, i+1 and i+2 feed the F, V and L series, all placed at the distance read from row
        ' i. With 6 rows, i takes 0 and 3.
        For i As Integer = 0 To Me.m_tableExpandedBB.Rows.Count - 2 Step 3
            Dim xValue, yValue As Double

            xValue = CDbl(Me.m_tableExpandedBB.Rows(i).Item(1))
            If Me.m_tableExpandedBB.Rows(i).Item(propertyOption) Is Convert.DBNull Then
                yValue = 0
            Else
                yValue = CDbl(Me.m_tableExpandedBB.Rows(i).Item(propertyOption))
                dataStoreF.AddPoint(xValue, yValue)
            End If

            If Me.m_tableExpandedBB.Rows(i + 1).Item(propertyOption) Is Convert.DBNull Then
                yValue = 0
            Else
                yValue = CDbl(Me.m_tableExpandedBB.Rows(i + 1).Item(propertyOption))
                dataStoreV.AddPoint(xValue, yValue)
            End If

            If Me.m_tableExpandedBB.Rows(i + 2).Item(propertyOption) Is Convert.DBNull Then
                yValue = 0
            Else
                yValue = CDbl(Me.m_tableExpandedBB.Rows(i + 2).Item(propertyOption))
                dataStoreL.AddPoint(xValue, yValue)
            End If
        Next
        Me.myPlot.Refresh()
    End Sub

    ''' <summary>
    ''' Draws three series, F, V and L, by walking the expanded table in blocks of three rows and
    ''' reading one column by position. Each block's three rows must be consecutive and in that
    ''' order.
    ''' </summary>
    Private Sub AddDataToSeriesForPhysicalProperties(ByVal indexOfColumn As Integer, ByVal propertyOption As String)
        Me.graphNew.DataSeriesCollection.Clear()
        Dim f As IDataSeries = Me.graphNew.NewDataSeries()
        f.SymbolStyle = SymbolStyle.Cross
        f.Tag = propertyOption + " F"
        f.Label = propertyOption + " F"
        f.LineColour = Colors.Red
        f.SymbolColour = Colors.Red
        Dim dataStoreF As IPlotDataStore = f.DataSource

        Dim v As IDataSeries = Me.graphNew.NewDataSeries()
        v.SymbolStyle = SymbolStyle.Circle
        v.Tag = propertyOption + " V"
        v.Label = propertyOption + " V"
        v.LineColour = Colors.Black
        v.SymbolColour = Colors.Black
        Dim dataStoreV As IPlotDataStore = v.DataSource

        Dim l As IDataSeries = Me.graphNew.NewDataSeries()
        l.SymbolStyle = SymbolStyle.Diamond
        l.Tag = propertyOption + " L"
        l.Label = propertyOption + " L"
        l.LineColour = Colors.Blue
        l.SymbolColour = Colors.Blue
        Dim dataStoreL As IPlotDataStore = l.DataSource

        For i As Integer = 0 To Me.m_tableExpandedBB.Rows.Count - 2 Step 3
            Dim xValue, yValue As Double

            xValue = CDbl(Me.m_tableExpandedBB.Rows(i).Item(1))                 ' this step directly picks up the rows and columns from the table, so it depends on the layout of the table
            ' A DBNull cell leaves only that series without a point at this distance; the other
            ' two series are unaffected.
            If Me.m_tableExpandedBB.Rows(i).Item(indexOfColumn) Is Convert.DBNull Then
                yValue = 0
            Else
                yValue = CDbl(Me.m_tableExpandedBB.Rows(i).Item(indexOfColumn))
                dataStoreF.AddPoint(xValue, yValue)
            End If

            If Me.m_tableExpandedBB.Rows(i + 1).Item(indexOfColumn) Is Convert.DBNull Then
                yValue = 0
            Else
                yValue = CDbl(Me.m_tableExpandedBB.Rows(i + 1).Item(indexOfColumn))
                dataStoreV.AddPoint(xValue, yValue)
            End If

            If Me.m_tableExpandedBB.Rows(i + 2).Item(indexOfColumn) Is Convert.DBNull Then
                yValue = 0
            Else
                yValue = CDbl(Me.m_tableExpandedBB.Rows(i + 2).Item(indexOfColumn))
                dataStoreL.AddPoint(xValue, yValue)
            End If
        Next
        Me.myPlot.Refresh()

    End Sub

    ''' <summary>
    ''' Builds four series from one row per distance in the collapsed table: column 5 labelled
    ''' Temperature, and columns 9, 10 and 11 labelled wall, insulation inner and insulation outer.
    ''' It neither clears nor refreshes the graph, so the caller does both, as
    ''' GenerateSeriesForPressureFlowSummary does.
    ''' </summary>
    Public Sub AddSeriesForHeatTransfer()
        Dim f As IDataSeries = Me.graphNew.NewDataSeries()
        f.SymbolStyle = SymbolStyle.Cross
        f.Tag = "Temperature F"
        f.Label = "Temperature F"
        f.LineColour = Colors.Red
        f.SymbolColour = Colors.Red
        Dim dataStoreF As IPlotDataStore = f.DataSource

        Dim wall As IDataSeries = Me.graphNew.NewDataSeries()
        wall.SymbolStyle = SymbolStyle.Plus
        wall.Tag = "Wall Temperature F"
        wall.Label = "Wall Temperature F"
        wall.LineColour = Colors.Blue
        wall.SymbolColour = Colors.Blue
        Dim dataStoreWall As IPlotDataStore = wall.DataSource

        Dim insulationInner As IDataSeries = Me.graphNew.NewDataSeries()
        insulationInner.SymbolStyle = SymbolStyle.Circle
        insulationInner.Tag = "Insulation Inner Temperature F"
        insulationInner.Label = "Insulation Inner Temperature F"
        insulationInner.LineColour = Colors.Black
        insulationInner.SymbolColour = Colors.Black
        Dim dataStoreInsulII As IPlotDataStore = insulationInner.DataSource

        Dim insulationOuter As IDataSeries = Me.graphNew.NewDataSeries()
        insulationOuter.SymbolStyle = SymbolStyle.Star
        insulationOuter.Tag = "Insulation Outer Temperature F"
        insulationOuter.Label = "Insulation Outer Temperature F"
        insulationOuter.LineColour = Colors.Green
        insulationOuter.SymbolColour = Colors.Green
        Dim dataStoreInsulIO As IPlotDataStore = insulationOuter.DataSource

        For i As Integer = 0 To Me.m_tableCollapsedBB.Rows.Count - 1
            Dim xValue, yValue As Double

            xValue = CDbl(Me.m_tableCollapsedBB.Rows(i).Item(1))

            If Me.m_tableCollapsedBB.Rows(i).Item(5) Is Convert.DBNull Then
                yValue = 0
            Else
                yValue = CDbl(Me.m_tableCollapsedBB.Rows(i).Item(5))
                dataStoreF.AddPoint(xValue, yValue)
            End If

            If Me.m_tableCollapsedBB.Rows(i).Item(9) Is Convert.DBNull Then
                yValue = 0
            Else
                yValue = CDbl(Me.m_tableCollapsedBB.Rows(i).Item(9))
                dataStoreWall.AddPoint(xValue, yValue)
            End If

            If Me.m_tableCollapsedBB.Rows(i).Item(10) Is Convert.DBNull Then
                yValue = 0
            Else
                yValue = CDbl(Me.m_tableCollapsedBB.Rows(i).Item(10))
                dataStoreInsulII.AddPoint(xValue, yValue)
            End If

            If Me.m_tableCollapsedBB.Rows(i).Item(11) Is Convert.DBNull Then
                yValue = 0
            Else
                yValue = CDbl(Me.m_tableCollapsedBB.Rows(i).Item(11))
                dataStoreInsulIO.AddPoint(xValue, yValue)
            End If
        Next
    End Sub

#End Region  ' "Add property details into series"

#Region "PrintFunctionality"

    ''' <summary>
    ''' Created on first read and reused afterwards; the command parameter reaches Print as the
    ''' element to capture, so it must be a FrameworkElement that has been laid out.
    ''' </summary>
    Public ReadOnly Property PrintCommand As Object
        Get
            If _PrintCommand Is Nothing Then
                _PrintCommand = New RelayCommand(AddressOf Me.Print)
            End If
            Return _PrintCommand
        End Get
    End Property

    Private _PrintCommand As ICommand
    Private _Printer As ViewPrifolePrinter = New ViewPrifolePrinter

    ''' <summary>
    ''' The image is built before the Try, so a rendering or encoding failure goes to the caller,
    ''' while a printing failure is shown in a message box; the stream is closed either way.
    ''' </summary>
    Private Sub Print(ByVal element As FrameworkElement)
        Dim stream As MemoryStream = GetImageStream(element)
        Try
            _Printer.Print(m_ChartHeader, stream, element.ActualWidth, element.ActualHeight)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            If stream IsNot Nothing Then
                stream.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns a new stream holding the JPEG bytes; the caller owns it and closes it.
    ''' </summary>
    Private Function GetImageStream(ByVal element As FrameworkElement) As MemoryStream
        Dim renderBitmap As RenderTargetBitmap = GetRenderTargetBitmap(element)
        Dim jpegBitmapEncoder As JpegBitmapEncoder = New JpegBitmapEncoder()
        jpegBitmapEncoder.Frames.Add(BitmapFrame.Create(renderBitmap))
        Dim stream As MemoryStream = New MemoryStream()
        jpegBitmapEncoder.Save(stream)
        Return stream
    End Function

    Private Function GetRenderTargetBitmap(ByVal element As FrameworkElement) As RenderTargetBitmap
        ' Renders at 96 DPI, one pixel per device-independent unit. CInt rounds half to even, so a
        ' 300.5 by 200.5 element gives a 300 by 200 bitmap.
        Dim renderBitmap As RenderTargetBitmap = New RenderTargetBitmap(CInt(element.ActualWidth), CInt(element.ActualHeight), 96, 96, PixelFormats.Pbgra32)
        renderBitmap.Render(element)
        Return renderBitmap
    End Function

#End Region  ' "PrintFunctionality"

End Class
