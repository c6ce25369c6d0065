' Prints a single page for a flow map: a header of labels and case details, the rendered map image
' scaled to the content width, and a footer with a rule, the case file name and the print time.
' Preview and Print store the caller's image stream, its size and a source name in fields, then
' hand the shared print document to the preview dialog or the printer. Either path raises the
' PrintPage handler, which draws the header and image and then the footer on the same graphics.
' Page sizes come from the document's default page settings.
Imports System.Drawing
Imports System.Drawing.Printing
Imports FlarenetFramework
Imports FnetResources
Imports Infragistics.Win.Printing

Partial Public Class FlowMapViewModel

#Region "printing test class"

    ''' <summary>
    ''' Created once by the view model, so one print document and one preview dialog serve every
    ''' print job.
    ''' </summary>
    Friend Class FlowMapPrinter

#Region "Printing Variables Declaration"

        'Corresponding Infragistics objects
        Private _PrintDocument As New UltraPrintDocument()

        Private _PrintPreDialog As New UltraPrintPreviewDialog()
        ''' <summary>
        ''' Margins and page sizes are in the page settings' hundredths of an inch; they stay zero
        ''' until InitializePrintingConstants runs with a printer installed.
        ''' </summary>
        Private TopMargin As Integer = 0
        Private BottomMargin As Integer = 0
        Private LeftMargin As Integer = 0
        Private RightMargin As Integer = 0
        Private TotalPageWidth As Integer = 0
        Private TotalPageHeight As Integer = 0
        Private PageContentWidth As Integer = 0
        Private PageContentHeight As Integer = 0
        ''' <summary>
        ''' Every header and footer row is placed at a multiple of this height below the top margin
        ''' or above the bottom area.
        ''' </summary>
        Private DefaultRowHeight As Integer = 0
        Private DefaultCellformat As New StringFormat(StringFormatFlags.NoWrap Or StringFormatFlags.LineLimit)
        Private DefaultForeBrush As New SolidBrush(Color.Black)
        Private VerticalCellLeeway As Single = 10 '=5+5
        ''' <summary>
        ''' Only InitializePrintingConstants sets this, so while it is Nothing the page constants
        ''' have not been computed.
        ''' </summary>
        Private DefaultPrintingFont As Font
        Private DefaultPageHeaderHeight As Integer = 0
        Private DefaultGridHeaderHeight As Integer = 0
        Private DefaultPageBottomHeight As Integer = 0

        Private PrintingObjectTypeIndex As Integer = 0
        Private PrintingObjectTypeIndexChanged As Boolean = True

        ''' <summary>
        ''' Set by Preview or Print just before the job starts and read while the page is drawn; the
        ''' stream stays owned by the caller, which closes it.
        ''' </summary>
        Private _SourceName As String
        Private _ImageStream As IO.Stream
        Private _Width As Double
        Private _Height As Double

#End Region

#Region "Public Component Methods"

        ''' <summary>
        ''' Computes the page constants first, then points the preview dialog at the shared document
        ''' and attaches the page handler, so later jobs only need the fields set.
        ''' </summary>
        Public Sub New()
            ' Initialize printing variables
            InitializePrintingConstants()

            'Set print preview dialog's document
            _PrintPreDialog.Document = _PrintDocument
            'We only need PrintPage Event
            AddHandler _PrintDocument.PrintPage, AddressOf Me.PrintDocument_PrintPage
        End Sub
        ''' <summary>
        ''' Shows a print preview of the flow map image
        ''' </summary>
        '''
        Public Sub Preview(source As String, stream As IO.Stream, width As Double, height As Double)
            ' The fields must be set before the dialog opens, because the page handler reads them
            ' while the preview is shown. With no installed printer only a warning appears and no
            ' page is drawn.
            _SourceName = source
            _ImageStream = stream
            _Width = width
            _Height = height
            If PrinterSettings.InstalledPrinters.Count > 0 Then
                _PrintPreDialog.ShowDialog()
            Else
                System.Windows.MessageBox.Show(ResourcesMessage.Message_NoPrinter, "Warning")
            End If
        End Sub

        'Prints the flow map image
        Public Sub Print(source As String, stream As IO.Stream, width As Double, height As Double)
            ' As in Preview, the fields are filled first because the page handler reads them once
            ' printing starts.
            _SourceName = source
            _ImageStream = stream
            _Width = width
            _Height = height
            If PrinterSettings.InstalledPrinters.Count > 0 Then
                _PrintDocument.Print()
            Else
                System.Windows.MessageBox.Show(ResourcesMessage.Message_NoPrinter, "Warning")
            End If
        End Sub

#End Region

#Region "Private Methods to calculate page constants used in printing"

        ''' <summary>
        ''' Halves each default margin and derives the content area from the paper size. With
        ''' margins of 100 and 850 by 1100 paper, the margins become 50 and the content area 750 by
        ''' 1000.
        ''' </summary>
        Private Sub InitializePrintingConstants()
            If PrinterSettings.InstalledPrinters.Count > 0 Then
                TopMargin = Me._PrintDocument.DefaultPageSettings.Margins.Top
                BottomMargin = Me._PrintDocument.DefaultPageSettings.Margins.Bottom
                LeftMargin = Me._PrintDocument.DefaultPageSettings.Margins.Left
                RightMargin = Me._PrintDocument.DefaultPageSettings.Margins.Right

                ' Dividing an Integer with /= works in floating point and rounds back, so an odd
                ' margin such as 75 becomes 38 by banker's rounding.
                TopMargin /= 2
                LeftMargin /= 2
                RightMargin /= 2
                BottomMargin /= 2

                TotalPageHeight = Me._PrintDocument.DefaultPageSettings.PaperSize.Height
                TotalPageWidth = Me._PrintDocument.DefaultPageSettings.PaperSize.Width

                PageContentWidth = TotalPageWidth - LeftMargin - RightMargin
                'Take margins at top and bottom as same.
                PageContentHeight = TotalPageHeight - TopMargin - BottomMargin

                DefaultPrintingFont = New Font("Arial", 8, FontStyle.Regular, GraphicsUnit.Point)
                ' With the 8-point font this gives CInt(5.76 + 10) = 16, so the page header spans
                ' 160 and the grid header and bottom area 48 each.
                DefaultRowHeight = CInt(DefaultPrintingFont.Size * 0.72 + VerticalCellLeeway)
                DefaultCellformat.Trimming = StringTrimming.EllipsisCharacter


                DefaultPageHeaderHeight = DefaultRowHeight * 10
                DefaultGridHeaderHeight = DefaultRowHeight * 3
                DefaultPageBottomHeight = DefaultRowHeight * 3

            End If
        End Sub

#End Region

#Region "Root Printing methods"

        Private Sub PrintDocument_PrintPage(sender As Object, e As PrintPageEventArgs)
            ' HasMorePages is never set, so every print job ends after this one page. A printer
            ' added after construction gives the page constants now.
            If DefaultPrintingFont Is Nothing Then InitializePrintingConstants()
            DrawHeader(e.Graphics)
        End Sub

#End Region

#Region "Draw header and footer and help methods"

        ''' <summary>
        ''' Lays out the header in rows of DefaultRowHeight below the top margin: title at row 0,
        ''' labels at rows 3 to 7 with their values 100 units to the right, the caption at row 9 and
        ''' the image from row 12. Titles start a third of the way across, at 300 for a 50 margin
        ''' and 750 width.
        ''' </summary>
        Private Sub DrawHeader(g As Graphics)
            Dim fontTitle As New Font(DefaultPrintingFont.FontFamily, DefaultPrintingFont.Size + 4, FontStyle.Bold, DefaultPrintingFont.Unit)
            g.DrawString("Flare System Analyzer", fontTitle, DefaultForeBrush,
                         CSng(LeftMargin + PageContentWidth / 3), CSng(TopMargin + 0))

            Dim logo As Bitmap = Resources.aspenone_white
            ' The logo's right edge is aligned with the right edge of the content area, at the top
            ' margin.
            g.DrawImage(logo, LeftMargin + PageContentWidth - logo.Width, TopMargin)
            logo.Dispose()
            g.DrawString("Version 38.0.0.380", DefaultPrintingFont, DefaultForeBrush,
                         CSng(LeftMargin + PageContentWidth / 3), CSng(TopMargin + DefaultRowHeight * 2))
            g.DrawString("User Name:", DefaultPrintingFont, DefaultForeBrush,
                         LeftMargin, CSng(TopMargin + DefaultRowHeight * 3))
            ' The values are read from the application's documentation descriptions and current
            ' scenario when the page is drawn, so they match the case at print time.
            g.DrawString(FlarenetApplication.Instance.DocumentationDescriptions.UserName, DefaultPrintingFont, DefaultForeBrush,
                         CSng(LeftMargin + 100), CSng(TopMargin + DefaultRowHeight * 3))
            g.DrawString("Job Code:", DefaultPrintingFont, DefaultForeBrush,
                         LeftMargin, CSng(TopMargin + DefaultRowHeight * 4))
            g.DrawString(FlarenetApplication.Instance.DocumentationDescriptions.JobCode, DefaultPrintingFont, DefaultForeBrush,
                         CSng(LeftMargin + 100), CSng(TopMargin + DefaultRowHeight * 4))
            g.DrawString("Project:", DefaultPrintingFont, DefaultForeBrush,
                         LeftMargin, CSng(TopMargin + DefaultRowHeight * 5))
            g.DrawString(FlarenetApplication.Instance.DocumentationDescriptions.Project, DefaultPrintingFont, DefaultForeBrush,
                         CSng(LeftMargin + 100), CSng(TopMargin + DefaultRowHeight * 5))
            g.DrawString("Description:", DefaultPrintingFont, DefaultForeBrush,
                         LeftMargin, CSng(TopMargin + DefaultRowHeight * 6))
            ' Line breaks become spaces so the description stays on its single header row.
            g.DrawString(FlarenetApplication.Instance.DocumentationDescriptions.Description.Replace(vbCrLf, " "), DefaultPrintingFont, DefaultForeBrush,
                         CSng(LeftMargin + 100), CSng(TopMargin + DefaultRowHeight * 6))
            g.DrawString("Scenario:", DefaultPrintingFont, DefaultForeBrush,
                         LeftMargin, CSng(TopMargin + DefaultRowHeight * 7))
            g.DrawString(FlarenetApplication.Instance.CurrentCase.CurrentScenario.Name, DefaultPrintingFont, DefaultForeBrush,
                         CSng(LeftMargin + 100), CSng(TopMargin + DefaultRowHeight * 7))

            Dim fontSmallTitle As New Font(DefaultPrintingFont.FontFamily, DefaultPrintingFont.Size + 2, FontStyle.Bold, DefaultPrintingFont.Unit)
            g.DrawString("Flow Map for " & _SourceName, fontSmallTitle, DefaultForeBrush,
                         CSng(LeftMargin + PageContentWidth / 3), CSng(TopMargin + DefaultRowHeight * 9))

            Dim fontTableHeader As New Font(DefaultPrintingFont, FontStyle.Bold)

            ' The image starts at row 12. The height keeps the element's aspect ratio, e.g. a
            ' 600x400 map at 750 wide prints 500 tall. The stream must stay open until the page is
            ' drawn, and is read from its start, also when the page is drawn again.
            _ImageStream.Position = 0
            Using flowMap As System.Drawing.Image = System.Drawing.Image.FromStream(_ImageStream)
                g.DrawImage(flowMap,
                            CSng(LeftMargin), CSng(TopMargin + DefaultRowHeight * 12),
                            CSng(PageContentWidth), CSng(_Height * PageContentWidth / _Width))
            End Using
            ' Fonts made for this page are released here; the shared default font and brush live
            ' as long as the printer object.
            fontTitle.Dispose()
            fontSmallTitle.Dispose()
            fontTableHeader.Dispose()

            ' The footer is drawn last, on the same page graphics as the header and image.
            OnePagePrintFinished(g)

        End Sub

        ''' <summary>
        ''' Draws a rule above the bottom area and two footer rows below it. With 1100 paper, a 50
        ''' bottom margin and a 48 bottom height, the rule sits at 1002 and the rows at 1018 and
        ''' 1034, each drawn into a one-row rectangle of the content width.
        ''' </summary>
        Private Sub OnePagePrintFinished(g As Graphics)
            Dim p As New Pen(Color.Black, 1)

            'Draw Bottom Bar
            g.DrawLine(p, LeftMargin, TotalPageHeight - DefaultPageBottomHeight - BottomMargin, LeftMargin + PageContentWidth, TotalPageHeight - DefaultPageBottomHeight - BottomMargin)

            'Draw Footer
            Dim strFootLeft As String = FlarenetApplication.Instance.CurrentCase.CaseFileName
            ' The page number is written as fixed text, matching the single page each job draws.
            strFootLeft &= vbTab & "Page 1"
            g.DrawString(strFootLeft, DefaultPrintingFont, DefaultForeBrush, New RectangleF(LeftMargin, TotalPageHeight - DefaultPageBottomHeight - BottomMargin + DefaultRowHeight, PageContentWidth, DefaultRowHeight))
            ' The time uses the current culture's date and time format at the moment the page is
            ' drawn.
            Dim strFootRight As String = "Printed At " & DateTime.Now.ToString(Globalization.CultureInfo.CurrentCulture.DateTimeFormat)
            g.DrawString(strFootRight, DefaultPrintingFont, DefaultForeBrush, New RectangleF(LeftMargin, TotalPageHeight - DefaultPageBottomHeight - BottomMargin + DefaultRowHeight * 2, PageContentWidth, DefaultRowHeight))
            p.Dispose()

        End Sub

#End Region

    End Class

#End Region

End Class
