' Stand-in: a stand-in for SQL Server used by runs and tests (stubs/SqlServerStandIn). It speaks
' TDS 7.4 on 127.0.0.1 and hands every statement, rewritten by TSqlRewrite, on to PostgreSQL.
' Arguments: port, Npgsql connection string, then .sql files to load (batches split on GO lines).
Module Program

    Function Main(ByVal Args() As String) As Integer
        If Args.Length < 2 Then
            Console.Error.WriteLine("usage: SqlServerStandIn PORT NPGSQL-CONNECTION-STRING [FILE.sql ...]")
            Return 2
        End If
        Dim Port As Integer = CInt(Args(0))
        Dim ConnectionString As String = Args(1)

        Using Conn As New NpgsqlConnection(ConnectionString)
            Conn.Open()
            For Each FileName As String In Args.Skip(2)
                For Each Batch As String In Regex.Split(File.ReadAllText(FileName), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    Dim Sql As String = ToPostgres(Batch)
                    If Sql.Trim(" "c, ";"c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab) = "" Then Continue For
                    Using Cmd As New NpgsqlCommand(Sql, Conn)
                        Cmd.ExecuteNonQuery()
                    End Using
                Next
            Next
        End Using

        Dim Listener As New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & Port.ToString)
        Console.Out.Flush()
        Do
            Dim Session As New TdsSession(Listener.AcceptTcpClient(), ConnectionString)
            Dim Worker As New Threading.Thread(AddressOf Session.Run)
            Worker.IsBackground = True
            Worker.Start()
        Loop
    End Function

End Module
