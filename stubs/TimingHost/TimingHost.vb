' Stand-in for the timing computer's program (the host the Canoe123 terminal talks to); it is not
' part of the project and has no race logic. It sends each line of a file (or of standard input
' with "-") as one message with the "|" separator, sends <TimeOfDay> every second, and prints
' every message the terminal sends.
'   UDP (default): sends to 127.0.0.1:27333 and listens on 27334 ("backup": 27335 and 27336).
'   "tcp": listens on 127.0.0.1:27333 and talks over the terminal's connection.
' Usage: mono TimingHost.exe <file|-> [backup] [tcp]
Module TimingHost

    Private Backup As Boolean
    Private Tcp As Boolean
    Private Udp As New UdpClient()
    Private Conn As NetworkStream
    Private ReadOnly SendLock As New Object

    Sub Main(ByVal Args() As String)
        Backup = Args.Contains("backup")
        Tcp = Args.Contains("tcp")
        Dim Source As String = Args.FirstOrDefault(Function(a) a <> "backup" AndAlso a <> "tcp")
        If Source Is Nothing Then
            Console.Error.WriteLine("Usage: TimingHost.exe <file|-> [backup] [tcp]")
            Environment.Exit(1)
        End If
        If Tcp Then
            Dim Listener As New TcpListener(IPAddress.Loopback, 27333)
            Listener.Start()
            StartThread(Sub()
                            Do
                                Dim Client As TcpClient = Listener.AcceptTcpClient()
                                Console.WriteLine("-- terminal connected")
                                SyncLock SendLock
                                    Conn = Client.GetStream()
                                End SyncLock
                                StartThread(Sub() ReadStream(Client.GetStream()))
                            Loop
                        End Sub)
        Else
            Dim Listener As New UdpClient(New IPEndPoint(IPAddress.Any, If(Backup, 27336, 27334)))
            StartThread(Sub()
                            Dim From As IPEndPoint = Nothing
                            Dim Pending As String = ""
                            Do
                                Pending = PrintMessages(Pending & Encoding.UTF8.GetString(Listener.Receive(From)))
                            Loop
                        End Sub)
        End If
        Dim Clock As New Timer(Sub(State) Send("<Canoe123 System=""" & If(Backup, "Backup", "Main") & """><TimeOfDay>" & Now.ToString("HH:mm:ss") & "</TimeOfDay></Canoe123>"), Nothing, 0, 1000)

        Dim Reader As TextReader = If(Source = "-", Console.In, New StreamReader(Source, Encoding.UTF8))
        Dim Line As String = Reader.ReadLine()
        Do While Line IsNot Nothing
            If Line.Trim <> "" Then
                ' In TCP mode a message waits for the terminal's connection.
                Do While Tcp AndAlso Conn Is Nothing
                    Thread.Sleep(100)
                Loop
                Console.WriteLine(">> " & Line)
                Send(Line)
            End If
            Line = Reader.ReadLine()
        Loop
        Thread.Sleep(Timeout.Infinite)
        GC.KeepAlive(Clock)
    End Sub

    Private Sub StartThread(ByVal Work As ThreadStart)
        Dim T As New Thread(Work)
        T.IsBackground = True
        T.Start()
    End Sub

    Private Sub Send(ByVal Message As String)
        Dim Data() As Byte = Encoding.UTF8.GetBytes(Message & "|")
        SyncLock SendLock
            Try
                If Not Tcp Then
                    Udp.Send(Data, Data.Length, "127.0.0.1", If(Backup, 27335, 27333))
                ElseIf Conn IsNot Nothing Then
                    Conn.Write(Data, 0, Data.Length)
                End If
            Catch ex As Exception
                Console.WriteLine("-- send failed: " & ex.Message)
                Conn = Nothing
            End Try
        End SyncLock
    End Sub

    Private Sub ReadStream(ByVal Stream As NetworkStream)
        Dim Buffer(16383) As Byte
        Dim Pending As String = ""
        Try
            Dim Count As Integer = Stream.Read(Buffer, 0, Buffer.Length)
            Do While Count > 0
                Pending = PrintMessages(Pending & Encoding.UTF8.GetString(Buffer, 0, Count))
                Count = Stream.Read(Buffer, 0, Buffer.Length)
            Loop
        Catch ex As IOException
        End Try
        Console.WriteLine("-- terminal disconnected")
    End Sub

    ' Prints every complete message (up to a "|") and returns the incomplete rest.
    Private Function PrintMessages(ByVal Text As String) As String
        Dim Parts() As String = Text.Split("|"c)
        For i As Integer = 0 To Parts.Length - 2
            Console.WriteLine("<< " & Parts(i))
        Next
        Return Parts(Parts.Length - 1)
    End Function

End Module
