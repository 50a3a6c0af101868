''' <summary>
''' Checks the Tools framing helpers: rbMsg builds a frame led by STX, rbParse reads it back, and
''' the hex and station codings round-trip.
''' </summary>
Public Class RaceBusTests
    <Fact>
    Public Sub ParseReadsBackWhatMsgBuilt()
        Dim Msg As String = Tools.rbMsg(RaceBusCommand.MESSAGE, "Hello", 41, "12345678")
        Assert.Equal(ASCIIBinary.STX, Msg(0))
        ' The four characters after STX give the length of the whole frame, trailing ETX included.
        Assert.Equal(Msg.Length, CInt(Msg.Substring(1, 4)))

        ' A receiving socket splits the stream on ETX and hands on the frame without it.
        Dim Cmd As RaceBusCommand, Data As String = "", Sys As String = "", CfgId As String = "", Stamp As String = "", SeqNr As Integer
        Assert.True(Tools.rbParse(Msg.TrimEnd(ASCIIBinary.ETX), Cmd, Data, Sys, CfgId, Stamp, SeqNr))
        Assert.Equal(RaceBusCommand.MESSAGE, Cmd)
        Assert.Equal("Hello", Data)
        ' The sequence number passed as 41 is expected back as 42.
        Assert.Equal(42, SeqNr)
        Assert.Equal("12345678", CfgId)
        Dim Sent As Date = Date.ParseExact(Stamp, "ddMMyyyyHHmmss", Globalization.CultureInfo.InvariantCulture)
        ' The stamp holds whole seconds of local time, so it may trail the clock; a minute covers
        ' a slow run.
        Assert.InRange((Date.Now - Sent).TotalSeconds, -1, 60)
    End Sub

    <Fact>
    Public Sub NoCommandGivesNothingAndShortFramesAreRefused()
        Assert.Null(Tools.rbMsg(0, "", 1, ""))
        Dim Cmd As RaceBusCommand, Data As String = "", Sys As String = "", CfgId As String = "", Stamp As String = "", SeqNr As Integer
        ' A frame far shorter than any header and a 40-character string without STX are both
        ' refused.
        Assert.False(Tools.rbParse(ASCIIBinary.STX & "0010", Cmd, Data, Sys, CfgId, Stamp, SeqNr))
        Assert.False(Tools.rbParse(New String("x"c, 40), Cmd, Data, Sys, CfgId, Stamp, SeqNr))
    End Sub

    <Fact>
    Public Sub HexAndStationCodingRoundTrip()
        Assert.Equal(&H46, Tools.dHex("46"))
        Assert.Equal(0, Tools.dHex("zz"))
        ' Each station packed with 5 by codN must decode to itself and to 5.
        For Each Stn As Integer In {0, 150, 36863}
            Dim Code As String = Tools.codN(Stn, 5)
            Assert.Equal(Stn, Tools.decStn(Code))
            Assert.Equal(5, Tools.decRI(Code))
        Next
        Assert.Equal(0, Tools.decRI(Tools.codN(7)))
    End Sub
End Class
