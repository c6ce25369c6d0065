''' <summary>
''' A WPF user control around the grid xamDataGrid1 with its Delete and Excel actions. When the grid
''' initializes, it gets defaults at grid level: a click puts a cell into edit mode, record
''' selectors are hidden, alternate records are shaded and only copy and paste reach the clipboard.
''' Delete removes the selected record only when exactly one is selected. Excel writes the grid to
''' an .xlsx file chosen by the user, then opens that file.
''' </summary>
Public Class DatabaseEditorBase
    Inherits System.Windows.Controls.UserControl

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub UltraButtonDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' With zero selected records, or several, the click does nothing.
        If Me.xamDataGrid1.SelectedItems.Records.Count = 1 Then
            ' The grid is passed as the command target, so the command acts on that grid's current
            ' selection.
            Infragistics.Windows.DataPresenter.DataPresenterCommands.DeleteSelectedDataRecords.Execute(Nothing, Me.xamDataGrid1)
            ' Delete stays disabled after a deletion until other code enables it again.
            Me.Delete.IsEnabled = False
        End If
    End Sub

    Private Sub UltraButtonExcel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim saveFile As System.Windows.Forms.SaveFileDialog = New System.Windows.Forms.SaveFileDialog
        saveFile.Title = "Export Data To Excel"
        saveFile.InitialDirectory = System.AppDomain.CurrentDomain.BaseDirectory
        saveFile.Filter = "Excel files (*.xlsx)|*.xlsx"
        ' RestoreDirectory puts the process's current directory back after the dialog closes, so
        ' choosing a folder here does not change it.
        saveFile.RestoreDirectory = True
        saveFile.CheckFileExists = False
        If saveFile.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            If Not String.IsNullOrEmpty(saveFile.FileName) Then
                Dim worker As Infragistics.Windows.DataPresenter.ExcelExporter.DataPresenterExcelExporter = New Infragistics.Windows.DataPresenter.ExcelExporter.DataPresenterExcelExporter
                Try
                    Dim format As Infragistics.Documents.Excel.WorkbookFormat = Infragistics.Documents.Excel.WorkbookFormat.Excel2007
                    ' If the export or the file launch throws, the message is shown and the method
                    ' returns normally.
                    worker.Export(Me.xamDataGrid1, saveFile.FileName, format)
                    ' Process.Start with a file path opens the workbook in whatever application
                    ' the shell associates with .xlsx files.
                    System.Diagnostics.Process.Start(saveFile.FileName)
                Catch ex As Exception
                    System.Windows.MessageBox.Show(ex.Message)
                End Try
            End If
        End If
    End Sub

    Private Sub xamDataGrid1_Initialized(ByVal sender As Object, ByVal e As System.EventArgs) Handles xamDataGrid1.Initialized
        ' These settings sit on the grid's own FieldSettings and FieldLayoutSettings, so every
        ' field layout inherits them unless the layout overrides them.
        Me.xamDataGrid1.FieldLayoutSettings.FixedFieldUIType = Infragistics.Windows.DataPresenter.FixedFieldUIType.None
        Me.xamDataGrid1.AutoFit = True
        Me.xamDataGrid1.FieldSettings.LabelTextAlignment = System.Windows.TextAlignment.Center
        Me.xamDataGrid1.FieldSettings.DataValueChangedNotificationsActive = True
        Me.xamDataGrid1.FieldLayoutSettings.HighlightAlternateRecords = True

        Me.xamDataGrid1.FieldLayoutSettings.RecordSelectorLocation = Infragistics.Windows.DataPresenter.RecordSelectorLocation.None
        Me.xamDataGrid1.FieldSettings.CellClickAction = Infragistics.Windows.DataPresenter.CellClickAction.EditCell
        ' The flags are combined with Or, which permits copy and paste but no other clipboard
        ' operation.
        Me.xamDataGrid1.FieldLayoutSettings.AllowClipboardOperations = (Infragistics.Windows.DataPresenter.AllowClipboardOperations.Copy Or Infragistics.Windows.DataPresenter.AllowClipboardOperations.Paste)
    End Sub

End Class
