' Stands in for the Infragistics Excel exporter for this project: writes a grid's visible fields
' and root records (display order) to a workbook file.
Imports Infragistics.Documents.Excel

Namespace Infragistics.Windows.DataPresenter.ExcelExporter

    ''' <summary>Options of an export (the exporter needs none).</summary>
    Public Class ExportOptions
    End Class

    ''' <summary>Exports a grid to .xlsx (Excel2007) or .xls (Excel97To2003).</summary>
    Public Class DataPresenterExcelExporter

        Public Function Export(ByVal presenter As DataPresenterBase, ByVal fileName As String, ByVal format As WorkbookFormat) As Boolean
            Return Me.Export(presenter, fileName, format, New ExportOptions())
        End Function

        ''' <summary>Row 1: the labels of the visible fields; then one row per root record. File errors raise IOException.</summary>
        Public Function Export(ByVal presenter As DataPresenterBase, ByVal fileName As String, ByVal format As WorkbookFormat, ByVal options As ExportOptions) As Boolean
            Dim layout = presenter.DefaultFieldLayout
            Dim fields = If(layout Is Nothing, New System.Collections.Generic.List(Of Field), layout.DisplayFields())
            Dim rows = presenter.Records.Select(Function(r) fields.Select(Function(f) r.Cells(f.Index).Value).ToArray())
            WorkbookWriter.Write(fileName, format, fields.Select(Function(f) If(f.Label, f.Name)).ToList(), rows)
            Return True
        End Function
    End Class

End Namespace
