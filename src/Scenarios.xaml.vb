' Shows every scenario as a row of an Infragistics XamDataGrid and writes cell edits back into the
' matching Scenario objects. The rows come from a DataTable returned by RetrieveData, whose
' "Scens" property maps a row index to its Scenario. On initialization the handlers are attached
' and GenerateGridColumns binds an empty copy of the table so the grid can build its field layout.
' The FieldLayoutInitialized handler then styles the fields and queues RefreshData, which loads
' the real rows when the dispatcher is idle. Edits are committed in the EditModeEnding handler,
' which validates and stores the value or toggles a source's Ignored flag, raising
' NodeUpdatedFromGrid for renames and for source changes on the current scenario. Double-clicking
' a record opens a modal ScenarioEditor, the key handler steers navigation and the start of
' editing, and an export handler writes the grid to a temporary Excel workbook and opens it.
Imports System
Imports System.IO
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports System.Threading
Imports System.Globalization
Imports System.Data
Imports FlarenetFramework
Imports FnetResources
Imports FlarenetInfrastructure
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.Editors
Imports Infragistics.Windows.DataPresenter.Events
Imports Infragistics.Windows
Imports Infragistics.Windows.DataPresenter.ExcelExporter
Imports Infragistics.Documents.Excel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Threading
''' <summary>
''' Displays the user interface to enter and edit key values for scenarios
''' </summary>
Partial Public Class Scenarios
       Inherits System.Windows.Controls.UserControl

       ''' <summary>
       ''' Raised after a grid edit renames any scenario, or toggles a source of the scenario that
       ''' is current in the current case; the sender is this control.
       ''' </summary>
       Public Event NodeUpdatedFromGrid(ByVal sender As Object)

	' Fields
       Private m_Table As DataTable
       ''' <summary>
       ''' Maps a record's DataItemIndex to its Scenario; it is replaced from the table's "Scens"
       ''' extended property on every load, so its keys follow the row positions of the table last
       ''' loaded.
       ''' </summary>
       Private m_DictionaryScens As Dictionary(Of Integer, Scenario)
       Dim bChanged As Boolean = False

	''' <summary>
	''' Initializes a new instance of the <see cref="Scenarios" /> class.
	''' </summary>
       Public Sub New()
           InitializeComponent()
       End Sub

       ''' <summary>
       ''' OnInitialized event for <see cref="Scenarios" /> class.
       ''' </summary>
       ''' <param name="e">The Event Arg parameter</param>
       Protected Overloads Overrides Sub OnInitialized(ByVal e As EventArgs)
           MyBase.OnInitialized(e)
           ' Attached before GenerateGridColumns binds the first source, so the layout created for
           ' that source reaches InitializeGrid.
           AddHandler xamDataGrid1.FieldLayoutInitialized, New EventHandler(Of Infragistics.Windows.DataPresenter.Events.FieldLayoutInitializedEventArgs)(AddressOf InitializeGrid)
           ' These routed handlers are registered with handledEventsToo set to True, so they still
           ' run when the grid or its editors have already marked the event handled.
           xamDataGrid1.AddHandler(ValueEditor.ValueChangedEvent, New RoutedPropertyChangedEventHandler(Of Object)(AddressOf OnValueChanged), True)
           xamDataGrid1.AddHandler(System.Windows.UIElement.MouseLeftButtonDownEvent, New MouseButtonEventHandler(AddressOf MouseLeftButtonDown), True)
           xamDataGrid1.AddHandler(DataPresenterBase.EditModeEndingEvent, New RoutedEventHandler(AddressOf XamDataGrid1_EditModeEnding), True)
           xamDataGrid1.AddHandler(System.Windows.Controls.Control.MouseDoubleClickEvent, New MouseButtonEventHandler(AddressOf OnRecordSelectorDoubleClick), True)
           GenerateGridColumns()
       End Sub

       ''' <summary>
       ''' Begin a InvokeAsynchronous callback that will execute when the calling thread is idle.
       ''' </summary>
       Public Sub RefreshData()
           ' Queued at ApplicationIdle, so the reload runs after pending layout and input work;
           ' callers return before the table is actually replaced.
           Dispatcher.BeginInvoke(New Action(AddressOf RefreshDataInternal), DispatcherPriority.ApplicationIdle)
       End Sub

       ''' <summary>
       ''' Reloads data from the DB 
       ''' </summary>
       Private Sub RefreshDataInternal()
           Dim retrieve As New RetrieveData()
           ' The table is replaced wholesale; the view the grid was bound to is dropped when the
           ' new one is bound below.
           m_Table = retrieve.GetNullableViewScenarioDataTable()
           m_DictionaryScens = CType(m_Table.ExtendedProperties("Scens"), Dictionary(Of Integer, Scenario))
           'Popular columns titles
           For Each col As DataColumn In m_Table.Columns
               ' The caption is looked up under "Column_" plus the raw column name; when the
               ' lookup returns the key itself (compared ignoring case) there is no resource, so
               ' the raw name is kept.
               Dim caption As String = FnetResources.ResourceHelper.GetString("Column_" & col.ColumnName)
               If String.Compare("Column_" & col.ColumnName, caption, True) = 0 Then
                   caption = col.ColumnName
               End If
               ' A column carrying a UnitType gets its unit string appended in parentheses, so
               ' "Pressure" would become "Pressure(" + unit + ")"; CustomizeGrid rebuilds flow
               ' column names in this exact form to find them, so both must change together.
               Dim strUnitType As String = m_Table.Columns(col.Ordinal).ExtendedProperties("UnitType")
               If Not (String.IsNullOrEmpty(strUnitType)) Then
                   caption &= "(" & XmlUtility.GetUnitString(strUnitType) & ")"
               End If
               ' Renaming the column makes the caption the field name the grid shows and the key
               ' that CustomizeGrid and the edit handler use for m_Table.Columns lookups.
               col.ColumnName = caption
           Next
           ' Clearing the source first makes the grid drop its current records before it binds the
           ' new view.
           xamDataGrid1.DataSource = Nothing
           xamDataGrid1.DataSource = m_Table.DefaultView
       End Sub
	''' <summary>
	''' Generates the grid columns.
	''' </summary>
       Private Sub GenerateGridColumns()
           ' This runs the same load and caption pass as RefreshDataInternal, so the field names
           ' defined here match the ones the later reload binds.
           Dim retrieve As New RetrieveData()
           m_Table = retrieve.GetNullableViewScenarioDataTable()
           m_DictionaryScens = CType(m_Table.ExtendedProperties("Scens"), Dictionary(Of Integer, Scenario))
           'Popular columns titles
           For Each col As DataColumn In m_Table.Columns
               Dim caption As String = FnetResources.ResourceHelper.GetString("Column_" & col.ColumnName)
               If String.Compare("Column_" & col.ColumnName, caption, True) = 0 Then
                   caption = col.ColumnName
               End If
               Dim strUnitType As String = m_Table.Columns(col.Ordinal).ExtendedProperties("UnitType")
               If Not (String.IsNullOrEmpty(strUnitType)) Then
                   caption &= "(" & XmlUtility.GetUnitString(strUnitType) & ")"
               End If
               col.ColumnName = caption
           Next
           'Clear data for defining layout.
           m_Table = m_Table.Clone()
           ' The clone keeps the renamed columns and their extended properties but no rows, so the
           ' grid builds its field layout from the schema alone; the rows arrive through the
           ' RefreshData queued by InitializeGrid.
           xamDataGrid1.DataSource = m_Table.DefaultView
       End Sub

       ''' <summary>
       ''' InitializeGrid event for <see cref="Scenarios" /> class.
       ''' </summary>
       ''' <param name="sender">The sender.</param>
       ''' <param name="aEvArg">The <see cref="FieldLayoutInitializedEventArgs"/> instance containing the event data.</param>
       Private Sub InitializeGrid(ByVal sender As Object, ByVal aEvArg As FieldLayoutInitializedEventArgs)
           ' Styling reads the column schema in m_Table, so it runs before the reload queued next
           ' replaces the table.
           CustomizeGrid(aEvArg.FieldLayout)
           'An insert in progress won't associate the new record to the datarecord,
           'calling refreshdata would crush the grid.
           RefreshData()
       End Sub

       ''' <summary>
       ''' Customizes the grid.
       ''' </summary>
       ''' <param name="fieldLayout">The field layout.</param>
       Private Sub CustomizeGrid(ByVal fieldLayout As FieldLayout)
           ' Nothing is configured until the grid has at least one field layout.
           If xamDataGrid1.FieldLayouts.Count > 0 Then
               'Define columns alignment
               xamDataGrid1.FieldSettings.LabelTextAlignment = System.Windows.TextAlignment.Center
               xamDataGrid1.FieldSettings.DataValueChangedNotificationsActive = True
               xamDataGrid1.FieldLayoutSettings.HighlightAlternateRecords = True
               xamDataGrid1.FieldLayoutSettings.RecordSelectorLocation = Infragistics.Windows.DataPresenter.RecordSelectorLocation.Default
               xamDataGrid1.FieldSettings.CellClickAction = Infragistics.Windows.DataPresenter.CellClickAction.EnterEditModeIfAllowed
               xamDataGrid1.FieldLayoutSettings.AllowClipboardOperations = Infragistics.Windows.DataPresenter.AllowClipboardOperations.Copy Or Infragistics.Windows.DataPresenter.AllowClipboardOperations.Paste
               ' Displayed values follow the thread culture, while keyboard input is switched to
               ' en-US.
               xamDataGrid1.Language = System.Windows.Markup.XmlLanguage.GetLanguage(Thread.CurrentThread.CurrentCulture.Name)
               System.Windows.Input.InputLanguageManager.Current.CurrentInputLanguage = CultureInfo.GetCultureInfo("en-US")
               xamDataGrid1.ViewSettings.Orientation = Orientation.Vertical
               fieldLayout.FieldSettings.LabelHeight = 60
               ' The first field stays pinned to the near edge while scrolling, and the fixing UI
               ' is hidden so users cannot change which fields are fixed.
               fieldLayout.Fields(0).FixedLocation = FixedFieldLocation.FixedToNearEdge
               xamDataGrid1.FieldLayoutSettings.FixedFieldUIType = FixedFieldUIType.None
               'Make readonly for edit operations
               fieldLayout.Fields(FnetResources.Resources.Column_NumberofActiveSources).Settings.AllowEdit = False
               'Add readonly columns
               Dim strField As String = String.Empty

               ' Each FlareTip unit op adds a mass-flow and a volume-flow column; the names built
               ' here must equal the captions from the load pass (resource text plus unit in
               ' parentheses) to find the fields, which are shown as read-only doubles.
               For Each tip As FlareTip In FlarenetApplication.Instance.GetUnitOps().OfType(Of FlareTip)()
                   strField = String.Format(FnetResources.Resources.Column_TotalFlowrate, tip.Name) + "(" + XmlUtility.GetUnitString("MassFlow") + ")"
                   fieldLayout.Fields(strField).Settings.AllowEdit = False
                   fieldLayout.Fields(strField).Settings.EditAsType = GetType(Double)
                   strField = String.Format(FnetResources.Resources.Column_VolumeFlow, tip.Name) + "(" + XmlUtility.GetUnitString("VolumeFlow") + ")"
                   fieldLayout.Fields(strField).Settings.AllowEdit = False
                   fieldLayout.Fields(strField).Settings.EditAsType = GetType(Double)
               Next

               fieldLayout.Fields(FnetResources.Resources.Column_name).Width = New FieldLength(150)
               'Fine tunnig format and decimals
               For Each field As Field In fieldLayout.Fields
                   Dim t As Type = Nothing
                   ' A ColumnType of 2 is edited as Double and 1 as Integer; any other column
                   ' keeps its default editor and gets no numeric style.
                   If m_Table.Columns(field.Name).ExtendedProperties("ColumnType") = 2 Then
                       t = GetType(Double)
                   ElseIf m_Table.Columns(field.Name).ExtendedProperties("ColumnType") = 1 Then
                       t = GetType(Integer)
                   Else
                       Continue For
                   End If
                   'Get format info 
                   Dim nStyle As New Style()
                   Dim formatSetter As New Setter()
                   ' The display format comes from XmlUtility for the "Scenario" group and the
                   ' column's DataKey.
                   Dim numberFormat As String = XmlUtility.GetFormat("Scenario", m_Table.Columns(field.Name).ExtendedProperties("DataKey"))
                   formatSetter.Property = XamNumericEditor.FormatProperty
                   formatSetter.Value = numberFormat
                   nStyle.Setters.Add(formatSetter)
                   Dim maskSetter As New Setter()
                   maskSetter.Property = XamMaskedEditor.MaskProperty
                   Dim nDec As Integer
                   ' The first character of the format is dropped and the rest is parsed as the
                   ' decimal count, so "f3" gives 3 and the mask "{double:-10.3}". CInt throws if
                   ' the rest is not a number.
                   If Not String.IsNullOrEmpty(numberFormat) AndAlso numberFormat.IndexOf("f") > -1 Then
                       nDec = CInt(numberFormat.Remove(0, 1))
                       maskSetter.Value = "{double:-10." & nDec & "}"
                   ElseIf Not String.IsNullOrEmpty(numberFormat) AndAlso numberFormat.IndexOf("e") > -1 Then
                       nDec = CInt(numberFormat.Remove(0, 1))
                       maskSetter.Value = "{double:-10." & nDec & "}"
                   Else
                       ' Any other format, including an empty one, is used as the mask unchanged.
                       maskSetter.Value = numberFormat
                   End If
                   nStyle.Setters.Add(maskSetter)
                   Dim promptSetter As New Setter()
                   promptSetter.Property = XamMaskedEditor.PromptCharProperty
                   promptSetter.Value = Chr(0)
                   nStyle.Setters.Add(promptSetter)
                   ' The style targets XamNumericEditor, matching the EditorType set below, so its
                   ' format, mask and prompt setters reach this field's editor.
                   nStyle.TargetType = GetType(XamNumericEditor)
                   field.Settings.EditAsType = t
                   field.Settings.EditorType = GetType(XamNumericEditor)
                   field.Settings.EditorStyle = nStyle
               Next
           End If
       End Sub

       Private Sub OnRecordSelectorDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
           ' Walks up from the clicked element to the enclosing DataRecordPresenter; a click
           ' outside any record finds none and does nothing.
           Dim element As DependencyObject = DirectCast(e.OriginalSource, DependencyObject)
           If element IsNot Nothing Then
               Dim pres As DataRecordPresenter = DirectCast(Utilities.GetAncestorFromType(element, GetType(DataRecordPresenter), True), DataRecordPresenter)
               ' this code will execute when you double click a RecordSelector on a DataRecordPresenter
               If pres IsNot Nothing AndAlso pres.Record IsNot Nothing AndAlso pres.Record.Index >= 0 AndAlso DirectCast(sender, XamDataGrid).ActiveRecord IsNot Nothing Then
                   ShowScenarioEditor()
                   ' The editor is modal, so this reload runs only after it closes and picks up
                   ' whatever it changed.
                   RefreshData()
               End If
           End If
       End Sub

	''' <summary>
	''' Mouses the left button down.
	''' </summary>
	''' <param name="sender">The sender.</param>
	''' <param name="e">The <see cref="MouseButtonEventArgs"/> instance containing the event data.</param>
	Private Sub MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
		' A left click on a check-editor cell flips its value at once, so a single click toggles
		' the box without first entering edit mode.
		If xamDataGrid1.ActiveCell IsNot Nothing AndAlso xamDataGrid1.ActiveCell.Field.EditorTypeResolved.Name = "XamCheckEditor" Then
			xamDataGrid1.ActiveCell.Value = Not Convert.ToBoolean(xamDataGrid1.ActiveCell.Value)
		End If
	End Sub

	''' <summary>
	''' Called when [value changed].
	''' </summary>
	''' <param name="sender">The sender.</param>
	''' <param name="e">The <see cref="RoutedPropertyChangedEventArgs{Object}"/> instance containing the event data.</param>
	Private Sub OnValueChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Object))
           ' Starting edit mode and then ending it with accepted changes on the editor that raised
           ' the change sends the new value through XamDataGrid1_EditModeEnding. Values changed
           ' outside edit mode, such as a toggled check box, are therefore validated and stored
           ' too.
           If CType(sender, XamDataGrid).ActiveCell IsNot Nothing AndAlso Not CType(sender, XamDataGrid).ActiveCell.IsInEditMode Then ' This ensures custom code is only performed in the user - initiated case  
               e.OriginalSource.StartEditMode()
               e.OriginalSource.EndEditMode(True, True)
           End If
       End Sub

	''' <summary>
	''' Edit mode ending event handler.
	''' </summary>
	''' <param name="sender">The object invoking the event handler.</param>
	''' <param name="e">The event args.</param>
	Private Sub XamDataGrid1_EditModeEnding(ByVal sender As Object, ByVal e As EditModeEndingEventArgs)
		' DataItemIndex is -1 for a record with no data row behind it, which has no Scenario; any
		' other value is the key into m_DictionaryScens.
		If e.Cell.Record.DataItemIndex <> -1 Then
               Dim scen As Scenario = m_DictionaryScens(e.Cell.Record.DataItemIndex)
               Dim dataKey As String = m_Table.Columns(e.Cell.Field.Name).ExtendedProperties("DataKey")
               ' Null values, DBNull values and columns without a DataKey are passed over, leaving
               ' the grid's own accept decision in place.
               If e.Editor.Value IsNot Nothing AndAlso Not String.IsNullOrEmpty(dataKey) AndAlso (Not e.Editor.Value.[GetType]().Equals(GetType(DBNull))) Then
                   Try

                       ' Source columns are named after their source, so the field name selects
                       ' the SourceData. The editor value becomes its Ignored flag without going
                       ' through Validate.
                       If String.Equals(dataKey, "Source") Then
                           Dim name As String = e.Cell.Field.Name
                           Dim srcData As SourceData = Nothing
                           For Each srcData In scen.SourceData
                               If String.Equals(srcData.SourceName, name) Then
                                   srcData.Ignored = CBool(e.Editor.Value)
                                   ' After the flag changes, the sources not ignored are counted
                                   ' and written to the cell at index 2 of the record; for
                                   ' example, three sources with one ignored give 2.
                                   Dim nActiveCount As Integer
                                   For Each source As SourceData In scen.SourceData
                                       If (Not source.Ignored) Then 'True means it is disabled
                                           nActiveCount += 1
                                       End If
                                   Next
                                   e.Cell.Record.Cells(2).Value = nActiveCount
                                   Exit For
                               End If

                           Next
                           ' A source toggle raises NodeUpdatedFromGrid only when the edited
                           ' scenario is the current scenario of the current case.
                           If String.Equals(FlarenetApplication.Instance.CurrentCase.ScenManager.CurrentScenario.Name, scen.Name) Then
                               RaiseEvent NodeUpdatedFromGrid(Me)
                           End If

                       Else
                           Dim value As Object = e.Editor.Value
                           ' Validate returns an empty string for an acceptable value; any other
                           ' result rejects the edit with no message shown.
                           If String.IsNullOrEmpty(scen.Validate(dataKey, value, 0)) Then
                               scen.SetPropertyValue(dataKey, value)
                               ' A rename raises NodeUpdatedFromGrid whichever scenario is edited.
                               If String.Equals(dataKey, FnetResources.Resources.Column_name) Then
                                   RaiseEvent NodeUpdatedFromGrid(Me)
                               End If
                               e.AcceptChanges = True
                           Else
                               e.AcceptChanges = False
                           End If
                       End If
                   Catch dataEx As Exceptions.DataInvalidException
                       ' A data error shows a localized message, and any other exception shows its
                       ' own text; both reject the edit.
                       MessageBox.Show(FnetResources.ResourcesMessage.Message_DataInvalid, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.[Error])
                       e.AcceptChanges = False
                   Catch ex As Exception
                       System.Windows.Forms.MessageBox.Show(ex.Message)
                       e.AcceptChanges = False
                   End Try
               End If
           End If
       End Sub


	''' <summary>
	''' Following code is for handling messed up rendering caused by layout settings.       
	''' </summary>
	''' <param name="sender">The sender.</param>
	''' <param name="e">The <see cref="ToolTipEventArgs"/> instance containing the event data.</param>
	Private Sub CVP_ToolTipOpening(ByVal sender As Object, ByVal e As ToolTipEventArgs)
		' Cancels a cell presenter's tooltip when its text is empty or only whitespace, so blank
		' tooltips never open.
		If sender.[GetType]().Equals(GetType(CellValuePresenter)) AndAlso sender IsNot Nothing Then
			Dim presenter As CellValuePresenter = CType(sender, CellValuePresenter)
			If String.IsNullOrEmpty(presenter.ToolTip.ToString().Trim()) Then
				e.Handled = True
			End If
		End If
	End Sub

	''' <summary>
	''' Shows the scenario editor.
	''' </summary>
	Private Sub ShowScenarioEditor()
		' The active record's DataItemIndex selects the Scenario, which is handed to the editor as
		' its single object.
		Dim active As Integer = CType(xamDataGrid1.ActiveRecord, DataRecord).DataItemIndex
		Dim objects As List(Of BaseObject) = New List(Of BaseObject)()
		objects.Add(m_DictionaryScens(active))
		Dim editorWindow As Window = New ScenarioEditor(objects)
		editorWindow.Title = "Scenario Editor"
		' The window is owned by the main window and centred on it; ShowDialog blocks until it
		' closes.
		editorWindow.Owner = Application.Current.MainWindow
		editorWindow.WindowStartupLocation = WindowStartupLocation.CenterOwner
		editorWindow.ShowDialog()
       End Sub
       Private Sub UltraButtonExcel_Click(ByVal sender As Object, ByVal e As EventArgs)
           ' The value from Common.VersionOfExcel chooses the output. 2007, 2010, 2013 and 2016
           ' export .xlsx in Excel 2007 format, 2003 exports .xls in 97-2003 format, and any other
           ' value shows a message with no export.
           Dim versionOfExcel As Integer = Common.VersionOfExcel()
           Dim excelExporter As New DataPresenterExcelExporter()
           Dim options As New ExportOptions()
           If versionOfExcel = 2007 Or versionOfExcel = 2010 Or versionOfExcel = 2013 Or versionOfExcel = 2016 Then

               Dim tempFile As String = Common.GetTempFileName(".xlsx")
               Try
                   excelExporter.Export(Me.xamDataGrid1, tempFile, WorkbookFormat.Excel2007, options)
                   ' The workbook is written to a temporary file and opened through the shell's
                   ' file association; an export or launch error is shown as a message.
                   System.Diagnostics.Process.Start(tempFile)
               Catch ex As Exception
                   MessageBox.Show(ex.Message)
               End Try

           ElseIf versionOfExcel = 2003 Then
               Dim tempFile As String = Common.GetTempFileName(".xls")
               Try
                   excelExporter.Export(Me.xamDataGrid1, tempFile, WorkbookFormat.Excel97To2003, options)
                   System.Diagnostics.Process.Start(tempFile)
               Catch ex As Exception
                   MessageBox.Show(ex.Message)
               End Try
           Else
               MessageBox.Show(FnetResources.ResourcesMessage.Message_Wrong_Excel_Version)
           End If

       End Sub
       Private Sub xamDataGrid1_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
           ' Keys are steered only while the active cell is not in edit mode; keys typed inside an
           ' editor pass through untouched.
           Dim grid As XamDataGrid = CType(sender, XamDataGrid)
           If grid.ActiveCell IsNot Nothing AndAlso Not grid.ActiveCell.IsInEditMode Then
               Select Case e.Key
                   Case Key.Enter 'Enter
                       ' Enter moves to the cell below once the current input processing has
                       ' finished, and is marked handled so the grid does not act on it as well.
                       Me.Dispatcher.BeginInvoke(Sub() Go2NextRow(grid))
                       e.Handled = True
                   Case Key.Escape 'Escape
                       grid.ActiveCell.EndEditMode()
                       e.Handled = True
                   Case Key.Right 'Right
                       ' At the last field Right is swallowed so the active cell stays put;
                       ' elsewhere the grid moves normally.
                       If grid.ActiveCell.Field.Index = grid.FieldLayouts(0).Fields().Count - 1 Then
                           e.Handled = True
                       Else
                           grid.ActiveCell.EndEditMode()
                       End If
                   Case Key.Left 'Left
                       If grid.ActiveCell.Field.Index = 0 Then
                           e.Handled = True
                       Else
                           grid.ActiveCell.EndEditMode()
                       End If

                   Case Key.Tab
                       ' Shift+Tab stops at the first field and Tab at the last, the same way as
                       ' Left and Right.
                       If e.KeyboardDevice.Modifiers = ModifierKeys.Shift Then
                           If grid.ActiveCell.Field.Index = 0 Then
                               e.Handled = True
                           Else
                               grid.ActiveCell.EndEditMode()
                           End If
                       Else
                           'Shift is Not Down
                           If grid.ActiveCell.Field.Index = grid.FieldLayouts(0).Fields().Count - 1 Then
                               e.Handled = True
                           Else
                               grid.ActiveCell.EndEditMode()
                           End If
                       End If
                   Case Key.Up 'Up
                       ' Up stops at the first record and Down at the last data item.
                       If grid.ActiveRecord.Index = 0 Then
                           e.Handled = True
                       Else
                           grid.ActiveCell.EndEditMode()
                       End If
                   Case Key.Down
                       If grid.ActiveRecord.Index = grid.DataItems.Count - 1 Then
                           e.Handled = True
                       Else
                           grid.ActiveCell.EndEditMode()
                       End If
                   Case Else
                       ' Any other key pressed with no modifier starts edit mode and is left
                       ' unhandled, so it continues to the grid and typing begins editing the
                       ' active cell.
                       If Keyboard.Modifiers = ModifierKeys.None Then
                           grid.ExecuteCommand(DataPresenterCommands.StartEditMode)
                       End If
               End Select


           End If
       End Sub
       Private Sub Go2NextCell(ByRef grid As XamDataGrid)
           ' Moves the active cell to the next cell in tab order.
           grid.ExecuteCommand(DataPresenterCommands.CellNextByTab)
       End Sub

       Private Sub Go2NextRow(ByRef grid As XamDataGrid)
           ' Moves the active cell one record down in the same field; this is queued from the
           ' Enter key.
           grid.ExecuteCommand(DataPresenterCommands.CellBelow)
       End Sub

   End Class
