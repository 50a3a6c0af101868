''' <summary>
''' Checks lane lookup in ShootingRange and how a ShootingLane marks hits in its five-target image.
''' </summary>
Public Class ShootingTests
    <Fact>
    Public Sub RangeLaneCountsHitsAndMisses()
        Dim Range As New ShootingRange
        Dim Lane As ShootingLane = Range(3)
        Assert.Equal(3, Lane.LaneNr)
        Lane.Hit(3)
        Lane.Hit(1)
        Lane.Failed()
        ' Each target shows the number of the shot that hit it: shot 1 hit target 3, shot 2 hit
        ' target 1, and the third shot missed.
        Assert.Equal("20100", Lane.TargetImage)
        Assert.Equal(3, Lane.Shots)
        Assert.Equal(1, Lane.Faults)
        Lane.Reset()
        Assert.Equal("00000", Lane.TargetImage)
        Assert.Equal(0, Lane.Shots + Lane.Faults)
    End Sub

    <Fact>
    Public Sub SecondHitKeepsTheMarkAndOutsideTargetsAreIgnored()
        Dim Lane As ShootingLane = (New ShootingRange).Lane(1)
        Lane.Hit(2)
        Lane.Hit(2)
        Lane.Hit(6)
        ' The repeated hit counts as a shot but keeps mark 1; target 6 neither marks nor counts.
        Assert.Equal("01000", Lane.TargetImage)
        Assert.Equal(2, Lane.Shots)
    End Sub

    <Fact>
    Public Sub LanesOutsideTheRangeAreNothing()
        Dim Range As New ShootingRange
        Assert.Null(Range(0))
        Assert.Null(Range(RacemanLimits.MAX_LANES + 1))
        Assert.NotNull(Range(RacemanLimits.MAX_LANES))
    End Sub
End Class
