' Shows the dynamic solver's variable list in a read-only grid and lets the user add, edit or
' delete entries through three routed commands bound when the control initializes. Add and Edit
' open a VariablesNavigator dialog that the main window owns when MainWindow is set. After an add,
' the chosen variable goes into the solver list, and each data logger receives a copy together
' with a fresh VariableHistory. Delete removes each selected item from the solver list and from
' each logger's lists. RefreshData defers rebinding until the dispatcher is idle, and the grid
' layout is adjusted whenever a field layout is initialized.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Collections.Generic
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.Selection
Imports FlarenetFramework
Imports Infragistics.Windows.DataPresenter.Events

Partial Public Class DynamicVariables

    Inherits UserControl

    ''' <summary>
    ''' The commands are shared instances so XAML elements can refer to them. OnInitialized wires
    ''' each one to its handlers, and WPF calls the CanExecute handlers to enable or disable the
    ''' controls that raise them.
    ''' </summary>
    Public shared ReadOnly AddCommand As New RoutedUICommand()
    Public shared ReadOnly EditCommand As New RoutedUICommand()
    Public shared ReadOnly DeleteCommand As New RoutedUICommand()

    ''' <summary>
    ''' Holds the shell window used as the dialog owner and passed to each VariablesNavigator. It
    ''' stays Nothing until the MainWindow property is set, and in that case the dialogs get no
    ''' owner.
    ''' </summary>
    Private m_MainWindow As AspenTech.Visualisation.CommonShell.CommonShellWindow = Nothing


    Public Sub New()

        InitializeComponent()
    End Sub


    Public Property MainWindow() As AspenTech.Visualisation.CommonShell.CommonShellWindow
        Get
            Return m_MainWindow
        End Get
        Set(ByVal value As AspenTech.Visualisation.CommonShell.CommonShellWindow)
            m_MainWindow = value
        End Set
    End Property

#Region "InitializeComponent"

    Protected Overrides Sub OnInitialized(
          ByVal e As EventArgs)
        MyBase.OnInitialized(e)


        ' RefreshData only queues a rebind, so the DataSource assignment below takes effect first.
        ' The queued call replaces it later, and only if a case exists.
        Me.RefreshData()

        Dim solver As DynamicSolver
        solver = FlarenetApplication.Instance.GetSolver().Dynamic

        ' Cells stay read-only, so variables change only through the Edit dialog.
        xamDataGrid1.FieldSettings.AllowEdit = False

        xamDataGrid1.DataSource = solver.ListVariables

        ' The bindings sit on this control, so the commands reach these handlers only when raised
        ' from elements inside it, as routed commands bubble upward.
        Me.CommandBindings.Add(
              New CommandBinding(AddCommand,
              New ExecutedRoutedEventHandler(AddressOf Me.ExecutedAddCommand),
              New CanExecuteRoutedEventHandler(AddressOf Me.CanExecuteAddCommand)))

        Me.CommandBindings.Add(
              New CommandBinding(EditCommand,
              New ExecutedRoutedEventHandler(AddressOf Me.ExecutedEditCommand),
              New CanExecuteRoutedEventHandler(AddressOf Me.CanExecuteEditCommand)))

        Me.CommandBindings.Add(
              New CommandBinding(DeleteCommand,
              New ExecutedRoutedEventHandler(AddressOf Me.ExecutedDeleteCommand),
              New CanExecuteRoutedEventHandler(AddressOf Me.CanExecuteDeleteCommand)))

    End Sub
#End Region

#Region "Add/Edit/Delete Commands"

#Region "Adding Command"

    Private Sub ExecutedAddCommand(
                   ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)

        Dim variablesNavigator As New VariablesNavigator(New FlarenetFramework.DataLoggerObject(),Me.MainWindow)
        Dim solver As DynamicSolver = FlarenetFramework.FlarenetApplication.Instance.GetSolver().Dynamic

        variablesNavigator.FlagAdd = True
        If Me.MainWindow IsNot Nothing Then
            variablesNavigator.Owner = Me.MainWindow
        End If
        variablesNavigator.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
        ' ShowDialog blocks until the dialog closes. The navigator's selectedVariable is then read
        ' as the result, and Nothing means nothing was picked.
        variablesNavigator.ShowDialog()

        If variablesNavigator.selectedVariable IsNot Nothing Then
            ' The solver list receives the navigator's own instance, while the loggers below
            ' receive newVariable, a separate Variable built from the same four fields.
            solver.ListVariables.Add(variablesNavigator.selectedVariable)

            Dim newVariable As New Variable (variablesNavigator.selectedVariable.ObjectName,variablesNavigator.selectedVariable.ObjectType,variablesNavigator.selectedVariable.ObjectProperty,variablesNavigator.selectedVariable.TagForPlotLegend)

            ' With no loggers, only the solver list changes.
            If solver.ListDataLoggerObjects.Count > 0 Then
                For Each logger In solver.ListDataLoggerObjects
                    ' Each logger gets its own VariableHistory, so trimming one logger leaves the
                    ' others' histories alone.
                    Dim newVariableHistory As New VariableHistory
                    newVariableHistory.VariableReference = newVariable
                    logger.VariablesList.Add(newVariable)
                    logger.VariableHistoryList.Add(newVariableHistory)
                Next
            End If


        End If

    End Sub

    Private Sub CanExecuteAddCommand(
                   ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub
#End Region

#Region "Editing Command"

    Private Sub ExecutedEditCommand(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)

        ' Reads the first selected record. CanExecuteEditCommand enables this command only when
        ' exactly one item is selected, so one record is present.
        Dim selectedVariable As Variable = CType((xamDataGrid1.SelectedItems.Records(0) ), DataRecord).DataItem

        Dim variablesNavigator As New VariablesNavigator(New FlarenetFramework.DataLoggerObject(),Me.MainWindow)
        variablesNavigator.FlagEdit = True
        variablesNavigator.selectedVariable = selectedVariable
        If Me.MainWindow IsNot Nothing Then
            variablesNavigator.Owner = Me.MainWindow
        End If
        variablesNavigator.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
        ' Unlike the add path, no solver or logger list is updated after the dialog closes.
        variablesNavigator.ShowDialog()

    End Sub
    Private Sub CanExecuteEditCommand(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)

        ' CanExecute starts as False, so Edit stays disabled when zero or several items are
        ' selected.
        If xamDataGrid1.SelectedItems.Count = 1 Then
            e.CanExecute = True
        End If

    End Sub
#End Region

#Region "Deleting Command"

    Private Sub ExecutedDeleteCommand(
                   ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)

        Dim solver As DynamicSolver = FlarenetFramework.FlarenetApplication.Instance.GetSolver().Dynamic

        ' Each selected record is removed from the solver list and from every logger's
        ' VariablesList and VariableHistoryList.
        For Each rec As Record In xamDataGrid1.SelectedItems.Records

            Dim variableToRemove As Variable
            variableToRemove = CType(rec, DataRecord).DataItem
            solver.ListVariables.Remove(variableToRemove)

            If solver.ListDataLoggerObjects.Count > 0 Then
                For Each logger In solver.ListDataLoggerObjects
                    logger.VariablesList.Remove(variableToRemove)
                    ' The history entry is matched by a new VariableHistory carrying the same
                    ' reference, so whether it is found depends on how VariableHistory compares
                    ' for equality.
                    logger.VariableHistoryList.Remove(New VariableHistory With {.VariableReference = variableToRemove})
                Next
            End If
        Next

    End Sub
    Private Sub CanExecuteDeleteCommand(
                   ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)

        ' Any non-empty selection enables Delete, and all selected records are handled in one run.
        If xamDataGrid1.SelectedItems.Count > 0 Then
            e.CanExecute = True
        End If

    End Sub

#End Region

#End Region

#Region "RefreshData"
    ''' <summary>
    ''' Refresh the contents of the data grid
    ''' </summary>
    Public Sub RefreshData()

#Region "Update display to show newly created samples"
        ' BeginInvoke returns at once, and ApplicationIdle priority delays the rebind until
        ' pending layout and input work has finished.
        Me.Dispatcher.BeginInvoke(
            New Action(AddressOf Me.RefreshDataInternal),
            System.Windows.Threading.DispatcherPriority.ApplicationIdle)
#End Region
    End Sub


    Private Sub RefreshDataInternal()

        ' With no open case, the grid keeps its current source.
        If FlarenetApplication.Instance.IsCaseExists Then

            Dim solver As DynamicSolver
            solver = FlarenetApplication.Instance.GetSolver().Dynamic

            ' Clearing the source first makes the grid rebuild its records even when the same list
            ' instance is assigned again.
            xamDataGrid1.DataSource = Nothing
            xamDataGrid1.DataSource = solver.ListVariables
        End If


    End Sub

#End Region

#Region "GridInitialization/Creation"

    Private Sub xamDataGrid_FieldLayoutInitialized(
                  ByVal sender As Object, ByVal e As FieldLayoutInitializedEventArgs)

        Dim xamDataGrid As XamDataGrid = CType(sender, XamDataGrid)
        ' Runs for each field layout the grid creates and passes that layout on, so per-layout
        ' settings such as the label height and the pinned first field apply to it.
        CustomizeGrid(xamDataGrid, e.FieldLayout)

    End Sub

    Private Sub CustomizeGrid(ByVal grid As XamDataGrid, ByVal fieldLayout As FieldLayout)

        xamDataGrid1.AutoFit = True
        xamDataGrid1.FieldSettings.LabelTextAlignment = System.Windows.TextAlignment.Center

        xamDataGrid1.FieldSettings.DataValueChangedNotificationsActive = True

        xamDataGrid1.FieldLayoutSettings.HighlightAlternateRecords = True

        xamDataGrid1.FieldLayoutSettings.RecordSelectorLocation = RecordSelectorLocation.Default
        xamDataGrid1.FieldSettings.CellClickAction = CellClickAction.EnterEditModeIfAllowed
        xamDataGrid1.FieldLayoutSettings.AllowClipboardOperations = AllowClipboardOperations.Copy
 

        ' Grid values are formatted with the current thread culture, for example its decimal
        ' separator. The next line then sets the application-wide keyboard input language to
        ' en-US, not just this grid's.
        xamDataGrid1.Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
        System.Windows.Input.InputLanguageManager.Current.CurrentInputLanguage = System.Globalization.CultureInfo.GetCultureInfo("en-US")

        fieldLayout.FieldSettings.LabelHeight = 30

        grid.FieldLayoutSettings.AutoFitMode = AutoFitMode.Never
        grid.FieldSettings.AllowEdit = False
        ' The first field is pinned to the near edge so it stays visible while scrolling
        ' horizontally. FixedFieldUIType.None hides the UI that would let users unpin or move
        ' fields.
        fieldLayout.Fields(0).FixedLocation = FixedFieldLocation.FixedToNearEdge
        grid.FieldLayoutSettings.FixedFieldUIType = FixedFieldUIType.None


      

    End Sub

#End Region

End Class
