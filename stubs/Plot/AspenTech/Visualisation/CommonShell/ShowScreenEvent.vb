' Stands in for the shell's screen-opening event (AspenTech.Visualisation.CommonShell): ShowScreenEvent,
' ShowScreenEventArgs and ScreenLocation. Opening the screen is the host's work.

Imports System.Windows
Imports Microsoft.Practices.Composite.Presentation.Events

Namespace AspenTech.Visualisation.CommonShell

    ''' <summary>
    ''' Asks the shell to open the screen the args describe.
    ''' </summary>
    Public Class ShowScreenEvent
        Inherits CompositePresentationEvent(Of ShowScreenEventArgs)
    End Class

    Public Enum ScreenLocation
        Floating
    End Enum

    Public Class ShowScreenEventArgs
        ''' <summary>
        ''' Names the factory that creates the screen.
        ''' </summary>
        Public Property ScreenFactoryKey As String
        Public Property InitialLocation As ScreenLocation
        Public Property InitialSize As Size
        ''' <summary>
        ''' What the screen shows, handed to its factory.
        ''' </summary>
        Public Property ScreenSubject As Object
    End Class

End Namespace
