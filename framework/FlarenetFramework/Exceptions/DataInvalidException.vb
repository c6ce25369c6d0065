Namespace FlarenetFramework.Exceptions

    ''' <summary>
    ''' Raised when a value given to a model object is not valid for it.
    ''' </summary>
    Public Class DataInvalidException
        Inherits System.Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace
