' Code-behind for a WPF control that shows physical-properties data in a xamDataGrid, with a
' button that switches between all rows and a reduced row set, and a button that exports the grid
' to Excel. OnInitialized hooks FieldLayoutInitialized and then binds an empty, renamed schema.
' The grid's field-layout handler styles the grid and queues RefreshData, which loads the real
' rows at idle priority. The button toggles through clickedFlag between the two tables that
' RefreshDataInternal builds.
Imports Infragistics.Windows.DataPresenter.ExcelExporter
Imports Infragistics.Documents.Excel

Public Class PhysicalProperties
    ''' <summary>
    ''' tableExpanded holds every loaded row and tableCollapsed holds only rows whose first column
    ''' is non-empty. Both stay Nothing until RefreshDataInternal runs.
    ''' </summary>
    Dim tableExpanded As DataTable = Nothing
    Dim tableCollapsed As DataTable = Nothing

    ''' <summary>
    ''' True while tableExpanded (all rows) is bound and the button shows "-". False while
    ''' tableCollapsed is bound and it shows "+".
    ''' </summary>
    Dim clickedFlag As Boolean = False
    Public Event RowDoubleClick(ByVal sender As Object, ByVal args As FlarenetInfrastructure.DataGridRowDoubleClickEventArgs)

    Public Sub New()
        ' Initializes all components.
        InitializeComponent()
    End Sub

    Protected Overrides Sub OnInitialized(ByVal e As EventArgs)
        MyBase.OnInitialized(e)
        ' Subscribe to the field layout event
        AddHandler xamDataGrid1.FieldLayoutInitialized, AddressOf InitializeGrid
        Me.GenerateGridColumns()
    End Sub
    Public Sub RefreshData()
        ' Runs the load at ApplicationIdle priority, after pending UI work. Each call queues its
        ' own reload.
        Me.Dispatcher.BeginInvoke(New Action(AddressOf RefreshDataInternal), System.Windows.Threading.DispatcherPriority.ApplicationIdle)
    End Sub
    Private Sub RefreshDataInternal()
        Dim retriveData = New FlarenetFramework.RetrieveData()
        tableExpanded = retriveData.GetNullablePhysicalPropertiesDataTable()
        Dim row As DataRow
        'table changing
        For Each column As DataColumn In tableExpanded.Columns
            ' The header is the resource text for "Column_" plus the name. When the lookup returns
            ' the key itself (compared ignoring case), the raw column name is used instead.
            Dim localText As String = FnetResources.ResourceHelper.GetString("Column_" & column.ColumnName)
            If String.Compare("Column_" & column.ColumnName, localText, True) = 0 Then
                localText = column.ColumnName
            End If
            Dim unitType As String = CType(tableExpanded.Columns(column.Ordinal).ExtendedProperties("UnitType"), String)
            If Not String.IsNullOrEmpty(unitType) Then
                ' A column with a UnitType extended property gets a second header line. For
                ' example, a column named Density becomes "Density", a line break, then the unit
                ' string in parentheses.
                localText = localText & vbCrLf & "(" & FlarenetFramework.XmlUtility.GetUnitString(unitType) & ")"
            End If
            ' Renaming happens before the Clone below, so tableCollapsed inherits the display
            ' headers. Later code must not look columns up by their original names.
            column.ColumnName = localText
        Next

        ' Clone copies only the schema with the renamed columns, so tableCollapsed starts with
        ' no rows.
        tableCollapsed = tableExpanded.Clone()


        For Each row In tableExpanded.Rows
            ' Rows whose first cell is DBNull or an empty string after CStr are left out of the
            ' collapsed view.
            If Not row(0) Is DBNull.Value AndAlso CStr(row(0)) <> "" Then
                tableCollapsed.ImportRow(row)
            End If

        Next
        ' Marks the imported rows as unchanged so the new table starts without pending edits.
        tableCollapsed.AcceptChanges()
        xamDataGrid1.DataSource = Nothing
        xamDataGrid1.DataSource = tableCollapsed.DefaultView
        ' Every refresh returns the control to the collapsed state, and the button text and
        ' clickedFlag are reset together to match.
        Extend.Content = "+"
        clickedFlag = False

    End Sub

    Private Sub UltraButtonExtend_Click(sender As Object, e As EventArgs)
        ' Swaps the bound view and the button text, then flips the flag. Each click alternates
        ' between the two tables.
        If (clickedFlag) Then
            xamDataGrid1.DataSource = tableCollapsed.DefaultView
            Extend.Content = "+"
        Else
            xamDataGrid1.DataSource = tableExpanded.DefaultView
            Extend.Content = "-"
        End If
        clickedFlag = Not clickedFlag
    End Sub

    Private Sub CVP_ToolTipOpening(sender As Object, e As System.Windows.Controls.ToolTipEventArgs)
        ' The check requires the sender's exact type to be CellValuePresenter, so a derived
        ' presenter type does not match. When the tooltip text is empty or whitespace, the event
        ' is marked handled so no tooltip opens.
        If sender.[GetType]().Equals(GetType(Infragistics.Windows.DataPresenter.CellValuePresenter)) AndAlso sender IsNot Nothing AndAlso String.IsNullOrEmpty(CType(sender, Infragistics.Windows.DataPresenter.CellValuePresenter).ToolTip.ToString().Trim()) Then
            ' Prevents display of blank tooltips
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Repeats the header renaming used by RefreshDataInternal so the grid gets the same column
    ''' labels before any rows arrive.
    ''' </summary>
    Private Sub GenerateGridColumns()
        ' Fill table
        Dim retriveData = New FlarenetFramework.RetrieveData()
        Dim table = retriveData.GetNullablePhysicalPropertiesDataTable()
        For Each column As DataColumn In table.Columns
            Dim localText As String = FnetResources.ResourceHelper.GetString("Column_" & column.ColumnName)
            If String.Compare("Column_" & column.ColumnName, localText, True) = 0 Then
                localText = column.ColumnName
            End If
            Dim unitType As String = CType(table.Columns(column.Ordinal).ExtendedProperties("UnitType"), String)
            If Not String.IsNullOrEmpty(unitType) Then
                localText = localText & vbCrLf & "(" & FlarenetFramework.XmlUtility.GetUnitString(unitType) & ")"
            End If
            column.ColumnName = localText
        Next

        ' Clone keeps only the schema, so this first binding shows headers with no rows.
        table = table.Clone()

        ' Bind table to grid
        xamDataGrid1.DataSource = table.DefaultView
    End Sub

    ''' <summary>
    ''' Each FieldLayoutInitialized event restyles the grid and queues one more data refresh.
    ''' </summary>
    Private Sub InitializeGrid(sender As Object, e As Infragistics.Windows.DataPresenter.Events.FieldLayoutInitializedEventArgs)
        ' Customize grid
        Me.CustomizeGrid(e.FieldLayout)

        'Retreive data
        Me.RefreshData()


    End Sub

    Private Sub CustomizeGrid(fieldLayout As Infragistics.Windows.DataPresenter.FieldLayout)
        ' The settings are applied only when the grid already has at least one field layout.
        If xamDataGrid1.FieldLayouts.Count > 0 Then
            xamDataGrid1.AutoFit = True
            xamDataGrid1.FieldSettings.LabelTextAlignment = System.Windows.TextAlignment.Center
            xamDataGrid1.FieldSettings.DataValueChangedNotificationsActive = True
            xamDataGrid1.FieldLayoutSettings.HighlightAlternateRecords = True
            xamDataGrid1.FieldLayoutSettings.RecordSelectorLocation = Infragistics.Windows.DataPresenter.RecordSelectorLocation.Default
            xamDataGrid1.FieldSettings.CellClickAction = Infragistics.Windows.DataPresenter.CellClickAction.EnterEditModeIfAllowed
            xamDataGrid1.FieldLayoutSettings.AllowClipboardOperations = Infragistics.Windows.DataPresenter.AllowClipboardOperations.Copy
            ' Matches the grid's formatting language to the current thread culture.
            xamDataGrid1.Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
            'Command key for cell select
            System.Windows.Input.InputLanguageManager.Current.CurrentInputLanguage = System.Globalization.CultureInfo.GetCultureInfo("en-US")

            ' Pins the first field to the near edge so it stays visible while the grid scrolls
            ' horizontally.
            fieldLayout.Fields(0).FixedLocation = Infragistics.Windows.DataPresenter.FixedFieldLocation.FixedToNearEdge
            'Avoids scrollabality in fixed field
            xamDataGrid1.FieldLayoutSettings.FixedFieldUIType = Infragistics.Windows.DataPresenter.FixedFieldUIType.None
            'Avoids user resize of a column
            xamDataGrid1.FieldSettings.AllowResize = False
        End If
    End Sub
    Private Sub UltraButtonExcel_Click(sender As Object, e As EventArgs)
        Dim vExcel As Integer = FlarenetFramework.Common.VersionOfExcel()
        Dim exporter As DataPresenterExcelExporter = New DataPresenterExcelExporter()
        Dim options As ExportOptions = New ExportOptions()
        ' Excel 2007 to 2016 get an .xlsx file and 2003 gets an .xls file. Any other version
        ' number only shows a message. A failure while writing or opening the file shows its
        ' message.
        If ((vExcel = 2007) Or (vExcel = 2010) Or (vExcel = 2013) Or (vExcel = 2016)) Then
            Dim fileName As String = FlarenetFramework.Common.GetTempFileName(".xlsx")
            Try
                ' Exports whatever view is currently bound, expanded or collapsed, to a temp file.
                ' It then opens that file with the shell's default handler for .xlsx.
                exporter.Export(Me.xamDataGrid1, fileName, WorkbookFormat.Excel2007, options)
                System.Diagnostics.Process.Start(fileName)

            Catch ex As Exception
                System.Windows.MessageBox.Show(ex.Message)
            End Try
        ElseIf (vExcel = 2003) Then
            Dim fileName As String = FlarenetFramework.Common.GetTempFileName(".xls")
            Try
                exporter.Export(Me.xamDataGrid1, fileName, WorkbookFormat.Excel97To2003, options)
                System.Diagnostics.Process.Start(fileName)
            Catch ex As Exception
                System.Windows.MessageBox.Show(ex.Message)
            End Try
        Else
            System.Windows.MessageBox.Show(FnetResources.ResourcesMessage.Message_Wrong_Excel_Version)
        End If
    End Sub
End Class
