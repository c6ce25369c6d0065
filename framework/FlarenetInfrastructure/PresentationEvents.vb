Imports Microsoft.Practices.Composite.Presentation.Events

Namespace FlarenetInfrastructure

    ''' <summary>
    ''' Asks the pipe strip charts to plot another property.
    ''' </summary>
    Public Class ChangeTheSeriesOfPlot
        Inherits CompositePresentationEvent(Of ChangeTheSeriesOfPlotEventArgs)
    End Class

    ''' <summary>
    ''' Toggles the detailed pipe results between all phase rows ("Extend") and the summary rows (any other text).
    ''' </summary>
    Public Class SwitchPhasesClicked
        Inherits CompositePresentationEvent(Of String)
    End Class

    ''' <summary>
    ''' Enables (True) or disables (False, the pipe has no detailed results) the host's pipe-result controls.
    ''' </summary>
    Public Class DisableControlOfPipeDetailResultEvent
        Inherits CompositePresentationEvent(Of Boolean)
    End Class

    ''' <summary>
    ''' A data logger was renamed; the payload is the new name.
    ''' </summary>
    Public Class UpdateDataLoggerNameEvent
        Inherits CompositePresentationEvent(Of String)
    End Class

    ''' <summary>
    ''' A data logger was deleted; the payload is its name, whose tree node is to be removed.
    ''' </summary>
    Public Class DeleteDataLoggerChildNodeEvent
        Inherits CompositePresentationEvent(Of String)
    End Class

    ''' <summary>
    ''' Asks the host to expand the data logger nodes of its tree.
    ''' </summary>
    Public Class ExpendDataLoggerNodesEvent
        Inherits CompositePresentationEvent(Of EventArgs)
    End Class

    ''' <summary>
    ''' Asks the host to select a data logger's tree node; the payload is the logger name.
    ''' </summary>
    Public Class SelectDataLoggerChildNodeEvent
        Inherits CompositePresentationEvent(Of String)
    End Class

End Namespace
