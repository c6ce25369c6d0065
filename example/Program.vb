Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports AspenTech.Visualisation.CommonShell
Imports FlarenetFramework
Imports FlarenetFramework.Common
Imports FlarenetInfrastructure
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.DataPresenter.ExcelExporter
Imports WpfDialogs

''' <summary>
''' Starts the example host: does the shell window's part for the library's screens. It opens the
''' sample case, shows every screen on a tab of the shell window and answers what the screens leave
''' to the host.
''' </summary>
Public Module Program

    Private m_Window As CommonShellWindow
    Private ReadOnly m_Tabs As New TabControl
    ' The pipe-detail tab's own controls (module fields: the shell's events hold handlers weakly).
    Private ReadOnly m_PhasesButton As New ToggleButton With {.Content = "All phases"}
    Private ReadOnly m_DetailExportButton As New Button With {.Content = "Export to Excel"}

    <STAThread>
    Public Sub Main()
        Dim app As New Application()
        FlarenetApplication.Instance.OpenCase(SampleCase.Build())
        SampleCase.FillDataLoggers()
        m_Window = New CommonShellWindow() With {.Title = "WpfDialogs example", .Width = 1200, .Height = 800, .Content = m_Tabs}
        SubscribeShellEvents()
        AddScreens()
        app.Run(m_Window)
    End Sub

#Region "Screens"
    Private Sub AddScreens()
        Dim sources As New Sources(), pipes As New Pipes(), nodes As New Nodes(), dynamicSources As New DynamicSource()
        AddHandler sources.GridDoubleClick, AddressOf ShowEditorRequest
        AddHandler pipes.GridDoubleClick, AddressOf ShowEditorRequest
        AddHandler nodes.GridDoubleClick, AddressOf ShowEditorRequest
        AddHandler dynamicSources.GridDoubleClick, AddressOf ShowEditorRequest
        AddTab("Sources", sources)
        AddTab("Dynamic sources", dynamicSources)
        AddTab("Pipes", pipes)
        AddTab("Nodes", nodes)
        AddTab("Scenarios", New Scenarios())
        AddTab("Source summary", New SourceSummary())
        AddTab("Scenario summary", New ScenarioSummary())
        AddTab("Pressure/flow summary", New PressureFlowSummary())
        AddTab("Physical properties", New PhysicalProperties())
        AddTab("Composition", New Composition())
        AddTab("Messages", New Messages())
        AddTab("KO drums", New KODrums())
        AddPipeDetailTab("P-5")
        AddPipeChartTab("P-5")
        AddProfileTab()
        AddTab("Flow map", New FlowMapView())
        AddTab("Data loggers", New DataLogger() With {.MainWindow = m_Window})
        For Each logger As DataLoggerObject In FlarenetApplication.Instance.GetSolver().Dynamic.ListDataLoggerObjects
            AddLoggerPage(logger)
        Next
        AddTab("Dynamic variables", New DynamicVariables() With {.MainWindow = m_Window})
        Dim first As DataLoggerObject = FlarenetApplication.Instance.GetSolver().Dynamic.ListDataLoggerObjects(0)
        AddTab("Strip chart - " & first.Name, New StripChart(first.Name, m_Window, first))
        AddTab("Historical - " & first.Name, New Historical(first.Name, m_Window, first))
        AddTab("Fittings", New FittingsDatabaseEditor())
        AddTab("Pipe schedules", New PipeScheduleDatabaseEditor())
        AddTab("Components", New ComponentDataBaseEditor())
        m_Tabs.SelectedIndex = 0
    End Sub

    Private Function AddTab(ByVal header As String, ByVal screen As UIElement) As TabItem
        Dim tab As New TabItem With {.Header = header, .Content = screen}
        m_Tabs.Items.Add(tab)
        Return tab
    End Function

    ''' <summary>
    ''' A toolbar above a screen.
    ''' </summary>
    Private Function WithToolbar(ByVal screen As UIElement, ByVal ParamArray tools() As UIElement) As UIElement
        Dim bar As New StackPanel With {.Orientation = Orientation.Horizontal}
        For Each tool As UIElement In tools
            bar.Children.Add(tool)
        Next
        Dim panel As New DockPanel
        DockPanel.SetDock(bar, Dock.Top)
        panel.Children.Add(bar)
        panel.Children.Add(screen)
        Return panel
    End Function

    ''' <summary>
    ''' Per-segment results of a pipe: the host switches between summary and all phase rows
    ''' (SwitchPhasesClicked) and exports; it disables both when the pipe has no detailed results.
    ''' </summary>
    Private Sub AddPipeDetailTab(ByVal pipeName As String)
        m_Window.EventAggregator.GetEvent(Of DisableControlOfPipeDetailResultEvent)().Subscribe(
            Sub(enabled As Boolean)
                m_PhasesButton.IsEnabled = enabled
                m_DetailExportButton.IsEnabled = enabled
            End Sub)
        Dim detail As New PipeDetailResult(pipeName, en_ScreenParent.PressureFlowSummary, m_Window)
        Dim switchPhases As RoutedEventHandler = Sub() m_Window.EventAggregator.GetEvent(Of SwitchPhasesClicked)().Publish(If(m_PhasesButton.IsChecked, "Extend", "Collapse"))
        AddHandler m_PhasesButton.Checked, switchPhases
        AddHandler m_PhasesButton.Unchecked, switchPhases
        AddHandler m_DetailExportButton.Click, Sub() detail.ExportToExcel()
        AddTab("Pipe details - " & pipeName, WithToolbar(detail, m_PhasesButton, m_DetailExportButton))
    End Sub

    ''' <summary>
    ''' A quantity along a pipe: the host picks the quantity and publishes ChangeTheSeriesOfPlot, and
    ''' prints the chart.
    ''' </summary>
    Private Sub AddPipeChartTab(ByVal pipeName As String)
        Dim quantities As New ComboBox With {.ItemsSource = {"Pressure", "Temperature", "Velocity", "Mass Flow", "Hold Up", "Heat Transfer"}, .SelectedIndex = 0}
        Dim args As New ChangeTheSeriesOfPlotEventArgs With {.SelectedProperty = "Pressure", .ScrParent = en_ScreenParent.PressureFlowSummary}
        Dim chart As New StripChartOfPipes(pipeName, en_ScreenParent.PressureFlowSummary, m_Window, args, pipeName)
        AddHandler quantities.SelectionChanged,
            Sub()
                args.SelectedProperty = CStr(quantities.SelectedItem)
                m_Window.EventAggregator.GetEvent(Of ChangeTheSeriesOfPlot)().Publish(args)
            End Sub
        Dim print As New Button With {.Content = "Print"}
        AddHandler print.Click, Sub() chart.PrintCommand.Execute(chart.UIPolt)
        AddTab("Pipe chart - " & pipeName, WithToolbar(chart, quantities, print))
    End Sub

    ''' <summary>
    ''' The profile: the host's Excel button follows the view model's enable/disable events and
    ''' exports the profile grid.
    ''' </summary>
    Private Sub AddProfileTab()
        Dim view As New ViewProfileView()
        Dim vm As ViewProfileViewModel = DirectCast(view.DataContext, ViewProfileViewModel)
        Dim export As New Button With {.Content = "Export to Excel", .IsEnabled = vm.IsShowProfile}
        AddHandler vm.EnableExcelButtonEvent, Sub() export.IsEnabled = True
        AddHandler vm.DisableExcelButtonEvent, Sub() export.IsEnabled = False
        AddHandler export.Click,
            Sub()
                Dim grid As DataPresenterBase = DirectCast(DirectCast(view.FindName("profileGrid"), WPFViewProfile).ProfileDataGrid, DataPresenterBase)
                Dim file As String = CommonFunctions.GetTempFileName(".xlsx")
                Call New DataPresenterExcelExporter().Export(grid, file, Infragistics.Documents.Excel.WorkbookFormat.Excel2007)
                Process.Start(file)
            End Sub
        AddTab("Profile", WithToolbar(view, export))
    End Sub
#End Region

#Region "Data loggers"
    ''' <summary>
    ''' A logger's page: its buttons open the logger's strip chart or historical view; its changes
    ''' are told to the open strip charts and historical views through the logger events.
    ''' </summary>
    Private Sub AddLoggerPage(ByVal logger As DataLoggerObject)
        Dim page As New DataLoggerChild(logger.Name) With {.MainWindow = m_Window}
        AddHandler page.ShowStripChartScreen, Sub() OpenScreen("Strip chart - " & page.Data.Name, New StripChart(page.Data.Name, m_Window, page.Data))
        AddHandler page.ShowHistoricalScreen, Sub(data) OpenScreen("Historical - " & data.Name, New Historical(data.Name, m_Window, data))
        AddHandler page.RefreshScreen,
            Sub(data)
                m_Window.EventAggregator.GetEvent(Of UpdateDataLoggerSampleIntervalEvent)().Publish(data)
                m_Window.EventAggregator.GetEvent(Of UpdateDataLoggerUIEvent)().Publish(data)
            End Sub
        AddTab(logger.Name, page)
    End Sub

    Private Sub OpenScreen(ByVal header As String, ByVal screen As UIElement)
        m_Tabs.SelectedItem = AddTab(header, screen)
    End Sub

    Private Function FindTab(ByVal header As String) As TabItem
        Return m_Tabs.Items.OfType(Of TabItem)().FirstOrDefault(Function(t) header.Equals(t.Header))
    End Function

    ''' <summary>
    ''' What the DataLogger screen asks of the shell. The tabs stand for the shell's tree: a logger
    ''' node is its page's tab, so there is nothing to expand (ExpendDataLoggerNodesEvent). The
    ''' handlers capture nothing, so the events' weak references keep them.
    ''' </summary>
    Private Sub SubscribeShellEvents()
        Dim events = m_Window.EventAggregator
        events.GetEvent(Of ShowScreenEvent)().Subscribe(AddressOf ShowScreen)
        events.GetEvent(Of AddDataLoggerChildNodeEvent)().Subscribe(Sub(args) AddLoggerPage(args.MyDataLogger))
        events.GetEvent(Of DeleteDataLoggerChildNodeEvent)().Subscribe(Sub(name) m_Tabs.Items.Remove(FindTab(name)))
        events.GetEvent(Of SelectDataLoggerChildNodeEvent)().Subscribe(Sub(name) m_Tabs.SelectedItem = FindTab(name))
    End Sub

    ''' <summary>
    ''' Opens the strip chart of the logger the screen subject names, floating.
    ''' </summary>
    Private Sub ShowScreen(ByVal args As ShowScreenEventArgs)
        If args.ScreenFactoryKey <> FlarenetScreenFactoryKeys.StripChartScreenKey Then Return
        Dim logger As DataLoggerObject = DirectCast(args.ScreenSubject, FlarenetScreenSubject).MyDataLogger
        Dim chart As New StripChart(logger.Name, m_Window, logger)
        Dim size As Size = If(args.InitialSize.Width > 0, args.InitialSize, New Size(600, 400))
        Call New Window() With {.Title = "Strip chart - " & logger.Name, .Content = chart, .Owner = m_Window, .Width = size.Width, .Height = size.Height}.Show()
    End Sub
#End Region

    ''' <summary>
    ''' A grid's double-click asks the host for the unit-operation editor of these units.
    ''' </summary>
    Private Sub ShowEditorRequest(ByVal units As List(Of UnitOperationBase))
        MessageBox.Show(m_Window, "Open the editor of: " & String.Join(", ", units.Select(Function(u) u.Name)), "Unit-operation editor")
    End Sub

End Module
