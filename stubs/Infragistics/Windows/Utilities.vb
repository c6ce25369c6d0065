' Stands in for the Infragistics WPF utilities for this project: visual tree search.
Imports System.Windows
Imports System.Windows.Media

Namespace Infragistics.Windows

    ''' <summary>Helpers over the element trees.</summary>
    Public NotInheritable Class Utilities
        Private Sub New()
        End Sub

        ''' <summary>The nearest element (start included) of that type or a subtype, up the visual tree;
        ''' content elements, and any element when allowLogicalTreeFallback, continue through logical parents.</summary>
        Public Shared Function GetAncestorFromType(ByVal start As DependencyObject, ByVal type As Type, ByVal allowLogicalTreeFallback As Boolean) As DependencyObject
            Dim current = start
            While current IsNot Nothing
                If type.IsInstanceOfType(current) Then Return current
                Dim parent As DependencyObject = Nothing
                If TypeOf current Is Visual OrElse TypeOf current Is Media3D.Visual3D Then parent = VisualTreeHelper.GetParent(current)
                If parent Is Nothing AndAlso (allowLogicalTreeFallback OrElse TypeOf current Is ContentElement) Then parent = LogicalTreeHelper.GetParent(current)
                current = parent
            End While
            Return Nothing
        End Function
    End Class

End Namespace
