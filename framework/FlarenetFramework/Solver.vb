Imports FlarenetFramework.Common

Namespace FlarenetFramework

    ''' <summary>
    ''' Solver settings of a case.
    ''' </summary>
    Partial Public Class Solver

        ' Index 0: pipes of GAS_MATERIAL; index 1: all other materials.
        Private ReadOnly m_MinTemp() As DoubleSimVar = {New DoubleSimVar(en_UnitEnum.TEMPERATURE, 233.15), New DoubleSimVar(en_UnitEnum.TEMPERATURE, 244.15)}
        Private ReadOnly m_MaxTemp() As DoubleSimVar = {New DoubleSimVar(en_UnitEnum.TEMPERATURE, 333.15), New DoubleSimVar(en_UnitEnum.TEMPERATURE, 616.15)}

        ''' <summary>
        ''' Lowest allowable pipe temperature (0 = GAS_MATERIAL pipes, 1 = other materials).
        ''' </summary>
        Public ReadOnly Property MinTemp(ByVal index As Integer) As DoubleSimVar
            Get
                Return Me.m_MinTemp(index)
            End Get
        End Property

        ''' <summary>
        ''' Highest allowable pipe temperature (0 = GAS_MATERIAL pipes, 1 = other materials).
        ''' </summary>
        Public ReadOnly Property MaxTemp(ByVal index As Integer) As DoubleSimVar
            Get
                Return Me.m_MaxTemp(index)
            End Get
        End Property

    End Class

End Namespace
