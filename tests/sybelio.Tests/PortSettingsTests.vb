''' <summary>
''' Checks that clsPortSettings writes its fields as one colon-separated Settings string and reads
''' the same fields back from such a string.
''' </summary>
Public Class PortSettingsTests
    <Fact>
    Public Sub SettingsStringGoesBothWays()
        Dim P As New clsPortSettings
        P.PortType = PortTypes.TCPClient
        P.PortNr = 27333
        P.Baudrate = 19200
        P.Parity = "e"
        P.Handshaking = "r"
        P.HostName = "timer1"
        P.Encoding = StreamEncodings.UTF8
        Assert.Equal("TCPClient:27333:19200:8:1:e:r:timer1:UTF8:", P.Settings)

        Dim Q As New clsPortSettings(P.Settings)
        Assert.Equal(P.Settings, Q.Settings)
        Assert.Equal(PortTypes.TCPClient, Q.PortType)
        Assert.Equal("timer1", Q.HostName)
    End Sub

    <Fact>
    Public Sub BadPortNumberStopsButBadBaudSkipsOnlyItsField()
        ' A port number that is not a number ends parsing, so Baudrate stays zero; a bad baud rate
        ' zeroes only its own field, and Databits is still read.
        Dim P As New clsPortSettings("Serial:x:4800")
        Assert.Equal(PortTypes.Serial, P.PortType)
        Assert.Equal(0, P.PortNr)
        Assert.Equal(0, P.Baudrate)

        Dim Q As New clsPortSettings("Serial:3:fast:7")
        Assert.Equal(3, Q.PortNr)
        Assert.Equal(0, Q.Baudrate)
        Assert.Equal(7, Q.Databits)
    End Sub
End Class
