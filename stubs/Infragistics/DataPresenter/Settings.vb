' Stands in for the Infragistics XamDataGrid for this project: the settings objects. Each change
' redraws the owning grid; an unset value (Nothing, NaN, Default) falls through to the next level
' (field, then layout, then grid).
Imports System.Windows
Imports System.Windows.Controls
Imports Infragistics.Windows.Editors

Namespace Infragistics.Windows.DataPresenter

    ''' <summary>Settings of the cells of one field, one layout or the whole grid.</summary>
    Public Class FieldSettings
        Friend Owner As DataPresenterBase
        Private m_LabelTextAlignment As TextAlignment?
        Private m_LabelHeight As Double = Double.NaN
        Private m_AllowEdit As Boolean?
        Private m_AllowResize As Boolean?
        Private m_EditorStyle As Style
        Private m_EditAsType As Type
        Private m_EditorType As Type

        Private Sub Changed()
            ' Changes made while Owner is Nothing are only stored, because there is no grid to
            ' redraw.
            If Me.Owner IsNot Nothing Then Me.Owner.InvalidateView()
        End Sub

        Public Property LabelTextAlignment As TextAlignment?
            Get
                Return m_LabelTextAlignment
            End Get
            Set(value As TextAlignment?)
                m_LabelTextAlignment = value : Changed()
            End Set
        End Property

        ''' <summary>Accepted: cells always follow their data item here.</summary>
        Public Property DataValueChangedNotificationsActive As Boolean = True

        ''' <summary>Accepted: fields here have no proportional width.</summary>
        Public Property ProportionalWidthMinWidth As Double = Double.NaN

        Public Property CellClickAction As CellClickAction

        Public Property InvalidValueBehavior As InvalidValueBehavior

        Public Property LabelHeight As Double
            Get
                Return m_LabelHeight
            End Get
            Set(value As Double)
                m_LabelHeight = value : Changed()
            End Set
        End Property

        Public Property AllowEdit As Boolean?
            Get
                Return m_AllowEdit
            End Get
            Set(value As Boolean?)
                m_AllowEdit = value : Changed()
            End Set
        End Property

        Public Property AllowResize As Boolean?
            Get
                Return m_AllowResize
            End Get
            Set(value As Boolean?)
                m_AllowResize = value : Changed()
            End Set
        End Property

        Public Property EditorStyle As Style
            Get
                Return m_EditorStyle
            End Get
            Set(value As Style)
                m_EditorStyle = value : Changed()
            End Set
        End Property

        Public Property EditAsType As Type
            Get
                Return m_EditAsType
            End Get
            Set(value As Type)
                m_EditAsType = value : Changed()
            End Set
        End Property

        Public Property EditorType As Type
            Get
                Return m_EditorType
            End Get
            Set(value As Type)
                m_EditorType = value : Changed()
            End Set
        End Property

        Public Property SortComparer As System.Collections.IComparer
    End Class

    ''' <summary>Settings of the record area of a grid.</summary>
    Public Class FieldLayoutSettings
        Friend Owner As DataPresenterBase
        Private m_HighlightAlternateRecords As Boolean?
        Private m_RecordSelectorLocation As RecordSelectorLocation
        Private m_AutoFitMode As AutoFitMode
        Private m_CellValuePresenterStyle As Style
        Private m_DataRecordPresenterStyle As Style

        Private Sub Changed()
            If Me.Owner IsNot Nothing Then Me.Owner.InvalidateView()
        End Sub

        Public Property HighlightAlternateRecords As Boolean?
            Get
                Return m_HighlightAlternateRecords
            End Get
            Set(value As Boolean?)
                m_HighlightAlternateRecords = value : Changed()
            End Set
        End Property

        Public Property RecordSelectorLocation As RecordSelectorLocation
            Get
                Return m_RecordSelectorLocation
            End Get
            Set(value As RecordSelectorLocation)
                m_RecordSelectorLocation = value : Changed()
            End Set
        End Property

        Public Property AllowClipboardOperations As AllowClipboardOperations

        Public Property FixedFieldUIType As FixedFieldUIType

        Public Property AutoFitMode As AutoFitMode
            Get
                Return m_AutoFitMode
            End Get
            Set(value As AutoFitMode)
                m_AutoFitMode = value : Changed()
            End Set
        End Property

        ''' <summary>Whether binding creates one field per item property.</summary>
        Public Property AutoGenerateFields As Boolean = True

        Public Property CellValuePresenterStyle As Style
            Get
                Return m_CellValuePresenterStyle
            End Get
            Set(value As Style)
                m_CellValuePresenterStyle = value : Changed()
            End Set
        End Property

        Public Property DataRecordPresenterStyle As Style
            Get
                Return m_DataRecordPresenterStyle
            End Get
            Set(value As Style)
                m_DataRecordPresenterStyle = value : Changed()
            End Set
        End Property

#Region "Accepted from XAML, no effect here"
        Public Property AllowRecordFixing As String
        Public Property IsFieldSizingDragTooltipEnabled As Boolean
        Public Property AddRecordLocation As String
        Public Property AutoAdjustCellContentMargin As Boolean
        Public Property ShowSummariesOnGroupBy As Boolean
        Public Property RecordsScrollingMode As String
        Public Property DataRecordsInTabOrder As Boolean
        Public Property AllowMultiCellOperations As String
        Public Property IsDraggingEnabled As Boolean
#End Region
    End Class

    ''' <summary>Settings of the grid view (XamDataGrid.ViewSettings).</summary>
    Public Class GridViewSettings
        Friend Owner As DataPresenterBase
        Private m_AllowEdit As Boolean = True

        ''' <summary>Vertical (default): records are rows.</summary>
        Public Property Orientation As Orientation = Orientation.Vertical

        ''' <summary>False: DeleteSelectedDataRecords deletes nothing.</summary>
        Public Property AllowDelete As Boolean = True

        ''' <summary>False: no cell of the grid is editable.</summary>
        Public Property AllowEdit As Boolean
            Get
                Return m_AllowEdit
            End Get
            Set(value As Boolean)
                m_AllowEdit = value
                If Me.Owner IsNot Nothing Then Me.Owner.InvalidateView()
            End Set
        End Property

        ''' <summary>Accepted: edits are written at the end of edit mode.</summary>
        Public Property AllowUpdate As Boolean = True

        ''' <summary>Accepted: the grid shows no add-record row.</summary>
        Public Property AllowAddNew As Boolean = True

        ''' <summary>Accepted: edits are written at the end of edit mode.</summary>
        Public Property UpdateMode As UpdateMode
    End Class

End Namespace
