Imports System.Windows.Threading
Imports FlarenetFramework.Common

Namespace FlarenetFramework

    ''' <summary>
    ''' The user's preferences.
    ''' </summary>
    Partial Public Class Preferences
        ''' <summary>Unit set of new cases.</summary>
        Public Property Units As en_Units = en_Units.Metric
        ''' <summary>Which pressure drop the sources grid shows.</summary>
        Public Property ShowTotalPressure As en_PresDropType = en_PresDropType.STATIC_PRES_DROP
        ''' <summary>Priority of queued live-data refreshes.</summary>
        Public Property Priority As DispatcherPriority = DispatcherPriority.Background
        Public ReadOnly Property DefaultCsRoughness As New DoubleSimVar(en_UnitEnum.SMALL_LENGTH, 0.0000457)
        Public ReadOnly Property DefaultSsRoughness As New DoubleSimVar(en_UnitEnum.SMALL_LENGTH, 0.000015)
        Public ReadOnly Property DefaultCsThermalConductivity As New DoubleSimVar(en_UnitEnum.THERMAL_CONDUCTIVITY, 45)
        Public ReadOnly Property DefaultSsThermalConductivity As New DoubleSimVar(en_UnitEnum.THERMAL_CONDUCTIVITY, 16)
    End Class

End Namespace
