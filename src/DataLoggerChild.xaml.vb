' A panel that shows one data logger, picked by name, and lets the user manage the variables it
' records. The constructor stores the name, and OnInitialized finds the matching logger in the
' solver's dynamic list, puts it in Data and binds its variables to the grid. Add, edit and delete
' commands, and the size and interval boxes, all change Data and then raise RefreshScreen so the
' host can redraw. The chart and history buttons only raise events for the host to handle. Both
' text boxes share one IsTextChanged flag, which a text change sets and a lost focus reads and
' clears.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.ComponentModel
Imports FlarenetFramework

Partial Public Class DataLoggerChild

    Public Event ButtonDeleteClick()
    Public Event ButtonCurClick()
#Region "define Commands"
    ''' <summary>
    ''' The commands are shared by every instance but only take effect through the CommandBindings
    ''' that OnInitialized adds to each panel, which route them to this panel's handlers.
    ''' </summary>
    Public Shared ReadOnly AddCommand As RoutedUICommand = New RoutedUICommand()
    Public Shared ReadOnly EditCommand As RoutedUICommand = New RoutedUICommand()
    Public Shared ReadOnly DeleteCommand As RoutedUICommand = New RoutedUICommand()
#End Region


    Private m_name As String

    ''' <summary>
    ''' The host handles these events. RefreshScreen is raised after every change made to Data here.
    ''' </summary>
    Public Event ShowStripChartScreen()
    Public Event ShowHistoricalScreen(ByVal m_data As DataLoggerObject)
    Public Event RefreshScreen(ByVal m_data As DataLoggerObject)

    Public Property LoggerName As String
        Get
            Return m_name
        End Get
        Set(ByVal value As String)
            m_name = value
        End Set
    End Property

    ''' <summary>
    ''' OnInitialized uses LoggerName to find its logger, and WPF runs it from within
    ''' InitializeComponent, so the name must be stored before that call.
    ''' </summary>
    Public Sub New(ByVal name As String)
        ' This call is required by the designer.

        m_name = name
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private m_DataLoggerObject As DataLoggerObject
    Public Property Data() As DataLoggerObject
        Get
            Return m_DataLoggerObject
        End Get
        Set(ByVal value As DataLoggerObject)
            m_DataLoggerObject = value
        End Set
    End Property
    Dim m_MainWindow As AspenTech.Visualisation.CommonShell.CommonShellWindow = Nothing
    Public Property MainWindow() As AspenTech.Visualisation.CommonShell.CommonShellWindow
        Get
            Return m_MainWindow
        End Get
        Set(ByVal value As AspenTech.Visualisation.CommonShell.CommonShellWindow)
            m_MainWindow = value
        End Set
    End Property

    Protected Overrides Sub OnInitialized(ByVal e As System.EventArgs)
        MyBase.OnInitialized(e)
        ' Limits the interval box to three two-digit groups separated by colons.
        ' tbInterval_LostFocus later copies the text straight into SampleInterval.
        tbInterval.Mask = "##:##:##"

        Me.CommandBindings.Add(New CommandBinding(DataLoggerChild.AddCommand, AddressOf ExecutedAddCommand, AddressOf CanExecuteAddCommand))
        Me.CommandBindings.Add(New CommandBinding(DataLoggerChild.EditCommand, AddressOf ExecutedEditCommand, AddressOf CanExecuteEditCommand))
        Me.CommandBindings.Add(New CommandBinding(DataLoggerChild.DeleteCommand, AddressOf ExecutedDeleteCommand, AddressOf CanExecuteDeleteCommand))

        Dim nsol = FlarenetApplication.Instance.GetSolver()
        ' Linear search in which the first logger whose Name equals LoggerName wins. If none
        ' matches, Data stays Nothing and the grid is left unbound.
        For Each logger As DataLoggerObject In nsol.Dynamic.ListDataLoggerObjects
            If logger.Name = LoggerName Then
                Data = logger
                grid1.DataContext = Data
                gbDataLogger.Header = Data.Name
                xamDataGrid1.DataSource = Data.VariablesList
                Exit For
            End If
        Next
    End Sub

#Region "command handlers"
    Private Sub ExecutedAddCommand(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        ' The dialog is modal, so RefreshScreen is raised only after it closes, whatever the user
        ' did in it.
        Dim w As New VariablesNavigator(Data, MainWindow)
        w.FlagAdd = True

        If MainWindow IsNot Nothing Then
            w.Owner = MainWindow
        End If
        w.WindowStartupLocation = WindowStartupLocation.CenterOwner
        w.ShowDialog()
        RaiseEvent RefreshScreen(Data)
    End Sub

    ''' <summary>
    ''' Adding needs no selection, so the command is always enabled.
    ''' </summary>
    Private Sub CanExecuteAddCommand(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub


    Private Sub ExecutedEditCommand(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        ' Takes the first selected record. CanExecuteEditCommand enables the command only when
        ' exactly one item is selected.
        Dim selectedVariable As Variable = CType(xamDataGrid1.SelectedItems.Records(0), Infragistics.Windows.DataPresenter.DataRecord).DataItem
        Dim w As New VariablesNavigator(Data, MainWindow)
        w.FlagEdit = True
        w.selectedVariable = selectedVariable
        If MainWindow IsNot Nothing Then
            w.Owner = MainWindow
        End If
        w.WindowStartupLocation = WindowStartupLocation.CenterOwner
        w.ShowDialog()
        RaiseEvent RefreshScreen(Data)
    End Sub

    Private Sub CanExecuteEditCommand(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' CanExecute starts out False, so leaving it unset disables the command for zero or
        ' several selected items.
        If xamDataGrid1.SelectedItems.Count() = 1 Then
            e.CanExecute = True
        End If
    End Sub


    Private Sub ExecutedDeleteCommand(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)

        ' Delete is enabled only for a single selection, so in normal use this loop runs once.
        For Each rec In xamDataGrid1.SelectedItems.Records
            Dim selectedVariable As Variable = CType(rec, Infragistics.Windows.DataPresenter.DataRecord).DataItem

            Data.VariablesList.Remove(selectedVariable)

            ' The history entry is removed through a new VariableHistory that carries only the
            ' variable reference, so whether anything is removed depends on how the list compares
            ' entries.
            Dim VariableHistoryToDelete As VariableHistory = New VariableHistory()
            VariableHistoryToDelete.VariableReference = selectedVariable
            Data.VariableHistoryList.Remove(VariableHistoryToDelete)
        Next
        RaiseEvent RefreshScreen(Data)
    End Sub

    Private Sub CanExecuteDeleteCommand(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        If xamDataGrid1.SelectedItems.Count() = 1 Then
            e.CanExecute = True
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Runs when the grid builds a field layout and hands that layout to CustomizeGrid.
    ''' </summary>
    Private Sub xamDataGrid_FieldLayoutInitialized(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.FieldLayoutInitializedEventArgs)
        Dim grid As Infragistics.Windows.DataPresenter.XamDataGrid = CType(sender, Infragistics.Windows.DataPresenter.XamDataGrid)
        CustomizeGrid(grid, e.FieldLayout)
    End Sub

    ''' <summary>
    ''' Some settings go to the sender grid and some to xamDataGrid1 directly. AllowEdit False makes
    ''' every cell read-only, so the click action never enters edit mode. Fields(0) needs the layout
    ''' to have at least one field.
    ''' </summary>
    Private Sub CustomizeGrid(ByVal grid As Infragistics.Windows.DataPresenter.XamDataGrid, ByVal fieldLayout As Infragistics.Windows.DataPresenter.FieldLayout)
        ' Turn on the fixed field feature by setting the FixedFieldUIType property.
        xamDataGrid1.FieldLayoutSettings.FixedFieldUIType = Infragistics.Windows.DataPresenter.FixedFieldUIType.Splitter
        ' Autofit the columns to the width of the grid element.
        grid.AutoFit = True
        ' Center the field labels. 
        grid.FieldSettings.LabelTextAlignment = TextAlignment.Center

        ' Enable notifications to the XamDataGrid when the data source cells changes.
        grid.FieldSettings.DataValueChangedNotificationsActive = True

        xamDataGrid1.FieldLayoutSettings.HighlightAlternateRecords = True
        xamDataGrid1.FieldLayoutSettings.RecordSelectorLocation = Infragistics.Windows.DataPresenter.RecordSelectorLocation.Default

        grid.FieldSettings.CellClickAction = Infragistics.Windows.DataPresenter.CellClickAction.EnterEditModeIfAllowed

        ' Set the AllowClipboardOperations property so that 
        ' the user can use ctrl+c and ctrl+v for copy/paste.
        grid.FieldLayoutSettings.AllowClipboardOperations = Infragistics.Windows.DataPresenter.AllowClipboardOperations.Copy Or Infragistics.Windows.DataPresenter.AllowClipboardOperations.Paste
        fieldLayout.FieldSettings.LabelHeight = 30
        grid.FieldSettings.LabelTextAlignment = TextAlignment.Center
        grid.FieldLayoutSettings.AutoFitMode = Infragistics.Windows.DataPresenter.AutoFitMode.ExtendLastField
        grid.FieldSettings.AllowEdit = False
        ' Freeze the first field but not the other fields in the field-layout.
        fieldLayout.Fields(0).FixedLocation = Infragistics.Windows.DataPresenter.FixedFieldLocation.FixedToNearEdge
        ' Apply the FixedFieldUIType.Splitter setting so that the user
        ' can resize the fixed area.
        grid.FieldLayoutSettings.FixedFieldUIType = Infragistics.Windows.DataPresenter.FixedFieldUIType.Splitter
    End Sub

    ''' <summary>
    ''' Shared by tbLoggerSize and tbInterval, so a lost focus only does work after its box, or the
    ''' other one, changed since the flag was last cleared.
    ''' </summary>
    Dim IsTextChanged As Boolean = False
    Private Sub btnChart_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        RaiseEvent ShowStripChartScreen()
    End Sub

    Private Sub btnHis_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        RaiseEvent ShowHistoricalScreen(Data)
    End Sub

    Private Sub tbLoggerSize_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
        IsTextChanged = True
    End Sub

    Private Sub tbLoggerSize_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If IsTextChanged = True Then
            Dim temp_size As Integer = 0
            ' Text that is not a number parses as 0, and the check below then skips it, leaving
            ' the size unchanged.
            Integer.TryParse(tbLoggerSize.Text, temp_size)
            If temp_size <> 0 Then
                Dim old_size As Integer = Data.LoggerSize
                Data.LoggerSize = temp_size
                ' Set from the array length before any trimming below.
                Data.count = Data.TimeArray.Count() - 1
                ' Example: old size 10, 10 samples, new size 6. The loop runs for i from 6 to 9,
                ' four passes, and each pass drops the oldest time and the oldest value of every
                ' history, leaving 6.
                If temp_size < old_size AndAlso Data.TimeArray.Count() > temp_size Then
                    ' The upper bound is read once when the loop starts, so removing items inside
                    ' the loop does not shorten it.
                    For i As Integer = temp_size To Data.TimeArray.Count() - 1
                        Data.TimeArray.RemoveAt(0)
                        'For Each There Have to delete the first value
                        For Each var_history In Data.VariableHistoryList
                            var_history.Histrory.RemoveAt(0)
                        Next
                    Next
                End If
                RaiseEvent RefreshScreen(Data)
            End If

        End If
        ' Cleared whether or not a size was applied, so the next lost focus does nothing until the
        ' text changes again.
        IsTextChanged = False
    End Sub


    Private Sub tbInterval_TextChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of System.String))
        IsTextChanged = True
    End Sub

    Private Sub tbInterval_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If IsTextChanged = True Then
            ' The masked text is assigned without any parsing here.
            Data.SampleInterval = tbInterval.Text
            RaiseEvent RefreshScreen(Data)
        End If
        IsTextChanged = False
    End Sub
End Class
