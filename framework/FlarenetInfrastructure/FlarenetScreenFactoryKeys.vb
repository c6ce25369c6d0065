Namespace FlarenetInfrastructure

    ''' <summary>
    ''' Keys of the screen factories the host shell registers.
    ''' </summary>
    Public NotInheritable Class FlarenetScreenFactoryKeys

        ''' <summary>
        ''' Key of the data logger strip-chart screen.
        ''' </summary>
        Public Const StripChartScreenKey As String = "StripChartScreen"

    End Class

End Namespace
