Imports System.Data
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports FlarenetFramework
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.DataPresenter.Events
Imports Infragistics.Windows.Editors
Imports DataServices
Imports FnetResources
Imports Infragistics.Windows.Selection

''' <summary>
''' Interaction logic for DatabaseEditorComponent.xaml
''' </summary>
Partial Public Class ComponentDataBaseEditor
    Inherits UserControl
   
    ''' <summary>
    ''' Table 0 holds components and table 1 their properties; the handlers below address both by
    ''' index and by these column names.
    ''' </summary>
    Private componentDataSet As DataSet
    
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Routed event handler for OnInitialized
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnInitialized(ByVal e As EventArgs)

        ' Invoke the base class implementation.
        MyBase.OnInitialized(e)

        ' Attached before RefreshData binds the grid, so layouts created on binding are
        ' customised.
        AddHandler  UC.xamDataGrid1.FieldLayoutInitialized, _
          New System.EventHandler(Of Events.FieldLayoutInitializedEventArgs) _
                 (AddressOf InitializeGrid)

        ' The True argument makes these handlers run even when the grid has already marked the
        ' event handled.
        UC.xamDataGrid1.AddHandler(DataPresenterBase.SelectedItemsChangedEvent, _
            New RoutedEventHandler(AddressOf xamDataGrid1_SelectedItemsChanged), True)

        UC.xamDataGrid1.AddHandler(DataPresenterBase.EditModeStartingEvent, _
            New RoutedEventHandler(AddressOf xamDataGrid1_EditModeStarting), True)

        UC.xamDataGrid1.AddHandler(DataPresenterBase.EditModeEndingEvent, _
            New RoutedEventHandler(AddressOf xamDataGrid1_EditModeEnding), True)

        UC.Add.AddHandler(ButtonBase.ClickEvent, New RoutedEventHandler(AddressOf UltraButtonAdd_Click), False)
        UC.OK.AddHandler(ButtonBase.ClickEvent, New RoutedEventHandler(AddressOf UltraButtonOK_Click), True)
        UC.PrintAll.AddHandler(ButtonBase.ClickEvent, New RoutedEventHandler(AddressOf UltraButtonPringAll_Click), True)
        UC.Excel.Visibility = Visibility.Collapsed

        RefreshData()
    End Sub

    ''' <summary>
    ''' Replaces componentDataSet and the grid source, so any unsaved edits are dropped.
    ''' </summary>
    Public Sub RefreshData()

        componentDataSet = ComponentDataService.GetComponentDataset()

        ' Assigns compoenent and property data to the appropriate tables in the DataSet
        '  Assigns the DataSet to the UltraGrid DataSource

        componentDataSet.Tables(0).Columns("name").Caption = FnetResources.Resources.Caption_Component_Name
        componentDataSet.Tables(1).Columns("name").Caption = FnetResources.Resources.Caption_Property_Name

        UC.xamDataGrid1.DataSource = componentDataSet.Tables(0).DefaultView
    End Sub

    ''' <summary>
    ''' Used in OnInitialized to format the grid and set its appearance.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub InitializeGrid(ByVal sender As Object, ByVal e As FieldLayoutInitializedEventArgs)


        ' customize the appearance of the grid before anything is displayed.
        If (e.FieldLayout.Key = componentDataSet.Tables(0).TableName) Then
            ' The layout is matched by table name here, and the customise methods then replace its
            ' Key with 0 or 1.
            CustomizeParentFieldlayout(e.FieldLayout)
        ElseIf (e.FieldLayout.Key = componentDataSet.Tables(1).TableName) Then
            CustomizeSubFieldlayout(e.FieldLayout)
        End If
    End Sub

    Private Sub CustomizeParentFieldlayout(ByVal fieldLayout As FieldLayout)

        ' change the CellClickAction mode so that one click will cause a cell to be
        ' editable, and show it's dropdown arrow.
        fieldLayout.FieldSettings.CellClickAction = CellClickAction.EditAndSelectCell
        fieldLayout.FieldSettings.LabelHeight = 40

        UC.xamDataGrid1.FieldSettings.LabelTextAlignment = TextAlignment.Center
        fieldLayout.Fields("name").FixedLocation = FixedFieldLocation.FixedToNearEdge

        UC.xamDataGrid1.FieldLayoutSettings.FixedFieldUIType = FixedFieldUIType.None

        For Each field As Field In fieldLayout.Fields
            ' Sizes each field to fit every record, so the cost grows with the number of rows.
            field.PerformAutoSize(FieldAutoSizeOptions.All, FieldAutoSizeScope.AllRecords)

            field.HorizontalContentAlignment = HorizontalAlignment.Left
        Next

        ' Hidden but still read by the selection and edit handlers.
        fieldLayout.Fields("id").Visibility = Visibility.Collapsed
        fieldLayout.Fields("Changable").Visibility = Visibility.Collapsed

        ' set up the DropDown for the types of components
        Dim prov As ComboBoxItemsProvider
        ' New components default to "HC", which is in this list.
        prov = New ComboBoxItemsProvider
        prov.Items.Add("HC")
        prov.Items.Add("Misc")
        prov.Items.Add("Amine")
        prov.Items.Add("Alcohol")
        prov.Items.Add("Ketone")
        Dim typeEditorStyle As Style = New Style(GetType(XamComboEditor))
        Dim itemsProviderSetter As Setter = New Setter(XamComboEditor.ItemsProviderProperty, prov)
        typeEditorStyle.Setters.Add(itemsProviderSetter)
        fieldLayout.Fields("type").Settings.EditorStyle = typeEditorStyle

        ' The other handlers test Key = 0 to identify component records.
        fieldLayout.Key = 0

    End Sub

    Private Sub CustomizeSubFieldlayout(ByVal fieldLayout As FieldLayout)

        ' change the CellClickAction mode so that one click will cause a cell to be
        ' editable, and show it's dropdown arrow.
        fieldLayout.FieldSettings.CellClickAction = CellClickAction.EditAndSelectCell

        fieldLayout.FieldSettings.LabelHeight = 40

        UC.xamDataGrid1.FieldSettings.LabelTextAlignment = TextAlignment.Center
        fieldLayout.Fields("name").FixedLocation = FixedFieldLocation.FixedToNearEdge

        UC.xamDataGrid1.FieldLayoutSettings.FixedFieldUIType = FixedFieldUIType.None
        fieldLayout.Fields("component_id").Visibility = Visibility.Collapsed
        fieldLayout.Fields("property_id").Visibility = Visibility.Collapsed

        ' The other handlers test Key = 1 to identify property records.
        fieldLayout.Key = 1

    End Sub

    ''' <summary>
    ''' Delete is enabled only when the selected component, or the component owning the selected
    ''' property, has Changable = -1. Only the first selected record or item is examined.
    ''' </summary>
    Private Sub xamDataGrid1_SelectedItemsChanged(sender As Object, e As SelectedItemsChangedEventArgs)

        Dim selectedItems As DataPresenterBase.SelectedItemHolder = UC.xamDataGrid1.SelectedItems
        If selectedItems.Records.Count > 0 Then
            Dim record As DataRecord
            record = CType(selectedItems.Records.Item(0), DataRecord)

            Dim isReadOnly As Boolean = True

            If record.FieldLayout.Key = 0 AndAlso record.Cells("Changable").Value = -1 Then
                isReadOnly = False
            ElseIf record.FieldLayout.Key = 1 Then
                ' Finds the owning component by scanning top-level records for a matching id. If
                ' none matches, isReadOnly stays True.
                Dim componentRecords = CType(UC.xamDataGrid1.FieldLayouts(0).DataPresenter.Records, DataRecordCollection)
                For Each rec In componentRecords
                    If record.Cells("component_id").Value = rec.Cells("id").Value Then
                        If rec.Cells("Changable").Value = -1 Then
                            isReadOnly = False
                        End If
                        Exit For
                    End If
                Next
            End If

            If isReadOnly Then
                UC.Delete.IsEnabled = False
            Else
                UC.Delete.IsEnabled = True
            End If

        ElseIf selectedItems.Count() > 0 Then
            Dim cell As Cell
            cell = TryCast(selectedItems.FirstOrDefault, Cell)


            If cell IsNot Nothing Then

                Dim rd As DataRecord = cell.Record
                If rd.FieldLayout.Key = 0 Then
                    If rd.Cells("Changable").Value = -1 Then
                        UC.Delete.IsEnabled = True
                        ' Also selects the record that owns the clicked cell.
                        selectedItems.Records.Add(rd)
                    Else
                        UC.Delete.IsEnabled = False
                    End If

                ElseIf rd.FieldLayout.Key = 1 Then
                    Dim componentRecords = CType(UC.xamDataGrid1.FieldLayouts(0).DataPresenter.Records, DataRecordCollection)
                    For Each rec In componentRecords
                        If rd.Cells("component_id").Value = rec.Cells("id").Value Then
                            If rec.Cells("Changable").Value = -1 Then
                                UC.Delete.IsEnabled = True
                                selectedItems.Records.Add(rd)
                            Else
                                UC.Delete.IsEnabled = False

                            End If
                            Exit For

                        End If
                    Next
                End If
            Else
                UC.Delete.IsEnabled = False

            End If

        Else
            UC.Delete.IsEnabled = False
        End If


    End Sub

    ''' <summary>
    ''' Combo cells are blocked when Changable = 0. Other cells can be edited only on components
    ''' with Changable = -1 or their properties, and never in a property's name field.
    ''' </summary>
    Private Sub xamDataGrid1_EditModeStarting(sender As Object, e As EditModeStartingEventArgs)

        Dim valuePresenter As ValuePresenter = CellValuePresenter.FromRecordAndField(e.Cell.Record, e.Cell.Field)
        If valuePresenter.Editor.GetType.Equals(GetType(XamComboEditor)) Then

            If e.Cell.Record.Cells("Changable").Value = 0 Then
                e.Cancel = True
            End If
        Else

            If (((e.Cell.Record.FieldLayout.Key = 0 AndAlso e.Cell.Record.Cells("Changable").Value = -1)) Or _
        (e.Cell.Record.FieldLayout.Key = 1 AndAlso e.Cell.Record.ParentDataRecord.Cells("Changable").Value = -1)) Then

                If e.Cell.Record.FieldLayout.Key = 1 AndAlso e.Cell.Field.Name = "name" Then
                    e.Cancel = True
                End If
            Else

                e.Cancel = True

            End If
        End If

    End Sub

    Private Sub xamDataGrid1_EditModeEnding(sender As Object, e As EditModeEndingEventArgs)

        ' DataItemIndex -1 marks a record with no data item, which is skipped. Only the field at
        ' index 1 of component records is checked.
        If e.Cell.Record.DataItemIndex <> -1 AndAlso e.Cell.Record.FieldLayout.Key = 0 AndAlso e.Cell.Field.Index = 1 Then

            ' prevent modifications from being accepted that have an empty string as their 
            ' component name.
            If String.IsNullOrEmpty(e.Editor.Text) Then
                ' An empty name is rejected and the old value is kept.
                e.AcceptChanges = False
            Else

                Dim rows As DataRowCollection = componentDataSet.Tables(0).Rows

                ' check to see if the name is being set to the name of another
                ' existing component.
                Dim rowCount As Integer = rows.Count - 1
                ' Skips deleted rows and the edited record's own row, so the name is not
                ' compared with itself. The comparison is case-sensitive.
                Dim ownRow As DataRow = DirectCast(e.Cell.Record.DataItem, DataRowView).Row
                For i As Integer = 0 To rowCount
                    If rows(i).RowState <> DataRowState.Deleted AndAlso rows(i) IsNot ownRow Then
                        If rows(i).Item(1).ToString().Equals(e.Editor.Text) Then
                            e.AcceptChanges = False
                            Exit Sub
                        End If
                    End If
                Next


            End If
        End If

    End Sub

    Private Sub UltraButtonAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' create a new row in the components table
        Dim newRow As DataRow = componentDataSet.Tables(0).NewRow()
        ' Rows.Count is read before the new row is added. With 5 rows, the name is "New Comp(7)".
        ' The name is not checked against existing names.
        newRow(1) = "New Comp(" & _
                    (componentDataSet.Tables(0).Rows.Count + 1 + 1).ToString(System.Globalization.CultureInfo.InvariantCulture) & _
                    ")"
        newRow.Item("type") = "HC"
        newRow.Item("aspen_name") = " "
        newRow.Item("Changable") = -1
        componentDataSet.Tables(0).Rows.Add(newRow)

        ' get the index of the newly created component and 
        ' use it as the key to create the properties of 
        ' the component
        Dim component_id As Integer = CType(newRow.Item("id"), Integer)
        ' get the property table
        Dim propertyTable As DataTable = ComponentDataService.GetPropertyTable()

        ' Adds one property row per defined property, starting from its default value.
        For Each dr As DataRow In propertyTable.Rows
            newRow = componentDataSet.Tables(1).NewRow()
            newRow.Item("name") = dr.Item("name")
            newRow.Item("component_id") = component_id
            newRow.Item("property_id") = dr.Item("id")
            newRow.Item("value") = dr.Item("default_value")
            componentDataSet.Tables(1).Rows.Add(newRow)

        Next

        ' The record of the new component, wherever sorting puts it.
        Dim newRecord As Record = UC.xamDataGrid1.Records.OfType(Of DataRecord)().FirstOrDefault(Function(r) CInt(CType(r.DataItem, DataRowView)("id")) = component_id)
        UC.xamDataGrid1.ActiveRecord = newRecord
        UC.xamDataGrid1.SelectedItems.Records.Clear()
        UC.xamDataGrid1.SelectedItems.Records.Add(newRecord)
        UC.xamDataGrid1.UpdateLayout()

    End Sub

    Private Sub UltraButtonOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' push the returned dataset out to the DB.
        If XmlUtility.GetAppConfigurationValue("AccessPassword").Length > 0 Then
            Dim confirmPassword As ConfirmPassword = New ConfirmPassword()
            confirmPassword.ShowInTaskbar = False
            If Not confirmPassword.ShowDialog() Then
                Return
            End If

            If Not XmlUtility.VerifyPassword(confirmPassword.Password) Then
                System.Windows.Forms.MessageBox.Show(ResourcesMessage.Message_Confirm_PSW_Failed & vbCrLf & ResourcesMessage.Message_Update_DB_Failed, String.Empty, System.Windows.Forms.MessageBoxButtons.OK)
                Return
            End If
        End If

        ' Sends the whole dataset, including every pending add and edit.
        ComponentDataService.UpdateComponent(componentDataSet)

        System.Windows.Forms.MessageBox.Show(ResourcesMessage.Message_Update_Database_Success)


    End Sub

    Private Sub UltraButtonPringAll_Click(sender As Object, e As EventArgs)
        Dim printDb As FormPrint = New FormPrint()
        printDb.PrintDatabase("Component")
    End Sub

End Class
