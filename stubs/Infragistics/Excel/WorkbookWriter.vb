' Stands in for the Infragistics Excel library for this project: writes one worksheet through NPOI
' (XSSF for .xlsx, HSSF for .xls). No WPF here.
Imports System.Collections.Generic
Imports System.IO
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel

Namespace Infragistics.Documents.Excel

    Friend Module WorkbookWriter

        ''' <summary>Writes a header row and the rows: numbers numeric, Booleans Boolean, DBNull/Nothing empty, the rest as text.</summary>
        Friend Sub Write(ByVal fileName As String, ByVal format As WorkbookFormat, ByVal headers As IList(Of String), ByVal rows As IEnumerable(Of Object()))
            Dim book As IWorkbook = If(format = WorkbookFormat.Excel2007, CType(New XSSFWorkbook(), IWorkbook), New HSSFWorkbook())
            Dim sheet = book.CreateSheet("Sheet1")
            Dim wrap = book.CreateCellStyle()
            wrap.WrapText = True
            Dim head = sheet.CreateRow(0)
            For i = 0 To headers.Count - 1
                Dim c = head.CreateCell(i)
                c.SetCellValue(headers(i).Replace(vbCrLf, vbLf))
                c.CellStyle = wrap
            Next
            Dim r As Integer = 1
            For Each values In rows
                Dim row = sheet.CreateRow(r)
                For i = 0 To values.Length - 1
                    Dim v = values(i)
                    If v Is Nothing OrElse IsDBNull(v) Then Continue For
                    Dim c = row.CreateCell(i)
                    Select Case Type.GetTypeCode(v.GetType())
                        Case TypeCode.Boolean
                            c.SetCellValue(CBool(v))
                        Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                            c.SetCellValue(Convert.ToDouble(v))
                        Case Else
                            c.SetCellValue(v.ToString())
                    End Select
                Next
                r += 1
            Next
            Using fs As New FileStream(fileName, FileMode.Create, FileAccess.Write)
                book.Write(fs)
            End Using
        End Sub

    End Module

End Namespace
