Namespace FlarenetFramework

    Partial Public Class Solver

        Private ReadOnly m_Dynamic As New DynamicSolver

        ''' <summary>
        ''' The dynamic-simulation part of the solver (data loggers, variables, integrator).
        ''' </summary>
        Public ReadOnly Property Dynamic As DynamicSolver
            Get
                Return Me.m_Dynamic
            End Get
        End Property

    End Class

End Namespace
