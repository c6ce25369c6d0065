''' <summary>
''' Asks for the database password. ShowDialog gives True on OK and False on Cancel or close;
''' the caller checks the typed text.
''' </summary>
Public Class ConfirmPassword

    Public Sub New()
        InitializeComponent()
    End Sub

    Public ReadOnly Property Password() As String
        Get
            Return Me.passwordBox.Password
        End Get
    End Property

    Private Sub OK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.DialogResult = True
    End Sub

End Class
