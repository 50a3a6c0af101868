''' <summary>
''' Checks the Tools helpers for saved window placement, registry settings, settings files, paths
''' and files, text handling and loading a web page. Disk tests work in a fresh directory from
''' TempDir. The web tests serve a fixed body from an HttpListener on a loopback port, found by
''' briefly starting a TcpListener on port zero.
''' </summary>
Public Class ToolsTests
    Private Shared Function TempDir() As String
        Dim D As String = IO.Path.Combine(IO.Path.GetTempPath(), "sybelio-tests-" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(D)
        Return D
    End Function

    ' ---------- L5: settings in the registry and in files ----------

    <Fact>
    Public Sub FormPlaceAndSettingsGoThroughTheRegistry()
        ' Fixed form names: each run writes its values again before reading them.
        Dim F As New Form With {.Name = "ToolsTestsPlaced", .StartPosition = FormStartPosition.Manual}
        F.SetBounds(10, 20, 300, 200)
        Tools.FormSizeToSettings(F)
        Dim G As New Form With {.Name = F.Name, .StartPosition = FormStartPosition.Manual}
        Tools.FormSizeFromSettings(G)
        ' G starts with default bounds, so equal bounds can only come from what was saved under
        ' the shared form name.
        Assert.Equal(New Drawing.Rectangle(10, 20, 300, 200), G.Bounds)

        Dim Path As String = "Software\\Tests\\" & Guid.NewGuid.ToString("N")
        ' The key path is new on every run, so the default comes back before anything is saved.
        Assert.Equal("none", Tools.GetSetting(Path, "Key", "none"))
        Tools.SaveSetting(Path, "Key", "value")
        Assert.Equal("value", Tools.GetSetting(Path, "Key", "none"))
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(Path)
    End Sub

    <Fact>
    Public Sub MaximizedFormComesBackMaximizedAndAnUnsavedOneOpensMaximized()
        Dim F As New Form With {.Name = "ToolsTestsMaximized", .WindowState = FormWindowState.Maximized}
        Tools.FormSizeToSettings(F)
        Dim G As New Form With {.Name = F.Name}
        Tools.FormSizeFromSettings(G)
        ' G is created in the normal state, so only the saved state can make it maximized.
        Assert.Equal(FormWindowState.Maximized, G.WindowState)

        Dim NeverSaved As New Form With {.Name = "ToolsTestsNeverSaved"}
        Tools.FormSizeFromSettings(NeverSaved)
        Assert.Equal(FormWindowState.Maximized, NeverSaved.WindowState)
    End Sub

    <Fact>
    Public Sub SettingsFilesInXmlAndBinary()
        Dim D As String = TempDir()
        ' An empty field in the string, such as the one before the host, must come back empty
        ' after both round trips.
        Dim P As New clsPortSettings("UDPReceiver:27333:0:8:1:n::host:UTF8:")
        Tools.SaveXMLSettings(IO.Path.Combine(D, "s.xml"), P, GetType(clsPortSettings))
        Dim X As clsPortSettings = Tools.LoadXMLSettings(IO.Path.Combine(D, "s.xml"), GetType(clsPortSettings))
        Assert.Equal(P.Settings, X.Settings)
        Tools.SaveBinary(IO.Path.Combine(D, "s.bin"), P)
        ' Comparing Settings strings checks every field at once, because the loaded object is a
        ' different instance.
        Dim B As clsPortSettings = Tools.LoadBinary(IO.Path.Combine(D, "s.bin"))
        Assert.Equal(P.Settings, B.Settings)
        IO.Directory.Delete(D, True)
    End Sub

    <Fact>
    Public Sub MissingSettingsFilesGiveZeroAndNothing()
        Dim Missing As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString("N"))
        ' A missing XML file gives the number 0 rather than Nothing, unlike LoadBinary.
        Assert.Equal(0, Tools.LoadXMLSettings(Missing, GetType(clsPortSettings)))
        Assert.Null(Tools.LoadBinary(Missing))
    End Sub

    ' ---------- L6: paths and files ----------

    <Fact>
    Public Sub PathsAndFiles()
        Assert.Equal("C:\Program Files\", Tools.PathOnly("C:\Program Files\Test.txt"))
        Assert.Equal("Test.txt", Tools.FileNameOnly("C:\Program Files\Test.txt"))
        Assert.Equal("C:\data\", Tools.CorrectPath("C:\data"))
        ' The base file's folder is C:\data and the target starts with C:\Data, so the match is
        ' expected to ignore case.
        Assert.Equal("x\f.txt", Tools.RelativePath("C:\Data\x\f.txt", "C:\data\prog.exe"))
        ' A relative path is resolved against the folder of the second argument, not against the
        ' file itself.
        Assert.Equal("C:\data\x\f.txt", Tools.FullPath("x\f.txt", "C:\data\prog.exe"))

        Dim D As String = IO.Path.Combine(TempDir(), "a", "b")
        Assert.True(Tools.MakePath(D))
        Dim File As String = IO.Path.Combine(D, "log.txt")
        IO.File.WriteAllText(File, "one")
        Assert.True(Tools.FileExists(File))
        ' FileAppend adds the text with no line break between the parts.
        Tools.FileAppend(File, "two")
        Assert.Equal("onetwo", IO.File.ReadAllText(File))
    End Sub

    <Fact>
    Public Sub ForwardAndMixedSeparatorsSplitAtTheLastOne()
        ' The path part keeps its own separators and gets a backslash at the end.
        Assert.Equal("a/b\", Tools.PathOnly("a/b/c.txt"))
        Assert.Equal("c.txt", Tools.FileNameOnly("a/b/c.txt"))
        Assert.Equal("a\b\", Tools.PathOnly("a\b/c.txt"))
        Assert.Equal("c.txt", Tools.FileNameOnly("a\b/c.txt"))
    End Sub

    <Fact>
    Public Sub AbsolutePathsStayAndAMissingFileIsNotAppended()
        Assert.Equal("D:\x.txt", Tools.FullPath("D:\x.txt", "C:\data\prog.exe"))
        Assert.Equal("\\srv\x.txt", Tools.FullPath("\\srv\x.txt", "C:\data\prog.exe"))
        ' A path of Nothing gives an empty string instead of a resolved path.
        Assert.Equal("", Tools.FullPath(Nothing, "C:\data\prog.exe"))
        Dim Missing As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString("N"))
        Tools.FileAppend(Missing, "x")
        Assert.False(Tools.FileExists(Missing))
    End Sub

    ' ---------- L7: text ----------

    <Fact>
    Public Sub TextHelpers()
        Assert.Equal("+490123-45", Tools.NurZiffern("+49 (0) 123-45"))
        ' Hunk counts from 1, and the empty third field still counts, which makes four.
        Assert.Equal("b", Tools.Hunk("a;b;;d", 2, ";"c))
        Assert.Equal(4, Tools.HunkCount("a;b;;d", ";"c))
        Assert.True(Tools.TrueFalse("Yes"))
        Assert.False(Tools.TrueFalse("no"))
        Assert.Equal("Mueller AErger", Tools.Keine_Umlaute("Müller Ärger"))
        Assert.Equal("MUELLER H.", Tools.ShortName("MUELLER Hans", 20, 0))
        Assert.Equal(12, Tools.GetInt("12"))
        Assert.Equal(42, Tools.Number(" 42 "))
        ' Each part after a hyphen, slash or space starts with a capital and goes on in lowercase.
        Assert.Equal("Hans-Peter/Mueller Smith", Tools.MixedCase("HANS-peter/MUELLER smith"))
        ' Eight characters: three capitals, three digits from 1 to 9 and two lowercase letters.
        Assert.Matches("^[A-Z]{3}[1-9]{3}[a-z]{2}$", Tools.makePassword(8))
        Assert.Matches("^\S+     V\d+\.\d+.*   \(c\) by ", Tools.NorterenCaption)
        ' &H123456 splits into red &H12, green &H34 and blue &H56, from the high byte down.
        Assert.Equal({&H12, &H34, &H56}, {Tools.Color_R(&H123456), Tools.Color_G(&H123456), Tools.Color_B(&H123456)})
        Assert.Equal("[STX]A[ETX]", Tools.LogTransform(ASCIIBinary.STX & "A" & ASCIIBinary.ETX))
    End Sub

    <Fact>
    Public Sub HunksWalkEmptyFieldsAndNoSeparatorCountsNone()
        Dim Idx As Integer = 0
        ' Idx carries the read position from call to call; the empty middle field comes back as an
        ' empty string, and reading past the end gives one too.
        Assert.Equal("a", Tools.GetHunk("a;;c", Idx, ";"c))
        Assert.Equal("", Tools.GetHunk("a;;c", Idx, ";"c))
        Assert.Equal("c", Tools.GetHunk("a;;c", Idx, ";"c))
        Assert.Equal("", Tools.GetHunk("a;;c", Idx, ";"c))
        ' Without any separator the count is 0, not 1.
        Assert.Equal(0, Tools.HunkCount("abc", ";"c))
    End Sub

    <Fact>
    Public Sub ShortNameModesAndBadNumbers()
        Assert.Equal("H. MUELLER", Tools.ShortName("MUELLER Hans", 20, 1))
        Assert.Equal("MUELLER", Tools.ShortName("MUELLER Hans", 20, 2))
        ' When both parts are in capitals, the name is expected to stay as it is.
        Assert.Equal("MUELLER HANS", Tools.ShortName("MUELLER HANS", 20, 0))
        Assert.Equal(0, Tools.GetInt("x"))
        Assert.Equal(0, Tools.Number("x"))
    End Sub

    <Fact>
    Public Sub LogTransformShowsCharacterCodesInHex()
        ' Each code is written in hex and followed by a space: STX is 2, A is 41 and ETX is 3.
        Assert.Equal("2 41 3 ", Tools.LogTransform(ASCIIBinary.STX & "A" & ASCIIBinary.ETX, True))
    End Sub

    ' ---------- L9: web page ----------

    ' Serves Body from a listener on a free loopback port and loads it as a caller would, Times times.
    Private Shared Function LoadServed(Body As Byte(), ReplaceBareLineFeeds As Boolean, Optional Times As Integer = 1) As String
        ' Starting and stopping a TcpListener on port zero yields a port that the HttpListener can
        ' then take.
        Dim L As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        L.Start()
        Dim Port As Integer = CType(L.LocalEndpoint, Net.IPEndPoint).Port
        L.Stop()
        Dim H As New Net.HttpListener
        H.Prefixes.Add("http://127.0.0.1:" & Port & "/")
        H.Start()
        ' The server answers Times requests in turn on a pool thread; each response has its length
        ' set and is closed so the client sees where it ends.
        Threading.Tasks.Task.Run(Sub()
                                     For I = 1 To Times
                                         Dim C As Net.HttpListenerContext = H.GetContext()
                                         C.Response.ContentLength64 = Body.Length
                                         C.Response.OutputStream.Write(Body, 0, Body.Length)
                                         C.Response.Close()
                                     Next
                                 End Sub)
        Try
            ' The results of all loads but the last are discarded, so only the last one is
            ' checked.
            For I = 2 To Times
                Tools.LoadWebPage("http://127.0.0.1:" & Port & "/page.html", ReplaceBareLineFeeds)
            Next
            Return Tools.LoadWebPage("http://127.0.0.1:" & Port & "/page.html", ReplaceBareLineFeeds).ToString
        Finally
            ' The listener is closed even when a load throws.
            H.Close()
        End Try
    End Function

    <Fact>
    Public Sub LoadWebPageReadsThePage()
        ' The third load of one server waits for a connection that the two before did not free.
        Assert.Equal("<p>lineGröße</p>", LoadServed(Text.Encoding.UTF8.GetBytes("<p>line" & vbCrLf & "Größe</p>"), True, 3))
    End Sub

    <Fact>
    Public Sub LoadWebPageKeepsACharacterSplitBetweenReads()
        ' The two bytes of ä sit at offsets 511 and 512, so a read ending at a 512-byte boundary
        ' splits them.
        Dim Body As String = New String("a"c, 511) & "ä"
        Assert.Equal(Body, LoadServed(Text.Encoding.UTF8.GetBytes(Body), False))
    End Sub

    <Fact>
    Public Sub LoadWebPageOfNoServerIsEmpty()
        Dim L As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        L.Start()
        Dim Port As Integer = CType(L.LocalEndpoint, Net.IPEndPoint).Port
        L.Stop()
        ' Nothing listens on the port, and the page is expected to load as an empty string rather
        ' than throw.
        Assert.Equal("", Tools.LoadWebPage("http://127.0.0.1:" & Port & "/").ToString)
    End Sub
End Class
