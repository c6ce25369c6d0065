' Stands in for Prism 2's CompositePresentationEvent(Of TPayload) (Microsoft.Practices.Composite.Presentation.Events).
' As Prism 2 does by default, a subscription holds its delegate's target weakly: a subscriber that is collected
' drops out. Publish calls the live subscribers synchronously on the publisher's thread, in subscription order.

Imports System.Collections.Generic
Imports System.Reflection
Imports Microsoft.Practices.Composite.Events

Namespace Microsoft.Practices.Composite.Presentation.Events

    ''' <summary>
    ''' An event with a payload of type TPayload.
    ''' </summary>
    Public Class CompositePresentationEvent(Of TPayload)
        Inherits EventBase

        ''' <summary>
        ''' One subscriber: the method, and its target held weakly (Nothing for a shared method).
        ''' </summary>
        Private Class Subscription
            Public ReadOnly Method As MethodInfo
            Public ReadOnly Target As WeakReference

            Public Sub New(ByVal action As Action(Of TPayload))
                Me.Method = action.Method
                If action.Target IsNot Nothing Then Me.Target = New WeakReference(action.Target)
            End Sub

            Public Function Matches(ByVal action As Action(Of TPayload)) As Boolean
                Return Me.Method.Equals(action.Method) AndAlso
                    If(Me.Target Is Nothing, action.Target Is Nothing, Me.Target.Target Is action.Target)
            End Function

            ''' <summary>
            ''' The delegate to call, or Nothing when the target has been collected.
            ''' </summary>
            Public Function GetAction() As Action(Of TPayload)
                If Me.Target Is Nothing Then
                    Return DirectCast([Delegate].CreateDelegate(GetType(Action(Of TPayload)), Me.Method), Action(Of TPayload))
                End If
                Dim liveTarget As Object = Me.Target.Target
                If liveTarget Is Nothing Then Return Nothing
                Return DirectCast([Delegate].CreateDelegate(GetType(Action(Of TPayload)), liveTarget, Me.Method), Action(Of TPayload))
            End Function
        End Class

        Private ReadOnly m_Subscriptions As New List(Of Subscription)

        Public Sub New()
        End Sub

        Public Sub Subscribe(ByVal action As Action(Of TPayload))
            If action Is Nothing Then Throw New ArgumentNullException("action")
            Dim item As New Subscription(action)
            SyncLock Me.m_Subscriptions
                Me.m_Subscriptions.Add(item)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Removes the first subscription made with the same method on the same target.
        ''' </summary>
        Public Sub Unsubscribe(ByVal action As Action(Of TPayload))
            If action Is Nothing Then Return
            SyncLock Me.m_Subscriptions
                Dim index As Integer = Me.m_Subscriptions.FindIndex(Function(s) s.Matches(action))
                If index >= 0 Then Me.m_Subscriptions.RemoveAt(index)
            End SyncLock
        End Sub

        Public Sub Publish(ByVal payload As TPayload)
            Dim actions As New List(Of Action(Of TPayload))
            SyncLock Me.m_Subscriptions
                Dim i As Integer = 0
                While i < Me.m_Subscriptions.Count
                    Dim action As Action(Of TPayload) = Me.m_Subscriptions(i).GetAction()
                    If action Is Nothing Then
                        Me.m_Subscriptions.RemoveAt(i)
                    Else
                        actions.Add(action)
                        i += 1
                    End If
                End While
            End SyncLock
            For Each action As Action(Of TPayload) In actions
                action(payload)
            Next
        End Sub

    End Class

End Namespace
