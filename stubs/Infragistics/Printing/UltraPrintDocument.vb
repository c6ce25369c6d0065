' Stands in for the Infragistics Windows Forms print document for this project: a PrintDocument.
Namespace Infragistics.Win.Printing

    ''' <summary>A print document; pages come from its PrintPage event.</summary>
    Public Class UltraPrintDocument
        Inherits System.Drawing.Printing.PrintDocument

        Public Sub New()
            MyBase.New()
        End Sub
    End Class

End Namespace
