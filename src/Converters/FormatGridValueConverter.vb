' Formats simulation variables for grid display one way: a DoubleSimVar becomes its own string
' form, and every other value passes through unchanged.
Imports System.Globalization
Imports System.Windows.Data
Imports FlarenetFramework

Namespace Converters
''' <summary>
''' Formats simulation values for display in a grid
''' </summary>
''' <remarks></remarks>
Public Class FormatGridValueConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is DoubleSimVar Then
            Return DirectCast(value, DoubleSimVar).ToString()
        Else
            ' Returning the value as it is leaves other types to the binding's usual display.
            Return value
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class
End Namespace
