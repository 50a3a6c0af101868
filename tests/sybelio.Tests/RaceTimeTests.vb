''' <summary>
''' Checks RaceTime, which keeps a time as whole milliseconds in Value with a count of decimals in
''' Preci, through parsing, formatting, arithmetic and cutting.
''' </summary>
Public Class RaceTimeTests
    <Fact>
    Public Sub ParsesAndFormatsATime()
        Dim T As New RaceTime("1:23.45")
        ' 1:23.45 is 60000 + 23000 + 450 = 83450 ms.
        Assert.Equal(83450, T.Value)
        Assert.Equal("1:23.45", T.ToString)
        Assert.Equal(" 00:01:23.450", T.FullTimeString)
        Assert.Equal("83.4", T.ToPoints(1))

        T.AddMinutes(1)
        T.AddSeconds(2)
        T.Add("0.55")
        T.Subtract("1:00")
        T.Subtract(1000)
        ' 83450 + 60000 + 2000 + 550 − 60000 − 1000 = 85000.
        Assert.Equal(85000, T.Value)
        ' The difference is this time minus the other: 85000 − 83000 gives +2.00.
        Assert.Equal("+2.00", T.GetDifferenceTo(83000))
        ' 3723456 ms is 1 h, 2 min and 3.456 s.
        Assert.Equal({1, 2, 3}, {New RaceTime(3723456).Hour, New RaceTime(3723456).Minute, New RaceTime(3723456).Second})
    End Sub

    <Fact>
    Public Sub NegativeTimeReadsBackItsOwnText()
        Dim Text As String = New RaceTime(-62500, 3).ToString
        Assert.Equal("-1:02.500", Text)
        Assert.Equal(-62500, New RaceTime(Text).Value)
        ' As points the sign comes once, also above minus one second.
        Assert.Equal({"-1.23", "-0.5"}, {New RaceTime(-1230).ToPoints(2), New RaceTime(-500).ToPoints(1)})
    End Sub

    <Fact>
    Public Sub DigitStringsAndPointsTakeTheirPrecision()
        Dim T As New RaceTime("12345", 2)
        ' With two decimals the digits split from the right into hundredths 45, seconds 23 and
        ' minutes 1, giving 83450.
        Assert.Equal(83450, T.Value)
        Assert.Equal(2, T.Preci)
        ' No more digits than Preci: no point is set, so the digits are whole seconds.
        T.FromTime("5", 2)
        Assert.Equal(5000, T.Value)
        T.FromPoints("12.5")
        Assert.Equal(12500, T.Value)
        Assert.Equal(1, T.Preci)
        T.Time = ""
        Assert.Equal(0, T.Value)
    End Sub

    <Fact>
    Public Sub PreciCutsWithoutRoundingAndFormattingCutsToo()
        Dim T As New RaceTime(12345)
        T.Preci = 1
        ' 12.345 s cut to tenths keeps 12.3 s, so Value becomes 12300.
        Assert.Equal(12300, T.Value)
        Dim N As New RaceTime(-12345)
        N.Preci = 1
        Assert.Equal(-12345, N.Value)

        Dim F As New RaceTime(83456)
        Assert.Equal("1:23", F.ToString(0))
        ' 83456 with one decimal shows .4, not the rounded .5.
        Assert.Equal("1:23.4", F.ToString(1))
        Assert.Equal("1:23.456", F.ToString(3))
        Assert.Equal("10:00", New RaceTime(600000).ToString(0))
        Assert.Equal("0.000", New RaceTime(0).ToString(3))
    End Sub

    <Fact>
    Public Sub DifferenceCutsTheOtherTimeAndCarriesTheSign()
        Dim T As New RaceTime(60000, 1)
        ' The other time 60049 is cut to tenths, 60000, before subtracting, so the difference is
        ' 0.0; 60000 − 62000 gives −2.0.
        Assert.Equal("0.0", T.GetDifferenceTo(60049))
        Assert.Equal("-2.0", T.GetDifferenceTo("1:02.0"))
    End Sub

    <Fact>
    Public Sub TicksNowIsTheTimeOfDay()
        ' CInt rounds to the nearest millisecond, so the range allows one millisecond of slack on
        ' each side.
        Dim Before As Integer = CInt(Date.Now.TimeOfDay.TotalMilliseconds) - 1
        Dim Ticks As Integer = RaceTime.TicksNow
        Assert.InRange(Ticks, Before, CInt(Date.Now.TimeOfDay.TotalMilliseconds) + 1)
    End Sub
End Class
