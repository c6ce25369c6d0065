''' <summary>
''' Flow map of one pipe: its inlet and outlet placed by vapour and liquid velocity on a log-log
''' chart 411 pixels high, four decades (0.1 to 1000 ft/s) wide. The host creates it once a case is
''' open and calls RefreshData after a calculation.
''' </summary>
Public Class FlowMapView

    Private m_ViewModel As FlowMapViewModel

    Public Sub New()
        InitializeComponent()
        m_ViewModel = New FlowMapViewModel()
        Me.DataContext = m_ViewModel
    End Sub

    Public Sub RefreshData()
        m_ViewModel.RefreshData()
    End Sub

End Class
