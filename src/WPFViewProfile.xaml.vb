Option Strict On
Option Explicit On

Imports Infragistics.Windows.DataPresenter


Public Class WPFViewProfile

#Region "Private Members"

    Private _PrintPreviewCommand As System.Windows.Input.ICommand
    Private _ProfileDataGrid As System.Windows.FrameworkElement

#End Region

#Region "Constructor"

    Public Sub New()

        'this call is required
        Me.InitializeComponent()

        ' This starts as the XAML grid, but replacing it does not change which grid
        ' SetGridDataSource fills.
        Me._ProfileDataGrid = Me.xamDataGrid1

    End Sub

#End Region

#Region "Properties"

    Public Property ProfileDataGrid() As System.Windows.FrameworkElement
        Get
            Return Me._ProfileDataGrid
        End Get
        Set(ByVal value As System.Windows.FrameworkElement)
            Me._ProfileDataGrid = value
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' #DN00095 - Set the Grid control data source to the Data view in the input view model
    ''' </summary>
    ''' <param name="theViewModel"></param>
    Public Sub SetGridDataSource(ByVal theViewModel As ViewProfileViewModel)
        '#DN00095 Remove the column definitions
        Me.xamDataGrid1.FieldLayouts.Clear()
        ' Clearing the source first makes the grid rebind even when the same view is assigned
        ' again, so the columns follow the new table.
        Me.xamDataGrid1.DataSource = Nothing
        ' theViewModel and its SourcesTable must not be Nothing.
        Me.xamDataGrid1.DataSource = theViewModel.SourcesTable.DefaultView
    End Sub

#End Region

End Class
