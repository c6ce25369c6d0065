Namespace FlarenetFramework

    ''' <summary>
    ''' Base of the simulation variables: a value of type T that may be unset.
    ''' </summary>
    Public MustInherit Class SimVarBase(Of T)

        ''' <summary>
        ''' The value meaning "no value / not calculated" (-32767 converted to T).
        ''' </summary>
        Public Shared ReadOnly UnsetValue As T = CType(Convert.ChangeType(-32767, GetType(T), Globalization.CultureInfo.InvariantCulture), T)

        ''' <summary>
        ''' The value as the user sees it.
        ''' </summary>
        Public MustOverride Property Value As T

        ''' <summary>
        ''' True when the variable holds a value.
        ''' </summary>
        Public Overridable ReadOnly Property IsSet As Boolean
            Get
                Return Not Object.Equals(Me.Value, UnsetValue)
            End Get
        End Property

    End Class

End Namespace
