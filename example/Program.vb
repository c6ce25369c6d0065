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

    <STAThread>
    Public Sub Main()
        Dim app As New Application()
        FlarenetApplication.Instance.OpenCase(SampleCase.Build())
        SampleCase.FillDataLoggers()
        m_Window = New CommonShellWindow() With {.Title = "WpfDialogs example", .Width = 1200, .Height = 800, .Content = m_Tabs}
        AddScreens()
        app.Run(m_Window)
    End Sub

#Region "Screens"
    Private Sub AddScreens()
        AddProfileTab()
        AddTab("Flow map", New FlowMapView())
        AddTab("Fittings", New FittingsDatabaseEditor())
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

End Module
