Namespace FlarenetFramework

    Partial Public Class NetworkCase

        Private m_PipeSizes As PipeSizeList

        ''' <summary>
        ''' The case's pipe sizes, read from the pipe-schedule database on first use.
        ''' </summary>
        Public ReadOnly Property PipeSizes As PipeSizeList
            Get
                If Me.m_PipeSizes Is Nothing Then
                    Me.m_PipeSizes = New PipeSizeList()
                End If
                Return Me.m_PipeSizes
            End Get
        End Property

    End Class

End Namespace
