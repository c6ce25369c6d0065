Imports System.Data
Imports FlarenetFramework.Common

Namespace FlarenetFramework

    ''' <summary>
    ''' Tables of per-segment pipe results, physical properties and compositions. Detailed tables hold
    ''' three rows per segment, F (whole fluid), V (vapour) and L (liquid); only the F row has the
    ''' segment number in column 0, so the summary views keep one row per segment.
    ''' </summary>
    Partial Public Class RetrieveData

        ''' <summary>Text of the phase column for rows F, V and L.</summary>
        Private Shared ReadOnly PhaseNames() As String = {"Fluid", "Vapour", "Liquid"}

        ''' <summary>
        ''' Prefix of the property columns: the property view drops the first 9 characters of their captions.
        ''' </summary>
        Private Const PropertyPrefix As String = "Property_"

        ''' <summary>Physical property columns: name after the prefix, unit type, PhaseState property.</summary>
        Private Shared ReadOnly PropertyColumns(,) As String = {
            {"Density", "Density", "Density"}, {"Enthalpy", "Enthalpy", "Enthalpy"}, {"Entropy", "Entropy", "Entropy"},
            {"Fraction", "", "Fraction"}, {"HeatCapacity", "HeatCapacity", "HeatCapacity"}, {"MolWt", "", "MolWt"},
            {"SurfaceTension", "SurfaceTension", "SurfaceTension"}, {"ThermCond", "ThermalConductivity", "ThermCond"},
            {"Viscosity", "Viscosity", "Viscosity"}, {"ZFactor", "", "ZFactor"}}

#Region "Detailed tables of one pipe"

        ''' <summary>
        ''' Physical properties along a pipe: cell, pipedistance, phase, then Density … Z Factor (ordinals 3-12).
        ''' </summary>
        Public Function GetDetailedPropertiesDataTable(ByVal pipe As Pipe) As DataTable
            Dim table As DataTable = NewSegmentTable("DetailedProperties")
            AddPropertyColumns(table, PropertyPrefix)
            For Each row As Object() In SegmentRows(pipe)
                Dim phase As PhaseState = CType(row(3), PhaseState)
                table.Rows.Add(Concat(row, PropertyValues(phase)))
            Next
            Return table
        End Function

        ''' <summary>
        ''' Pressure and flow along a pipe: cell, pipedistance, phase, pressure drop from the From end,
        ''' pressure, temperature, velocity, mass flow, hold-up (L row), wall and insulation temperatures.
        ''' </summary>
        Public Function GetDetailedResultTable(ByVal pipe As Pipe) As DataTable
            Dim table As DataTable = NewSegmentTable("DetailedResults")
            AddColumn(table, "PressureDrop", GetType(Double), "PressureDrop")
            AddColumn(table, "Pressure", GetType(Double), "Pressure")
            AddColumn(table, "Temperature", GetType(Double), "Temperature")
            AddColumn(table, "Velocity", GetType(Double), "Velocity")
            AddColumn(table, "MassFlow", GetType(Double), "MassFlow")
            AddColumn(table, "HoldUp", GetType(Double))
            AddColumn(table, "WallTemperature", GetType(Double), "Temperature")
            AddColumn(table, "InsulationInnerTemperature", GetType(Double), "Temperature")
            AddColumn(table, "InsulationOuterTemperature", GetType(Double), "Temperature")
            Dim result As PipeDetailedResult = TryCast(pipe.DetailedResObj, PipeDetailedResult)
            For Each row As Object() In SegmentRows(pipe)
                Dim segment As PipeSegmentResult = CType(row(4), PipeSegmentResult)
                Dim phase As PhaseState = CType(row(3), PhaseState)
                Dim isFluid As Boolean = phase Is segment.Phases(0)
                Dim drop As Double = Difference(result.Segments(0).Pressure, segment.Pressure)
                table.Rows.Add(Concat(row, {Number(drop), Number(segment.Pressure), Number(segment.Temperature),
                                            Number(phase.Velocity), Number(phase.MassFlow),
                                            If(phase Is segment.Phases(2), Number(segment.HoldUp), DBNull.Value),
                                            If(isFluid, Number(segment.WallTemperature), DBNull.Value),
                                            If(isFluid, Number(segment.InsulationInnerTemperature), DBNull.Value),
                                            If(isFluid, Number(segment.InsulationOuterTemperature), DBNull.Value)}))
            Next
            Return table
        End Function

        ''' <summary>
        ''' Composition along a pipe: cell, pipedistance, phase, then one column per component with its
        ''' mole fraction (massFractions False) or mass fraction (True).
        ''' </summary>
        Public Function GetDetailedCompositions(ByVal massFractions As Boolean, ByVal pipe As Pipe) As DataTable
            Dim table As DataTable = NewSegmentTable("DetailedCompositions")
            Dim components As List(Of CaseComponent) = Me.CaseComponents()
            AddComponentColumns(table, components, massFractions)
            For Each row As Object() In SegmentRows(pipe)
                Dim phase As PhaseState = CType(row(3), PhaseState)
                table.Rows.Add(Concat(row, Fractions(phase.MoleFractions, components, massFractions)))
            Next
            Return table
        End Function

        ''' <summary>
        ''' A table with the three leading columns of the detailed tables.
        ''' </summary>
        Private Shared Function NewSegmentTable(ByVal name As String) As DataTable
            Dim table As New DataTable(name)
            AddColumn(table, "cell", GetType(String))
            AddColumn(table, "pipedistance", GetType(Double), "Length")
            AddColumn(table, "phase", GetType(String))
            Return table
        End Function

        ''' <summary>
        ''' For each segment and phase F, V, L: the three leading cells, then the phase state and the segment
        ''' (callers drop these two before adding the row). Empty without detailed results.
        ''' </summary>
        Private Shared Iterator Function SegmentRows(ByVal pipe As Pipe) As IEnumerable(Of Object())
            Dim result As PipeDetailedResult = If(pipe Is Nothing, Nothing, TryCast(pipe.DetailedResObj, PipeDetailedResult))
            If result Is Nothing Then Return
            For index As Integer = 0 To result.Segments.Count - 1
                Dim segment As PipeSegmentResult = result.Segments(index)
                For phase As Integer = 0 To 2
                    Dim cell As Object = If(phase = 0, CObj((index + 1).ToString(Globalization.CultureInfo.CurrentCulture)), DBNull.Value)
                    Yield New Object() {cell, Number(segment.Distance), PhaseNames(phase), segment.Phases(phase), segment}
                Next
            Next
        End Function

        ''' <summary>
        ''' The three leading cells of a segment row followed by the given values.
        ''' </summary>
        Private Shared Function Concat(ByVal row As Object(), ByVal values As Object()) As Object()
            Return row.Take(3).Concat(values).ToArray()
        End Function

#End Region

#Region "Case-wide properties and compositions"

        ''' <summary>
        ''' Physical properties at both ends of every pipe with detailed results: Name, Location
        ''' (Inlet/Outlet), Phase, then the properties. Only the F rows carry the name, so the default
        ''' view of filled rows shows one row per pipe end.
        ''' </summary>
        Public Function GetNullablePhysicalPropertiesDataTable() As DataTable
            Dim table As New DataTable("PhysicalProperties")
            AddColumn(table, "Name", GetType(String))
            AddColumn(table, "Location", GetType(String))
            AddColumn(table, "Phase", GetType(String))
            AddPropertyColumns(table, String.Empty)
            For Each pipe As Pipe In Me.UnitOps(Of Pipe)()
                Dim result As PipeDetailedResult = TryCast(pipe.DetailedResObj, PipeDetailedResult)
                If result Is Nothing OrElse result.Segments.Count = 0 Then Continue For
                Dim ends() As PipeSegmentResult = {result.Segments(0), result.Segments(result.Segments.Count - 1)}
                For e As Integer = 0 To 1
                    For phase As Integer = 0 To 2
                        Dim lead() As Object = {If(phase = 0, CObj(pipe.Name), DBNull.Value), If(e = 0, "Inlet", "Outlet"), PhaseNames(phase)}
                        table.Rows.Add(lead.Concat(PropertyValues(ends(e).Phases(phase))).ToArray())
                    Next
                Next
            Next
            Return table
        End Function

        ''' <summary>
        ''' Mole fractions of every source's fluid: Name, then one column per component of the case.
        ''' </summary>
        Public Function GetMoleFractionsDataTable() As DataTable
            Return Me.SourceCompositionTable("MoleFractions", False)
        End Function

        ''' <summary>
        ''' Mass fractions of every source's fluid, same layout as GetMoleFractionsDataTable.
        ''' </summary>
        Public Function GetMassFractionsDataTable() As DataTable
            Return Me.SourceCompositionTable("MassFractions", True)
        End Function

        Private Function SourceCompositionTable(ByVal name As String, ByVal massFractions As Boolean) As DataTable
            Dim table As New DataTable(name)
            AddColumn(table, "Name", GetType(String))
            Dim components As List(Of CaseComponent) = Me.CaseComponents()
            AddComponentColumns(table, components, massFractions)
            For Each source As SourceBase In Me.UnitOps(Of SourceBase)()
                Dim values() As Object = Fractions(source.SrcData.MoleFractions, components, massFractions)
                table.Rows.Add(New Object() {source.Name}.Concat(values).ToArray())
            Next
            Return table
        End Function

#End Region

#Region "Column and value helpers"

        Private Shared Sub AddPropertyColumns(ByVal table As DataTable, ByVal prefix As String)
            For i As Integer = 0 To PropertyColumns.GetLength(0) - 1
                AddColumn(table, prefix & PropertyColumns(i, 0), GetType(Double), PropertyColumns(i, 1), PropertyColumns(i, 0), 2)
            Next
        End Sub

        Private Shared Function PropertyValues(ByVal phase As PhaseState) As Object()
            Dim values(PropertyColumns.GetLength(0) - 1) As Object
            For i As Integer = 0 To values.Length - 1
                values(i) = CellValue(GetPathValue(phase, PropertyColumns(i, 2)))
            Next
            Return values
        End Function

        ''' <summary>
        ''' The components of the open case; empty with no case.
        ''' </summary>
        Private Function CaseComponents() As List(Of CaseComponent)
            If Me.OpenCase Is Nothing Then Return New List(Of CaseComponent)
            Return Me.OpenCase.Components
        End Function

        Private Shared Sub AddComponentColumns(ByVal table As DataTable, ByVal components As List(Of CaseComponent), ByVal massFractions As Boolean)
            For Each component As CaseComponent In components
                AddColumn(table, component.Name, GetType(Double), Nothing, If(massFractions, "MassFraction", "MoleFraction"), 2)
            Next
        End Sub

        ''' <summary>
        ''' Fraction of each component in a fluid given by mole fractions: the mole fractions, or the mass
        ''' fractions x·MW / Σ x·MW. DBNull for a fluid with no composition.
        ''' </summary>
        Private Shared Function Fractions(ByVal moleFractions As Dictionary(Of String, Double), ByVal components As List(Of CaseComponent), ByVal massFractions As Boolean) As Object()
            Dim values(components.Count - 1) As Object
            Dim weights(components.Count - 1) As Double
            Dim total As Double = 0
            For i As Integer = 0 To components.Count - 1
                Dim x As Double = 0
                moleFractions.TryGetValue(components(i).Name, x)
                weights(i) = If(massFractions, x * components(i).MolWt, x)
                total += weights(i)
            Next
            For i As Integer = 0 To components.Count - 1
                values(i) = If(moleFractions.Count = 0, DBNull.Value, If(massFractions, If(total > 0, weights(i) / total, 0.0), CObj(weights(i))))
            Next
            Return values
        End Function

#End Region

    End Class

End Namespace
