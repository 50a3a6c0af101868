''' <summary>
''' Drives NorterenSocket over loopback UDP and TCP and checks what arrives on each side. Sockets
''' opened through Opened hand every received message to Input, which queues it in mInbox, and
''' NextInput takes messages back in arrival order. Messages are framed by the separator "|" given
''' as the last constructor argument. Sent text carries the separator, and received text is expected
''' without it. Ports come from FreePort or from a TcpListener started on port zero.
''' </summary>
Public Class NorterenSocketTests
    ''' <summary>
    ''' Unbounded queue shared by the sockets of one test; xUnit builds a new instance for every
    ''' test, so it starts empty each time.
    ''' </summary>
    Private ReadOnly mInbox As New Concurrent.BlockingCollection(Of String)

    Private Sub Input(ByRef Sender As NorterenSocket, Data As String)
        mInbox.Add(Data)
    End Sub

    ''' <summary>
    ''' UTF-8 matters because the messages carry a non-ASCII letter; the socket is returned so that
    ''' creating and opening fit in one expression.
    ''' </summary>
    Private Function Opened(S As NorterenSocket) As NorterenSocket
        S.InputDelegate = AddressOf Input
        S.StreamEncoding = StreamEncodings.UTF8
        S.Open()
        Return S
    End Function

    Private Function Receiver(Port As Integer) As NorterenSocket
        ' A receiver takes its port as the third argument, while the sending sockets put the
        ' remote address and port fourth and fifth.
        Return Opened(New NorterenSocket(PortTypes.UDPReceiver, "localhost", Port, "", 0, 16384, 0, "|"))
    End Function

    Private Function TcpClient(Port As Integer) As NorterenSocket
        Return Opened(New NorterenSocket(PortTypes.TCPClient, "localhost", 0, "127.0.0.1", Port, 16384, 0, "|"))
    End Function

    ''' <summary>
    ''' Returns Nothing after five seconds, so a lost message fails the assertion instead of hanging
    ''' the run.
    ''' </summary>
    Private Function NextInput() As String
        Dim Data As String = Nothing
        mInbox.TryTake(Data, 5000)
        Return Data
    End Function

    ''' <summary>
    ''' Binding to port zero lets the system pick an unused port, which is released when the client
    ''' is disposed, so it is only likely to stay free.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Using U As New Net.Sockets.UdpClient(0)
            Return CType(U.Client.LocalEndPoint, Net.IPEndPoint).Port
        End Using
    End Function

    <Fact>
    Public Sub UdpAndTcpCarryMessagesBothWays()
        Dim Port As Integer = FreePort()
        Dim RX As NorterenSocket = Receiver(Port)
        Dim TX As New NorterenSocket(PortTypes.UDPTransmitter, "localhost", 0, "127.0.0.1", Port, 0, 0, "|")
        TX.StreamEncoding = StreamEncodings.UTF8
        TX.Open()
        ' The receiver is expected to strip the separator and to decode the two-byte letter
        ' intact.
        TX.Send("<Scoring Bib=""7"" Name=""Müller""/>|")
        Assert.Equal("<Scoring Bib=""7"" Name=""Müller""/>", NextInput())
        TX.Close()
        RX.Close()

        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        Dim TCP As NorterenSocket = TcpClient(CType(Listener.LocalEndpoint, Net.IPEndPoint).Port)
        Using Peer As Net.Sockets.TcpClient = Listener.AcceptTcpClient()
            Dim Stream As IO.Stream = Peer.GetStream()
            Dim B() As Byte = Text.Encoding.UTF8.GetBytes("<TimeOfDay>10:00:00</TimeOfDay>|")
            Stream.Write(B, 0, B.Length)
            Assert.Equal("<TimeOfDay>10:00:00</TimeOfDay>", NextInput())
            TCP.Send("<AddBibOnCourse Bib=""12""/>|")
            ' VB sizes arrays by upper bound, so R holds 101 bytes, room for the 27-byte frame,
            ' which is expected whole from a single Read.
            Dim R(100) As Byte
            Peer.ReceiveTimeout = 5000
            Assert.Equal("<AddBibOnCourse Bib=""12""/>|", Text.Encoding.UTF8.GetString(R, 0, Stream.Read(R, 0, R.Length)))
        End Using
        TCP.Close()
        Listener.Stop()
    End Sub

    <Fact>
    Public Sub SplitsOnSeparatorWithinAndAcrossDatagrams()
        Dim Port As Integer = FreePort()
        Dim RX As NorterenSocket = Receiver(Port)
        ' The 17 bytes go out as 13 and 4: the first datagram holds two whole messages and the
        ' start of the third.
        Dim B() As Byte = Text.Encoding.UTF8.GetBytes("<a/>|<b/>|<Mü/>|")
        Using U As New Net.Sockets.UdpClient()
            ' The second datagram starts in the middle of the two bytes of "ü".
            U.Send(B, 13, "127.0.0.1", Port)
            U.Send(B.Skip(13).ToArray(), B.Length - 13, "127.0.0.1", Port)
        End Using
        Assert.Equal({"<a/>", "<b/>", "<Mü/>"}, {NextInput(), NextInput(), NextInput()})
        ' No further message, such as an empty one after the final separator, may be queued.
        Assert.Equal(0, mInbox.Count)
        RX.Close()
    End Sub

    <Fact>
    Public Sub CloseFreesThePortForTheNextOpen()
        Dim Port As Integer = FreePort()
        Receiver(Port).Close()
        ' Mono sets SO_REUSEADDR on every socket; a probe without it binds only to a port that is free.
        Using Probe As New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Dgram, Net.Sockets.ProtocolType.Udp)
            Probe.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, Net.Sockets.SocketOptionName.ReuseAddress, False)
            ' Bind throws if the closed receiver still holds the port, which fails the test.
            Probe.Bind(New Net.IPEndPoint(Net.IPAddress.Any, Port))
        End Using
        Dim RX As NorterenSocket = Receiver(Port)
        Using U As New Net.Sockets.UdpClient()
            U.Send({65, 124}, 2, "127.0.0.1", Port)
        End Using
        Assert.Equal("A", NextInput())
        RX.Close()
    End Sub

    <Fact>
    Public Sub TcpClientConnectsWhenTheHostComesUpAndAgainAfterItCloses()
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        Dim Port As Integer = CType(Listener.LocalEndpoint, Net.IPEndPoint).Port
        Listener.Stop()
        Dim TCP As NorterenSocket = TcpClient(Port)
        TCP.Send("<AddBibOnCourse Bib=""1""/>|") ' refused: lost, not thrown
        Listener = New Net.Sockets.TcpListener(Net.IPAddress.Loopback, Port)
        Listener.Start()
        ' Round 1 needs a connection once the host listens; round 2 needs a new one after the
        ' first peer has been disposed.
        For Each Round As String In {"1", "2"}
            ' An async accept with a bounded Wait turns a client that never reconnects into a
            ' failure rather than a hang.
            Dim Accept As Threading.Tasks.Task(Of Net.Sockets.TcpClient) = Listener.AcceptTcpClientAsync()
            Assert.True(Accept.Wait(10000), "not connected in round " & Round)
            Using Peer As Net.Sockets.TcpClient = Accept.Result
                Dim B() As Byte = Text.Encoding.UTF8.GetBytes("<TimeOfDay>" & Round & "</TimeOfDay>|")
                Peer.GetStream().Write(B, 0, B.Length)
                Assert.Equal("<TimeOfDay>" & Round & "</TimeOfDay>", NextInput())
            End Using ' the host's side ends the connection
        Next
        TCP.Close()
        Listener.Stop()
    End Sub
End Class
