' Stands in for the Infragistics XamDataGrid for this project: binding, records, selection, the
' edit cycle and commands. Setting DataSource reads the item properties, reuses the layout whose
' field names equal them in order (else makes and appends one), makes the records, and raises
' FieldLayoutInitialized last, once per new layout only.
Imports System.Collections
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Infragistics.Windows.DataPresenter.Events
Imports Infragistics.Windows.Editors

Namespace Infragistics.Windows.DataPresenter

    ''' <summary>The grid control: shows the records of DataSource in field layouts.</summary>
    Partial Public MustInherit Class DataPresenterBase
        Inherits Control

        Public Shared ReadOnly EditModeStartingEvent As RoutedEvent = EventManager.RegisterRoutedEvent("EditModeStarting", RoutingStrategy.Bubble, GetType(EventHandler(Of EditModeStartingEventArgs)), GetType(DataPresenterBase))
        Public Shared ReadOnly EditModeEndingEvent As RoutedEvent = EventManager.RegisterRoutedEvent("EditModeEnding", RoutingStrategy.Bubble, GetType(EventHandler(Of EditModeEndingEventArgs)), GetType(DataPresenterBase))
        Public Shared ReadOnly EditModeEndedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("EditModeEnded", RoutingStrategy.Bubble, GetType(EventHandler(Of EditModeEndedEventArgs)), GetType(DataPresenterBase))
        Public Shared ReadOnly SelectedItemsChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("SelectedItemsChanged", RoutingStrategy.Bubble, GetType(EventHandler(Of SelectedItemsChangedEventArgs)), GetType(DataPresenterBase))

        Public Event FieldLayoutInitialized As EventHandler(Of FieldLayoutInitializedEventArgs)
        Public Event InitializeRecord As EventHandler(Of InitializeRecordEventArgs)

        Private m_Source As IEnumerable
        Private m_Root As FieldLayout
        Private ReadOnly m_Layouts As New FieldLayoutCollection()
        Private m_Records As New List(Of DataRecord)
        Private m_Version As Integer
        Private ReadOnly m_ChildViews As New List(Of DataView)
        Private ReadOnly m_Watched As New List(Of INotifyPropertyChanged)
        Private m_ActiveRecord As Record
        Private m_ActiveCell As Cell
        Private m_EditCell As Cell
        Private ReadOnly m_Selected As SelectedItemHolder
        Private m_FieldSettings As FieldSettings
        Private m_FieldLayoutSettings As FieldLayoutSettings
        Private m_AutoFit As Boolean
        Private m_SortField As Field
        Private m_SortDescending As Boolean

        Shared Sub New()
            ' Only these five commands get class bindings in this stub, and CanExecute is always
            ' true whatever the grid's state, while the real grid binds many more
            ' DataPresenterCommands and works out CanExecute from its current state.
            For Each cmd In {DataPresenterCommands.StartEditMode, DataPresenterCommands.CellBelow, DataPresenterCommands.CellNextByTab, DataPresenterCommands.DeleteSelectedDataRecords, DataPresenterCommands.EndEditModeAndDiscardChanges}
                CommandManager.RegisterClassCommandBinding(GetType(DataPresenterBase), New CommandBinding(cmd, Sub(s, e) CType(s, DataPresenterBase).ExecuteCommand(CType(e.Command, RoutedCommand)), Sub(s, e) e.CanExecute = True))
            Next
        End Sub

        Protected Sub New()
            m_Selected = New SelectedItemHolder(Me)
            Me.FieldSettings = New FieldSettings()
            Me.FieldLayoutSettings = New FieldLayoutSettings()
            Me.Focusable = True
            Me.BuildFrame()
        End Sub

#Region "binding"
        ''' <summary>The bound items (a DataView or a list of objects).</summary>
        Public Property DataSource As IEnumerable
            Get
                Return m_Source
            End Get
            Set(value As IEnumerable)
                If value Is m_Source Then Return
                m_Version += 1
                Dim version = m_Version
                Me.DiscardEdit()
                m_ActiveCell = Nothing
                m_ActiveRecord = Nothing
                m_SortField = Nothing
                Me.Detach()
                m_Source = value
                m_Records = New List(Of DataRecord)
                Dim hadSelection = m_Selected.Count > 0
                m_Selected.Records.m_List.Clear()
                m_Selected.Cells.Clear()
                Dim created As New List(Of FieldLayout)
                If value Is Nothing Then
                    m_Root = Nothing
                Else
                    m_Root = Me.LayoutFor(value, created)
                    Me.Attach(value)
                    Me.SyncRecords()
                End If
                If hadSelection Then Me.OnSelectionChanged()
                Me.InvalidateView()
                For Each layout In created
                    RaiseEvent FieldLayoutInitialized(Me, New FieldLayoutInitializedEventArgs(layout))
                    If version <> m_Version Then Return
                Next
            End Set
        End Property

        ''' <summary>The layouts made so far, root first.</summary>
        Public ReadOnly Property FieldLayouts As FieldLayoutCollection
            Get
                Return m_Layouts
            End Get
        End Property

        ''' <summary>The layout of the current root records.</summary>
        Public ReadOnly Property DefaultFieldLayout As FieldLayout
            Get
                Return m_Root
            End Get
        End Property

        ''' <summary>The root records in display order.</summary>
        Public ReadOnly Property Records As DataRecordCollection
            Get
                Return New DataRecordCollection(m_Records.ToList())
            End Get
        End Property

        ''' <summary>The source items in source order.</summary>
        Public ReadOnly Property DataItems As IList
            Get
                Return If(m_Source Is Nothing, New ArrayList(), New ArrayList(m_Source.Cast(Of Object)().ToList()))
            End Get
        End Property

        Private Shared Function PropertiesOf(ByVal source As IEnumerable) As List(Of PropertyDescriptor)
            Dim props As PropertyDescriptorCollection = Nothing
            Dim typed = TryCast(source, ITypedList)
            If typed IsNot Nothing Then
                props = typed.GetItemProperties(Nothing)
                Return props.Cast(Of PropertyDescriptor)().Where(Function(p) Not GetType(IBindingList).IsAssignableFrom(p.PropertyType)).ToList()
            End If
            Dim elementType = ElementTypeOf(source)
            If elementType IsNot Nothing Then
                props = TypeDescriptor.GetProperties(elementType)
            Else
                Dim first = source.Cast(Of Object)().FirstOrDefault()
                props = If(first Is Nothing, New PropertyDescriptorCollection(Nothing), TypeDescriptor.GetProperties(first))
            End If
            Return props.Cast(Of PropertyDescriptor)().ToList()
        End Function

        Private Shared Function ElementTypeOf(ByVal source As IEnumerable) As Type
            Dim en = source.GetType().GetInterfaces().FirstOrDefault(Function(i) i.IsGenericType AndAlso i.GetGenericTypeDefinition() Is GetType(IEnumerable(Of )))
            If en Is Nothing OrElse en.GetGenericArguments()(0) Is GetType(Object) Then Return Nothing
            Return en.GetGenericArguments()(0)
        End Function

        ''' <summary>The layout matching the source's properties; a new one is appended to created.</summary>
        Private Function LayoutFor(ByVal source As IEnumerable, ByVal created As List(Of FieldLayout)) As FieldLayout
            Dim props = PropertiesOf(source)
            Dim view = TryCast(source, DataView)
            Dim captions As Func(Of String, String) = Nothing
            If view IsNot Nothing Then captions = Function(n) If(view.Table.Columns.Contains(n), view.Table.Columns(n).Caption, n)
            Dim layout = m_Layouts.FirstOrDefault(Function(l) l.Matches(props))
            If layout Is Nothing Then
                Dim key As Object = If(view IsNot Nothing, CObj(view.Table.TableName), ElementTypeOf(source))
                If Not Me.FieldLayoutSettings.AutoGenerateFields Then props.Clear()
                layout = New FieldLayout(Me, key, props, captions) With {.Number = m_Layouts.Count}
                m_Layouts.Add(layout)
                created.Add(layout)
            Else
                layout.Rebind(props, captions)
            End If
            layout.Relations.Clear()
            If view IsNot Nothing Then
                For Each rel As DataRelation In view.Table.ChildRelations
                    Dim childView As New DataView(rel.ChildTable)
                    layout.Relations.Add(New KeyValuePair(Of String, FieldLayout)(rel.RelationName, Me.LayoutFor(childView, created)))
                    m_ChildViews.Add(childView)
                    AddHandler childView.ListChanged, AddressOf OnChildListChanged
                Next
            End If
            Return layout
        End Function

        Private Sub Attach(ByVal source As IEnumerable)
            If TypeOf source Is IBindingList Then
                AddHandler CType(source, IBindingList).ListChanged, AddressOf OnListChanged
            ElseIf TypeOf source Is INotifyCollectionChanged Then
                AddHandler CType(source, INotifyCollectionChanged).CollectionChanged, AddressOf OnCollectionChanged
            End If
        End Sub

        Private Sub Detach()
            If TypeOf m_Source Is IBindingList Then
                RemoveHandler CType(m_Source, IBindingList).ListChanged, AddressOf OnListChanged
            ElseIf TypeOf m_Source Is INotifyCollectionChanged Then
                RemoveHandler CType(m_Source, INotifyCollectionChanged).CollectionChanged, AddressOf OnCollectionChanged
            End If
            For Each v In m_ChildViews
                RemoveHandler v.ListChanged, AddressOf OnChildListChanged
            Next
            m_ChildViews.Clear()
            For Each item In m_Watched
                RemoveHandler item.PropertyChanged, AddressOf OnItemPropertyChanged
            Next
            m_Watched.Clear()
        End Sub

        Private Sub OnListChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)
            Select Case e.ListChangedType
                Case ListChangedType.ItemChanged
                    Dim rec = m_Records.FirstOrDefault(Function(r) r.DataItemIndex = e.NewIndex)
                    If rec IsNot Nothing Then Me.RefreshRecord(rec)
                Case ListChangedType.PropertyDescriptorAdded, ListChangedType.PropertyDescriptorDeleted, ListChangedType.PropertyDescriptorChanged
                    Dim src = m_Source
                    Me.Detach()
                    m_Source = Nothing
                    Me.DataSource = src
                Case Else
                    Me.SyncRecords()
            End Select
        End Sub

        Private Sub OnChildListChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)
            Me.SyncRecords()
        End Sub

        Private Sub OnCollectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
            Me.SyncRecords()
        End Sub

        Private Sub OnItemPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
            For Each rec In m_Records.Where(Function(r) r.DataItem Is sender)
                Me.RefreshRecord(rec)
            Next
        End Sub

        Private Shared Function KeyOf(ByVal item As Object) As Object
            Dim drv = TryCast(item, DataRowView)
            Return If(drv Is Nothing, item, drv.Row)
        End Function

        ''' <summary>Matches the records to the source items: kept items keep their record, new ones get one.</summary>
        Private Sub SyncRecords()
            If m_Source Is Nothing OrElse m_Root Is Nothing Then Return
            Dim fresh As New List(Of DataRecord)
            m_Records = Me.Match(m_Records, m_Source, m_Root, Nothing, fresh)
            For Each item In m_Watched
                RemoveHandler item.PropertyChanged, AddressOf OnItemPropertyChanged
            Next
            m_Watched.Clear()
            For Each rec In m_Records
                Dim npc = TryCast(rec.DataItem, INotifyPropertyChanged)
                If npc IsNot Nothing AndAlso TypeOf rec.DataItem IsNot DataRowView Then
                    AddHandler npc.PropertyChanged, AddressOf OnItemPropertyChanged
                    m_Watched.Add(npc)
                End If
            Next
            Me.ApplySort()
            Me.PruneState()
            For Each rec In fresh
                RaiseEvent InitializeRecord(Me, New InitializeRecordEventArgs(rec))
            Next
            Me.InvalidateView()
        End Sub

        Private Function Match(ByVal existing As IEnumerable(Of DataRecord), ByVal items As IEnumerable, ByVal layout As FieldLayout, ByVal parent As DataRecord, ByVal fresh As List(Of DataRecord)) As List(Of DataRecord)
            Dim known As New Dictionary(Of Object, DataRecord)
            For Each r In existing
                If r.FieldLayout Is layout AndAlso Not known.ContainsKey(KeyOf(r.DataItem)) Then known.Add(KeyOf(r.DataItem), r)
            Next
            Dim result As New List(Of DataRecord)
            Dim i As Integer = 0
            For Each item In items
                Dim rec As DataRecord = Nothing
                If known.TryGetValue(KeyOf(item), rec) Then
                    known.Remove(KeyOf(item))
                Else
                    rec = New DataRecord(layout, item, parent)
                    fresh.Add(rec)
                End If
                rec.m_DataItem = item
                rec.m_DataItemIndex = i
                rec.m_Index = i
                i += 1
                result.Add(rec)
                Dim drv = TryCast(item, DataRowView)
                If drv IsNot Nothing AndAlso layout.Relations.Count > 0 Then
                    Dim kids As New List(Of DataRecord)
                    For Each rel In layout.Relations
                        kids.AddRange(Me.Match(rec.Children, drv.CreateChildView(rel.Key), rel.Value, rec, fresh))
                    Next
                    rec.Children.Clear()
                    rec.Children.AddRange(kids)
                End If
            Next
            Return result
        End Function

        ''' <summary>Root records and their children, depth first.</summary>
        Friend Iterator Function AllRecords() As IEnumerable(Of DataRecord)
            Dim stack As New Stack(Of DataRecord)(m_Records.AsEnumerable().Reverse())
            While stack.Count > 0
                Dim r = stack.Pop()
                Yield r
                For i = r.Children.Count - 1 To 0 Step -1
                    stack.Push(r.Children(i))
                Next
            End While
        End Function

        ''' <summary>Drops selection, activation and edit of records that left the source.</summary>
        Private Sub PruneState()
            Dim alive As New HashSet(Of DataRecord)(Me.AllRecords())
            If m_EditCell IsNot Nothing AndAlso Not alive.Contains(m_EditCell.Record) Then Me.DiscardEdit()
            If m_ActiveCell IsNot Nothing AndAlso Not alive.Contains(m_ActiveCell.Record) Then m_ActiveCell = Nothing
            If m_ActiveRecord IsNot Nothing AndAlso Not alive.Contains(TryCast(m_ActiveRecord, DataRecord)) Then m_ActiveRecord = Nothing
            Dim removed = m_Selected.Records.m_List.RemoveAll(Function(r) Not alive.Contains(TryCast(r, DataRecord))) +
                          m_Selected.Cells.RemoveAll(Function(c) Not alive.Contains(c.Record))
            If removed > 0 Then Me.OnSelectionChanged()
        End Sub
#End Region

#Region "settings"
        Public Property FieldSettings As FieldSettings
            Get
                Return m_FieldSettings
            End Get
            Set(value As FieldSettings)
                m_FieldSettings = If(value, New FieldSettings())
                m_FieldSettings.Owner = Me
                Me.InvalidateView()
            End Set
        End Property

        Public Property FieldLayoutSettings As FieldLayoutSettings
            Get
                Return m_FieldLayoutSettings
            End Get
            Set(value As FieldLayoutSettings)
                m_FieldLayoutSettings = If(value, New FieldLayoutSettings())
                m_FieldLayoutSettings.Owner = Me
                Me.InvalidateView()
            End Set
        End Property

        ''' <summary>Stretches the fields to the grid's width.</summary>
        Public Property AutoFit As Boolean
            Get
                Return m_AutoFit
            End Get
            Set(value As Boolean)
                m_AutoFit = value
                Me.InvalidateView()
            End Set
        End Property

        ''' <summary>Accepted: every record is shown.</summary>
        Public Property RecordContainerGenerationMode As Infragistics.Windows.Controls.ItemContainerGenerationMode

        ''' <summary>Accepted: every record is loaded at once.</summary>
        Public Property RecordLoadMode As RecordLoadMode

        ''' <summary>False when the grid as a whole is read-only.</summary>
        Friend Overridable ReadOnly Property AllowsEdit As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Overridable ReadOnly Property AllowsDelete As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Overridable ReadOnly Property SelectorLocation As RecordSelectorLocation
            Get
                Return Me.FieldLayoutSettings.RecordSelectorLocation
            End Get
        End Property

        ''' <summary>A field setting resolved field, then layout, then grid; unset values fall through.</summary>
        Friend Function Resolve(Of T)(ByVal f As Field, ByVal pick As Func(Of FieldSettings, T)) As T
            For Each s In {f.Settings, f.Layout.FieldSettings, Me.FieldSettings}
                Dim v = pick(s)
                Dim boxed As Object = v
                If boxed Is Nothing Then Continue For
                If TypeOf boxed Is Double AndAlso Double.IsNaN(CDbl(boxed)) Then Continue For
                If TypeOf boxed Is [Enum] AndAlso TypeOf boxed IsNot TextAlignment AndAlso Convert.ToInt32(boxed) = 0 Then Continue For
                Return v
            Next
            Return Nothing
        End Function

        ''' <summary>Editor class: first concrete editor among the cell style, EditorType and field style targets, else by data type.</summary>
        Friend Function ResolveEditorType(ByVal cellStyle As Style, ByVal editorType As Type, ByVal fieldStyle As Style, ByVal dataType As Type) As Type
            For Each t In {If(cellStyle Is Nothing, Nothing, cellStyle.TargetType), editorType, If(fieldStyle Is Nothing, Nothing, fieldStyle.TargetType)}
                If t IsNot Nothing AndAlso t IsNot GetType(ValueEditor) AndAlso GetType(ValueEditor).IsAssignableFrom(t) AndAlso Not t.IsAbstract Then Return t
            Next
            ' A DateTime field falls through to XamTextEditor in this stub, whereas the real grid
            ' gives DateTime fields a XamDateTimeEditor by default.
            If dataType Is GetType(Boolean) Then Return GetType(XamCheckEditor)
            Select Case Type.GetTypeCode(dataType)
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    Return GetType(XamNumericEditor)
            End Select
            Return GetType(XamTextEditor)
        End Function

        ''' <summary>Whether a cell may be edited: grid, resolved AllowEdit and the item property.</summary>
        Friend Function IsEditable(ByVal cell As Cell) As Boolean
            If Not Me.AllowsEdit OrElse cell.Field.Descriptor Is Nothing OrElse cell.Field.Descriptor.IsReadOnly Then Return False
            Dim allow = Me.Resolve(cell.Field, Function(s) s.AllowEdit)
            Return Not allow.HasValue OrElse allow.Value
        End Function
#End Region

#Region "activation and selection"
        ''' <summary>The active record; setting it ends any edit.</summary>
        Public Property ActiveRecord As Record
            Get
                Return m_ActiveRecord
            End Get
            Set(value As Record)
                If value Is m_ActiveRecord Then Return
                Me.EndEdit(True, False)
                m_ActiveRecord = value
                If m_ActiveCell IsNot Nothing AndAlso m_ActiveCell.Record IsNot value Then m_ActiveCell = Nothing
                Me.UpdateStates()
            End Set
        End Property

        ''' <summary>The active cell, Nothing when none.</summary>
        Public ReadOnly Property ActiveCell As Cell
            Get
                Return m_ActiveCell
            End Get
        End Property

        Friend ReadOnly Property EditCell As Cell
            Get
                Return m_EditCell
            End Get
        End Property

        ''' <summary>Makes a cell active (its record too), ending an edit in another cell first.</summary>
        Friend Function Activate(ByVal cell As Cell) As Boolean
            If m_EditCell IsNot Nothing AndAlso m_EditCell IsNot cell Then Me.EndEdit(True, False)
            If m_EditCell IsNot Nothing AndAlso m_EditCell IsNot cell Then Return False
            m_ActiveCell = cell
            m_ActiveRecord = cell.Record
            Me.UpdateStates()
            Me.ScrollTo(cell)
            Return True
        End Function

        ''' <summary>The selected records and cells.</summary>
        Public ReadOnly Property SelectedItems As SelectedItemHolder
            Get
                Return m_Selected
            End Get
        End Property

        Friend Sub SelectOnly(ByVal rec As Record, ByVal cell As Cell)
            m_Selected.Records.m_List.Clear()
            m_Selected.Cells.Clear()
            If rec IsNot Nothing Then m_Selected.Records.m_List.Add(rec)
            If cell IsNot Nothing Then m_Selected.Cells.Add(cell)
            Me.OnSelectionChanged()
        End Sub

        Friend Sub OnSelectionChanged()
            Me.UpdateStates()
            Me.RaiseEvent(New SelectedItemsChangedEventArgs(Me))
        End Sub

        ''' <summary>The selected records and cells (records first).</summary>
        Public Class SelectedItemHolder
            Implements IEnumerable(Of Object)
            Private ReadOnly m_Records As SelectedRecordCollection
            Friend ReadOnly Cells As New List(Of Cell)

            Friend Sub New(ByVal grid As DataPresenterBase)
                m_Records = New SelectedRecordCollection(grid)
            End Sub

            Public ReadOnly Property Records As SelectedRecordCollection
                Get
                    Return m_Records
                End Get
            End Property

            ''' <summary>Selected records plus selected cells.</summary>
            Public ReadOnly Property Count As Integer
                Get
                    Return m_Records.Count + Me.Cells.Count
                End Get
            End Property

            Public Function GetEnumerator() As IEnumerator(Of Object) Implements IEnumerable(Of Object).GetEnumerator
                Return m_Records.Cast(Of Object)().Concat(Me.Cells).ToList().GetEnumerator()
            End Function

            Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
                Return Me.GetEnumerator()
            End Function
        End Class
#End Region

#Region "edit cycle"
        ''' <summary>Enters edit mode on a cell: raises EditModeStarting unless the cell is not editable.</summary>
        Friend Function StartEdit(ByVal cell As Cell) As Boolean
            If m_EditCell Is cell Then Return True
            If Not Me.Activate(cell) Then Return False
            Dim cvp = Me.PresenterOf(cell)
            If Not Me.IsEditable(cell) OrElse CBool(cvp.Editor.GetValue(ValueEditor.IsReadOnlyProperty)) Then Return False
            Dim args As New EditModeStartingEventArgs(Me, cell)
            Me.RaiseEvent(args)
            If args.Cancel OrElse m_ActiveCell IsNot cell Then Return False
            m_EditCell = cell
            m_EditOriginal = cvp.Editor.Value
            cvp.Editor.SetEditing(True)
            Me.UpdateStates()
            Return True
        End Function

        Private m_EditOriginal As Object

        ''' <summary>Ends edit mode: validates, raises EditModeEnding, writes the value if accepted, raises EditModeEnded.</summary>
        Friend Function EndEdit(ByVal accept As Boolean, ByVal force As Boolean) As Boolean
            Dim cell = m_EditCell
            If cell Is Nothing OrElse m_Ending Then Return m_EditCell Is Nothing
            Dim editor = Me.PresenterOf(cell).Editor
            Dim valid = editor.IsValid()
            If Not valid Then editor.Value = m_EditOriginal
            Dim ending As New EditModeEndingEventArgs(Me, cell, editor, accept AndAlso valid)
            m_Ending = True
            Try
                Me.RaiseEvent(ending)
            Finally
                m_Ending = False
            End Try
            If m_EditCell IsNot cell Then Return True
            m_EditCell = Nothing
            If ending.AcceptChanges Then
                Try
                    cell.Write(editor.Value)
                Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is OverflowException
                    Me.RefreshCell(cell)
                End Try
            End If
            editor.SetEditing(False)
            Me.RefreshCell(cell)
            Me.UpdateStates()
            Me.RaiseEvent(New EditModeEndedEventArgs(Me, cell, editor))
            Return True
        End Function

        ''' <summary>Leaves edit mode without events or writing.</summary>
        Private Sub DiscardEdit()
            Dim cell = m_EditCell
            Dim cvp As CellValuePresenter = Nothing
            m_EditCell = Nothing
            If cell IsNot Nothing AndAlso m_Presenters.TryGetValue(cell, cvp) Then cvp.Editor.SetEditing(False)
        End Sub

        ''' <summary>Cell.Value was set: an active cell not editing reports it as ValueChanged of its editor.</summary>
        Friend Sub OnCellValueSet(ByVal cell As Cell, ByVal oldValue As Object)
            If cell Is m_ActiveCell AndAlso m_EditCell IsNot cell AndAlso Not Object.Equals(oldValue, cell.Value) Then Me.PresenterOf(cell).Editor.RaiseValueChanged(oldValue, cell.Value)
        End Sub
#End Region

#Region "commands"
        ''' <summary>Runs one of the DataPresenterCommands on this grid.</summary>
        Public Function ExecuteCommand(ByVal command As RoutedCommand) As Boolean
            If command Is DataPresenterCommands.StartEditMode Then
                Return m_ActiveCell IsNot Nothing AndAlso Me.StartEdit(m_ActiveCell)
            ElseIf command Is DataPresenterCommands.CellBelow Then
                Return Me.MoveActive(0, 1)
            ElseIf command Is DataPresenterCommands.CellNextByTab Then
                Return Me.MoveActive(1, 0)
            ElseIf command Is DataPresenterCommands.DeleteSelectedDataRecords Then
                Return Me.DeleteSelected()
            ElseIf command Is DataPresenterCommands.EndEditModeAndDiscardChanges Then
                Return Me.EndEdit(False, False)
            End If
            ' Any other command does nothing here and returns False, unlike the real grid, which
            ' carries out its full command set.
            Return False
        End Function

        ''' <summary>Deletes the data items of the selected records from the source.</summary>
        Private Function DeleteSelected() As Boolean
            ' Deleting here removes the items at once, with no RecordsDeleting or RecordsDeleted
            ' events and no confirmation prompt; the real grid raises both events and shows a
            ' prompt by default.
            Dim recs = m_Selected.Records.OfType(Of DataRecord)().ToList()
            If recs.Count = 0 OrElse Not Me.AllowsDelete Then Return False
            Me.DiscardEdit()
            For Each rec In recs
                Dim drv = TryCast(rec.DataItem, DataRowView)
                If drv IsNot Nothing Then
                    drv.Delete()
                ElseIf TypeOf m_Source Is IList Then
                    CType(m_Source, IList).Remove(rec.DataItem)
                End If
            Next
            Me.SyncRecords()
            Return True
        End Function

        ''' <summary>Ends the edit and activates the cell dx visible fields right (wrapping) or dy records down.</summary>
        Friend Function MoveActive(ByVal dx As Integer, ByVal dy As Integer) As Boolean
            Dim cell = m_ActiveCell
            If cell Is Nothing Then Return False
            If Not Me.EndEdit(True, False) Then Return False
            Dim siblings = If(cell.Record.ParentDataRecord Is Nothing, m_Records, cell.Record.ParentDataRecord.Children.Where(Function(r) r.FieldLayout Is cell.Record.FieldLayout).ToList())
            Dim fields = cell.Record.FieldLayout.DisplayFields()
            Dim col = fields.IndexOf(cell.Field) + dx
            Dim row = siblings.IndexOf(cell.Record) + dy
            If col >= fields.Count Then
                col = 0
                row += 1
            ElseIf col < 0 Then
                col = fields.Count - 1
                row -= 1
            End If
            If row < 0 OrElse row >= siblings.Count OrElse col < 0 Then Return False
            Return Me.Activate(siblings(row).Cells(fields(col).Index))
        End Function
#End Region

    End Class

    ''' <summary>The selected records of a grid; changes from code raise SelectedItemsChanged.</summary>
    Public Class SelectedRecordCollection
        Implements IEnumerable(Of Record)
        Friend ReadOnly m_List As New List(Of Record)
        Private ReadOnly m_Grid As DataPresenterBase

        Friend Sub New(ByVal grid As DataPresenterBase)
            m_Grid = grid
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As Record
            Get
                Return m_List(index)
            End Get
        End Property

        ''' <summary>Selects a record (selected cells are cleared).</summary>
        Public Sub Add(ByVal rec As Record)
            If rec Is Nothing OrElse m_List.Contains(rec) Then Return
            m_Grid.SelectedItems.Cells.Clear()
            m_List.Add(rec)
            m_Grid.OnSelectionChanged()
        End Sub

        Public Sub Clear()
            If m_List.Count = 0 Then Return
            m_List.Clear()
            m_Grid.OnSelectionChanged()
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of Record) Implements IEnumerable(Of Record).GetEnumerator
            Return m_List.ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Me.GetEnumerator()
        End Function
    End Class

    ''' <summary>The grid commands; bound on every grid.</summary>
    Public NotInheritable Class DataPresenterCommands
        Private Sub New()
        End Sub

        Public Shared ReadOnly StartEditMode As New RoutedUICommand("Start edit mode", "StartEditMode", GetType(DataPresenterCommands))
        Public Shared ReadOnly CellBelow As New RoutedUICommand("Cell below", "CellBelow", GetType(DataPresenterCommands))
        Public Shared ReadOnly CellNextByTab As New RoutedUICommand("Next cell", "CellNextByTab", GetType(DataPresenterCommands))
        Public Shared ReadOnly DeleteSelectedDataRecords As New RoutedUICommand("Delete selected records", "DeleteSelectedDataRecords", GetType(DataPresenterCommands))
        Public Shared ReadOnly EndEditModeAndDiscardChanges As New RoutedUICommand("End edit mode and discard changes", "EndEditModeAndDiscardChanges", GetType(DataPresenterCommands))
    End Class

End Namespace
