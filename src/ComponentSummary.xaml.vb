Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.DataPresenter.Events
Imports System.Data
Partial Public Class SourceSummary
    Inherits System.Windows.Controls.UserControl
    ''' <summary>
    ''' Holds the table bound to the grid: first an empty copy of the schema with display headers,
    ''' then the filled table after each refresh.
    ''' </summary>
    Private m_Table As System.Data.DataTable
    Public Event RowDoubleClick(ByVal sender As Object, ByVal args As FlarenetInfrastructure.DataGridRowDoubleClickEventArgs)

    ''' <summary>
    ''' The handler is attached before GenerateGridColumns binds the empty schema, so the field
    ''' layout created for that binding reaches InitializeGrid, which styles the grid and then
    ''' schedules the first data load.
    ''' </summary>
    Protected Overrides Sub OnInitialized(ByVal e As EventArgs)
        MyBase.OnInitialized(e)
        AddHandler xamDataGrid1.FieldLayoutInitialized, AddressOf InitializeGrid
        GenerateGridColumns()
    End Sub
   
    Public Sub RefreshData()
        ' The load is queued at ApplicationIdle, so it runs after pending layout and input work;
        ' callers return before the data is in the grid.
        Dispatcher.BeginInvoke(New Action(AddressOf RefreshDataInternal), Windows.Threading.DispatcherPriority.ApplicationIdle)
    End Sub
    Private Sub RefreshDataInternal()
        ' With no case open, nothing is loaded and the grid keeps its current source.
        If FlarenetFramework.FlarenetApplication.Instance.IsCaseExists Then
            Dim research As New FlarenetFramework.RetrieveData
            m_Table = research.GetSourceSummaryTable()
            For Each col As System.Data.DataColumn In m_Table.Columns
                Dim headerText As String
                ' The header comes from the resource key "Column_" plus the column name; if the
                ' returned text equals that key, ignoring case, the raw name is used, so a column
                ' "Flow" with no resource gets the header "Flow".
                headerText = FnetResources.ResourceHelper.GetString("Column_" + col.ColumnName)
                If String.Compare("Column_" + col.ColumnName, headerText, True) = 0 Then
                    headerText = col.ColumnName
                End If
                ' A unit type adds a second header line, giving "Flow", CR LF, then the unit text
                ' in parentheses.
                Dim unitType As String = m_Table.Columns(col.Ordinal).ExtendedProperties("UnitType")
                If Not String.IsNullOrEmpty(unitType) Then
                    headerText = headerText + Chr(13) + Chr(10) + "(" + FlarenetFramework.XmlUtility.GetUnitString(unitType) + ")"
                End If
                ' The column itself is renamed because the grid shows column names as field
                ' labels.
                col.ColumnName = headerText
            Next
            ' Clearing the source first drops the old binding before the new table's view is
            ' attached.
            xamDataGrid1.DataSource = Nothing
            xamDataGrid1.DataSource = m_Table.DefaultView
        End If
    End Sub
    Private Sub CVP_ToolTipOpening(ByVal sender As Object, ByVal e As System.Windows.Controls.ToolTipEventArgs)
        ' Only an exact CellValuePresenter is checked; marking the event handled stops a tooltip
        ' whose text is empty or only whitespace.
        If sender.GetType.Equals(GetType(CellValuePresenter)) AndAlso sender IsNot Nothing Then
            Dim wToolTip As String = CType(sender, CellValuePresenter).ToolTip.ToString.Trim
            If String.IsNullOrEmpty(wToolTip) Then
                e.Handled = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Builds the same display headers as RefreshDataInternal so the grid can create its fields
    ''' before any data is loaded.
    ''' </summary>
    Private Sub GenerateGridColumns()
        Dim research As New FlarenetFramework.RetrieveData
        Dim table As DataTable
        table = research.GetSourceSummaryTable()
        For Each col As System.Data.DataColumn In table.Columns
            Dim headerText As String
            headerText = FnetResources.ResourceHelper.GetString("Column_" + col.ColumnName)
            If String.Compare("Column_" + col.ColumnName, headerText, True) = 0 Then
                headerText = col.ColumnName
            End If
            Dim unitType As String = table.Columns(col.Ordinal).ExtendedProperties("UnitType")
            If Not String.IsNullOrEmpty(unitType) Then
                headerText = headerText + Chr(13) + Chr(10) + "(" + FlarenetFramework.XmlUtility.GetUnitString(unitType) + ")"
            End If
            col.ColumnName = headerText
        Next
        ' Clone keeps the renamed columns but no rows, so the grid starts empty.
        m_Table = table.Clone()
        xamDataGrid1.DataSource = m_Table.DefaultView
    End Sub

    ''' <summary>
    ''' Each time a field layout is initialized, the grid is styled and a data refresh is queued.
    ''' </summary>
    Private Sub InitializeGrid(ByVal sender As Object, ByVal e As FieldLayoutInitializedEventArgs)
        CustomizeGrid(e.FieldLayout)
        RefreshData()
    End Sub

    Private Sub CustomizeGrid(ByVal fieldLayout As FieldLayout)
        ' Settings apply only once at least one field layout exists.
        If xamDataGrid1.FieldLayouts.Count > 0 Then
            xamDataGrid1.AutoFit = True
            xamDataGrid1.FieldSettings.LabelTextAlignment = System.Windows.TextAlignment.Center
            xamDataGrid1.FieldSettings.DataValueChangedNotificationsActive = True
            xamDataGrid1.FieldLayoutSettings.HighlightAlternateRecords = True
            xamDataGrid1.FieldLayoutSettings.RecordSelectorLocation = RecordSelectorLocation.Default
            xamDataGrid1.FieldSettings.CellClickAction = Infragistics.Windows.DataPresenter.CellClickAction.EnterEditModeIfAllowed
            xamDataGrid1.FieldLayoutSettings.AllowClipboardOperations = AllowClipboardOperations.Copy
            ' Grid text follows the thread's current culture, while keyboard input is switched to
            ' en-US.
            xamDataGrid1.Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
            Windows.Input.InputLanguageManager.Current.CurrentInputLanguage = System.Globalization.CultureInfo.GetCultureInfo("en-US")
            ' Label height leaves room for the two-line header that carries a unit.
            fieldLayout.FieldSettings.LabelHeight = 60

            ' Only visible records get containers and records are loaded on demand, which keeps
            ' large tables responsive.
            xamDataGrid1.RecordContainerGenerationMode = Infragistics.Windows.Controls.ItemContainerGenerationMode.Virtualize
            xamDataGrid1.RecordLoadMode = RecordLoadMode.LoadOnDemand

            ' The first column stays pinned at the left edge while scrolling, and the UI for users
            ' to pin fields is hidden.
            fieldLayout.Fields(0).FixedLocation = FixedFieldLocation.FixedToNearEdge
            xamDataGrid1.FieldLayoutSettings.FixedFieldUIType = FixedFieldUIType.None

            xamDataGrid1.FieldSettings.DataValueChangedNotificationsActive = True
        End If
    End Sub

    Private Sub UltraButtonExcel_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim version As Integer = FlarenetFramework.Common.VersionOfExcel()
        Dim exporter As New ExcelExporter.DataPresenterExcelExporter()
        Dim ops As New ExcelExporter.ExportOptions()
        ' Excel 2007 to 2016 get .xlsx and 2003 gets .xls; any other version only shows a message.
        ' A failure to write or open the file shows its message.
        If version = 2007 Or version = 2010 Or version = 2013 Or version = 2016 Then
            ' The export goes to a temporary file, which Process.Start then opens with the program
            ' associated with its extension.
            Dim xlsFile As String = FlarenetFramework.Common.GetTempFileName(".xlsx")
            Try
                exporter.Export(xamDataGrid1, xlsFile, Infragistics.Documents.Excel.WorkbookFormat.Excel2007, ops)
                System.Diagnostics.Process.Start(xlsFile)
            Catch excp As Exception
                System.Windows.MessageBox.Show(excp.Message)
            End Try
        ElseIf version = 2003 Then
            Dim xlsFile As String = FlarenetFramework.Common.GetTempFileName(".xls")
            Try
                exporter.Export(xamDataGrid1, xlsFile, Infragistics.Documents.Excel.WorkbookFormat.Excel97To2003, ops)
                System.Diagnostics.Process.Start(xlsFile)
            Catch excp As Exception
                System.Windows.MessageBox.Show(excp.Message)
            End Try
        Else
            System.Windows.MessageBox.Show(FnetResources.ResourcesMessage.Message_Wrong_Excel_Version)
        End If
    End Sub

End Class
