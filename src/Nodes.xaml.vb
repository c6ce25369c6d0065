' A user control that lists node unit operations in an editable data grid, writes combo-box edits
' back to those objects, grays out ignored sources, opens an editor for the rows that are
' double-clicked, and exports the grid to Excel. OnInitialized attaches the grid handlers and
' binds an empty copy of the node table so the grid can lay out its fields. FieldLayoutInitialized
' then runs InitializeGrid, which styles the fields and queues RefreshData to load the real rows
' once the dispatcher is idle. m_Table and m_DictionaryUOs are shared by every handler, and the
' grid's data item index is used as the dictionary key to find a row's unit operation.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Threading
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Threading
Imports FlarenetFramework
Imports FnetResources
Imports FlarenetFramework.Common
Imports Infragistics.Documents.Excel
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.DataPresenter.ExcelExporter
Imports Infragistics.Windows.Editors
Imports System.Windows

Public Class Nodes
    Inherits System.Windows.Controls.UserControl

#Region " Private attributes "

    ''' <summary>
    ''' Raised with the unit operations behind the selected rows, or behind the active row when none
    ''' are selected, and only when at least one name matched.
    ''' </summary>
    Public Event GridDoubleClick(ByVal operaton As List(Of UnitOperationBase))
    ''' <summary>
    ''' Raised after a grid edit has been written into a unit operation through SetPropertyValue.
    ''' </summary>
    Public Event NodeUpdatedFromGrid(sender As Object)

    ''' <summary>
    ''' The node table currently bound to the grid. Its column names are replaced by display
    ''' captions, but the "DataKey" and "UnitType" extended properties stay on each column.
    ''' </summary>
    Dim m_Table As DataTable
    ''' <summary>
    ''' Unit operations keyed by data item index. It comes from the table's "UOs" extended property
    ''' and is replaced on each reload.
    ''' </summary>
    Dim m_DictionaryUOs As Dictionary(Of Int32, UnitOperationBase)

#End Region

#Region " Overridden members "

    Protected Overrides Sub OnInitialized(e As EventArgs)

        MyBase.OnInitialized(e)

        AddHandler XamDataGrid1.FieldLayoutInitialized, AddressOf InitializeGrid
        ' The final True argument also delivers events that were already marked handled, so
        ' commits made inside the grid's editors still reach these handlers.
        XamDataGrid1.AddHandler(DataPresenterBase.EditModeEndedEvent, New RoutedEventHandler(AddressOf XamDataGrid1_EditModeEnded), True)

        XamDataGrid1.AddHandler(XamComboEditor.DropDownClosedEvent, New RoutedEventHandler(AddressOf OnDropDownClosed), True)
        XamDataGrid1.AddHandler(ValueEditor.ValueChangedEvent, New RoutedEventHandler(AddressOf OnValueChanged), True)
        XamDataGrid1.AddHandler(System.Windows.Controls.Control.MouseDoubleClickEvent, New System.Windows.Input.MouseButtonEventHandler(AddressOf OnRecordSelectorDoubleClick), True)

        ' Runs before any FieldLayoutInitialized, so the grid already has the schema when
        ' InitializeGrid runs.
        Call GenerateGridColumns()
    End Sub


#End Region

#Region " Public Subroutines "

    Public Sub RefreshData()

        ' The load is deferred to ApplicationIdle so that it runs after the pending layout work.
        ' Calling this several times queues that many reloads.
        Me.Dispatcher.BeginInvoke(New Action(AddressOf RefreshDataInternal), DispatcherPriority.ApplicationIdle)

    End Sub

    Private Sub RefreshDataInternal()

        ' Retrieve Nodes
        Dim retrieve As New RetrieveData
        m_Table = retrieve.GetNullableNodeDataTable()

        ' Every later lookup by data item index goes through this dictionary, so it must be taken
        ' from the same table that is bound below.
        m_DictionaryUOs = CType(m_Table.ExtendedProperties("UOs"), Dictionary(Of Int32, UnitOperationBase))

        For Each col As DataColumn In m_Table.Columns
            Dim caption As String = ResourceHelper.GetString("Column_" & col.ColumnName)
            ' A lookup that returns its own key, compared without regard to case, counts as a
            ' missing resource. For example, a "Name" column without a resource keeps "Name" as
            ' its caption.
            If String.Compare("Column_" & col.ColumnName, caption, True) = 0 Then
                caption = col.ColumnName
            End If
            Dim unitType As String = CType(m_Table.Columns(col.Ordinal).ExtendedProperties("UnitType"), String)
            If Not String.IsNullOrEmpty(unitType) Then
                ' Adds the unit on a second header line, such as "Pressure" followed by the unit
                ' string in brackets. The 60-unit label height set in CustomizeGrid leaves room
                ' for it.
                caption &= ControlChars.CrLf & "(" & XmlUtility.GetUnitString(unitType) & ")"
            End If

            col.ColumnName = caption
        Next

        ' The old source is cleared first, so the records built for the previous table are dropped
        ' before the new view is attached.
        XamDataGrid1.DataSource = Nothing
        XamDataGrid1.DataSource = m_Table.DefaultView

        ' The gray styling is set per record, so it has to be applied again after every rebind.
        Call GrayoutIgnoredSources()

    End Sub

#End Region

#Region " Private Subroutines "

    ''' <summary>
    ''' Initializes the grid.
    ''' </summary>
    ''' <param name="sender">Event sender</param>
    ''' <param name="e">Event args</param>
    ''' <remarks></remarks>
    Private Sub InitializeGrid(ByVal sender As Object, ByVal e As Events.FieldLayoutInitializedEventArgs)

        CustomizeGrid(e.FieldLayout)

        ' The field customization runs synchronously, but the rows arrive later through the queued
        ' reload.
        RefreshData()

    End Sub

    ''' <summary>
    ''' Generates the grid columns.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GenerateGridColumns()

        ' Retrieve Nodes
        Dim retrieve As New RetrieveData
        ' The table loaded here is used only for its schema and captions. The same relabelling as
        ' in RefreshDataInternal keeps the field names equal to the captions the later reload will
        ' produce.
        m_Table = retrieve.GetNullableNodeDataTable()
        m_DictionaryUOs = CType(m_Table.ExtendedProperties("UOs"), Dictionary(Of Int32, UnitOperationBase))

        For Each col As DataColumn In m_Table.Columns
            Dim caption As String = ResourceHelper.GetString("Column_" & col.ColumnName)
            If String.Compare("Column_" & col.ColumnName, caption, True) = 0 Then
                caption = col.ColumnName
            End If
            Dim unitType As String = CType(m_Table.Columns(col.Ordinal).ExtendedProperties("UnitType"), String)
            If Not String.IsNullOrEmpty(unitType) Then
                caption &= ControlChars.CrLf & "(" & XmlUtility.GetUnitString(unitType) & ")"
            End If

            col.ColumnName = caption
        Next

        ' Get only the table structure
        m_Table = m_Table.Clone

        ' Binding an empty view with the final column names lets the grid create its field layout
        ' without showing rows yet.
        XamDataGrid1.DataSource = m_Table.DefaultView

    End Sub

    ''' <summary>
    ''' Customizes the grid.
    ''' </summary>
    ''' <param name="fieldLayout">The field layout.</param>
    ''' <remarks></remarks>
    Private Sub CustomizeGrid(ByVal fieldLayout As FieldLayout)

        ' Field indexes 0 to 5 are used directly below, so the table must have at least six
        ' columns. Field 0 holds the unit operation name read by OpenUnitOperationEditor, and
        ' field 2 is the editable combo column.
        If XamDataGrid1.FieldLayouts.Count > 0 Then

            XamDataGrid1.AutoFit = True
            XamDataGrid1.FieldSettings.LabelTextAlignment = TextAlignment.Center
            XamDataGrid1.FieldSettings.DataValueChangedNotificationsActive = True

            XamDataGrid1.FieldLayoutSettings.HighlightAlternateRecords = True

            XamDataGrid1.FieldLayoutSettings.RecordSelectorLocation = Infragistics.Windows.DataPresenter.RecordSelectorLocation.Default

            ' Open the edit cell with a single click
            XamDataGrid1.FieldSettings.CellClickAction = CellClickAction.EnterEditModeIfAllowed

            ' Clipboard allows Copy and Paste.
            XamDataGrid1.FieldLayoutSettings.AllowClipboardOperations = AllowClipboardOperations.Copy Or AllowClipboardOperations.Paste

            'Set the xml language
            XamDataGrid1.Language = XmlLanguage.GetLanguage(Thread.CurrentThread.CurrentCulture.Name)

            ' Switches the keyboard input language to en-US whenever the grid is customized.
            System.Windows.Input.InputLanguageManager.Current.CurrentInputLanguage = CultureInfo.GetCultureInfo("en-US")

            ' Do not wrap Header texts
            fieldLayout.FieldSettings.LabelHeight = 60

            ' Set the 'Units' column to be fixed
            fieldLayout.Fields(0).FixedLocation = FixedFieldLocation.FixedToNearEdge
            ' Hides the UI that would let the user unpin or move the fixed first column.
            XamDataGrid1.FieldLayoutSettings.FixedFieldUIType = FixedFieldUIType.None

            'Selection
            fieldLayout.Fields(0).Settings.AllowEdit = False
            fieldLayout.Fields(1).Settings.AllowEdit = False
            fieldLayout.Fields(3).Settings.AllowEdit = False
            fieldLayout.Fields(4).Settings.AllowEdit = False
            fieldLayout.Fields(5).Settings.AllowEdit = False

            ' Only field 2 is left editable with a combo box. Fields 0, 1 and 3 to 5 are
            ' read-only, and any field beyond 5 keeps the default settings.
            InitialIgnore(fieldLayout)

        End If
    End Sub

    Private Sub InitialIgnore(fieldLayout As FieldLayout)
        ' Initialize new style
        Dim dropDownOptionsStyle = New Style(GetType(XamComboEditor))

        Dim itemsProvider As New ComboBoxItemsProvider()

        'Add the items to the new style
        Dim enumList As List(Of String) = New List(Of String)
        ' The stored values are the strings "True" and "False", and the items show the Yes and No
        ' names of en_YesNo. EditModeEnded compares the cell value with "True" in the same form.
        Dim blockedDataItem As New ComboBoxDataItem("True", en_YesNo.Yes.ToString)
        enumList.Add("True")
        itemsProvider.Items.Add(blockedDataItem)
        blockedDataItem = New ComboBoxDataItem("False", en_YesNo.No.ToString)
        enumList.Add("False")
        itemsProvider.Items.Add(blockedDataItem)

        'Add a setter to assign the ItemsProvider to the XamComboEditor
        Dim itemsProviderSetter As Setter = New Setter(XamComboEditor.ItemsProviderProperty, itemsProvider)
        dropDownOptionsStyle.Setters.Add(itemsProviderSetter)

        Dim constraint As New ValueConstraint()
        ' The enumeration constraint accepts only the two stored strings, so text typed into the
        ' combo cannot be committed as any other value.
        constraint.SetValue(Infragistics.Windows.Editors.ValueConstraint.EnumerationProperty, enumList)
        Dim ConstrainSetter As Setter = New Setter(Infragistics.Windows.Editors.ValueEditor.ValueConstraintProperty, constraint)
        dropDownOptionsStyle.Setters.Add(ConstrainSetter)

        ' Assign the style to the field throught the editor style property of the settings
        fieldLayout.Fields(2).Settings.EditorStyle = dropDownOptionsStyle
    End Sub

    ''' <summary>
    ''' Handles the closing of a combo editor drop down.
    ''' </summary>
    ''' <param name="sender">Event sender as XamDataGrid.</param>
    ''' <param name="e">Event args.</param>
    ''' <remarks></remarks>
    Private Sub OnDropDownClosed(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim editor As XamComboEditor = CType(e.OriginalSource, XamComboEditor)

        ' If the selecteditem member has no value, set it to the closest matching value
        If editor.SelectedItem Is Nothing Then

            For Each item As Object In editor.ItemsProvider.Items
                ' Spaces are removed from both sides before comparing, and the first equal item is
                ' chosen, so text that differs from an item only by spaces is still selected.
                If Replace(item.ToString, " ", "") = editor.Text.Replace(" ", "") Then
                    editor.SelectedItem = item
                    Exit For
                End If
            Next

        End If

    End Sub
#Region " Value changed event handling "

    Private Sub OnValueChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Object))

        Dim grid = CType(sender, XamDataGrid)

        If grid.ActiveCell Is Nothing Then

        Else
            ' A value changed while the cell is not in edit mode, for example by a combo
            ' selection, is committed by briefly entering and leaving edit mode. That commit
            ' raises EditModeEnded, which pushes the value to the unit operation.
            If grid.ActiveCell.IsInEditMode = False Then
                e.OriginalSource.StartEditMode()
                e.OriginalSource.EndEditMode(True, True)
            End If

        End If

    End Sub

#End Region

    ''' <summary>
    ''' Handles the record selector double click to open a unit operation editor
    ''' </summary>
    ''' <param name="sender">Event sender</param>
    ''' <param name="e">Event args</param>
    ''' <remarks></remarks>
    Private Sub OnRecordSelectorDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        Dim originalSource As DependencyObject = CType(e.OriginalSource, DependencyObject)
        If Not originalSource Is Nothing Then
            ' Clicks outside a data row, such as on a field header, find no record presenter and
            ' do nothing.
            Dim recordPresenter As DataRecordPresenter = CType(Infragistics.Windows.Utilities.GetAncestorFromType(originalSource, GetType(DataRecordPresenter), True), DataRecordPresenter)
            If Not recordPresenter Is Nothing Then
                If Not recordPresenter.Record Is Nothing Then
                    If recordPresenter.Record.Index >= 0 Then
                        If Not CType(sender, XamDataGrid).ActiveRecord Is Nothing Then
                            OpenUnitOperationEditor()
                        End If
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Updates the corresponding source.
    ''' </summary>
    ''' <param name="sender">Event sender.</param>
    ''' <param name="e">Event args.</param>
    ''' <remarks></remarks>
    Private Sub XamDataGrid1_EditModeEnded(ByVal sender As Object, ByVal e As Events.EditModeEndedEventArgs)


        ' Only set the property item if a valid record is selected and the editor is a combo editor.
        If Not e.Cell.Record.DataItemIndex = -1 AndAlso TypeOf e.Editor Is XamComboEditor Then

            ' Only combo edits are written back, and records with data item index -1 are skipped.
            ' The column is looked up by field index, so fields and table columns must keep the
            ' same order.
            Dim unitOperation As UnitOperationBase = m_DictionaryUOs(e.Cell.Record.DataItemIndex)
            Dim key As String = CType(m_Table.Columns(e.Cell.Field.Index).ExtendedProperties("DataKey"), String)
            If Not String.IsNullOrEmpty(key) Then

                unitOperation.SetPropertyValue(key, e.Cell.Value)

                ' Only the "Ignore" property changes the row colour. "True" grays the row, and any
                ' other value restores black text.
                If key = "Ignore" Then
                    Dim record = e.Cell.Record
                    If e.Cell.Value.ToString = "True" Then
                        GrayoutRecord(record)
                    Else
                        RestoreBlackRecord(record)
                    End If
                End If

                RaiseEvent NodeUpdatedFromGrid(Me)
                ' The combo style for field 2 is rebuilt after every write-back. The gray and
                ' black cell styles are based on the style that was in place when they were made.
                InitialIgnore(XamDataGrid1.FieldLayouts(0))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Updates the corresponding source.
    ''' </summary>
    ''' <param name="iRow">Index of the node</param>
    ''' <param name="iCol">Index of the changed property</param>
    ''' <param name="value">New value</param>
    ''' <remarks></remarks>
    Private Sub UpdateUnderlyingSource(iRow As Integer, iCol As Integer, value As String)

        ' Same write-back as in EditModeEnded, but without the Ignore colouring and without
        ' rebuilding the combo style.
        Dim unitOperation As UnitOperationBase = m_DictionaryUOs(iRow)
        Dim key As String = CType(m_Table.Columns(iCol).ExtendedProperties("DataKey"), String)
        If Not String.IsNullOrEmpty(key) Then

            unitOperation.SetPropertyValue(key, value)

            RaiseEvent NodeUpdatedFromGrid(Me)
        End If
    End Sub

#Region " Tooltip Event "

    Private Sub CVP_ToolTipOpening(sender As Object, e As System.Windows.Controls.ToolTipEventArgs)
        ' Marking the event handled stops a cell tooltip whose text is empty or only whitespace
        ' from opening.
        If sender.GetType.Equals(GetType(CellValuePresenter)) AndAlso sender IsNot Nothing AndAlso String.IsNullOrEmpty(CType(sender, CellValuePresenter).ToolTip.ToString.Trim) Then
            e.Handled = True
        End If
    End Sub

#End Region

#Region "Double Click Grid Event "

    Private Sub OpenUnitOperationEditor()
        Dim units As New List(Of UnitOperationBase)
        Dim selectedRows As DataPresenterBase.SelectedItemHolder = XamDataGrid1.SelectedItems

        ' With no selection, the active record alone is used. Each row's first column value is
        ' matched to a unit operation by Name.
        If selectedRows.Records.Count > 0 Then

            For Each record As DataRecord In selectedRows.Records


                Dim dataview As DataRowView = CType(record.DataItem, DataRowView)
                If Not dataview Is Nothing Then
                    Dim row As DataRow = dataview.Row
                    If Not row Is Nothing Then
                        If Not IsDBNull(row.ItemArray(0)) Then
                            Dim sName As String = CType(row.ItemArray(0), String)
                            For Each item As KeyValuePair(Of Int32, UnitOperationBase) In m_DictionaryUOs
                                ' Only the first unit operation with that name is taken, so
                                ' duplicate names resolve to whichever comes first in the
                                ' dictionary.
                                If item.Value.Name = sName Then
                                    units.Add(item.Value)
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                End If

            Next
        Else
            If Not XamDataGrid1.ActiveRecord Is Nothing Then
                Dim dataview As DataRowView = CType(CType(XamDataGrid1.ActiveRecord, DataRecord).DataItem, DataRowView)
                If Not dataview Is Nothing Then
                    Dim row As DataRow = dataview.Row
                    If Not row Is Nothing Then
                        If Not IsDBNull(row.ItemArray(0)) Then
                            Dim sName As String = CType(row.ItemArray(0), String)
                            For Each item As KeyValuePair(Of Int32, UnitOperationBase) In m_DictionaryUOs
                                If item.Value.Name = sName Then
                                    units.Add(item.Value)
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        End If
        If units.Count > 0 Then
            RaiseEvent GridDoubleClick(units)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Exports the data in Excel format.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UltraButtonExcel_Click(sender As Object, e As EventArgs)
        ' Only the 2003 and 2007–2016 versions export. The file is written to a temporary path
        ' and opened through its shell association. A failure is caught and shown.
        Dim excelVersion As Int32 = VersionOfExcel()
        ' The exporter writes the grid as displayed, so the workbook headers carry the captions
        ' and unit lines built during loading.
        Dim excelExporter As New DataPresenterExcelExporter
        Dim excelOptions As New ExportOptions()
        If excelVersion = 2007 Or excelVersion = 2010 Or excelVersion = 2013 Or excelVersion = 2016 Then
            ' Export to Excel 2007 (xlsx).
            Dim fileName As String = GetTempFileName(".xlsx")
            Try
                excelExporter.Export(XamDataGrid1, fileName, WorkbookFormat.Excel2007, excelOptions)
                Process.Start(fileName)
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
        ElseIf excelVersion = 2003 Then
            ' Export to Excel 2003 (xls).
            Dim fileName As String = GetTempFileName(".xls")
            Try
                excelExporter.Export(XamDataGrid1, fileName, WorkbookFormat.Excel97To2003, excelOptions)
                Process.Start(fileName)
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
        Else
            ' Any other version number shows a message and nothing is exported.
            MessageBox.Show(ResourcesMessage.Message_Wrong_Excel_Version)
        End If
    End Sub

    ''' <summary>
    ''' Grayout the ignored sources if there is any
    ''' </summary>
    Private Sub GrayoutIgnoredSources()
        For Each Rec As DataRecord In XamDataGrid1.Records
            ' The data item index is the dictionary key, so indexes outside 0..Count-1 are
            ' skipped.
            If Rec.DataItemIndex >= 0 And Rec.DataItemIndex < m_DictionaryUOs.Count Then
                Dim uo = m_DictionaryUOs(Rec.DataItemIndex)
                ' Only SourceBase operations whose Ignore flag is set are grayed. Other unit
                ' operations keep their styling.
                If TypeOf uo Is SourceBase AndAlso uo.Ignore Then
                    GrayoutRecord(Rec)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Grayout the entire rec
    ''' </summary>
    ''' <param name="rec"></param>
    ''' <remarks></remarks>
    Private Sub GrayoutRecord(rec As DataRecord)
        For Each c As Cell In rec.Cells
            ' The new cell style is based on the field's style and copies its TargetType, as
            ' BasedOn needs. This keeps the combo items and the constraint on field 2 and changes
            ' only the foreground.
            Dim origianlStyle As Style = c.Field.Settings.EditorStyle
            Dim newstyle As New Style(GetType(Infragistics.Windows.Editors.ValueEditor))
            If origianlStyle IsNot Nothing Then
                newstyle.TargetType = origianlStyle.TargetType
                newstyle.BasedOn = origianlStyle
            End If

            'Grayout the text
            Dim setterText As New Setter()
            setterText.Property = ForegroundProperty
            setterText.Value = Brushes.Gray
            newstyle.Setters.Add(setterText)

            ' The style is set on the cell, not on the field, so other rows are unaffected.
            c.EditorStyle = newstyle
        Next
    End Sub

    ''' <summary>
    ''' Restoring the changes
    ''' </summary>
    ''' <param name="rec"></param>
    ''' <remarks></remarks>
    Private Sub RestoreBlackRecord(rec As DataRecord)
        For Each c As Cell In rec.Cells
            Dim origianlStyle As Style = c.Field.Settings.EditorStyle
            Dim newstyle As New Style(GetType(Infragistics.Windows.Editors.ValueEditor))
            If origianlStyle IsNot Nothing Then
                newstyle.TargetType = origianlStyle.TargetType
                newstyle.BasedOn = origianlStyle
            End If

            'Restore the text to black
            Dim setterText As New Setter()
            setterText.Property = System.Windows.Controls.Control.ForegroundProperty
            ' Black is set explicitly through a new cell style rather than by removing the gray
            ' one, again based on the field's current editor style.
            setterText.Value = Brushes.Black
            newstyle.Setters.Add(setterText)

            c.EditorStyle = newstyle
        Next
    End Sub

    'this function helps with determining if the user wants to mover to the next cell
    Private Sub xamDataGrid1_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles xamDataGrid1.PreviewKeyDown

        Dim grid As XamDataGrid = CType(sender, XamDataGrid)
        If grid.ActiveCell Is Nothing Then
            Return
        End If

        Select Case e.Key
            Case System.Windows.Input.Key.Return
                ' Return moves the active cell down one row through the dispatcher, after the
                ' current key event has been handled. Marking the key handled stops the grid's own
                ' Return behaviour.
                Me.Dispatcher.BeginInvoke(Sub() Go2NextRow(grid))
                e.Handled = True
            Case System.Windows.Input.Key.Escape
                ' Escape leaves edit mode and throws away the uncommitted value.
                grid.ExecuteCommand(Infragistics.Windows.DataPresenter.DataPresenterCommands.EndEditModeAndDiscardChanges)
                e.Handled = True
            Case System.Windows.Input.Key.Right
                ' Moving right from the last field is swallowed, so the active cell stays put.
                ' Otherwise the edit is committed before the grid moves.
                If grid.ActiveCell.Field.Index = grid.FieldLayouts(0).Fields.Count - 1 Then
                    e.Handled = True
                    Return
                Else
                    grid.ActiveCell.EndEditMode()
                End If
            Case System.Windows.Input.Key.Left
                If grid.ActiveCell.Field.Index = 0 Then
                    e.Handled = True
                    Return
                Else
                    grid.ActiveCell.EndEditMode()
                End If
            Case System.Windows.Input.Key.Tab
                ' Shift+Tab is treated like Left and Tab like Right. At the first or last field
                ' the key is swallowed.
                If e.KeyboardDevice.Modifiers = System.Windows.Input.ModifierKeys.Shift Then
                    If grid.ActiveCell.Field.Index = 0 Then
                        e.Handled = True
                        Return
                    Else
                        grid.ActiveCell.EndEditMode()
                    End If
                Else
                    If grid.ActiveCell.Field.Index = grid.FieldLayouts(0).Fields.Count - 1 Then
                        e.Handled = True
                        Return
                    Else
                        grid.ActiveCell.EndEditMode()
                    End If
                End If
            Case System.Windows.Input.Key.Up
                ' Up on the first record and Down on the last record are swallowed. Down compares
                ' the record index with the number of data items.
                If grid.ActiveRecord.Index = 0 Then
                    e.Handled = True
                    Return
                Else
                    grid.ActiveCell.EndEditMode()
                End If
            Case System.Windows.Input.Key.Down
                If grid.ActiveRecord.Index = grid.DataItems.Count - 1 Then
                    e.Handled = True
                    Return
                Else
                    grid.ActiveCell.EndEditMode()
                End If
            Case Else
                ' Any other key pressed without modifiers puts the active cell into edit mode, so
                ' typing goes straight into the cell.
                If System.Windows.Input.Keyboard.Modifiers = System.Windows.Input.ModifierKeys.None Then
                    'None of our shortcut keys were pressed. Start edit mode.
                    grid.ExecuteCommand(Infragistics.Windows.DataPresenter.DataPresenterCommands.StartEditMode)
                End If
        End Select
    End Sub


    Private Sub Go2NextCell(ByRef grid As XamDataGrid)
        grid.ExecuteCommand(Infragistics.Windows.DataPresenter.DataPresenterCommands.CellNextByTab)
    End Sub

    Private Sub Go2NextRow(ByRef grid As XamDataGrid)
        ' Runs the grid's move to the cell below. PreviewKeyDown queues it after a Return key.
        grid.ExecuteCommand(Infragistics.Windows.DataPresenter.DataPresenterCommands.CellBelow)

    End Sub

#End Region

End Class
