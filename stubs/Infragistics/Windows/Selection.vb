' Stands in for the Infragistics WPF selection namespace for this project, which the screens import
' but take nothing from.
Namespace Infragistics.Windows.Selection

    ''' <summary>Marks the selection namespace (nothing here is called).</summary>
    Public NotInheritable Class SelectionNamespace
        Private Sub New()
        End Sub
    End Class

End Namespace
