Public Class Smoke
    <Fact>
    Public Sub Builds()
        Assert.True(TelviZa.App.IsNumeric(1.0))
        Assert.False(TelviZa.App.IsNumeric(Double.PositiveInfinity))
    End Sub
End Class
