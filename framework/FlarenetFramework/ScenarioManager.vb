Namespace FlarenetFramework

    ''' <summary>
    ''' The scenarios of a case and the current one.
    ''' </summary>
    Partial Public Class ScenarioManager

        Private ReadOnly m_Scenarios As New List(Of Scenario)
        Private m_Current As Scenario

        Public ReadOnly Property Scenarios As IList(Of Scenario)
            Get
                Return Me.m_Scenarios.AsReadOnly()
            End Get
        End Property

        ''' <summary>
        ''' The active scenario; Nothing while the case has none.
        ''' </summary>
        Public Property CurrentScenario As Scenario
            Get
                Return Me.m_Current
            End Get
            Set(ByVal value As Scenario)
                If value IsNot Nothing AndAlso Not Me.m_Scenarios.Contains(value) Then Throw New ArgumentException("The scenario is not in this case.")
                Me.m_Current = value
            End Set
        End Property

        ''' <summary>
        ''' Marks the current scenario's results stale (True) or up to date (False).
        ''' </summary>
        Public Sub SetDirtyStatus(ByVal dirty As Boolean)
            If Me.m_Current IsNot Nothing Then Me.m_Current.SetDirty(dirty)
        End Sub

        Friend Sub Add(ByVal scen As Scenario)
            Me.m_Scenarios.Add(scen)
            If Me.m_Current Is Nothing Then Me.m_Current = scen
        End Sub

    End Class

End Namespace
