' Stands in for the context-menu support types of the second plot control
' (BelneLia.Visualisation.Controls.Support); they share the behaviour of AspenTech.Visualisation.Controls.Support.

Imports Base = AspenTech.Visualisation.Controls.Support

Namespace BelneLia.Visualisation.Controls.Support

    Public Class GetActionsEventArgs(Of T)
        Inherits EventArgs

        Public ReadOnly Property Actions As IList(Of ActionMenu(Of T))
    End Class

    Public Class DoActionEventArgs(Of T)
        Inherits Base.DoActionEventArgs(Of T)

        Friend Sub New(ByVal click As T)
            MyBase.New(click)
        End Sub
    End Class

    Public Class ActionMenu(Of T)
        Inherits Base.ActionMenu(Of T)

        Public Sub New(ByVal caption As String, ByVal key As String, ByVal handler As EventHandler(Of DoActionEventArgs(Of T)))
            MyBase.New(caption, key, Wrap(handler))
        End Sub

        Private Shared Function Wrap(ByVal handler As EventHandler(Of DoActionEventArgs(Of T))) As EventHandler(Of Base.DoActionEventArgs(Of T))
            If handler Is Nothing Then Return Nothing
            Return Sub(sender As Object, e As Base.DoActionEventArgs(Of T)) handler(sender, New DoActionEventArgs(Of T)(e.Click))
        End Function
    End Class

End Namespace
