' Stands in for the Infragistics XamDataGrid for this project: the argument classes of its events.
Imports System.Windows
Imports Infragistics.Windows.Editors

Namespace Infragistics.Windows.DataPresenter.Events

    ''' <summary>Raised once for each newly made field layout.</summary>
    Public Class FieldLayoutInitializedEventArgs
        Inherits EventArgs
        Private ReadOnly m_Layout As FieldLayout

        Friend Sub New(ByVal layout As FieldLayout)
            m_Layout = layout
        End Sub

        Public ReadOnly Property FieldLayout As FieldLayout
            Get
                Return m_Layout
            End Get
        End Property
    End Class

    ''' <summary>Raised for each data record made.</summary>
    Public Class InitializeRecordEventArgs
        Inherits EventArgs
        Private ReadOnly m_Record As Record

        Friend Sub New(ByVal rec As Record)
            m_Record = rec
        End Sub

        Public ReadOnly Property Record As Record
            Get
                Return m_Record
            End Get
        End Property
    End Class

    ''' <summary>Base of the edit-mode events: the cell concerned.</summary>
    Public Class EditModeEventArgs
        Inherits RoutedEventArgs
        Private ReadOnly m_Cell As Cell

        Friend Sub New(ByVal evt As RoutedEvent, ByVal source As Object, ByVal cell As Cell)
            MyBase.New(evt, source)
            m_Cell = cell
        End Sub

        Public ReadOnly Property Cell As Cell
            Get
                Return m_Cell
            End Get
        End Property
    End Class

    ''' <summary>Raised before a cell enters edit mode; Cancel keeps it out.</summary>
    Public Class EditModeStartingEventArgs
        Inherits EditModeEventArgs

        Friend Sub New(ByVal source As Object, ByVal cell As Cell)
            MyBase.New(DataPresenterBase.EditModeStartingEvent, source, cell)
        End Sub

        Public Property Cancel As Boolean
    End Class

    ''' <summary>Raised while a cell still edits; AcceptChanges decides whether Editor.Value is written.</summary>
    Public Class EditModeEndingEventArgs
        Inherits EditModeEventArgs
        Private ReadOnly m_Editor As ValueEditor

        Friend Sub New(ByVal source As Object, ByVal cell As Cell, ByVal editor As ValueEditor, ByVal accept As Boolean)
            MyBase.New(DataPresenterBase.EditModeEndingEvent, source, cell)
            m_Editor = editor
            Me.AcceptChanges = accept
        End Sub

        Public ReadOnly Property Editor As ValueEditor
            Get
                Return m_Editor
            End Get
        End Property

        Public Property AcceptChanges As Boolean
    End Class

    ''' <summary>Raised after a cell left edit mode; Editor.Value is the cell's final value.</summary>
    Public Class EditModeEndedEventArgs
        Inherits EditModeEventArgs
        Private ReadOnly m_Editor As ValueEditor

        Friend Sub New(ByVal source As Object, ByVal cell As Cell, ByVal editor As ValueEditor)
            MyBase.New(DataPresenterBase.EditModeEndedEvent, source, cell)
            m_Editor = editor
        End Sub

        Public ReadOnly Property Editor As ValueEditor
            Get
                Return m_Editor
            End Get
        End Property
    End Class

    ''' <summary>Raised after the selected records or cells changed.</summary>
    Public Class SelectedItemsChangedEventArgs
        Inherits RoutedEventArgs

        Friend Sub New(ByVal source As Object)
            MyBase.New(DataPresenterBase.SelectedItemsChangedEvent, source)
        End Sub
    End Class

End Namespace
