Namespace FlarenetFramework

    ''' <summary>
    ''' The flare tip: the end of the network, where the flow leaves to the atmosphere.
    ''' </summary>
    Partial Public Class FlareTip
        Inherits UnitOperationBase

        Public Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub
    End Class

    ''' <summary>
    ''' A tee joining pipes.
    ''' </summary>
    Partial Public Class Tee
        Inherits UnitOperationBase

        Public Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub
    End Class

    ''' <summary>
    ''' A knock-out drum separating liquid from the flow.
    ''' </summary>
    Partial Public Class KODrum
        Inherits UnitOperationBase

        Public Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub
    End Class

End Namespace
