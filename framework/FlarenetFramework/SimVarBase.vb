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

    End Class

End Namespace
