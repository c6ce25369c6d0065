' Shows the menus of the plot stand-ins (both vendors' ActionMenu types) as WPF context menus, and
' copies a plot's image for their Copy entries.

Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Namespace AspenTech.Visualisation.Controls.Support

    ''' <summary>
    ''' What a menu needs from either vendor's ActionMenu.
    ''' </summary>
    Friend Interface IActionEntry
        ReadOnly Property Caption As String
        ReadOnly Property Key As String
        ReadOnly Property Entries As IEnumerable
        ReadOnly Property CanRun As Boolean
        Sub Run(ByVal sender As Object, ByVal click As Object)
    End Interface

    Friend Module ActionMenus

        ''' <summary>
        ''' Opens a context menu of the entries at the mouse; a click runs the entry's handler
        ''' with owner as sender.
        ''' </summary>
        Public Sub Show(ByVal owner As FrameworkElement, ByVal entries As IEnumerable, ByVal click As Object)
            Dim menu As New ContextMenu With {.PlacementTarget = owner}
            Fill(menu.Items, entries, owner, click)
            If menu.Items.Count > 0 Then menu.IsOpen = True
        End Sub

        Private Sub Fill(ByVal items As ItemCollection, ByVal entries As IEnumerable, ByVal owner As FrameworkElement, ByVal click As Object)
            For Each entry As IActionEntry In entries
                Dim item As New MenuItem With {.Header = entry.Caption}
                AutomationProperties.SetAutomationId(item, entry.Key)
                Fill(item.Items, entry.Entries, owner, click)
                If item.Items.Count = 0 Then
                    If entry.CanRun Then
                        AddHandler item.Click, Sub() entry.Run(owner, click)
                    Else
                        item.IsEnabled = False
                    End If
                End If
                items.Add(item)
            Next
        End Sub

        ''' <summary>
        ''' Copies the element's image to the clipboard.
        ''' </summary>
        Public Sub CopyImage(ByVal element As FrameworkElement)
            Dim bitmap As New RenderTargetBitmap(CInt(Math.Ceiling(element.ActualWidth)), CInt(Math.Ceiling(element.ActualHeight)), 96, 96, PixelFormats.Pbgra32)
            bitmap.Render(element)
            Clipboard.SetImage(bitmap)
        End Sub

    End Module

End Namespace
