' Picks which of two parts of a coordinate area is shown from the sign of an integer value: the
' part bound with Image for zero and above, the part bound with Text for negatives.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
''' <summary>
''' Shows either the image or the text of the coordinate area depending on the sign of the value
''' </summary>
Public Class CoordinateAreaVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim coordinate As Integer = CInt(value)
        ' For example a value of -3 collapses the Image part and shows the Text part. A parameter
        ' other than Image or Text leaves the target unchanged.
        If parameter = "Image" Then
            If coordinate < 0 Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        ElseIf parameter = "Text" Then
            If coordinate < 0 Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        Else
            Return Binding.DoNothing
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class
End Namespace
