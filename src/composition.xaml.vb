' Shows either mole fractions or mass fractions from FlarenetFramework.RetrieveData in
' xamDataGrid1. The choice comes from the two items in CompositionType, where SelectedIndex 0
' means mole and 1 means mass. On initialization the selector is filled, the
' FieldLayoutInitialized handler is attached, and an empty copy of the chosen table is bound so
' the grid can build its columns. When that layout is initialized, CustomizeGrid applies the grid
' settings and RefreshData queues the load of the real rows; later selection changes queue the
' same reload.
Imports System.Data
Imports FnetResources
Imports FlarenetFramework

Partial Public Class Composition
    ''' <summary>
    ''' Handlers receive FlarenetInfrastructure.DataGridRowDoubleClickEventArgs through the delegate
    ''' declared at the end of the class.
    ''' </summary>
    Public Event RowDoubleClick As RowDoubleClickEventHandler

    Protected Overrides Sub OnInitialized(ByVal e As System.EventArgs)
        MyBase.OnInitialized(e)
        ' The order of adding matters: the rest of the class reads SelectedIndex, not Tag, so the
        ' first item must be the mole list and the second the mass list.
        Dim moleFraction As New System.Windows.Controls.ListBoxItem
        moleFraction.Content = "Molar Fraction"
        moleFraction.Tag = 0
        CompositionType.Items.Add(moleFraction)
        Dim massFraction As New System.Windows.Controls.ListBoxItem
        massFraction.Content = "Mass Fraction"
        massFraction.Tag = 1
        CompositionType.Items.Add(massFraction)
        CompositionType.SelectedIndex = 0
        ' The handler is attached before the first binding below so that the field layout built
        ' for that binding reaches InitializeGrid.
        AddHandler xamDataGrid1.FieldLayoutInitialized, AddressOf InitializeGrid
        GenerateGridColumns()
    End Sub

    ''' <summary>
    ''' Each call queues a separate reload; it is reached both from a selection change and from
    ''' layout initialization.
    ''' </summary>
    Public Overloads Sub RefreshData()
        ' Make it run at ApplicationIdle priority so that it will not interfere with other UI work.
        Dispatcher.BeginInvoke(New System.Action(AddressOf RefreshDataInternal), System.Windows.Threading.DispatcherPriority.ApplicationIdle)
    End Sub

    Private Sub RefreshDataInternal()
        ' SelectedIndex is read when the queued call runs, not when it was queued, so the latest
        ' selection decides what every pending reload shows.
        RefreshDataGrid(CompositionType.SelectedIndex)
    End Sub

    Private Sub GenerateGridColumns()
        Dim data As DataTable
        If CompositionType.SelectedIndex = 0 Then
            Dim GetData As New FlarenetFramework.RetrieveData
            data = GetData.GetMoleFractionsDataTable
            For Each dc As DataColumn In data.Columns
                ' The resource key is Column_ plus the column name, and a result equal to the key,
                ' ignoring case, keeps the original name. For example, for a column Temp a lookup
                ' returning Column_Temp leaves it as Temp, while any other text renames the column
                ' to that text.
                Dim headerText As String = ResourceHelper.GetString("Column_" & dc.ColumnName)
                If String.Compare("Column_" & dc.ColumnName, headerText, True) = 0 Then headerText = dc.ColumnName
                dc.ColumnName = headerText
            Next
        Else
            Dim GetData As New FlarenetFramework.RetrieveData
            data = GetData.GetMassFractionsDataTable
            For Each dc As DataColumn In data.Columns
                Dim headerText As String = ResourceHelper.GetString("Column_" & dc.ColumnName)
                If String.Compare("Column_" & dc.ColumnName, headerText, True) = 0 Then headerText = dc.ColumnName
                dc.ColumnName = headerText
            Next
        End If
        ' Clone copies only the table structure, so the grid gets the renamed columns and builds
        ' its field layout without any rows; the rows arrive later through RefreshData.
        data = data.Clone()
        xamDataGrid1.DataSource = data.DefaultView
    End Sub

    Private Sub CompositionType_SelectionChanged(ByVal sender As Object, ByVal args As System.EventArgs)
        RefreshData()
    End Sub

    Private Sub RefreshDataGrid(ByVal index As Integer)
        Dim data As DataTable
        ' Same fetch and renaming as GenerateGridColumns, but here the full table with its rows is
        ' bound, and a fresh table is fetched on every refresh.
        If index = 0 Then
            Dim GetData As New FlarenetFramework.RetrieveData
            data = GetData.GetMoleFractionsDataTable()
            For Each dc As DataColumn In data.Columns
                Dim headerText As String = ResourceHelper.GetString("Column_" & dc.ColumnName)
                If String.Compare("Column_" & dc.ColumnName, headerText, True) = 0 Then headerText = dc.ColumnName
                dc.ColumnName = headerText
            Next
        Else
            Dim GetData As New FlarenetFramework.RetrieveData
            data = GetData.GetMassFractionsDataTable()
            For Each dc As DataColumn In data.Columns
                Dim headerText As String = ResourceHelper.GetString("Column_" & dc.ColumnName)
                If String.Compare("Column_" & dc.ColumnName, headerText, True) = 0 Then headerText = dc.ColumnName
                dc.ColumnName = headerText
            Next
        End If
        ' Clearing the source first makes the grid drop the old view before the new table, which
        ' may have different columns, is bound.
        xamDataGrid1.DataSource = Nothing
        xamDataGrid1.DataSource = data.DefaultView
    End Sub

    ''' <summary>
    ''' Keeps cell tooltips from opening when their text is blank after trimming, by marking the
    ''' event handled; only senders whose exact type is CellValuePresenter are checked, not
    ''' subclasses.
    ''' </summary>
    Private Sub CVP_ToolTipOpening(ByVal sender As Object, ByVal e As System.Windows.Controls.ToolTipEventArgs)
        'Check sender type
        If sender.GetType().Equals(GetType(Infragistics.Windows.DataPresenter.CellValuePresenter)) Then
            'check whether tooltip contains any value
            If sender IsNot Nothing Then
                If (CType(sender, Infragistics.Windows.DataPresenter.CellValuePresenter)).ToolTip.ToString.Trim <> String.Empty Then
                Else
                    'if tooltip doesnt contain any value Set Handled as true so that it will not display when there is no string
                    e.Handled = True 'tooltip wont open as we have set it to handled/call close
                End If
            End If
        End If
    End Sub

    Private Sub InitializeGrid(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.FieldLayoutInitializedEventArgs)
        CustomizeGrid(e.FieldLayout)

        RefreshData()
    End Sub

    Private Sub CustomizeGrid(ByVal fieldLayout As Infragistics.Windows.DataPresenter.FieldLayout)

        ' Nothing is changed until the grid has at least one field layout.
        If xamDataGrid1.FieldLayouts.Count > 0 Then
            ' Display formatting follows the current thread culture while keyboard input is
            ' switched to en-US.
            xamDataGrid1.Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
            System.Windows.Input.InputLanguageManager.Current.CurrentInputLanguage = Globalization.CultureInfo.GetCultureInfo("en-US")
            ' The first field is pinned to the near side so it stays visible when scrolling
            ' sideways, and the next line hides the UI that would let users change the pinning.
            fieldLayout.Fields(0).FixedLocation = Infragistics.Windows.DataPresenter.FixedFieldLocation.FixedToNearSide
            xamDataGrid1.FieldLayoutSettings.FixedFieldUIType = Infragistics.Windows.DataPresenter.FixedFieldUIType.None

            xamDataGrid1.AutoFit = True

            'Center the alignment for label
            xamDataGrid1.FieldSettings.LabelTextAlignment = System.Windows.TextAlignment.Center

            xamDataGrid1.FieldSettings.DataValueChangedNotificationsActive = True
            xamDataGrid1.FieldLayoutSettings.HighlightAlternateRecords = True

            'Setting the Datagrid RecordSelector to Left
            xamDataGrid1.FieldLayoutSettings.RecordSelectorLocation = Infragistics.Windows.DataPresenter.RecordSelectorLocation.Default

            'Setting the Datagrid single click to enter edit mode
            xamDataGrid1.FieldSettings.CellClickAction = Infragistics.Windows.DataPresenter.CellClickAction.EnterEditModeIfAllowed

            'Setting the Datagrid Copy to clipboard
            xamDataGrid1.FieldLayoutSettings.AllowClipboardOperations = Infragistics.Windows.DataPresenter.AllowClipboardOperations.Copy Or Infragistics.Windows.DataPresenter.AllowClipboardOperations.Paste

        End If
    End Sub

    ''' <summary>
    ''' Exports whatever the grid currently shows to a temporary file and opens it with the
    ''' default program. Excel 2007 to 2016 get .xlsx and 2003 gets .xls. Any other version only
    ''' shows a message, and a failure to write or open the file shows its message.
    ''' </summary>
    Private Sub UltraButtonExcel_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim tmpver As Integer = Common.VersionOfExcel

        Dim exporter As New Infragistics.Windows.DataPresenter.ExcelExporter.DataPresenterExcelExporter()
        Dim exportOptions As New Infragistics.Windows.DataPresenter.ExcelExporter.ExportOptions()

        ' Versions are matched exactly, and the exporter and options above are created even when
        ' the version falls through to the message branch.
        If tmpver = 2007 Or tmpver = 2010 Or tmpver = 2013 Or tmpver = 2016 Then
            Dim excelfile As String = Common.GetTempFileName(".xlsx")
            Try
                exporter.Export(xamDataGrid1, excelfile, Infragistics.Documents.Excel.WorkbookFormat.Excel2007, exportOptions)
                Process.Start(excelfile)
            Catch ex As Exception
                System.Windows.MessageBox.Show(ex.Message)
            End Try
        ElseIf (tmpver = 2003) Then
            Dim excelfile As String = Common.GetTempFileName(".xls")
            Try
                exporter.Export(xamDataGrid1, excelfile, Infragistics.Documents.Excel.WorkbookFormat.Excel97To2003, exportOptions)
                Process.Start(excelfile)
            Catch ex As Exception
                System.Windows.MessageBox.Show(ex.Message)
            End Try
        Else
            System.Windows.MessageBox.Show(ResourcesMessage.Message_Wrong_Excel_Version)
        End If

    End Sub

    Public Delegate Sub RowDoubleClickEventHandler(ByVal sender As Object, ByVal args As FlarenetInfrastructure.DataGridRowDoubleClickEventArgs)
End Class
