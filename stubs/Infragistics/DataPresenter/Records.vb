' Stands in for the Infragistics XamDataGrid for this project: records and cells. A DataRecord
' wraps one source item; its cells read and write that item through the field's property.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports Infragistics.Windows.Editors

Namespace Infragistics.Windows.DataPresenter

    ''' <summary>A row of the grid.</summary>
    Public Class Record
        Friend m_Index As Integer
        Private ReadOnly m_Layout As FieldLayout

        Friend Sub New(ByVal layout As FieldLayout)
            m_Layout = layout
        End Sub

        ''' <summary>Display position among its siblings (changes with sorting).</summary>
        Public ReadOnly Property Index As Integer
            Get
                Return m_Index
            End Get
        End Property

        Public ReadOnly Property FieldLayout As FieldLayout
            Get
                Return m_Layout
            End Get
        End Property
    End Class

    ''' <summary>A record bound to one source item.</summary>
    Public Class DataRecord
        Inherits Record
        Private m_Cells As CellCollection
        Friend m_DataItem As Object
        Friend m_DataItemIndex As Integer = -1
        Private ReadOnly m_Parent As DataRecord
        ''' <summary>Child records per relation, in display order.</summary>
        Friend ReadOnly Children As New List(Of DataRecord)
        Friend IsExpanded As Boolean

        Friend Sub New(ByVal layout As FieldLayout, ByVal item As Object, ByVal parent As DataRecord)
            MyBase.New(layout)
            m_DataItem = item
            m_Parent = parent
        End Sub

        Public ReadOnly Property Cells As CellCollection
            Get
                If m_Cells Is Nothing Then m_Cells = New CellCollection(Me)
                Return m_Cells
            End Get
        End Property

        Public ReadOnly Property DataItem As Object
            Get
                Return m_DataItem
            End Get
        End Property

        ''' <summary>Index of the item in its source list, -1 if none.</summary>
        Public ReadOnly Property DataItemIndex As Integer
            Get
                Return m_DataItemIndex
            End Get
        End Property

        Public ReadOnly Property ParentDataRecord As DataRecord
            Get
                Return m_Parent
            End Get
        End Property
    End Class

    ''' <summary>The cells of a record, by field position or field name.</summary>
    Public Class CellCollection
        Implements IEnumerable(Of Cell)
        Private ReadOnly m_Cells As New List(Of Cell)

        Friend Sub New(ByVal rec As DataRecord)
            For Each f In rec.FieldLayout.Fields
                m_Cells.Add(New Cell(rec, f))
            Next
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As Cell
            Get
                Return m_Cells(index)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal fieldName As String) As Cell
            Get
                Return m_Cells.FirstOrDefault(Function(c) c.Field.Name = fieldName)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of Cell) Implements IEnumerable(Of Cell).GetEnumerator
            Return m_Cells.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Cells.GetEnumerator()
        End Function
    End Class

    ''' <summary>The root records of a grid in display order.</summary>
    Public Class DataRecordCollection
        Inherits System.Collections.ObjectModel.ReadOnlyCollection(Of DataRecord)

        Friend Sub New(ByVal list As IList(Of DataRecord))
            MyBase.New(list)
        End Sub
    End Class

    ''' <summary>The value of one field in one record.</summary>
    Public Class Cell
        Private ReadOnly m_Record As DataRecord
        Private ReadOnly m_Field As Field
        Private m_EditorStyle As Style
        Private m_EditAsType As Type

        Friend Sub New(ByVal rec As DataRecord, ByVal fld As Field)
            m_Record = rec
            m_Field = fld
        End Sub

        Public ReadOnly Property Field As Field
            Get
                Return m_Field
            End Get
        End Property

        Public ReadOnly Property Record As DataRecord
            Get
                Return m_Record
            End Get
        End Property

        Private ReadOnly Property Grid As DataPresenterBase
            Get
                Return m_Field.Layout.DataPresenter
            End Get
        End Property

        ''' <summary>Reads the item's value; setting writes it to the item (converted to the property type).</summary>
        Public Property Value As Object
            Get
                If m_Field.Descriptor Is Nothing OrElse m_Record.DataItem Is Nothing Then Return Nothing
                Return m_Field.Descriptor.GetValue(m_Record.DataItem)
            End Get
            Set(value As Object)
                Dim old As Object = Me.Value
                Me.Write(value)
                Me.Grid.OnCellValueSet(Me, old)
            End Set
        End Property

        ''' <summary>Writes a value to the item: "" or Nothing become DBNull for a non-String column.</summary>
        Friend Sub Write(ByVal value As Object)
            Dim target As Type = m_Field.DataType
            If TypeOf m_Record.DataItem Is DataRowView Then
                If value Is Nothing OrElse (TypeOf value Is String AndAlso CStr(value) = "" AndAlso target IsNot GetType(String)) Then value = DBNull.Value
            End If
            If value IsNot Nothing AndAlso Not IsDBNull(value) AndAlso Not target.IsInstanceOfType(value) AndAlso target IsNot GetType(Object) Then
                value = Convert.ChangeType(value, target, Globalization.CultureInfo.CurrentCulture)
            End If
            m_Field.Descriptor.SetValue(m_Record.DataItem, value)
            Me.Grid.RefreshCell(Me)
        End Sub

        ''' <summary>Per-cell editor style; overrides the field's.</summary>
        Public Property EditorStyle As Style
            Get
                Return m_EditorStyle
            End Get
            Set(value As Style)
                m_EditorStyle = value
                Me.Grid.RebuildCell(Me)
            End Set
        End Property

        ''' <summary>Per-cell value type of the editor.</summary>
        Public Property EditAsType As Type
            Get
                Return m_EditAsType
            End Get
            Set(value As Type)
                m_EditAsType = value
                Me.Grid.RebuildCell(Me)
            End Set
        End Property

        Public ReadOnly Property IsInEditMode As Boolean
            Get
                Return Me.Grid.EditCell Is Me
            End Get
        End Property

        ''' <summary>Ends edit mode accepting the edit; nothing when not editing.</summary>
        Public Sub EndEditMode()
            If Me.IsInEditMode Then Me.Grid.EndEdit(True, False)
        End Sub
    End Class

    ''' <summary>The element showing one record: its selector and cells.</summary>
    Public Class DataRecordPresenter
        Inherits Control
        Private ReadOnly m_Record As Record
        Private m_Child As UIElement

        Public Sub New()
        End Sub

        Friend Sub New(ByVal rec As Record)
            m_Record = rec
            Me.DataContext = rec
            Me.Focusable = False
        End Sub

        Public ReadOnly Property Record As Record
            Get
                Return m_Record
            End Get
        End Property

        Friend Sub SetChild(ByVal child As UIElement)
            m_Child = child
            AddVisualChild(child)
        End Sub

        Protected Overrides ReadOnly Property VisualChildrenCount As Integer
            Get
                Return If(m_Child Is Nothing, 0, 1)
            End Get
        End Property

        Protected Overrides Function GetVisualChild(ByVal index As Integer) As Media.Visual
            Return m_Child
        End Function
    End Class

    ''' <summary>The element showing one cell through its editor.</summary>
    Public Class CellValuePresenter
        Inherits ValuePresenter

        Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(Object), GetType(CellValuePresenter))

        Friend Cell As Cell

        Public Sub New()
            Me.Focusable = False
        End Sub

        ''' <summary>The cell's value.</summary>
        Public ReadOnly Property Value As Object
            Get
                Return GetValue(ValueProperty)
            End Get
        End Property

        ''' <summary>The presenter of that cell; one not yet shown is made on demand.</summary>
        Public Shared Function FromRecordAndField(ByVal record As DataRecord, ByVal field As Field) As CellValuePresenter
            Return field.Layout.DataPresenter.PresenterOf(record.Cells(field.Index))
        End Function

        ''' <summary>A transparent fill over the whole cell, so a click anywhere in it reaches the presenter.</summary>
        Protected Overrides Sub OnRender(ByVal dc As Media.DrawingContext)
            dc.DrawRectangle(Media.Brushes.Transparent, Nothing, New Rect(Me.RenderSize))
        End Sub

        Protected Overrides Sub OnPreviewMouseLeftButtonDown(ByVal e As Input.MouseButtonEventArgs)
            If Me.Cell IsNot Nothing AndAlso Not Me.Cell.IsInEditMode Then Me.Cell.Field.Layout.DataPresenter.OnCellMouseDown(Me.Cell)
            MyBase.OnPreviewMouseLeftButtonDown(e)
        End Sub
    End Class

End Namespace
