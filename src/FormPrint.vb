Imports System.Drawing
Imports System.Drawing.Printing
Imports FnetResources
Imports DataServices

''' <summary>
''' Prints a whole database table ("PipeFitting", "PipeSchedule" or "Component") as a grid of
''' text, one row per record, continued over as many pages as it needs. The preview dialog has
''' the print button.
''' </summary>
Public Class FormPrint

#Region "Printing Variables Declaration"

    Private _PrintDocument As New PrintDocument()
    Private _PrintPreDialog As New System.Windows.Forms.PrintPreviewDialog()
    Private DefaultPrintingFont As New Font("Arial", 8, FontStyle.Regular, GraphicsUnit.Point)
    Private HeaderFont As New Font("Arial", 8, FontStyle.Bold, GraphicsUnit.Point)
    Private DefaultCellformat As New StringFormat(StringFormatFlags.NoWrap Or StringFormatFlags.LineLimit)

    ''' <summary>
    ''' The tables to print with their titles; the indexes say where the next page goes on.
    ''' </summary>
    Private _Titles As New List(Of String)
    Private _Tables As New List(Of DataTable)
    Private _TableIndex As Integer
    Private _RowIndex As Integer
    Private _PageNumber As Integer
    Private _Title As String

#End Region

#Region "Public Methods"

    Public Sub New()
        DefaultCellformat.Trimming = StringTrimming.EllipsisCharacter
        _PrintPreDialog.Document = _PrintDocument
        AddHandler _PrintDocument.BeginPrint, AddressOf PrintDocument_BeginPrint
        AddHandler _PrintDocument.PrintPage, AddressOf PrintDocument_PrintPage
    End Sub

    ''' <summary>
    ''' Loads the named table through its data service and shows it in the print preview.
    ''' </summary>
    Public Sub PrintDatabase(ByVal key As String)
        If PrinterSettings.InstalledPrinters.Count = 0 Then
            System.Windows.MessageBox.Show(ResourcesMessage.Message_NoPrinter, "Warning")
            Return
        End If

        _Titles.Clear()
        _Tables.Clear()
        Select Case key
            Case "PipeFitting"
                _Title = "Fittings"
                AddTable(_Title, FittingsDataService.GetFittingTable())
            Case "PipeSchedule"
                _Title = "Pipe Schedules"
                Dim schedules As DataSet = PipeDataService.GetScheduleDataset()
                For Each table As DataTable In schedules.Tables
                    table.Columns("Internal_Diameter").Caption = Resources.Caption_Internal_Diameter & " (mm)"
                    table.Columns("Wall_Thickness").Caption = Resources.Caption_Wall_Thickness & " (mm)"
                Next
                AddTable(Resources.Material_Carbon_Steel, schedules.Tables(0))
                AddTable(Resources.Material_Stainless_Steel, schedules.Tables(1))
            Case "Component"
                _Title = "Components"
                Dim components As DataSet = ComponentDataService.GetComponentDataset()
                AddTable(_Title, components.Tables(0))
                AddTable("Component Properties", GetPropertiesByComponent(components))
            Case Else
                Throw New ArgumentException("Unknown database: " & key, "key")
        End Select

        _PrintPreDialog.ShowDialog()
    End Sub

#End Region

#Region "Private Methods"

    Private Sub AddTable(ByVal title As String, ByVal table As DataTable)
        _Titles.Add(title)
        _Tables.Add(table)
    End Sub

    ''' <summary>
    ''' The key and flag columns the editors hide are left out of the print as well.
    ''' </summary>
    Private Function PrintedColumns(ByVal table As DataTable) As List(Of DataColumn)
        Dim hidden As String() = New String() {"id", "Changable", "component_id", "property_id"}
        Return table.Columns.Cast(Of DataColumn)().Where(Function(c) Not hidden.Contains(c.ColumnName)).ToList()
    End Function

    ''' <summary>
    ''' One row per property value, named by its component through the data set's relation.
    ''' </summary>
    Private Function GetPropertiesByComponent(ByVal components As DataSet) As DataTable
        Dim result As New DataTable()
        result.Columns.Add("Component")
        result.Columns.Add("Property")
        result.Columns.Add("Value")
        For Each component As DataRow In components.Tables(0).Rows
            For Each value As DataRow In component.GetChildRows(components.Relations(0))
                result.Rows.Add(component("name"), value("name"), value("value"))
            Next
        Next
        Return result
    End Function

    Private Sub PrintDocument_BeginPrint(ByVal sender As Object, ByVal e As PrintEventArgs)
        ' The preview and a print from it each render the document from its start.
        _TableIndex = 0
        _RowIndex = 0
        _PageNumber = 0
    End Sub

    ''' <summary>
    ''' Draws the page title, then each table's title, header row and rows while they fit; the
    ''' header row is repeated where a table goes on to the next page.
    ''' </summary>
    Private Sub PrintDocument_PrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs)
        Dim g As Graphics = e.Graphics
        Dim bounds As Rectangle = e.MarginBounds
        Dim rowHeight As Single = DefaultPrintingFont.GetHeight(g) + 4
        Dim y As Single = bounds.Top

        _PageNumber += 1
        g.DrawString(_Title & " - Page " & _PageNumber, HeaderFont, Brushes.Black, bounds.Left, y)
        y += rowHeight * 2

        While _TableIndex < _Tables.Count
            Dim table As DataTable = _Tables(_TableIndex)
            Dim columns As List(Of DataColumn) = PrintedColumns(table)
            ' A title and header row with no room for a record below them wait for the next page.
            If y + rowHeight * 3 > bounds.Bottom Then
                e.HasMorePages = True
                Return
            End If
            g.DrawString(_Titles(_TableIndex), HeaderFont, Brushes.Black, bounds.Left, y)
            y += rowHeight
            DrawRow(g, columns.Select(Function(c) c.Caption), HeaderFont, bounds, y, rowHeight, columns.Count)
            y += rowHeight
            g.DrawLine(Pens.Black, bounds.Left, y, bounds.Right, y)

            While _RowIndex < table.Rows.Count
                If y + rowHeight > bounds.Bottom Then
                    e.HasMorePages = True
                    Return
                End If
                Dim row As DataRow = table.Rows(_RowIndex)
                DrawRow(g, columns.Select(Function(c) Convert.ToString(row(c))), DefaultPrintingFont, bounds, y, rowHeight, columns.Count)
                y += rowHeight
                _RowIndex += 1
            End While

            _TableIndex += 1
            _RowIndex = 0
            y += rowHeight
        End While
        e.HasMorePages = False
    End Sub

    ''' <summary>
    ''' Columns share the content width equally; a text too long for its cell ends in an ellipsis.
    ''' </summary>
    Private Sub DrawRow(ByVal g As Graphics, ByVal texts As IEnumerable(Of String), ByVal font As Font, ByVal bounds As Rectangle, ByVal y As Single, ByVal rowHeight As Single, ByVal columnCount As Integer)
        Dim cellWidth As Single = CSng(bounds.Width / Math.Max(columnCount, 1))
        Dim x As Single = bounds.Left
        For Each text As String In texts
            g.DrawString(text, font, Brushes.Black, New RectangleF(x, y, cellWidth - 2, rowHeight), DefaultCellformat)
            x += cellWidth
        Next
    End Sub

#End Region

End Class
