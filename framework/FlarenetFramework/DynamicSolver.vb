Imports System.Collections.ObjectModel
Imports FlarenetFramework.Common

Namespace FlarenetFramework

    ''' <summary>
    ''' The dynamic-simulation part of a solver: the case's data loggers, its dynamic variables and
    ''' the integrator settings.
    ''' </summary>
    Public Class DynamicSolver

        Private ReadOnly m_ListDataLoggerObjects As New ObservableCollection(Of DataLoggerObject)
        Private ReadOnly m_ListVariables As New ObservableCollection(Of Variable)
        Private ReadOnly m_Integrator As New Integrator

        Public ReadOnly Property ListDataLoggerObjects As ObservableCollection(Of DataLoggerObject)
            Get
                Return Me.m_ListDataLoggerObjects
            End Get
        End Property

        Public ReadOnly Property ListVariables As ObservableCollection(Of Variable)
            Get
                Return Me.m_ListVariables
            End Get
        End Property

        Public ReadOnly Property Integrator As Integrator
            Get
                Return Me.m_Integrator
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Integrator settings of a dynamic run.
    ''' </summary>
    Public Class Integrator

        Private ReadOnly m_DisplayInterval As New DoubleSimVar(en_UnitEnum.TIME, 1.0)

        ''' <summary>
        ''' Simulation time between two display updates, seconds.
        ''' </summary>
        Public ReadOnly Property DisplayInterval As DoubleSimVar
            Get
                Return Me.m_DisplayInterval
            End Get
        End Property

    End Class

End Namespace
