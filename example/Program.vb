''' <summary>
''' Starts the example host: does the shell window's part for the library's screens.
''' </summary>
Public Module Program
    <STAThread>
    Public Sub Main()
        Dim app As New System.Windows.Application()
        app.Run(New System.Windows.Window() With {.Title = "WpfDialogs example"})
    End Sub
End Module
