Imports System.Data
Imports System.Globalization
Imports FlarenetFramework.Common

Namespace FlarenetFramework

    ''' <summary>
    ''' Result tables: pipe results overview, source summary, KO drums, scenario summary of a source and
    ''' the calculation messages.
    ''' </summary>
    Partial Public Class RetrieveData

        ''' <summary>
        ''' Pipe results overview (raw name, UnitType, DataKey of the highlighted limit, DataType end).
        ''' Values are formatted texts; column 27 (flow regime) is the only non-numeric one.
        ''' </summary>
        Private Shared ReadOnly ResultColumns(,) As String = {
            {"Name", "", "", ""}, {"MassFlow", "MassFlow", "", ""}, {"MolarFlow", "MolarFlow", "", ""},
            {"UpstreamPressure", "Pressure", "", ""}, {"DownstreamPressure", "Pressure", "", ""},
            {"PressureDrop", "PressureDrop", "", ""}, {"UpstreamTotalPressure", "Pressure", "", ""},
            {"DownstreamTotalPressure", "Pressure", "", ""}, {"UpstreamTemperature", "Temperature", "Temperature", "Property1"},
            {"DownstreamTemperature", "Temperature", "Temperature", "Property2"}, {"UpstreamMachNo", "", "MachNo", "Property1"},
            {"DownstreamMachNo", "", "MachNo", "Property2"}, {"UpstreamVapourVelocity", "Velocity", "Velocity", "Property1"},
            {"DownstreamVapourVelocity", "Velocity", "Velocity", "Property2"}, {"UpstreamLiquidVelocity", "Velocity", "Velocity", "Property1"},
            {"DownstreamLiquidVelocity", "Velocity", "Velocity", "Property2"}, {"UpstreamRhoV2", "RhoV2", "RhoV2", "Property1"},
            {"DownstreamRhoV2", "RhoV2", "RhoV2", "Property2"}, {"Noise", "Noise", "Noise", ""}, {"SPL", "Noise", "SPL", ""},
            {"Length", "Length", "", ""}, {"Elevation", "Length", "", ""}, {"InternalDiameter", "SmallLength", "", ""},
            {"SourcePres", "Pressure", "SourcePres", ""}, {"Duty", "Energy", "", ""}, {"WallThickness", "SmallLength", "", ""},
            {"Roughness", "SmallLength", "", ""}, {"FlowRegime", "", "FlowRegime", ""}}

#Region "Pipe results"

        ''' <summary>
        ''' One row per pipe ("UOs" holds the pipes) with its results as texts ("" = no value); schema
        ''' only with no case.
        ''' </summary>
        Public Function GetFormatedResultDataTable() As DataTable
            Dim table As DataTable = NewUnitOpTable("PipeResults")
            For i As Integer = 0 To ResultColumns.GetLength(0) - 1
                AddColumn(table, ResultColumns(i, 0), GetType(String), ResultColumns(i, 1), NullIfEmpty(ResultColumns(i, 2)), 0, ResultColumns(i, 3))
            Next
            For Each pipe As Pipe In Me.UnitOps(Of Pipe)()
                Dim r As Result = pipe.ResObj
                Dim quantities() As Object = {Nothing, r.MassFlow, r.MolarFlow, r.PresStatic(0), r.PresStatic(1),
                    Difference(r.PresStatic(0), r.PresStatic(1)), r.PresTotal(0), r.PresTotal(1), r.Temperature(0), r.Temperature(1),
                    r.MachNo(0), r.MachNo(1), r.VelVap(0), r.VelVap(1), r.VelLiq(0), r.VelLiq(1), r.RhoV2(0), r.RhoV2(1),
                    r.Noise, r.SoundPowerLevel, pipe.Length, pipe.Elevation, pipe.InternalDiameter, Me.MaxSourcePressure(pipe),
                    pipe.Duty, pipe.WallThickness, pipe.Roughness}
                Dim values(ResultColumns.GetLength(0) - 1) As Object
                values(0) = pipe.Name
                For i As Integer = 1 To quantities.Length - 1
                    values(i) = NumberText(quantities(i), "Pipe", FormatKey(ResultColumns(i, 0), ResultColumns(i, 1), ResultColumns(i, 2)))
                Next
                values(27) = If(r.FlowRegime, String.Empty)
                AddUnitOpRow(table, pipe, values)
            Next
            Return table
        End Function

        ''' <summary>
        ''' Highest calculated back pressure of the sources whose flow path in the current scenario runs
        ''' through the pipe; the no-value sentinel when none does.
        ''' </summary>
        Private Function MaxSourcePressure(ByVal pipe As Pipe) As Double
            Dim pressures As IEnumerable(Of Double) = From s In Me.UnitOps(Of SourceBase)()
                                                      Where Not s.Ignore AndAlso s.SrcData.FlowPath.ContainsKey(pipe.UID) AndAlso s.SrcData.PresCalc.IsSet
                                                      Select s.SrcData.PresCalc.Value
            Return If(pressures.Any(), pressures.Max(), NoValue)
        End Function

        ''' <summary>
        ''' The column's own property key when it has a number format, else a key whose format suits a
        ''' quantity of the column's unit type (or limit key).
        ''' </summary>
        Private Shared Function FormatKey(ByVal name As String, ByVal unitType As String, ByVal dataKey As String) As String
            If XmlUtility.GetFormat("Pipe", name).Length > 0 Then Return name
            Select Case unitType
                Case "PressureDrop"
                    Return "StaticPresDrop"
                Case "SmallLength"
                    Return "InternalDiameter"
                Case "Energy"
                    Return "Duty"
                Case ""
                    Return dataKey
            End Select
            Return unitType
        End Function

        Private Shared Function NullIfEmpty(ByVal text As String) As String
            Return If(String.IsNullOrEmpty(text), Nothing, text)
        End Function

#End Region

#Region "Source summary and KO drums"

        ''' <summary>
        ''' One row per source with its data and results in the current scenario; read-only (results).
        ''' </summary>
        Public Function GetSourceSummaryTable() As DataTable
            Dim table As DataTable = NewUnitOpTable("SourceSummary")
            Dim names() As String = {"Name", "Type", "MassFlow", "MolWt", "TempCalc", "PresAllow", "PresCalc", "BackPressureMargin", "MachNo", "Velocity", "Noise"}
            Dim units() As String = {"", "", "MassFlow", "", "Temperature", "Pressure", "Pressure", "PressureDrop", "", "Velocity", "Noise"}
            For i As Integer = 0 To names.Length - 1
                AddColumn(table, names(i), If(i < 2, GetType(String), GetType(Double)), units(i)).ReadOnly = True
            Next
            For Each source As SourceBase In Me.UnitOps(Of SourceBase)()
                Dim data As SourceData = source.SrcData
                AddUnitOpRow(table, source, {source.Name, source.GetType().Name, Number(data.MassFlow), Number(data.MolWt),
                                             Number(data.TempCalc), Number(data.PresAllow), Number(data.PresCalc),
                                             Number(Difference(data.PresAllow, data.PresCalc)), Number(source.ResObj.MachNo(0)),
                                             Number(source.ResObj.VelVap(0)), Number(source.ResObj.Noise)})
            Next
            Return table
        End Function

        ''' <summary>
        ''' One row per knock-out drum with its inlet (0) and outlet (1) results; schema only with no case.
        ''' </summary>
        Public Function GetResultDataforKODrums() As DataTable
            Dim table As DataTable = NewUnitOpTable("KODrums")
            AddColumn(table, "Name", GetType(String))
            AddColumn(table, "InletPressure", GetType(Double), "Pressure")
            AddColumn(table, "OutletPressure", GetType(Double), "Pressure")
            AddColumn(table, "InletTemperature", GetType(Double), "Temperature", "Temperature", 0, "Property1")
            AddColumn(table, "OutletTemperature", GetType(Double), "Temperature", "Temperature", 0, "Property2")
            AddColumn(table, "MassFlow", GetType(Double), "MassFlow")
            AddColumn(table, "MolarFlow", GetType(Double), "MolarFlow")
            AddColumn(table, "UpstreamVapourVelocity", GetType(Double), "Velocity", "Velocity", 0, "Property1")
            AddColumn(table, "UpstreamLiquidVelocity", GetType(Double), "Velocity", "Velocity", 0, "Property1")
            For Each drum As KODrum In Me.UnitOps(Of KODrum)()
                Dim r As Result = drum.ResObj
                AddUnitOpRow(table, drum, {drum.Name, Number(r.PresStatic(0)), Number(r.PresStatic(1)), Number(r.Temperature(0)),
                                           Number(r.Temperature(1)), Number(r.MassFlow), Number(r.MolarFlow), Number(r.VelVap(0)), Number(r.VelLiq(0))})
            Next
            Return table
        End Function

#End Region

#Region "Scenario summary"

        ''' <summary>
        ''' Names of the sources of the open case; empty with no case.
        ''' </summary>
        Public Function GetAllSourceNames() As List(Of String)
            Return Me.UnitOps(Of SourceBase)().Select(Function(s) s.Name).ToList()
        End Function

        ''' <summary>
        ''' Data of one source across the scenarios: column 0 the detail names, then one column per scenario
        ''' (a case without scenarios has one column, "Current", of the source's own data); row 4 is "Yes"
        ''' where the source is off. "" gives the columns only; Nothing with no case.
        ''' </summary>
        Public Function GetScenarioSummaryTable(ByVal sourceName As String) As DataTable
            If Me.OpenCase Is Nothing Then Return Nothing
            Dim table As New DataTable("ScenarioSummary")
            table.Columns.Add("Detail", GetType(String))
            Dim scenarios As IList(Of Scenario) = Me.OpenCase.ScenManager.Scenarios
            For Each name As String In If(scenarios.Count > 0, scenarios.Select(Function(s) s.Name), {"Current"})
                table.Columns.Add(name, GetType(String))
            Next
            If String.IsNullOrEmpty(sourceName) Then Return table

            Dim source As SourceBase = TryCast(Me.OpenCase.FindUnitOperation(sourceName), SourceBase)
            Dim entries As New List(Of SourceData)
            For i As Integer = 1 To table.Columns.Count - 1
                entries.Add(If(source Is Nothing, Nothing, If(scenarios.Count > 0, scenarios(i - 1).GetSourceData(source.UID), source.SrcData)))
            Next
            Dim details(,) As String = {{"Mass Flow", "MassFlow", "MassFlow"}, {"Mol Wt", "MolWt", ""},
                                        {"Relieving Temperature", "TempCalc", "Temperature"}, {"Allowable Back Pressure", "PresAllow", "Pressure"},
                                        {"Ignored", "", ""}, {"Calculated Back Pressure", "PresCalc", "Pressure"},
                                        {"Inlet Pressure", "InletPressure", "Pressure"}}
            For d As Integer = 0 To details.GetLength(0) - 1
                Dim unit As String = XmlUtility.GetUnitString(details(d, 2))
                Dim values As New List(Of Object) From {details(d, 0) & If(String.IsNullOrEmpty(unit), "", " (" & unit & ")")}
                For Each data As SourceData In entries
                    If data Is Nothing Then
                        values.Add(String.Empty)
                    ElseIf d = 4 Then
                        values.Add(If(data.Ignored, en_YesNo.Yes, en_YesNo.No).ToString())
                    Else
                        values.Add(NumberText(GetPathValue(data, details(d, 1)), "SourceData", details(d, 1)))
                    End If
                Next
                table.Rows.Add(values.ToArray())
            Next
            Return table
        End Function

#End Region

#Region "Messages"

        ''' <summary>
        ''' The calculation messages of the open case: one table per en_MessageKind, in its order, each
        ''' with Number, Description and Object.
        ''' </summary>
        Public Function GetMessageDataSet() As DataSet
            Dim data As New DataSet("Messages")
            For Each kind As en_MessageKind In [Enum].GetValues(GetType(en_MessageKind))
                Dim table As DataTable = data.Tables.Add(kind.ToString())
                table.Columns.Add("Number", GetType(Integer))
                table.Columns.Add("Description", GetType(String))
                table.Columns.Add("Object", GetType(String))
                If Me.OpenCase Is Nothing Then Continue For
                For Each message As CalculationMessage In Me.OpenCase.Messages.Where(Function(m) m.Kind = kind)
                    table.Rows.Add(message.Number, message.Description, message.ObjectName)
                Next
            Next
            Return data
        End Function

#End Region

    End Class

End Namespace
