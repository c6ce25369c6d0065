Imports FlarenetFramework.Common

Namespace FlarenetFramework.UnitConversion

    ''' <summary>
    ''' Converts values between the internal (SI) units and the units of a unit set.
    ''' A value in a unit set = internal value * factor + offset. -32767 (no value) is never converted.
    ''' </summary>
    Public Module UnitConverter

        ''' <summary>
        ''' Compared by exact equality, so only exactly -32767 bypasses conversion; a value that is
        ''' merely close to it is scaled like any other.
        ''' </summary>
        Private Const NoValue As Double = -32767

        ''' <summary>
        ''' A unit of one kind in one unit set. It is a Structure, so TryGetSpec hands back a copy.
        ''' Label is the text GetUnitLabel returns.
        ''' </summary>
        Private Structure UnitSpec
            Public Label As String
            Public Factor As Double
            Public Offset As Double
        End Structure

        ' Per kind: label|factor|offset for U_SI, Metric, NonStandardMetric, Imperial, NonStandardImperial.
        Private ReadOnly m_Specs As Dictionary(Of en_UnitEnum, UnitSpec()) = BuildSpecs(
            en_UnitEnum.PRESSURE, "Pa|1|0;bar|1E-05|0;kPa|0.001|0;psia|1.450377E-04|0;psia|1.450377E-04|0",
            en_UnitEnum.PRESSURE_DROP, "Pa|1|0;bar|1E-05|0;kPa|0.001|0;psi|1.450377E-04|0;psi|1.450377E-04|0",
            en_UnitEnum.TEMPERATURE, "K|1|0;C|1|-273.15;C|1|-273.15;F|1.8|-459.67;F|1.8|-459.67",
            en_UnitEnum.MASS_FLOW, "kg/s|1|0;kg/h|3600|0;kg/h|3600|0;lb/h|7936.641|0;lb/s|2.204623|0",
            en_UnitEnum.MOLAR_FLOW, "kgmole/s|1|0;kgmole/h|3600|0;kgmole/h|3600|0;lbmole/h|7936.641|0;lbmole/s|2.204623|0",
            en_UnitEnum.VOLUME_FLOW, "m3/s|1|0;m3/h|3600|0;m3/h|3600|0;ft3/h|127132.8|0;ft3/min|2118.88|0",
            en_UnitEnum.LENGTH, "m|1|0;m|1|0;m|1|0;ft|3.28084|0;ft|3.28084|0",
            en_UnitEnum.SMALL_LENGTH, "m|1|0;mm|1000|0;mm|1000|0;in|39.37008|0;in|39.37008|0",
            en_UnitEnum.ORIFICE_AREA, "m2|1|0;mm2|1000000|0;cm2|10000|0;in2|1550.003|0;in2|1550.003|0",
            en_UnitEnum.VELOCITY, "m/s|1|0;m/s|1|0;m/s|1|0;ft/s|3.28084|0;ft/s|3.28084|0",
            en_UnitEnum.RHOV2, "kg/m/s2|1|0;kg/m/s2|1|0;kg/m/s2|1|0;lb/ft/s2|0.6719689|0;lb/ft/s2|0.6719689|0",
            en_UnitEnum.NOISE, "dB|1|0;dB|1|0;dB|1|0;dB|1|0;dB|1|0",
            en_UnitEnum.ENERGY, "W|1|0;kW|0.001|0;kJ/h|3.6|0;Btu/h|3.412142|0;Btu/h|3.412142|0",
            en_UnitEnum.THERMAL_CONDUCTIVITY, "W/m/K|1|0;W/m/C|1|0;W/m/C|1|0;Btu/h/ft/F|0.5777893|0;Btu/h/ft/F|0.5777893|0",
            en_UnitEnum.DENSITY, "kg/m3|1|0;kg/m3|1|0;kg/m3|1|0;lb/ft3|0.06242796|0;lb/ft3|0.06242796|0",
            en_UnitEnum.TIME, "s|1|0;s|1|0;s|1|0;s|1|0;s|1|0",
            en_UnitEnum.ENTHALPY, "J/kg|1|0;kJ/kg|0.001|0;kJ/kg|0.001|0;Btu/lb|4.299226E-04|0;Btu/lb|4.299226E-04|0",
            en_UnitEnum.ENTROPY, "J/kg/K|1|0;kJ/kg/C|0.001|0;kJ/kg/C|0.001|0;Btu/lb/F|2.388459E-04|0;Btu/lb/F|2.388459E-04|0",
            en_UnitEnum.HEAT_CAPACITY, "J/kg/K|1|0;kJ/kg/C|0.001|0;kJ/kg/C|0.001|0;Btu/lb/F|2.388459E-04|0;Btu/lb/F|2.388459E-04|0",
            en_UnitEnum.SURFACE_TENSION, "N/m|1|0;dyne/cm|1000|0;dyne/cm|1000|0;lbf/ft|0.06852177|0;dyne/cm|1000|0",
            en_UnitEnum.VISCOSITY, "Pa.s|1|0;cP|1000|0;cP|1000|0;lb/ft/s|0.6719689|0;cP|1000|0")

        Private Function BuildSpecs(ByVal ParamArray items() As Object) As Dictionary(Of en_UnitEnum, UnitSpec())
            Dim specs As New Dictionary(Of en_UnitEnum, UnitSpec())
            ' The items alternate between a kind and its spec string, so each pass of the loop
            ' reads a pair at i and i + 1.
            For i As Integer = 0 To items.Length - 1 Step 2
                Dim sets() As String = CStr(items(i + 1)).Split(";"c)
                Dim list(sets.Length - 1) As UnitSpec
                ' An entry's position j in the string becomes its index in the array. TryGetSpec
                ' later looks it up by the numeric value of en_Units, so the order of the five
                ' entries has to follow that enum.
                For j As Integer = 0 To sets.Length - 1
                    Dim parts() As String = sets(j).Split("|"c)
                    list(j).Label = parts(0)
                    ' Parsing uses the invariant culture, so "1E-05" and "-273.15" read the same
                    ' under any user culture. For example, "C|1|-273.15" gives Label "C", Factor 1
                    ' and Offset -273.15.
                    list(j).Factor = Double.Parse(parts(1), Globalization.CultureInfo.InvariantCulture)
                    list(j).Offset = Double.Parse(parts(2), Globalization.CultureInfo.InvariantCulture)
                Next
                ' Dictionary.Add throws on a kind that is listed twice, which would make the
                ' module's initialization fail.
                specs.Add(CType(items(i), en_UnitEnum), list)
            Next
            Return specs
        End Function

        ''' <summary>
        ''' Converts an internal (SI) value to the given unit set.
        ''' </summary>
        Public Function GetValueFromInternalToCurrent(ByVal value As Double, ByVal kind As en_UnitEnum, ByVal units As en_Units) As Double
            Dim spec As UnitSpec = Nothing
            ' A kind missing from the table returns the value unchanged. Example: 300 K with the
            ' spec "F|1.8|-459.67" gives 300 * 1.8 - 459.67 = 80.33.
            If value = NoValue OrElse Not TryGetSpec(kind, units, spec) Then Return value
            Return value * spec.Factor + spec.Offset
        End Function

        ''' <summary>
        ''' Converts a value in the given unit set to the internal (SI) unit.
        ''' </summary>
        Friend Function GetValueFromCurrentToInternal(ByVal value As Double, ByVal kind As en_UnitEnum, ByVal units As en_Units) As Double
            Dim spec As UnitSpec = Nothing
            ' As in the forward conversion, a missing kind and the sentinel both pass through
            ' unchanged.
            If value = NoValue OrElse Not TryGetSpec(kind, units, spec) Then Return value
            ' This is the exact inverse of the forward formula: (80.33 + 459.67) / 1.8 = 300 K.
            ' Every factor in the table is nonzero, so the division is defined.
            Return (value - spec.Offset) / spec.Factor
        End Function

        ''' <summary>
        ''' Unit label of a kind of quantity in a unit set; "" for a kind without a unit.
        ''' </summary>
        Friend Function GetUnitLabel(ByVal kind As en_UnitEnum, ByVal units As en_Units) As String
            Dim spec As UnitSpec = Nothing
            ' A kind absent from m_Specs has no label and falls through to "".
            If TryGetSpec(kind, units, spec) Then Return spec.Label
            Return String.Empty
        End Function

        Private Function TryGetSpec(ByVal kind As en_UnitEnum, ByVal units As en_Units, ByRef spec As UnitSpec) As Boolean
            Dim list() As UnitSpec = Nothing
            If Not m_Specs.TryGetValue(kind, list) Then Return False
            ' The unit set is used directly as an array index. A value outside 0 to 4 raises
            ' IndexOutOfRangeException instead of returning False.
            spec = list(CInt(units))
            Return True
        End Function

    End Module

End Namespace
