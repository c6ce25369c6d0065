Imports FlarenetFramework.Common

Namespace FlarenetFramework

    ''' <summary>
    ''' Results of a unit operation. Indexed members take the end: 0 = upstream (From), 1 = downstream (To).
    ''' Values start unset (-32767) and flags False until the network calculation writes them.
    ''' </summary>
    Partial Public Class Result

        Private ReadOnly m_PresProp() As DoubleSimVar = Pair(en_UnitEnum.PRESSURE)
        Private ReadOnly m_PresStatic() As DoubleSimVar = Pair(en_UnitEnum.PRESSURE)
        Private ReadOnly m_PresTotal() As DoubleSimVar = Pair(en_UnitEnum.PRESSURE)
        Private ReadOnly m_Temperature() As DoubleSimVar = Pair(en_UnitEnum.TEMPERATURE)
        Private ReadOnly m_MachNo() As DoubleSimVar = Pair(en_UnitEnum.NONE)
        Private ReadOnly m_RhoV2() As DoubleSimVar = Pair(en_UnitEnum.RHOV2)
        Private ReadOnly m_VelLiq() As DoubleSimVar = Pair(en_UnitEnum.VELOCITY)
        Private ReadOnly m_VelVap() As DoubleSimVar = Pair(en_UnitEnum.VELOCITY)
        Private ReadOnly m_MassFlow As New DoubleSimVar(en_UnitEnum.MASS_FLOW)
        Private ReadOnly m_MolarFlow As New DoubleSimVar(en_UnitEnum.MOLAR_FLOW)
        Private ReadOnly m_Noise As New DoubleSimVar(en_UnitEnum.NOISE)
        Private ReadOnly m_ProbMachNo(1), m_ProbRhoV2(1), m_ProbTemp(1), m_ProbVelVap(1), m_ProbVelLiq(1) As Boolean

        Private Shared Function Pair(ByVal kind As en_UnitEnum) As DoubleSimVar()
            Return {New DoubleSimVar(kind), New DoubleSimVar(kind)}
        End Function

#Region "Values"
        ''' <summary>Pressure used for the properties at each end.</summary>
        Public ReadOnly Property PresProp(ByVal i As Integer) As DoubleSimVar
            Get
                Return Me.m_PresProp(i)
            End Get
        End Property

        ''' <summary>Static pressure at each end.</summary>
        Public ReadOnly Property PresStatic(ByVal i As Integer) As DoubleSimVar
            Get
                Return Me.m_PresStatic(i)
            End Get
        End Property

        ''' <summary>Total pressure at each end.</summary>
        Public ReadOnly Property PresTotal(ByVal i As Integer) As DoubleSimVar
            Get
                Return Me.m_PresTotal(i)
            End Get
        End Property

        Public ReadOnly Property Temperature(ByVal i As Integer) As DoubleSimVar
            Get
                Return Me.m_Temperature(i)
            End Get
        End Property

        Public ReadOnly Property MachNo(ByVal i As Integer) As DoubleSimVar
            Get
                Return Me.m_MachNo(i)
            End Get
        End Property

        ''' <summary>Momentum (density × velocity²) at each end.</summary>
        Public ReadOnly Property RhoV2(ByVal i As Integer) As DoubleSimVar
            Get
                Return Me.m_RhoV2(i)
            End Get
        End Property

        ''' <summary>Liquid velocity at each end.</summary>
        Public ReadOnly Property VelLiq(ByVal i As Integer) As DoubleSimVar
            Get
                Return Me.m_VelLiq(i)
            End Get
        End Property

        ''' <summary>Vapour velocity at each end.</summary>
        Public ReadOnly Property VelVap(ByVal i As Integer) As DoubleSimVar
            Get
                Return Me.m_VelVap(i)
            End Get
        End Property

        ''' <summary>Mass flow; negative when the flow runs from the To end to the From end.</summary>
        Public ReadOnly Property MassFlow As DoubleSimVar
            Get
                Return Me.m_MassFlow
            End Get
        End Property

        Public ReadOnly Property MolarFlow As DoubleSimVar
            Get
                Return Me.m_MolarFlow
            End Get
        End Property

        Public ReadOnly Property Noise As DoubleSimVar
            Get
                Return Me.m_Noise
            End Get
        End Property
#End Region

#Region "Limit violations"
        Public Property ProbMachNo(ByVal i As Integer) As Boolean
            Get
                Return Me.m_ProbMachNo(i)
            End Get
            Set(ByVal value As Boolean)
                Me.m_ProbMachNo(i) = value
            End Set
        End Property

        Public Property ProbRhoV2(ByVal i As Integer) As Boolean
            Get
                Return Me.m_ProbRhoV2(i)
            End Get
            Set(ByVal value As Boolean)
                Me.m_ProbRhoV2(i) = value
            End Set
        End Property

        Public Property ProbTemp(ByVal i As Integer) As Boolean
            Get
                Return Me.m_ProbTemp(i)
            End Get
            Set(ByVal value As Boolean)
                Me.m_ProbTemp(i) = value
            End Set
        End Property

        Public Property ProbVelVap(ByVal i As Integer) As Boolean
            Get
                Return Me.m_ProbVelVap(i)
            End Get
            Set(ByVal value As Boolean)
                Me.m_ProbVelVap(i) = value
            End Set
        End Property

        Public Property ProbVelLiq(ByVal i As Integer) As Boolean
            Get
                Return Me.m_ProbVelLiq(i)
            End Get
            Set(ByVal value As Boolean)
                Me.m_ProbVelLiq(i) = value
            End Set
        End Property

        Public Property ProbNoise As Boolean
        Public Property ProbSlugs As Boolean
        ''' <summary>Back pressure above the allowable pressure of a source.</summary>
        Public Property ProbSourcePres As Boolean
        ''' <summary>Acoustically induced vibration screening.</summary>
        Public Property ProbAIV As en_ScreeningResult = en_ScreeningResult.None
#End Region

    End Class

End Namespace
