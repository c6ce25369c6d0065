' Lists the data logger objects kept in the dynamic solver and lets the user add, delete and open
' them. The list box is bound to the solver's ListDataLoggerObjects and is collapsed whenever that
' list is empty. Changes go to the shell through MainWindow.EventAggregator as tree node events
' and ShowScreenEvent for a floating strip chart screen. Adding and opening use MainWindow without
' checking it, so it must be set first.
Imports System.Windows

Imports FlarenetInfrastructure
Imports FlarenetFramework
Imports AspenTech.Visualisation.CommonShell
Imports System.Windows.Input
Imports System.ComponentModel


Public Class DataLogger

    ''' <summary>
    ''' The solver is looked up once when the control is created; btnAddLogger_Click looks it up
    ''' again instead of using this field.
    ''' </summary>
    Dim currentSolver As DynamicSolver = FlarenetApplication.Instance.GetSolver().Dynamic

    ''' <summary>
    ''' Shared across instances, but each instance binds it to its own handlers in OnInitialized.
    ''' </summary>
    Public Shared ReadOnly DeleteCommand As New RoutedUICommand

    Private m_MainWindow As CommonShellWindow = Nothing

    Public Property MainWindow() As CommonShellWindow
        Get
            Return m_MainWindow
        End Get
        Set(ByVal value As CommonShellWindow)
            m_MainWindow = value
        End Set
    End Property

    Protected Overrides Sub OnInitialized(ByVal e As System.EventArgs)
        MyBase.OnInitialized(e)
        listDataLoggers.ItemsSource = currentSolver.ListDataLoggerObjects
        If listDataLoggers.Items.Count = 0 Then
            listDataLoggers.Visibility = System.Windows.Visibility.Collapsed
        End If
        CommandBindings.Add(New CommandBinding(DeleteCommand, AddressOf Me.ExecutedDeleteCommand, AddressOf Me.CanExecuteDeleteCommand))
    End Sub

    Private Sub ExecutedDeleteCommand(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        ' CanExecuteDeleteCommand allows this only with exactly one selected item.
        Dim SelectedDL As DataLoggerObject = listDataLoggers.SelectedItem

        Dim DLName As String = SelectedDL.Name

        If MainWindow IsNot Nothing Then
            ' The tree node is removed by name, and the event is published before the logger
            ' leaves the solver's list.
            MainWindow.EventAggregator.GetEvent(Of DeleteDataLoggerChildNodeEvent).Publish(DLName)
        End If

        currentSolver.ListDataLoggerObjects.Remove(SelectedDL)
        If currentSolver.ListDataLoggerObjects.Count = 0 Then
            listDataLoggers.Visibility = Windows.Visibility.Collapsed
        End If

    End Sub

    Private Sub CanExecuteDeleteCommand(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        ' CanExecute stays false unless the list is non-empty and exactly one item is selected.
        If currentSolver.ListDataLoggerObjects.Count > 0 Then
            If listDataLoggers.SelectedItems.Count = 1 Then
                e.CanExecute = True
            End If
        Else
            Exit Sub
        End If
    End Sub

    Private Sub btnAddLogger_Click(sender As Object, e As RoutedEventArgs)
        Dim index As Integer = 1

        Dim ds As DynamicSolver = FlarenetApplication.Instance.GetSolver().Dynamic

        Dim newname As String = "Data Logger " & index

        Dim loggerCount As Integer = ds.ListDataLoggerObjects.Count

        ' Runs loggerCount + 1 passes, bumping the number whenever the candidate matches a name,
        ' so a later pass catches a collision with an item already passed. Example: with Data
        ' Logger 2 then Data Logger 1, pass 0 moves 1 to 2, pass 1 moves 2 to 3, and pass 2 finds
        ' nothing.
        For pass As Integer = 0 To loggerCount
            For Each child As DataLoggerObject In ds.ListDataLoggerObjects
                If child.Name = newname Then
                    index = index + 1
                    newname = "Data Logger " & index
                End If
            Next
        Next

        Dim newdatalogger As New DataLoggerObject

        newdatalogger.Name = newname

        ds.ListDataLoggerObjects.Add(newdatalogger)
        listDataLoggers.Visibility = Windows.Visibility.Visible

        ' The tree gets the new node first; then a 300 by 300 floating strip chart screen opens
        ' for the logger.
        Dim nodeeventargs As New AddDataLoggerChildNodeEventArgs
        nodeeventargs.MyDataLogger = newdatalogger

        MainWindow.EventAggregator.GetEvent(Of AddDataLoggerChildNodeEvent).Publish(nodeeventargs)

        Dim args As New ShowScreenEventArgs()
        args.ScreenFactoryKey = FlarenetScreenFactoryKeys.StripChartScreenKey
        args.InitialLocation = ScreenLocation.Floating
        args.InitialSize = New Size(300, 300)

        Dim flarenet As New FlarenetScreenSubject

        flarenet.MyDataLogger = newdatalogger

        args.ScreenSubject = flarenet
        ' publish event for CommonShell to display View

        MainWindow.EventAggregator.GetEvent(Of ShowScreenEvent).Publish(args)

        ' Fire event to expend datalogger node in treeview
        MainWindow.EventAggregator.GetEvent(Of ExpendDataLoggerNodesEvent).Publish(New System.EventArgs)
    End Sub

    Private Sub listDataLoggers_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)

        Dim Selected As DataLoggerObject = listDataLoggers.SelectedItem
        If Selected Is Nothing Then Exit Sub

        For Each MyChild As DataLoggerObject In currentSolver.ListDataLoggerObjects
            ' Matching is by name, so every logger sharing the selected name gets its own screen
            ' and node selection.
            If MyChild.Name = Selected.Name Then
                Dim args As New ShowScreenEventArgs()
                ' Unlike a new logger, no initial size is set here.
                args.ScreenFactoryKey = FlarenetScreenFactoryKeys.StripChartScreenKey
                args.InitialLocation = ScreenLocation.Floating
                Dim flarenet As New FlarenetScreenSubject

                flarenet.MyDataLogger = MyChild

                args.ScreenSubject = flarenet
                ' publish event for CommonShell to display View

                MainWindow.EventAggregator.GetEvent(Of ShowScreenEvent).Publish(args)

                ' Fire event to expend datalogger node in treeview
                MainWindow.EventAggregator.GetEvent(Of ExpendDataLoggerNodesEvent).Publish(New System.EventArgs)

                MainWindow.EventAggregator.GetEvent(Of SelectDataLoggerChildNodeEvent).Publish(MyChild.Name)
            End If
        Next


    End Sub


End Class
