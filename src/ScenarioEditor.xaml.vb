Imports FlarenetFramework

''' <summary>
''' Edits one scenario: its fields in text boxes and, per source, whether the source is ignored in
''' it. Nothing changes before OK, which validates every field before setting any.
''' </summary>
Public Class ScenarioEditor

    Private m_Scenario As Scenario

    ''' <summary>
    ''' Text boxes by the DataKey of their field, and check boxes by the source entry they switch.
    ''' </summary>
    Private m_Fields As New Dictionary(Of String, TextBox)
    Private m_Sources As New Dictionary(Of SourceData, CheckBox)

    Public Sub New(ByVal objects As List(Of BaseObject))
        InitializeComponent()
        m_Scenario = objects.OfType(Of Scenario)().First()
        AddFields()
    End Sub

    ''' <summary>
    ''' The fields are the columns of the scenario table that carry a DataKey, so the editor offers
    ''' what the Scenarios grid lets the user change, with the same captions.
    ''' </summary>
    Private Sub AddFields()
        Dim table As DataTable = New RetrieveData().GetNullableViewScenarioDataTable()
        Dim scens As Dictionary(Of Integer, Scenario) = CType(table.ExtendedProperties("Scens"), Dictionary(Of Integer, Scenario))
        Dim row As DataRow = table.Rows(scens.First(Function(pair) pair.Value Is m_Scenario).Key)

        For Each col As DataColumn In table.Columns
            Dim dataKey As String = CStr(col.ExtendedProperties("DataKey"))
            If String.IsNullOrEmpty(dataKey) Then Continue For
            Dim label As String = FnetResources.ResourceHelper.GetString("Column_" & col.ColumnName)
            If String.Compare("Column_" & col.ColumnName, label, True) = 0 Then label = col.ColumnName

            If dataKey = "Source" Then
                ' Checked means the source is off in this scenario, as in the grid.
                Dim data As SourceData = m_Scenario.SourceData.FirstOrDefault(Function(d) d.SourceName = col.ColumnName)
                If data Is Nothing Then Continue For
                Dim check As New CheckBox With {.Content = "Ignored", .IsChecked = data.Ignored}
                m_Sources.Add(data, check)
                AddRow(label, check)
            Else
                Dim box As New TextBox With {.Text = Convert.ToString(row(col))}
                m_Fields.Add(dataKey, box)
                AddRow(label, box)
            End If
        Next
    End Sub

    Private Sub AddRow(ByVal label As String, ByVal editor As Control)
        Dim index As Integer = fieldsGrid.RowDefinitions.Count
        fieldsGrid.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        Dim caption As New TextBlock With {.Text = label, .Margin = New Thickness(0, 2, 8, 2), .VerticalAlignment = VerticalAlignment.Center}
        editor.Margin = New Thickness(0, 2, 0, 2)
        Grid.SetRow(caption, index)
        Grid.SetRow(editor, index)
        Grid.SetColumn(editor, 1)
        fieldsGrid.Children.Add(caption)
        fieldsGrid.Children.Add(editor)
    End Sub

    ''' <summary>
    ''' An invalid value keeps the dialog open with its message, and nothing is set.
    ''' </summary>
    Private Sub OK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            For Each field As KeyValuePair(Of String, TextBox) In m_Fields
                Dim message As String = m_Scenario.Validate(field.Key, field.Value.Text, 0)
                If Not String.IsNullOrEmpty(message) Then Throw New Exceptions.DataInvalidException(message)
            Next
            For Each field As KeyValuePair(Of String, TextBox) In m_Fields
                m_Scenario.SetPropertyValue(field.Key, field.Value.Text)
            Next
        Catch dataEx As Exceptions.DataInvalidException
            MessageBox.Show(dataEx.Message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End Try

        For Each source As KeyValuePair(Of SourceData, CheckBox) In m_Sources
            source.Key.Ignored = source.Value.IsChecked.GetValueOrDefault()
        Next
        Me.DialogResult = True
    End Sub

End Class
