' Shows the rows from GetResultDataforKODrums in an Infragistics XamDataGrid and paints red the
' cells whose unit operation flags a problem. At start-up an empty copy of the result table, with
' localised headers and units, is bound so the grid can build its field layout. The grid's layout
' event then customises the grid and queues a refresh. The refresh reloads the table, renames its
' columns the same way, rebinds the grid and walks every record, finding its unit operation in a
' dictionary carried by the table. An Excel button exports the grid to a temporary file and opens
' it.
Imports System.Collections.Generic
Imports FlarenetFramework
Imports FnetResources
Imports Infragistics.Windows.DataPresenter
Imports System.Windows.Media

Public Class KODrums
   ''' <summary>
   ''' The bound table, whose column order must match the grid's field indices.
   ''' HightLightedViolation reads each cell's DataKey and DataType from the column at
   ''' TheCell.Field.Index.
   ''' </summary>
   Private m_Table As DataTable
   ''' <summary>
   ''' Replaced on each refresh from the table's "UOs" extended property and keyed by record data
   ''' item index. It is Nothing until the first refresh has run.
   ''' </summary>
   Private m_DictionaryUOs As Dictionary(Of Integer, UnitOperationBase)

#Region "Events"

   Public Shadows Event RowDoubleClick(ByVal sender As Object, ByVal args As FlarenetInfrastructure.DataGridRowDoubleClickEventArgs)

#End Region

   Protected Overrides Sub OnInitialized(ByVal e As System.EventArgs)
      MyBase.OnInitialized(e)
      ' Attached before GenerateGridColumns binds the schema-only table, so the layout event
      ' raised by that binding starts the first refresh.
      AddHandler xamDataGrid1.FieldLayoutInitialized, AddressOf InitializeGrid
      GenerateGridColumns()
   End Sub

   ''' <summary>
   ''' Returns at once; each call queues its own refresh on the dispatcher.
   ''' </summary>
   Public Sub RefreshData()
      ' Do the Actual refresh on the background, i.e on the main event-handler thread.
      Dispatcher.BeginInvoke(New System.Action(AddressOf RefreshDataInternal), System.Windows.Threading.DispatcherPriority.ApplicationIdle)
   End Sub

   Private Sub RefreshDataInternal()
      ' With no case the method returns before touching the grid, so whatever table was bound
      ' stays shown.
      If (FlarenetApplication.Instance.IsCaseExists = False) Then Return
      Dim RetrieveObject As New RetrieveData
      m_Table = RetrieveObject.GetResultDataforKODrums
      m_DictionaryUOs = DirectCast(m_Table.ExtendedProperties("UOs"), Dictionary(Of Integer, UnitOperationBase))
      For Each Column As DataColumn In m_Table.Columns
         ' If the lookup gives back its own key, compared ignoring case, it counts as missing and
         ' the raw name is kept. For example, "Column_Noise" returned unchanged leaves the header
         ' as "Noise".
         Dim HeaderText = ResourceHelper.GetString("Column_" & Column.ColumnName)
         If (String.Compare("Column_" & Column.ColumnName, HeaderText, True) = 0) Then
            HeaderText = Column.ColumnName
         End If
         Dim UnitType As String = m_Table.Columns.Item(Column.Ordinal).ExtendedProperties.Item("UnitType")
         ' A unit type adds its unit string on a second header line in brackets, for example
         ' "Velocity", a newline, then "(unit)".
         If (UnitType Is Nothing = False AndAlso UnitType.Length > 0) Then
            Dim UnitString As String = XmlUtility.GetUnitString(UnitType)
            HeaderText = HeaderText + Microsoft.VisualBasic.ControlChars.NewLine + "(" + UnitString + ")"
         End If
         ' Only the name changes, so the column's extended properties, which the highlighting
         ' reads, still hold the DataKey and DataType.
         Column.ColumnName = HeaderText
      Next
      Dim NewRow As DataRow = m_Table.NewRow
      ' Clearing the source first makes the grid drop its old records before the new view is
      ' bound.
      xamDataGrid1.DataSource = Nothing
      xamDataGrid1.DataSource = m_Table.DefaultView
      ' Must follow the rebinding, since it walks xamDataGrid1.Records of the new view.
      HightLightedViolation()
   End Sub

   Private Sub CVP_ToolTipOpening(sender As Object, e As ToolTipEventArgs)
      If sender.GetType.Equals(GetType(CellValuePresenter)) Then
         If sender IsNot Nothing Then
            ' Marking the event handled stops a tooltip whose text is empty or only spaces from
            ' opening.
            If String.IsNullOrEmpty(CType(sender, CellValuePresenter).ToolTip.ToString.Trim) Then
               e.Handled = True
            End If
         End If
      End If
   End Sub

   ''' <summary>
   ''' Builds the headers the same way as the refresh, then binds only the structure.
   ''' </summary>
   Private Sub GenerateGridColumns()
      Dim ObjectGenerate As New RetrieveData
      Dim Table As DataTable = ObjectGenerate.GetResultDataforKODrums
      For Each Column As DataColumn In Table.Columns
         Dim HeaderText = ResourceHelper.GetString("Column_" & Column.ColumnName)
         If (String.Compare("Column_" & Column.ColumnName, HeaderText, True) = 0) Then
            HeaderText = Column.ColumnName
         End If
         Dim UnitType As String = Table.Columns.Item(Column.Ordinal).ExtendedProperties.Item("UnitType")
         If (UnitType Is Nothing = False AndAlso UnitType.Length > 0) Then
            Dim UnitString As String = XmlUtility.GetUnitString(UnitType)
            HeaderText = HeaderText + Microsoft.VisualBasic.ControlChars.NewLine + "(" + UnitString + ")"
         End If
         Column.ColumnName = HeaderText
      Next
      ' Clone copies the schema without rows, so the grid gets its columns before any data is
      ' loaded.
      m_Table = Table.Clone
      xamDataGrid1.DataSource = m_Table.DefaultView
   End Sub

   Private Sub InitializeGrid(sender As Object, e As Infragistics.Windows.DataPresenter.Events.FieldLayoutInitializedEventArgs)
      CustomizeGrid(e.FieldLayout)
      ' Every layout initialisation queues a refresh after the grid settings are applied.
      RefreshData()
   End Sub

   Private Sub CustomizeGrid(ByVal fieldLayout As FieldLayout)
      ' Settings are applied only once the grid owns at least one field layout.
      If (xamDataGrid1.FieldLayouts.Count > 0) Then
         xamDataGrid1.AutoFit = True
         xamDataGrid1.FieldSettings.LabelTextAlignment = TextAlignment.Center
         xamDataGrid1.FieldSettings.DataValueChangedNotificationsActive = True
         xamDataGrid1.FieldLayoutSettings.HighlightAlternateRecords = True
         xamDataGrid1.FieldLayoutSettings.RecordSelectorLocation = RecordSelectorLocation.Default
         xamDataGrid1.FieldSettings.CellClickAction = CellClickAction.EnterEditModeIfAllowed
         xamDataGrid1.FieldLayoutSettings.AllowClipboardOperations = AllowClipboardOperations.Copy
         xamDataGrid1.Language = Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
         ' This sets the input language through the shared InputLanguageManager, not just for this
         ' grid.
         System.Windows.Input.InputLanguageManager.Current.CurrentInputLanguage = System.Globalization.CultureInfo.GetCultureInfo("en-US")
         fieldLayout.FieldSettings.LabelHeight = 60
         xamDataGrid1.RecordContainerGenerationMode = Infragistics.Windows.Controls.ItemContainerGenerationMode.Recycle
         xamDataGrid1.RecordLoadMode = RecordLoadMode.LoadOnDemand
         ' The first column stays pinned while scrolling, and FixedFieldUIType.None gives the user
         ' no control to unpin it.
         fieldLayout.Fields(0).FixedLocation = FixedFieldLocation.FixedToNearEdge
         xamDataGrid1.FieldLayoutSettings.FixedFieldUIType = FixedFieldUIType.None
         xamDataGrid1.FieldSettings.DataValueChangedNotificationsActive = True
      End If
   End Sub

   ''' <summary>
   ''' Each cell's column DataKey picks which flag on TheUO.ResObj to test. Noise, FlowRegime and
   ''' SourcePres test a single flag whatever the DataType, and any other key leaves the cell
   ''' unmarked.
   ''' </summary>
   Private Sub HightLightedViolation()
      For Each TheRecord As Record In xamDataGrid1.Records
         ' The record's data item index is the key into m_DictionaryUOs, so every row needs an
         ' entry at that index.
         Dim TheUO As UnitOperationBase = m_DictionaryUOs(CType(TheRecord, DataRecord).DataItemIndex)
         For Each TheCell As Cell In CType(TheRecord, DataRecord).Cells
            ' Assumes the field index equals the column ordinal in m_Table.
            Dim CurentCellDataKey As String = m_Table.Columns.Item(TheCell.Field.Index).ExtendedProperties.Item("DataKey")
            Dim CurentCellDataType As String = m_Table.Columns.Item(TheCell.Field.Index).ExtendedProperties.Item("DataType")
            Dim TheFound As Boolean = False
            ' DataKey is matched case-sensitively and DataType ignoring case; Property1 reads the
            ' upstream begin flag and Property2 the downstream end one.
            If (String.Compare(CurentCellDataKey, "MachNo") = 0) Then
               If (String.Compare(CurentCellDataType, "Property1", True) = 0) Then
                  TheFound = TheUO.ResObj.ProbMachNo(en_ResultsLocation.UpstreamTPBegin)
               ElseIf (String.Compare(CurentCellDataType, "Property2", True) = 0) Then
                  TheFound = TheUO.ResObj.ProbMachNo(en_ResultsLocation.DownstreamTPEnd)
               End If
            ElseIf (String.Compare(CurentCellDataKey, "RhoV2") = 0) Then
               If (String.Compare(CurentCellDataType, "Property1", True) = 0) Then
                  TheFound = TheUO.ResObj.ProbRhoV2(en_ResultsLocation.UpstreamTPBegin)
               ElseIf (String.Compare(CurentCellDataType, "Property2", True) = 0) Then
                  TheFound = TheUO.ResObj.ProbRhoV2(en_ResultsLocation.DownstreamTPEnd)
               End If
            ElseIf (String.Compare(CurentCellDataKey, "Temperature") = 0) Then
               If (String.Compare(CurentCellDataType, "Property1", True) = 0) Then
                  TheFound = TheUO.ResObj.ProbTemp(en_ResultsLocation.UpstreamTPBegin)
               ElseIf (String.Compare(CurentCellDataType, "Property2", True) = 0) Then
                  TheFound = TheUO.ResObj.ProbTemp(en_ResultsLocation.DownstreamTPEnd)
               End If
            ElseIf (String.Compare(CurentCellDataKey, "Velocity") = 0) Then
               ' The end comes from DataType, as for the other limits, not from the localised
               ' header text built in RefreshDataInternal.
               If (String.Compare(CurentCellDataType, "Property1", True) = 0) Then
                  ' A velocity cell is flagged when either the vapour or the liquid velocity flag
                  ' is set at that end.
                  TheFound = IIf(TheUO.ResObj.ProbVelVap(en_ResultsLocation.UpstreamTPBegin) OrElse TheUO.ResObj.ProbVelLiq(en_ResultsLocation.UpstreamTPBegin), True, False)
               ElseIf (String.Compare(CurentCellDataType, "Property2", True) = 0) Then
                  TheFound = IIf(TheUO.ResObj.ProbVelVap(en_ResultsLocation.DownstreamTPEnd) OrElse TheUO.ResObj.ProbVelLiq(en_ResultsLocation.DownstreamTPEnd), True, False)
               End If
            ElseIf (String.Compare(CurentCellDataKey, "Noise") = 0) Then
               TheFound = TheUO.ResObj.ProbNoise
            ElseIf (String.Compare(CurentCellDataKey, "FlowRegime") = 0) Then
               TheFound = TheUO.ResObj.ProbSlugs
            ElseIf (String.Compare(CurentCellDataKey, "SourcePres") = 0) Then
               TheFound = TheUO.ResObj.ProbSourcePres
            End If

            If (TheFound) Then
               ' When the field already has an editor style, a copy based on it adds only a red
               ' foreground, so its other setters are kept.
               Dim editorStyle = TheCell.Field.Settings.EditorStyle
               If (editorStyle IsNot Nothing) Then
                  Dim newStyle = New Style(editorStyle.TargetType, editorStyle)
                  Dim newSetter = New Setter()
                  newSetter.Property = Control.ForegroundProperty
                  newSetter.Value = Brushes.Red
                  newStyle.Setters.Add(newSetter)
                  TheCell.EditorStyle = newStyle
               Else
                  ' With no field style the "profit1" resource is used; TryFindResource gives
                  ' Nothing if that resource is not found.
                  TheCell.EditorStyle = xamDataGrid1.TryFindResource("profit1")
               End If
               ' The row's first cell also gets "profit1", so any flagged cell in the row marks
               ' the leftmost column too.
               TheCell.Record.Cells.Item(0).EditorStyle = xamDataGrid1.TryFindResource("profit1")
            End If
         Next 'Current UO's Collenction of cells
      Next 'UO Collection
   End Sub

   Private Sub UltraButtonExcel_Click(sender As Object, e As EventArgs)
      ' The installed version decides the workbook format and file extension below.
      Dim excelVersion As Integer = Common.VersionOfExcel()
      Dim dpExcelExporter As New Infragistics.Windows.DataPresenter.ExcelExporter.DataPresenterExcelExporter
      Dim exportOptions As New Infragistics.Windows.DataPresenter.ExcelExporter.ExportOptions
      ' Only these versions get an .xlsx file and only 2003 gets .xls; any other value shows a
      ' message and exports nothing. A failure to write or open the file shows its message.
      If (excelVersion = 2007) Or (excelVersion = 2010) Or (excelVersion = 2013) Or (excelVersion = 2016) Then
         ' The extension matches the Excel2007 format passed to Export, and Process.Start opens
         ' the file with its associated program.
         Dim FileName = Common.GetTempFileName(".xlsx")
         Try
            dpExcelExporter.Export(xamDataGrid1, FileName, Infragistics.Documents.Excel.WorkbookFormat.Excel2007, exportOptions)
            'show excel
            Process.Start(FileName)
         Catch ex As Exception
            MessageBox.Show(ex.Message)
         End Try
      ElseIf (excelVersion = 2003) Then
         Dim FileName = Common.GetTempFileName(".xls")
         Try
            dpExcelExporter.Export(xamDataGrid1, FileName, Infragistics.Documents.Excel.WorkbookFormat.Excel97To2003, exportOptions)
            'show excel
            Process.Start(FileName)
         Catch ex As Exception
            MessageBox.Show(ex.Message)
         End Try
      Else
         MessageBox.Show(ResourcesMessage.Message_Wrong_Excel_Version)
      End If
   End Sub
End Class
