' Stands in for the Infragistics watermark support for this project: an inherited attached template
' selector for editors that show watermarks (no control here shows one), and the default selector.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace Infragistics.Controls

    ''' <summary>Holds the watermark template selector, inherited down the element tree.</summary>
    Public NotInheritable Class Watermark
        Private Sub New()
        End Sub

        Public Shared ReadOnly WatermarkTemplateSelectorProperty As DependencyProperty = DependencyProperty.RegisterAttached("WatermarkTemplateSelector", GetType(DataTemplateSelector), GetType(Watermark), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.Inherits))

        Public Shared Function GetWatermarkTemplateSelector(ByVal element As DependencyObject) As DataTemplateSelector
            Return CType(element.GetValue(WatermarkTemplateSelectorProperty), DataTemplateSelector)
        End Function

        Public Shared Sub SetWatermarkTemplateSelector(ByVal element As DependencyObject, ByVal value As DataTemplateSelector)
            element.SetValue(WatermarkTemplateSelectorProperty, value)
        End Sub
    End Class

    ''' <summary>Gives ImageTemplate for image watermarks, no template otherwise.</summary>
    Public Class DefaultWatermarkTemplateSelector
        Inherits DataTemplateSelector

        Public Property ImageTemplate As DataTemplate

        Public Overrides Function SelectTemplate(ByVal item As Object, ByVal container As DependencyObject) As DataTemplate
            Return If(TypeOf item Is ImageSource, Me.ImageTemplate, Nothing)
        End Function
    End Class

End Namespace
