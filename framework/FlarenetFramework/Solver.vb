Imports FlarenetFramework.Common

Namespace FlarenetFramework

    ''' <summary>
    ''' Solver settings of a case.
    ''' </summary>
    Partial Public Class Solver

        ''' <summary>
        ''' Lowest allowable pipe temperature (0 = GAS_MATERIAL pipes, 1 = other materials).
        ''' </summary>
        Public ReadOnly Property MinTemp As DoubleSimVar() = {New DoubleSimVar(en_UnitEnum.TEMPERATURE, 233.15), New DoubleSimVar(en_UnitEnum.TEMPERATURE, 244.15)}

        ''' <summary>
        ''' Highest allowable pipe temperature (0 = GAS_MATERIAL pipes, 1 = other materials).
        ''' </summary>
        Public ReadOnly Property MaxTemp As DoubleSimVar() = {New DoubleSimVar(en_UnitEnum.TEMPERATURE, 333.15), New DoubleSimVar(en_UnitEnum.TEMPERATURE, 616.15)}

    End Class

End Namespace
