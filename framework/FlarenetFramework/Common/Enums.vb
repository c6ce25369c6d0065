Namespace FlarenetFramework.Common

    ''' <summary>
    ''' Pipe material.
    ''' </summary>
    Public Enum en_Material
        CarbonSteel = 0
        StainlessSteel = 1
        GAS_MATERIAL = 2
    End Enum

    Public Enum en_YesNo
        No = 0
        Yes = 1
    End Enum

    ''' <summary>
    ''' Which pressure drop the sources grid shows.
    ''' </summary>
    Public Enum en_PresDropType
        STATIC_PRES_DROP = 0
        TOTAL_PRES_DROP = 1
    End Enum

    ''' <summary>
    ''' Sign of a source's inlet temperature: rise (up) or fall (down) across the nozzle.
    ''' </summary>
    Public Enum en_TemperatureSpec
        NONE = 0
        NOZZLE_UP = 1
        NOZZLE_DOWN = 2
    End Enum

    ''' <summary>
    ''' Unit sets in which values are reported.
    ''' </summary>
    Public Enum en_Units
        U_SI = 0
        Metric = 1
        NonStandardMetric = 2
        Imperial = 3
        NonStandardImperial = 4
    End Enum

    ''' <summary>
    ''' Kinds of quantity; each has one internal (SI) unit and a unit per unit set.
    ''' </summary>
    Public Enum en_UnitEnum
        NONE = 0
        PRESSURE
        PRESSURE_DROP
        TEMPERATURE
        MASS_FLOW
        MOLAR_FLOW
        VOLUME_FLOW
        LENGTH
        SMALL_LENGTH
        ORIFICE_AREA
        VELOCITY
        RHOV2
        NOISE
        ENERGY
        THERMAL_CONDUCTIVITY
        DENSITY
        MOLECULAR_WEIGHT
        TIME
        ENTHALPY
        ENTROPY
        HEAT_CAPACITY
        SURFACE_TENSION
        VISCOSITY
    End Enum

    ''' <summary>
    ''' Screens that may host a pipe's detailed-result views. The pairs of names are aliases.
    ''' </summary>
    Public Enum en_ScreenParent
        PropertyView = 0
        PhysicalProperties = PropertyView
        PressureFlowSheet = 1
        PressureFlowSummary = PressureFlowSheet
        CompositionView = 2
        Composition = CompositionView
    End Enum

    ''' <summary>
    ''' Outcome of a screening check; the levels above Invalid are violations.
    ''' </summary>
    Public Enum en_ScreeningResult
        None = 0
        Invalid = 1
        Low = 2
        Medium = 3
        High = 4
    End Enum

    ''' <summary>
    ''' Kind of dynamic boundary condition of a source.
    ''' </summary>
    Public Enum en_BoundaryType
        MassFlow = 0
        Pressure = 1
        Tank = 2
    End Enum

    ''' <summary>
    ''' Standard relief-valve orifice letters.
    ''' </summary>
    Public Enum en_OrificeCode
        D
        E
        F
        G
        H
        J
        K
        L
        M
        N
        P
        Q
        R
        T
    End Enum

End Namespace
