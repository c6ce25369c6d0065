Imports System.Globalization
Imports System.Reflection
Imports FlarenetFramework.Common

Namespace FlarenetFramework

    ''' <summary>
    ''' Base of the named model objects. Properties are set and validated by name or by a dotted
    ''' path ("SrcData.TempCalc"); the value may be text, a Boolean, an enum member name, a number
    ''' or the unset value (-32767 or "", which clears a Double quantity).
    ''' </summary>
    Partial Public MustInherit Class BaseObject

        Private m_Name As String = String.Empty

        ''' <summary>
        ''' Name of the object.
        ''' </summary>
        Public Overridable Property Name As String
            Get
                Return Me.m_Name
            End Get
            Set(ByVal value As String)
                Me.m_Name = value
            End Set
        End Property

        ''' <summary>
        ''' Sets the property named by key (a dotted path from this object) to value.
        ''' </summary>
        Public Overridable Sub SetPropertyValue(ByVal key As String, ByVal value As Object)
            Dim target As Object = Nothing
            Dim prop As PropertyInfo = Me.ResolvePath(key, target)
            Dim converted As Object = ConvertValue(prop, value)
            If prop.PropertyType Is GetType(DoubleSimVar) Then
                DirectCast(prop.GetValue(target, Nothing), DoubleSimVar).Value = CDbl(converted)
            Else
                prop.SetValue(target, converted, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Checks a value for the property named by key: "" when valid, otherwise the message.
        ''' </summary>
        Public Overridable Function Validate(ByVal key As String, ByVal value As Object, Optional ByVal index As Integer = 0) As String
            Try
                Dim target As Object = Nothing
                Dim prop As PropertyInfo = Me.ResolvePath(key, target)
                Return Me.CheckValue(prop, target, ConvertValue(prop, value))
            Catch ex As ArgumentException
                Return ex.Message
            Catch ex As FormatException
                Return ex.Message
            Catch ex As OverflowException
                Return ex.Message
            End Try
        End Function

        ''' <summary>
        ''' Checks a value edited in a grid: "" when valid, otherwise the message.
        ''' </summary>
        Public Overridable Function ValidateForView(ByVal key As String, ByVal value As Object, Optional ByVal index As Integer = 0) As String
            Return Me.Validate(key, value, index)
        End Function

        ''' <summary>
        ''' True when another object of the same kind in the case has this name.
        ''' </summary>
        Protected Overridable Function IsNameTaken(ByVal name As String) As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Rules on a converted value; "" when it is allowed. A name must be given and free.
        ''' Quantities that can only be positive (absolute pressure and temperature, flows,
        ''' sizes …) refuse negative values.
        ''' </summary>
        Protected Overridable Function CheckValue(ByVal prop As PropertyInfo, ByVal target As Object, ByVal value As Object) As String
            If target Is Me AndAlso prop.Name = "Name" Then
                Dim name As String = CStr(value).Trim()
                If name.Length = 0 Then Return "A name is required."
                If Me.IsNameTaken(name) Then Return String.Format("The name {0} is already used.", name)
            End If
            If prop.PropertyType IsNot GetType(DoubleSimVar) OrElse CDbl(value) = SimVarBase(Of Double).UnsetValue Then Return String.Empty
            Dim var As DoubleSimVar = DirectCast(prop.GetValue(target, Nothing), DoubleSimVar)
            Select Case var.UnitKind
                Case en_UnitEnum.NONE, en_UnitEnum.LENGTH, en_UnitEnum.PRESSURE_DROP, en_UnitEnum.ENERGY, en_UnitEnum.VELOCITY
                    Return String.Empty
            End Select
            Dim units As en_Units = FlarenetApplication.Instance.CurrentCase.GetCurrentUnit()
            If UnitConversion.GetValueFromCurrentToInternal(CDbl(value), var.UnitKind, units) < 0 Then
                Return String.Format(CultureInfo.CurrentCulture, "{0} must not be below {1} {2}.", prop.Name,
                                     UnitConversion.GetValueFromInternalToCurrent(0, var.UnitKind, units), UnitConversion.GetUnitLabel(var.UnitKind, units))
            End If
            Return String.Empty
        End Function

        ''' <summary>
        ''' Finds the property at the end of a dotted path and the object that holds it.
        ''' </summary>
        Private Function ResolvePath(ByVal key As String, ByRef target As Object) As PropertyInfo
            If String.IsNullOrEmpty(key) Then Throw New ArgumentException("No property given.")
            Dim parts() As String = key.Split("."c)
            target = Me
            Dim prop As PropertyInfo = Nothing
            For i As Integer = 0 To parts.Length - 1
                If target Is Nothing Then Exit For
                prop = target.GetType().GetProperty(parts(i).Trim(), BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                If prop Is Nothing OrElse prop.GetIndexParameters().Length > 0 Then Exit For
                If i = parts.Length - 1 Then
                    If prop.CanWrite OrElse prop.PropertyType Is GetType(DoubleSimVar) Then Return prop
                    Throw New ArgumentException(String.Format("{0} cannot be changed.", key))
                End If
                target = prop.GetValue(target, Nothing)
            Next
            Throw New ArgumentException(String.Format("{0} has no property {1}.", Me.GetType().Name, key))
        End Function

        ''' <summary>
        ''' Converts a value given as text, Boolean, number or enum name to the property's type.
        ''' For a DoubleSimVar the result is the Double in the current unit set.
        ''' </summary>
        Private Shared Function ConvertValue(ByVal prop As PropertyInfo, ByVal value As Object) As Object
            Dim type As Type = prop.PropertyType
            If TypeOf value Is DBNull Then value = Nothing
            Dim text As String = TryCast(value, String)
            If text IsNot Nothing Then text = text.Trim()

            If type Is GetType(DoubleSimVar) OrElse type Is GetType(Double) Then
                If value Is Nothing OrElse (text IsNot Nothing AndAlso text.Length = 0) Then Return SimVarBase(Of Double).UnsetValue
                If text Is Nothing Then Return Convert.ToDouble(value, CultureInfo.CurrentCulture)
                Dim number As Double
                If Double.TryParse(text, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.CurrentCulture, number) Then Return number
                Throw New FormatException(String.Format("'{0}' is not a valid number for {1}.", text, prop.Name))
            ElseIf type.IsEnum Then
                If text IsNot Nothing Then
                    Dim name As String = [Enum].GetNames(type).FirstOrDefault(Function(n) String.Equals(n, text, StringComparison.OrdinalIgnoreCase))
                    If name Is Nothing Then Throw New FormatException(String.Format("'{0}' is not a valid value for {1}.", text, prop.Name))
                    Return [Enum].Parse(type, name)
                End If
                If value IsNot Nothing Then Return [Enum].ToObject(type, value)
            ElseIf type Is GetType(Boolean) Then
                Dim parsed As Boolean
                If text Is Nothing AndAlso value IsNot Nothing Then Return Convert.ToBoolean(value, CultureInfo.CurrentCulture)
                If Boolean.TryParse(text, parsed) Then Return parsed
                Throw New FormatException(String.Format("'{0}' is not True or False for {1}.", text, prop.Name))
            ElseIf type Is GetType(String) Then
                If value Is Nothing Then Return String.Empty
                Return value.ToString()
            ElseIf value IsNot Nothing AndAlso type.IsInstanceOfType(value) Then
                Return value
            ElseIf value IsNot Nothing AndAlso GetType(IConvertible).IsAssignableFrom(type) Then
                Return Convert.ChangeType(If(text, value), type, CultureInfo.CurrentCulture)
            End If
            Throw New FormatException(String.Format("'{0}' is not a valid value for {1}.", value, prop.Name))
        End Function

    End Class

End Namespace
