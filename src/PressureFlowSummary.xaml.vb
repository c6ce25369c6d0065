' Shows the pressure and flow summary table from RetrieveData in xamDataGrid1, colours in red the
' cells whose pipe results are flagged against a limit, and exports the grid to Excel. On
' start-up, OnInitialized binds an empty copy of the table so the grid builds its field layout.
' The grid then raises FieldLayoutInitialized, which runs CustomizeGrid and queues
' RefreshDataInternal. That method reloads the table, renames its columns, rebinds the grid and
' calls HightLightedViolation. The highlighting reads m_Table and m_DictionaryUOs, so both must
' come from the same load as the bound rows.
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.DataPresenter.Events
Imports Infragistics.Windows.DataPresenter.ExcelExporter
Imports FlarenetFramework
Imports FlarenetInfrastructure
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Infragistics.Documents.Excel
Imports System.Collections.Generic
Imports System.Collections
Imports FnetResources
Imports DataServices
Imports System.Globalization
Imports System.Threading
Imports System.Windows.Markup
Imports System.Windows.Input

Public Class PressureFlowSummary
    Inherits UserControl

#Region "Event Hamder"
    Public Event RowDoubleClick(ByVal sender As Object, ByVal args As DataGridRowDoubleClickEventArgs)
#End Region

#Region "Fields"

    ''' <summary>
    ''' Holds either the row-less clone from GenerateGridColumns or the last loaded table.
    ''' HightLightedViolation reads its column ExtendedProperties by grid field index, so field
    ''' order must match column order.
    ''' </summary>
    Private m_Table As DataTable

    'key = UO index
    'value = UO object
    Private m_DictionaryUOs As Dictionary(Of Integer, UnitOperationBase)
#End Region

#Region "Methods"

    ''' <summary>
    ''' The handler is attached before GenerateGridColumns binds the grid, so the layout created by
    ''' that first binding reaches InitializeGrid.
    ''' </summary>
    Protected Overrides Sub OnInitialized(ByVal e As EventArgs)
        MyBase.OnInitialized(e)
        AddHandler xamDataGrid1.FieldLayoutInitialized, AddressOf InitializeGrid
        GenerateGridColumns()
    End Sub

    Public Sub RefreshData()
        ' ApplicationIdle priority defers the reload until pending layout and input work is done;
        ' each call queues its own reload.
        Dispatcher.BeginInvoke(New Action(AddressOf RefreshDataInternal), System.Windows.Threading.DispatcherPriority.ApplicationIdle)
    End Sub

    Private Sub RefreshDataInternal()
        ' With no case the grid keeps whatever source it already has.
        If (FlarenetApplication.Instance.IsCaseExists) Then
            Dim retriever As New RetrieveData()
            m_Table = retriever.GetFormatedResultDataTable()
            ' The "UOs" extended property must hold the dictionary keyed by row position, because
            ' HightLightedViolation looks it up by each record's DataItemIndex.
            m_DictionaryUOs = DirectCast(m_Table.ExtendedProperties("UOs"), Dictionary(Of Integer, UnitOperationBase))

            For Each column As DataColumn In m_Table.Columns
                ' A lookup that comes back equal to its own key, ignoring case, counts as missing.
                ' For example, if "Column_Name" returns "Column_Name", the header stays "Name".
                Dim columnName As String = ResourceHelper.GetString("Column_" + column.ColumnName)
                If (String.Compare("Column_" + column.ColumnName, columnName, True) = 0) Then 'can not find resource
                    columnName = column.ColumnName
                End If
                Dim unittype As String = CType(m_Table.Columns(column.Ordinal).ExtendedProperties("UnitType"), String)
                If Not String.IsNullOrEmpty(unittype) Then
                    ' A column with a unit type gets a two-line header, the label then the unit
                    ' string in brackets; LabelHeight 60 in CustomizeGrid leaves room for both
                    ' lines.
                    columnName = String.Concat(columnName, vbCrLf, "(", XmlUtility.GetUnitString(unittype), ")")
                End If
                ' Renaming is permanent for this table: the localised, unit-suffixed name is what
                ' the grid shows.
                column.ColumnName = columnName
            Next

            ' Clearing the source first makes the grid drop the old records before it binds the
            ' new view.
            Me.xamDataGrid1.DataSource = Nothing
            Me.xamDataGrid1.DataSource = m_Table.DefaultView
            ' Runs after binding because it walks the records the grid has just built.
            Me.HightLightedViolation()
        End If
    End Sub

    ''' <summary>
    ''' Stops the tooltip from opening when the cell's tooltip text is blank or only spaces.
    ''' </summary>
    Private Sub CVP_ToolTipOpening(ByVal sender As Object, ByVal e As System.Windows.Controls.ToolTipEventArgs)
        If _
            sender.GetType.Equals(GetType(CellValuePresenter)) AndAlso sender IsNot Nothing AndAlso _
            String.IsNullOrEmpty(CType(sender, CellValuePresenter).ToolTip.ToString.Trim) Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Applies the same renaming as RefreshDataInternal but binds Clone(), which keeps the
    ''' structure and no rows, so the fields get their final header names before any data arrives.
    ''' The two renaming loops must stay identical or the later rebinding will not match these
    ''' fields.
    ''' </summary>
    Private Sub GenerateGridColumns()
        Dim retriever As New RetrieveData()
        Dim table As DataTable = retriever.GetFormatedResultDataTable()

        For Each column As DataColumn In table.Columns
            Dim columnName As String = ResourceHelper.GetString("Column_" + column.ColumnName)
            If (String.Compare("Column_" + column.ColumnName, columnName, True) = 0) Then 'can not find resource
                columnName = column.ColumnName
            End If
            Dim unittype As String = CType(table.Columns(column.Ordinal).ExtendedProperties("UnitType"), String)
            If Not String.IsNullOrEmpty(unittype) Then
                columnName = String.Concat(columnName, vbCrLf, "(", XmlUtility.GetUnitString(unittype), ")")
            End If
            column.ColumnName = columnName
        Next

        m_Table = table.Clone()
        Me.xamDataGrid1.DataSource = m_Table.DefaultView
    End Sub

    Private Sub InitializeGrid(ByVal sender As Object, ByVal e As FieldLayoutInitializedEventArgs)
        Me.CustomizeGrid(e.FieldLayout)
        RefreshData()
    End Sub

    Private Sub CustomizeGrid(ByVal fieldLayout As FieldLayout)
        ' Does nothing while the grid has no field layouts.
        If Me.xamDataGrid1.FieldLayouts.Count <= 0 Then
            Return
        End If
        ' specify growing rows
        Me.xamDataGrid1.AutoFit = True
        Me.xamDataGrid1.FieldSettings.LabelTextAlignment = TextAlignment.Center
        Me.xamDataGrid1.FieldSettings.DataValueChangedNotificationsActive = True

        ' Make alternate records a different color.
        Me.xamDataGrid1.FieldLayoutSettings.HighlightAlternateRecords = True

        Me.xamDataGrid1.FieldLayoutSettings.RecordSelectorLocation = RecordSelectorLocation.Default

        ' Make clicking on cells immediately enables editing.
        Me.xamDataGrid1.FieldSettings.CellClickAction = CellClickAction.EnterEditModeIfAllowed

        ' Users may copy cells to the clipboard but not paste into them.
        Me.xamDataGrid1.FieldLayoutSettings.AllowClipboardOperations = AllowClipboardOperations.Copy

        'Added for Japanese
        xamDataGrid1.Language = XmlLanguage.GetLanguage(Thread.CurrentThread.CurrentCulture.Name)
        '7>>Fix for the real time issue (#17)
        InputLanguageManager.Current.CurrentInputLanguage = CultureInfo.GetCultureInfo("en-US")
        '<<7

        fieldLayout.FieldSettings.LabelHeight = 60

        ' Recycle reuses record containers, and LoadOnDemand creates records only as they are
        ' needed.
        Me.xamDataGrid1.RecordContainerGenerationMode = Infragistics.Windows.Controls.ItemContainerGenerationMode.Recycle
        Me.xamDataGrid1.RecordLoadMode = RecordLoadMode.LoadOnDemand

        Me.xamDataGrid1.FieldSettings.LabelTextAlignment = TextAlignment.Center

        ' Pins the first column to the left; FixedFieldUIType None hides the pinning buttons so
        ' users cannot unpin it.
        fieldLayout.Fields(0).FixedLocation = FixedFieldLocation.FixedToNearSide
        Me.xamDataGrid1.FieldLayoutSettings.FixedFieldUIType = FixedFieldUIType.None
        Me.xamDataGrid1.FieldSettings.DataValueChangedNotificationsActive = True

        Me.xamDataGrid1.FieldSettings.AllowResize = False
        '#100 Need to sort Velocity at overview page with Mech field 
        Dim last As Integer = fieldLayout.Fields.Count - 1
        ' One comparer is shared by every field from index 1 up, except index 27. Field 0 and
        ' field 27 keep the grid's default sort.
        Dim sortComparer As New DoubleComparer()
        For i As Integer = 1 To last
            If i <> 27 Then
                fieldLayout.Fields(i).Settings.SortComparer = sortComparer
            End If
        Next

    End Sub
    ''' <summary>
    ''' For each record, finds the row's Pipe, then reads each cell's column DataKey and DataType.
    ''' DataType Property1 checks the upstream-begin location and Property2 the downstream-end
    ''' location. DataKey is compared case-sensitively and DataType case-insensitively. Unmatched
    ''' keys leave the cell unflagged.
    ''' </summary>
    Private Sub HightLightedViolation()
        For Each record As Record In xamDataGrid1.Records
            ' Each record's data item index must be a key in the UO dictionary; a missing key
            ' throws and stops highlighting for the remaining rows.
            Dim pipe As Pipe = DirectCast(m_DictionaryUOs(CType(record, DataRecord).DataItemIndex), Pipe)
            For Each cell As Cell In CType(record, DataRecord).Cells
                Dim datakey As String = CType(m_Table.Columns(cell.Field.Index).ExtendedProperties("DataKey"), String)
                Dim datatype As String = CType(m_Table.Columns(cell.Field.Index).ExtendedProperties("DataType"), String)
                Dim greaterThanLimit As Boolean = False
                If String.Compare(datakey, "MachNo") = 0 Then 'MachNo
                    If String.Compare(datatype, "Property1", True) = 0 Then
                        greaterThanLimit = pipe.ResObj.ProbMachNo(en_ResultsLocation.UpstreamTPBegin)
                    ElseIf String.Compare(datatype, "Property2", True) = 0 Then
                        greaterThanLimit = pipe.ResObj.ProbMachNo(en_ResultsLocation.DownstreamTPEnd)
                    End If
                ElseIf String.Compare(datakey, "RhoV2") = 0 Then 'RhoV2
                    If String.Compare(datatype, "Property1", True) = 0 Then
                        greaterThanLimit = pipe.ResObj.ProbRhoV2(en_ResultsLocation.UpstreamTPBegin)
                    ElseIf String.Compare(datatype, "Property2", True) = 0 Then
                        greaterThanLimit = pipe.ResObj.ProbRhoV2(en_ResultsLocation.DownstreamTPEnd)
                    End If
                ElseIf String.Compare(datakey, "Temperature") = 0 Then 'Temperature
                    If String.Compare(datatype, "Property1", True) = 0 Then
                        greaterThanLimit = pipe.ResObj.ProbTemp(en_ResultsLocation.UpstreamTPBegin)
                    ElseIf String.Compare(datatype, "Property2", True) = 0 Then
                        greaterThanLimit = pipe.ResObj.ProbTemp(en_ResultsLocation.DownstreamTPEnd)
                    End If
                ElseIf String.Compare(datakey, "Velocity") = 0 Then 'Velocity
                    ' The end comes from DataType, as for the other limits, not from the
                    ' localised header.
                    If String.Compare(datatype, "Property1", True) = 0 Then
                        greaterThanLimit = IIf(pipe.ResObj.ProbVelVap(en_ResultsLocation.UpstreamTPBegin) OrElse pipe.ResObj.ProbVelLiq(en_ResultsLocation.UpstreamTPBegin), True, False)
                    ElseIf String.Compare(datatype, "Property2", True) = 0 Then
                        greaterThanLimit = IIf(pipe.ResObj.ProbVelVap(en_ResultsLocation.DownstreamTPEnd) OrElse pipe.ResObj.ProbVelLiq(en_ResultsLocation.DownstreamTPEnd), True, False)
                    End If
                ElseIf String.Compare(datakey, "Noise") = 0 Then
                    ' Noise, flow regime and source pressure use a single flag each, so both end
                    ' columns, if present, get the same result.
                    greaterThanLimit = pipe.ResObj.ProbNoise
                ElseIf String.Compare(datakey, "FlowRegime") = 0 Then
                    greaterThanLimit = pipe.ResObj.ProbSlugs
                ElseIf String.Compare(datakey, "SourcePres") = 0 Then
                    greaterThanLimit = pipe.ResObj.ProbSourcePres
                ElseIf String.Compare(datakey, "SPL") = 0 Then
                    ' Flagged when the AIV screening result is anything other than None or
                    ' Invalid.
                    greaterThanLimit = (pipe.ResObj.ProbAIV <> Common.en_ScreeningResult.None AndAlso pipe.ResObj.ProbAIV <> Common.en_ScreeningResult.Invalid)
                End If

                If greaterThanLimit Then
                    ' When the field already has an editor style, a new style based on it adds
                    ' only a red foreground and keeps its other setters. Without one, the cell
                    ' falls back to the "profit1" resource.
                    Dim backupStyle As Style = cell.Field.Settings.EditorStyle
                    If (Not backupStyle Is Nothing) Then
                        Dim newStyle As New Style(backupStyle.TargetType, backupStyle)
                        Dim setter As New Setter()
                        setter.Property = Control.ForegroundProperty
                        setter.Value = Brushes.Red
                        newStyle.Setters.Add(setter)
                        cell.EditorStyle = newStyle
                    Else
                        cell.EditorStyle = TryCast(xamDataGrid1.TryFindResource("profit1"), Style)
                    End If
                    ' The row's first, pinned cell also gets "profit1", so a flagged row stays
                    ' marked even when the flagged column is scrolled out of view.
                    cell.Record.Cells(0).EditorStyle = TryCast(xamDataGrid1.TryFindResource("profit1"), Style)
                End If
            Next

        Next
    End Sub
    ''' <summary>
    ''' Chooses the workbook format from the detected Excel version: 2007, 2010, 2013 or 2016 give
    ''' .xlsx, 2003 gives .xls, and any other value shows a message without exporting. The file goes
    ''' to a temp path and opens with its associated program; errors from export or opening appear
    ''' in a message box.
    ''' </summary>
    Private Sub UltraButtonExcel_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim iExcelVersion As Integer = Common.VersionOfExcel()
        Dim exporter As New DataPresenterExcelExporter()
        Dim options As New Infragistics.Windows.DataPresenter.ExcelExporter.ExportOptions()
        If iExcelVersion = 2007 Or iExcelVersion = 2010 Or iExcelVersion = 2013 Or iExcelVersion = 2016 Then
            Dim filePath As String = Common.GetTempFileName(".xlsx")
            Try
                exporter.Export(Me.xamDataGrid1, filePath, WorkbookFormat.Excel2007, options)
                Process.Start(filePath)
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try

        ElseIf iExcelVersion = 2003 Then
            Dim filePath As String = Common.GetTempFileName(".xls")
            Try
                exporter.Export(Me.xamDataGrid1, filePath, WorkbookFormat.Excel97To2003, options)
                Process.Start(filePath)
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
        Else
            MessageBox.Show(ResourcesMessage.Message_Wrong_Excel_Version)
            Exit Sub
        End If
    End Sub
#End Region

End Class

''' <summary>
''' Sorts string cell values by absolute numeric value, with empty strings first. For example, "-5"
''' against "3" compares 5 with 3 and returns 1, so -5 sorts after 3. "" against "1" returns -1.
''' Non-empty values must convert with CDbl under the current culture.
''' </summary>
Public Class DoubleComparer
    Implements IComparer

    Private Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare

        Dim xText As String = CType(x, String)
        Dim yText As String = CType(y, String)

        Dim xIsEmpty As Boolean = (xText).Equals("")
        Dim yIsEmpty As Boolean = (yText).Equals("")

        ' Two empty strings compare as equal; one empty string sorts before any number.
        If xIsEmpty Or yIsEmpty Then
            If xIsEmpty AndAlso Not yIsEmpty Then
                Return -1
            ElseIf yIsEmpty AndAlso Not xIsEmpty Then
                Return 1
            ElseIf xIsEmpty Then
                If yIsEmpty Then
                    Return 0
                End If
            End If
        Else
            If Math.Abs(CDbl(x)) = Math.Abs(CDbl(y)) Then
                Return 0
            ElseIf Math.Abs(CDbl(x)) > Math.Abs(CDbl(y)) Then
                Return 1
            ElseIf Math.Abs(CDbl(x)) < Math.Abs(CDbl(y)) Then
                Return -1
            Else
                ' Reached only when none of the three comparisons holds, as with NaN, which then
                ' sorts before the other value.
                Return -1
            End If
        End If
    End Function
End Class
