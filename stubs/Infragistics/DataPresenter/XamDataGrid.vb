' Stands in for the Infragistics XamDataGrid for this project: the grid control placed in XAML.
Namespace Infragistics.Windows.DataPresenter

    ''' <summary>The data grid: records as rows, fields as columns.</summary>
    Public Class XamDataGrid
        Inherits DataPresenterBase
        Private m_ViewSettings As GridViewSettings
        Private m_RecordSelectorLocation As RecordSelectorLocation

        Public Sub New()
            MyBase.New()
            Me.ViewSettings = New GridViewSettings()
        End Sub

        Public Property ViewSettings As GridViewSettings
            Get
                Return m_ViewSettings
            End Get
            Set(value As GridViewSettings)
                m_ViewSettings = If(value, New GridViewSettings())
                m_ViewSettings.Owner = Me
                Me.InvalidateView()
            End Set
        End Property

        ''' <summary>Whether binding makes one field per item property (same as FieldLayoutSettings.AutoGenerateFields).</summary>
        Public Property AutoGenerateFields As Boolean
            Get
                Return Me.FieldLayoutSettings.AutoGenerateFields
            End Get
            Set(value As Boolean)
                Me.FieldLayoutSettings.AutoGenerateFields = value
            End Set
        End Property

        ''' <summary>Record selectors; applies when FieldLayoutSettings leaves it at Default.</summary>
        Public Property RecordSelectorLocation As RecordSelectorLocation
            Get
                Return m_RecordSelectorLocation
            End Get
            Set(value As RecordSelectorLocation)
                m_RecordSelectorLocation = value
                Me.InvalidateView()
            End Set
        End Property

        ''' <summary>Accepted: edit mode starts as CellClickAction says.</summary>
        Public Property IsEditModeEnabled As String

        ''' <summary>Accepted: every record is shown.</summary>
        Public Property EnableDataVirtualization As Boolean

        Friend Overrides ReadOnly Property AllowsEdit As Boolean
            Get
                Return m_ViewSettings.AllowEdit
            End Get
        End Property

        Friend Overrides ReadOnly Property AllowsDelete As Boolean
            Get
                Return m_ViewSettings.AllowDelete
            End Get
        End Property

        Friend Overrides ReadOnly Property SelectorLocation As RecordSelectorLocation
            Get
                Dim loc = Me.FieldLayoutSettings.RecordSelectorLocation
                Return If(loc = RecordSelectorLocation.Default, m_RecordSelectorLocation, loc)
            End Get
        End Property
    End Class

End Namespace
