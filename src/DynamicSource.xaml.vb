' Shows the dynamic source data in an Infragistics grid where users edit flow or pressure values
' and a boundary condition, and each edit is written back to the matching unit operation. At
' initialization the handlers are attached and an empty copy of the table's schema is bound. The
' grid then raises FieldLayoutInitialized, which styles the columns and queues a full reload at
' idle priority. Rows are tied to unit operations through a dictionary keyed by row index, and
' cells to properties through each column's "PropertyName" extended property. Double-clicking
' hands the selected rows' unit operations to listeners through GridDoubleClick.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Public Class DynamicSource : Inherits UserControl

    ''' <summary>
    ''' Raised with the unit operations of the selected rows, or of the active row when none is
    ''' selected, and only when the list is not empty.
    ''' </summary>
    Public Event GridDoubleClick(ByVal operaton As System.Collections.Generic.List(Of FlarenetFramework.UnitOperationBase))
    Public Event NodeUpdatedFromGrid(ByVal sender As Object)

    ''' <summary>
    ''' Replaced on every reload; its column names are then changed to display titles, so later
    ''' lookups go by ordinal and extended properties, not by name.
    ''' </summary>
    Private m_Table As DataTable
    ''' <summary>
    ''' Maps a grid DataItemIndex (the row's position in m_Table) to its unit operation; it comes
    ''' from the table's "UOs" extended property.
    ''' </summary>
    Private m_DictionaryUOs As Dictionary(Of Integer, FlarenetFramework.UnitOperationBase)

#Region "Events/Methods"

    Protected Overrides Sub OnInitialized(ByVal e As System.EventArgs)
        MyBase.OnInitialized(e)
        AddHandler xamDataGrid1.FieldLayoutInitialized, AddressOf InitializeGrid
        ' The final True argument delivers these routed events even after the grid has marked them
        ' handled.
        xamDataGrid1.AddHandler(Infragistics.Windows.DataPresenter.DataPresenterBase.EditModeEndedEvent, New System.Windows.RoutedEventHandler(AddressOf xamDataGrid1_EditModeEnded), True)
        xamDataGrid1.AddHandler(System.Windows.Controls.Control.MouseDoubleClickEvent, New System.Windows.Input.MouseButtonEventHandler(AddressOf OnRecordSelectorDoubleClick), True)
        xamDataGrid1.AddHandler(Infragistics.Windows.Editors.XamComboEditor.SelectedItemChangedEvent, New System.Windows.RoutedEventHandler(AddressOf BoundaryConditionChanged), True)
        ' Handlers are attached first so the FieldLayoutInitialized raised by this first binding
        ' reaches InitializeGrid.
        GenerateGridColumns()
    End Sub

    Public Sub RefreshData()
        ' Queued at ApplicationIdle, so the reload runs after pending layout and input work rather
        ' than inside the caller's event.
        Me.Dispatcher.BeginInvoke(New Action(AddressOf RefreshDataInternal), System.Windows.Threading.DispatcherPriority.ApplicationIdle)
    End Sub

    Private Sub RefreshDataInternal()
        Dim retrieveData As New FlarenetFramework.RetrieveData
        m_Table = retrieveData.GetNullableDynamicSourceDataTable
        For Each column As DataColumn In m_Table.Columns
            Dim columnTitle As String = FnetResources.ResourceHelper.GetString("Column_" & column.ColumnName)
            ' When the lookup returns its own key (compared case-insensitively), the raw column
            ' name is kept as the title.
            If String.Compare("Column_" & column.ColumnName, columnTitle, True) = 0 Then
                columnTitle = column.ColumnName
            End If
            Dim unitType As String = m_Table.Columns(column.Ordinal).ExtendedProperties("UnitType")
            If Not String.IsNullOrEmpty(unitType) Then
                ' A column with a UnitType gets its unit on a second line, e.g. a title followed
                ' by a line break and the unit string in parentheses.
                columnTitle = columnTitle & vbCrLf & "(" & FlarenetFramework.XmlUtility.GetUnitString(unitType) & ")"
            End If
            column.ColumnName = columnTitle
        Next
        m_DictionaryUOs = CType(m_Table.ExtendedProperties("UOs"), Dictionary(Of Integer, FlarenetFramework.UnitOperationBase))
        ' Clearing the source first makes the grid rebind even though a view of a table is
        ' assigned again.
        Me.xamDataGrid1.DataSource = Nothing
        Me.xamDataGrid1.DataSource = m_Table.DefaultView
    End Sub

    Public Sub ResetDataTable()
        ' Applies to every SourceBase among the application's unit operations; the grid is not
        ' refreshed here, so RefreshData must follow to show the new values.
        Dim listUnitOps = FlarenetFramework.FlarenetApplication.Instance.GetUnitOps.OfType(Of FlarenetFramework.SourceBase).ToList
        For Each uo As FlarenetFramework.SourceBase In listUnitOps
            ' -32767 is the same value EditModeEnded writes when a cell is cleared.
            uo.DynamicBoundary.MassFlowRate.Value = -32767
            uo.DynamicBoundary.CurrentPressure.Value = -32767
            uo.DynamicBoundary.CurrentTemperature.Value = -32767
        Next
    End Sub

    Public Sub GenerateGridColumns()
        Dim retrieveData As New FlarenetFramework.RetrieveData
        m_Table = retrieveData.GetNullableDynamicSourceDataTable()
        ' Clone keeps the columns but no rows, so the grid builds its field layout before any data
        ' is loaded.
        m_Table = m_Table.Clone()
        Me.xamDataGrid1.DataSource = m_Table.DefaultView
    End Sub

    Private Sub InitializeGrid(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.FieldLayoutInitializedEventArgs)
        CustomizeGrid(e.FieldLayout)
        ' Loading the data here makes the real rows arrive only after the layout has been styled.
        RefreshData()
    End Sub

    Private Sub CustomizeGrid(ByVal fieldLayout As Infragistics.Windows.DataPresenter.FieldLayout)
        ' Skips styling until the grid has a layout.
        If Not xamDataGrid1.FieldLayouts.Count > 0 Then Exit Sub

        Me.xamDataGrid1.Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
        ' Keyboard input is forced to en-US while the grid language follows the thread culture for
        ' display.
        System.Windows.Input.InputLanguageManager.Current.CurrentInputLanguage = System.Globalization.CultureInfo.GetCultureInfo("en-US")
        Me.xamDataGrid1.AutoFit = True
        Me.xamDataGrid1.FieldSettings.LabelTextAlignment = Windows.TextAlignment.Center
        Me.xamDataGrid1.FieldSettings.DataValueChangedNotificationsActive = True
        Me.xamDataGrid1.FieldLayoutSettings.HighlightAlternateRecords = True

        Me.xamDataGrid1.FieldLayoutSettings.RecordSelectorLocation = Infragistics.Windows.DataPresenter.RecordSelectorLocation.Default
        Me.xamDataGrid1.FieldSettings.CellClickAction = Infragistics.Windows.DataPresenter.CellClickAction.EnterEditModeIfAllowed
        ' Copy and paste are allowed.
        Me.xamDataGrid1.FieldLayoutSettings.AllowClipboardOperations = Infragistics.Windows.DataPresenter.AllowClipboardOperations.Copy Or Infragistics.Windows.DataPresenter.AllowClipboardOperations.Paste

        fieldLayout.FieldSettings.LabelHeight = 60
        fieldLayout.FieldSettings.CellClickAction = Infragistics.Windows.DataPresenter.CellClickAction.EnterEditModeIfAllowed
        ' The code depends on a fixed column order: field 0 is pinned, 1 is numeric, 2 is the
        ' boundary combo, 3 to 5 can be hidden, 6 is widened; fewer than seven fields would make
        ' these indexes fail.
        fieldLayout.Fields(0).FixedLocation = Infragistics.Windows.DataPresenter.FixedFieldLocation.FixedToNearEdge
        fieldLayout.Fields(1).Settings.AllowEdit = True
        fieldLayout.Fields(2).Settings.AllowEdit = True
        Me.xamDataGrid1.FieldLayoutSettings.FixedFieldUIType = Infragistics.Windows.DataPresenter.FixedFieldUIType.None

        CType(fieldLayout.Fields(1), Infragistics.Windows.DataPresenter.FieldItem).Width = New Infragistics.Windows.DataPresenter.FieldLength(150)
        CType(fieldLayout.Fields(2), Infragistics.Windows.DataPresenter.FieldItem).Width = New Infragistics.Windows.DataPresenter.FieldLength(180)
        CType(fieldLayout.Fields(6), Infragistics.Windows.DataPresenter.FieldItem).Width = New Infragistics.Windows.DataPresenter.FieldLength(150)

        InitialBoundaryCondition(fieldLayout)
    End Sub

    Private Sub HideOrShowColumns(visible As Boolean)
        ' Works on the first layout only and toggles fields 3, 4 and 5 together.
        Dim fieldLayout = xamDataGrid1.FieldLayouts(0)  'get first field layout (assume there is only one)
        If Not visible Then
            CType(fieldLayout.Fields(3), Infragistics.Windows.DataPresenter.FieldItem).Visibility = Windows.Visibility.Collapsed
            CType(fieldLayout.Fields(4), Infragistics.Windows.DataPresenter.FieldItem).Visibility = Windows.Visibility.Collapsed
            CType(fieldLayout.Fields(5), Infragistics.Windows.DataPresenter.FieldItem).Visibility = Windows.Visibility.Collapsed
        Else
            CType(fieldLayout.Fields(3), Infragistics.Windows.DataPresenter.FieldItem).Visibility = Windows.Visibility.Visible
            CType(fieldLayout.Fields(4), Infragistics.Windows.DataPresenter.FieldItem).Visibility = Windows.Visibility.Visible
            CType(fieldLayout.Fields(5), Infragistics.Windows.DataPresenter.FieldItem).Visibility = Windows.Visibility.Visible
        End If
    End Sub

    Private Sub InitialBoundaryCondition(ByVal fieldLayout As Infragistics.Windows.DataPresenter.FieldLayout)
        Dim cmb As New Infragistics.Windows.Editors.XamComboEditor
        Dim cmbItemsProvider As New Infragistics.Windows.Editors.ComboBoxItemsProvider()

        ' Each item's value is the key written to the unit operation; the second argument is the
        ' localized text shown.
        Dim item As New Infragistics.Windows.Editors.ComboBoxDataItem("MassFlow", FnetResources.Resources.Enum_MassFlow)
        cmbItemsProvider.Items.Add(item)

        item = New Infragistics.Windows.Editors.ComboBoxDataItem("Pressure", FnetResources.Resources.Enum_Pressure)
        cmbItemsProvider.Items.Add(item)

        'Set UO type as Tank for Source
        item = New Infragistics.Windows.Editors.ComboBoxDataItem("Tank", FnetResources.Resources.Enum_Tank)
        cmbItemsProvider.Items.Add(item)

        'Create a Style for the Combolist.
        Dim comboStyle As New Style(GetType(Infragistics.Windows.Editors.XamComboEditor))

        ' Add a setter for the ComboBoxItemsProvider.
        Dim setterCombo As New Setter(Infragistics.Windows.Editors.XamComboEditor.ItemsProviderProperty, cmbItemsProvider)
        ' The Tag lets handlers recognize this combo among other XamComboEditors.
        Dim setterTag As New Setter(FrameworkElement.TagProperty, "Boundary")   'used to differentiate specific Combo Box

        ' Add the setters to the Style.
        comboStyle.Setters.Add(setterCombo)
        comboStyle.Setters.Add(setterTag)

        ' Every cell of field 2 is edited through this combo with the three items above.
        fieldLayout.Fields(2).Settings.EditorStyle = comboStyle

        Dim maskStyle As New System.Windows.Style()
        Dim maskSetter As New System.Windows.Setter()
        Dim valueType = GetType(Int32)
        maskSetter.Property = Infragistics.Windows.Editors.XamMaskedEditor.PromptCharProperty
        ' A Char Nothing is Chr(0), so empty mask positions show no prompt character.
        maskSetter.Value = CType(Nothing, Char)
        maskStyle.Setters.Add(maskSetter)
        maskStyle.TargetType = GetType(Infragistics.Windows.Editors.XamNumericEditor)

        ' Field 1 is edited as a whole Int32 in a numeric editor with the prompt-free style.
        fieldLayout.Fields(1).Settings.EditAsType = valueType
        fieldLayout.Fields(1).Settings.EditorType = GetType(Infragistics.Windows.Editors.XamNumericEditor)
        fieldLayout.Fields(1).Settings.EditorStyle = maskStyle
    End Sub

    Private Sub OnRecordSelectorDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' Any double-click on the grid with an active record opens the editor, not only one on a
        ' record selector.
        If Not CType(sender, Infragistics.Windows.DataPresenter.XamDataGrid).ActiveRecord Is Nothing Then
            OpenUnitOperationEditor()
        End If
    End Sub

    Private Sub OpenUnitOperationEditor()
        Dim selectedUOs As New Generic.List(Of FlarenetFramework.UnitOperationBase)

        Dim selectedCells As Infragistics.Windows.DataPresenter.DataPresenterBase.SelectedItemHolder = Me.xamDataGrid1.SelectedItems
        ' Selected records take precedence; the active record is used only when nothing is
        ' selected.
        If selectedCells.Records.Count > 0 Then
            For Each datarecord As Infragistics.Windows.DataPresenter.Record In selectedCells.Records
                'Get the boundaries and add to the collection
                selectedUOs.Add(m_DictionaryUOs(CType(datarecord, Infragistics.Windows.DataPresenter.DataRecord).DataItemIndex))
            Next
        Else
            If Not Me.xamDataGrid1.ActiveRecord Is Nothing Then
                selectedUOs.Add(m_DictionaryUOs(CType(Me.xamDataGrid1.ActiveRecord, Infragistics.Windows.DataPresenter.DataRecord).DataItemIndex))
            End If
        End If

        If selectedUOs.Count > 0 Then
            RaiseEvent GridDoubleClick(selectedUOs)
        End If
    End Sub

    Private Sub xamDataGrid1_EditModeEnded(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.EditModeEndedEventArgs)
        ' Records with DataItemIndex -1 have no table row and are ignored.
        If e.Cell.Record.DataItemIndex <> -1 Then
            Dim dataTableIndex As Integer = e.Cell.Record.DataItemIndex
            Dim fieldIndex As Integer = e.Cell.Field.Index
            Dim value = e.Cell.Value
            If ((value) IsNot Nothing) And (Not IsDBNull(value)) Then
                Dim uo As FlarenetFramework.UnitOperationBase = Me.m_DictionaryUOs(dataTableIndex)
                ' The cell's field index is used as the column ordinal in m_Table to find which
                ' property of the unit operation to set.
                Dim propertyName As String = m_Table.Columns(fieldIndex).ExtendedProperties.Item("PropertyName")
                If Not String.IsNullOrEmpty(propertyName) Then
                    If fieldIndex = 2 Then
                        ' Normalizes boundary values to the combo key, e.g. "MassFlowRate" becomes
                        ' "MassFlow"; other values pass unchanged.
                        If value.ToString.StartsWith("Mass") Then
                            value = "MassFlow"
                        End If
                    End If
                    uo.SetPropertyValue(propertyName, value)
                End If
            End If
            ' A cleared cell writes -32767 through the same property instead of a null.
            If IsDBNull(value) Then
                Dim uo As FlarenetFramework.UnitOperationBase = Me.m_DictionaryUOs(dataTableIndex)
                Dim propertyName As String = m_Table.Columns(fieldIndex).ExtendedProperties.Item("PropertyName")
                If Not String.IsNullOrEmpty(propertyName) Then
                    uo.SetPropertyValue(propertyName, -32767)
                End If
            End If
        End If
    End Sub

    Private Sub BoundaryConditionChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        ' The combo editor's DataContext is the grid DataRecord of the row being edited.
        Dim row As Infragistics.Windows.DataPresenter.DataRecord = CType(CType(e.OriginalSource, Infragistics.Windows.Editors.XamComboEditor).DataContext, Infragistics.Windows.DataPresenter.DataRecord)
        Dim selectedItem = CType(e.NewValue, Infragistics.Windows.Editors.ComboBoxDataItem)
        If selectedItem IsNot Nothing Then
            ' Writes the item's key, such as "Pressure", not its display text.
            Dim key As Object = selectedItem.Value.ToString
            Dim dataTableIndex As Integer = row.DataItemIndex
            If dataTableIndex <> -1 Then
                Dim uo As FlarenetFramework.UnitOperationBase = Me.m_DictionaryUOs(dataTableIndex)
                ' Always column 2, the boundary column, so a combo selection is written
                ' immediately without waiting for edit mode to end.
                Dim propertyName As String = m_Table.Columns(2).ExtendedProperties.Item("PropertyName")
                If Not String.IsNullOrEmpty(propertyName) Then
                    uo.SetPropertyValue(propertyName, key)
                End If
            End If
        End If
    End Sub

#End Region

End Class
