' Shows a data logger's recorded time series as a read-only grid with one Time column plus one
' column per logged variable, and exports that grid to an Excel workbook. The constructor stores
' the logger and shell window, and OnInitialized builds the table, works out the row time step and
' subscribes to shell events. The table, the search position iIndex and the time step interval are
' shared state: RefreshData appends one sample at a time through GetTimeIndex, while
' UpdateHistoricalDataGrid rebuilds everything from the logger. The row count is capped at the
' logger's LoggerSize.
Imports System.IO

Imports System.Globalization
Imports System.Windows.Input
Imports System.Windows.Controls

Imports AspenTech.Visualisation.CommonShell
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.DataPresenter.ExcelExporter
Imports Infragistics.Documents.Excel

Imports FlarenetFramework
Imports FlarenetInfrastructure
Imports System.Windows
Imports System.Threading
Partial Public Class Historical
    Inherits UserControl


#Region "Private atributes"
    'add in instance of the CommonShell 
    Private table1 As DataTable
    ''' <summary>
    ''' The logger whose TimeArray and VariableHistoryList supply every row; most methods read it
    ''' without checking for Nothing.
    ''' </summary>
    Private m_DataLoggerObject As DataLoggerObject
    ''' <summary>
    ''' Seconds between displayed rows: the smallest whole number that both the sample interval and
    ''' the solver display interval divide evenly. GetTimeIndex adds it to the last row's time to
    ''' pick the next sample.
    ''' </summary>
    Private interval As Double
    Private m_name As String
    Private m_MainWindow As CommonShellWindow = Nothing
    ''' <summary>
    ''' Position in Data.TimeArray where GetTimeIndex starts its next search, so samples already
    ''' shown are not scanned again.
    ''' </summary>
    Private iIndex As Integer = 0
#End Region 'Private attributes 

#Region "Public properties"
    Public Property Data() As DataLoggerObject
        Get
            Return m_DataLoggerObject
        End Get
        Set(ByVal value As DataLoggerObject)
            m_DataLoggerObject = value
        End Set
    End Property

    Public Property LoggerName() As String
        Get
            Return m_name
        End Get
        Set(ByVal value As String)
            m_name = value
        End Set
    End Property

    Public Property MainWindow() As CommonShellWindow
        Get
            Return m_MainWindow
        End Get
        Set(ByVal value As CommonShellWindow)
            m_MainWindow = value
        End Set
    End Property
#End Region 'Public properties

#Region "Public methods"
    ''' <summary>
    ''' Call back for historical view.
    ''' </summary>
    ''' <param name="name">Name of data viewer</param>
    ''' <param name="myWindow">Common shell wpf window</param>
    ''' <param name="myDataLogger">The data logger that is being rendered</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal name As String, ByVal myWindow As CommonShellWindow, ByVal myDataLogger As FlarenetFramework.DataLoggerObject)
        MyBase.New()

        'get access to the Common shell
        Me.m_name = name
        Me.m_MainWindow = myWindow
        Me.m_DataLoggerObject = myDataLogger

        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Centralised initialisation code.
    ''' </summary>
    Protected Overrides Sub OnInitialized(ByVal e As System.EventArgs)
        ' The table and event subscriptions are built here rather than in the constructor, after
        ' InitializeComponent has created xamDataGrid1.
        MyBase.OnInitialized(e)


        'Add the column to the datatable table1
        table1 = New DataTable()
        ' Column 0 holds the time, and the fill code writes to it by position.
        table1.Columns.Add("Time")
        Dim solver As DynamicSolver = FlarenetApplication.Instance.GetSolver().Dynamic
        If (Not Data Is Nothing) Then
            If (Not Data.VariableHistoryList Is Nothing) Then
                For Each varHistory As VariableHistory In Data.VariableHistoryList
                    ' Columns are named "ObjectName - PropertyFriendlyName", and the fill loops
                    ' find a variable's column by comparing against this same text.
                    ' DataTable.Columns.Add throws if two variables produce the same name.
                    table1.Columns.Add(varHistory.VariableReference.ObjectName + " - " + varHistory.VariableReference.PropertyFriendlyName)
                Next
            End If
        End If
        'Fill in the data in the datatable tabel1
        If (Not Data.VariableHistoryList Is Nothing) Then
            If (Data.TimeArray.Count > 0) Then
                Dim sampleCount As Integer = Data.TimeArray.Count
                Dim start_index As Integer
                ' Only the newest LoggerSize samples are loaded. For example, 150 samples with
                ' LoggerSize 100 give start_index 50, so indices 50 to 149 become rows.
                If (sampleCount > Data.LoggerSize) Then
                    start_index = sampleCount - Data.LoggerSize
                Else
                    start_index = 0
                End If
                For i As Integer = start_index To sampleCount - 1
                    Dim row As DataRow = table1.NewRow()
                    For Each varHistory As VariableHistory In Data.VariableHistoryList
                        ' This is set again for each variable, but the value is the same every
                        ' time.
                        row(0) = Data.TimeArray(i)
                        For Each column As System.Data.DataColumn In table1.Columns
                            If column.Caption = varHistory.VariableReference.ObjectName & " - " & varHistory.VariableReference.PropertyFriendlyName Then
                                ' A history value equal to -32767 is shown as the text "<empty>"
                                ' instead of a number.
                                If varHistory.Histrory(i) = -32767 Then
                                    row(column) = "<empty>"
                                Else
                                    row(column) = varHistory.Histrory(i)
                                End If
                            End If
                        Next

                    Next
                    table1.Rows.Add(row)
                Next
            End If
        End If

        xamDataGrid1.DataSource = table1.DefaultView

        If table1.Rows.Count > 1 Then
            ' After the initial load, the next-sample search begins at the last row's position
            ' rather than at the start of TimeArray.
            iIndex = table1.Rows.Count - 1
        End If

        'get the interval
        Dim parts As String() = Data.SampleInterval.Split(":"c)
        ' SampleInterval is read as "h:m:s" and converted to seconds, so "01:02:03" gives 3723.
        ' Fewer than three parts or a non-numeric part makes this line throw.
        Dim sampleinterval As Double = Double.Parse(CStr(System.Convert.ToInt32(parts(0)) * 3600 + System.Convert.ToInt32(parts(1)) * 60 + System.Convert.ToInt32(parts(2))))

        'calculating sampling interval
        Dim displayInterval As Double = solver.Integrator.DisplayInterval.Value
        Dim maxInterval As Integer = CInt(If(sampleinterval > displayInterval, sampleinterval, displayInterval))
        ' This search finds the first value, counting up from the larger interval, that both
        ' intervals divide evenly. For a 30 s sample and 20 s display interval, it tests 30, 31
        ' and so on up to 600, and stops at 60. If nothing matches, interval keeps its previous
        ' value.
        For i As Integer = maxInterval To CInt(sampleinterval * displayInterval)
            If (i Mod sampleinterval = 0 AndAlso i Mod displayInterval = 0) Then 'check to see if I mod interval is 0 then this is the interval for the logger
                Me.interval = i
                Exit For
            End If
        Next


        ' Variable and sample-interval changes come through the shell's event aggregator. A change
        ' to the logger's variables, or their deletion, rebuilds the whole table.
        MainWindow.EventAggregator.GetEvent(Of UpdateDataLoggerUIEvent)().Subscribe(Sub(s) UpdateHistoricalDataGrid())
        MainWindow.EventAggregator.GetEvent(Of UpdateDataLoggerNameEvent)().Subscribe(AddressOf UpdateDataLoggerName)
        MainWindow.EventAggregator.GetEvent(Of UpdateDataLoggerSampleIntervalEvent)().Subscribe(Sub(s) UpdateDataLoggerSampleInterval())
        MainWindow.EventAggregator.GetEvent(Of DeleteDataLoggerVariablesEvent)().Subscribe(Sub(s) UpdateHistoricalDataGrid())

    End Sub


    ''' <summary>
    ''' Sets all columns from xamDataGrid to pinned except the initial column which is pinned "Left" and locked in
    ''' </summary>
    ''' <param name="sender">field layout initialised</param>
    ''' <param name="e">field layout initialised event argument</param>
    ''' <remarks></remarks>
    Private Sub xamDataGrid_FieldLayoutInitialized(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.FieldLayoutInitializedEventArgs)
        ' The event supplies the grid whose layout was initialised, so the same handler works for
        ' whichever grid raises it.
        Dim dataGrid = DirectCast(sender, XamDataGrid)

        CustomizeGrid(dataGrid, e.FieldLayout)
    End Sub

    ''' <summary>
    ''' Customizes the grid
    ''' </summary>
    Private Sub CustomizeGrid(ByVal grid As Infragistics.Windows.DataPresenter.XamDataGrid, ByVal fieldLayout As Infragistics.Windows.DataPresenter.FieldLayout)
        Me.xamDataGrid1.AutoFit = True
        'editing
        Me.xamDataGrid1.FieldSettings.LabelTextAlignment = System.Windows.TextAlignment.Center
        Me.xamDataGrid1.FieldSettings.DataValueChangedNotificationsActive = True
        Me.xamDataGrid1.FieldLayoutSettings.HighlightAlternateRecords = True
        Me.xamDataGrid1.FieldLayoutSettings.RecordSelectorLocation = Infragistics.Windows.DataPresenter.RecordSelectorLocation.Default
        Me.xamDataGrid1.FieldSettings.CellClickAction = Infragistics.Windows.DataPresenter.CellClickAction.EditCell
        xamDataGrid1.FieldLayoutSettings.AllowClipboardOperations = Infragistics.Windows.DataPresenter.AllowClipboardOperations.Copy
        ' Grid text uses the current thread culture's formatting.
        Me.xamDataGrid1.Language = Markup.XmlLanguage.GetLanguage(Thread.CurrentThread.CurrentCulture.Name)

        ' The shell-wide input language is switched to US English whenever a layout is customised.
        System.Windows.Input.InputLanguageManager.Current.CurrentInputLanguage = CultureInfo.GetCultureInfo("en-US")
        fieldLayout.FieldSettings.LabelHeight = 30
        'line up headings
        grid.FieldLayoutSettings.AutoFitMode = Infragistics.Windows.DataPresenter.AutoFitMode.OnlyWithVisibleDefaultFieldLayout
        ' Cells stay read-only even though clicking a cell puts it in edit mode; copy is the only
        ' clipboard action allowed.
        grid.FieldSettings.AllowEdit = False
        ' The Time column stays pinned on the near side while the variable columns scroll, and the
        ' pinning UI is hidden so users cannot change it.
        fieldLayout.Fields.Item(0).FixedLocation = Infragistics.Windows.DataPresenter.FixedFieldLocation.FixedToNearSide
        grid.FieldLayoutSettings.FixedFieldUIType = Infragistics.Windows.DataPresenter.FixedFieldUIType.None
    End Sub


    ''' <summary>
    ''' Delete all data in the data logger
    ''' </summary>
    Public Sub DeleteData()

        ' The columns are kept. With the table empty, the next GetTimeIndex call returns 0, so
        ' refreshing restarts from the first sample in TimeArray.
        table1.Rows.Clear()
        iIndex = 0

    End Sub

    ''' <summary>
    ''' Update transient data of the data logger 
    ''' </summary>
    Public Sub RefreshData()
        ' The work is queued on the control's dispatcher at the priority from the application
        ' preferences, so callers on other threads can request a refresh. The call returns before
        ' the row is added.
        Me.Dispatcher.BeginInvoke(New Action(AddressOf RefreshDataInternal), FlarenetApplication.Instance.GetPreferences().Priority)
    End Sub

#End Region 'Public methods

    ''' <summary>
    ''' Finds the index in the time array of the next time to show
    ''' </summary>
    Private Function GetTimeIndex() As Integer
        ' The return value is 0 when the table is empty, so the first sample is used. It is -1
        ' when no sample at the expected next time exists yet.
        Dim time_index As Integer = 0
        If table1.Rows.Count > 0 Then
            time_index = -1
            Dim lastRow As Integer = table1.Rows.Count - 1
            ' The expected time is the last row's time plus interval. For example, a last row at
            ' 120 with interval 60 makes this look for 180.
            Dim nextTime As Integer = CInt(table1.Rows(lastRow)(0) + interval)
            For i As Integer = iIndex To Data.TimeArray.Count - 1
                If Data.TimeArray(i) = nextTime Then
                    time_index = i
                    ' The search position moves past the match, so the next call looks only at
                    ' later samples.
                    iIndex = i + 1
                    Exit For
                End If
            Next
        End If
        Return time_index
    End Function

    ''' <summary>
    ''' Adds at most one row per call: the sample that GetTimeIndex finds. Nothing happens when the
    ''' logger has no variables or no times, or when no matching time exists.
    ''' </summary>
    Private Sub RefreshDataInternal()

        If (Not Data.VariableHistoryList Is Nothing) Then
            If Data.VariableHistoryList.Count > 0 AndAlso Data.TimeArray.Count > 0 Then
                Dim time_index As Integer = 0
                Dim row As DataRow = table1.NewRow

                ' Below LoggerSize the table grows. At or above it, each new row displaces the
                ' oldest, so the row count stays at LoggerSize.
                If table1.Rows.Count < Data.LoggerSize Then 'add new row if it is less than logger size, if greater replace old rows
                    time_index = GetTimeIndex()
                    If time_index <> -1 Then
                        row(0) = Data.TimeArray(time_index) 'add time
                        For Each varHistory As VariableHistory In Data.VariableHistoryList
                            For Each column As DataColumn In table1.Columns
                                If column.Caption = varHistory.VariableReference.ObjectName & " - " & varHistory.VariableReference.PropertyFriendlyName Then
                                    If varHistory.Histrory(time_index) = -32767 Then
                                        row(column) = "<empty>"
                                    Else
                                        row(column) = varHistory.Histrory(time_index)
                                    End If
                                End If
                            Next
                        Next
                        table1.Rows.Add(row)

                        ' Clearing and reassigning the source makes the grid rebind to the updated
                        ' table view.
                        Me.xamDataGrid1.DataSource = Nothing
                        Me.xamDataGrid1.DataSource = table1.DefaultView
                    End If

                Else 'delete first row, add new row, while keeping size of logger
                    time_index = GetTimeIndex()
                    If time_index <> -1 Then
                        ' The oldest row is removed only after a new sample has been found, so the
                        ' table never shrinks when there is nothing to add.
                        table1.Rows.RemoveAt(0)
                        row(0) = Data.TimeArray(time_index) 'add time
                        For Each varHistory As VariableHistory In Data.VariableHistoryList
                            For Each column As DataColumn In table1.Columns
                                If column.Caption = varHistory.VariableReference.ObjectName & " - " & varHistory.VariableReference.PropertyFriendlyName Then
                                    If varHistory.Histrory(time_index) = -32767 Then
                                        row(column) = "<empty>"
                                    Else
                                        row(column) = varHistory.Histrory(time_index)
                                    End If
                                End If
                            Next
                        Next
                        table1.Rows.Add(row)

                        Me.xamDataGrid1.DataSource = Nothing
                        Me.xamDataGrid1.DataSource = table1.DefaultView
                    End If

                End If


            End If
        End If
    End Sub


    ''' <summary>
    ''' Event handler
    ''' Update all data in the data logger
    ''' </summary>
    Public Sub UpdateHistoricalDataGrid()

        ' A new table replaces the old one, so columns for removed or added variables are rebuilt,
        ' not patched. The fill steps repeat those in OnInitialized.
        table1 = New DataTable()
        table1.Columns.Add("Time")
        If (Not Data Is Nothing) Then
            If (Not Data.VariableHistoryList Is Nothing) Then
                For Each varHistory As VariableHistory In Data.VariableHistoryList
                    table1.Columns.Add(varHistory.VariableReference.ObjectName + " - " + varHistory.VariableReference.PropertyFriendlyName)
                Next
            End If
        End If

        'Fill in the data in the datatable tabel1
        If (Not Data.VariableHistoryList Is Nothing) Then
            If (Data.TimeArray.Count > 0) Then
                Dim sampleCount As Integer = Data.TimeArray.Count
                Dim start_index As Integer
                If (sampleCount > Data.LoggerSize) Then
                    start_index = sampleCount - Data.LoggerSize
                Else
                    start_index = 0
                End If
                For i As Integer = start_index To sampleCount - 1
                    Dim row As DataRow = table1.NewRow()
                    For Each varHistory As VariableHistory In Data.VariableHistoryList
                        row(0) = Data.TimeArray(i)
                        For Each column As System.Data.DataColumn In table1.Columns
                            If column.Caption = varHistory.VariableReference.ObjectName & " - " & varHistory.VariableReference.PropertyFriendlyName Then
                                If varHistory.Histrory(i) = -32767 Then
                                    row(column) = "<empty>"
                                Else
                                    row(column) = varHistory.Histrory(i)
                                End If
                            End If
                        Next
                    Next
                    table1.Rows.Add(row)
                Next
            End If
        End If

        xamDataGrid1.DataSource = table1.DefaultView
        ' The kept samples may be fewer than before, so the next time search starts from the
        ' beginning of TimeArray.
        iIndex = 0

    End Sub

    ''' <summary>
    ''' The data logger name changes.
    ''' </summary>
    Private Sub UpdateDataLoggerName(ByVal newName As String)

    End Sub

    'sample interval being modified
    Private Sub UpdateDataLoggerSampleInterval()

        ' The time step is recalculated the same way as at start-up. Rows already in the table are
        ' not rebuilt; only later refreshes use the new step.
        Dim solver As DynamicSolver = FlarenetApplication.Instance.GetSolver().Dynamic
        Dim parts As String() = Data.SampleInterval.Split(":"c)
        Dim sampleinterval As Double = Double.Parse(CStr(System.Convert.ToInt32(parts(0)) * 3600 + System.Convert.ToInt32(parts(1)) * 60 + System.Convert.ToInt32(parts(2))))
        Dim displayInterval As Double = solver.Integrator.DisplayInterval.Value
        Dim maxInterval As Integer = CInt(If(sampleinterval > displayInterval, sampleinterval, displayInterval))
        For i As Integer = maxInterval To CInt(sampleinterval * displayInterval)
            If (i Mod sampleinterval = 0 AndAlso i Mod displayInterval = 0) Then 'check to see if I mod interval is 0 then this is the interval for the logger
                Me.interval = i
                Exit For
            End If
        Next

        ' The grid is rebound to the existing table view.
        Me.xamDataGrid1.DataSource = table1.DefaultView
    End Sub

    ''' <summary>
    ''' Export dynamic data in the UI into excel
    ''' </summary>
    Public Sub ExportDynamicData()

        ' The detected Excel version decides the file format. Versions other than those listed
        ' below produce no export and no message.
        Dim excelVer As Integer = Common.VersionOfExcel()

        Dim excelExporter As New DataPresenterExcelExporter
        Dim options As New ExportOptions()

        ' All four of these versions share the .xlsx format. The grid is written to a temporary
        ' file, which is then opened with the program registered for that file type.
        If excelVer = 2007 Or excelVer = 2010 Or excelVer = 2013 Or excelVer = 2016 Then
            'get the filename to export to
            Dim _path As String = Common.GetTempFileName(".xlsx")
            Try

                'Export the Grid
                excelExporter.Export(Me.xamDataGrid1, _path, WorkbookFormat.Excel2007, options)
                'open Excel with the saved file
                Process.Start(_path)
            Catch ex As Exception
                ' An export or launch failure is shown here.
                MessageBox.Show(ex.Message)

            End Try
        End If

        ' Excel 2003 gets the older binary .xls format.
        If excelVer = 2003 Then
            'get the filename to export to
            Dim _path As String = Common.GetTempFileName(".xls")
            Try

                'Export the Grid
                excelExporter.Export(Me.xamDataGrid1, _path, WorkbookFormat.Excel97To2003, options)
                'open Excel with the saved file
                Process.Start(_path)
            Catch ex As Exception
                ' A failure to export or to open the file is reported in a message box, and the
                ' method returns normally.
                MessageBox.Show(ex.Message)

            End Try
        End If
    End Sub
End Class
