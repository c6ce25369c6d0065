' Passes a checked state through as an enabled state, or inverts it when the converter parameter
' names the steady calculation mode; conversion back throws, so bindings stay one way.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
''' <summary>
''' Converts a checked state to an enabled state, inverted for the steady calculation mode
''' </summary>
Public Class CheckedtoEnabledConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim isChecked As Boolean = CBool(value)
        ' The parameter is lowered first, so any casing of the mode name matches.
        Dim mode As String = CStr(parameter).ToLower()
        If mode = "steadycalculationmode" Then
            Return Not isChecked
        Else
            Return isChecked
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
