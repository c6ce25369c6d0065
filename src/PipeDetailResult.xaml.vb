' Shows a pipe's detailed results in an Infragistics data grid, as pressure-flow results, phase
' properties or compositions depending on the parent screen. The constructor finds the pipe in the
' current case by name. During initialization the grid is first bound to an empty copy of the
' result table so it can build its field layout. The layout event then applies editors and formats
' and queues the real data load at idle priority. Each load builds an expanded table and a
' collapsed copy that drops rows whose first cell is blank, and binds the collapsed one; the
' phase-switch event later swaps between the two.
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.DataPresenter.Events
Imports Infragistics.Windows.Editors
Imports FlarenetFramework.Common
Imports FlarenetFramework
Imports FnetResources
Imports Infragistics.Windows.DataPresenter.ExcelExporter
Imports System.Windows.Threading
Imports System.Windows
Imports Microsoft.Practices.Composite.Presentation.Events
Imports FlarenetInfrastructure
Imports Microsoft.Practices.Composite.Events
Imports System.Windows.Controls
Imports AspenTech.Visualisation.CommonShell

Partial Public Class PipeDetailResult
    Inherits UserControl


    Private m_clickedFlag As Boolean = False
    ''' <summary>
    ''' Holds only the rows of m_tableExpanded whose first cell has text. It is rebuilt on each
    ''' refresh and is the view bound by default.
    ''' </summary>
    Private m_tableCollapsed As DataTable = Nothing
    ''' <summary>
    ''' Holds the full table from the last refresh, with display column names. It is shown when
    ''' SwitchPhases receives "Extend".
    ''' </summary>
    Private m_tableExpanded As DataTable = Nothing
    ''' <summary>
    ''' Set once in the constructor. When no unit operation matches, it is Nothing,
    ''' GenerateGridColumns publishes False and RefreshDataInternal loads nothing.
    ''' </summary>
    Private m_pipe As Pipe

    Private m_MainWindow As AspenTech.Visualisation.CommonShell.CommonShellWindow = Nothing

    Public Property MainWindow() As AspenTech.Visualisation.CommonShell.CommonShellWindow
        Get
            Return m_MainWindow
        End Get
        Set(ByVal value As AspenTech.Visualisation.CommonShell.CommonShellWindow)
            m_MainWindow = value
        End Set
    End Property

    ''' <summary>
    ''' the no of the composition
    ''' </summary>
    Private m_CompositionNo As Integer = 0

    ''' <summary>
    ''' Zero passes False to GetDetailedCompositions and any other value passes True. Both
    ''' GenerateGridColumns and each refresh read it, so set it before initialization or before
    ''' calling RefreshData.
    ''' </summary>
    Public Property CompositionNo() As Integer
        Get
            Return m_CompositionNo
        End Get
        Set(ByVal value As Integer)
            m_CompositionNo = value
        End Set
    End Property

    Public Sub New(ByVal name As String, ByVal parent As en_ScreenParent, ByVal myWinodw As AspenTech.Visualisation.CommonShell.CommonShellWindow)
        ' Matching ignores case and surrounding spaces, so " Pipe1 " finds "PIPE1". If several
        ' pipes share the name, the first one wins.
        m_pipe = FlarenetApplication.Instance.CurrentCase.GetUnitOps().OfType(Of Pipe)().FirstOrDefault(Function(p) String.Compare(p.Name.Trim(), name.Trim(), True) = 0)
        ParentScreen = parent
        m_MainWindow = myWinodw
        ' The pipe, parent screen and main window are assigned before InitializeComponent because
        ' initialization raises OnInitialized, which reads all three.
        Me.InitializeComponent()
    End Sub

    Protected Overrides Sub OnInitialized(ByVal e As EventArgs)
        MyBase.OnInitialized(e)
        ' The handler is attached before GenerateGridColumns sets the first data source, so the
        ' layout built from that source reaches InitializeGrid.
        AddHandler xamDataGrid1.FieldLayoutInitialized, AddressOf InitializeGrid
        GenerateGridColumns()
    End Sub

    Private Sub UserControl_Loaded(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        ' This is paired with the Unsubscribe in UserControl_Unloaded, which uses the same
        ' handler, so the control listens again each time it is shown.
        MainWindow.EventAggregator.GetEvent(Of SwitchPhasesClicked).Subscribe(AddressOf SwitchPhases)
    End Sub

    Private m_ScreenParent As en_ScreenParent
    ''' <summary>
    ''' the parent screen
    ''' </summary>
    Public Property ParentScreen() As en_ScreenParent
        Get
            Return m_ScreenParent
        End Get
        Set(ByVal value As en_ScreenParent)
            m_ScreenParent = value
        End Set
    End Property
    Public Sub RefreshData()
        ' Queued at ApplicationIdle so the load runs after pending layout and input work. Each
        ' call queues its own refresh.
        Me.Dispatcher.BeginInvoke(New Action(AddressOf RefreshDataInternal), DispatcherPriority.ApplicationIdle)
    End Sub

    Private Sub RefreshDataInternal()
        If FlarenetApplication.Instance.IsCaseExists AndAlso m_pipe IsNot Nothing AndAlso m_pipe.DetailedResObj IsNot Nothing Then
            Dim retriever As RetrieveData = New RetrieveData()
            ' A parent value other than these three loads nothing. The pressure-flow screen shares
            ' the property-view path.
            Select Case m_ScreenParent
                Case en_ScreenParent.PropertyView, en_ScreenParent.PressureFlowSheet
                    RefreshDataInternalForPropertyView(retriever)
                Case en_ScreenParent.CompositionView
                    RefreshDataInternalForCompositionView(retriever)
            End Select
        End If
    End Sub

    Private Sub RefreshDataInternalForPropertyView(ByVal retriever As RetrieveData)
        If m_ScreenParent = en_ScreenParent.PropertyView Then
            m_tableExpanded = retriever.GetDetailedPropertiesDataTable(m_pipe)
        Else
            m_tableExpanded = retriever.GetDetailedResultTable(m_pipe)
        End If

        ' Headers come from the resource "Column_<name>". When the lookup returns that key
        ' unchanged (compared ignoring case), the raw name is kept. A UnitType extended property
        ' adds the unit on a second line, so "Pressure" with a unit becomes "Pressure" + CRLF +
        ' "(unit)".
        For Each column As DataColumn In m_tableExpanded.Columns
            Dim colName As String = ResourceHelper.GetString("Column_" & column.ColumnName)
            If String.Compare("Column_" & column.ColumnName, colName, True) = 0 Then
                colName = column.ColumnName
            End If
            Dim unitString As String = CStr(m_tableExpanded.Columns(column.Ordinal).ExtendedProperties("UnitType"))
            If Not String.IsNullOrEmpty(unitString) Then
                colName += vbCrLf & "(" & XmlUtility.GetUnitString(unitString) & ")"
            End If
            ' In the property view only the cell, pipedistance and phase columns keep the full
            ' header. Every other header loses its first nine characters.
            If m_ScreenParent <> en_ScreenParent.PropertyView OrElse _
                (m_ScreenParent = en_ScreenParent.PropertyView AndAlso (String.Compare(column.ColumnName, "cell", True) = 0 OrElse String.Compare(column.ColumnName, "pipedistance", True) = 0 OrElse String.Compare(column.ColumnName, "phase", True) = 0)) Then
                column.ColumnName = colName
            Else
                column.ColumnName = colName.Substring(9)
            End If
        Next

        ' Clone copies the columns but no rows. For example, rows whose first cells are "1", empty
        ' and "2" leave two rows in the collapsed table.
        m_tableCollapsed = m_tableExpanded.Clone()
        For Each row As DataRow In m_tableExpanded.Rows
            If row(0) IsNot DBNull.Value AndAlso CStr(row(0)) <> "" Then
                m_tableCollapsed.ImportRow(row)
            End If
        Next
        m_tableCollapsed.AcceptChanges()

        xamDataGrid1.DataSource = Nothing
        xamDataGrid1.DataSource = m_tableCollapsed.DefaultView
    End Sub

    ''' <summary>
    ''' Composition headers get the resource name only, with no unit line and no trimming.
    ''' </summary>
    Private Sub RefreshDataInternalForCompositionView(ByVal retriever As RetrieveData)
        If CompositionNo = 0 Then
            m_tableExpanded = retriever.GetDetailedCompositions(False, m_pipe)
        Else
            m_tableExpanded = retriever.GetDetailedCompositions(True, m_pipe)
        End If

        For Each column As DataColumn In m_tableExpanded.Columns
            Dim colName As String = ResourceHelper.GetString("Column_" & column.ColumnName)
            If String.Compare("Column_" & column.ColumnName, colName, True) = 0 Then
                colName = column.ColumnName
            End If
            column.ColumnName = colName
        Next

        m_tableCollapsed = m_tableExpanded.Clone()
        For Each row As DataRow In m_tableExpanded.Rows
            If row(0) IsNot DBNull.Value AndAlso CStr(row(0)) <> "" Then
                m_tableCollapsed.ImportRow(row)
            End If
        Next
        m_tableCollapsed.AcceptChanges()

        xamDataGrid1.DataSource = Nothing
        xamDataGrid1.DataSource = m_tableCollapsed.DefaultView
    End Sub

    ''' <summary>
    ''' Binds a row-less clone of the table a refresh would load, so the grid builds its field
    ''' layout from the final header names before any data arrives. The published flag is False when
    ''' there is no pipe or detailed result and True otherwise.
    ''' </summary>
    Private Sub GenerateGridColumns()
        If m_pipe Is Nothing OrElse m_pipe.DetailedResObj Is Nothing Then
            MainWindow.EventAggregator.GetEvent(Of DisableControlOfPipeDetailResultEvent).Publish(False)
            Return
        Else
            MainWindow.EventAggregator.GetEvent(Of DisableControlOfPipeDetailResultEvent).Publish(True)
        End If

        Dim retriever As RetrieveData = New RetrieveData()
        Dim resultTable As DataTable = Nothing

        ' The same parent-to-table mapping as the refresh path, so the layout columns match the
        ' data loaded later.
        If m_ScreenParent = en_ScreenParent.PressureFlowSheet Then
            resultTable = retriever.GetDetailedResultTable(m_pipe)
        ElseIf m_ScreenParent = en_ScreenParent.PropertyView Then
            resultTable = retriever.GetDetailedPropertiesDataTable(m_pipe)
        Else
            If CompositionNo = 0 Then
                resultTable = retriever.GetDetailedCompositions(False, m_pipe)
            Else
                resultTable = retriever.GetDetailedCompositions(True, m_pipe)
            End If
        End If

        For Each column As DataColumn In resultTable.Columns
            Dim colName As String = ResourceHelper.GetString("Column_" & column.ColumnName)
            If String.Compare("Column_" & column.ColumnName, colName, True) = 0 Then
                colName = column.ColumnName
            End If
            Dim unitString As String = CStr(resultTable.Columns(column.Ordinal).ExtendedProperties("UnitType"))
            If Not String.IsNullOrEmpty(unitString) Then
                colName += vbCrLf & "(" & XmlUtility.GetUnitString(unitString) & ")"
            End If
            If m_ScreenParent <> en_ScreenParent.PropertyView OrElse _
                (m_ScreenParent = en_ScreenParent.PropertyView AndAlso (String.Compare(column.ColumnName, "cell", True) = 0 OrElse String.Compare(column.ColumnName, "pipedistance", True) = 0 OrElse String.Compare(column.ColumnName, "phase", True) = 0)) Then
                column.ColumnName = colName
            Else
                column.ColumnName = colName.Substring(9)
            End If
        Next
        xamDataGrid1.DataSource = resultTable.Clone.DefaultView
    End Sub

    ''' <summary>
    ''' Every new field layout gets its settings first, and only then is a data load queued.
    ''' </summary>
    Private Sub InitializeGrid(ByVal sender As Object, ByVal e As FieldLayoutInitializedEventArgs)
        CustomizeGrid(e.FieldLayout)
        RefreshData()
    End Sub

    Private Sub CustomizeGrid(ByVal layout As FieldLayout)
        ' Settings apply only once the grid has at least one field layout.
        If xamDataGrid1.FieldLayouts.Count > 0 Then
            xamDataGrid1.AutoFit = True
            xamDataGrid1.FieldSettings.LabelTextAlignment = TextAlignment.Center
            xamDataGrid1.FieldSettings.DataValueChangedNotificationsActive = True
            xamDataGrid1.FieldLayoutSettings.HighlightAlternateRecords = True
            xamDataGrid1.FieldLayoutSettings.RecordSelectorLocation = RecordSelectorLocation.Default
            xamDataGrid1.FieldSettings.CellClickAction = CellClickAction.EnterEditModeIfAllowed
            xamDataGrid1.FieldLayoutSettings.AllowClipboardOperations = AllowClipboardOperations.Copy
            ' The grid formats values in the thread's current culture, while keyboard input is
            ' switched to en-US.
            Me.xamDataGrid1.Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
            System.Windows.Input.InputLanguageManager.Current.CurrentInputLanguage = System.Globalization.CultureInfo.GetCultureInfo("en-US")

            ' The first three fields stay pinned to the near edge while scrolling, so the layout
            ' needs at least three fields. FixedFieldUIType.None hides the pinning controls from
            ' the user.
            layout.Fields(0).FixedLocation = FixedFieldLocation.FixedToNearEdge
            layout.Fields(1).FixedLocation = FixedFieldLocation.FixedToNearEdge
            layout.Fields(2).FixedLocation = FixedFieldLocation.FixedToNearEdge
            xamDataGrid1.FieldLayoutSettings.FixedFieldUIType = FixedFieldUIType.None

            ' Any parent other than the property or composition view, including the pressure-flow
            ' screen, gets the read-only pressure-flow settings.
            Select Case m_ScreenParent
                Case en_ScreenParent.PropertyView
                    CustomizeGridForPropertyView(layout)
                Case en_ScreenParent.CompositionView
                    CustomizeGridForCompositionView(layout)
                Case Else
                    CustomizeGridForPressureFlowView(layout)
            End Select
        End If
    End Sub

    Private Sub CustomizeGridForPressureFlowView(ByVal layout As FieldLayout)
        xamDataGrid1.FieldSettings.DataValueChangedNotificationsActive = True
        'do not allow edit
        layout.FieldSettings.AllowEdit = False
        ' Widens the second field, which is the only width set explicitly.
        layout.Fields(1).Width = New FieldLength(160)
    End Sub

    ''' <summary>
    ''' Editing is not turned off here, so the grid-wide EnterEditModeIfAllowed applies. Only
    ''' columns whose ColumnType is 2 (Double) or 1 (Integer) get a numeric editor; all other fields
    ''' keep their defaults.
    ''' </summary>
    Private Sub CustomizeGridForCompositionView(ByVal layout As FieldLayout)
        For Each gridField As Field In layout.Fields
            Dim fieldType As Type = Nothing
            ' Column metadata is read from the table behind the current DataView. This requires
            ' the data source to be a DataView with a column named like each field.
            If CType(xamDataGrid1.DataSource, DataView).Table.Columns(gridField.Name).ExtendedProperties("ColumnType") = 2 Then
                fieldType = GetType(System.Double)
            ElseIf CType(xamDataGrid1.DataSource, DataView).Table.Columns(gridField.Name).ExtendedProperties("ColumnType") = 1 Then
                fieldType = GetType(Integer)
            Else
                Continue For
            End If

            Dim editorStyle As New Style()
            Dim bindingformate = New Setter()
            bindingformate.Property = XamNumericEditor.FormatProperty

            ' The display format is looked up from the "Composition" group by the column's
            ' DataKey.
            bindingformate.Value = XmlUtility.GetFormat("Composition", CStr(CType(xamDataGrid1.DataSource, DataView).Table.Columns(gridField.Name).ExtendedProperties("DataKey")))

            editorStyle.TargetType = GetType(XamNumericEditor)
            editorStyle.Setters.Add(bindingformate)

            gridField.Settings.EditAsType = fieldType
            gridField.Settings.EditorType = GetType(XamNumericEditor)
            gridField.Settings.EditorStyle = editorStyle
        Next
    End Sub

    ''' <summary>
    ''' Works like the composition customization, but every field is made read-only first, including
    ''' the non-numeric ones skipped below.
    ''' </summary>
    Private Sub CustomizeGridForPropertyView(ByVal layout As FieldLayout)
        For Each gridField As Field In layout.Fields
            'do not allow edit
            gridField.Settings.AllowEdit = False
            Dim fieldType As Type = Nothing
            If CType(xamDataGrid1.DataSource, DataView).Table.Columns(gridField.Name).ExtendedProperties("ColumnType") = 2 Then
                fieldType = GetType(System.Double)
            ElseIf CType(xamDataGrid1.DataSource, DataView).Table.Columns(gridField.Name).ExtendedProperties("ColumnType") = 1 Then
                fieldType = GetType(Integer)
            Else
                Continue For
            End If

            Dim editorStyle As New Style()
            Dim bindingformate = New Setter()
            bindingformate.Property = XamNumericEditor.FormatProperty

            ' Formats for property columns come from the "Phase" group.
            bindingformate.Value = XmlUtility.GetFormat("Phase", CStr(CType(xamDataGrid1.DataSource, DataView).Table.Columns(gridField.Name).ExtendedProperties("DataKey")))

            editorStyle.TargetType = GetType(XamNumericEditor)
            editorStyle.Setters.Add(bindingformate)

            gridField.Settings.EditAsType = fieldType
            gridField.Settings.EditorType = GetType(XamNumericEditor)
            gridField.Settings.EditorStyle = editorStyle
        Next
    End Sub

    ''' <summary>
    ''' The comparison is case-sensitive: only the exact string "Extend" shows every row, and any
    ''' other value shows the collapsed rows.
    ''' </summary>
    Private Sub SwitchPhases(ByVal clickOption As String)
        If clickOption = "Extend" Then
            xamDataGrid1.DataSource = m_tableExpanded.DefaultView
        Else
            xamDataGrid1.DataSource = m_tableCollapsed.DefaultView
        End If
    End Sub

    ''' <summary>
    ''' The workbook format follows the version number returned by Common.VersionOfExcel.
    ''' </summary>
    Public Sub ExportToExcel()
        Dim excelVersion = Common.VersionOfExcel()
        Dim exporter As DataPresenterExcelExporter = New DataPresenterExcelExporter()
        Dim options As ExportOptions = New ExportOptions()

        ' Versions 2007, 2010, 2013 and 2016 get an .xlsx file in the 2007 format. 2003 gets .xls
        ' below, and any other value exports nothing.
        If excelVersion = 2007 Or excelVersion = 2010 Or excelVersion = 2013 Or excelVersion = 2016 Then
            Dim fileName As String = Common.GetTempFileName(".xlsx")

            Try
                exporter.Export(xamDataGrid1, fileName, Infragistics.Documents.Excel.WorkbookFormat.Excel2007, options)
                ' The temp file opens in the program associated with its extension. A failure
                ' is caught and shown.
                Process.Start(fileName)
            Catch ex As Exception
                Windows.MessageBox.Show(ex.Message)
            End Try

        End If

        If excelVersion = 2003 Then
            Dim fileName As String = Common.GetTempFileName(".xls")

            Try
                exporter.Export(xamDataGrid1, fileName, Infragistics.Documents.Excel.WorkbookFormat.Excel97To2003, options)
                Process.Start(fileName)
            Catch ex As Exception
                Windows.MessageBox.Show(ex.Message)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Marks the event handled when a cell's tooltip text is empty or whitespace, which stops an
    ''' empty tooltip from opening.
    ''' </summary>
    Private Sub CVP_ToolTipOpening(ByVal sender As Object, ByVal e As System.Windows.Controls.ToolTipEventArgs)
        If Equals(sender.GetType(), GetType(CellValuePresenter)) Then
            If ((sender IsNot Nothing) AndAlso (String.IsNullOrEmpty(CType(sender, CellValuePresenter).ToolTip.ToString().Trim()))) Then
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Any selection change reloads the grid through the idle-priority queue rather than
    ''' immediately.
    ''' </summary>
    Private Sub SelectionChanged(ByVal sender As Object, ByVal args As EventArgs)
        RefreshData()
    End Sub

    Private Sub UserControl_Unloaded(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        ' Removes the subscription added in UserControl_Loaded, so a control that has left the
        ' visual tree stops swapping data sources.
        MainWindow.EventAggregator.GetEvent(Of SwitchPhasesClicked).Unsubscribe(AddressOf SwitchPhases)
    End Sub
End Class
