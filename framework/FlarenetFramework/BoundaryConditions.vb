Imports FlarenetFramework.Common

Namespace FlarenetFramework

    ''' <summary>
    ''' Boundary condition of a source in a dynamic simulation; -32767 = not given.
    ''' </summary>
    Partial Public Class BoundaryConditions
        Public Property BoundaryType As en_BoundaryType = en_BoundaryType.MassFlow
        Public ReadOnly Property MassFlowRate As New DoubleSimVar(en_UnitEnum.MASS_FLOW)
        Public ReadOnly Property CurrentPressure As New DoubleSimVar(en_UnitEnum.PRESSURE)
        Public ReadOnly Property CurrentTemperature As New DoubleSimVar(en_UnitEnum.TEMPERATURE)
    End Class

End Namespace
