' Maps a boolean binding value to a Visibility, with the converter parameter choosing one of three
' mappings; it works one way only, so a binding using it must not write back.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
''' <summary>
''' Converts a boolean to a visibility according to the given mode
''' </summary>
Public Class BooleanToVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim flag As Boolean = CBool(value)
        Dim mode As String = CStr(parameter)
        ' Content shows on true and collapses on false, and Invalid is its inverse. Reset hides
        ' rather than collapses on false, so the element keeps its layout space. Any other
        ' parameter leaves the target as it is.
        Select Case mode
            Case "Content"
                If flag Then
                    Return Visibility.Visible
                Else
                    Return Visibility.Collapsed
                End If
            Case "Invalid"
                If flag Then
                    Return Visibility.Collapsed
                Else
                    Return Visibility.Visible
                End If
            Case "Reset"
                If flag Then
                    Return Visibility.Visible
                Else
                    Return Visibility.Hidden
                End If
            Case Else
                Return Binding.DoNothing
        End Select
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class
End Namespace
