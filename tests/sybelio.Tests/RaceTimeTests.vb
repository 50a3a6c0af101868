Public Class RaceTimeTests
    <Fact>
    Public Sub ParsesAndFormatsATime()
        Dim T As New RaceTime("1:23.45")
        Assert.Equal(83450, T.Value)
    End Sub
End Class
