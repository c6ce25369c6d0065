Imports FlarenetFramework.Common

Namespace FlarenetFramework

    ''' <summary>
    ''' Pipe inputs shown in the pipe grid beside those of the pipe itself.
    ''' </summary>
    Partial Public Class Pipe
        ''' <summary>Factor on the length for the pressure drop (e.g. for unlisted bends).</summary>
        Public ReadOnly Property LengthMultiplier As New DoubleSimVar(en_UnitEnum.NONE, 1)
        ''' <summary>Loss coefficient (K) of the pipe's fittings.</summary>
        Public ReadOnly Property FittingsLoss As New DoubleSimVar(en_UnitEnum.NONE, 0)
        Public ReadOnly Property InsulationThickness As New DoubleSimVar(en_UnitEnum.SMALL_LENGTH)
        Public ReadOnly Property InsulationConductivity As New DoubleSimVar(en_UnitEnum.THERMAL_CONDUCTIVITY)
        Public ReadOnly Property AmbientTemperature As New DoubleSimVar(en_UnitEnum.TEMPERATURE)
        Public ReadOnly Property WindVelocity As New DoubleSimVar(en_UnitEnum.VELOCITY)
        ''' <summary>Design limits checked on the results of the pipe.</summary>
        Public ReadOnly Property MachNoLimit As New DoubleSimVar(en_UnitEnum.NONE)
        Public ReadOnly Property RhoV2Limit As New DoubleSimVar(en_UnitEnum.RHOV2)
        Public ReadOnly Property VapourVelocityLimit As New DoubleSimVar(en_UnitEnum.VELOCITY)
        Public ReadOnly Property LiquidVelocityLimit As New DoubleSimVar(en_UnitEnum.VELOCITY)
        Public ReadOnly Property NoiseLimit As New DoubleSimVar(en_UnitEnum.NOISE)
    End Class

    ''' <summary>
    ''' Source inputs shown in the sources grid beside those of the source data itself.
    ''' </summary>
    Partial Public Class SourceData
        Public ReadOnly Property MolWt As New DoubleSimVar(en_UnitEnum.MOLECULAR_WEIGHT)
        ''' <summary>Pressure upstream of the valve (set pressure of a relief valve).</summary>
        Public ReadOnly Property InletPressure As New DoubleSimVar(en_UnitEnum.PRESSURE)
        ''' <summary>Number of identical valves relieving together.</summary>
        Public Property ValveCount As Integer = 1
        ''' <summary>Rated (capacity) mass flow of the valve.</summary>
        Public ReadOnly Property RatedMassFlow As New DoubleSimVar(en_UnitEnum.MASS_FLOW)
        ''' <summary>Ratio of specific heats Cp/Cv of the relieved fluid.</summary>
        Public ReadOnly Property CpCv As New DoubleSimVar(en_UnitEnum.NONE)
        Public ReadOnly Property TailPipeLength As New DoubleSimVar(en_UnitEnum.LENGTH)
        Public ReadOnly Property TailPipeElevation As New DoubleSimVar(en_UnitEnum.LENGTH)
        Public ReadOnly Property TailPipeFittingsLoss As New DoubleSimVar(en_UnitEnum.NONE, 0)
        ''' <summary>
        ''' Mole fraction of each component (by name) of the relieved fluid; shared by the source's
        ''' copies in all scenarios.
        ''' </summary>
        Public ReadOnly Property MoleFractions As New Dictionary(Of String, Double)
    End Class

    ''' <summary>
    ''' A scenario's description, shown in the scenarios grid.
    ''' </summary>
    Partial Public Class Scenario
        Public Property Description As String = String.Empty
    End Class

    ''' <summary>
    ''' Results shown by the result grids beside the values of the result itself.
    ''' </summary>
    Partial Public Class Result
        ''' <summary>Sound power level of the acoustically induced vibration screening.</summary>
        Public ReadOnly Property SoundPowerLevel As New DoubleSimVar(en_UnitEnum.NOISE)
        ''' <summary>Two-phase flow regime (e.g. "Stratified", "Slug"); "" for single-phase flow.</summary>
        Public Property FlowRegime As String = String.Empty
    End Class

End Namespace
