Imports FlarenetFramework
Imports FlarenetFramework.Common
Imports FlarenetFramework.NetworkSolver
Imports Xunit

''' <summary>
''' Each test opens its case on the one FlarenetApplication.Instance in the constructor and never
''' closes it, so these tests rely on parallel runs being turned off for the assembly.
''' </summary>
Public Class FrameworkTests

    ''' <summary>
    ''' A fresh case per test, since xUnit makes a new instance for each one.
    ''' </summary>
    Private ReadOnly m_Case As New NetworkCase
    Private ReadOnly m_Scen As Scenario

    Public Sub New()
        ' SI units, so values typed in the tests match the internal values.
        Me.m_Case.SetCurrentUnit(en_Units.U_SI)
        ' The only scenario; tests read source data from it through GetSourceData.
        Me.m_Scen = Me.m_Case.AddScenario("Fire")
        FlarenetApplication.Instance.OpenCase(Me.m_Case)
    End Sub

    ''' <summary>
    ''' Generic so that callers get back the concrete type (Pipe, Tee, …) without a cast.
    ''' </summary>
    Private Function Add(Of T As UnitOperationBase)(ByVal uo As T) As T
        Return Me.m_Case.AddUnitOperation(uo)
    End Function

    ''' <summary>
    ''' Connects the new pipe from fromNode to toNode; the drawn direction need not be the flow
    ''' direction.
    ''' </summary>
    Private Function Connect(ByVal name As String, ByVal fromNode As UnitOperationBase, ByVal toNode As UnitOperationBase) As Pipe
        Dim p As Pipe = Add(New Pipe(name))
        p.Connect(fromNode, toNode)
        Return p
    End Function

    ''' <summary>
    ''' Joins the flow path's names in stored order, for example "RV1,P1,T1,P2,Tip".
    ''' </summary>
    Private Shared Function Names(ByVal data As SourceData) As String
        Return String.Join(",", data.FlowPath.Values.Select(Function(u) u.Name))
    End Function

#Region "Property setting and validation"
    <Fact>
    Public Sub SetPropertyValue_ParsesTextEnumNamesBooleansAndDottedPaths()
        Dim p As Pipe = Add(New Pipe("P1"))
        Dim rv As ReliefValve = Add(New ReliefValve("RV1"))
        ' Text is parsed by the target's type: a number, an enum name, "Yes" for en_YesNo and
        ' "True" for a Boolean. A dotted path reaches the valve's source data in the current
        ' scenario.
        p.SetPropertyValue("Length", "12.5")
        p.SetPropertyValue("Material", "StainlessSteel")
        p.SetPropertyValue("UsePipeClass", "Yes")
        p.SetPropertyValue("Ignore", "True")
        rv.SetPropertyValue("SrcData.TempCalc", 350.0)
        Assert.Equal(12.5, p.Length.InternalValue)
        Assert.Equal(en_Material.StainlessSteel, p.Material)
        ' Setting the material is also expected to reset the roughness to the preference's default
        ' for stainless steel.
        Assert.Equal(FlarenetApplication.Instance.GetPreferences().DefaultSsRoughness.InternalValue, p.Roughness.InternalValue)
        Assert.Equal(en_YesNo.Yes, p.UsePipeClass)
        Assert.True(p.Ignore)
        Assert.Equal(350.0, Me.m_Scen.GetSourceData(rv.UID).TempCalc.InternalValue)
    End Sub

    <Fact>
    Public Sub SetPropertyValue_UnsetTextClearsAQuantity()
        Dim p As Pipe = Add(New Pipe("P1"))
        p.SetPropertyValue("Duty", "5000")
        ' The text of the unset value, written back, returns the quantity to −32767.
        p.SetPropertyValue("Duty", SimVarBase(Of Double).UnsetValue.ToString)
        Assert.Equal(-32767.0, p.Duty.InternalValue)
    End Sub

    <Fact>
    Public Sub Validate_AcceptsAGoodValueAndExplainsABadOne()
        Dim p As Pipe = Add(New Pipe("P1"))
        Add(New Tee("T1"))
        ' Both Validate and ValidateForView give "" for an accepted value and a message text
        ' otherwise.
        Assert.Equal("", p.Validate("OutletTemperatureSpecification", "300"))
        Assert.Equal("", p.ValidateForView("Material", "CarbonSteel"))
        Assert.Contains("'abc' is not a valid number", p.Validate("Duty", "abc"))
        Assert.Contains("must be greater than 0", p.ValidateForView("InternalDiameter", "-0.1"))
        Assert.Contains("must not be below", p.ValidateForView("Roughness", "-1"))
        Assert.Contains("not a valid value", p.ValidateForView("Material", "Copper"))
        ' The name check ignores case: "t1" collides with T1.
        Assert.Contains("already used", p.ValidateForView("Name", "t1"))
        Assert.Contains("has no property", p.ValidateForView("SrcData.TempCalc", "1"))
    End Sub

    <Fact>
    Public Sub Scenario_InvalidValueRaisesDataInvalidException()
        Me.m_Case.AddScenario("Blocked outlet")
        ' A name that differs from another scenario's name only in case is refused, and so is a
        ' blank one; both throw rather than return a message.
        Assert.Throws(Of Exceptions.DataInvalidException)(Sub() Me.m_Scen.Validate("Name", "BLOCKED OUTLET", 0))
        Assert.Throws(Of Exceptions.DataInvalidException)(Sub() Me.m_Scen.SetPropertyValue("Name", " "))
        Me.m_Scen.SetPropertyValue("Name", "Power failure")
        ' The rename lands on m_Scen, which is still the current scenario.
        Assert.Equal("Power failure", Me.m_Case.ScenManager.CurrentScenario.Name)
    End Sub

    <Fact>
    Public Sub EnumToString_GivesTheLocalizedText()
        Assert.Equal(FnetResources.Resources.Material_Carbon_Steel, EnumToString(en_Material.CarbonSteel))
        Assert.Equal(FnetResources.Resources.Enum_Tank, EnumToString(en_BoundaryType.Tank))
        ' An enum value with no resource text comes back as its own name.
        Assert.Equal("NOZZLE_UP", EnumToString(en_TemperatureSpec.NOZZLE_UP))
    End Sub
#End Region

#Region "Unit sets"
    <Fact>
    Public Sub DoubleSimVar_ReadsInTheCurrentUnitSet()
        ' Internal values are SI (Pa, K). Value reads them in the case's current unit set, so the
        ' same objects give 1.01325 bar and 100 °C after switching to Metric, and 212 °F in
        ' Imperial.
        Dim pres As New DoubleSimVar(en_UnitEnum.PRESSURE, 101325)
        Dim temp As New DoubleSimVar(en_UnitEnum.TEMPERATURE, 373.15)
        Assert.Equal(101325, pres.Value, 6)
        Assert.Equal("Pa", XmlUtility.GetUnitString("Pressure"))
        Me.m_Case.SetCurrentUnit(en_Units.Metric)
        Assert.Equal(1.01325, pres.Value, 6)
        Assert.Equal(100, temp.Value, 6)
        Assert.Equal("bar", XmlUtility.GetUnitString("Pressure"))
        Me.m_Case.SetCurrentUnit(en_Units.Imperial)
        Assert.Equal(212, temp.Value, 6)
        Assert.Equal("F", XmlUtility.GetUnitString("Temperature"))
        ' A quantity with no unit gives "".
        Assert.Equal("", XmlUtility.GetUnitString("Node"))
        ' Writing Value converts from the current set: 32 °F is stored as 273.15 K.
        temp.Value = 32
        Assert.Equal(273.15, temp.InternalValue, 6)
    End Sub

    <Fact>
    Public Sub DoubleSimVar_NoValueIsNeverConverted()
        Me.m_Case.SetCurrentUnit(en_Units.Imperial)
        ' Created without a value it holds −32767, which neither direction of conversion changes.
        Dim temp As New DoubleSimVar(en_UnitEnum.TEMPERATURE)
        Assert.Equal(-32767.0, temp.Value)
        temp.Value = -32767
        Assert.Equal(-32767.0, temp.InternalValue)
        Assert.Equal(-32767.0, UnitConversion.GetValueFromInternalToCurrent(-32767, en_UnitEnum.TEMPERATURE, en_Units.Imperial))
    End Sub
#End Region

#Region "Topology"
    <Fact>
    Public Sub Topology_BranchNetworkFlowPathsRunFromSourceToTip()
        ' RV1 and CV1 join at T1 and flow through the KO drum to the tip; each source's path runs
        ' from the source to the tip.
        Dim rv1 As ReliefValve = Add(New ReliefValve("RV1"))
        Dim cv1 As ControlValve = Add(New ControlValve("CV1"))
        Dim tee As Tee = Add(New Tee("T1"))
        Dim drum As KODrum = Add(New KODrum("KO"))
        Dim tip As FlareTip = Add(New FlareTip("Tip"))
        Connect("P1", rv1, tee)
        Connect("P2", cv1, tee)
        Connect("P3", tee, drum)
        Connect("P4", drum, tip)
        Dim topo As New TopologyAnalysis
        ' The analysis fills the flow path of each source in the scenario.
        topo.AnalyzeNetworkForSingleScenario(Me.m_Scen)
        Assert.False(topo.isLooped(Me.m_Scen))
        Assert.Equal("RV1,P1,T1,P3,KO,P4,Tip", Names(rv1.SrcData))
        Assert.Equal("CV1,P2,T1,P3,KO,P4,Tip", Names(Me.m_Scen.GetSourceData(cv1.UID)))
    End Sub

    <Fact>
    Public Sub Topology_FindsALoop()
        Dim rv1 As ReliefValve = Add(New ReliefValve("RV1"))
        Dim t1 As Tee = Add(New Tee("T1"))
        Dim t2 As Tee = Add(New Tee("T2"))
        Dim tip As FlareTip = Add(New FlareTip("Tip"))
        ' P1 is drawn against its calculated flow: the loop beyond it is still reached.
        Connect("P1", t1, rv1).ResObj.MassFlow.InternalValue = -1
        ' P2 and P3 both run from T1 to T2, making the loop.
        Connect("P2", t1, t2)
        Connect("P3", t1, t2)
        Connect("P4", t2, tip)
        ' No analysis is run beforehand here, so isLooped must find the loop on its own.
        Assert.True(New TopologyAnalysis().isLooped(Me.m_Scen))
    End Sub

    <Fact>
    Public Sub Topology_IgnoredSourceHasNoPathAndItsBranchIsLeftOut()
        Dim rv1 As ReliefValve = Add(New ReliefValve("RV1"))
        Dim rv2 As ReliefValve = Add(New ReliefValve("RV2"))
        Dim t1 As Tee = Add(New Tee("T1"))
        Dim tip As FlareTip = Add(New FlareTip("Tip"))
        Connect("P1", rv1, t1)
        Connect("P2", t1, tip)
        ' RV2's outlet forms a loop; with RV2 off in the scenario the network is not looped.
        Dim t2 As Tee = Add(New Tee("T2"))
        Connect("P3", rv2, t2)
        Connect("P4", t2, t1)
        Connect("P5", t2, t1)
        ' Ignored is set on the scenario's source data, not on the valve itself.
        Me.m_Scen.GetSourceData(rv2.UID).Ignored = True
        Dim topo As New TopologyAnalysis
        Assert.False(topo.isLooped(Me.m_Scen))
        ' The ignored source gets an empty flow path, and the loop behind it does not count.
        Assert.Empty(Me.m_Scen.GetSourceData(rv2.UID).FlowPath)
        Assert.Equal("RV1,P1,T1,P2,Tip", Names(rv1.SrcData))
    End Sub
#End Region

End Class
