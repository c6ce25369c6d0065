' Stands in for the Infragistics Excel library for this project: the workbook formats the exporter writes.
Namespace Infragistics.Documents.Excel

    ''' <summary>File format of an exported workbook.</summary>
    Public Enum WorkbookFormat
        ''' <summary>.xls (BIFF8).</summary>
        Excel97To2003
        ''' <summary>.xlsx (Office Open XML).</summary>
        Excel2007
    End Enum

End Namespace
