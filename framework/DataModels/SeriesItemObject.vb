Namespace DataModels

    ''' <summary>
    ''' One point of the profile chart: the node label and its value.
    ''' </summary>
    Public Class SeriesItemObject

        ''' <summary>
        ''' Label of the point on the category axis.
        ''' </summary>
        Public Property NoteName As String

        ''' <summary>
        ''' Value of the point.
        ''' </summary>
        Public Property SeriesItemValue As Double

    End Class

End Namespace
