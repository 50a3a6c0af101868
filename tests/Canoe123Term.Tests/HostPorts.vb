''' <summary>
''' The timing host's side of the terminal's UDP ports in a test: sends a message as the host
''' does (one datagram, "|" appended) to the terminal's listening port, and reads what the
''' terminal sends to the host's port.
''' </summary>
Public Class HostPorts
    Implements IDisposable

    Private ReadOnly mListen As Net.Sockets.UdpClient
    Private ReadOnly mSend As New Net.Sockets.UdpClient()
    Private ReadOnly mViewerPort As Integer

    Public Sub New(Optional Backup As Boolean = False)
        mViewerPort = If(Backup, frmTerminal.VIEWER_BACKUP, frmTerminal.VIEWER_MAIN)
        mListen = New Net.Sockets.UdpClient(New Net.IPEndPoint(Net.IPAddress.Loopback, If(Backup, frmTerminal.TERMINAL_BACKUP, frmTerminal.TERMINAL_MAIN)))
    End Sub

    Public Sub Send(Xml As String)
        Dim B() As Byte = Text.Encoding.UTF8.GetBytes(Xml & "|")
        mSend.Send(B, B.Length, "127.0.0.1", mViewerPort)
    End Sub

    ''' <summary>The next message from the terminal without its "|", or Nothing after the timeout.</summary>
    Public Function Receive(Optional TimeoutMs As Integer = 5000) As String
        mListen.Client.ReceiveTimeout = TimeoutMs
        Dim From As Net.IPEndPoint = Nothing
        Try
            Dim Data As String = Text.Encoding.UTF8.GetString(mListen.Receive(From))
            Return If(Data.EndsWith("|"), Data.Substring(0, Data.Length - 1), Data)
        Catch ex As Net.Sockets.SocketException
            Return Nothing
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        mListen.Close()
        mSend.Close()
    End Sub
End Class
