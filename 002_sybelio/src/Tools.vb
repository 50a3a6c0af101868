Imports Microsoft.Win32.Registry


Public Class Tools

    Private Shared RandomGenerator As System.Security.Cryptography.RandomNumberGenerator
    Private Shared rbID As String
    Private Shared rbCfgID As String

    ' Saves the Position and Size of a Form to the Registry
    Public Shared Sub FormSizeToSettings(ByVal F As Form)
        ' Each form gets its own key under HKCU named after company, product and the form's Name,
        ' so two forms sharing a Name share one stored geometry.
        Dim R As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\\" & Application.CompanyName & "\\" & Application.ProductName & "\\Form_" & F.Name)
        ' The state is saved as an Integer on every call, but Left, Top, Width and Height are
        ' saved as strings.
        R.SetValue("WindowState", CInt(F.WindowState))
        ' Bounds are written only in the normal state, so a form closed maximized or minimized
        ' keeps its last normal bounds for the next restore.
        If Not (F.WindowState = FormWindowState.Maximized) And (Not F.WindowState = FormWindowState.Minimized) Then
            R.SetValue("Left", F.Left.ToString)
            R.SetValue("Top", F.Top.ToString)
            R.SetValue("Width", F.Width.ToString)
            R.SetValue("Height", F.Height.ToString)
        End If
        R.Close()

    End Sub


    ' Restores the Position and Size of a Form from Registry
    Public Shared Sub FormSizeFromSettings(ByVal f As Form)
        ' CreateSubKey also creates the key when it is absent, so on a first run ValueCount is 0
        ' and the Else branch runs.
        Dim R As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\\" & Application.CompanyName & "\\" & Application.ProductName & "\\Form_" & f.Name)
        If R.ValueCount > 0 Then
            ' Stored values are strings and are converted implicitly to Integer on assignment; the
            ' current value is the default when a name is missing.
            f.Left = R.GetValue("Left", f.Left.ToString)
            f.Top = R.GetValue("Top", f.Top.ToString)
            ' Size and window state are restored only for resizable or MDI container forms, so
            ' fixed dialogs keep their designed size but still get their position back.
            If f.IsMdiContainer Or (f.FormBorderStyle = FormBorderStyle.Sizable Or f.FormBorderStyle = FormBorderStyle.SizableToolWindow) Then
                Try
                    f.Width = R.GetValue("Width", f.Width.ToString)
                    f.Height = R.GetValue("Height", f.Height.ToString)
                    ' The state is applied after the bounds, so a form restored as maximized still
                    ' remembers the normal bounds it returns to; any conversion error here leaves
                    ' the remaining values unchanged.
                    f.WindowState = R.GetValue("WindowState", f.WindowState)
                Catch ex As Exception
                End Try
            End If
            ' Clamping keeps a form from reopening off the top-left of the screen or shrinking
            ' below 50 x 50 pixels.
            If f.Left < 0 Then f.Left = 0
            If f.Top < 0 Then f.Top = 0
            If f.Width < 50 Then f.Width = 50
            If f.Height < 50 Then f.Height = 50
        Else
            f.WindowState = FormWindowState.Maximized ' Falls keine Position gespeichert, volle Größe
        End If
        R.Close()
    End Sub

    ' Saves a Setting (Path K = COMPANY/PROGRAM/SCREEN)
    Public Shared Sub SaveSetting(ByVal Path As String, ByVal Key As String, ByVal Value As String)
        ' Path is relative to HKEY_CURRENT_USER and is created if absent.
        Dim R As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(Path)
        R.SetValue(Key, Value)
        R.Close()
    End Sub

    ' Retrieves a Setting  (Path K = COMPANY/PROGRAM/SCREEN)
    Public Shared Function GetSetting(ByVal Path As String, ByVal Key As String, ByVal DefaultValue As String) As String
        ' Reading also creates the key if it does not exist; DefaultValue is returned when the
        ' value name is missing.
        Dim R As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(Path)
        GetSetting = R.GetValue(Key, DefaultValue)
        R.Close()
    End Function

    ' Save Settings in XML Format
    Public Shared Sub SaveXMLSettings(ByVal FileName As String, ByRef Settings As Object, ByVal SettingsClass As Type)
        Dim FileIO As System.IO.Stream
        Dim tmpSerializer As New System.Xml.Serialization.XmlSerializer(SettingsClass)
        ' File.Create truncates an existing file, so a serialization error leaves a partial or
        ' empty file behind.
        FileIO = System.IO.File.Create(FileName)
        Try
            tmpSerializer.Serialize(FileIO, Settings)
        Finally
            FileIO.Close()
        End Try
    End Sub

    ' Load Settings in XML Format
    Public Shared Function LoadXMLSettings(ByVal FileName As String, ByVal SettingsClass As Type) As Object
        Dim FileIO As System.IO.Stream
        Dim tmpSerializer As New System.Xml.Serialization.XmlSerializer(SettingsClass)
        Dim Settings As Object
        ' When the file is missing or unreadable, the boxed Integer 0 is returned instead of an
        ' instance of SettingsClass, so callers must check the returned type.
        If FileExists(FileName) Then
            FileIO = System.IO.File.OpenRead(FileName)
            If FileIO.CanRead Then
                Dim XmlSettings As New System.Xml.XmlReaderSettings
                ' With no resolver, the reader does not fetch external DTDs or entities referenced
                ' by the file.
                XmlSettings.XmlResolver = Nothing
                Try
                    ' Deserialization errors propagate to the caller after the Finally block has
                    ' closed the stream.
                    Settings = tmpSerializer.Deserialize(System.Xml.XmlReader.Create(FileIO, XmlSettings))
                Finally
                    FileIO.Close()
                End Try
                Return Settings
            End If
        End If
        Return 0
    End Function

    ' Save Settings in Binary Format
    Public Shared Sub SaveBinary(ByVal FileName As String, ByRef Settings As Object)
        Dim Formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim FileIO As System.IO.Stream
        FileIO = System.IO.File.Create(FileName)
        Try
            ' The exception is rethrown unchanged; the Catch only lets Finally close the file
            ' first.
            Formatter.Serialize(FileIO, Settings)
        Catch ex As Exception
            Throw
        Finally
            FileIO.Close()
        End Try
    End Sub

    ' Load Settings in Binary Format
    Public Shared Function LoadBinary(ByVal FileName As String) As Object
        Dim Formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim FileIO As System.IO.Stream
        Dim Settings As Object
        ' Nothing is returned for a missing, unreadable or empty file, and also when Deserialize
        ' fails, because that exception is swallowed.
        If FileExists(FileName) Then
            FileIO = System.IO.File.OpenRead(FileName)
            If FileIO.CanRead Then
                If FileIO.Length > 0 Then
                    Try
                        Settings = Formatter.Deserialize(FileIO)
                        FileIO.Close()
                        Return Settings
                    Catch ex As Exception
                    End Try
                End If
                FileIO.Close()
            End If
        End If
        Return Nothing
    End Function

    ' Changes "C:\Program Files\MicroSoftOffice" to "C:\Program Files\", returns "" for Error
    Public Shared Function PathOnly(ByVal FileName As String) As String
        Dim I As Integer
        Dim L As Integer
        Try
            ' Both separator styles are accepted, and the later of the two in the string wins.
            I = FileName.LastIndexOf("/")
            L = FileName.LastIndexOf("\")
            ' Single-line If: with no "/" the backslash index is used; otherwise the backslash is
            ' used only if it comes after the slash.
            If I = -1 Then I = L Else If (L >= 0) And (L > I) Then I = L
            PathOnly = CorrectPath(FileName.Substring(0, I))
        Catch ex As Exception
            PathOnly = ""
        End Try
    End Function

    ' Changes "C:\Program Files\Test.txt" to "Test.txt", returns "" for Error
    Public Shared Function FileNameOnly(ByVal FileName As String) As String
        Dim I As Integer
        Dim L As Integer
        Try
            I = FileName.LastIndexOf("/")
            L = FileName.LastIndexOf("\")
            If I = -1 Then I = L Else If (L >= 0) And (L > I) Then I = L
            FileNameOnly = FileName.Substring(I + 1)
        Catch ex As Exception
            FileNameOnly = ""
        End Try
    End Function

    ' Creates a Path (Including all SubDirectories)
    Public Shared Function MakePath(ByVal Path As String) As Boolean
        Try
            ' DirectoryInfo.Create builds every missing parent directory; any failure, such as an
            ' invalid path or no rights, yields False.
            Dim DI As New System.IO.DirectoryInfo(Path)
            If DI.Exists = False Then DI.Create()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' Append a Path-Delimiter if needed
    Public Shared Function CorrectPath(ByVal Path As String) As String
        ' Inputs shorter than two characters, such as "C" or "\", give "", while "C:" becomes
        ' "C:\"; a Nothing path throws.
        If Path.Length >= 2 Then
            If (Not Path.Chars(Path.Length - 1) = "/") And (Not Path.Chars(Path.Length - 1) = "\") Then
                Return Path & "\"
            Else
                Return Path
            End If
        Else
            Return ""
        End If
    End Function

    ' Create a Relative Path from Path and RootPath
    Public Shared Function RelativePath(ByVal Path As String, ByVal RootPath As String) As String
        ' T is a 1-based count of matched leading characters; the comparison is case-insensitive
        ' because both strings are lowercased, and the result is lowercased as well.
        Dim T As Integer = 1
        Path = Path.ToLower()
        ' RootPath is treated as a file path: only its folder, with a trailing separator, is used
        ' as the base.
        RootPath = PathOnly(RootPath.ToLower())
        ' Example: Path "C:\a\b\x.txt" with RootPath "C:\a\b\p.cfg" gives root "c:\a\b\", length
        ' 7. T climbs to 7 and the loop stops, so Substring(7) yields "x.txt".
        While (T < Path.Length) And (T < RootPath.Length) AndAlso (Path.Chars(T - 1) = RootPath.Chars(T - 1))
            T += 1
        End While

        ' Only shared leading characters are counted, not whole folder names, so a root that
        ' matches just part of a folder name still cuts the path at that point.
        If (T > 1) Then
            Return Path.Substring(T)
        Else
            Return Path
        End If
    End Function

    ' Create an AbsolutePath from RelativePath and RootPath
    Public Shared Function FullPath(ByVal Path As String, ByVal RootPath As String) As String
        If Path Is Nothing Then
            Return ""
        End If
        If Path.Length < 2 Then
            Return Path
        End If
        ' A drive letter ("X:") or a UNC prefix ("\\") marks Path as absolute and returns it
        ' unchanged; otherwise it is appended to the folder of RootPath.
        If Path.Chars(1) = ":"c Or Path.Substring(0, 2) = "\\" Then
            Return Path
        Else
            Return CorrectPath(PathOnly(RootPath)) & Path
        End If
    End Function

    ' Liefert aus einem String nur die Ziffern und entfernt sonstige Zeichen
    Public Shared Function NurZiffern(ByVal S As String) As String
        Try
            If S Is Nothing Then
                NurZiffern = ""
            Else
                Dim T As Integer
                Dim Temp As New System.Text.StringBuilder(S.Length)
                ' Signs are kept wherever they appear, so "Tel: +49 (0)89-12" becomes "+49089-12".
                For T = 0 To S.Length - 1
                    If (S.Chars(T) >= "0" And S.Chars(T) <= "9") Or _
                       (S.Chars(T) = "-") Or _
                       (S.Chars(T) = "+") _
                       Then Temp.Append(S.Chars(T))
                Next
                NurZiffern = Temp.ToString
            End If
        Catch ex As Exception
            NurZiffern = ""
        End Try
    End Function

    ' Holt das Nächste Hunk aus dem Stream
    Public Shared Function GetHunk(ByVal Stream As String, ByRef idx As Integer, ByVal Trenner As Char) As String
        ' idx is a 1-based read position that is advanced past the separator, so repeated calls
        ' walk the fields in order.
        Try
            Dim idx2 As Integer
            If (idx < 1) Then idx = 1
            ' Example with "a;bb;c", ";" and idx 1: the separator is found at 1, idx2 becomes 2,
            ' "a" is returned and idx becomes 3. The next call returns "bb" with idx 6, then "c"
            ' with idx 8.
            idx2 = Stream.IndexOf(Trenner, idx - 1)
            If (idx2 = -1) Then
                ' With no further separator the field runs to the end of the string; the +1 makes
                ' idx2 a 1-based position one past the field.
                idx2 = Stream.Length + 1
            Else
                idx2 = idx2 + 1
            End If
            ' Two adjacent separators give an empty field, and the position still advances past
            ' it.
            If idx2 = idx Then
                idx = idx2 + 1
                GetHunk = ""
            ElseIf idx2 > 0 And idx2 > idx Then
                GetHunk = Stream.Substring(idx - 1, idx2 - idx)
                idx = idx2 + 1
            Else
                GetHunk = ""
            End If
        Catch ex As Exception
            GetHunk = ""
        End Try
    End Function

    ' Holt ein Hunk aus einem Zeichen-   Stream ( T = Trenner )
    Public Shared Function Hunk(ByVal Stream As String, ByVal HunkNr As Integer, ByVal Trenner As Char) As String
        Dim T As Integer
        Dim I As Integer
        ' HunkNr is 1-based; for HunkNr of 0 or less the loop does not run and "" is returned.
        Hunk = ""
        I = 0
        ' Each call rescans from the start and skips HunkNr - 1 fields, so the cost grows with the
        ' field number.
        For T = 1 To HunkNr
            Hunk = Tools.GetHunk(Stream, I, Trenner)
        Next
    End Function

    ' Zählt die Hunk's im Stream
    Public Shared Function HunkCount(ByVal Stream As String, ByVal Trenner As Char) As Integer
        Dim C As Integer
        Dim I As Integer
        Try
            If (Stream.Length > 0) Then
                I = Stream.IndexOf(Trenner)
                ' Counts separators; the count is then raised by one, so "a;b;c" gives 3.
                While (I >= 0)
                    C += 1
                    I = Stream.IndexOf(Trenner, I + 1)
                End While
            End If
            ' A string without any separator yields 0, not 1, so a single field is counted as
            ' none.
            If C > 0 Then C += 1
            HunkCount = C
        Catch ex As Exception
            HunkCount = 0
        End Try
    End Function


    Shared Function NorterenCaption() As String
        Return Application.ProductName & "     V" & Application.ProductVersion & "   (c) by SYBELIO"
    End Function

    ' [JA,YES,1,ON,ENABLE] -> True
    Public Shared Function TrueFalse(ByVal S As String) As Boolean
        ' Matching ignores case; Nothing or any unlisted word yields the function's default False.
        If Not S Is Nothing Then
            Select Case S.ToLower()
                Case "1", "ja", "yes", "on", "enabled", "enable", "true"
                    TrueFalse = True
                Case Else
                    TrueFalse = False
            End Select
        End If
    End Function


    ' Direct File IO
    Public Shared Function FileExists(ByVal Filename As String) As Boolean
        FileExists = IO.File.Exists(Filename)
    End Function

    Public Shared Sub FileAppend(ByVal FileName As String, ByVal Data As String)
        Dim SW As System.IO.StreamWriter
        ' Data is written only to a file that already exists; a missing file is never created and
        ' the call does nothing.
        If FileExists(FileName) = True Then
            SW = New System.IO.StreamWriter(FileName, True)
            SW.Write(Data)
            SW.Close()
        End If
    End Sub

    ' -------------------------------------------- SIWINET Protokoll -------------------------------------------
    '   cmdId = eine von RaceBusCommand
    '   Data = Inhalt des Kommandos (verschieden Daten oder der leere String)
    ' fertig ramponiertes Kommando als String

    Public Shared Function rbMsg(ByVal cmdId As Integer, ByVal Data As String, ByVal SeqNr As Integer, ByVal NewCfgID As String) As String
        ' Sendpufferänderung ----------------------------------------------------------------------------------------------------
        Dim MM As New System.Text.StringBuilder
        Dim TimeStp As Date

        REM  bei ev. FremdSystem hier die CfgId lesen oder die Zahl aus dem System der ausgesagt

        Dim Reg = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\\SYBELIO\\SYSTEM")
        Tools.rbID = Reg.GetValue("IDENTIFIER", "A")
        Reg.Close()
        ' rbCfgID keeps its value across calls, so a NewCfgID given once applies to every later
        ' message until another one is passed.
        If (Tools.rbCfgID = "") Then Tools.rbCfgID = "????????"
        If NewCfgID <> "" Then Tools.rbCfgID = NewCfgID.PadLeft(8)

        ' A cmdId of zero or less builds no message and returns Nothing.
        If cmdId > 0 Then
            ' SeqNr is passed ByVal, so the incremented value stays local to this call; values
            ' above 9999 wrap to 1.
            SeqNr = SeqNr + 1
            If SeqNr > 9999 Then SeqNr = 1
            TimeStp = Date.Now
            MM.Append(ASCIIBinary.STX)
            MM.Append("....") ' STX + Längenfeld (4 Zeichen)
            MM.Append(Tools.rbID)                           ' System (IDENTIFIER)
            ' PadLeft pads with spaces, so 42 is written as "  42".
            MM.Append(SeqNr.ToString.PadLeft(4))            ' Laufende Nummer (4 Zeichen) 0000 .. 9999
            MM.Append(TimeStp.ToString("ddMMyyyyHHmmss"))       ' Zeitstempel    (14 Zeichen)
            MM.Append(Tools.rbCfgID)            ' ProgrammStartNummer (8 Zeichen) fix mit Time
            ' The command is written in hex with a leading zero when needed, so 10 becomes "0A".
            MM.Append(cmdId.ToString("X").PadLeft(2, "0"))                  ' Command (2 Zeichen)
            MM.Append(Data)
            ' The replacement is limited to the four placeholder characters at index 1, so "...."
            ' occurring inside Data is not touched. The +3 accounts for the "00" and ETX still to
            ' come, so the field holds the full message length, for example 0037 for a
            ' one-character identifier and empty Data.
            MM.Replace("....", (MM.Length + 3).ToString.PadLeft(4, "0"), 1, 4)
            MM.Append("00")
            MM.Append(ASCIIBinary.ETX)
            Return MM.ToString
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function rbParse(ByRef RX As String, ByRef cmdId As RaceBusCommand, ByRef Data As String, ByRef system As String, ByRef CfgId As String, ByRef TimeStamp As String, ByRef SeqNr As Integer) As Boolean
        ' The fixed offsets assume a one-character system identifier: STX at 0, length at 1-4,
        ' system at 5, sequence at 6-9, timestamp at 10-23, config id at 24-31 and command at
        ' 32-33.
        If RX.Length < 36 Then Return False
        If Not RX.Chars(0) = ASCIIBinary.STX Then Return False
        system = RX.Substring(5, 1)
        ' The substring is converted implicitly to Integer, so a non-numeric sequence field throws
        ' here instead of returning False.
        SeqNr = RX.Substring(6, 4)
        TimeStamp = RX.Substring(10, 14)
        CfgId = RX.Substring(24, 8)
        cmdId = dHex(RX.Substring(32, 2))
        ' Everything from offset 34 up to the last two characters is taken as Data.
        Data = RX.Substring(34, RX.Length - 36)
        Return True
    End Function

    Public Shared Function dHex(ByVal h As String) As Integer
        Try
            ' The prefixed string is converted to Integer as a VB hex literal, so "0A" gives 10;
            ' on a conversion error the function returns its default 0.
            Return "&h" & h
        Catch ex As Exception
        End Try
    End Function


    Public Shared Function decStn(ByVal s As String) As Integer
        Dim N1, n2 As Integer
        ' Inverse of codN: the middle and last characters hold STN \ 192 and STN Mod 192, each
        ' offset by 64. Any length other than 3 gives 0.
        If s.Length = 3 Then N1 = Asc(s.Chars(1)) : n2 = Asc(s.Chars(2)) : decStn = 192 * (N1 - 64) + (n2 - 64)
    End Function

    Public Shared Function decRI(ByVal s As String) As Integer
        ' The first character carries the RI value offset by 32.
        If s.Length = 3 Then decRI = Asc(s.Chars(0)) - 32
    End Function

    ' ----------------------------- KODIERUNG STATION UND ROHINFO ----------
    Public Shared Function codN(ByVal STN As Integer) As String
        Return codN(STN, 0)
    End Function

    Public Shared Function codN(ByVal STN As Integer, ByVal RI As Integer) As String

        ' Station numbers above 36864 become 0, and RI values above 32 become 0.
        If STN > 36864 Then STN = 0
        If RI > (&H40 - &H20) Then RI = 0
        Dim V1 As Integer = &H20
        Dim V2 As Integer = &H40
        Dim V3 As Integer = &H40
        ' Negative RI values are left out of the first character, which then stays at its base
        ' value of 32.
        If RI >= 0 And RI < 32 Then
            V1 += RI
        End If
        If STN < 36864 Then
            ' Example: STN 500 gives 500 \ 192 = 2 and 500 - 384 = 116, so the characters are
            ' Chr(66) and Chr(180), which decStn turns back into 500.
            V2 = STN \ (&H40 * 3)
            V3 = STN - V2 * (&H40 * 3)
            V2 += &H40
            V3 += &H40
        ElseIf STN < 1179648 Then
            V1 = STN \ 36864
            V2 = (STN - V1 * 36864) \ (&H40 * 3)
            V3 = STN - V1 * 36864 - V2 * (&H40 * 3)
            V1 += &H20
            V2 += &H40
            V3 += &H40
        End If
        Return Chr(V1) & Chr(V2) & Chr(V3)
    End Function


    ' Wandelt StreamDaten in "Lesbares Format um"
    Public Shared Function LogTransform(ByVal RawData As String, Optional ByVal AllHex As Boolean = False) As String
        Dim I As Integer
        Dim Temp As New System.Text.StringBuilder
        If AllHex = True Then
            For I = 1 To RawData.Length
                ' Each character becomes its code in hex without padding, followed by a space, so
                ' "AB" becomes "41 42 ".
                Temp.AppendFormat("{0:X} ", AscW(RawData.Chars(I - 1)))
            Next
        Else
            For I = 1 To RawData.Length
                ' Only SOH, STX and ETX are named; all other characters, including other control
                ' codes, are copied as they are.
                Select Case RawData.Chars(I - 1)
                    Case ASCIIBinary.SOH : Temp.Append("[SOH]")
                    Case ASCIIBinary.STX : Temp.Append("[STX]")
                    Case ASCIIBinary.ETX : Temp.Append("[ETX]")
                    Case Else
                        Temp.Append(RawData.Chars(I - 1))
                End Select
            Next
        End If
        Return Temp.ToString
    End Function

    ' Ersetzt Umlaute und komische Zeichen
    Public Shared Function Keine_Umlaute(ByVal A As String) As String
        Dim I As Integer
        Dim Temp As New System.Text.StringBuilder
        Try
            For I = 1 To A.Length
                Select Case A.Chars(I - 1)
                    Case "Ä" : Temp.Append("AE")
                    Case "Ö" : Temp.Append("OE")
                    Case "Ü" : Temp.Append("UE")
                    Case "ä" : Temp.Append("ae")
                    Case "ö" : Temp.Append("oe")
                    Case "ü" : Temp.Append("ue")
                    ' Note that "ß" becomes uppercase "SS" even inside lowercase text.
                    Case "ß" : Temp.Append("SS")
                    Case "é", "è" : Temp.Append("e")
                    Case "ú", "ù" : Temp.Append("u")
                    Case "ó", "ò" : Temp.Append("o")
                    Case "á", "à" : Temp.Append("a")
                    Case "í", "ì" : Temp.Append("i")
                    Case "É", "È" : Temp.Append("E")
                    Case "Ú", "Ù" : Temp.Append("U")
                    Case "Ò", "Ó" : Temp.Append("O")
                    Case "À", "Á" : Temp.Append("A")
                    Case "Ì", "Í" : Temp.Append("I")
                    Case Else : Temp.Append(A.Chars(I - 1))
                End Select
            Next
        Catch ex As Exception
            ' On an error, such as a Nothing input, the builder is reset and the input is returned
            ' unchanged, so Nothing gives "".
            Temp.Length = 0 : Temp.Append(A)
        End Try
        Return Temp.ToString
    End Function


    ' Verkürzt einen Namen
    Public Shared Function ShortName(ByVal NAM As String, ByVal leng As Integer, ByVal Mode As Integer) As String
        Dim I, T, BB, IZ, CC As Integer
        Try
            ' Mode 3 only applies when the name fits; longer names are handled as Mode 1.
            If (NAM.Length > leng) And (Mode = 3) Then Mode = 1

            If NAM.IndexOf("/") >= 0 Then
                If (Mode = 3) Or (Mode = 4) Or (Mode = 6) Or (Mode = 7) Then
                    ' Modes 3, 4, 6 and 7 reduce each side of "A/B" to the first word of that
                    ' side; the result is then cut to leng, and if it is shorter than leng the
                    ' exception leaves the reduced string as it is.
                    NAM = Tools.Hunk(Tools.Hunk(NAM, 1, "/").Trim, 1, " ") & "/" & Tools.Hunk(Tools.Hunk(NAM, 2, "/").Trim, 1, " ")
                End If
                NAM = NAM.Substring(0, leng)
            Else
                IZ = 0
                CC = NAM.IndexOf(" ") + 1
                ' Finds IZ, the 1-based position of the first lowercase letter; setting T to the
                ' length ends the loop.
                For T = 1 To NAM.Length
                    BB = Asc(NAM.Substring(T - 1, 1))
                    ' Reading one character ahead throws at the last character, so a name whose
                    ' only lowercase letter is last, or that has none, is returned unchanged.
                    I = Asc(NAM.Substring(T, 1))
                    If ((BB >= Asc("a")) And (BB <= Asc("z"))) Or _
                           (BB = Asc("ä")) Or _
                           (BB = Asc("ö")) Or _
                           (BB = Asc("ü")) Or _
                           (BB = Asc("á")) Then IZ = T : T = NAM.Length
                Next
                ' Example "MUELLER Hans": IZ is 10, Mode 0 gives "MUELLER H.", Mode 2 gives
                ' "MUELLER", and Mode 1 gives "H. MUELLER".
                If (IZ > 0) And (Mode = 0) Then NAM = NAM.Substring(0, IZ - 1) & "."
                If (IZ > 1) And (Mode = 1) Then NAM = NAM.Substring(0, IZ - 1) & "." & NAM.Substring(IZ + 1) : NAM = NAM.Substring(IZ - 2, 1) & ". " & NAM.Substring(0, IZ - 3)
                If (IZ > 0) And (Mode = 2) Then NAM = NAM.Substring(0, IZ - 3)
            End If
        Catch ex As Exception
        End Try
        Return NAM
    End Function

    ' Macht aus einem String eine Zahl, 0 für "UjH6Z"
    Public Shared Function GetInt(ByVal S As String) As Integer
        Try
            ' CInt follows VB rules: it uses the current culture and rounds fractional text such
            ' as "2.5" to the even number 2; any failure gives 0.
            Return CInt(S)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ' Liefert eine Zufallszahl im Bereich MinValue (inklusive) bis MaxValue (exklusive)
    Private Shared Function NextRandom(ByVal MinValue As Integer, ByVal MaxValue As Integer) As Integer
        Dim Bytes(3) As Byte
        ' RandomGenerator must already exist, so this relies on makePassword creating it first;
        ' MaxValue must be greater than MinValue or the Mod fails.
        Tools.RandomGenerator.GetBytes(Bytes)
        Return MinValue + CInt(BitConverter.ToUInt32(Bytes, 0) Mod CUInt(MaxValue - MinValue))
    End Function

    ' Erzeugt ein Paßwort der Länge Maxlen (3 Großbuchstaben, 3 Ziffern, danach Kleinbuchstaben)
    Public Shared Function makePassword(ByVal maxLen As Integer) As String
        Dim ret As New System.Text.StringBuilder(maxLen), T As Integer
        ' The generator is created once, on first use, and then shared by all later calls.
        If Tools.RandomGenerator Is Nothing Then Tools.RandomGenerator = System.Security.Cryptography.RandomNumberGenerator.Create()
        For T = 1 To maxLen
            If T <= 3 Then ret.Append(Chr(NextRandom(Asc("A"), Asc("Z") + 1)))
            If T > 6 Then ret.Append(Chr(NextRandom(Asc("a"), Asc("z") + 1)))
            ' Digits are drawn from 1 to 9, so "0" never appears; with maxLen 8 the result has 3
            ' uppercase letters, 3 digits and 2 lowercase letters, and shorter lengths drop the
            ' later groups.
            If (T = 4) Or (T = 5) Or (T = 6) Then ret.Append(Chr(NextRandom(Asc("1"), Asc("9") + 1)))
        Next
        Return ret.ToString
    End Function

    ' Macht aus HHHH-hhhh-hahat   "HHHH-Hhhh-Hahat"
    Public Shared Function MixedCase(ByVal S As String) As String
        Dim I As Integer
        Dim R As New System.Text.StringBuilder
        ' The whole text is lowercased first, so only the first character and those after "/", "-"
        ' or a space end up uppercase: "HANS-PETER MÜLLER" becomes "Hans-Peter Müller".
        R.Append(S.ToLower)
        For I = 1 To R.Length
            If I = 1 Then
                R(I - 1) = R(I - 1).ToString.ToUpper
            Else
                If (R(I - 2) = "/"c) Or (R(I - 2) = "-"c) Or (R(I - 2) = " "c) Then
                    R(I - 1) = R(I - 1).ToString.ToUpper
                End If
            End If
        Next
        Return R.ToString
    End Function


    ' ------------------------------------------------------------------------
    ' Extrahiert den Rot-Anteil aus einer Farbe richtig
    Public Shared Function Color_R(ByVal C As Integer) As Integer
        ' Red is read from bits 16-23: for &H123456 this gives &H12 = 18, green gives &H34 = 52
        ' and blue gives &H56 = 86.
        Color_R = ((C And 16711680) \ 65536)
        If (Color_R > 255) Then Color_R = 255
    End Function

    ' Extrahiert den Grün-Anteil aus einer Farbe richtig
    Public Shared Function Color_G(ByVal C As Integer) As Integer
        Color_G = ((C And 65280) \ 256)
        If (Color_G > 255) Then Color_G = 255
    End Function

    ' Extrahiert den Blau-Anteil aus einer Farbe richtig
    Public Shared Function Color_B(ByVal C As Integer) As Integer
        Color_B = (C And 255)
        If (Color_B > 255) Then Color_B = 255
    End Function

    ' Extrahiert eine Ganzzahl aus einem Richtextrahmen ( Access)
    Public Shared Function Number(ByVal S As String) As Integer
        Try
            ' Unparsable or Nothing input leaves the function's default result of 0.
            Number = CInt(S.Trim)
        Catch ex As Exception

        End Try
    End Function

    ' Läd eine WebPage und liefert deren Inhalt in einem StringBuilder zurück
    Public Shared Function LoadWebPage(ByVal URI As String, Optional ByVal ReplaceBareLineFeeds As Boolean = False) As System.Text.StringBuilder
        ' An invalid URI throws here, outside the Try, and reaches the caller; later network
        ' errors are swallowed.
        Dim UriRequest As System.Net.WebRequest = System.Net.WebRequest.Create(URI)
        Dim Ret As System.Text.StringBuilder = New System.Text.StringBuilder
        Try
            Dim UriResponse As System.Net.WebResponse = UriRequest.GetResponse()
            Dim ResponseStream As System.IO.Stream = UriResponse.GetResponseStream()
            ' VB array bounds are inclusive, so these arrays have 513 elements, while each read
            ' fills at most 512.
            Dim buffer() As Byte = New Byte(512) {}
            Dim chars() As Char = New Char(512) {}
            Dim dec As System.Text.Decoder = System.Text.Encoding.GetEncoding("utf-8").GetDecoder() ' keeps a character split between two reads
            Dim AnzBytes As Integer = ResponseStream.Read(buffer, 0, 512)
            While (AnzBytes > 0)
                ' The decoder keeps a multi-byte UTF-8 sequence split across two reads and
                ' completes it on the next call.
                Ret.Append(chars, 0, dec.GetChars(buffer, 0, AnzBytes, chars, 0))
                AnzBytes = ResponseStream.Read(buffer, 0, 512)
            End While
            UriResponse.Close() ' also closes ResponseStream and frees the connection
        Catch ex As Exception ' Non-existent Pages, no Rights etc.
        End Try
        ' Only CR+LF pairs are removed, which joins the lines; lone LF or CR characters stay in
        ' the text.
        If ReplaceBareLineFeeds = True Then Ret.Replace(vbCrLf, "")
        Return Ret
    End Function

End Class
