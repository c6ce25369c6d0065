Namespace FlarenetFramework

    ''' <summary>
    ''' A relief source. Its data lives per scenario; SrcData is the entry of the case's current
    ''' scenario, or the source's own data while it is in no scenario.
    ''' </summary>
    Partial Public MustInherit Class SourceBase
        Inherits UnitOperationBase

        Private m_Data As SourceData

        Protected Sub New(ByVal name As String)
            MyBase.New(name)
            Me.m_Data = New SourceData(Me)
        End Sub

        ''' <summary>
        ''' The source's data in the current scenario.
        ''' </summary>
        Public ReadOnly Property SrcData As SourceData
            Get
                Dim data As SourceData = Nothing
                If Me.Owner IsNot Nothing AndAlso Me.Owner.CurrentScenario IsNot Nothing Then
                    data = Me.Owner.CurrentScenario.GetSourceData(Me.UID)
                End If
                Return If(data, Me.m_Data)
            End Get
        End Property

        ''' <summary>
        ''' Boundary condition used by the dynamic simulation.
        ''' </summary>
        Public ReadOnly Property DynamicBoundary As New BoundaryConditions

        ''' <summary>
        ''' Stores the current scenario's data as the source's own data, from which the entries of
        ''' scenarios added later are copied.
        ''' </summary>
        Public Sub UpdateValues()
            Dim current As SourceData = Me.SrcData
            If current IsNot Me.m_Data Then Me.m_Data = current.Clone()
        End Sub

        ''' <summary>
        ''' A new scenario entry, copied from the source's own data.
        ''' </summary>
        Friend Function NewScenarioData() As SourceData
            Return Me.m_Data.Clone()
        End Function

    End Class

    ''' <summary>
    ''' A relief (safety) valve source.
    ''' </summary>
    Partial Public Class ReliefValve
        Inherits SourceBase

        Public Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub
    End Class

    ''' <summary>
    ''' A control valve source.
    ''' </summary>
    Partial Public Class ControlValve
        Inherits SourceBase

        Public Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub
    End Class

End Namespace
