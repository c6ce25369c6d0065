Imports FlarenetFramework.Common

Namespace FlarenetInfrastructure

    ''' <summary>
    ''' Payload of ChangeTheSeriesOfPlot: the property to plot and the result view it comes from.
    ''' </summary>
    Public Class ChangeTheSeriesOfPlotEventArgs

        ''' <summary>
        ''' Property to plot, e.g. "Pressure", "Density" or a component name.
        ''' </summary>
        Public Property SelectedProperty As String

        ''' <summary>
        ''' Result view the property belongs to.
        ''' </summary>
        Public Property ScrParent As en_ScreenParent

    End Class

    ''' <summary>
    ''' Arguments of the result grids' RowDoubleClick events.
    ''' </summary>
    Public Class DataGridRowDoubleClickEventArgs
        Inherits EventArgs
    End Class

End Namespace
