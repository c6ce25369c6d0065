Imports System.Data
Imports System.Globalization
Imports FlarenetFramework.Common

Namespace FlarenetFramework

    ''' <summary>
    ''' Input tables of the editable grids: sources, dynamic sources, pipes, nodes and scenarios.
    ''' Each column's DataKey is the model property path the grid writes through SetPropertyValue.
    ''' </summary>
    Partial Public Class RetrieveData

#Region "Column layouts"

        ''' <summary>
        ''' Sources grid (raw name, DataKey, UnitType, ColumnType). The grid reads by position: 2, 3 and
        ''' 29-38 read-only, 4 Ignore, 6 inlet temperature as text with its sign, 10-14 and 17 control-valve
        ''' coefficients, 15-16 orifice area and code, 21-26 tail-pipe material … use pipe class.
        ''' </summary>
        Private Shared ReadOnly SourceColumns(,) As String = {
            {"Name", "Name", "", ""}, {"MassFlow", "SrcData.MassFlow", "MassFlow", "2"},
            {"Type", "", "", ""}, {"Downstream", "", "", ""}, {"Ignore", "Ignore", "", ""},
            {"MolWt", "SrcData.MolWt", "", "2"}, {"InletTemp", "SrcData.InletTemp", "Temperature", "2"},
            {"TempCalc", "SrcData.TempCalc", "Temperature", "2"}, {"InletPressure", "SrcData.InletPressure", "Pressure", "2"},
            {"PresAllow", "SrcData.PresAllow", "Pressure", "2"}, {"FL", "SrcData.FL", "", "2"},
            {"FF", "SrcData.FF", "", "2"}, {"FP", "SrcData.FP", "", "2"}, {"U", "SrcData.U", "", "2"},
            {"C1", "SrcData.C1", "", "2"}, {"OrificeArea", "SrcData.OrificeArea", "OrificeArea", "2"},
            {"OrificeCode", "SrcData.OrificeCode", "", ""}, {"PO", "SrcData.PO", "", "2"},
            {"TailPipeLength", "SrcData.TailPipeLength", "Length", "2"}, {"TailPipeElevation", "SrcData.TailPipeElevation", "Length", "2"},
            {"TailPipeFittingsLoss", "SrcData.TailPipeFittingsLoss", "", "2"}, {"Material", "SrcData.Material", "", ""},
            {"Roughness", "SrcData.Roughness", "SmallLength", "2"}, {"NominalDiameter", "SrcData.NominalDiameter", "", ""},
            {"Schedule", "SrcData.Schedule", "", ""}, {"InternalDiameter", "SrcData.InternalDiameter", "SmallLength", "2"},
            {"UsePipeClass", "SrcData.UsePipeClass", "", ""}, {"ValveCount", "SrcData.ValveCount", "", "1"},
            {"RatedMassFlow", "SrcData.RatedMassFlow", "MassFlow", "2"}, {"PressureDrop", "", "PressureDrop", "2"},
            {"CpCv", "SrcData.CpCv", "", "2"}, {"PresCalc", "SrcData.PresCalc", "Pressure", "2"},
            {"OutletPressure", "OutletPressure", "Pressure", "2"}, {"OutletTemperature", "OutletTemperature", "Temperature", "2"},
            {"MachNo", "MachNo", "", "2"}, {"Velocity", "Velocity", "Velocity", "2"}, {"RhoV2", "RhoV2", "RhoV2", "2"},
            {"Noise", "Noise", "Noise", "2"}, {"BackPressureMargin", "BackPressureMargin", "PressureDrop", "2"}}

        ''' <summary>Sources-grid columns that only a control valve uses, and those only other sources use.</summary>
        Private Shared ReadOnly ControlValveColumns() As Integer = {10, 11, 12, 13, 14, 17}
        Private Shared ReadOnly OrificeColumns() As Integer = {15, 16}

        ''' <summary>
        ''' Pipes grid (raw name, DataKey = Pipe property, UnitType, ColumnType): 2-3 the connected nodes,
        ''' 4 Ignore, 8 material, 9-14 roughness … wall thickness, 15 use pipe class, 25 outlet temperature
        ''' specification, 26 duty.
        ''' </summary>
        Private Shared ReadOnly PipeColumns(,) As String = {
            {"Name", "Name", "", ""}, {"Length", "Length", "Length", "2"}, {"Upstream", "", "", ""},
            {"Downstream", "", "", ""}, {"Ignore", "Ignore", "", ""}, {"Elevation", "Elevation", "Length", "2"},
            {"LengthMultiplier", "LengthMultiplier", "", "2"}, {"FittingsLoss", "FittingsLoss", "", "2"},
            {"Material", "Material", "", ""}, {"Roughness", "Roughness", "SmallLength", "2"},
            {"ThermalConductivity", "ThermalConductivity", "ThermalConductivity", "2"}, {"NominalDiameter", "NominalDiameter", "", ""},
            {"Schedule", "Schedule", "", ""}, {"InternalDiameter", "InternalDiameter", "SmallLength", "2"},
            {"WallThickness", "WallThickness", "SmallLength", "2"}, {"UsePipeClass", "UsePipeClass", "", ""},
            {"InsulationThickness", "InsulationThickness", "SmallLength", "2"}, {"InsulationConductivity", "InsulationConductivity", "ThermalConductivity", "2"},
            {"AmbientTemperature", "AmbientTemperature", "Temperature", "2"}, {"WindVelocity", "WindVelocity", "Velocity", "2"},
            {"MachNoLimit", "MachNoLimit", "", "2"}, {"RhoV2Limit", "RhoV2Limit", "RhoV2", "2"},
            {"VapourVelocityLimit", "VapourVelocityLimit", "Velocity", "2"}, {"LiquidVelocityLimit", "LiquidVelocityLimit", "Velocity", "2"},
            {"NoiseLimit", "NoiseLimit", "Noise", "2"}, {"OutletTemperatureSpecification", "OutletTemperatureSpecification", "Temperature", "2"},
            {"Duty", "Duty", "Energy", "2"}}

#End Region

#Region "Sources"

        ''' <summary>
        ''' One row per source of the open case; schema only with no case.
        ''' </summary>
        Public Function GetNullableSourceDataTable() As DataTable
            Dim table As DataTable = NewKeyedTable("Sources", SourceColumns)
            For Each source As SourceBase In Me.UnitOps(Of SourceBase)()
                AddUnitOpRow(table, source, Me.SourceRow(source))
            Next
            Return table
        End Function

        ''' <summary>
        ''' The sources-grid row of one source, same columns as GetNullableSourceDataTable.
        ''' </summary>
        Public Function GetSourceDataTable(ByVal uo As UnitOperationBase) As DataTable
            Dim table As DataTable = NewKeyedTable("Sources", SourceColumns)
            AddUnitOpRow(table, uo, Me.SourceRow(CType(uo, SourceBase)))
            Return table
        End Function

        Private Function SourceRow(ByVal source As SourceBase) As Object()
            Dim values() As Object = KeyedValues(source, SourceColumns)
            Dim data As SourceData = source.SrcData
            Dim result As Result = source.ResObj
            Dim blank() As Integer = If(TypeOf source Is ControlValve, OrificeColumns, ControlValveColumns)
            For Each index As Integer In blank
                values(index) = DBNull.Value
            Next
            values(2) = source.GetType().Name
            values(3) = Me.ConnectedPipeNames(source, ConnectionPosition.From)
            values(6) = InletTempText(data)
            values(21) = MaterialText(data.Material)
            If FlarenetApplication.Instance.GetPreferences().ShowTotalPressure = en_PresDropType.STATIC_PRES_DROP Then
                values(29) = Number(Difference(result.PresStatic(0), result.PresStatic(1)))
            Else
                values(29) = Number(Difference(result.PresTotal(0), result.PresTotal(1)))
            End If
            values(32) = Number(result.PresStatic(1))
            values(33) = Number(result.Temperature(1))
            values(34) = Number(result.MachNo(0))
            values(35) = Number(result.VelVap(0))
            values(36) = Number(result.RhoV2(0))
            values(37) = Number(result.Noise)
            values(38) = Number(Difference(data.PresAllow, data.PresCalc))
            Return values
        End Function

        ''' <summary>
        ''' Inlet temperature as the grid shows it after an edit: formatted, with " (+)" or " (-)" for a
        ''' temperature rise or fall across the nozzle.
        ''' </summary>
        Private Shared Function InletTempText(ByVal data As SourceData) As Object
            If Not data.InletTemp.IsSet Then Return DBNull.Value
            Dim text As String = data.InletTemp.Value.ToString(XmlUtility.GetFormat("SourceData", "InletTemp"), CultureInfo.CurrentCulture)
            Select Case data.InletTempSpec
                Case en_TemperatureSpec.NOZZLE_UP
                    text &= " (+)"
                Case en_TemperatureSpec.NOZZLE_DOWN
                    text &= " (-)"
            End Select
            Return text
        End Function

#End Region

#Region "Dynamic sources"

        ''' <summary>
        ''' Dynamic boundary of every source: Name, ValveCount (Integer), BoundaryType (MassFlow, Pressure
        ''' or Tank), MassFlowRate, CurrentPressure, CurrentTemperature (Double), Type. "PropertyName" is the path
        ''' the grid writes; schema only with no case.
        ''' </summary>
        Public Function GetNullableDynamicSourceDataTable() As DataTable
            Dim table As DataTable = NewUnitOpTable("DynamicSources")
            Dim paths() As String = {"", "SrcData.ValveCount", "DynamicBoundary.BoundaryType", "DynamicBoundary.MassFlowRate",
                                     "DynamicBoundary.CurrentPressure", "DynamicBoundary.CurrentTemperature", ""}
            Dim units() As String = {"", "", "", "MassFlow", "Pressure", "Temperature", ""}
            Dim names() As String = {"Name", "ValveCount", "BoundaryType", "MassFlowRate", "CurrentPressure", "CurrentTemperature", "Type"}
            Dim types() As Type = {GetType(Object), GetType(Integer), GetType(Object), GetType(Double), GetType(Double), GetType(Double), GetType(Object)}
            For i As Integer = 0 To names.Length - 1
                Dim column As DataColumn = AddColumn(table, names(i), types(i), units(i))
                If paths(i).Length > 0 Then column.ExtendedProperties("PropertyName") = paths(i)
            Next
            For Each source As SourceBase In Me.UnitOps(Of SourceBase)()
                Dim values() As Object = paths.Select(Function(p) If(p.Length = 0, DBNull.Value, CellValue(GetPathValue(source, p)))).ToArray()
                values(0) = source.Name
                values(6) = source.GetType().Name
                AddUnitOpRow(table, source, values)
            Next
            Return table
        End Function

#End Region

#Region "Pipes"

        ''' <summary>
        ''' One row per pipe of the open case; schema only with no case. Pipes of GAS_MATERIAL are left out:
        ''' the grid only handles carbon and stainless steel.
        ''' </summary>
        Public Function GetNullablePipeDataTable() As DataTable
            Dim table As DataTable = NewKeyedTable("Pipes", PipeColumns)
            For Each pipe As Pipe In Me.UnitOps(Of Pipe)()
                If pipe.Material = en_Material.GAS_MATERIAL Then Continue For
                Dim values() As Object = KeyedValues(pipe, PipeColumns)
                values(2) = NodeName(pipe, ConnectionPosition.From)
                values(3) = NodeName(pipe, ConnectionPosition.To)
                values(8) = MaterialText(pipe.Material)
                AddUnitOpRow(table, pipe, values)
            Next
            Return table
        End Function

        ''' <summary>
        ''' Text of the material cell: the resource text of the steel ("Carbon Steel" is what the pipe grid
        ''' compares with when it checks a size), which the grids' GetMaterial also accepts.
        ''' </summary>
        Private Shared Function MaterialText(ByVal material As en_Material) As String
            Select Case material
                Case en_Material.CarbonSteel
                    Return FnetResources.Resources.Material_Carbon_Steel
                Case en_Material.StainlessSteel
                    Return FnetResources.Resources.Material_Stainless_Steel
            End Select
            Return EnumToString(material)
        End Function

        Private Shared Function NodeName(ByVal pipe As Pipe, ByVal position As ConnectionPosition) As Object
            Dim node As UnitOperationBase = pipe.GetConnectionObjectByPosition(position)
            Return If(node Is Nothing, DBNull.Value, CObj(node.Name))
        End Function

        ''' <summary>
        ''' Names of the pipes whose given end is connected to the node, comma separated.
        ''' </summary>
        Private Function ConnectedPipeNames(ByVal node As UnitOperationBase, ByVal pipeEnd As ConnectionPosition) As String
            Return String.Join(", ", Me.UnitOps(Of Pipe)().Where(Function(p) p.GetConnectionObjectByPosition(pipeEnd) Is node).Select(Function(p) p.Name))
        End Function

#End Region

#Region "Nodes"

        ''' <summary>
        ''' Every unit operation other than a pipe: Name, Type, Ignore, Inlets (pipes ending at the node),
        ''' Outlets (pipes starting at it), Pressure; schema only with no case.
        ''' </summary>
        Public Function GetNullableNodeDataTable() As DataTable
            Dim table As DataTable = NewUnitOpTable("Nodes")
            AddColumn(table, "Name", GetType(String))
            AddColumn(table, "Type", GetType(String))
            AddColumn(table, "Ignore", GetType(String), Nothing, "Ignore")
            AddColumn(table, "Inlets", GetType(String))
            AddColumn(table, "Outlets", GetType(String))
            AddColumn(table, "Pressure", GetType(Double), "Pressure")
            For Each node As UnitOperationBase In Me.UnitOps(Of UnitOperationBase)().Where(Function(u) Not TypeOf u Is Pipe)
                AddUnitOpRow(table, node, {node.Name, node.GetType().Name, CellValue(node.Ignore),
                                           Me.ConnectedPipeNames(node, ConnectionPosition.To), Me.ConnectedPipeNames(node, ConnectionPosition.From),
                                           Number(NodePressure(node))})
            Next
            Return table
        End Function

        ''' <summary>
        ''' Pressure at a node: a source's calculated back pressure, else the static pressure at the node's
        ''' inlet, or at its outlet when only that is known (e.g. a flare tip's exit).
        ''' </summary>
        Private Shared Function NodePressure(ByVal node As UnitOperationBase) As DoubleSimVar
            If TypeOf node Is SourceBase Then Return CType(node, SourceBase).SrcData.PresCalc
            Return If(node.ResObj.PresStatic(0).IsSet, node.ResObj.PresStatic(0), node.ResObj.PresStatic(1))
        End Function

#End Region

#Region "Scenarios"

        ''' <summary>
        ''' One row per scenario ("Scens" keyed by row): name, Description, NumberofActiveSources, per flare
        ''' tip the total mass flow and the standard volume flow reaching it, per source a check column
        ''' (checked = source off in the scenario). Schema with no case.
        ''' </summary>
        Public Function GetNullableViewScenarioDataTable() As DataTable
            Dim table As New DataTable("Scenarios")
            Dim scens As New Dictionary(Of Integer, Scenario)
            table.ExtendedProperties("Scens") = scens
            AddColumn(table, "name", GetType(String), Nothing, FnetResources.Resources.Column_name)
            AddColumn(table, "Description", GetType(String), Nothing, "Description")
            AddColumn(table, "NumberofActiveSources", GetType(Integer))
            Dim tips As List(Of FlareTip) = Me.UnitOps(Of FlareTip)()
            For Each tip As FlareTip In tips
                AddColumn(table, String.Format(FnetResources.Resources.Column_TotalFlowrate, tip.Name), GetType(Double), "MassFlow")
                AddColumn(table, String.Format(FnetResources.Resources.Column_VolumeFlow, tip.Name), GetType(Double), "VolumeFlow")
            Next
            Dim sources As List(Of SourceBase) = Me.UnitOps(Of SourceBase)()
            For Each source As SourceBase In sources
                AddColumn(table, source.Name, GetType(Boolean), Nothing, "Source")
            Next
            If Me.OpenCase Is Nothing Then Return table

            For Each scen As Scenario In Me.OpenCase.ScenManager.Scenarios
                Dim values As New List(Of Object) From {scen.Name, scen.Description, scen.SourceData.Count(Function(d) Not d.Ignored)}
                For Each tip As FlareTip In tips
                    values.AddRange(Me.TipFlows(scen, tip))
                Next
                For Each source As SourceBase In sources
                    Dim data As SourceData = scen.GetSourceData(source.UID)
                    values.Add(data Is Nothing OrElse data.Ignored)
                Next
                scens.Add(table.Rows.Count, scen)
                table.Rows.Add(values.ToArray())
            Next
            Return table
        End Function

        ''' <summary>
        ''' Mass flow and standard volume flow (ideal gas at 15 °C and 1 atm, 23.645 m3/kgmole) of the
        ''' sources whose flow path ends at the tip in the scenario; DBNull when no flow path is known.
        ''' </summary>
        Private Function TipFlows(ByVal scen As Scenario, ByVal tip As FlareTip) As Object()
            Dim active As List(Of SourceData) = scen.SourceData.Where(Function(d) Not d.Ignored).ToList()
            If Not active.Any(Function(d) d.FlowPath.Count > 0) Then Return {DBNull.Value, DBNull.Value}
            Dim massFlow As Double = 0
            Dim volumeFlow As Double = 0
            For Each data As SourceData In active.Where(Function(d) d.FlowPath.Count > 0 AndAlso d.FlowPath.Values.Last() Is tip AndAlso d.MassFlow.IsSet)
                massFlow += data.MassFlow.InternalValue
                If data.MolWt.IsSet AndAlso data.MolWt.InternalValue > 0 Then
                    volumeFlow += data.MassFlow.InternalValue / data.MolWt.InternalValue * 23.645
                End If
            Next
            Dim units As en_Units = Me.OpenCase.GetCurrentUnit()
            Return {UnitConversion.GetValueFromInternalToCurrent(massFlow, en_UnitEnum.MASS_FLOW, units),
                    UnitConversion.GetValueFromInternalToCurrent(volumeFlow, en_UnitEnum.VOLUME_FLOW, units)}
        End Function

#End Region

#Region "Keyed tables"

        ''' <summary>
        ''' A unit-operation table with one Object column per layout row and its extended properties.
        ''' </summary>
        Private Shared Function NewKeyedTable(ByVal name As String, ByVal layout(,) As String) As DataTable
            Dim table As DataTable = NewUnitOpTable(name)
            For i As Integer = 0 To layout.GetLength(0) - 1
                Dim columnType As Integer = If(layout(i, 3).Length > 0, CInt(layout(i, 3)), 0)
                AddColumn(table, layout(i, 0), GetType(Object), layout(i, 2), layout(i, 1), columnType)
            Next
            Return table
        End Function

        ''' <summary>
        ''' Cell values read along each layout row's DataKey from the unit operation; DBNull for keys that
        ''' name no property.
        ''' </summary>
        Private Shared Function KeyedValues(ByVal uo As UnitOperationBase, ByVal layout(,) As String) As Object()
            Dim values(layout.GetLength(0) - 1) As Object
            For i As Integer = 0 To values.Length - 1
                values(i) = If(layout(i, 1).Length = 0, DBNull.Value, CellValue(GetPathValue(uo, layout(i, 1))))
            Next
            Return values
        End Function

#End Region

    End Class

End Namespace
