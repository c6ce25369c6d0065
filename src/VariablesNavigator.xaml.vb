Imports System.Reflection
Imports FlarenetFramework

''' <summary>
''' Picks a model object of the open case and one of its quantities for a data logger. With
''' FlagAdd, OK builds a new Variable in selectedVariable and adds it, with a history, to the
''' logger; with FlagEdit, OK points selectedVariable at the picked object and quantity. Cancel
''' changes nothing (selectedVariable stays Nothing when adding).
''' </summary>
Public Class VariablesNavigator

    Private m_Logger As DataLoggerObject

    Public Property FlagAdd As Boolean
    Public Property FlagEdit As Boolean
    Public Property selectedVariable As Variable

    Public Sub New(ByVal logger As DataLoggerObject, ByVal owner As AspenTech.Visualisation.CommonShell.CommonShellWindow)
        InitializeComponent()
        m_Logger = logger
        If owner IsNot Nothing Then Me.Owner = owner
        objectList.ItemsSource = FlarenetApplication.Instance.CurrentCase.GetUnitOps().ToList()
    End Sub

    ''' <summary>
    ''' The quantities of an object are its Double values (DoubleSimVar properties), also those of
    ''' its data and result objects, named by their dotted path, e.g. "ResObj.MassFlow".
    ''' </summary>
    Private Shared Function GetQuantities(ByVal obj As Object) As List(Of String)
        Dim result As New List(Of String)
        For Each prop As PropertyInfo In obj.GetType().GetProperties()
            If prop.GetIndexParameters().Length > 0 Then Continue For
            If prop.PropertyType Is GetType(DoubleSimVar) Then
                result.Add(prop.Name)
            ElseIf prop.PropertyType.Namespace = GetType(DoubleSimVar).Namespace AndAlso prop.PropertyType.IsClass AndAlso Not GetType(BaseObject).IsAssignableFrom(prop.PropertyType) Then
                Dim child As Object = prop.GetValue(obj, Nothing)
                If child Is Nothing Then Continue For
                For Each childProp As PropertyInfo In child.GetType().GetProperties()
                    If childProp.GetIndexParameters().Length = 0 AndAlso childProp.PropertyType Is GetType(DoubleSimVar) Then
                        result.Add(prop.Name & "." & childProp.Name)
                    End If
                Next
            End If
        Next
        Return result
    End Function

    Private Sub ObjectList_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        propertyList.ItemsSource = If(objectList.SelectedItem Is Nothing, Nothing, GetQuantities(objectList.SelectedItem))
    End Sub

    ''' <summary>
    ''' When editing, the variable's object and quantity start selected.
    ''' </summary>
    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If FlagEdit AndAlso selectedVariable IsNot Nothing Then
            objectList.SelectedItem = objectList.Items.OfType(Of UnitOperationBase)().FirstOrDefault(Function(u) u.Name = selectedVariable.ObjectName)
            propertyList.SelectedItem = selectedVariable.ObjectProperty
        End If
    End Sub

    Private Sub OK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim unitOp As UnitOperationBase = TryCast(objectList.SelectedItem, UnitOperationBase)
        Dim quantity As String = TryCast(propertyList.SelectedItem, String)
        If unitOp Is Nothing OrElse quantity Is Nothing Then
            MessageBox.Show("Select an object and one of its variables.", Me.Title)
            Return
        End If
        Dim legend As String = unitOp.Name & " - " & quantity
        Dim variable As New Variable(unitOp.Name, unitOp.GetType().Name, quantity, legend)
        ' An object and quantity the logger already logs are refused (when editing, the edited
        ' variable itself aside).
        If m_Logger.VariablesList.Any(Function(v) v IsNot selectedVariable AndAlso v.Equals(variable)) Then
            MessageBox.Show(legend & " is already logged.", Me.Title)
            Return
        End If

        If FlagEdit AndAlso selectedVariable IsNot Nothing Then
            selectedVariable.ObjectName = unitOp.Name
            selectedVariable.ObjectType = unitOp.GetType().Name
            selectedVariable.ObjectProperty = quantity
            selectedVariable.PropertyFriendlyName = Nothing
            selectedVariable.TagForPlotLegend = legend
            ' Samples logged for the former quantity no longer apply to the variable.
            For Each history As VariableHistory In m_Logger.VariableHistoryList.Where(Function(h) h.VariableReference Is selectedVariable)
                For i As Integer = 0 To history.Histrory.Count - 1
                    history.Histrory(i) = -32767
                Next
            Next
        Else
            ' The logger gives the history a missing sample for each time already logged.
            Dim history As New VariableHistory()
            history.VariableReference = variable
            m_Logger.VariablesList.Add(variable)
            m_Logger.VariableHistoryList.Add(history)
            selectedVariable = variable
        End If
        Me.DialogResult = True
    End Sub

End Class
