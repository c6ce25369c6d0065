Imports System.Configuration
Imports FlarenetFramework.Common

Namespace FlarenetFramework

    ''' <summary>
    ''' Unit labels, number formats and application settings.
    ''' </summary>
    Partial Public NotInheritable Class XmlUtility

        Private Sub New()
        End Sub

        ' Unit-type keys other than the en_UnitEnum names.
        Private Shared ReadOnly m_UnitAliases As New Dictionary(Of String, en_UnitEnum)(StringComparer.OrdinalIgnoreCase) From {
            {"RVS", en_UnitEnum.RHOV2}, {"Diameter", en_UnitEnum.SMALL_LENGTH}, {"Roughness", en_UnitEnum.SMALL_LENGTH},
            {"Area", en_UnitEnum.ORIFICE_AREA}, {"Duty", en_UnitEnum.ENERGY}, {"Elevation", en_UnitEnum.LENGTH}}

        ' Number formats: "ObjectType.Property" or "*.Property" (any object) or "ObjectType.*" (any property).
        Private Shared ReadOnly m_Formats As Dictionary(Of String, String) = BuildFormats(
            "f2=*.Pressure,*.PresCalc,*.PresAllow,*.TempCalc,*.OutletTemperature,*.InletTemp,*.Temperature,*.MassFlow," &
            "*.MolarFlow,*.VolumeFlow,*.Length,*.Elevation,*.Duty,*.OutletTemperatureSpecification,*.ThermalConductivity," &
            "*.InternalDiameter,*.WallThickness,*.Velocity,*.MassFlowRate,*.CurrentPressure,*.CurrentTemperature,Phase.MolWt,*.OutletPressure,*.BackPressureMargin",
            "f3=*.StaticPresDrop,*.TotalPresDrop,*.MachNo,*.FL,*.U,*.C1,*.FF,*.FP,*.PO,Phase.Density,Phase.Entropy,Phase.HeatCapacity",
            "f4=*.OrificeArea,Phase.Fraction,Phase.ThermCond,Phase.ZFactor",
            "f1=*.Noise", "f0=*.RhoV2", "e3=*.Roughness,Phase.SurfaceTension,Phase.Viscosity", "e4=Phase.Enthalpy",
            "f5=Composition.*")

        Private Shared Function BuildFormats(ByVal ParamArray groups() As String) As Dictionary(Of String, String)
            Dim formats As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each group As String In groups
                Dim parts() As String = group.Split("="c)
                For Each key As String In parts(1).Split(","c)
                    formats.Add(key, parts(0))
                Next
            Next
            Return formats
        End Function

        ''' <summary>
        ''' Unit label of a unit-type key in the open case's unit set (with no case, the preferences'
        ''' unit set); "" for a key without a unit.
        ''' Keys are en_UnitEnum names (any case, underscores optional, e.g. "MassFlow") or aliases
        ''' such as "RVS".
        ''' </summary>
        Public Shared Function GetUnitString(ByVal unitType As String) As String
            Dim kind As en_UnitEnum
            If Not TryGetUnitKind(unitType, kind) Then Return String.Empty
            Dim app As FlarenetApplication = FlarenetApplication.Instance
            Return UnitConversion.GetUnitLabel(kind, If(app.IsCaseExists, app.CurrentCase.GetCurrentUnit(), app.GetPreferences().Units))
        End Function

        Friend Shared Function TryGetUnitKind(ByVal unitType As String, ByRef kind As en_UnitEnum) As Boolean
            If String.IsNullOrEmpty(unitType) Then Return False
            If m_UnitAliases.TryGetValue(unitType, kind) Then Return True
            Dim key As String = unitType.Replace("_", "")
            For Each name As String In [Enum].GetNames(GetType(en_UnitEnum))
                If String.Equals(name.Replace("_", ""), key, StringComparison.OrdinalIgnoreCase) Then
                    kind = CType([Enum].Parse(GetType(en_UnitEnum), name), en_UnitEnum)
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Number format ("f2", "e3" …) of a property of an object type; "" when none is defined.
        ''' </summary>
        Public Shared Function GetFormat(ByVal objectType As String, ByVal propertyName As String) As String
            Dim format As String = Nothing
            If m_Formats.TryGetValue(objectType & "." & propertyName, format) OrElse
                m_Formats.TryGetValue("*." & propertyName, format) OrElse
                m_Formats.TryGetValue(objectType & ".*", format) Then
                Return format
            End If
            Return String.Empty
        End Function

        ''' <summary>
        ''' An application setting (appSettings of the application's .config file); "" when unset.
        ''' </summary>
        Public Shared Function GetAppConfigurationValue(ByVal key As String) As String
            Return If(ConfigurationManager.AppSettings(key), String.Empty)
        End Function

        ''' <summary>
        ''' True when the password equals the configured access password.
        ''' </summary>
        Public Shared Function VerifyPassword(ByVal password As String) As Boolean
            Return String.Equals(If(password, String.Empty), GetAppConfigurationValue("AccessPassword"), StringComparison.Ordinal)
        End Function

    End Class

End Namespace
