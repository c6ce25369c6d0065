' Stands in for the context-menu support types of the plot control
' (AspenTech.Visualisation.Controls.Support): GetActionsEventArgs, ActionMenu and DoActionEventArgs.

Namespace AspenTech.Visualisation.Controls.Support

    ''' <summary>
    ''' Raised before a context menu is shown; handlers may change Actions.
    ''' </summary>
    Public Class GetActionsEventArgs(Of T)
        Inherits EventArgs

        Friend Sub New(ByVal click As T, ByVal actions As IList(Of ActionMenu(Of T)))
            Me.Click = click
            Me.Actions = actions
        End Sub

        Public ReadOnly Property Click As T
        Public ReadOnly Property Actions As IList(Of ActionMenu(Of T))
    End Class

    ''' <summary>
    ''' Passed to the handler of the menu item clicked; Click is what opened the menu.
    ''' </summary>
    Public Class DoActionEventArgs(Of T)
        Inherits EventArgs

        Friend Sub New(ByVal click As T)
            Me.Click = click
        End Sub

        Public ReadOnly Property Click As T
    End Class

    ''' <summary>
    ''' One menu item; with subitems it opens a submenu, without a handler it is disabled.
    ''' </summary>
    Public Class ActionMenu(Of T)
        Implements IActionEntry

        Private ReadOnly m_Handler As EventHandler(Of DoActionEventArgs(Of T))

        Public Sub New(ByVal caption As String, ByVal key As String, ByVal handler As EventHandler(Of DoActionEventArgs(Of T)))
            Me.Caption = caption
            Me.Key = key
            Me.m_Handler = handler
        End Sub

        Public ReadOnly Property Subitems As IList(Of ActionMenu(Of T)) = New List(Of ActionMenu(Of T))
        Private ReadOnly Property Caption As String Implements IActionEntry.Caption
        Private ReadOnly Property Key As String Implements IActionEntry.Key

        Private ReadOnly Property Entries As IEnumerable Implements IActionEntry.Entries
            Get
                Return Me.Subitems
            End Get
        End Property

        Private ReadOnly Property CanRun As Boolean Implements IActionEntry.CanRun
            Get
                Return Me.m_Handler IsNot Nothing
            End Get
        End Property

        Private Sub Run(ByVal sender As Object, ByVal click As Object) Implements IActionEntry.Run
            Me.m_Handler(sender, New DoActionEventArgs(Of T)(DirectCast(click, T)))
        End Sub
    End Class

End Namespace
