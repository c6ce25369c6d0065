Namespace FlarenetFramework

    ''' <summary>
    ''' The application: the open case, the user's preferences and the solver. With no case open
    ''' it answers with an empty case.
    ''' </summary>
    Partial Public NotInheritable Class FlarenetApplication

        Private Shared ReadOnly m_Instance As New FlarenetApplication
        Private ReadOnly m_Preferences As New Preferences
        Private m_Case As NetworkCase
        Private m_EmptyCase As NetworkCase

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Instance As FlarenetApplication
            Get
                Return m_Instance
            End Get
        End Property

        ''' <summary>
        ''' Makes a case the open one (Nothing closes it).
        ''' </summary>
        Public Sub OpenCase(ByVal networkCase As NetworkCase)
            Me.m_Case = networkCase
        End Sub

        Public ReadOnly Property IsCaseExists As Boolean
            Get
                Return Me.m_Case IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' The open case, or an empty case when none is open.
        ''' </summary>
        Public ReadOnly Property CurrentCase As NetworkCase
            Get
                If Me.m_Case IsNot Nothing Then Return Me.m_Case
                If Me.m_EmptyCase Is Nothing Then Me.m_EmptyCase = New NetworkCase
                Return Me.m_EmptyCase
            End Get
        End Property

        Public Function GetUnitOps() As IEnumerable(Of UnitOperationBase)
            Return Me.CurrentCase.GetUnitOps()
        End Function

        Public Function GetPreferences() As Preferences
            Return Me.m_Preferences
        End Function

        Public Function GetSolver() As Solver
            Return Me.CurrentCase.GetCurrentSolver()
        End Function

        Public ReadOnly Property DocumentationDescriptions As CaseDocumentation
            Get
                Return Me.CurrentCase.Documentation
            End Get
        End Property

    End Class

End Namespace
