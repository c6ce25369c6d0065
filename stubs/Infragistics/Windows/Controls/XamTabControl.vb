' Stands in for the Infragistics WPF tab control for this project.
Imports System.Windows.Controls

Namespace Infragistics.Windows.Controls

    ''' <summary>A tab control.</summary>
    Public Class XamTabControl
        Inherits TabControl
    End Class

    ''' <summary>A tab of a XamTabControl.</summary>
    Public Class TabItemEx
        Inherits TabItem
    End Class

    ''' <summary>How record containers are made (accepted by the grid; all records are shown).</summary>
    Public Enum ItemContainerGenerationMode
        Virtualize
        Recycle
    End Enum

End Namespace
