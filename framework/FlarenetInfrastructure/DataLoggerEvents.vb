Imports FlarenetFramework
Imports Microsoft.Practices.Composite.Presentation.Events

Namespace FlarenetInfrastructure

    ''' <summary>
    ''' A data logger's variables or samples changed; the payload is that logger.
    ''' </summary>
    Public Class UpdateDataLoggerUIEvent
        Inherits CompositePresentationEvent(Of DataLoggerObject)
    End Class

    ''' <summary>
    ''' A data logger's sample interval changed; the payload is that logger.
    ''' </summary>
    Public Class UpdateDataLoggerSampleIntervalEvent
        Inherits CompositePresentationEvent(Of DataLoggerObject)
    End Class

    ''' <summary>
    ''' Variables were removed from a data logger; the payload is that logger.
    ''' </summary>
    Public Class DeleteDataLoggerVariablesEvent
        Inherits CompositePresentationEvent(Of DataLoggerObject)
    End Class

    ''' <summary>
    ''' Asks the host to add a tree node for a new data logger.
    ''' </summary>
    Public Class AddDataLoggerChildNodeEvent
        Inherits CompositePresentationEvent(Of AddDataLoggerChildNodeEventArgs)
    End Class

    ''' <summary>
    ''' Payload of AddDataLoggerChildNodeEvent.
    ''' </summary>
    Public Class AddDataLoggerChildNodeEventArgs

        ''' <summary>
        ''' The new data logger.
        ''' </summary>
        Public Property MyDataLogger As DataLoggerObject

    End Class

    ''' <summary>
    ''' Subject of a strip-chart screen the host shell opens: the data logger it shows.
    ''' </summary>
    Public Class FlarenetScreenSubject

        ''' <summary>
        ''' The data logger the screen shows.
        ''' </summary>
        Public Property MyDataLogger As DataLoggerObject

    End Class

End Namespace
