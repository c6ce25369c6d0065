' Stands in for the Infragistics WPF editors for this project: their events namespace, which the
' screens import but take nothing from.
Namespace Infragistics.Windows.Editors.Events

    ''' <summary>Marks the editors' events namespace (nothing here is called).</summary>
    Public NotInheritable Class EditorsEventsNamespace
        Private Sub New()
        End Sub
    End Class

End Namespace
