' Stand-in: part of the SQL Server stand-in used by runs and tests (stubs/SqlServerStandIn). One client
' connection: reads TDS requests (prelogin, login, SQL batch, RPC, transaction manager, attention),
' runs them on its own PostgreSQL connection and answers with TDS tokens built from the results.
Class TdsSession
    Private ReadOnly Client As TcpClient
    Private ReadOnly Net As NetworkStream
    Private ReadOnly ConnectionString As String
    Private Pg As NpgsqlConnection
    Private Tx As NpgsqlTransaction
    Private TxNumber As Long
    Private PacketSize As Integer = 4096
    Private Output As TdsWriter
    ' The last DONE token, written once it is known whether more tokens follow: token, status, command, count.
    Private Pending() As Long
    Private Shared ReadOnly Trace As Boolean = Environment.GetEnvironmentVariable("STANDIN_TRACE") <> ""
    Private Const I As RegexOptions = RegexOptions.IgnoreCase

    Public Sub New(ByVal Client As TcpClient, ByVal ConnectionString As String)
        Me.Client = Client
        Me.Net = Client.GetStream()
        Me.ConnectionString = ConnectionString
    End Sub

    Public Sub Run()
        Try
            Do
                Dim Type, Status As Integer
                Dim Data() As Byte = ReadMessage(Type, Status)
                If Data Is Nothing Then Exit Do
                Output = New TdsWriter
                ' A pooled connection handed out again: what its last user left open is rolled back.
                If (Status And &H8) <> 0 AndAlso Tx IsNot Nothing Then Tx.Rollback() : Tx = Nothing
                Dim R As New TdsReader(Data)
                Try
                    Select Case Type
                        Case 18 : PreLogin()
                        Case 16 : Login(R)
                        Case 1
                            SkipHeaders(R)
                            Statement(R.Unicode(R.Remaining \ 2), Nothing, &HFD)
                        Case 3 : Rpc(R)
                        Case 14 : TransactionRequest(R)
                        Case 6 : Done(&HFD, &H20, 0, 0)
                        Case Else : Throw New NotSupportedException("TDS packet type " & Type.ToString)
                    End Select
                Catch Ex As Exception
                    Fail(Ex, If(Type = 3, &HFE, &HFD), "")
                End Try
                FlushDone(False)
                Send(Output.ToArray)
            Loop
        Catch Ex As Exception
            Console.WriteLine("connection closed: " & Ex.Message)
        Finally
            If Pg IsNot Nothing Then Pg.Dispose()
            Client.Close()
        End Try
    End Sub

    ' ---- Packets ----

    Private Function ReadFull(ByVal Buffer() As Byte, ByVal Count As Integer) As Boolean
        Dim Offset As Integer = 0
        While Offset < Count
            Dim N As Integer = Net.Read(Buffer, Offset, Count - Offset)
            If N <= 0 Then Return False
            Offset += N
        End While
        Return True
    End Function

    ''' <summary>One message (its packets up to end of message), Nothing when the client has gone.</summary>
    Private Function ReadMessage(ByRef Type As Integer, ByRef Status As Integer) As Byte()
        Dim Body As New MemoryStream, Header(7) As Byte, First As Boolean = True
        Do
            If Not ReadFull(Header, 8) Then Return Nothing
            Dim Part(CInt(Header(2)) * 256 + Header(3) - 9) As Byte
            If Not ReadFull(Part, Part.Length) Then Return Nothing
            Body.Write(Part, 0, Part.Length)
            If First Then Type = Header(0) : Status = Header(1) : First = False
            If (Header(1) And 1) <> 0 Then Return Body.ToArray
        Loop
    End Function

    ''' <summary>Sends a response (packet type 4) in packets of the negotiated size.</summary>
    Private Sub Send(ByVal Data() As Byte)
        Dim Offset As Integer = 0, Id As Integer = 1, Last As Boolean
        Do
            Dim N As Integer = Math.Min(PacketSize - 8, Data.Length - Offset)
            Last = Offset + N >= Data.Length
            Dim Packet(N + 7) As Byte
            Packet(0) = 4 : Packet(1) = CByte(If(Last, 1, 0))
            Packet(2) = CByte((N + 8) >> 8) : Packet(3) = CByte((N + 8) And 255) : Packet(6) = CByte(Id And 255)
            Array.Copy(Data, Offset, Packet, 8, N)
            Net.Write(Packet, 0, Packet.Length)
            Offset += N : Id += 1
        Loop Until Last
    End Sub

    Private Shared Sub SkipHeaders(ByVal R As TdsReader)
        Dim Total As Long = R.U32()
        R.Pos += CInt(Total) - 4
    End Sub

    ' ---- Tokens ----

    ''' <summary>Starts a token: the pending DONE goes first, marked as followed by more.</summary>
    Private Sub Begin(ByVal Code As Integer)
        FlushDone(True)
        Output.U8(Code)
    End Sub

    ''' <summary>A token with a USHORT length before its body.</summary>
    Private Sub Token(ByVal Code As Integer, ByVal Body As TdsWriter)
        Begin(Code)
        Output.U16(Body.Length)
        Output.Bytes(Body.ToArray)
    End Sub

    ''' <summary>DONE (&amp;HFD), DONEPROC (&amp;HFE) or DONEINPROC (&amp;HFF); status &amp;H10 carries the count.</summary>
    Private Sub Done(ByVal Code As Integer, ByVal Status As Integer, ByVal Command As Integer, ByVal Count As Long)
        FlushDone(True)
        Pending = {Code, Status, Command, Count}
    End Sub

    Private Sub FlushDone(ByVal More As Boolean)
        If Pending Is Nothing Then Return
        Output.U8(Pending(0)) : Output.U16(Pending(1) Or If(More, 1, 0)) : Output.U16(Pending(2)) : Output.U64(Pending(3))
        Pending = Nothing
    End Sub

    Private Sub EnvChange(ByVal Type As Integer, ByVal NewValue As String, ByVal OldValue As String)
        Dim B As New TdsWriter
        B.U8(Type) : B.BVarChar(NewValue) : B.BVarChar(OldValue)
        Token(&HE3, B)
    End Sub

    Private Sub EnvChange(ByVal Type As Integer, ByVal NewValue() As Byte, ByVal OldValue() As Byte)
        Dim B As New TdsWriter
        B.U8(Type) : B.U8(NewValue.Length) : B.Bytes(NewValue) : B.U8(OldValue.Length) : B.Bytes(OldValue)
        Token(&HE3, B)
    End Sub

    ''' <summary>An ERROR token (number 50000, severity 16) and a DONE with the error bit.</summary>
    Private Sub Fail(ByVal Ex As Exception, ByVal DoneCode As Integer, ByVal Sql As String)
        Dim Message As String = If(TypeOf Ex Is PostgresException, CType(Ex, PostgresException).MessageText, Ex.Message)
        Console.WriteLine("error: " & Message & If(Sql = "", "", " in: " & Sql) & If(Trace, Ex.StackTrace, ""))
        Dim B As New TdsWriter
        B.U32(50000) : B.U8(1) : B.U8(16) : B.USVarChar(Message) : B.BVarChar("standin") : B.BVarChar("") : B.U32(1)
        Token(&HAA, B)
        Done(DoneCode, 2, 0, 0)
    End Sub

    ' ---- Requests ----

    Private Sub PreLogin()
        ' VERSION (offset 16, 6 bytes), ENCRYPTION (offset 22: ENCRYPT_NOT_SUP), MARS (offset 23: off).
        Output.Bytes({0, 0, 16, 0, 6, 1, 0, 22, 0, 1, 4, 0, 23, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2, 0})
    End Sub

    Private Sub Login(ByVal R As TdsReader)
        R.Pos = 8
        PacketSize = CInt(Math.Max(512, Math.Min(32767, R.U32())))
        R.Pos = 68
        Dim DbOffset As Integer = R.U16(), DbLength As Integer = R.U16()
        R.Pos = DbOffset
        Dim Database As String = If(DbLength > 0, R.Unicode(DbLength), "master")
        Pg = New NpgsqlConnection(ConnectionString)
        Pg.Open()
        EnvChange(1, Database, "master")
        EnvChange(7, TdsType.DefaultCollation, New Byte() {})
        EnvChange(4, PacketSize.ToString, "4096")
        Dim B As New TdsWriter
        B.U8(1) : B.Bytes({&H74, 0, 0, 4}) : B.BVarChar("SqlServerStandIn") : B.Bytes({15, 0, 7, &HD0})
        Token(&HAD, B)
        Done(&HFD, 0, 0, 0)
    End Sub

    Private Function Descriptor() As Byte()
        Return BitConverter.GetBytes(TxNumber)
    End Function

    ''' <summary>Transaction manager: begin (5), commit (7), rollback (8), save (9).</summary>
    Private Sub TransactionRequest(ByVal R As TdsReader)
        SkipHeaders(R)
        Dim Request As Integer = R.U16()
        ' A transaction or savepoint name goes with its length in bytes.
        Dim Name As String = ""
        If Request <> 5 AndAlso R.Remaining > 0 Then Name = R.Unicode(R.U8() \ 2)
        Select Case Request
            Case 5
                If Tx Is Nothing Then Tx = Pg.BeginTransaction() : TxNumber += 1
                EnvChange(8, Descriptor, New Byte() {})
            Case 7, 8
                If Request = 8 AndAlso Name <> "" AndAlso Tx IsNot Nothing Then
                    Tx.Rollback(Name)
                Else
                    If Tx IsNot Nothing Then
                        If Request = 7 Then Tx.Commit() Else Tx.Rollback()
                    End If
                    Tx = Nothing
                    EnvChange(If(Request = 7, 9, 10), New Byte() {}, Descriptor)
                    If R.Remaining > 0 AndAlso (R.U8() And 1) <> 0 Then
                        Tx = Pg.BeginTransaction() : TxNumber += 1
                        EnvChange(8, Descriptor, New Byte() {})
                    End If
                End If
            Case 9
                If Tx IsNot Nothing Then Tx.Save(Name)
            Case Else
                Throw New NotSupportedException("transaction request " & Request.ToString)
        End Select
        Done(&HFD, 0, 0, 0)
    End Sub

    Private Class Param
        Public Name As String, Output As Boolean, Type As TdsType, Value As Object
    End Class

    ''' <summary>RPC: sp_executesql (id 10) with its statement and parameters, or a stored procedure by name.</summary>
    Private Sub Rpc(ByVal R As TdsReader)
        SkipHeaders(R)
        Dim NameLength As Integer = R.U16()
        Dim Proc As String = If(NameLength = &HFFFF, "#" & R.U16().ToString, R.Unicode(NameLength))
        R.U16()
        Dim Params As New List(Of Param)
        While R.Remaining > 0
            Dim P As New Param
            P.Name = R.BVarChar() : P.Output = (R.U8() And 1) <> 0 : P.Type = TdsType.ReadInfo(R) : P.Value = P.Type.ReadValue(R)
            Params.Add(P)
        End While
        If Trace Then Console.WriteLine("rpc " & Proc & ": " & String.Join(", ", Params.Select(Function(P) P.Name & "=" & Literal(P.Value))))

        Dim Ok As Boolean
        If Proc = "#10" OrElse Proc.ToLowerInvariant.EndsWith("sp_executesql") Then
            Dim Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each P As Param In Params.Skip(2)
                Values(P.Name) = P.Value
            Next
            Ok = Statement(CStr(Params(0).Value), Values, &HFF)
            Begin(&H79) : Output.U32(0)
        Else
            Ok = Procedure(Proc, Params)
        End If
        Done(&HFE, If(Ok, 0, 2), 0, 0)
    End Sub

    ''' <summary>
    ''' A stored procedure: the PostgreSQL function that the rewriter made of it, called with the
    ''' input parameters; its one row gives the output parameters (by name, else in order).
    ''' </summary>
    Private Function Procedure(ByVal Proc As String, ByVal Params As List(Of Param)) As Boolean
        Dim Sql As String = "SELECT * FROM " & Proc.Replace("[", "").Replace("]", "") & "(" &
            String.Join(", ", Params.Where(Function(P) Not P.Output).Select(Function(P) Literal(P.Value))) & ")"
        Dim Outputs As List(Of Param) = Params.Where(Function(P) P.Output).ToList
        If Outputs.Count = 0 Then Return Execute(Sql, False, False, &HFF)
        Dim Ok As Boolean = Guarded(Sub()
                                        Using Cmd As New NpgsqlCommand(Sql, Pg, Tx), Rdr As NpgsqlDataReader = Cmd.ExecuteReader()
                                            Dim HasRow As Boolean = Rdr.Read()
                                            For K As Integer = 0 To Outputs.Count - 1
                                                Dim Column As Integer = K
                                                For C As Integer = 0 To Rdr.FieldCount - 1
                                                    If String.Equals(Rdr.GetName(C), Outputs(K).Name.TrimStart("@"c), StringComparison.OrdinalIgnoreCase) Then Column = C
                                                Next
                                                Outputs(K).Value = If(HasRow AndAlso Column < Rdr.FieldCount, Rdr.GetValue(Column), DBNull.Value)
                                            Next
                                        End Using
                                    End Sub, Sql, &HFF)
        Begin(&H79) : Output.U32(0)
        For Each P As Param In Outputs
            Begin(&HAC)
            Output.U16(Params.IndexOf(P)) : Output.BVarChar(P.Name) : Output.U8(1) : Output.U32(0) : Output.U16(1)
            P.Type.WriteInfo(Output)
            P.Type.WriteValue(Output, If(Ok, P.Value, DBNull.Value))
        Next
        Return Ok
    End Function

    ''' <summary>
    ''' A T-SQL statement text (batch or sp_executesql): the SET FMTONLY / NO_BROWSETABLE wrapping of
    ''' schema-only and key-info requests taken off, rewritten, parameters put in as literals, run.
    ''' </summary>
    Private Function Statement(ByVal Sql As String, ByVal Values As Dictionary(Of String, Object), ByVal DoneCode As Integer) As Boolean
        Const Sets As String = "\s*;?\s*SET\s+(FMTONLY|NO_BROWSETABLE)\s+(ON|OFF)\s*;?"
        Dim Lead As Match = Regex.Match(Sql, "^(" & Sets & ")+", I)
        Dim SchemaOnly As Boolean = Regex.IsMatch(Lead.Value, "FMTONLY\s+ON", I)
        Dim KeyInfo As Boolean = Regex.IsMatch(Lead.Value, "NO_BROWSETABLE\s+ON", I)
        Sql = Regex.Replace(Sql.Substring(Lead.Length), "(" & Sets & ")+\s*$", "", I)
        Dim Text As String = ToPostgres(Sql)
        If Values IsNot Nothing Then
            Text = Regex.Replace(Text, "'(?:[^']|'')*'|""[^""]*""|@@?\w+",
                Function(M) If(M.Value.StartsWith("@") AndAlso Values.ContainsKey(M.Value), Literal(Values(M.Value)), M.Value))
        End If
        Return Execute(Text, SchemaOnly, KeyInfo, DoneCode)
    End Function

    ''' <summary>
    ''' A value as a quoted PostgreSQL literal of no given type, so that PostgreSQL takes it as the
    ''' context needs (as SQL Server converts a parameter implicitly).
    ''' </summary>
    Private Shared Function Literal(ByVal V As Object) As String
        If V Is Nothing OrElse IsDBNull(V) Then Return "NULL"
        Dim S As String
        If TypeOf V Is DateTime Then
            S = CDate(V).ToString("yyyy-MM-dd HH:mm:ss.ffffff", CultureInfo.InvariantCulture)
        ElseIf TypeOf V Is Boolean Then
            S = If(CBool(V), "1", "0")
        ElseIf TypeOf V Is Single Then
            S = CSng(V).ToString("R", CultureInfo.InvariantCulture)
        ElseIf TypeOf V Is Double Then
            S = CDbl(V).ToString("R", CultureInfo.InvariantCulture)
        ElseIf TypeOf V Is Byte() Then
            S = "\x" & BitConverter.ToString(CType(V, Byte())).Replace("-", "")
        Else
            S = Convert.ToString(V, CultureInfo.InvariantCulture)
        End If
        Return "'" & S.Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Runs Work; inside a client transaction a savepoint keeps an error to the one statement, as on
    ''' SQL Server. An error is answered with ERROR and DONE.
    ''' </summary>
    Private Function Guarded(ByVal Work As Action, ByVal Sql As String, ByVal DoneCode As Integer) As Boolean
        If Trace Then Console.WriteLine("sql: " & Sql)
        If Tx IsNot Nothing Then Tx.Save("standin")
        Dim Mark As Long = Output.Length, PendingMark() As Long = Pending
        Try
            Work()
            If Tx IsNot Nothing Then Tx.Release("standin")
            Return True
        Catch Ex As Exception
            ' What PostgreSQL rolled back is not reported either.
            Output.SetLength(Mark) : Pending = PendingMark
            If Tx IsNot Nothing Then Tx.Rollback("standin")
            Fail(Ex, DoneCode, Sql)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs PostgreSQL text (one or more statements): each result set as COLMETADATA, ROW tokens and
    ''' DONE with its row count; for key info also TABNAME and COLINFO; then a DONE with the exact
    ''' row count of each INSERT, UPDATE and DELETE.
    ''' </summary>
    Private Function Execute(ByVal Text As String, ByVal SchemaOnly As Boolean, ByVal KeyInfo As Boolean, ByVal DoneCode As Integer) As Boolean
        If Text.Trim(" "c, ";"c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab) = "" Then
            Done(DoneCode, 0, 0, 0)
            Return True
        End If
        Dim Behavior As CommandBehavior = If(SchemaOnly, CommandBehavior.SchemaOnly, 0) Or If(KeyInfo, CommandBehavior.KeyInfo, 0)
        Return Guarded(Sub()
                           Using Cmd As New NpgsqlCommand(Text, Pg, Tx), Rdr As NpgsqlDataReader = Cmd.ExecuteReader(Behavior)
                               Do
                                   If Rdr.FieldCount > 0 Then Result(Rdr, KeyInfo, DoneCode)
                               Loop While Rdr.NextResult()
                               Rdr.Close()
                               For Each S As NpgsqlStatement In Rdr.Statements
                                   Dim Command As Integer = Array.IndexOf({Npgsql.StatementType.Insert, Npgsql.StatementType.Delete, Npgsql.StatementType.Update}, S.StatementType)
                                   If Command >= 0 Then
                                       Done(DoneCode, &H10, &HC3 + Command, CLng(S.Rows))
                                   ElseIf S.StatementType <> Npgsql.StatementType.Select Then
                                       Done(DoneCode, 0, 0, 0)
                                   End If
                               Next
                           End Using
                       End Sub, Text, DoneCode)
    End Function

    ''' <summary>One result set: COLMETADATA, [TABNAME, COLINFO,] ROW tokens, DONE (command SELECT).</summary>
    Private Sub Result(ByVal Rdr As NpgsqlDataReader, ByVal KeyInfo As Boolean, ByVal DoneCode As Integer)
        Dim Columns As ReadOnlyCollection(Of Schema.NpgsqlDbColumn) = Rdr.GetColumnSchema()
        If Trace Then Console.WriteLine("columns: " & String.Join(", ", Columns.Select(Function(C) C.ColumnName & "/" & C.BaseTableName & "/" & C.DataTypeName & "/" & C.ColumnSize.ToString & "/null=" & C.AllowDBNull.ToString & "/key=" & C.IsKey.ToString)))
        Dim Rows As New List(Of Object())
        While Rdr.Read()
            Dim Values(Columns.Count - 1) As Object
            Rdr.GetValues(Values)
            Rows.Add(Values)
        End While
        Dim Tables As List(Of String) = Columns.Select(Function(C) C.BaseTableName).Where(Function(T) Not String.IsNullOrEmpty(T)).Distinct.ToList
        Dim Types As New List(Of TdsType)

        Begin(&H81)
        Output.U16(Columns.Count)
        For K As Integer = 0 To Columns.Count - 1
            Dim C As Schema.NpgsqlDbColumn = Columns(K)
            Types.Add(TdsType.ForColumn(C, Rows, K))
            Dim Name As String = Rdr.GetName(K)
            ' Flags: nullable (1); updatability "unknown" (8) for a column of a base table (SqlClient
            ' takes only that bit of the two: 0 there means read-only).
            Output.U32(0)
            Output.U16(If(If(C.AllowDBNull, True), 1, 0) Or If(KeyInfo AndAlso Not String.IsNullOrEmpty(C.BaseTableName), 8, 0))
            Types(K).WriteInfo(Output)
            Output.BVarChar(If(Name = "?column?", "", Name))
        Next
        If KeyInfo Then
            Dim Names As New TdsWriter, Info As New TdsWriter
            For Each T As String In Tables
                Names.U8(1) : Names.USVarChar(T)
            Next
            For K As Integer = 0 To Columns.Count - 1
                Dim C As Schema.NpgsqlDbColumn = Columns(K)
                Dim Different As Boolean = Not String.IsNullOrEmpty(C.BaseColumnName) AndAlso C.BaseColumnName <> Rdr.GetName(K)
                ' Status: expression (4) without a table, key (8), different name (&H20).
                Info.U8(K + 1) : Info.U8(Tables.IndexOf(C.BaseTableName) + 1)
                Info.U8(If(Tables.Contains(C.BaseTableName), 0, 4) Or If(If(C.IsKey, False), 8, 0) Or If(Different, &H20, 0))
                If Different Then Info.BVarChar(C.BaseColumnName)
            Next
            Token(&HA4, Names)
            Token(&HA5, Info)
        End If
        For Each Values As Object() In Rows
            Begin(&HD1)
            For K As Integer = 0 To Columns.Count - 1
                Types(K).WriteValue(Output, Values(K))
            Next
        Next
        Done(DoneCode, &H10, &HC1, Rows.Count)
    End Sub

End Class
