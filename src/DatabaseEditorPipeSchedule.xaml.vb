' Edits the pipe schedule database tables for two steel materials in an Infragistics grid.
' OnInitialized wires the grid and button events, then RefreshData loads scheduleDataSet from
' PipeDataService, converts lengths to inches when preferences are imperial, puts the unit into
' the column captions, and binds the table chosen in the material combo. The edit handlers allow
' changes only on rows whose Changable value is -1 and validate the length columns; Add inserts
' such a row. OK optionally checks a password, converts lengths back to millimetres, saves the
' shared dataset, then converts again for display.
Imports System.Resources
Imports System.Windows
Imports System.Windows.Controls
Imports Infragistics.Windows
Imports Infragistics.Windows.Controls
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.DataPresenter.Events
Imports Infragistics.Windows.Editors
Imports Infragistics.Windows.Utilities
Imports FlarenetFramework
Imports FnetResources
Imports DataServices

Public Class PipeScheduleDatabaseEditor

    ''' <summary>
    ''' Table 0 is shown for combo index 0 and table 1 otherwise. Grid edits go straight into these
    ''' tables, and the same instance is saved on OK. Columns 3 and 4 hold display-unit values
    ''' except briefly during a save.
    ''' </summary>
    Dim scheduleDataSet As DataSet

#Region "Initialize"

    Protected Overrides Sub OnInitialized(ByVal e As System.EventArgs)
        MyBase.OnInitialized(e)

        ' Runs each time the grid builds a field layout for a newly bound table, so CustomizeGrid
        ' is applied after every rebinding.
        AddHandler UC.xamDataGrid1.FieldLayoutInitialized, AddressOf Me.InitializeGrid

        ' Add handler for 'SelectedItemsChanged'.
        UC.xamDataGrid1.AddHandler(XamDataGrid.SelectedItemsChangedEvent, New RoutedEventHandler(AddressOf Me.xamDataGrid1_SelectedItemsChanged), True)

        ' Add handler for starting edit mode
        ' wait to disable textbox entry until properties are updated.
        UC.xamDataGrid1.AddHandler(XamDataGrid.EditModeStartingEvent, New RoutedEventHandler(AddressOf Me.xamDataGrid1_EditModeStarting), True)
        ' The True argument registers the handlers even for events the grid has already marked
        ' handled, so selection tracking, edit blocking and validation still run.
        UC.xamDataGrid1.AddHandler(XamDataGrid.EditModeEndingEvent, New RoutedEventHandler(AddressOf Me.xamDataGrid1_EditModeEnding), True)


        ' Add handler for 'UltraButtonAdd'.
        UC.Add.AddHandler(Button.ClickEvent, New RoutedEventHandler(AddressOf Me.UltraButtonAdd_Click))

        ' Add handler for 'UltraButtonOK'.
        UC.OK.AddHandler(Button.ClickEvent, New RoutedEventHandler(AddressOf Me.UltraButtonOK_Click), True)

        ' Add handler for 'MaterialCombo'.
        UC.MaterialComboBox.AddHandler(ComboBox.SelectionChangedEvent, New RoutedEventHandler(AddressOf Me.UltraComboEditorMaterial_SelectionChanged), True)

        ' Add handler for 'PrintAll'.
        UC.PrintAll.AddHandler(Button.ClickEvent, New RoutedEventHandler(AddressOf UltraButtonPringAll_Click), True)

        ' With True, the combo is filled and its selection binds the grid, so no direct
        ' SetDataGridSource call is needed here.
        RefreshData(True)

    End Sub

    'This is a public method to allow other UC's to interface with this control
    Sub RefreshData(ByVal bInit As Boolean)
        ' Replaces the shared dataset with the one returned by the service, so edits not saved
        ' before a refresh are no longer shown.
        scheduleDataSet = PipeDataService.GetScheduleDataset()

        ' Unbinds the grid from the previous dataset; it is rebound through the combo selection or
        ' SetDataGridSource once conversion and renaming are done.
        UC.xamDataGrid1.DataSource = Nothing
        ' Values from the service are treated as millimetres, so each load is converted exactly
        ' once here.
        ConvertToDisplayUnit()

        Dim UnitsCap As String = "(" & RetrieveCurrentSmallLengthUnit() & ")"
        ' Renaming changes the grid's field names to captions such as "Internal Diameter" plus
        ' "(inch)" on a second line, which is why the conversions, Add and validation address
        ' these columns by position rather than by name.
        scheduleDataSet.Tables(0).Columns("Internal_Diameter").ColumnName = FnetResources.Resources.Caption_Internal_Diameter & vbNewLine & UnitsCap
        scheduleDataSet.Tables(0).Columns("Wall_Thickness").ColumnName = FnetResources.Resources.Caption_Wall_Thickness & vbNewLine & UnitsCap
        scheduleDataSet.Tables(1).Columns("Internal_Diameter").ColumnName = FnetResources.Resources.Caption_Internal_Diameter & vbNewLine & UnitsCap
        scheduleDataSet.Tables(1).Columns("Wall_Thickness").ColumnName = FnetResources.Resources.Caption_Wall_Thickness & vbNewLine & UnitsCap

        If bInit Then
            UC.txtMaterial.Visibility = Visibility.Visible
            UC.MaterialComboBox.Visibility = Visibility.Visible

            'Set default datasource to Carbon Steel table
            Dim SteelMaterials As String() = New String() {FnetResources.Resources.Material_Carbon_Steel, FnetResources.Resources.Material_Stainless_Steel}
            ' The array order must match the table order, because SetDataGridSource maps position
            ' 0 to Tables(0) and any other position to Tables(1).
            UC.MaterialComboBox.ItemsSource = SteelMaterials
            UC.MaterialComboBox.SelectedIndex = 0 'setting this property will automatically trigger SelectionChangeEvent

        Else
            ' The combo keeps its selection, so the grid binds the same material's table in the
            ' newly loaded dataset.
            SetDataGridSource()
        End If
    End Sub

    Private Sub InitializeGrid(ByVal sender As Object, ByVal e As FieldLayoutInitializedEventArgs)
        CustomizeGrid(e.FieldLayout)
    End Sub

    Private Sub CustomizeGrid(ByVal fieldLayout As FieldLayout)
        ' The bound table must have columns named Nominal, id and Changable for the lookups below.
        If UC.xamDataGrid1.FieldLayouts.Count > 0 Then


            ' Set the field settings.
            fieldLayout.FieldSettings.CellClickAction = CellClickAction.EnterEditModeIfAllowed
            '' Set the field settings.
            fieldLayout.FieldSettings.LabelHeight = 40
            UC.xamDataGrid1.FieldSettings.LabelTextAlignment = TextAlignment.Center
            '' Set the fixed field locations and behavior.
            fieldLayout.Fields("Nominal").FixedLocation = FixedFieldLocation.FixedToNearEdge
            UC.xamDataGrid1.FieldLayoutSettings.FixedFieldUIType = FixedFieldUIType.None

            Dim field As Field
            '' Set the field settings.
            For Each field In fieldLayout.Fields
                field.PerformAutoSize()
                field.HorizontalContentAlignment = HorizontalAlignment.Left
            Next
            ' Hidden fields still stay in each record, so the Changable checks in the edit and
            ' selection handlers can read them.
            fieldLayout.Fields("id").Visibility = Visibility.Collapsed
            fieldLayout.Fields("Changable").Visibility = Visibility.Collapsed

        End If
    End Sub

#End Region


#Region "Grid Events Program"

    Private Sub xamDataGrid1_SelectedItemsChanged(ByVal sender As Object, ByVal e As SelectedItemsChangedEventArgs)

        Dim selectedItems As DataPresenterBase.SelectedItemHolder = UC.xamDataGrid1.SelectedItems
        ' Delete is enabled only for user rows (Changable = -1), judged from the first selected
        ' record, or else from the record of the first selected cell.
        If selectedItems.Records.Count > 0 Then
            ' NO CELL ENABLED
            Dim record As DataRecord = selectedItems.Records(0)
            If record.Cells("Changable").Value = -1 Then
                UC.Delete.IsEnabled = True
            Else
                UC.Delete.IsEnabled = False
            End If

        ElseIf selectedItems.Count > 0 Then
            ' CELL ENABLED
            Dim cell As Cell = TryCast(selectedItems.FirstOrDefault(), Cell)
            If (cell IsNot Nothing) Then

                Dim record As DataRecord = cell.Record
                If record.Cells("Changable").Value = -1 Then
                    UC.Delete.IsEnabled = True

                    ' Adds the cell's record to the selected records, so the row itself is part of
                    ' the selection, not just the cell.
                    selectedItems.Records.Add(record)

                Else
                    UC.Delete.IsEnabled = False
                End If
            Else

                UC.Delete.IsEnabled = False
            End If
        Else
            UC.Delete.IsEnabled = False
        End If

    End Sub
    Private Sub xamDataGrid1_EditModeStarting(ByVal sender As Object, ByVal e As EditModeStartingEventArgs)
        ' Combo cells are blocked only when Changable is 0, while other cells are editable only
        ' when it is -1; a value such as 1 would allow combo edits but block text edits.
        If CellValuePresenter.FromRecordAndField(e.Cell.Record, e.Cell.Field).Editor.[GetType]().Equals(GetType(XamComboEditor)) Then
            ' if a combo editor check if we can edit the cell if the record is changeable
            If e.Cell.Record.Cells("Changable").Value = 0 Then
                e.Cancel = True
            End If
        Else

            'this M code make the cell readonly.
            If e.Cell.Record.Cells("Changable").Value = -1 Then
                e.Cancel = False
            Else
                e.Cancel = True
            End If

        End If

    End Sub

    Private Sub UltraButtonAdd_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim unit As Common.en_Units = FlarenetApplication.Instance.GetPreferences().Units
        ' The row is created from the currently bound table, so it is added to the material
        ' selected in the combo.
        Dim NewRow As DataRow = DirectCast(UC.xamDataGrid1.DataSource, DataView).Table.NewRow()


        ' The new row goes into the bound DataTable, so it is saved with scheduleDataSet on OK. Changable
        ' = -1 marks it as a user row that can be edited and deleted.
        NewRow(1) = "12 inch"
        NewRow(2) = "User"
        If (isBritish(unit)) Then
            ' Lengths are stored in display units while editing: 304.8 mm times 1/25.4 gives 12,
            ' matching the "12 inch" label in imperial mode.
            NewRow(3) = 304.8 * mm2inch
        Else
            NewRow(3) = 304.8
        End If

        NewRow(4) = 0.0
        NewRow(5) = -1
        NewRow(6) = "British"

        DirectCast(UC.xamDataGrid1.DataSource, DataView).Table.Rows.Add(NewRow)

        ''To Highlight the newly added row, wherever sorting puts it
        Dim newRecord As Record = UC.xamDataGrid1.Records.OfType(Of DataRecord)().FirstOrDefault(Function(r) CType(r.DataItem, DataRowView).Row Is NewRow)
        UC.xamDataGrid1.ActiveRecord = newRecord
        UC.xamDataGrid1.SelectedItems.Records.Clear()
        UC.xamDataGrid1.SelectedItems.Records.Add(newRecord)


        UC.xamDataGrid1.UpdateLayout()


    End Sub

    Private Sub UltraButtonOK_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The prompt appears only when AccessPassword is configured. Cancelling or a wrong
        ' password returns before any conversion, so the grid values stay in display units.
        If FlarenetFramework.XmlUtility.GetAppConfigurationValue("AccessPassword").Length > 0 Then

            Dim passwordPopup As ConfirmPassword = New ConfirmPassword()
            passwordPopup.ShowInTaskbar = False
            If passwordPopup.ShowDialog() <> True Then
                Return
            Else
                If Not XmlUtility.VerifyPassword(passwordPopup.Password) Then
                    System.Windows.Forms.MessageBox.Show(ResourcesMessage.Message_Confirm_PSW_Failed & vbNewLine & ResourcesMessage.Message_Update_DB_Failed, String.Empty, System.Windows.Forms.MessageBoxButtons.OK)
                    Return
                End If
            End If
        End If

        ' The order matters: convert to millimetres, save, then convert back. Skipping the
        ' first step would store inch values, and skipping the last would leave the grid
        ' showing millimetres under an inch caption, so it runs even when the save fails.
        Try
            ConvertToDatabaseUnit()
            Try
                PipeDataService.UpdateSchedule(scheduleDataSet)
            Finally
                ConvertToDisplayUnit()
            End Try

            ' Reached only when UpdateSchedule did not throw; an exception skips the case refresh
            ' and the success message and goes to the Catch.
            If FlarenetApplication.Instance.IsCaseExists = True Then
                FlarenetApplication.Instance.CurrentCase.PipeSizes.UpdatePipeSizes()
            End If

            System.Windows.Forms.MessageBox.Show(ResourcesMessage.Message_Update_Database_Success)

        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ResourcesMessage.Message_Update_DB_Failed & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Also fires when RefreshData sets SelectedIndex, which is how the initial binding happens.
    ''' </summary>
    Private Sub UltraComboEditorMaterial_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
        SetDataGridSource()
    End Sub

    Private Sub SetDataGridSource()

        ' Index 0 binds table 0. Every other index, including -1 when nothing is selected, binds
        ' table 1.
        If UC.MaterialComboBox.SelectedIndex = 0 Then
            'Set datasource to Carbon Steel table
            UC.xamDataGrid1.DataSource = scheduleDataSet.Tables(0).DefaultView
        Else
            UC.xamDataGrid1.DataSource = scheduleDataSet.Tables(1).DefaultView
        End If

    End Sub
    Private Sub UltraButtonPringAll_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' A new print form is created on each click and given the "PipeSchedule" key.
        Dim frm As New FormPrint
        frm.PrintDatabase("PipeSchedule")
    End Sub

    Private Function RetrieveCurrentSmallLengthUnit() As String
        Dim cur_unit As String

        ' Metric and NonStandardMetric give "mm". Every other unit gives "inch".
        Select Case FlarenetApplication.Instance.GetPreferences().Units
            Case Common.en_Units.Metric, Common.en_Units.NonStandardMetric
                cur_unit = "mm"
            Case Else
                cur_unit = "inch"
        End Select

        Return cur_unit
    End Function


    Private Sub ConvertToDisplayUnit()
        Dim unit As Common.en_Units = FlarenetApplication.Instance.GetPreferences().Units

        ' Converts only for Imperial and NonStandardImperial; for metric units the millimetre
        ' values are shown unchanged.
        If (isBritish(unit)) Then
            ConvertMetric2BritishUnit()
        End If
    End Sub

    Private Sub ConvertToDatabaseUnit()

        Dim unit As Common.en_Units = FlarenetApplication.Instance.GetPreferences().Units

        If (isBritish(unit)) Then
            ConvertBritish2MetricUnit()
        End If

    End Sub

    ''' <summary>
    ''' Scales columns 3 and 4 of every row in both tables, whichever material is on screen, so both
    ''' stay in the same unit for the save.
    ''' </summary>
    Private Sub ConvertMetric2BritishUnit()
        Dim dTemp As Double
        Dim i As Integer
        For i = 0 To 1
            Dim RData As DataTable = scheduleDataSet.Tables(i)
            For Each Row As DataRow In RData.Rows
                ' A deleted row's current values cannot be read, and DataRow throws if they are,
                ' so such rows are skipped. They are still sent to the update as deletions.
                If Row.RowState = DataRowState.Deleted Then Continue For
                For index As Integer = 3 To 4
                    dTemp = Row(index) * mm2inch()
                    Row(index) = dTemp
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Reverses ConvertMetric2BritishUnit over the same rows and columns: 12 inch times 25.4 gives
    ''' 304.8 mm.
    ''' </summary>
    Private Sub ConvertBritish2MetricUnit()
        Dim dTemp As Double
        For i = 0 To 1
            Dim RData As DataTable = scheduleDataSet.Tables(i)
            For Each Row As DataRow In RData.Rows
                If Row.RowState = DataRowState.Deleted Then Continue For
                For index As Integer = 3 To 4
                    dTemp = Row(index) * inch2mm()
                    Row(index) = dTemp
                Next
            Next
        Next
    End Sub

    Private Function mm2inch() As Double
        ' Returns the multiplier, not a converted value: 25.4 mm times 1/25.4 gives 1 inch.
        Return 1 / 25.4 ' 1 -> 25.4mm
    End Function

    Private Function inch2mm() As Double
        Return 25.4
    End Function
    Private Function isBritish(ByVal unit As Common.en_Units) As Boolean
        If unit = Common.en_Units.Imperial Or unit = Common.en_Units.NonStandardImperial Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub xamDataGrid1_EditModeEnding(ByVal sender As Object, ByVal e As EditModeEndingEventArgs)

        ' Skips validation for records with no data item, such as a template add row, and when the
        ' grid has no active cell.
        If e.Cell.Record.DataItemIndex <> -1 Then

            Dim index As Integer = e.Cell.Field.Index

            If UC.xamDataGrid1.ActiveCell Is Nothing Then
                Return
            End If

            Dim Cell As Cell = e.Cell
            Dim value As String
            value = String.Empty
            If Not e.Editor.Value Is Nothing Then
                value = e.Editor.Value.ToString()
            End If

            ' A blank or whitespace entry is rejected in every column, so the cell keeps its
            ' previous value.
            If String.IsNullOrWhiteSpace(value) Then
                e.AcceptChanges = False
            Else
                ' Column 3 must parse and be greater than zero, while column 4 must parse and may
                ' be zero: "0" is rejected in column 3 but accepted in column 4, and "abc" is
                ' rejected in both.
                If index = 3 Then
                    Dim result As Double
                    If Not (Double.TryParse(value.Trim, result)) Then
                        e.AcceptChanges = False
                        Exit Sub
                    End If

                    ' Uses the same parsing as the TryParse above, so after that check this call
                    ' cannot fail on format.
                    If Double.Parse(value.Trim) <= 0 Then
                        e.AcceptChanges = False
                    End If
                ElseIf index = 4 Then
                    Dim result As Double
                    If Not (Double.TryParse(value.Trim, result)) Then
                        e.AcceptChanges = False
                        Exit Sub
                    End If

                    If Double.Parse(value.Trim) < 0 Then
                        e.AcceptChanges = False
                    End If
                Else
                    ' Any non-blank value in the other columns is accepted as typed, without
                    ' conversion or range checks.
                    e.AcceptChanges = True
                End If
            End If

        End If

    End Sub

#End Region

End Class
