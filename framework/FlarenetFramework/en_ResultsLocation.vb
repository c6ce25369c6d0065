Namespace FlarenetFramework

    ''' <summary>
    ''' End of a unit operation at which a two-ended result is taken.
    ''' </summary>
    Public Enum en_ResultsLocation
        UpstreamTPBegin = 0
        DownstreamTPEnd = 1
    End Enum

    ''' <summary>
    ''' End of a pipe.
    ''' </summary>
    Public Enum ConnectionPosition
        From = 0
        [To] = 1
    End Enum

End Namespace
