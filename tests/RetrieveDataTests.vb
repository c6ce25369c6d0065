Imports System.Data
Imports FlarenetFramework
Imports FlarenetFramework.Common
Imports Xunit

' Test classes open their cases on the one application object, so they must not run in parallel.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The grid tables of RetrieveData, by family, on a small case opened on the application object.
''' </summary>
Public Class RetrieveDataTests
    Implements IDisposable

    Private ReadOnly m_Case As New NetworkCase
    Private ReadOnly m_Source As ReliefValve
    Private ReadOnly m_Pipe As Pipe
    Private ReadOnly m_Tip As FlareTip

    ''' <summary>
    ''' Relief valve PSV1 → pipe P1 → flare tip Tip1, one scenario, metric units.
    ''' </summary>
    Public Sub New()
        ' Metric, so the 0.3 m diameter reads 300 in the pipe table.
        m_Case.SetCurrentUnit(en_Units.Metric)
        m_Source = m_Case.AddUnitOperation(New ReliefValve("PSV1"))
        m_Tip = m_Case.AddUnitOperation(New FlareTip("Tip1"))
        m_Pipe = m_Case.AddUnitOperation(New Pipe("P1"))
        ' Both end nodes exist before the pipe is connected.
        m_Pipe.Connect(m_Source, m_Tip)
        m_Pipe.InternalDiameter.InternalValue = 0.3
        m_Case.AddScenario("Base")
        ' Opened last, after the case is built, so that RetrieveData reads this case.
        FlarenetApplication.Instance.OpenCase(m_Case)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the case keeps it from leaking into the next test class on the shared
        ' application.
        FlarenetApplication.Instance.OpenCase(Nothing)
    End Sub

    <Fact>
    Public Sub InputTables_RowPerUnitOp_DataKeysWriteTheModel_ValuesInCurrentUnits()
        ' A pipe with the gas material is added only to show it is left out of the pipe table.
        m_Case.AddUnitOperation(New Pipe("GasLine")).Material = en_Material.GAS_MATERIAL
        Dim pipes As DataTable = New RetrieveData().GetNullablePipeDataTable()

        Assert.Equal(1, pipes.Rows.Count)
        ' "UOs" maps each row index to the model object the row shows.
        Dim uos = CType(pipes.ExtendedProperties("UOs"), Dictionary(Of Integer, UnitOperationBase))
        Assert.Same(m_Pipe, uos(0))
        Assert.Equal(300.0, CDbl(pipes.Rows(0)(13)), 6)
        Assert.Equal("PSV1", pipes.Rows(0)(2))
        ' Column 2 holds the From node's name, and column 4 a flag given as text.
        Assert.Equal("False", pipes.Rows(0)(4))

        ' A column's DataKey names the model property. "250" is stored as an internal value (m),
        ' so in Imperial column 1 reads 250 × 3.28084 ≈ 820.21, and the diameter 0.3 m / 0.0254 ≈
        ' 11.811.
        m_Pipe.SetPropertyValue(CStr(pipes.Columns(1).ExtendedProperties("DataKey")), "250")
        m_Pipe.SetPropertyValue(CStr(pipes.Columns(15).ExtendedProperties("DataKey")), "Yes")
        ' Units are applied when a table is built, so a new RetrieveData call is needed to see the
        ' change.
        m_Case.SetCurrentUnit(en_Units.Imperial)
        Dim row As DataRow = New RetrieveData().GetNullablePipeDataTable().Rows(0)
        Assert.Equal(250 * 3.28084, CDbl(row(1)), 3)
        Assert.Equal(11.811, CDbl(row(13)), 3)
        Assert.Equal("Yes", row(15))

        m_Source.SrcData.InletTemp.InternalValue = 308.15
        m_Source.SrcData.InletTempSpec = en_TemperatureSpec.NOZZLE_UP
        Dim sources As DataTable = New RetrieveData().GetSourceDataTable(m_Source)
        Assert.True(sources.Columns.Count >= 38)
        ' With the NOZZLE_UP spec, the inlet temperature's cell ends in " (+)".
        Assert.EndsWith(" (+)", CStr(sources.Rows(0)(6)))
        Assert.Equal("P1", sources.Rows(0)(3))
        ' Column 3 shows the outlet pipe, and column 10 is expected to be empty (DBNull) for this
        ' source.
        Assert.Equal(DBNull.Value, sources.Rows(0)(10))
    End Sub

    <Fact>
    Public Sub DynamicSourceTable_ClearedCellsShowBlank()
        ' −32767 is written through SetPropertyValue to an Integer, a Double and an enum property;
        ' the typed columns must show DBNull, not the marker.
        m_Source.SetPropertyValue("SrcData.ValveCount", -32767)
        m_Source.SetPropertyValue("DynamicBoundary.MassFlowRate", -32767)
        m_Source.SetPropertyValue("DynamicBoundary.BoundaryType", -32767)
        Dim row As DataRow = New RetrieveData().GetNullableDynamicSourceDataTable().Rows(0)
        Assert.Equal({GetType(Integer), GetType(Double)}, {row.Table.Columns(1).DataType, row.Table.Columns(3).DataType})
        Assert.Equal(DBNull.Value, row(1))
        Assert.Equal(DBNull.Value, row(2))
        Assert.Equal(DBNull.Value, row(3))
    End Sub

    <Fact>
    Public Sub ResultTable_ShowsCalculatedValuesAsText()
        ' End static pressures of 2 and 1.5 bar give upstream 2.0 and a drop of 2.0 − 1.5 = 0.5.
        ' The mass flow was never set and shows "". PSV1's calculated 300000 Pa reads 3.0 bar
        ' after the topology is analysed.
        m_Pipe.ResObj.PresStatic(0).InternalValue = 200000
        m_Pipe.ResObj.PresStatic(1).InternalValue = 150000
        m_Pipe.ResObj.FlowRegime = "Slug"
        m_Source.SrcData.PresCalc.InternalValue = 300000
        Call New NetworkSolver.TopologyAnalysis().AnalyzeNetworkForSingleScenario(m_Case.CurrentScenario)
        Dim table As DataTable = New RetrieveData().GetFormatedResultDataTable()

        Assert.Same(m_Pipe, CType(table.ExtendedProperties("UOs"), Dictionary(Of Integer, UnitOperationBase))(0))
        Assert.Equal(2.0, CDbl(table.Rows(0)("UpstreamPressure")), 6)
        Assert.Equal(0.5, CDbl(table.Rows(0)("PressureDrop")), 6)
        Assert.Equal("", table.Rows(0)("MassFlow"))
        Assert.Equal("Slug", table.Rows(0)(27))
        Assert.Equal(3.0, CDbl(table.Rows(0)("SourcePres")), 6)
        ' The DataType extended property marks the velocity-limit columns: Property1 on upstream
        ' columns, Property2 on downstream ones, and also on the KO drum table.
        Assert.Equal("Property1", table.Columns("UpstreamMachNo").ExtendedProperties("DataType"))
        ' The velocity limits are marked by end, whatever language the headers are shown in.
        Assert.Equal("Property2", table.Columns("DownstreamLiquidVelocity").ExtendedProperties("DataType"))
        Assert.Equal("Property1", New RetrieveData().GetResultDataforKODrums().Columns("UpstreamVapourVelocity").ExtendedProperties("DataType"))
    End Sub

    <Fact>
    Public Sub SourceSummary_ShowsTheSourceResultsReadOnly()
        ' Allowed 4 bar minus calculated 3 bar gives a margin of 1.0 bar in Metric.
        m_Source.SrcData.PresAllow.InternalValue = 400000
        m_Source.SrcData.PresCalc.InternalValue = 300000
        Dim table As DataTable = New RetrieveData().GetSourceSummaryTable()

        Assert.Equal("PSV1", table.Rows(0)("Name"))
        Assert.Equal(1.0, CDbl(table.Rows(0)("BackPressureMargin")), 6)
        Assert.All(table.Columns.Cast(Of DataColumn), Sub(c) Assert.True(c.ReadOnly))
    End Sub

    <Fact>
    Public Sub ScenarioTable_CountsActiveSourcesAndSumsFlowToEachTip()
        ' 10 kg/s reads 36000 in column 3. Column 4 is expected as mass flow ÷ molecular weight ×
        ' 23.645 × 3600 = 10/20 × 23.645 × 3600 = 42561.
        m_Source.SrcData.MassFlow.InternalValue = 10
        m_Source.SrcData.MolWt.InternalValue = 20
        ' CV1 is added with no pipe and ignored, so only PSV1 counts as active (column 2 = 1).
        ' Each source gets its own column, whose DataKey is "Source".
        m_Case.AddUnitOperation(New ControlValve("CV1")).SrcData.Ignored = True
        Call New NetworkSolver.TopologyAnalysis().AnalyzeNetworkForSingleScenario(m_Case.CurrentScenario)
        Dim table As DataTable = New RetrieveData().GetNullableViewScenarioDataTable()

        Assert.Same(m_Case.CurrentScenario, CType(table.ExtendedProperties("Scens"), Dictionary(Of Integer, Scenario))(0))
        Assert.Equal(1, CInt(table.Rows(0)(2)))
        Assert.Equal(36000.0, CDbl(table.Rows(0)(3)), 6)
        Assert.Equal(10 / 20 * 23.645 * 3600, CDbl(table.Rows(0)(4)), 6)
        Assert.Equal(True, table.Rows(0)("CV1"))
        Assert.Equal("Source", table.Columns("PSV1").ExtendedProperties("DataKey"))
        Dim summary As DataTable = New RetrieveData().GetScenarioSummaryTable("CV1")
        ' Row 4 of a source's summary shows Yes or No for that source in each scenario: Yes for
        ' the ignored CV1, No for PSV1.
        Assert.Equal("Yes", summary.Rows(4)("Base"))
        Assert.Equal("No", New RetrieveData().GetScenarioSummaryTable("PSV1").Rows(4)(1))
    End Sub

    <Fact>
    Public Sub NoCase_GivesSchemaOnly()
        ' With no case open, every table keeps its columns and extended properties but has no
        ' rows, and the scenario summary gives Nothing.
        FlarenetApplication.Instance.OpenCase(Nothing)
        Dim retriever As New RetrieveData()

        Dim sources As DataTable = retriever.GetNullableSourceDataTable()
        Assert.Equal(0, sources.Rows.Count)
        Assert.True(sources.Columns.Count >= 38)
        Assert.Empty(CType(sources.ExtendedProperties("UOs"), Dictionary(Of Integer, UnitOperationBase)))
        Assert.Equal("Ignore", sources.Columns(4).ExtendedProperties("DataKey"))
        Assert.Equal(27, retriever.GetNullablePipeDataTable().Columns.Count)
        Assert.Equal(28, retriever.GetFormatedResultDataTable().Columns.Count)
        Assert.Equal(0, retriever.GetNullableViewScenarioDataTable().Rows.Count)
        Assert.Empty(retriever.GetAllSourceNames())
        Assert.Null(retriever.GetScenarioSummaryTable(String.Empty))
        Assert.Equal(5, retriever.GetMessageDataSet().Tables.Count)
        Assert.Equal("bar", XmlUtility.GetUnitString("Pressure"))
    End Sub

    <Fact>
    Public Sub DetailedTables_HoldFVLTriplesPerSegment()
        ' Molecular weights of 16 and 18, used for the mass fractions below.
        m_Case.Components.Add(New CaseComponent("Methane", 16))
        m_Case.Components.Add(New CaseComponent("Water", 18))
        Dim result As New PipeDetailedResult()
        ' Two segments at 50 m and 100 m, each with a 0.1 holdup, phase 0 viscosity of 0.001 Pa·s
        ' and phase 2 split half methane, half water by moles.
        For i As Integer = 0 To 1
            Dim segment As New PipeSegmentResult()
            segment.Distance.InternalValue = 50 * (i + 1)
            segment.Pressure.InternalValue = 200000 - 10000 * i
            segment.HoldUp.InternalValue = 0.1
            segment.Phases(0).Viscosity.InternalValue = 0.001
            segment.Phases(2).MoleFractions("Methane") = 0.5
            segment.Phases(2).MoleFractions("Water") = 0.5
            result.Segments.Add(segment)
        Next
        m_Pipe.DetailedResObj = result
        Dim retriever As New RetrieveData()

        Dim table As DataTable = retriever.GetDetailedResultTable(m_Pipe)
        ' Three rows per segment; only the first row of each set carries the segment number in
        ' column 0.
        Assert.Equal(6, table.Rows.Count)
        Assert.Equal({"1", Nothing, Nothing, "2", Nothing, Nothing}, table.Rows.Cast(Of DataRow).Select(Function(r) TryCast(r(0), String)))
        Assert.Equal(100.0, CDbl(table.Rows(5)(1)))
        ' The holdup sits in column 8 on one row of the set and in column 3 on another, so the
        ' same value shows in a different column depending on the row.
        Assert.Equal(0.1, CDbl(table.Rows(5)(8)), 6)
        Assert.Equal(DBNull.Value, table.Rows(3)(8))
        Assert.Equal(0.1, CDbl(table.Rows(3)(3)), 6)

        Dim properties As DataTable = retriever.GetDetailedPropertiesDataTable(m_Pipe)
        ' From the fourth column on, names start with "Property_", and UnitType names the unit, so
        ' 0.001 Pa·s reads 1.0 cP.
        Assert.Equal(13, properties.Columns.Count)
        Assert.All(properties.Columns.Cast(Of DataColumn).Skip(3), Sub(c) Assert.StartsWith("Property_", c.ColumnName))
        Assert.Equal("cP", XmlUtility.GetUnitString(CStr(properties.Columns("Property_Viscosity").ExtendedProperties("UnitType"))))
        Assert.Equal(1.0, CDbl(properties.Rows(0)("Property_Viscosity")), 6)

        Dim mass As DataTable = retriever.GetDetailedCompositions(True, m_Pipe)
        ' Equal moles give a water mass fraction of 18/(16+18) = 18/34 ≈ 0.529 on phase 2's row;
        ' row 0 had no fractions set and shows DBNull.
        Assert.Equal(18 / 34, CDbl(mass.Rows(2)("Water")), 6)
        Assert.Equal(DBNull.Value, mass.Rows(0)("Water"))
    End Sub

End Class
