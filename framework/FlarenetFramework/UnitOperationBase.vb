Namespace FlarenetFramework

    ''' <summary>
    ''' Base of all unit operations of a case: sources, pipes and nodes.
    ''' </summary>
    Partial Public MustInherit Class UnitOperationBase
        Inherits BaseObject

        Private ReadOnly m_UID As Guid = Guid.NewGuid()
        Private m_Ignore As Boolean
        Private ReadOnly m_ResObj As New Result()
        Private m_Owner As NetworkCase

        Protected Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        ''' <summary>
        ''' Identity of the unit operation.
        ''' </summary>
        Public ReadOnly Property UID As Guid
            Get
                Return Me.m_UID
            End Get
        End Property

        ''' <summary>
        ''' True when the unit operation is left out of the network.
        ''' </summary>
        Public Property Ignore As Boolean
            Get
                Return Me.m_Ignore
            End Get
            Set(ByVal value As Boolean)
                Me.m_Ignore = value
            End Set
        End Property

        ''' <summary>
        ''' Results the network calculation left on the unit operation.
        ''' </summary>
        Public ReadOnly Property ResObj As Result
            Get
                Return Me.m_ResObj
            End Get
        End Property

        ''' <summary>
        ''' The case holding the unit operation; Nothing before it is added to one.
        ''' </summary>
        Public Property Owner As NetworkCase
            Get
                Return Me.m_Owner
            End Get
            Friend Set(ByVal value As NetworkCase)
                Me.m_Owner = value
            End Set
        End Property

        ''' <summary>
        ''' True when another unit operation of the case has this name (trimmed, any case).
        ''' </summary>
        Protected Overrides Function IsNameTaken(ByVal name As String) As Boolean
            Dim other As UnitOperationBase = If(Me.Owner Is Nothing, Nothing, Me.Owner.FindUnitOperation(name))
            Return other IsNot Nothing AndAlso other IsNot Me
        End Function

    End Class

End Namespace
