Imports System.Reflection
Imports FlarenetFramework.Common

Namespace FlarenetFramework

    ''' <summary>
    ''' Data of a source in one scenario: its inputs, its calculated values and its flow path.
    ''' </summary>
    Partial Public Class SourceData

        Private ReadOnly m_Source As SourceBase

        Public Sub New(ByVal source As SourceBase)
            Me.m_Source = source
        End Sub

        ''' <summary>
        ''' Name of the source this entry belongs to.
        ''' </summary>
        Public ReadOnly Property SourceName As String
            Get
                Return Me.m_Source.Name
            End Get
        End Property

        ''' <summary>
        ''' True when the source is off in the scenario.
        ''' </summary>
        Public Property Ignored As Boolean

        ''' <summary>
        ''' Unit operations from the source to the end of its path (the flare tip), in flow order.
        ''' </summary>
        Public Property FlowPath As New Dictionary(Of Guid, UnitOperationBase)

#Region "Relief data"
        ''' <summary>Relieving mass flow.</summary>
        Public ReadOnly Property MassFlow As New DoubleSimVar(en_UnitEnum.MASS_FLOW)
        ''' <summary>Allowable back pressure.</summary>
        Public ReadOnly Property PresAllow As New DoubleSimVar(en_UnitEnum.PRESSURE)
        ''' <summary>Calculated back pressure at the source.</summary>
        Public ReadOnly Property PresCalc As New DoubleSimVar(en_UnitEnum.PRESSURE)
        ''' <summary>Relieving temperature used in the calculation.</summary>
        Public ReadOnly Property TempCalc As New DoubleSimVar(en_UnitEnum.TEMPERATURE)
        ''' <summary>Temperature at the source outlet (kept equal to TempCalc by the grid).</summary>
        Public ReadOnly Property OutletTemperature As New DoubleSimVar(en_UnitEnum.TEMPERATURE)
        ''' <summary>Inlet temperature; its sign is given by InletTempSpec.</summary>
        Public ReadOnly Property InletTemp As New DoubleSimVar(en_UnitEnum.TEMPERATURE)
        Public Property InletTempSpec As en_TemperatureSpec = en_TemperatureSpec.NONE
        Public ReadOnly Property OrificeArea As New DoubleSimVar(en_UnitEnum.ORIFICE_AREA)
        Public Property OrificeCode As en_OrificeCode = en_OrificeCode.D
#End Region

#Region "Control valve coefficients"
        Public ReadOnly Property FL As New DoubleSimVar(en_UnitEnum.NONE)
        Public ReadOnly Property U As New DoubleSimVar(en_UnitEnum.NONE)
        Public ReadOnly Property C1 As New DoubleSimVar(en_UnitEnum.NONE)
        Public ReadOnly Property FF As New DoubleSimVar(en_UnitEnum.NONE)
        Public ReadOnly Property FP As New DoubleSimVar(en_UnitEnum.NONE)
        Public ReadOnly Property PO As New DoubleSimVar(en_UnitEnum.NONE)
#End Region

#Region "Tail pipe"
        Private m_Material As en_Material = en_Material.CarbonSteel

        ''' <summary>
        ''' Material of the tail pipe; setting it resets the roughness to the preferences' value for it.
        ''' </summary>
        Public Property Material As en_Material
            Get
                Return Me.m_Material
            End Get
            Set(ByVal value As en_Material)
                Me.m_Material = value
                Dim prefs As Preferences = FlarenetApplication.Instance.GetPreferences()
                Me.Roughness.InternalValue = If(value = en_Material.CarbonSteel, prefs.DefaultCsRoughness, prefs.DefaultSsRoughness).InternalValue
            End Set
        End Property
        Public ReadOnly Property Roughness As New DoubleSimVar(en_UnitEnum.SMALL_LENGTH, FlarenetApplication.Instance.GetPreferences().DefaultCsRoughness.InternalValue)
        Public Property NominalDiameter As String = "-"
        Public Property Schedule As String = String.Empty
        Public ReadOnly Property InternalDiameter As New DoubleSimVar(en_UnitEnum.SMALL_LENGTH)
        Public Property UsePipeClass As en_YesNo = en_YesNo.No
#End Region

        ''' <summary>
        ''' A copy with its own quantities and an empty flow path.
        ''' </summary>
        Friend Function Clone() As SourceData
            Dim copy As SourceData = DirectCast(Me.MemberwiseClone(), SourceData)
            For Each field As FieldInfo In GetType(SourceData).GetFields(BindingFlags.Instance Or BindingFlags.NonPublic)
                If field.FieldType Is GetType(DoubleSimVar) Then field.SetValue(copy, DirectCast(field.GetValue(Me), DoubleSimVar).Clone())
            Next
            copy.FlowPath = New Dictionary(Of Guid, UnitOperationBase)
            Return copy
        End Function

    End Class

End Namespace
