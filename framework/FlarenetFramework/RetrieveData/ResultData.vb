Imports FlarenetFramework.Common

Namespace FlarenetFramework

    ''' <summary>
    ''' Per-segment results of a pipe, as the network calculation leaves them in Pipe.DetailedResObj.
    ''' </summary>
    Public Class PipeDetailedResult

        Private ReadOnly m_Segments As New List(Of PipeSegmentResult)

        ''' <summary>
        ''' Segments from the pipe's From end to its To end.
        ''' </summary>
        Public ReadOnly Property Segments As List(Of PipeSegmentResult)
            Get
                Return Me.m_Segments
            End Get
        End Property

    End Class

    ''' <summary>
    ''' State at the end of one pipe segment: values of the whole fluid and of each phase.
    ''' </summary>
    Public Class PipeSegmentResult

        Private ReadOnly m_Phases() As PhaseState = {New PhaseState(), New PhaseState(), New PhaseState()}

        ''' <summary>Distance from the pipe's From end.</summary>
        Public ReadOnly Property Distance As New DoubleSimVar(en_UnitEnum.LENGTH)
        Public ReadOnly Property Pressure As New DoubleSimVar(en_UnitEnum.PRESSURE)
        Public ReadOnly Property Temperature As New DoubleSimVar(en_UnitEnum.TEMPERATURE)
        ''' <summary>Liquid hold-up (volume fraction of liquid).</summary>
        Public ReadOnly Property HoldUp As New DoubleSimVar(en_UnitEnum.NONE)
        Public ReadOnly Property WallTemperature As New DoubleSimVar(en_UnitEnum.TEMPERATURE)
        Public ReadOnly Property InsulationInnerTemperature As New DoubleSimVar(en_UnitEnum.TEMPERATURE)
        Public ReadOnly Property InsulationOuterTemperature As New DoubleSimVar(en_UnitEnum.TEMPERATURE)

        ''' <summary>
        ''' Phase states: 0 = whole fluid (F), 1 = vapour (V), 2 = liquid (L).
        ''' </summary>
        Public ReadOnly Property Phases As PhaseState()
            Get
                Return Me.m_Phases
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Flow and physical properties of the whole fluid or of one phase. Quantities without a unit
    ''' kind (enthalpy J/kg, entropy J/kg/K, heat capacity J/kg/K, surface tension N/m, viscosity Pa.s)
    ''' are held and shown in SI.
    ''' </summary>
    Public Class PhaseState

        Private ReadOnly m_MoleFractions As New Dictionary(Of String, Double)

        Public ReadOnly Property Velocity As New DoubleSimVar(en_UnitEnum.VELOCITY)
        Public ReadOnly Property MassFlow As New DoubleSimVar(en_UnitEnum.MASS_FLOW)
        Public ReadOnly Property Density As New DoubleSimVar(en_UnitEnum.DENSITY)
        Public ReadOnly Property Enthalpy As New DoubleSimVar(en_UnitEnum.ENTHALPY)
        Public ReadOnly Property Entropy As New DoubleSimVar(en_UnitEnum.ENTROPY)
        ''' <summary>Molar fraction of the phase in the fluid (1 for the whole fluid).</summary>
        Public ReadOnly Property Fraction As New DoubleSimVar(en_UnitEnum.NONE)
        Public ReadOnly Property HeatCapacity As New DoubleSimVar(en_UnitEnum.HEAT_CAPACITY)
        Public ReadOnly Property MolWt As New DoubleSimVar(en_UnitEnum.MOLECULAR_WEIGHT)
        Public ReadOnly Property SurfaceTension As New DoubleSimVar(en_UnitEnum.SURFACE_TENSION)
        Public ReadOnly Property ThermCond As New DoubleSimVar(en_UnitEnum.THERMAL_CONDUCTIVITY)
        Public ReadOnly Property Viscosity As New DoubleSimVar(en_UnitEnum.VISCOSITY)
        Public ReadOnly Property ZFactor As New DoubleSimVar(en_UnitEnum.NONE)

        ''' <summary>
        ''' Mole fraction of each component (by component name) in this fluid or phase.
        ''' </summary>
        Public ReadOnly Property MoleFractions As Dictionary(Of String, Double)
            Get
                Return Me.m_MoleFractions
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A component of the case's fluids.
    ''' </summary>
    Public Class CaseComponent

        Public Sub New(ByVal name As String, ByVal molWt As Double)
            Me.Name = name
            Me.MolWt = molWt
        End Sub

        Public Property Name As String
        ''' <summary>Molecular weight, kg/kgmole.</summary>
        Public Property MolWt As Double

    End Class

    ''' <summary>
    ''' Kinds of calculation messages; each has its own tab in the messages view, in this order.
    ''' </summary>
    Public Enum en_MessageKind
        [Error] = 0
        Warning = 1
        LimitViolation = 2
        Convergence = 3
        Information = 4
    End Enum

    ''' <summary>
    ''' A message the network calculation reported.
    ''' </summary>
    Public Class CalculationMessage

        Public Sub New(ByVal kind As en_MessageKind, ByVal number As Integer, ByVal description As String, Optional ByVal objectName As String = "")
            Me.Kind = kind
            Me.Number = number
            Me.Description = description
            Me.ObjectName = objectName
        End Sub

        Public Property Kind As en_MessageKind
        Public Property Number As Integer
        Public Property Description As String
        ''' <summary>Name of the unit operation the message is about; "" for the whole case.</summary>
        Public Property ObjectName As String

    End Class

    Partial Public Class NetworkCase

        Private ReadOnly m_Components As New List(Of CaseComponent)
        Private ReadOnly m_Messages As New List(Of CalculationMessage)

        ''' <summary>
        ''' Components of the case's fluids, in display order.
        ''' </summary>
        Public ReadOnly Property Components As List(Of CaseComponent)
            Get
                Return Me.m_Components
            End Get
        End Property

        ''' <summary>
        ''' Messages of the last calculation.
        ''' </summary>
        Public ReadOnly Property Messages As List(Of CalculationMessage)
            Get
                Return Me.m_Messages
            End Get
        End Property

    End Class

End Namespace
