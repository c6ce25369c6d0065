Imports System.Data
Imports FlarenetFramework
Imports FlarenetFramework.Common
Imports FnetResources
Imports WpfDialogs
Imports Xunit

''' <summary>
''' A Fact that needs a display: the profile and flow-map view models build Windows Forms print
''' dialogs, which Mono cannot create without an X server. Skipped when none is set (.ci/run gives
''' one with xvfb-run).
''' </summary>
Public Class DisplayFactAttribute
    Inherits FactAttribute

    Public Sub New()
        ' The skip applies only on Unix with DISPLAY unset or empty; elsewhere the test always
        ' runs. Setting Skip in the constructor is how xUnit marks the test as skipped.
        If Environment.OSVersion.Platform = PlatformID.Unix AndAlso String.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY")) Then
            Me.Skip = "Needs a display: run under xvfb-run."
        End If
    End Sub
End Class

''' <summary>
''' The profile and flow-map view models on a small calculated case:
''' RV1 -P1-> T1 -P3-> Tip and CV1 -P2-> T1; CV1 is off in the second scenario.
''' </summary>
Public Class ViewModelTests

    Private ReadOnly m_Case As New NetworkCase
    Private ReadOnly m_Rv As ReliefValve
    Private ReadOnly m_Cv As ControlValve
    Private ReadOnly m_Tee As Tee
    Private ReadOnly m_Tip As FlareTip
    Private ReadOnly m_P1, m_P2, m_P3 As Pipe

    Public Sub New()
        Me.m_Case.SetCurrentUnit(en_Units.U_SI)
        Me.m_Case.AddScenario("Fire")
        Me.m_Rv = Me.m_Case.AddUnitOperation(New ReliefValve("RV1"))
        Me.m_Cv = Me.m_Case.AddUnitOperation(New ControlValve("CV1"))
        Me.m_Tee = Me.m_Case.AddUnitOperation(New Tee("T1"))
        Me.m_Tip = Me.m_Case.AddUnitOperation(New FlareTip("Tip"))
        ' Mass flows of 2 and 1 join at T1, and P3 carries their sum, 3.
        Me.m_P1 = Me.Connect("P1", Me.m_Rv, Me.m_Tee, 2)
        Me.m_P2 = Me.Connect("P2", Me.m_Cv, Me.m_Tee, 1)
        Me.m_P3 = Me.Connect("P3", Me.m_Tee, Me.m_Tip, 3)
        ' The second scenario turns CV1 off, leaving RV1 the only source there.
        Me.m_Case.AddScenario("Power failure").GetSourceData(Me.m_Cv.UID).Ignored = True
        Me.m_Rv.SrcData.PresCalc.InternalValue = 250000
        ' The tip's end-1 static pressure of 101325 Pa is the last pressure in the profile.
        Me.m_Tip.ResObj.PresStatic(1).InternalValue = 101325
        FlarenetApplication.Instance.OpenCase(Me.m_Case)
        ' Cleared after OpenCase so that the view models treat the results as current; the dirty
        ' tests set it back to True.
        Me.m_Case.ScenManager.SetDirtyStatus(False)
    End Sub

    ''' <summary>
    ''' A pipe with results as the network calculation leaves them: flows, end pressures, and
    ''' velocities of 1 and 2 ft/s (liquid) and 10 and 20 ft/s (vapour) at its two ends.
    ''' </summary>
    Private Function Connect(ByVal name As String, ByVal fromNode As UnitOperationBase, ByVal toNode As UnitOperationBase, ByVal massFlow As Double) As Pipe
        ' Molar flow is mass flow / 20. End pressures are 200000 and 150000 Pa. Velocities 0.3048
        ' × (i+1) and 3.048 × (i+1) m/s are 1, 2 and 10, 20 ft/s.
        Dim p As Pipe = Me.m_Case.AddUnitOperation(New Pipe(name))
        p.Connect(fromNode, toNode)
        p.ResObj.MassFlow.InternalValue = massFlow
        p.ResObj.MolarFlow.InternalValue = massFlow / 20
        For i As Integer = 0 To 1
            p.ResObj.PresProp(i).InternalValue = 200000 - 50000 * i
            p.ResObj.VelLiq(i).InternalValue = 0.3048 * (i + 1)
            p.ResObj.VelVap(i).InternalValue = 3.048 * (i + 1)
        Next
        Return p
    End Function

#Region "Profile"
    <DisplayFact>
    Public Sub Profile_ListsTheSourcesOnInTheCurrentScenario_FirstOneShown()
        Dim vm As New ViewProfileViewModel
        Assert.Equal({"RV1", "CV1"}, vm.Sources.Select(Function(s) s.Name))
        Assert.Same(Me.m_Rv, vm.SelectedSource)
        Assert.True(vm.IsShowProfile)
        ' The profile offers 8 properties to plot.
        Assert.Equal(8, vm.Properties.Count)

        Dim enabled As Integer = 0
        AddHandler vm.EnableExcelButtonEvent, Sub() enabled += 1
        ' Moving to the second scenario, where CV1 is off, leaves only RV1 after RefreshData and
        ' raises the enable event once.
        Me.m_Case.ScenManager.CurrentScenario = Me.m_Case.ScenManager.Scenarios(1)
        Me.m_Case.ScenManager.SetDirtyStatus(False)
        vm.RefreshData()
        Assert.Equal({"RV1"}, vm.Sources.Select(Function(s) s.Name))
        Assert.Equal(1, enabled)
    End Sub

    <DisplayFact>
    Public Sub Profile_TableFollowsTheFlowPathInFlowDirection_InTheCurrentUnits()
        Dim vm As New ViewProfileViewModel
        Me.m_Case.SetCurrentUnit(en_Units.Metric)
        vm.SelectedSource = Me.m_Cv
        Dim table As DataTable = vm.SourcesTable
        ' Each pipe gives two rows: its start node, then its end node.
        Assert.Equal({"CV1", "CV1", "T1", "T1", "Tip", "Tip"}, table.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
        Assert.EndsWith("(bar)", table.Columns(1).Caption)
        ' Row 2 is P2's end at T1: 150000 Pa reads 1.5 bar. Row 5 is the tip at 1.01325 bar, and
        ' row 1 column 3 is 1 kg/s shown as 3600 (per hour).
        Assert.Equal(1.5, DirectCast(table.Rows(2)(1), DoubleSimVar).Value, 6)
        Assert.Equal(1.01325, DirectCast(table.Rows(5)(1), DoubleSimVar).Value, 6)
        Assert.Equal(3600.0, DirectCast(table.Rows(1)(3), DoubleSimVar).Value, 6)

        ' P3 drawn against its flow (Tip → T1, mass flow −3): the path still runs to the tip, with
        ' P3's ends in flow order (its To end, T1, first).
        Me.m_P3.Connect(Me.m_Tip, Me.m_Tee)
        Me.m_P3.ResObj.MassFlow.InternalValue = -3
        vm.RefreshData()
        vm.SelectedSource = Me.m_Cv
        table = vm.SourcesTable
        Assert.Equal({"CV1", "CV1", "T1", "T1", "Tip", "Tip"}, table.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
        ' P3's To end is now T1 and is read first, so row 3 shows its end-1 pressure of 150000 Pa
        ' as 1.5 bar.
        Assert.Equal(1.5, DirectCast(table.Rows(3)(1), DoubleSimVar).Value, 6)
    End Sub

    <DisplayFact>
    Public Sub Profile_DirtyScenarioOrLoopedNetwork_ShowsWhyNoProfile()
        Dim vm As New ViewProfileViewModel
        Dim disabled As Integer = 0
        AddHandler vm.DisableExcelButtonEvent, Sub() disabled += 1

        Me.m_Case.ScenManager.SetDirtyStatus(True)
        ' A dirty scenario hides the profile with Label_CalIncomplete and raises the disable
        ' event.
        vm.RefreshData()
        Assert.False(vm.IsShowProfile)
        Assert.Equal(ResourcesXaml.Label_CalIncomplete, vm.DisplayText)

        Me.m_Case.ScenManager.SetDirtyStatus(False)
        ' P4 runs alongside P3 from T1 to the tip, making a loop. That gives Label_NoFlowPath and
        ' an empty table, and raises the disable event a second time.
        Me.Connect("P4", Me.m_Tee, Me.m_Tip, 1)
        vm.RefreshData()
        Assert.False(vm.IsShowProfile)
        Assert.Equal(ResourcesXaml.Label_NoFlowPath, vm.DisplayText)
        Assert.Equal(0, vm.SourcesTable.Rows.Count)
        Assert.Equal(2, disabled)
    End Sub
#End Region

#Region "Flow map"
    <DisplayFact>
    Public Sub FlowMap_PlacesThePipeEndsByVelocityInFeetPerSecond()
        ' This pipe has no flow results set, and it does not appear in the list.
        Me.m_Case.AddUnitOperation(New Pipe("Not calculated")).Connect(Me.m_Tee, Me.m_Tip)
        Me.m_Case.SetCurrentUnit(en_Units.Metric)
        Dim vm As New FlowMapViewModel
        Assert.Equal({"P1", "P2", "P3"}, vm.Pipes.Select(Function(p) p.Name))
        Assert.Same(Me.m_P1, vm.SelectedPipe)
        ' X is the vapour velocity and Y the liquid velocity, both in ft/s even under Metric: (10,
        ' 1) upstream and (20, 2) downstream. Building the map leaves the unit set as it was.
        Assert.Equal(10.0, vm.UpstreamCoordinate.X, 6)
        Assert.Equal(1.0, vm.UpstreamCoordinate.Y, 6)
        Assert.Equal(20.0, vm.DownstreamCoordinate.X, 6)
        Assert.Equal(2.0, vm.DownstreamCoordinate.Y, 6)
        Assert.Equal(en_Units.Metric, Me.m_Case.GetCurrentUnit())
    End Sub

    <DisplayFact>
    Public Sub FlowMap_DirtyScenario_GivesNoPipesAndClearsTheMap()
        Dim vm As New FlowMapViewModel
        Me.m_Case.ScenManager.SetDirtyStatus(True)
        ' Once the scenario is dirty, the pipe list and selection become Nothing and both points
        ' reset to (0, 0).
        vm.RefreshData()
        Assert.Null(vm.Pipes)
        Assert.Null(vm.SelectedPipe)
        Assert.Equal(New Windows.Point(0, 0), vm.UpstreamCoordinate)
        Assert.Equal(New Windows.Point(0, 0), vm.DownstreamCoordinate)
    End Sub
#End Region

End Class
