' Stand-in: part of the SQL Server stand-in used by runs and tests (stubs/SqlServerStandIn). Reading
' and writing TDS data: little-endian numbers, strings, TYPE_INFO and the values of each type.

''' <summary>Reads a TDS message body.</summary>
Class TdsReader
    Private ReadOnly Data() As Byte
    Public Pos As Integer

    Public Sub New(ByVal Data() As Byte)
        Me.Data = Data
    End Sub

    Public ReadOnly Property Remaining As Integer
        Get
            Return Data.Length - Pos
        End Get
    End Property

    Public Function Bytes(ByVal N As Integer) As Byte()
        Dim B(N - 1) As Byte
        Array.Copy(Data, Pos, B, 0, N)
        Pos += N
        Return B
    End Function

    Public Function U8() As Integer
        Pos += 1
        Return Data(Pos - 1)
    End Function

    Public Function U16() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(Data, Pos - 2)
    End Function

    Public Function U32() As Long
        Pos += 4
        Return BitConverter.ToUInt32(Data, Pos - 4)
    End Function

    Public Function Unicode(ByVal Chars As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(Chars * 2))
    End Function

    Public Function BVarChar() As String
        Return Unicode(U8())
    End Function

    ''' <summary>A PLP value (all its chunks), Nothing for NULL.</summary>
    Public Function Plp() As Byte()
        Pos += 8
        If BitConverter.ToUInt64(Data, Pos - 8) = ULong.MaxValue Then Return Nothing
        Dim M As New MemoryStream
        Do
            Dim N As Integer = CInt(U32())
            If N = 0 Then Return M.ToArray
            M.Write(Bytes(N), 0, N)
        Loop
    End Function
End Class

''' <summary>Builds a TDS message body.</summary>
Class TdsWriter
    Inherits MemoryStream

    Public Sub U8(ByVal V As Long)
        WriteByte(CByte(V And 255))
    End Sub

    Public Sub U16(ByVal V As Long)
        U8(V) : U8(V >> 8)
    End Sub

    Public Sub U32(ByVal V As Long)
        For I As Integer = 0 To 3 : U8(V >> (8 * I)) : Next
    End Sub

    Public Sub U64(ByVal V As Long)
        For I As Integer = 0 To 7 : U8(V >> (8 * I)) : Next
    End Sub

    Public Sub Bytes(ByVal B() As Byte)
        Write(B, 0, B.Length)
    End Sub

    Public Sub Unicode(ByVal S As String)
        Bytes(Encoding.Unicode.GetBytes(S))
    End Sub

    Public Sub BVarChar(ByVal S As String)
        U8(S.Length) : Unicode(S)
    End Sub

    Public Sub USVarChar(ByVal S As String)
        U16(S.Length) : Unicode(S)
    End Sub
End Class

''' <summary>
''' One TDS type (TYPE_INFO): its code, length (byte length, or maximum bytes; &amp;HFFFF for PLP),
''' precision, scale and collation. Reads and writes TYPE_INFO and values.
''' </summary>
Class TdsType
    Public Code As Integer, Size As Integer, Prec As Integer, Scale As Integer
    ' SQL_Latin1_General_CP1_CI_AS: LCID 1033, case-insensitive, sort id 52 (code page 1252).
    Public Shared ReadOnly DefaultCollation() As Byte = {&H9, &H4, &HD0, &H0, &H34}
    Public Collation() As Byte = DefaultCollation
    Private Shared ReadOnly Ansi As Encoding = Encoding.GetEncoding(1252)
    Private Shared ReadOnly Day1900 As New DateTime(1900, 1, 1)

    Public Sub New(ByVal Code As Integer, ByVal Size As Integer, Optional ByVal Scale As Integer = 0)
        Me.Code = Code : Me.Size = Size : Me.Scale = Scale
    End Sub

    Private ReadOnly Property IsShortLen As Boolean
        Get
            Return Code = &HA5 OrElse Code = &HAD OrElse IsChar
        End Get
    End Property

    Private ReadOnly Property IsChar As Boolean
        Get
            Return Code = &HA7 OrElse Code = &HAF OrElse Code = &HE7 OrElse Code = &HEF
        End Get
    End Property

    ''' <summary>The TDS type for a PostgreSQL result column; strings longer than 4000 go as PLP.</summary>
    Public Shared Function ForColumn(ByVal C As Schema.NpgsqlDbColumn, ByVal Rows As List(Of Object()), ByVal I As Integer) As TdsType
        Dim T As Type = C.DataType
        If T Is GetType(Byte) Then Return New TdsType(&H26, 1)
        If T Is GetType(Short) Then Return New TdsType(&H26, 2)
        If T Is GetType(Integer) Then Return New TdsType(&H26, 4)
        If T Is GetType(Long) Then Return New TdsType(&H26, 8)
        If T Is GetType(Boolean) Then Return New TdsType(&H68, 1)
        If T Is GetType(Single) Then Return New TdsType(&H6D, 4)
        ' A .NET Decimal goes out as an 8-byte FLTN float, unlike SQL Server, which sends a
        ' decimal or numeric column as DECIMALN/NUMERICN with its precision and scale, so digits
        ' beyond a double's precision are lost.
        If T Is GetType(Double) OrElse T Is GetType(Decimal) Then Return New TdsType(&H6D, 8)
        If T Is GetType(Guid) Then Return New TdsType(&H24, 16)
        If T Is GetType(Byte()) Then Return New TdsType(&HA5, &HFFFF)
        If T Is GetType(DateTime) Then Return If(C.DataTypeName = "date", New TdsType(&H28, 3), New TdsType(&H2A, 8, 7))
        Dim Chars As Integer = If(C.ColumnSize, 0)
        ' The length comes from the fetched values, unlike SQL Server, which reports the declared
        ' column type: with a longest value of 4001 characters, Chars becomes &H8000 and the size
        ' is capped at &HFFFF (PLP, nvarchar(max)); with a longest value of 10 characters, it
        ' becomes 4000 (8000 bytes).
        If Chars <= 0 OrElse Chars > 4000 Then
            Chars = If(Rows.Count = 0, 0, Rows.Max(Function(R) If(IsDBNull(R(I)), 0, Convert.ToString(R(I), CultureInfo.InvariantCulture).Length)))
            Chars = If(Chars > 4000 OrElse Rows.Count = 0, &H8000, 4000)
        End If
        Return New TdsType(&HE7, Math.Min(Chars * 2, &HFFFF))
    End Function

    Public Shared Function ReadInfo(ByVal R As TdsReader) As TdsType
        Dim T As New TdsType(R.U8(), 0)
        Select Case T.Code
            Case &H24, &H26, &H68, &H6D, &H6E, &H6F : T.Size = R.U8()
            Case &H6A, &H6C : T.Size = R.U8() : T.Prec = R.U8() : T.Scale = R.U8()
            Case &H29, &H2A, &H2B : T.Scale = R.U8()
            Case &H28
            Case &HA5, &HAD, &HA7, &HAF, &HE7, &HEF
                T.Size = R.U16()
                If T.IsChar Then T.Collation = R.Bytes(5)
            Case Else
                ' Text, ntext, image, xml, sql_variant and any other unlisted type are rejected
                ' here, whereas SQL Server accepts them.
                Throw New NotSupportedException("TDS type 0x" & Hex(T.Code) & " is not supported by the stand-in")
        End Select
        Return T
    End Function

    Public Sub WriteInfo(ByVal W As TdsWriter)
        W.U8(Code)
        Select Case Code
            Case &H24, &H26, &H68, &H6D, &H6E, &H6F : W.U8(Size)
            Case &H6A, &H6C : W.U8(Size) : W.U8(Prec) : W.U8(Scale)
            Case &H29, &H2A, &H2B : W.U8(Scale)
            Case &HA5, &HAD, &HA7, &HAF, &HE7, &HEF
                W.U16(Size)
                If IsChar Then W.Bytes(Collation)
        End Select
    End Sub

    Private Shared Function LittleEndian(ByVal B() As Byte, ByVal Start As Integer, ByVal Count As Integer) As Long
        Dim V As Long
        For K As Integer = Count - 1 To 0 Step -1 : V = (V << 8) Or B(Start + K) : Next
        Return V
    End Function

    Public Function ReadValue(ByVal R As TdsReader) As Object
        If IsShortLen Then
            Dim B() As Byte
            If Size = &HFFFF Then
                B = R.Plp()
            Else
                Dim N As Integer = R.U16()
                B = If(N = &HFFFF, Nothing, R.Bytes(N))
            End If
            If B Is Nothing Then Return DBNull.Value
            If Not IsChar Then Return B
            ' Char and varchar data are decoded as code page 1252 whatever collation TYPE_INFO
            ' carried, whereas SQL Server uses the code page of that collation.
            Return If(Code >= &HE7, Encoding.Unicode, Ansi).GetString(B)
        End If
        Dim Len As Integer = R.U8()
        If Len = 0 Then Return DBNull.Value
        Dim V() As Byte = R.Bytes(Len)
        Select Case Code
            Case &H26 : Return If(Len = 1, V(0), If(Len = 2, BitConverter.ToInt16(V, 0), If(Len = 4, CObj(BitConverter.ToInt32(V, 0)), BitConverter.ToInt64(V, 0))))
            Case &H68 : Return V(0) <> 0
            Case &H6D : Return If(Len = 4, CObj(BitConverter.ToSingle(V, 0)), BitConverter.ToDouble(V, 0))
            Case &H6E : Return If(Len = 4, BitConverter.ToInt32(V, 0), (CLng(BitConverter.ToInt32(V, 0)) << 32) Or BitConverter.ToUInt32(V, 4)) / 10000D
            Case &H24 : Return New Guid(V)
            Case &H6F
                If Len = 4 Then Return Day1900.AddDays(BitConverter.ToUInt16(V, 0)).AddMinutes(BitConverter.ToUInt16(V, 2))
                Return Day1900.AddDays(BitConverter.ToInt32(V, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(V, 4) * 10 / 3.0))
            Case &H28 : Return New DateTime(LittleEndian(V, 0, 3) * TimeSpan.TicksPerDay)
            Case &H29 : Return New TimeSpan(LittleEndian(V, 0, Len) * CLng(10 ^ (7 - Scale)))
            Case &H2A, &H2B
                Dim TimeLen As Integer = If(Code = &H2A, Len - 3, Len - 5)
                Dim D As New DateTime(LittleEndian(V, TimeLen, 3) * TimeSpan.TicksPerDay + LittleEndian(V, 0, TimeLen) * CLng(10 ^ (7 - Scale)))
                Return If(Code = &H2A, D, D.AddMinutes(BitConverter.ToInt16(V, Len - 2)))
            Case &H6A, &H6C
                Dim M(15) As Byte
                Array.Copy(V, 1, M, 0, Len - 1)
                Return New Decimal(BitConverter.ToInt32(M, 0), BitConverter.ToInt32(M, 4), BitConverter.ToInt32(M, 8), V(0) = 0, CByte(Scale))
        End Select
        Throw New NotSupportedException("TDS type 0x" & Hex(Code))
    End Function

    Public Sub WriteValue(ByVal W As TdsWriter, ByVal V As Object)
        If V Is Nothing OrElse IsDBNull(V) Then
            If Size = &HFFFF AndAlso IsShortLen Then
                W.U64(-1)
            ElseIf IsShortLen Then
                W.U16(&HFFFF)
            Else
                W.U8(0)
            End If
            Return
        End If
        Select Case Code
            Case &H26
                W.U8(Size)
                Dim L As Long = Convert.ToInt64(V)
                For K As Integer = 0 To Size - 1 : W.U8(L >> (8 * K)) : Next
            Case &H68 : W.U8(1) : W.U8(If(Convert.ToBoolean(V), 1, 0))
            Case &H6D
                W.U8(Size)
                W.Bytes(If(Size = 4, BitConverter.GetBytes(Convert.ToSingle(V)), BitConverter.GetBytes(Convert.ToDouble(V))))
            Case &H24 : W.U8(16) : W.Bytes(If(TypeOf V Is Guid, CType(V, Guid), New Guid(CStr(V))).ToByteArray)
            Case &H28 : W.U8(3) : W.U32(CDate(V).Ticks \ TimeSpan.TicksPerDay) : W.SetLength(W.Length - 1)
            Case &H2A
                Dim D As DateTime = CDate(V)
                Dim TimeLen As Integer = If(Scale <= 2, 3, If(Scale <= 4, 4, 5))
                W.U8(TimeLen + 3)
                W.U64(D.TimeOfDay.Ticks \ CLng(10 ^ (7 - Scale))) : W.SetLength(W.Length - 8 + TimeLen)
                W.U32(D.Ticks \ TimeSpan.TicksPerDay) : W.SetLength(W.Length - 1)
            Case &H6F
                Dim D As DateTime = CDate(V)
                ' Eight bytes are written even when Size is 4 (smalldatetime), where SQL Server
                ' sends 4 bytes of days and minutes.
                W.U8(8) : W.U32((D.Date - Day1900).Days) : W.U32(CLng(Math.Round(D.TimeOfDay.TotalMilliseconds * 0.3)))
            Case &HA5, &HAD, &HA7, &HAF, &HE7, &HEF
                Dim B() As Byte
                If IsChar Then
                    B = If(Code >= &HE7, Encoding.Unicode, Ansi).GetBytes(Convert.ToString(V, CultureInfo.InvariantCulture))
                Else
                    B = CType(V, Byte())
                End If
                If Size = &HFFFF Then
                    W.U64(B.Length)
                    If B.Length > 0 Then W.U32(B.Length) : W.Bytes(B)
                    W.U32(0)
                Else
                    W.U16(B.Length) : W.Bytes(B)
                End If
            ' Money, decimal, numeric, time and datetimeoffset values are rejected here, although
            ' ReadValue reads them and SQL Server sends them.
            Case Else
                Throw New NotSupportedException("TDS type 0x" & Hex(Code) & " as a value")
        End Select
    End Sub

End Class
