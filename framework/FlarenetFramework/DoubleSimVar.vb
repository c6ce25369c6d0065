Imports FlarenetFramework.Common
Imports FlarenetFramework.UnitConversion

Namespace FlarenetFramework

    ''' <summary>
    ''' A Double quantity held internally in SI and reported in the open case's current unit set.
    ''' -32767 means "no value" and is never converted.
    ''' </summary>
    Public Class DoubleSimVar
        Inherits SimVarBase(Of Double)

        Private m_InternalValue As Double
        Private ReadOnly m_UnitKind As en_UnitEnum

        Public Sub New()
            Me.New(en_UnitEnum.NONE, UnsetValue)
        End Sub

        Public Sub New(ByVal unitKind As en_UnitEnum)
            Me.New(unitKind, UnsetValue)
        End Sub

        ''' <param name="internalValue">value in the internal (SI) unit</param>
        Public Sub New(ByVal unitKind As en_UnitEnum, ByVal internalValue As Double)
            Me.m_UnitKind = unitKind
            Me.m_InternalValue = internalValue
        End Sub

        ''' <summary>
        ''' Kind of quantity (decides the unit).
        ''' </summary>
        Public ReadOnly Property UnitKind As en_UnitEnum
            Get
                Return Me.m_UnitKind
            End Get
        End Property

        ''' <summary>
        ''' The value in the internal (SI) unit, as the calculation writes it.
        ''' </summary>
        Public Property InternalValue As Double
            Get
                Return Me.m_InternalValue
            End Get
            Set(ByVal value As Double)
                Me.m_InternalValue = value
            End Set
        End Property

        ''' <summary>
        ''' The value in the current unit set of the open case.
        ''' </summary>
        Public Overrides Property Value As Double
            Get
                Return GetValueFromInternalToCurrent(Me.m_InternalValue, Me.m_UnitKind, CurrentUnits)
            End Get
            Set(ByVal value As Double)
                Me.m_InternalValue = GetValueFromCurrentToInternal(value, Me.m_UnitKind, CurrentUnits)
            End Set
        End Property

        Private Shared ReadOnly Property CurrentUnits As en_Units
            Get
                Return FlarenetApplication.Instance.CurrentCase.GetCurrentUnit()
            End Get
        End Property

        ''' <summary>
        ''' A copy holding the same kind and value.
        ''' </summary>
        Friend Function Clone() As DoubleSimVar
            Return New DoubleSimVar(Me.m_UnitKind, Me.m_InternalValue)
        End Function

        ''' <summary>
        ''' The value in the current unit set, as plain number text in the current culture.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Me.Value.ToString(Globalization.CultureInfo.CurrentCulture)
        End Function

    End Class

End Namespace
