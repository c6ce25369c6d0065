' Stands in for the Infragistics XamDataGrid for this project: what the grid shows and how mouse
' and keys act on it. The records are rows of a StackPanel in a ScrollViewer; the columns of the
' header and of every row share their widths (shared size groups); fixed fields and the header
' are kept in view by transforms that follow the scroll offsets.
Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Infragistics.Windows.Editors

Namespace Infragistics.Windows.DataPresenter

    Partial Public MustInherit Class DataPresenterBase
        Private m_Scroll As ScrollViewer
        Private m_Body As StackPanel
        Private ReadOnly m_Pinned As New TranslateTransform()
        Private ReadOnly m_Lift As New TranslateTransform()
        Private m_Presenters As New Dictionary(Of Cell, CellValuePresenter)
        Private m_Selectors As New Dictionary(Of DataRecord, TextBlock)
        Private m_Columns As New Dictionary(Of Field, List(Of ColumnDefinition))
        Private m_Dirty As Boolean
        Private m_Pending As Boolean
        Private m_Ending As Boolean
        Private m_Rebuilding As Boolean
        Private Shared ReadOnly SelectedBrush As Brush = New SolidColorBrush(Color.FromRgb(&HCC, &HE8, &HFF))
        Private Shared ReadOnly AlternateBrush As Brush = New SolidColorBrush(Color.FromRgb(&HF2, &HF5, &HFA))
        Private Shared ReadOnly LineBrush As Brush = New SolidColorBrush(Color.FromRgb(&HD0, &HD0, &HD0))

#Region "frame"
        Private Sub BuildFrame()
            m_Body = New StackPanel()
            Grid.SetIsSharedSizeScope(m_Body, True)
            m_Scroll = New ScrollViewer() With {.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto, .Content = m_Body, .Focusable = False}
            AddHandler m_Scroll.ScrollChanged, Sub()
                                                   m_Pinned.X = m_Scroll.HorizontalOffset
                                                   m_Lift.Y = m_Scroll.VerticalOffset
                                               End Sub
            AddVisualChild(m_Scroll)
        End Sub

        Protected Overrides ReadOnly Property VisualChildrenCount As Integer
            Get
                Return 1
            End Get
        End Property

        Protected Overrides Function GetVisualChild(ByVal index As Integer) As Visual
            Return m_Scroll
        End Function

        ''' <summary>Marks the view for rebuilding (coalesced, at Loaded priority).</summary>
        Friend Sub InvalidateView()
            m_Dirty = True
            If m_Pending OrElse m_Body Is Nothing Then Return
            m_Pending = True
            Me.Dispatcher.BeginInvoke(DispatcherPriority.Loaded, New Action(Sub()
                                                                                  m_Pending = False
                                                                                  Me.EnsureView()
                                                                              End Sub))
        End Sub

        ''' <summary>Rebuilds the rows now if anything changed; the cell being edited keeps its presenter.</summary>
        Friend Sub EnsureView()
            If Not m_Dirty OrElse m_Body Is Nothing Then Return
            m_Dirty = False
            Dim keep As CellValuePresenter = Nothing
            m_Rebuilding = True
            Try
                If m_EditCell IsNot Nothing AndAlso m_Presenters.TryGetValue(m_EditCell, keep) AndAlso TypeOf keep.Parent Is Border Then CType(keep.Parent, Border).Child = Nothing
                m_Presenters = New Dictionary(Of Cell, CellValuePresenter)
                If keep IsNot Nothing Then m_Presenters(m_EditCell) = keep
                m_Selectors = New Dictionary(Of DataRecord, TextBlock)
                m_Columns = New Dictionary(Of Field, List(Of ColumnDefinition))
                m_Body.Children.Clear()
                BindingOperations.ClearBinding(m_Body, MinWidthProperty)
                If m_AutoFit Then m_Body.SetBinding(MinWidthProperty, New Binding("ViewportWidth") With {.Source = m_Scroll})
                If m_Root Is Nothing Then Return
                Dim header = Me.BuildHeader(m_Root)
                header.RenderTransform = m_Lift
                Panel.SetZIndex(header, 2)
                m_Body.Children.Add(header)
                Me.AddRows(m_Body, m_Records)
                Me.UpdateStates()
            Finally
                m_Rebuilding = False
            End Try
            If keep IsNot Nothing Then keep.Editor.FocusEdit()
        End Sub

        ''' <summary>
        ''' Every record, and every child of an expanded record, gets a full row of elements at each
        ''' rebuild. There is no record virtualization as in the Infragistics grid, so the cost of a
        ''' rebuild grows with the number of records.
        ''' </summary>
        Private Sub AddRows(ByVal panel As Panel, ByVal records As IEnumerable(Of DataRecord))
            For Each rec In records
                panel.Children.Add(Me.BuildRow(rec))
                If rec.IsExpanded AndAlso rec.Children.Count > 0 Then
                    Dim inner As New StackPanel() With {.Margin = New Thickness(24, 2, 0, 4)}
                    For Each grp In rec.Children.GroupBy(Function(r) r.FieldLayout)
                        inner.Children.Add(Me.BuildHeader(grp.Key))
                        Me.AddRows(inner, grp)
                    Next
                    panel.Children.Add(inner)
                End If
            Next
        End Sub

        Private Function ShowsSelectors(ByVal layout As FieldLayout) As Boolean
            Dim loc = Me.SelectorLocation
            Return layout.Relations.Count > 0 OrElse (loc <> RecordSelectorLocation.None AndAlso loc <> RecordSelectorLocation.Never)
        End Function

        ''' <summary>A row grid with the layout's columns (selector, then the display fields).</summary>
        Private Function NewRowGrid(ByVal layout As FieldLayout, ByVal fields As List(Of Field)) As Grid
            Dim g As New Grid()
            g.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(If(Me.ShowsSelectors(layout), 18, 0))})
            ' With AutoFit on, every mode other than Never acts like ExtendLastField: only the
            ' last field stretches with a star width, and the others keep their set or auto
            ' widths. In the Infragistics grid, modes such as Always resize all fields to fit.
            Dim fit = m_AutoFit AndAlso Me.FieldLayoutSettings.AutoFitMode <> AutoFitMode.Never
            For i = 0 To fields.Count - 1
                Dim f = fields(i)
                Dim cd As New ColumnDefinition()
                If fit AndAlso i = fields.Count - 1 Then
                    cd.Width = New GridLength(1, GridUnitType.Star)
                Else
                    cd.SharedSizeGroup = "L" & layout.Number & "F" & f.Index
                    cd.Width = If(f.Width.HasValue, New GridLength(f.Width.Value.Value), GridLength.Auto)
                    If Not m_Columns.ContainsKey(f) Then m_Columns(f) = New List(Of ColumnDefinition)
                    m_Columns(f).Add(cd)
                End If
                g.ColumnDefinitions.Add(cd)
            Next
            Return g
        End Function

        ''' <summary>Puts a cell element in its column; fixed fields follow the horizontal scroll.</summary>
        Private Sub Place(ByVal g As Grid, ByVal el As Border, ByVal column As Integer, ByVal f As Field)
            Grid.SetColumn(el, column)
            ' Fields fixed to the near edge and to the far edge are handled alike. Each is shifted
            ' by the horizontal offset and so stays where its column starts. A field fixed to the
            ' far edge is not moved to the right side as it is in the Infragistics grid.
            If f.FixedLocation <> FixedFieldLocation.Scrollable Then
                el.RenderTransform = m_Pinned
                Panel.SetZIndex(el, 1)
                If el.Background Is Nothing Then el.Background = Brushes.White
            End If
            g.Children.Add(el)
        End Sub

        Private Function BuildHeader(ByVal layout As FieldLayout) As Grid
            Dim fields = layout.DisplayFields()
            Dim g = Me.NewRowGrid(layout, fields)
            g.Background = SystemColors.ControlBrush
            For i = 0 To fields.Count - 1
                Dim f = fields(i)
                Dim text = If(f.Label, f.Name)
                If f Is m_SortField Then text &= If(m_SortDescending, " ▼", " ▲")
                Dim align = Me.Resolve(f, Function(s) s.LabelTextAlignment)
                Dim tb As New TextBlock() With {.Text = text.Replace(vbCrLf, vbLf), .TextWrapping = TextWrapping.Wrap, .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(3, 1, 3, 1), .TextAlignment = If(align, TextAlignment.Left)}
                Dim cellBorder As New Border() With {.Child = tb, .BorderBrush = LineBrush, .BorderThickness = New Thickness(0, 0, 1, 1), .Background = SystemColors.ControlBrush, .MinHeight = 22}
                Dim h = Me.Resolve(f, Function(s) s.LabelHeight)
                If h > 0 Then cellBorder.Height = h
                AddHandler cellBorder.MouseLeftButtonUp, Sub() Me.SortBy(f)
                If Me.Resolve(f, Function(s) s.AllowResize).GetValueOrDefault(True) Then tb.Margin = New Thickness(3, 1, 6, 1) : cellBorder.Child = Me.WithSizer(tb, f, cellBorder)
                Me.Place(g, cellBorder, i + 1, f)
            Next
            Return g
        End Function

        ''' <summary>Puts a drag handle at the right edge of a label; dragging sets the field's width.</summary>
        Private Function WithSizer(ByVal label As UIElement, ByVal f As Field, ByVal cellBorder As Border) As Grid
            Dim look As New FrameworkElementFactory(GetType(Border))
            look.SetValue(Border.BackgroundProperty, Brushes.Transparent)
            Dim sizer As New Primitives.Thumb() With {.Width = 5, .HorizontalAlignment = HorizontalAlignment.Right, .Cursor = Cursors.SizeWE, .Template = New ControlTemplate(GetType(Primitives.Thumb)) With {.VisualTree = look}}
            AddHandler sizer.DragDelta, Sub(s, e)
                                            Dim w = Math.Max(12, If(f.Width.HasValue, f.Width.Value.Value, cellBorder.ActualWidth) + e.HorizontalChange)
                                            f.SetWidth(w)
                                            For Each cd In If(m_Columns.ContainsKey(f), m_Columns(f), New List(Of ColumnDefinition))
                                                cd.Width = New GridLength(w)
                                            Next
                                        End Sub
            Dim g As New Grid()
            g.Children.Add(label)
            g.Children.Add(sizer)
            Return g
        End Function

        Private Function BuildRow(ByVal rec As DataRecord) As DataRecordPresenter
            Dim fields = rec.FieldLayout.DisplayFields()
            Dim g = Me.NewRowGrid(rec.FieldLayout, fields)
            Dim selector As New TextBlock() With {.FontSize = 9, .TextAlignment = TextAlignment.Center, .VerticalAlignment = VerticalAlignment.Center}
            Dim selBorder As New Border() With {.Child = selector, .Background = SystemColors.ControlBrush, .BorderBrush = LineBrush, .BorderThickness = New Thickness(0, 0, 1, 1)}
            AddHandler selBorder.MouseLeftButtonDown, Sub(s, e) Me.OnSelectorMouseDown(rec, e)
            g.Children.Add(selBorder)
            m_Selectors(rec) = selector
            For i = 0 To fields.Count - 1
                Dim cell = rec.Cells(fields(i).Index)
                Dim cvp As CellValuePresenter = Nothing
                If Not m_Presenters.TryGetValue(cell, cvp) Then
                    cvp = Me.MakePresenter(cell)
                    m_Presenters(cell) = cvp
                End If
                Dim frame As New Border() With {.Child = cvp, .BorderBrush = LineBrush, .BorderThickness = New Thickness(0, 0, 1, 1), .MinHeight = 20}
                Me.Place(g, frame, i + 1, fields(i))
            Next
            Dim drp As New DataRecordPresenter(rec)
            Dim st = Me.FieldLayoutSettings.DataRecordPresenterStyle
            If st IsNot Nothing Then drp.Style = st
            drp.SetChild(g)
            Return drp
        End Function

        Private Function MakePresenter(ByVal cell As Cell) As CellValuePresenter
            Dim cvp As New CellValuePresenter() With {.Cell = cell, .DataContext = cell.Record}
            Dim st = Me.FieldLayoutSettings.CellValuePresenterStyle
            If st IsNot Nothing Then cvp.Style = st
            cvp.SetValue(CellValuePresenter.ValueProperty, cell.Value)
            cvp.SetEditor(Me.CreateEditor(cell))
            Return cvp
        End Function

        ''' <summary>The editor of the resolved type and style for a cell, holding its value.</summary>
        Friend Function CreateEditor(ByVal cell As Cell) As ValueEditor
            Dim f = cell.Field
            Dim fieldStyle = Me.Resolve(f, Function(s) s.EditorStyle)
            Dim t = Me.ResolveEditorType(cell.EditorStyle, Me.Resolve(f, Function(s) s.EditorType), fieldStyle, f.DataType)
            Dim ed = CType(Activator.CreateInstance(t), ValueEditor)
            Dim st = If(cell.EditorStyle, fieldStyle)
            If st IsNot Nothing AndAlso st.TargetType.IsAssignableFrom(t) Then ed.Style = st
            Dim vt = If(cell.EditAsType, Me.Resolve(f, Function(s) s.EditAsType))
            If vt Is Nothing OrElse GetType(ValueEditor).IsAssignableFrom(vt) Then vt = f.DataType
            ed.ValueType = vt
            ed.Cell = cell
            ed.DataContext = cell.Record
            If f.HorizontalContentAlignment <> HorizontalAlignment.Stretch Then ed.HorizontalContentAlignment = f.HorizontalContentAlignment
            ed.Value = Me.Typed(cell.Value, vt)
            Return ed
        End Function

        Private Function Typed(ByVal value As Object, ByVal t As Type) As Object
            Dim result As Object = Nothing
            Return If(ValueEditor.TryConvert(value, t, result), result, value)
        End Function

        ''' <summary>The text a cell shows.</summary>
        Friend Function DisplayText(ByVal cell As Cell) As String
            Return Me.CreateEditor(cell).DisplayText(cell.Value)
        End Function

        ''' <summary>The presenter of a cell; made (detached) when the cell is not shown.</summary>
        Friend Function PresenterOf(ByVal cell As Cell) As CellValuePresenter
            ' The Infragistics grid has presenters only for cells in view. This stub instead makes
            ' a detached presenter and keeps it, so a presenter is returned even for a record that
            ' is collapsed or not shown.
            Me.EnsureView()
            Dim cvp As CellValuePresenter = Nothing
            If Not m_Presenters.TryGetValue(cell, cvp) Then
                cvp = Me.MakePresenter(cell)
                m_Presenters(cell) = cvp
            End If
            Return cvp
        End Function

        ''' <summary>Shows a cell's current value (not while it is edited).</summary>
        Friend Sub RefreshCell(ByVal cell As Cell)
            Dim cvp As CellValuePresenter = Nothing
            If m_EditCell Is cell OrElse Not m_Presenters.TryGetValue(cell, cvp) Then Return
            cvp.SetValue(CellValuePresenter.ValueProperty, cell.Value)
            cvp.Editor.Value = Me.Typed(cell.Value, cvp.Editor.ValueType)
        End Sub

        Friend Sub RefreshRecord(ByVal rec As DataRecord)
            For Each c In rec.Cells
                Me.RefreshCell(c)
            Next
        End Sub

        ''' <summary>Gives a shown cell a new editor after its style or value type changed.</summary>
        Friend Sub RebuildCell(ByVal cell As Cell)
            Dim cvp As CellValuePresenter = Nothing
            If m_EditCell IsNot cell AndAlso m_Presenters.TryGetValue(cell, cvp) Then cvp.SetEditor(Me.CreateEditor(cell))
        End Sub

        ''' <summary>Paints selection, activation and alternate rows.</summary>
        Friend Sub UpdateStates()
            Dim alternate = Me.FieldLayoutSettings.HighlightAlternateRecords.GetValueOrDefault()
            For Each pair In m_Presenters
                Dim frame = TryCast(pair.Value.Parent, Border)
                If frame Is Nothing Then Continue For
                Dim c = pair.Key
                Dim selected = m_Selected.Cells.Contains(c) OrElse m_Selected.Records.m_List.Contains(c.Record)
                ' Selection, alternate rows and the active cell are painted with fixed brushes
                ' directly on the cell frame, so a CellValuePresenterStyle or theme plays no part
                ' in these states here, unlike in the Infragistics grid.
                frame.Background = If(selected, SelectedBrush, If(alternate AndAlso c.Record.Index Mod 2 = 1, AlternateBrush, Brushes.White))
                frame.BorderBrush = If(c Is m_ActiveCell, Brushes.SteelBlue, LineBrush)
            Next
            For Each pair In m_Selectors
                Dim rec = pair.Key
                pair.Value.Text = If(rec.FieldLayout.Relations.Count > 0 AndAlso rec.Children.Count > 0, If(rec.IsExpanded, "−", "+"), "") & If(rec Is m_ActiveRecord, "▶", "")
            Next
        End Sub

        Private Sub ScrollTo(ByVal cell As Cell)
            Dim cvp As CellValuePresenter = Nothing
            If m_Presenters.TryGetValue(cell, cvp) AndAlso cvp.Parent IsNot Nothing Then CType(cvp.Parent, FrameworkElement).BringIntoView()
        End Sub
#End Region

#Region "mouse"
        ''' <summary>A cell was pressed: activate, select per CellClickAction, enter edit mode where allowed.</summary>
        Friend Sub OnCellMouseDown(ByVal cell As Cell)
            If Not Me.Activate(cell) Then Return
            Dim action = Me.Resolve(cell.Field, Function(s) s.CellClickAction)
            Dim editable = Me.IsEditable(cell)
            Select Case action
                Case CellClickAction.SelectRecord
                    Me.SelectOnly(cell.Record, Nothing)
                Case CellClickAction.EnterEditModeIfAllowed, CellClickAction.Default
                    If editable Then Me.SelectOnly(Nothing, cell) Else Me.SelectOnly(cell.Record, Nothing)
                Case Else
                    Me.SelectOnly(Nothing, cell)
            End Select
            If m_ActiveCell IsNot cell Then Return
            Dim edits = action <> CellClickAction.SelectCell AndAlso action <> CellClickAction.SelectRecord
            If Not (edits AndAlso editable AndAlso TypeOf Me.PresenterOf(cell).Editor IsNot XamCheckEditor AndAlso Me.StartEdit(cell)) Then Me.Focus()
        End Sub

        ''' <summary>Record selector: select (Ctrl toggles, Shift extends); the +/− mark toggles children.</summary>
        Private Sub OnSelectorMouseDown(ByVal rec As DataRecord, ByVal e As MouseButtonEventArgs)
            ' The Infragistics grid has a separate expansion indicator. Here, a single press on
            ' the selector of a record with children toggles its expansion and then also selects
            ' the record. The second press of a double click (ClickCount 2) only selects.
            If rec.Children.Count > 0 AndAlso e.ClickCount = 1 Then
                rec.IsExpanded = Not rec.IsExpanded
                Me.InvalidateView()
            End If
            Dim anchor = TryCast(m_ActiveRecord, DataRecord)
            Me.ActiveRecord = rec
            Me.Focus()
            If (Keyboard.Modifiers And ModifierKeys.Control) <> 0 Then
                m_Selected.Cells.Clear()
                If Not m_Selected.Records.m_List.Remove(rec) Then m_Selected.Records.m_List.Add(rec)
                Me.OnSelectionChanged()
            ElseIf (Keyboard.Modifiers And ModifierKeys.Shift) <> 0 AndAlso anchor IsNot Nothing AndAlso anchor.ParentDataRecord Is rec.ParentDataRecord Then
                Dim siblings = If(rec.ParentDataRecord Is Nothing, m_Records, rec.ParentDataRecord.Children)
                Dim a = siblings.IndexOf(anchor), b = siblings.IndexOf(rec)
                m_Selected.Cells.Clear()
                m_Selected.Records.m_List.Clear()
                m_Selected.Records.m_List.AddRange(siblings.Skip(Math.Min(a, b)).Take(Math.Abs(a - b) + 1))
                Me.OnSelectionChanged()
            Else
                Me.SelectOnly(rec, Nothing)
            End If
        End Sub

        ''' <summary>Sorts by a field (again: reverses); records reorder, the source does not.</summary>
        Private Sub SortBy(ByVal f As Field)
            If Not Me.EndEdit(True, False) Then Return
            m_SortDescending = f Is m_SortField AndAlso Not m_SortDescending
            m_SortField = f
            Me.ApplySort()
            Me.InvalidateView()
        End Sub

        Private Sub ApplySort()
            Dim f = m_SortField
            If f Is Nothing Then Return
            Dim cmp = If(Me.Resolve(f, Function(s) s.SortComparer), CType(Comparer.Default, IComparer))
            Dim order = Function(list As List(Of DataRecord)) As List(Of DataRecord)
                            Dim byValue = Comparer(Of DataRecord).Create(Function(a, b) CompareCells(a.Cells(f.Index).Value, b.Cells(f.Index).Value, cmp))
                            Dim sorted = If(m_SortDescending, list.OrderByDescending(Function(r) r, byValue), list.OrderBy(Function(r) r, byValue)).ToList()
                            For i = 0 To sorted.Count - 1
                                sorted(i).m_Index = i
                            Next
                            Return sorted
                        End Function
            If m_Root Is f.Layout Then m_Records = order(m_Records)
            For Each owner In Me.AllRecords().Where(Function(r) r.Children.Any(Function(c) c.FieldLayout Is f.Layout)).ToList()
                Dim others = owner.Children.Where(Function(c) c.FieldLayout IsNot f.Layout).ToList()
                Dim mine = order(owner.Children.Where(Function(c) c.FieldLayout Is f.Layout).ToList())
                owner.Children.Clear()
                owner.Children.AddRange(others.Concat(mine))
            Next
        End Sub

        Private Shared Function CompareCells(ByVal a As Object, ByVal b As Object, ByVal cmp As IComparer) As Integer
            Dim aNull = a Is Nothing OrElse IsDBNull(a), bNull = b Is Nothing OrElse IsDBNull(b)
            If aNull OrElse bNull Then Return If(aNull, 0, 1) - If(bNull, 0, 1)
            Try
                Return cmp.Compare(a, b)
            Catch ex As ArgumentException
                Return String.Compare(a.ToString(), b.ToString(), StringComparison.CurrentCulture)
            End Try
        End Function
#End Region

#Region "keyboard and clipboard"
        ''' <summary>While a cell edits: Enter, Tab, Esc and Up/Down end the edit and move (the editor would keep them).</summary>
        Protected Overrides Sub OnPreviewKeyDown(ByVal e As KeyEventArgs)
            MyBase.OnPreviewKeyDown(e)
            If m_EditCell Is Nothing OrElse e.Handled Then Return
            Dim combo = TryCast(Me.PresenterOf(m_EditCell).Editor, XamComboEditor)
            If combo IsNot Nothing AndAlso (combo.IsDropDownOpen OrElse e.Key = Key.Up OrElse e.Key = Key.Down) Then Return
            Select Case e.Key
                Case Key.Escape
                    Me.EndEdit(False, True)
                Case Key.Enter, Key.Down
                    Me.MoveActive(0, 1)
                Case Key.Up
                    Me.MoveActive(0, -1)
                Case Key.Tab
                    Me.MoveActive(If((Keyboard.Modifiers And ModifierKeys.Shift) <> 0, -1, 1), 0)
                Case Else
                    Return
            End Select
            If m_EditCell Is Nothing Then Me.Focus()
            e.Handled = True
        End Sub

        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            MyBase.OnKeyDown(e)
            If e.Handled OrElse m_ActiveCell Is Nothing Then Return
            Dim shift = (Keyboard.Modifiers And ModifierKeys.Shift) <> 0
            Dim editing = m_EditCell IsNot Nothing
            Dim moved As Boolean = True
            Select Case e.Key
                Case Key.Escape
                    Me.EndEdit(False, True)
                Case Key.Enter
                    Me.MoveActive(0, 1)
                Case Key.Tab
                    Me.MoveActive(If(shift, -1, 1), 0)
                Case Key.Up
                    Me.MoveActive(0, -1)
                Case Key.Down
                    Me.MoveActive(0, 1)
                Case Key.Left, Key.Right
                    If editing Then Return
                    Me.MoveActive(If(e.Key = Key.Left, -1, 1), 0)
                Case Key.F2
                    moved = Not Me.StartEdit(m_ActiveCell)
                Case Key.C, Key.X, Key.V
                    If (Keyboard.Modifiers And ModifierKeys.Control) = 0 OrElse editing Then Return
                    Me.ClipboardKey(e.Key)
                Case Else
                    Return
            End Select
            If moved AndAlso m_EditCell Is Nothing Then Me.Focus()
            e.Handled = True
        End Sub

        ''' <summary>A printable key on the grid starts editing the active cell with that text.</summary>
        Protected Overrides Sub OnTextInput(ByVal e As TextCompositionEventArgs)
            MyBase.OnTextInput(e)
            If e.Handled OrElse m_EditCell IsNot Nothing OrElse m_ActiveCell Is Nothing OrElse String.IsNullOrEmpty(e.Text) OrElse Char.IsControl(e.Text(0)) Then Return
            If Me.StartEdit(m_ActiveCell) Then
                Dim box = TryCast(Keyboard.FocusedElement, TextBox)
                If box IsNot Nothing Then
                    box.Text = e.Text
                    box.CaretIndex = box.Text.Length
                End If
                e.Handled = True
            End If
        End Sub

        Protected Overrides Sub OnIsKeyboardFocusWithinChanged(ByVal e As DependencyPropertyChangedEventArgs)
            MyBase.OnIsKeyboardFocusWithinChanged(e)
            If Not CBool(e.NewValue) AndAlso m_EditCell IsNot Nothing AndAlso Not m_Ending AndAlso Not m_Rebuilding Then Me.EndEdit(True, False)
        End Sub

        ''' <summary>Ctrl+C/X/V per AllowClipboardOperations: tab-separated text of the selection.</summary>
        Private Sub ClipboardKey(ByVal k As Key)
            Dim allowed = Me.FieldLayoutSettings.AllowClipboardOperations
            Dim cells As List(Of Cell) = m_Selected.Cells.ToList()
            For Each r In m_Selected.Records.OfType(Of DataRecord)()
                cells.AddRange(r.FieldLayout.DisplayFields().Select(Function(f) r.Cells(f.Index)))
            Next
            If k = Key.V Then
                If (allowed And AllowClipboardOperations.Paste) <> 0 AndAlso Clipboard.ContainsText() Then Me.Paste(Clipboard.GetText())
                Return
            End If
            Dim need = If(k = Key.C, AllowClipboardOperations.Copy, AllowClipboardOperations.Cut)
            If (allowed And need) = 0 OrElse cells.Count = 0 Then Return
            Dim lines = cells.GroupBy(Function(c) c.Record).Select(Function(grp) String.Join(vbTab, grp.Select(Function(c) Me.DisplayText(c))))
            Clipboard.SetText(String.Join(vbCrLf, lines))
            If k = Key.X Then
                For Each c In cells.Where(Function(x) Me.IsEditable(x))
                    c.Write(Nothing)
                Next
            End If
        End Sub

        Private Sub Paste(ByVal text As String)
            Dim start = m_ActiveCell
            Dim siblings = If(start.Record.ParentDataRecord Is Nothing, m_Records, start.Record.ParentDataRecord.Children)
            Dim fields = start.Record.FieldLayout.DisplayFields()
            Dim row = siblings.IndexOf(start.Record)
            For Each line In text.TrimEnd(ControlChars.Cr, ControlChars.Lf).Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)
                If row >= siblings.Count Then Exit For
                Dim col = fields.IndexOf(start.Field)
                For Each part In line.Split(ControlChars.Tab)
                    If col >= fields.Count Then Exit For
                    Dim c = siblings(row).Cells(fields(col).Index)
                    ' A value that cannot be converted leaves its cell unchanged, with no notice,
                    ' and the paste goes on with the next cell; the Infragistics grid reports such
                    ' failures through its ClipboardOperationError event.
                    If Me.IsEditable(c) Then
                        Try
                            c.Write(part)
                        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidCastException
                        End Try
                    End If
                    col += 1
                Next
                row += 1
            Next
        End Sub
#End Region

    End Class

End Namespace
