Imports System.Globalization

Namespace DataModels

    ''' <summary>
    ''' Conversions used by the charts.
    ''' </summary>
    Public NotInheritable Class CommonExtension

        ''' <summary>
        ''' Reads a number written in the current culture, e.g. "12,5" under a German culture gives 12.5.
        ''' </summary>
        Public Shared Function ToDouble(ByVal value As String) As Double
            Return Double.Parse(value, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.CurrentCulture)
        End Function

    End Class

End Namespace
