''' <summary>
''' Edits a table of pipe fittings in UC.xamDataGrid1 and hands the changed DataSet to
''' FittingsDataService on OK. OnInitialized first wires the grid and button handlers and then loads
''' the data, so the field layout built from the new DataSource is customized when it appears. The
''' hidden Changable column drives what the user may do. Rows holding -1 can be deleted and edited
''' in any cell. Rows holding 0 cannot be edited at all. Rows with any other value can be edited
''' only in combo-editor cells. Add creates a -1 row and selects it. OK can require a password
''' before saving.
''' </summary>
Public Class FittingsDatabaseEditor

    ''' <summary>
    ''' RefreshData replaces this table, and Add and OK work on whichever instance is current, so a
    ''' refresh drops any unsaved changes.
    ''' </summary>
    Dim fittingTable As System.Data.DataTable

    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub OnInitialized(ByVal e As System.EventArgs)
        MyBase.OnInitialized(e)

        ' This handler must be attached before RefreshData sets DataSource, or the first layout
        ' would not get CustomizeGrid.
        AddHandler Me.UC.xamDataGrid1.FieldLayoutInitialized, AddressOf InitializeGrid
        ' Passing True makes these handlers run even when the grid has already marked the routed
        ' event handled.
        Me.UC.xamDataGrid1.AddHandler(Infragistics.Windows.DataPresenter.DataPresenterBase.SelectedItemsChangedEvent, New System.Windows.RoutedEventHandler(AddressOf xamDataGrid1_SelectedItemsChanged), True)
        Me.UC.xamDataGrid1.AddHandler(Infragistics.Windows.DataPresenter.DataPresenterBase.EditModeStartingEvent, New System.Windows.RoutedEventHandler(AddressOf xamDataGrid1_EditModeStarting), True)

        ' Add passes False, unlike OK and PrintAll, so it does not run if an earlier handler
        ' marked the click handled.
        Me.UC.Add.AddHandler(System.Windows.Controls.Primitives.ButtonBase.ClickEvent, New System.Windows.RoutedEventHandler(AddressOf UltraButtonAdd_Click), False)
        Me.UC.OK.AddHandler(System.Windows.Controls.Primitives.ButtonBase.ClickEvent, New System.Windows.RoutedEventHandler(AddressOf UltraButtonOK_Click), True)
        Me.UC.PrintAll.AddHandler(System.Windows.Controls.Primitives.ButtonBase.ClickEvent, New System.Windows.RoutedEventHandler(AddressOf UltraButtonPringAll_Click), True)
        RefreshData()
    End Sub

    Public Sub RefreshData()
        fittingTable = DataServices.FittingsDataService.GetFittingTable()
        ' Columns.Item returns Nothing for an unknown name, so a table lacking any of these four
        ' columns makes that caption assignment throw.
        fittingTable.Columns.Item("Description").Caption = FnetResources.Resources.Caption_Fitting_Description
        fittingTable.Columns.Item("Offset").Caption = FnetResources.Resources.Caption_Fitting_Offset
        fittingTable.Columns.Item("Multiply").Caption = FnetResources.Resources.Caption_Fitting_Multiply
        fittingTable.Columns.Item("Reference").Caption = FnetResources.Resources.Caption_Fitting_Reference

        ' The grid binds to the table's DefaultView, so rows added to fittingTable by Add show up
        ' without rebinding.
        Me.UC.xamDataGrid1.DataSource = fittingTable.DefaultView
    End Sub

    Private Sub InitializeGrid(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.FieldLayoutInitializedEventArgs)
        CustomizeGrid(e.FieldLayout)
    End Sub

    Private Sub CustomizeGrid(ByVal fieldLayout As Infragistics.Windows.DataPresenter.FieldLayout)
        ' Customization is skipped while the grid has no field layouts.
        If Me.UC.xamDataGrid1.FieldLayouts.Count > 0 Then

            fieldLayout.FieldSettings.CellClickAction = Infragistics.Windows.DataPresenter.CellClickAction.EditCell
            fieldLayout.FieldSettings.LabelHeight = 40.0
            Me.UC.xamDataGrid1.FieldSettings.LabelTextAlignment = System.Windows.TextAlignment.Center
            ' Pinning Description keeps it visible during horizontal scrolling, and hiding the
            ' fixed-field UI stops users from unpinning it.
            fieldLayout.Fields.Item("Description").FixedLocation = Infragistics.Windows.DataPresenter.FixedFieldLocation.FixedToNearEdge
            Me.UC.xamDataGrid1.FieldLayoutSettings.FixedFieldUIType = Infragistics.Windows.DataPresenter.FixedFieldUIType.None

            For Each field As Infragistics.Windows.DataPresenter.Field In fieldLayout.Fields
                ' Sizing covers all records, including any not currently on screen.
                field.PerformAutoSize(Infragistics.Windows.DataPresenter.FieldAutoSizeOptions.All, Infragistics.Windows.DataPresenter.FieldAutoSizeScope.AllRecords)
                field.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Left
            Next

            ' The columns are only hidden, so the handlers can still read Changable through
            ' record.Cells.
            fieldLayout.Fields.Item("id").Visibility = System.Windows.Visibility.Collapsed
            fieldLayout.Fields.Item("Changable").Visibility = System.Windows.Visibility.Collapsed

        End If
    End Sub

    Private Sub xamDataGrid1_SelectedItemsChanged(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.SelectedItemsChangedEventArgs)
        Dim selectedItems As Infragistics.Windows.DataPresenter.DataPresenterBase.SelectedItemHolder = Me.UC.xamDataGrid1.SelectedItems

        If selectedItems.Records.Count > 0 Then
            ' Only the first selected record decides, so selecting a -1 record followed by a 0
            ' record still enables Delete.
            Dim record As Infragistics.Windows.DataPresenter.DataRecord = CType(selectedItems.Records.Item(0), Infragistics.Windows.DataPresenter.DataRecord)
            ' Changable = -1 marks a fitting the user added, which is the only kind that may be deleted.
            If record.Cells.Item("Changable").Value = -1 Then
                Me.UC.Delete.IsEnabled = True
            Else
                Me.UC.Delete.IsEnabled = False
            End If
        ElseIf selectedItems.Count > 0 Then
            Dim cell As Infragistics.Windows.DataPresenter.Cell = TryCast(selectedItems.FirstOrDefault, Infragistics.Windows.DataPresenter.Cell)
            If cell IsNot Nothing Then
                Dim record As Infragistics.Windows.DataPresenter.DataRecord = cell.Record
                If record.Cells.Item("Changable").Value = -1 Then
                    Me.UC.Delete.IsEnabled = True
                    ' The cell's record is added to the selection as well, so the record itself is
                    ' selected and not just one of its cells.
                    selectedItems.Records.Add(record)
                Else
                    Me.UC.Delete.IsEnabled = False
                End If
            Else
                Me.UC.Delete.IsEnabled = False
            End If
        Else
            Me.UC.Delete.IsEnabled = False
        End If
    End Sub

    Private Sub xamDataGrid1_EditModeStarting(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.EditModeStartingEventArgs)
        ' Get the ValuePresenter for the Cell that is about to enter edit mode.
        Dim valuePresenter As Infragistics.Windows.Editors.ValuePresenter
        valuePresenter = Infragistics.Windows.DataPresenter.CellValuePresenter.FromRecordAndField(e.Cell.Record, e.Cell.Field)

        Dim editor As Infragistics.Windows.Editors.ValueEditor
        editor = valuePresenter.Editor


        ' The exact type is compared, so an editor subclassed from XamComboEditor takes the
        ' non-combo branch.
        If editor.GetType().Equals(GetType(Infragistics.Windows.Editors.XamComboEditor)) Then
            ' The editor being used in the grid is an editor of Type XamComboEditor
            If e.Cell.Record.Cells.Item("Changable").Value = 0 Then
                e.Cancel = True
            End If
        Else
            If e.Cell.Record.Cells.Item("Changable").Value = -1 Then
                e.Cancel = False
            Else
                e.Cancel = True
            End If
        End If
    End Sub

    Private Sub UltraButtonAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' NewRow follows the table's schema, but the row belongs to no collection until Rows.Add.
        Dim objrow As System.Data.DataRow = fittingTable.NewRow
        objrow("Description") = FnetResources.Resources.New_Fitting_Name
        objrow("Offset") = 1
        objrow("Multiply") = 0
        objrow("Reference") = FnetResources.Resources.New_Fitting_Reference
        objrow("Changable") = -1
        ' Rows.Add gives the row the Added state in the DataSet that OK passes on.
        fittingTable.Rows.Add(objrow)

        ' The grid record of the row just added, wherever sorting puts it. Selecting it lets the
        ' selection handler enable Delete.
        Dim record As Infragistics.Windows.DataPresenter.Record = Me.UC.xamDataGrid1.Records.OfType(Of Infragistics.Windows.DataPresenter.DataRecord)().FirstOrDefault(Function(r) CType(r.DataItem, System.Data.DataRowView).Row Is objrow)
        Me.UC.xamDataGrid1.ActiveRecord = record
        ' The selection is cleared first, so only the new record ends up selected.
        Me.UC.xamDataGrid1.SelectedItems.Records.Clear()
        Me.UC.xamDataGrid1.SelectedItems.Records.Add(record)

        ' UpdateLayout forces a layout pass, so the new record is shown and selected straight
        ' away.
        Me.UC.xamDataGrid1.UpdateLayout()
    End Sub

    Private Sub UltraButtonOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' The password check runs only when AccessPassword in the configuration is non-empty.
        If FlarenetFramework.XmlUtility.GetAppConfigurationValue("AccessPassword").Length > 0 Then
            Dim cfp As ConfirmPassword = New ConfirmPassword
            cfp.ShowInTaskbar = False

            If cfp.ShowDialog() <> True Then
                Return
            Else
                ' If verification fails, a combined failure message is shown and nothing is saved.
                If FlarenetFramework.XmlUtility.VerifyPassword(cfp.Password) = False Then
                    System.Windows.Forms.MessageBox.Show(FnetResources.ResourcesMessage.Message_Confirm_PSW_Failed & vbCrLf & FnetResources.ResourcesMessage.Message_Update_DB_Failed, String.Empty, System.Windows.Forms.MessageBoxButtons.OK)
                    Return
                End If
            End If
        End If

        ' The whole DataSet that owns fittingTable is passed for saving, including adds, edits and
        ' deletes.
        DataServices.FittingsDataService.UpdateFitting(fittingTable.DataSet)
        ' The success message appears only after UpdateFitting returns; if it throws, no message
        ' is shown here.
        System.Windows.Forms.MessageBox.Show(FnetResources.ResourcesMessage.Message_Update_Database_Success)
    End Sub

    Private Sub UltraButtonPringAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim form As FormPrint = New FormPrint()
        ' PrintDatabase is given the name "PipeFitting" and none of this editor's in-memory rows.
        form.PrintDatabase("PipeFitting")
    End Sub
End Class
