Imports FlarenetFramework.Common

Namespace FlarenetFramework

    ''' <summary>
    ''' Results of a unit operation. Two-ended results are pairs indexed by the end: 0 = upstream
    ''' (From), 1 = downstream (To). Values start unset (-32767) and flags False until the network
    ''' calculation writes them.
    ''' </summary>
    Partial Public Class Result

        Private Shared Function Pair(ByVal kind As en_UnitEnum) As DoubleSimVar()
            Return {New DoubleSimVar(kind), New DoubleSimVar(kind)}
        End Function

#Region "Values"
        ''' <summary>Pressure used for the properties at each end.</summary>
        Public ReadOnly Property PresProp As DoubleSimVar() = Pair(en_UnitEnum.PRESSURE)
        Public ReadOnly Property PresStatic As DoubleSimVar() = Pair(en_UnitEnum.PRESSURE)
        Public ReadOnly Property PresTotal As DoubleSimVar() = Pair(en_UnitEnum.PRESSURE)
        Public ReadOnly Property Temperature As DoubleSimVar() = Pair(en_UnitEnum.TEMPERATURE)
        Public ReadOnly Property MachNo As DoubleSimVar() = Pair(en_UnitEnum.NONE)
        ''' <summary>Momentum (density × velocity²) at each end.</summary>
        Public ReadOnly Property RhoV2 As DoubleSimVar() = Pair(en_UnitEnum.RHOV2)
        ''' <summary>Liquid velocity at each end.</summary>
        Public ReadOnly Property VelLiq As DoubleSimVar() = Pair(en_UnitEnum.VELOCITY)
        ''' <summary>Vapour velocity at each end.</summary>
        Public ReadOnly Property VelVap As DoubleSimVar() = Pair(en_UnitEnum.VELOCITY)
        ''' <summary>Mass flow; negative when the flow runs from the To end to the From end.</summary>
        Public ReadOnly Property MassFlow As New DoubleSimVar(en_UnitEnum.MASS_FLOW)
        Public ReadOnly Property MolarFlow As New DoubleSimVar(en_UnitEnum.MOLAR_FLOW)
        Public ReadOnly Property Noise As New DoubleSimVar(en_UnitEnum.NOISE)
#End Region

#Region "Limit violations"
        Public ReadOnly Property ProbMachNo As Boolean() = New Boolean(1) {}
        Public ReadOnly Property ProbRhoV2 As Boolean() = New Boolean(1) {}
        Public ReadOnly Property ProbTemp As Boolean() = New Boolean(1) {}
        Public ReadOnly Property ProbVelVap As Boolean() = New Boolean(1) {}
        Public ReadOnly Property ProbVelLiq As Boolean() = New Boolean(1) {}
        Public Property ProbNoise As Boolean
        Public Property ProbSlugs As Boolean
        ''' <summary>Back pressure above the allowable pressure of a source.</summary>
        Public Property ProbSourcePres As Boolean
        ''' <summary>Acoustically induced vibration screening.</summary>
        Public Property ProbAIV As en_ScreeningResult = en_ScreeningResult.None
#End Region

    End Class

End Namespace
