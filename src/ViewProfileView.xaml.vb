Imports System.ComponentModel

''' <summary>
''' Profile of a source along its flow path to the flare tip, as a chart (StripChartProfile) or a
''' grid (WPFViewProfile). The host creates it once a case is open and calls RefreshData after a
''' calculation.
''' </summary>
Public Class ViewProfileView

    Private m_ViewModel As ViewProfileViewModel
    Private m_Chart As StripChartProfile

    Public Sub New()
        InitializeComponent()
        m_ViewModel = New ViewProfileViewModel()
        m_Chart = New StripChartProfile(m_ViewModel)
        contentHost.Children.Add(m_Chart)
        displayComboBox.ItemsSource = [Enum].GetValues(GetType(ViewProfileViewModel.ChartGridVisibility))

        ' The image commands act on the chart's plot area.
        For Each button As Button In New Button() {copyButton, saveImageButton, previewButton, printButton}
            button.CommandParameter = m_Chart.ProfilePlot
        Next

        AddHandler m_ViewModel.PropertyChanged, AddressOf ViewModel_PropertyChanged
        Me.DataContext = m_ViewModel
        RefreshProfile()
        ShowContent()
    End Sub

    Public Sub RefreshData()
        m_ViewModel.RefreshData()
    End Sub

    ''' <summary>
    ''' The view model refills its table in place, so the chart and the grid are redrawn here when
    ''' the source or the quantity changes.
    ''' </summary>
    Private Sub ViewModel_PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "SelectedSource", "SelectedPropertyIndex"
                RefreshProfile()
            Case "DisplayContent"
                ShowContent()
        End Select
    End Sub

    Private Sub RefreshProfile()
        m_Chart.InitializePlotUI(m_ViewModel.SelectedPropertyIndex)
        profileGrid.SetGridDataSource(m_ViewModel)
    End Sub

    ''' <summary>
    ''' The other content is hidden rather than collapsed, so the chart keeps its size.
    ''' </summary>
    Private Sub ShowContent()
        Dim showChart As Boolean = m_ViewModel.DisplayContent = ViewProfileViewModel.ChartGridVisibility.Chart
        m_Chart.Visibility = If(showChart, Visibility.Visible, Visibility.Hidden)
        profileGrid.Visibility = If(showChart, Visibility.Hidden, Visibility.Visible)
    End Sub

End Class
