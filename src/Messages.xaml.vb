' Shows the message data of the open case in five grids, one per tab, and exports the grid on the
' selected tab to a spreadsheet. Initialization queues a refresh on the dispatcher, and the
' refresh loads a data set, renames the first two columns of each table to localized headings and
' binds tables 0 to 4 to grids 1 to 5 in order. Each grid's field layout event applies one shared
' styling routine. The export handler picks the workbook format from the detected Excel version
' number.
Imports System.IO
Imports System.Windows

Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.DataPresenter.ExcelExporter

Imports FlarenetFramework
Imports FlarenetInfrastructure
Imports System.Windows.Threading
Imports System.Windows.Controls


Partial Public Class Messages
    Inherits UserControl

#Region "Public methods"

    Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Initialize the controls.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnInitialized(e As EventArgs)
        ' The base call comes first so the control's own initialization completes before the
        ' refresh is queued.
        MyBase.OnInitialized(e)
        RefreshData()
    End Sub

#End Region

#Region "Private methods"

    ''' <summary>
    ''' Use beginInvoke to refresh the data.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RefreshData()
        ' Nothing loads here: the refresh is queued at ApplicationIdle priority, so it runs on the
        ' UI thread after pending layout and rendering work, when the grids already exist.
        Dispatcher.BeginInvoke(New Action(AddressOf Me.RefreshDataInternal), DispatcherPriority.ApplicationIdle)
    End Sub

    ''' <summary>
    ''' Assign the data read to the grid datafields.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RefreshDataInternal()
        ' With no case open the grids keep whatever source they already had.
        If FlarenetApplication.Instance.IsCaseExists Then
            ' The data set is expected to hold at least five tables, matched by position to the
            ' five grids, each with at least two columns for the renaming below.
            Dim ds As DataSet = New RetrieveData().GetMessageDataSet()

            'TFS# 5057
            For Each dt As DataTable In ds.Tables
                ' Renaming happens before binding, so the field labels the grids generate show the
                ' localized names.
                dt.Columns(0).ColumnName = FnetResources.Resources.Column_number
                dt.Columns(1).ColumnName = FnetResources.Resources.Column_description
            Next


            ' Each grid's source is cleared before the new view is assigned, dropping the old
            ' binding first.
            xamDataGrid1.DataSource = Nothing
            xamDataGrid1.DataSource = ds.Tables(0).DefaultView
            xamDataGrid2.DataSource = Nothing
            xamDataGrid2.DataSource = ds.Tables(1).DefaultView
            xamDataGrid3.DataSource = Nothing
            xamDataGrid3.DataSource = ds.Tables(2).DefaultView
            xamDataGrid4.DataSource = Nothing
            xamDataGrid4.DataSource = ds.Tables(3).DefaultView
            xamDataGrid5.DataSource = Nothing
            xamDataGrid5.DataSource = ds.Tables(4).DefaultView
        End If
    End Sub

#End Region

#Region "Controls"

    ''' <summary>
    ''' On the field layout initialized event, apply styling to the grid.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub xamDataGrid_FieldLayoutInitialized(ByVal sender As Object, ByVal e As Events.FieldLayoutInitializedEventArgs)
        ' One handler serves all five grids; the sender tells which grid's layout is being styled.
        Dim grid As XamDataGrid = DirectCast(sender, XamDataGrid)
        CustomizeGrid(grid, e.FieldLayout)
    End Sub

    ''' <summary>
    ''' Override tooltip opening to disable it when there is no text
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub CVP_ToolTipOpening(sender As Object, e As ToolTipEventArgs)
        ' For a cell presenter, a tooltip whose text is empty or only whitespace is suppressed by
        ' marking the event handled.
        If sender.GetType.Equals(GetType(CellValuePresenter)) Then
            If Not sender Is Nothing Then
                If String.IsNullOrEmpty(CType(sender, CellValuePresenter).ToolTip.ToString.Trim) Then
                    e.Handled = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Change the properties of the grid.
    ''' </summary>
    ''' <param name="xamDataGrid"></param>
    ''' <param name="fieldLayout"></param>
    ''' <remarks></remarks>
    Private Sub CustomizeGrid(xamDataGrid As XamDataGrid, fieldLayout As FieldLayout)

        xamDataGrid.AutoFit = True

        xamDataGrid.FieldSettings.LabelTextAlignment = TextAlignment.Center
        xamDataGrid.FieldSettings.DataValueChangedNotificationsActive = True

        xamDataGrid.FieldLayoutSettings.HighlightAlternateRecords = True
        xamDataGrid.FieldLayoutSettings.RecordSelectorLocation = RecordSelectorLocation.Default

        xamDataGrid.FieldSettings.CellClickAction = CellClickAction.EnterEditModeIfAllowed
        xamDataGrid.FieldLayoutSettings.AllowClipboardOperations = AllowClipboardOperations.Copy
        ' Grid formatting follows the current thread culture, while keyboard input is switched to
        ' US English.
        xamDataGrid.Language = Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
        Input.InputLanguageManager.Current.CurrentInputLanguage = Globalization.CultureInfo.GetCultureInfo("en-US")
        ' Header labels get a fixed height of 60 units.
        fieldLayout.FieldSettings.LabelHeight = 60

        ' The last field fills the remaining width and cells are read-only.
        xamDataGrid.FieldLayoutSettings.AutoFitMode = AutoFitMode.ExtendLastField
        ' AllowEdit set to False means the EnterEditModeIfAllowed click action never opens an
        ' editor, so cells stay read-only while Copy stays allowed.
        xamDataGrid.FieldSettings.AllowEdit = False
        ' The first column stays pinned to the left edge while scrolling horizontally, and with no
        ' fixing UI the user cannot unpin it.
        fieldLayout.Fields(0).FixedLocation = FixedFieldLocation.FixedToNearEdge
        xamDataGrid.FieldLayoutSettings.FixedFieldUIType = FixedFieldUIType.None
    End Sub

    ''' <summary>
    ''' Exports the selected tab grid to Excel
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub UltraButtonExcel_Click(sender As Object, e As EventArgs)
        ' Versions 2007 to 2016 get .xlsx, 2003 gets .xls, and any other value only gets a
        ' message.
        Dim versionOfExcel = Common.VersionOfExcel()

        Dim Options As ExportOptions = New ExportOptions
        Dim DataGridExcelExporter As DataPresenterExcelExporter = New DataPresenterExcelExporter
        If versionOfExcel = 2007 _
        Or versionOfExcel = 2010 _
        Or versionOfExcel = 2013 _
        Or versionOfExcel = 2016 Then
            Dim xamDataGrid As XamDataGrid
            ' Tab indexes 0 to 3 pick grids 1 to 4; any other index, including out-of-range ones,
            ' picks grid 5.
            If tabControl.SelectedIndex = 0 Then
                xamDataGrid = xamDataGrid1
            ElseIf tabControl.SelectedIndex = 1 Then
                xamDataGrid = xamDataGrid2
            ElseIf tabControl.SelectedIndex = 2 Then
                xamDataGrid = xamDataGrid3
            ElseIf tabControl.SelectedIndex = 3 Then
                xamDataGrid = xamDataGrid4
            Else
                xamDataGrid = xamDataGrid5
            End If
            ' A failure of the export or open is caught and shown to the user.
            Try
                Dim fileName As String = Common.GetTempFileName(".xlsx")
                DataGridExcelExporter.Export(xamDataGrid, fileName, Infragistics.Documents.Excel.WorkbookFormat.Excel2007, Options)
                ' Starting the file path opens it with whatever application is registered for its
                ' extension.
                System.Diagnostics.Process.Start(fileName)
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
        ElseIf versionOfExcel = 2003 Then
            Dim xamDataGrid As XamDataGrid

            If tabControl.SelectedIndex = 0 Then
                xamDataGrid = xamDataGrid1
            ElseIf tabControl.SelectedIndex = 1 Then
                xamDataGrid = xamDataGrid2
            ElseIf tabControl.SelectedIndex = 2 Then
                xamDataGrid = xamDataGrid3
            ElseIf tabControl.SelectedIndex = 3 Then
                xamDataGrid = xamDataGrid4
            Else
                xamDataGrid = xamDataGrid5
            End If

            Try
                Dim fileName As String = Common.GetTempFileName(".xls")
                ' Same export as the branch above, but in the older binary workbook format.
                DataGridExcelExporter.Export(xamDataGrid, fileName, Infragistics.Documents.Excel.WorkbookFormat.Excel97To2003, Options)
                System.Diagnostics.Process.Start(fileName)
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
        Else
            ' No file is written for an unsupported version.
            MessageBox.Show(FnetResources.ResourcesMessage.Message_Wrong_Excel_Version)
        End If

    End Sub

#End Region

End Class
