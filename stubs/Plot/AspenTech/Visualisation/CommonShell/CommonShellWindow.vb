' Stands in for the host's main shell window (AspenTech.Visualisation.CommonShell.CommonShellWindow):
' a plain WPF window that owns one event aggregator, through which screens talk to the host.

Imports System.Windows
Imports Microsoft.Practices.Composite.Events

Namespace AspenTech.Visualisation.CommonShell

    Public Class CommonShellWindow
        Inherits Window

        ''' <summary>
        ''' The window's own aggregator, created with it.
        ''' </summary>
        Public ReadOnly Property EventAggregator As IEventAggregator = New Microsoft.Practices.Composite.Presentation.Events.EventAggregator()

    End Class

End Namespace
