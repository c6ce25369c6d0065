Namespace FlarenetFramework

    ''' <summary>
    ''' Documentation of a case, printed in page headers.
    ''' </summary>
    Partial Public Class CaseDocumentation
        Public Property UserName As String = String.Empty
        Public Property JobCode As String = String.Empty
        Public Property Project As String = String.Empty
        Public Property Description As String = String.Empty
    End Class

End Namespace
