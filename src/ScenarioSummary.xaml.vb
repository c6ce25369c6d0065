' Shows a scenario summary table for one data source at a time in an Infragistics XamDataGrid,
' with the source picked from the Sources list. OnInitialized hooks the grid's field-layout event
' and binds an emptied summary table so the grid builds its columns. That layout event then styles
' the grid and calls RefreshData. RefreshData reloads the source list, binds the chosen source's
' table and grays out ignored source columns. A selection change reruns RefreshData under a wait
' cursor, and the Excel button exports the grid to a temporary workbook and opens it.
Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media
Imports Infragistics.Documents.Excel
Imports Infragistics.Windows.DataPresenter
Imports System.IO
Imports Infragistics.Windows.DataPresenter.ExcelExporter
Imports FlarenetFramework.Common

Public Class ScenarioSummary
    Inherits System.Windows.Controls.UserControl


#Region "Properties"

#End Region

#Region "Public Methods"

    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub OnInitialized(ByVal e As EventArgs)
        MyBase.OnInitialized(e)
        ' The handler is added before GenerateGridColumns binds the grid, so the layout
        ' initialization that binding leads to reaches InitializeGrid.
        AddHandler xamDataGrid1.FieldLayoutInitialized, AddressOf InitializeGrid
        GenerateGridColumns()

    End Sub

    ''' <summary>
    ''' Keeps the user's selection by index across reloads. For example, if index 3 was selected and
    ''' the list now holds 2 names, index 3 is not below 2, so source 0 is loaded instead.
    ''' </summary>
    Public Sub RefreshData()
        Dim dataRetriever As New FlarenetFramework.RetrieveData
        Dim sourceNames As List(Of String) = dataRetriever.GetAllSourceNames()
        Dim previousIndex As Integer = 0
        If Sources.SelectedItem Is Nothing Then
            Sources.SelectedIndex = 0
        Else
            previousIndex = Sources.SelectedIndex
        End If

        ' Populate the Sources here to avoid making a second call later to obtain the sources
        Sources.ItemsSource = sourceNames

        ' When nothing was selected, or the selected index is past the end of a shorter list, the
        ' first source is loaded; with no sources, an empty name is passed.
        If previousIndex >= sourceNames.Count Then previousIndex = 0
        Dim detailsDataTable As DataTable = dataRetriever.GetScenarioSummaryTable(If(sourceNames.Count > 0, sourceNames(previousIndex), String.Empty))


        ' Items reflects the list assigned above, so an empty source list unbinds the grid rather
        ' than showing the table fetched for an empty name.
        If Sources.Items.Count > 0 Then
            xamDataGrid1.DataSource = detailsDataTable.DefaultView
            GrayoutIgnoredSources(detailsDataTable)
        Else
            xamDataGrid1.DataSource = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The Finally block restores the normal cursor even when RefreshData throws.
    ''' </summary>
    Private Sub Sources_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Mouse.OverrideCursor = Cursors.Wait
        Try
            RefreshData()
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Stops a cell tooltip from appearing when its text is empty or only whitespace, by marking
    ''' the opening event handled.
    ''' </summary>
    Private Sub CVP_ToolTipOpening(ByVal sender As Object, ByVal e As System.Windows.Controls.ToolTipEventArgs)

        If sender.GetType().Equals(GetType(CellValuePresenter)) AndAlso sender IsNot Nothing Then
            'This block of code gets called whenever a tooltip is attempted to be opened for some cellvalue presenter
            Dim cEl As CellValuePresenter = CType(sender, CellValuePresenter)
            If String.IsNullOrEmpty(cEl.ToolTip.ToString.Trim) Then
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub GenerateGridColumns()
        Dim dataRetriever As New FlarenetFramework.RetrieveData
        dataRetriever.GetAllSourceNames()
        ' LV Bug 41412: XamDataGrid messes up field names if sources move or new sources added
        ' Horizontal layout with fixed detail names and source columns is needed
        Dim detailsDataTable As DataTable = dataRetriever.GetScenarioSummaryTable(String.Empty)
        ' Rows are cleared so the grid generates its fields from the table's columns alone before
        ' any source's data is bound.
        If detailsDataTable IsNot Nothing Then
            detailsDataTable.Clear()
            xamDataGrid1.DataSource = detailsDataTable.DefaultView
        End If
    End Sub

    ''' <summary>
    ''' Styles the new layout first, then loads the selected source's data into it.
    ''' </summary>
    Private Sub InitializeGrid(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.FieldLayoutInitializedEventArgs)
        CustomizeGrid(e.FieldLayout)
        RefreshData()
    End Sub


    ''' <summary>
    ''' Runs only once the grid has a layout. The first field is pinned to the near edge at width
    ''' 160 and the second field is set to width 150, so the layout needs at least two fields.
    ''' Resizing is then turned off.
    ''' </summary>
    Private Sub CustomizeGrid(ByVal fieldLayout As FieldLayout)
        If xamDataGrid1.FieldLayouts.Count > 0 Then
            xamDataGrid1.FieldSettings.LabelTextAlignment = TextAlignment.Center
            xamDataGrid1.FieldSettings.DataValueChangedNotificationsActive = True
            xamDataGrid1.FieldLayoutSettings.HighlightAlternateRecords = True
            xamDataGrid1.FieldLayoutSettings.RecordSelectorLocation = Infragistics.Windows.DataPresenter.RecordSelectorLocation.Default

            xamDataGrid1.FieldSettings.CellClickAction = CellClickAction.EnterEditModeIfAllowed
            xamDataGrid1.FieldLayoutSettings.AllowClipboardOperations = Infragistics.Windows.DataPresenter.AllowClipboardOperations.Copy

            ' Values display in the current thread culture, while keyboard input is switched to US
            ' English.
            Me.xamDataGrid1.Language = XmlLanguage.GetLanguage(Thread.CurrentThread.CurrentCulture.Name)
            InputLanguageManager.Current.CurrentInputLanguage = CultureInfo.GetCultureInfo("en-US")

            fieldLayout.FieldSettings.LabelHeight = 60
            fieldLayout.Fields(0).FixedLocation = FixedFieldLocation.FixedToNearEdge
            xamDataGrid1.FieldLayoutSettings.FixedFieldUIType = FixedFieldUIType.None
            fieldLayout.Fields(0).Width = New FieldLength(160)
            fieldLayout.Fields(1).Width = New FieldLength(150)
            xamDataGrid1.FieldSettings.AllowResize = False
        End If
    End Sub


    Private Sub UltraButtonExcel_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim excelVersion As Integer = VersionOfExcel()
        Dim exporter As New DataPresenterExcelExporter
        Dim options As New ExportOptions
        ' Excel 2007 to 2016 get .xlsx, 2003 gets .xls, and any other version only shows a
        ' message. A failure to write or open the file is reported to the user.
        If excelVersion = 2007 Or excelVersion = 2010 Or excelVersion = 2013 Or excelVersion = 2016 Then
            ' The temp file's extension matches the workbook format written below. Starting the
            ' file opens it in whatever program the system associates with that extension.
            Dim fileName As String = FlarenetFramework.Common.GetTempFileName(".xlsx")
            Try
                exporter.Export(xamDataGrid1, fileName, WorkbookFormat.Excel2007, options)
                System.Diagnostics.Process.Start(fileName)
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
        ElseIf excelVersion = 2003 Then
            Dim fileName As String = FlarenetFramework.Common.GetTempFileName(".xls")
            Try
                exporter.Export(xamDataGrid1, fileName, WorkbookFormat.Excel97To2003, options)
                System.Diagnostics.Process.Start(fileName)
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
        Else
            MessageBox.Show(FnetResources.ResourcesMessage.Message_Wrong_Excel_Version)
        End If

    End Sub


    ''' <summary>
    ''' Row 4 of the summary table holds a per-source flag, and each column after the first maps to
    ''' the grid field of the same ordinal. For example, if column 2 holds "Yes" in row 4, field 2's
    ''' editor text turns gray; any other value turns it black. The table must have at least five
    ''' rows.
    ''' </summary>
    Private Sub GrayoutIgnoredSources(ByRef table As DataTable)
        Dim ignoredRow As DataRow = table.Rows(4)
        For Each column As DataColumn In table.Columns
            If column.Ordinal > 0 Then
                Dim sourceField As Field = xamDataGrid1.DefaultFieldLayout.Fields(column.Ordinal)
                Dim style As Style = sourceField.Settings.EditorStyle
                ' When the field already has an editor style, the new style takes its target type
                ' and builds on it, so the earlier settings stay and only the foreground is
                ' replaced.
                Dim newStyle As New Style(GetType(Infragistics.Windows.Editors.ValueEditor))
                If style IsNot Nothing Then
                    newStyle.TargetType = style.TargetType
                    newStyle.BasedOn = style
                End If
                Dim setter As New Setter()
                setter.Property = System.Windows.Controls.Control.ForegroundProperty
                If ignoredRow(column) = "Yes" Then
                    setter.Value = Brushes.Gray
                Else
                    setter.Value = Brushes.Black
                End If
                newStyle.Setters.Add(setter)
                sourceField.Settings.EditorStyle = newStyle
            End If
        Next
    End Sub


#End Region

End Class
