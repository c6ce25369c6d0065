Imports System.Reflection
Imports FlarenetFramework.Common

Namespace FlarenetFramework

    ''' <summary>
    ''' A pipe segment between two nodes (its From and To ends).
    ''' </summary>
    Partial Public Class Pipe
        Inherits UnitOperationBase

        Private m_From As UnitOperationBase
        Private m_To As UnitOperationBase

        Public Sub New(ByVal name As String)
            MyBase.New(name)
            Dim prefs As Preferences = FlarenetApplication.Instance.GetPreferences()
            Me.Roughness.InternalValue = prefs.DefaultCsRoughness.InternalValue
            Me.ThermalConductivity.InternalValue = prefs.DefaultCsThermalConductivity.InternalValue
        End Sub

#Region "Connections"
        ''' <summary>
        ''' Connects the pipe's From end to fromNode and its To end to toNode (flow normally runs From → To).
        ''' </summary>
        Public Sub Connect(ByVal fromNode As UnitOperationBase, ByVal toNode As UnitOperationBase)
            If TypeOf fromNode Is Pipe OrElse TypeOf toNode Is Pipe Then Throw New ArgumentException("A pipe connects to nodes, not to pipes.")
            If fromNode IsNot Nothing AndAlso fromNode Is toNode Then Throw New ArgumentException("A pipe cannot connect a node to itself.")
            Me.m_From = fromNode
            Me.m_To = toNode
        End Sub

        ''' <summary>
        ''' The node at the given end; Nothing when that end is not connected.
        ''' </summary>
        Public Function GetConnectionObjectByPosition(ByVal pos As ConnectionPosition) As UnitOperationBase
            Return If(pos = ConnectionPosition.From, Me.m_From, Me.m_To)
        End Function
#End Region

        ''' <summary>
        ''' Results per segment along the pipe; Nothing when the calculation left none.
        ''' </summary>
        Public Property DetailedResObj As Object

#Region "Data"
        Private m_Material As en_Material = en_Material.CarbonSteel

        ''' <summary>
        ''' Material of the pipe; setting it resets roughness and wall conductivity to the preferences' values for it.
        ''' </summary>
        Public Property Material As en_Material
            Get
                Return Me.m_Material
            End Get
            Set(ByVal value As en_Material)
                Me.m_Material = value
                Dim prefs As Preferences = FlarenetApplication.Instance.GetPreferences()
                Dim carbon As Boolean = value = en_Material.CarbonSteel
                Me.Roughness.InternalValue = If(carbon, prefs.DefaultCsRoughness, prefs.DefaultSsRoughness).InternalValue
                Me.ThermalConductivity.InternalValue = If(carbon, prefs.DefaultCsThermalConductivity, prefs.DefaultSsThermalConductivity).InternalValue
            End Set
        End Property

        Public ReadOnly Property Length As New DoubleSimVar(en_UnitEnum.LENGTH)
        ''' <summary>Rise of the To end above the From end.</summary>
        Public ReadOnly Property Elevation As New DoubleSimVar(en_UnitEnum.LENGTH)
        Public ReadOnly Property Roughness As New DoubleSimVar(en_UnitEnum.SMALL_LENGTH)
        ''' <summary>Thermal conductivity of the pipe wall.</summary>
        Public ReadOnly Property ThermalConductivity As New DoubleSimVar(en_UnitEnum.THERMAL_CONDUCTIVITY)
        ''' <summary>Nominal size, "-" when the internal diameter is given directly.</summary>
        Public Property NominalDiameter As String = "-"
        Public Property Schedule As String = String.Empty
        Public ReadOnly Property InternalDiameter As New DoubleSimVar(en_UnitEnum.SMALL_LENGTH)
        Public ReadOnly Property WallThickness As New DoubleSimVar(en_UnitEnum.SMALL_LENGTH)
        ''' <summary>Sizes come from the case's pipe class instead of the standard sizes.</summary>
        Public Property UsePipeClass As en_YesNo = en_YesNo.No
        ''' <summary>Heat added to the fluid; exclusive with OutletTemperatureSpecification.</summary>
        Public ReadOnly Property Duty As New DoubleSimVar(en_UnitEnum.ENERGY)
        ''' <summary>Required outlet temperature; exclusive with Duty.</summary>
        Public ReadOnly Property OutletTemperatureSpecification As New DoubleSimVar(en_UnitEnum.TEMPERATURE)
#End Region

        ''' <summary>
        ''' A pipe's length and internal diameter must be greater than zero.
        ''' </summary>
        Protected Overrides Function CheckValue(ByVal prop As PropertyInfo, ByVal target As Object, ByVal value As Object) As String
            If target Is Me AndAlso (prop.Name = "Length" OrElse prop.Name = "InternalDiameter") AndAlso
                CDbl(value) <> SimVarBase(Of Double).UnsetValue AndAlso CDbl(value) <= 0 Then
                Return String.Format("{0} must be greater than 0.", prop.Name)
            End If
            Return MyBase.CheckValue(prop, target, value)
        End Function

    End Class

End Namespace
