' Stands in for the Infragistics Windows Forms print preview dialog for this project: a
' PrintPreviewDialog whose tool bar can also offer a print button that opens a PrintDialog first.
Imports System.Windows.Forms

Namespace Infragistics.Win.Printing

    ''' <summary>Print preview of a document.</summary>
    Public Class UltraPrintPreviewDialog
        Inherits PrintPreviewDialog
        Private ReadOnly m_PrintButton As New ToolStripButton("Print...")

        Public Sub New()
            MyBase.New()
            m_PrintButton.Visible = False
            AddHandler m_PrintButton.Click, AddressOf OnPrintDialogClick
            Dim bar = Me.Controls.OfType(Of ToolStrip)().FirstOrDefault()
            If bar IsNot Nothing Then bar.Items.Insert(0, m_PrintButton)
        End Sub

        ''' <summary>Shows a tool bar button that picks the printer in a PrintDialog, then prints.</summary>
        Public Property PrintDialogButtonVisible As Boolean
            Get
                Return m_PrintButton.Visible
            End Get
            Set(value As Boolean)
                m_PrintButton.Visible = value
            End Set
        End Property

        Private Sub OnPrintDialogClick(ByVal sender As Object, ByVal e As EventArgs)
            If Me.Document Is Nothing Then Return
            Using dlg As New PrintDialog() With {.Document = Me.Document, .UseEXDialog = True}
                If dlg.ShowDialog(Me) = DialogResult.OK Then Me.Document.Print()
            End Using
        End Sub
    End Class

End Namespace
