Imports FlarenetFramework.Common

Namespace FlarenetFramework

    ''' <summary>
    ''' A flare network case: its unit operations, scenarios, unit set and solver.
    ''' Build one in code with AddUnitOperation, Pipe.Connect and AddScenario.
    ''' </summary>
    Partial Public Class NetworkCase

        Private ReadOnly m_UnitOps As New List(Of UnitOperationBase)
        Private ReadOnly m_ScenManager As New ScenarioManager
        Private ReadOnly m_Solver As New Solver
        Private m_Units As en_Units

        ''' <summary>
        ''' An empty case reporting in the preferred unit set.
        ''' </summary>
        Public Sub New()
            Me.m_Units = FlarenetApplication.Instance.GetPreferences().Units
        End Sub

        ''' <summary>
        ''' Path of the case file.
        ''' </summary>
        Public Property CaseFileName As String = String.Empty

        ''' <summary>
        ''' User, job, project and description of the case.
        ''' </summary>
        Public ReadOnly Property Documentation As New CaseDocumentation

        Public ReadOnly Property ScenManager As ScenarioManager
            Get
                Return Me.m_ScenManager
            End Get
        End Property

        ''' <summary>
        ''' The active scenario; Nothing while the case has none.
        ''' </summary>
        Public ReadOnly Property CurrentScenario As Scenario
            Get
                Return Me.m_ScenManager.CurrentScenario
            End Get
        End Property

        Public Function GetUnitOps() As IEnumerable(Of UnitOperationBase)
            Return Me.m_UnitOps.AsReadOnly()
        End Function

        Public Function GetCurrentUnit() As en_Units
            Return Me.m_Units
        End Function

        ''' <summary>
        ''' Switches the unit set in which quantities (DoubleSimVar.Value) are reported.
        ''' </summary>
        Public Sub SetCurrentUnit(ByVal units As en_Units)
            Me.m_Units = units
        End Sub

        Public Function GetCurrentSolver() As Solver
            Return Me.m_Solver
        End Function

        ''' <summary>
        ''' The unit operation with this name (trimmed, any case); Nothing when none.
        ''' </summary>
        Public Function FindUnitOperation(ByVal name As String) As UnitOperationBase
            Dim key As String = If(name, String.Empty).Trim()
            Return Me.m_UnitOps.FirstOrDefault(Function(u) String.Equals(u.Name.Trim(), key, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' Adds a unit operation; a source gets an entry in every scenario. Returns the unit operation.
        ''' </summary>
        Public Function AddUnitOperation(Of T As UnitOperationBase)(ByVal uo As T) As T
            If uo.Owner IsNot Nothing Then Throw New ArgumentException(String.Format("{0} is already in a case.", uo.Name))
            If String.IsNullOrWhiteSpace(uo.Name) OrElse Me.FindUnitOperation(uo.Name) IsNot Nothing Then
                Throw New ArgumentException(String.Format("The name '{0}' is empty or already used.", uo.Name))
            End If
            uo.Owner = Me
            Me.m_UnitOps.Add(uo)
            Dim source As SourceBase = TryCast(uo, SourceBase)
            If source IsNot Nothing Then
                For Each scen As Scenario In Me.m_ScenManager.Scenarios
                    scen.AddSourceData(source, source.NewScenarioData())
                Next
            End If
            Return uo
        End Function

        ''' <summary>
        ''' Adds a scenario holding a copy of every source's data; the first one becomes current.
        ''' </summary>
        Public Function AddScenario(ByVal name As String) As Scenario
            Dim scen As New Scenario(Me, name)
            scen.Validate("Name", name)
            For Each source As SourceBase In Me.m_UnitOps.OfType(Of SourceBase)()
                scen.AddSourceData(source, source.SrcData.Clone())
            Next
            Me.m_ScenManager.Add(scen)
            Return scen
        End Function

    End Class

End Namespace
