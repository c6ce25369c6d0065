' Shows the bound element while either coordinate of a point is zero or below, and hides it
' otherwise; conversion back is not supported.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
''' <summary>
''' This class is used for converting the streamvisibiltyvariable to the visibility
''' </summary>
''' <remarks></remarks>
Public Class StreamVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' A missing value counts as the origin and so shows the element. (5, -1) is also visible,
        ' while (5, 3) is hidden but keeps its layout space.
        Dim position = If(value Is Nothing, New Point(), CType(value, Point))
        If position.X <= 0 OrElse position.Y <= 0 Then
            Return Visibility.Visible
        Else
            Return Visibility.Hidden
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class
End Namespace
