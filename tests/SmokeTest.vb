Imports Xunit

Public Class SmokeTest
    <Fact>
    Public Sub Builds()
        Assert.True(True)
    End Sub
End Class
