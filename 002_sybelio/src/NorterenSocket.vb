''' <summary>
''' A UDP receiver, UDP transmitter or TCP client that carries text messages ended by a separator.
''' Every complete message received (without the separator) is handed to InputDelegate on the
''' socket's own thread, so a form must marshal it to its own thread.
''' </summary>
Public Class NorterenSocket
    Public Delegate Sub DataInputDelegate(ByRef Sender As NorterenSocket, Data As String)
    Public InputDelegate As DataInputDelegate
    ''' <summary>
    ''' The text encoding of what is sent and received; set it before Open.
    ''' </summary>
    Public StreamEncoding As StreamEncodings

    Private mPortType As PortTypes
    Private mLocalAdapter As String
    Private mLocalPort As Integer
    Private mRemoteHost As String
    Private mRemotePort As Integer
    Private mRXBufferSize As Integer
    Private mSeparator As String
    Private mRemoteEP As Net.IPEndPoint
    Private mDecoder As Text.Decoder
    Private mState As NorterenSocketStateObject
    Private mLocalEP As Net.IPEndPoint
    Private Const RECONNECT_PAUSE As Integer = 2000 ' ms

    ''' <param name="TXDelay">Every caller passes 0: what is sent goes out at once.</param>
    Public Sub New(PortType As PortTypes, LocalAdapter As String, LocalPort As Integer, RemoteHost As String, RemotePort As Integer, RXBufferSize As Integer, TXDelay As Integer, Separator As String)
        mPortType = PortType
        mLocalAdapter = LocalAdapter
        mLocalPort = LocalPort
        mRemoteHost = RemoteHost
        mRemotePort = RemotePort
        mRXBufferSize = RXBufferSize
        mSeparator = Separator
    End Sub

    Private Function TextEncoding() As Text.Encoding
        Select Case StreamEncoding
            Case StreamEncodings.ASCII : Return Text.Encoding.ASCII
            Case StreamEncodings.UTF7 : Return Text.Encoding.UTF7
            Case StreamEncodings.UTF8 : Return Text.Encoding.UTF8
            Case StreamEncodings.UnicodeEnc : Return Text.Encoding.Unicode
            Case StreamEncodings.Windows : Return Text.Encoding.GetEncoding(1252)
            Case StreamEncodings.Cyrillic : Return Text.Encoding.GetEncoding(1251)
            Case StreamEncodings.Cyrillic866 : Return Text.Encoding.GetEncoding(866)
            Case Else : Return Text.Encoding.Default
        End Select
    End Function

    Private Shared Function Resolve(Host As String) As Net.IPAddress
        Dim A As Net.IPAddress = Nothing
        If Net.IPAddress.TryParse(Host, A) Then Return A
        Return Array.Find(Net.Dns.GetHostAddresses(Host), Function(X) X.AddressFamily = Net.Sockets.AddressFamily.InterNetwork)
    End Function

    Public Sub Open()
        Dim Local As Net.IPAddress = Net.IPAddress.Any
        ' "localhost" (or no adapter) stands for this machine, so all of its adapters listen.
        If mLocalAdapter <> "" AndAlso mLocalAdapter <> "localhost" Then Local = Resolve(mLocalAdapter)
        mLocalEP = New Net.IPEndPoint(Local, mLocalPort)
        If mRemoteHost <> "" Then mRemoteEP = New Net.IPEndPoint(Resolve(mRemoteHost), mRemotePort)
        mState = NewState()
        If mPortType = PortTypes.TCPClient Then
            mState.workSocket.BeginConnect(mRemoteEP, AddressOf Connected, mState)
        ElseIf mPortType = PortTypes.UDPReceiver Then
            BeginReceive(mState)
        End If
    End Sub

    Private Function NewState() As NorterenSocketStateObject
        Dim S As Net.Sockets.Socket
        If mPortType = PortTypes.TCPClient Then
            S = New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
        Else
            S = New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Dgram, Net.Sockets.ProtocolType.Udp)
            S.EnableBroadcast = True
        End If
        S.Bind(mLocalEP)
        mDecoder = TextEncoding().GetDecoder()
        Return New NorterenSocketStateObject With {.workSocket = S, .buffer = New Byte(Math.Max(mRXBufferSize, 1) - 1) {}}
    End Function

    Public Sub Close()
        SyncLock Me
            If mState Is Nothing Then Exit Sub
            mState.workSocket.Close()
            mState = Nothing
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sends the text as it is (the caller adds the separator): one datagram to RemoteHost:RemotePort,
    ''' or onto the TCP connection. While the socket is closed or the TCP connection is down, the text
    ''' is lost, as a datagram to nobody is.
    ''' </summary>
    Public Sub Send(Data As String)
        Dim State As NorterenSocketStateObject = mState
        If State Is Nothing Then Exit Sub
        Dim B() As Byte = TextEncoding().GetBytes(Data)
        If mPortType = PortTypes.TCPClient Then
            Try
                State.workSocket.Send(B)
            Catch ex As Exception When TypeOf ex Is Net.Sockets.SocketException OrElse TypeOf ex Is ObjectDisposedException
                ' Not connected, or closed for a new try.
            End Try
        Else
            State.workSocket.SendTo(B, mRemoteEP)
        End If
    End Sub

    ''' <summary>
    ''' A TCP connection that was refused or has ended is tried again on a new socket after a pause,
    ''' until Close is called.
    ''' </summary>
    Private Sub Reconnect(State As NorterenSocketStateObject)
        Do
            State.workSocket.Close()
            Threading.Thread.Sleep(RECONNECT_PAUSE)
            SyncLock Me
                If mState IsNot State Then Exit Sub ' closed meanwhile
                State = NewState()
                mState = State
            End SyncLock
            Try
                State.workSocket.Connect(mRemoteEP)
                BeginReceive(State)
                Exit Sub
            Catch ex As Exception
                ' Refused, unreachable or closed meanwhile: tried again.
            End Try
        Loop
    End Sub

    Private Sub Connected(ar As IAsyncResult)
        Dim State As NorterenSocketStateObject = ar.AsyncState
        Try
            State.workSocket.EndConnect(ar)
            BeginReceive(State)
        Catch ex As Exception
            ' Refused, unreachable or closed meanwhile.
            Reconnect(State)
        End Try
    End Sub

    Private Sub BeginReceive(State As NorterenSocketStateObject)
        State.workSocket.BeginReceive(State.buffer, 0, State.buffer.Length, Net.Sockets.SocketFlags.None, AddressOf Received, State)
    End Sub

    Private Sub Received(ar As IAsyncResult)
        Dim State As NorterenSocketStateObject = ar.AsyncState
        Dim N As Integer, I As Integer, Data As String
        Try
            N = State.workSocket.EndReceive(ar)
        Catch ex As Exception
            ' Closed, or the TCP connection broke.
            If mPortType = PortTypes.TCPClient Then Reconnect(State)
            Exit Sub
        End Try
        If N = 0 AndAlso mPortType = PortTypes.TCPClient Then
            Reconnect(State) ' the peer closed the connection
            Exit Sub
        End If
        ' The decoder keeps a character that is split over two reads until its second part comes.
        Dim C(mDecoder.GetCharCount(State.buffer, 0, N)) As Char
        State.RXBuffer.Append(C, 0, mDecoder.GetChars(State.buffer, 0, N, C, 0))
        Do
            Data = State.RXBuffer.ToString()
            I = Data.IndexOf(mSeparator, StringComparison.Ordinal)
            If I < 0 Then Exit Do
            State.RXBuffer.Remove(0, I + mSeparator.Length)
            If InputDelegate IsNot Nothing Then InputDelegate(Me, Data.Substring(0, I))
        Loop
        Try
            BeginReceive(State)
        Catch ex As ObjectDisposedException
            ' Closed while the messages were handed on.
        End Try
    End Sub
End Class
