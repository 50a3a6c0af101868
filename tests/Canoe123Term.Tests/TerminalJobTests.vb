Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' One test a terminal job (T2-T24 in JOBS.md): the real window, messages from the host over UDP
''' (or TCP), user actions through the grids' input handlers and the toolbar, and the message that
''' reaches the host's port.
''' </summary>
Public Class TerminalJobTests
    Inherits TerminalTest

    ''' <summary>
    ''' Reads one message from the terminal's TCP stream a byte at a time up to the "|" separator
    ''' and returns it without the separator. Each byte becomes one character, so the text is taken
    ''' as single-byte characters. End of stream also ends the message, so a closed connection
    ''' returns what was read so far, possibly "". A read that outlasts the stream's ReadTimeout
    ''' raises an IOException instead.
    ''' </summary>
    Private Shared Function ReadMessage(Stream As NetworkStream) As String
        Dim Text As New Text.StringBuilder
        Dim B(0) As Byte
        ' AndAlso compares B(0) only after a byte was actually read, so a zero-byte read at end of
        ' stream stops the loop without looking at the previous byte.
        Do While Stream.Read(B, 0, 1) = 1 AndAlso B(0) <> AscW("|"c)
            Text.Append(ChrW(B(0)))
        Loop
        Return Text.ToString()
    End Function

    ''' <summary>
    ''' Polls Pending every 50 ms for up to five seconds, so the test fails with a clear message
    ''' instead of blocking forever in AcceptTcpClient when the terminal never connects.
    ''' </summary>
    Private Shared Function Accept(Listener As TcpListener) As NetworkStream
        Dim Until As Date = Now.AddSeconds(5)
        Do Until Listener.Pending()
            If Now > Until Then Assert.Fail("the terminal did not connect")
            Threading.Thread.Sleep(50)
        Loop
        Dim Stream As NetworkStream = Listener.AcceptTcpClient().GetStream()
        ' The five-second read timeout bounds each later ReadMessage on this stream in the same
        ' way.
        Stream.ReadTimeout = 5000
        Return Stream
    End Function

    ''' <summary>
    ''' Types the bib into the toolbar box and presses Return on its inner TextBox through the key
    ''' handlers, so the window sends AddBibOnCourse just as it would for a user.
    ''' </summary>
    Private Sub AddBib(Bib As String)
        H.Invoke(Sub() F.toolAddBib.Text = Bib)
        H.PressKey(F.toolAddBib.TextBox, Keys.Return)
    End Sub

    <Fact>
    Public Sub T2_BroadcastMode_ListensOnViewerPortAndSendsToTerminalPort()
        Start()
        Send("<TimeOfDay>10:17:00</TimeOfDay>")
        ' The bib is only entered once the host's TimeOfDay shows in the status bar, which proves
        ' the window is already receiving on its viewer port.
        WaitUntil(Function() F.StatusTime.Text = "10:17:00")
        AddBib("5")
        Assert.Equal(Sent("<AddBibOnCourse Bib=""5"" />"), Host.Receive())
    End Sub

    <Fact>
    Public Sub T3_SpecificMode_OneTcpConnectionToTheMainThenTheBackupHost()
        ' Specific mode makes the window open a TCP connection, so the listener on the main viewer
        ' port has to be started before Start creates the window.
        Settings.SpecificConnection = True
        Dim Listener As New TcpListener(IPAddress.Loopback, frmTerminal.VIEWER_MAIN)
        Listener.Start()
        Try
            Start()
            For Each System As String In {"Main", "Backup"}
                ' After the switch to Backup the window opens a new connection, which the same
                ' listener accepts, so each pass checks the connection for one system.
                If System = "Backup" Then H.Invoke(Sub() F.statusSystemBackup.PerformClick())
                Dim Stream As NetworkStream = Accept(Listener)
                ' System.Length gives each pass its own time, 11:00:04 for Main and 11:00:06 for
                ' Backup, so the wait below can only succeed on a message read over the new
                ' connection.
                Dim B() As Byte = Text.Encoding.UTF8.GetBytes(Sent("<TimeOfDay>11:00:0" & System.Length & "</TimeOfDay>", System) & "|")
                Stream.Write(B, 0, B.Length)
                WaitUntil(Function() F.StatusTime.Text = "11:00:0" & System.Length)
                AddBib("6")
                ' The reply is read from the same stream the time was written to, so the window
                ' must answer on the connection it receives from.
                Assert.Equal(Sent("<AddBibOnCourse Bib=""6"" />", System), ReadMessage(Stream))
            Next
        Finally
            ' Stopping the listener in Finally frees the viewer port even when an assertion fails,
            ' since the tests run one after another on the same ports.
            Listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub T4_TimeOfDayShown_SixSecondsWithoutItOfflineAndCourseEmptied()
        Start()
        LoadRace()
        H.Invoke(Sub()
                     Assert.Equal("10:17:00", F.StatusTime.Text)
                     Assert.Equal(Color.Black, F.StatusTime.BackColor)
                 End Sub)
        ' No further TimeOfDay arrives after LoadRace, so the window must go OFFLINE; the name
        ' puts this at six seconds, which the 9000 ms wait leaves room for.
        WaitUntil(Function() F.StatusTime.Text = "OFFLINE", 9000)
        H.Invoke(Sub()
                     Assert.Equal(Color.Red, F.StatusTime.BackColor)
                     ' Going offline also empties the course grid, leaving only row 0, the header.
                     Assert.Equal(1, OnCourse.Rows.Count)
                 End Sub)
    End Sub

    <Fact>
    Public Sub T5_RaceConfig_SetsGateAndSplitColumnsAndSectorHeaders()
        Start()
        Send(RACE_CONFIG)
        ' The RACE_CONFIG constant leaves GATE1 to GATE8 and SPLIT1 visible; GATE9 becoming hidden
        ' is the sign the message was applied.
        WaitUntil(Function() Not OnCourse.Cols("GATE9").Visible)
        H.Invoke(Sub()
                     Assert.True(OnCourse.Cols("GATE8").Visible)
                     Assert.True(OnCourse.Cols("SPLIT1").Visible)
                     Assert.False(OnCourse.Cols("SPLIT2").Visible)
                     ' The course grid and the control grid must take the same column visibility
                     ' and sector header styles.
                     For Each G As C1.Win.C1FlexGrid.C1FlexGrid In {OnCourse, F.gridControl}
                         Assert.False(G.Cols("GATE9").Visible)
                         ' Markers ;3;6; flip the sector after gates 3 and 6; "R" gates are red.
                         Assert.Same(G.Styles("Sector1Green"), G.Cols("GATE1").StyleFixed)
                         Assert.Same(G.Styles("Sector1Red"), G.Cols("GATE3").StyleFixed)
                         Assert.Same(G.Styles("Sector2Green"), G.Cols("GATE4").StyleFixed)
                         ' With the sector flipping after gates 3 and 6, gates 7 and 8 are back in
                         ' sector 1, so the red gate 7 reuses the Sector1Red style.
                         Assert.Same(G.Styles("Sector1Red"), G.Cols("GATE7").StyleFixed)
                     Next
                 End Sub)
    End Sub

    <Fact>
    Public Sub T6_OnCourse_FillsRowsWithTimesPenaltiesColoursAndClocks()
        Start()
        LoadRace()
        ' TOTAL is PEN plus TIME, 52 + 95.31 = 147.31, with START and FINISH shown to hundredths.
        Assert.Equal({"12", "K1M Heat 1", "52", "95.31", "147.31", "10:15:01.12", "10:16:36.43"},
                     {"BIB", "RACE", "PEN", "TIME", "TOTAL", "START", "FINISH"}.Select(Function(C) Cell(OnCourse, 1, C)))
        Assert.Equal({"0", "2", "50"}, {"GATE1", "GATE2", "GATE3"}.Select(Function(C) Cell(OnCourse, 1, C)))
        ' Each gate cell keeps its penalty as text and takes a style named after it, while a gate
        ' without a value, GATE4 here, stays Normal.
        Assert.Equal({"stScore0", "stScore2", "stScore50", "Normal"}, {"GATE1", "GATE2", "GATE3", "GATE4"}.Select(Function(C) StyleName(OnCourse, 1, C)))
        Assert.Equal("Gate 3 missed?", Cell(OnCourse, 2, "WARNING"))
        Assert.Equal("stError", StyleName(OnCourse, 2, "WARNING"))
        H.Invoke(Sub()
                     Assert.Null(OnCourse.GetCellImage(2, OnCourse.Cols("START").Index))
                     Assert.NotNull(OnCourse.GetCellImage(2, OnCourse.Cols("SPLIT1").Index))
                 End Sub)
    End Sub

    <Fact>
    Public Sub T7_Schedule_FillsRaceTreeAndRaceChoices()
        Start()
        LoadRace()
        H.Invoke(Sub()
                     Assert.Equal({"K1M-1", "C1W-1"}, F.treeSchedule.Nodes.Cast(Of TreeNode).Select(Function(N) N.Name))
                     Assert.Equal("C1W Heat 1", F.treeSchedule.Nodes("C1W-1").Text)
                 End Sub)
        ' Clicking row 2's RACE cell and pressing F2 opens its editor; the grid's first child
        ' control is taken as the drop-down, whose items are the race titles in schedule order.
        H.ClickCell(OnCourse, 2, Col(OnCourse, "RACE"))
        H.PressKey(OnCourse, Keys.F2)
        H.Invoke(Sub() Assert.Equal({"K1M Heat 1", "C1W Heat 1"}, CType(OnCourse.Controls(0), ComboBox).Items.Cast(Of String)))
        ' A short title used twice gets a number, and both races stay in the tree.
        Send(SCHEDULE.Replace("K1M Heat 1", "Heat 1").Replace("C1W Heat 1", "Heat 1"))
        WaitUntil(Function() F.treeSchedule.Nodes(0).Text = "Heat 1")
        ' Node names stay the race ids while the second "Heat 1" is shown as "Heat 1 2".
        H.Invoke(Sub() Assert.Equal({"K1M-1 Heat 1", "C1W-1 Heat 1 2"}, F.treeSchedule.Nodes.Cast(Of TreeNode).Select(Function(N) N.Name & " " & N.Text)))
    End Sub

    <Fact>
    Public Sub T8_Results_ShownForTheRaceSelectedInTheTree()
        Start()
        LoadRace()
        Send("<Results RaceId=""K1M-1"" MainTitle=""K1 Men"" SubTitle=""Heat 1""><Row Number=""1""><Participant StartOrder=""1"" Bib=""12"" Name=""Miller Tom"" Club=""KC"" Nat=""GER""/><Result Type=""T"" Rank=""2"" Pen=""52"" Time=""95.31"" Total=""147.31"" Gates=""  0  2 50""/></Row><Row Number=""2""><Participant StartOrder=""2"" Bib=""14"" Name=""Rossi Luca"" Club=""CC"" Nat=""ITA""/><Result Type=""T"" Rank=""1"" Pen=""0"" Time=""97.10"" Total=""97.10"" Gates=""  0  0  0""/></Row></Results>")
        ' The TimeOfDay sent after the Results gives the test something to wait for before it
        ' selects the race in the tree.
        Send("<TimeOfDay>10:17:01</TimeOfDay>")
        WaitUntil(Function() F.StatusTime.Text = "10:17:01")
        H.Invoke(Sub() F.treeSchedule.SelectedNode = F.treeSchedule.Nodes("K1M-1"))
        Dim G As C1.Win.C1FlexGrid.C1FlexGrid = F.gridControl
        ' Three rows: the header plus the two result rows.
        Assert.Equal(3, H.Invoke(Function() G.Rows.Count))
        ' The Gates attribute holds three characters per gate ("  0  2 50"), which become GATE1 to
        ' GATE3 as 0, 2 and 50; NOC is filled from Nat and RACEID from the Results RaceId.
        Assert.Equal({"K1M-1", "12", "Miller Tom", "GER", "52", "95.31", "147.31", "50"},
                     {"RACEID", "BIB", "NAME", "NOC", "PEN", "TIME", "TOTAL", "GATE3"}.Select(Function(C) Cell(G, 1, C)))
        Assert.Equal("Rossi Luca", Cell(G, 2, "NAME"))
        Assert.Equal({"stScore0", "stScore2", "stScore50"}, {"GATE1", "GATE2", "GATE3"}.Select(Function(C) StyleName(G, 1, C)))
        ' The rows change places and row 1 now has fewer gates: the gates past them are emptied.
        Send("<Results RaceId=""K1M-1"" MainTitle=""K1 Men"" SubTitle=""Heat 1""><Row Number=""1""><Participant StartOrder=""1"" Bib=""14"" Name=""Rossi Luca"" Club=""CC"" Nat=""ITA""/><Result Type=""T"" Rank=""1"" Pen=""0"" Time=""97.10"" Total=""97.10"" Gates=""  0""/></Row></Results>")
        ' Waiting on bib 14 in row 1 shows that the second Results was applied.
        WaitUntil(Function() CStr(G(1, "BIB")) = "14")
        Assert.Equal({"0", "", ""}, {"GATE1", "GATE2", "GATE3"}.Select(Function(C) Cell(G, 1, C)))
        ' Emptied gates also lose their score style and return to Normal instead of keeping
        ' stScore2 and stScore50.
        Assert.Equal({"stScore0", "Normal", "Normal"}, {"GATE1", "GATE2", "GATE3"}.Select(Function(C) StyleName(G, 1, C)))
    End Sub

    <Fact>
    Public Sub T9_Impulses_NewestFirstGroupedByOffsetInTheirChannelColumn()
        Start()
        Send("<TimeOfDay>10:17:00</TimeOfDay>")
        Send("<TimingInput ChannelFunction=""channelSTF"" ChannelNr=""1"" Time=""10:16:02.50""/>")
        Send("<TimingInput ChannelFunction=""channelI1F"" ChannelNr=""3"" Time=""10:16:40.21""/>")
        Send("<TimingInput ChannelFunction="""" ChannelNr=""9"" Time=""10:16:40.60""/>")
        Dim G As C1.Win.C1FlexGrid.C1FlexGrid = F.gridImpulses
        ' The offsets are cut to whole seconds: 19.79 s and 19.40 s both give 19 and share row 1,
        ' while 57.50 s gives 57, so the older STF impulse ends up in row 2.
        WaitUntil(Function() G.Rows.Count = 3 AndAlso CStr(G(2, "STF")) <> "")
        ' 10:17:00 less each impulse, in whole seconds: 19, 19 and 57.
        Assert.Equal({"19", "10:16:40.60", "10:16:40.21", "57", "10:16:02.50"},
                     {Cell(G, 1, "TIME"), Cell(G, 1, "UNASSIGNED"), Cell(G, 1, "I1F"), Cell(G, 2, "TIME"), Cell(G, 2, "STF")})
        ' The impulse with an empty ChannelFunction lands in UNASSIGNED, whose column is drawn in
        ' red.
        Assert.Equal(Color.Red, H.Invoke(Function() G.Cols("UNASSIGNED").Style.ForeColor))
    End Sub

    <Fact>
    Public Sub T10_BibEnteredOnCourse_SendsEditBibOnCourse()
        Start()
        LoadRace()
        ' A bib typed on row 2 is sent with Position 2, the grid row, and an empty RaceId;
        ' choosing a race instead (T11) fills RaceId and keeps the row's bib.
        Assert.True(Edit(OnCourse, 2, "BIB", "9"))
        Assert.Equal(Sent("<EditBibOnCourse Position=""2"" Bib=""9"" RaceId="""" />"), Host.Receive())
    End Sub

    <Fact>
    Public Sub T11_RaceChosen_SendsEditBibOnCourseWithRaceId()
        Start()
        LoadRace()
        Assert.True(Edit(OnCourse, 1, "RACE", "C1W Heat 1"))
        ' The chosen title C1W Heat 1 is sent as its race id C1W-1, together with row 1's existing
        ' bib 12.
        Assert.Equal(Sent("<EditBibOnCourse Position=""1"" Bib=""12"" RaceId=""C1W-1"" />"), Host.Receive())
    End Sub

    <Fact>
    Public Sub T12_TimeEdited_SendsTiming()
        Start()
        LoadRace()
        ' Row 2 holds bib 7, and the edited column's name, FINISH, is sent as ChannelPosition.
        Assert.True(Edit(OnCourse, 2, "FINISH", "10:17:05.00"))
        Assert.Equal(Sent("<Timing Bib=""7"" ChannelPosition=""FINISH"" Time=""10:17:05.00"" />"), Host.Receive())
    End Sub

    <Fact>
    Public Sub T13_OkTicked_SendsCompleted_RefusedWhileTheClockRuns()
        Start()
        LoadRace()
        ' Ticking OK on row 2, whose FINISH is still empty (T16 fills it), is refused: the box
        ' stays clear, the status explains why, and the next message the host receives belongs to
        ' row 1.
        H.ClickCell(OnCourse, 2, Col(OnCourse, "OK"))
        H.Invoke(Sub()
                     Assert.False(CBool(OnCourse(2, "OK")))
                     Assert.StartsWith("Not allowed", F.statusInfo.Text)
                 End Sub)
        H.ClickCell(OnCourse, 1, Col(OnCourse, "OK"))
        Assert.Equal(Sent("<Scoring Bib=""12"" Completed=""Y"" />"), Host.Receive())
        Assert.True(H.Invoke(Function() CBool(OnCourse(1, "OK"))))
    End Sub

    <Fact>
    Public Sub T14_PenaltyKeys_AddToTheGateAndShowTheTemporaryColour()
        Start()
        LoadRace()
        H.ClickCell(OnCourse, 1, Col(OnCourse, "GATE4"))
        ' ChrW(K) gives the typed digit because Keys.D0 to Keys.D9 have the character codes of "0"
        ' to "9".
        For Each K As Keys In {Keys.D2, Keys.D2, Keys.D5, Keys.D0, Keys.D1}
            H.PressKey(OnCourse, K, ChrW(K))
        Next
        ' The cell shows each sum it sends, so the second 2 sends 4 and 5 adds 50 to 4.
        For Each Value As String In {"2", "4", "54", "0", "1"}
            ' The 0 is sent as 0 and not added to 54, and the 1 after it is sent as 1, which the
            ' cell keeps.
            Assert.Equal(Sent("<Scoring Bib=""12""><Penalty Gate=""4"" Value=""" & Value & """ /></Scoring>"), Host.Receive())
        Next
        Assert.Equal("1", Cell(OnCourse, 1, "GATE4"))
        ' The sent value stays in the temporary stTemp2 style instead of a stScore style.
        Assert.Equal("stTemp2", StyleName(OnCourse, 1, "GATE4"))
    End Sub

    <Fact>
    Public Sub T15_RightClickOnTimingCell_SwitchesItsChannel()
        Start()
        LoadRace()
        ' A right click sends the cell's channel switched over: row 1's START to HasChannel 1 and
        ' row 2's SPLIT1 to HasChannel 0, each with the row's bib.
        H.ClickCell(OnCourse, 1, Col(OnCourse, "START"), MouseButtons.Right)
        Assert.Equal(Sent("<Timing Bib=""12"" ChannelPosition=""START"" HasChannel=""1"" />"), Host.Receive())
        H.ClickCell(OnCourse, 2, Col(OnCourse, "SPLIT1"), MouseButtons.Right)
        Assert.Equal(Sent("<Timing Bib=""7"" ChannelPosition=""SPLIT1"" HasChannel=""0"" />"), Host.Receive())
    End Sub

    <Fact>
    Public Sub T16_RecoverImpulse_FillsTheEmptyTimingCellAndSendsIt()
        Start()
        LoadRace()
        Send("<TimingInput ChannelFunction=""channelFIF"" ChannelNr=""5"" Time=""10:16:59.10""/>")
        Dim G As C1.Win.C1FlexGrid.C1FlexGrid = F.gridImpulses
        ' The FIF impulse is the only one, so it is row 1 of the impulse grid.
        WaitUntil(Function() G.Rows.Count = 2)
        ' Selects the impulse cell and then calls the grid's protected OnDoubleClick directly,
        ' since ClickCell produces only a single click.
        Dim DoubleClickImpulse = Sub()
                                     H.ClickCell(G, 1, Col(G, "FIF"))
                                     H.Invoke(Sub() TerminalHarness.Raise(G, "OnDoubleClick", EventArgs.Empty))
                                 End Sub
        ' Recovery targets the course cell selected beforehand; the Recover tool then waits for an
        ' impulse, shown by the status text and the red panel.
        H.ClickCell(OnCourse, 2, Col(OnCourse, "FINISH"))
        H.Invoke(Sub() F.toolRaceRecoverImpulse.PerformClick())
        H.Invoke(Sub()
                     Assert.StartsWith("Double Click on the impulse", F.statusInfo.Text)
                     Assert.Equal(Color.Red, F.SplitContainer.Panel2.BackColor)
                 End Sub)
        DoubleClickImpulse()
        Assert.Equal(Sent("<Timing Bib=""7"" ChannelPosition=""FINISH"" Time=""10:16:59.10"" />"), Host.Receive())
        Assert.Equal("10:16:59.10", Cell(OnCourse, 2, "FINISH"))
        ' Repeating it on the now filled FINISH is refused, and with PEN selected, which is not a
        ' time column, it is refused with a different message.
        DoubleClickImpulse()
        Assert.Equal("The destination time must be empty for safety!", H.Invoke(Function() F.statusInfo.Text))
        H.ClickCell(OnCourse, 2, Col(OnCourse, "PEN"))
        DoubleClickImpulse()
        Assert.Equal("Select a valid time column on course", H.Invoke(Function() F.statusInfo.Text))
    End Sub

    <Fact>
    Public Sub T17_ClearImpulse_SendsAnEmptyTime()
        Start()
        LoadRace()
        H.ClickCell(OnCourse, 1, Col(OnCourse, "START"))
        ' Row 1's START is sent with an empty Time; the second press is refused with "There is no
        ' time!", showing the first one emptied the cell.
        H.Invoke(Sub() F.toolRaceDeleteImpulse.PerformClick())
        Assert.Equal(Sent("<Timing Bib=""12"" ChannelPosition=""START"" Time="""" />"), Host.Receive())
        H.Invoke(Sub() F.toolRaceDeleteImpulse.PerformClick())
        Assert.Equal("There is no time!", H.Invoke(Function() F.statusInfo.Text))
    End Sub

    <Fact>
    Public Sub T18_OutMenu_SendsRemoveFromCourseWithTheReason()
        Start()
        LoadRace()
        H.ClickCell(OnCourse, 2, Col(OnCourse, "BIB"))
        ' All four out actions run on the selected row 2 (bib 7) in one UI call; their messages
        ' arrive in the same order, the plain remove with an empty Reason.
        H.Invoke(Sub()
                     F.toolOutDNS.PerformClick()
                     F.toolOutDNF.PerformClick()
                     F.toolOutCAP.PerformClick()
                     F.toolRemoveFromCourse.PerformClick()
                 End Sub)
        For Each Reason As String In {"DNS", "DNF", "CAP", ""}
            Assert.Equal(Sent("<RemoveFromCourse Bib=""7"" Position=""2"" Reason=""" & Reason & """ />"), Host.Receive())
        Next
    End Sub

    <Fact>
    Public Sub T19_AddBibBox_SendsAddBibOnCourseOnEnter()
        Start()
        ' The box must be at least 40 pixels wide to be usable.
        Assert.True(H.Invoke(Function() F.toolAddBib.TextBox.Width) >= 40)
        H.Invoke(Sub() F.toolAddBib.Text = " 3")
        H.PressKey(F.toolAddBib.TextBox, Keys.D3, "3"c)
        ' The box now holds " 33 "; the message carries the trimmed bib 33, and Return empties the
        ' box.
        H.Invoke(Sub() F.toolAddBib.Text &= "3 ")
        H.PressKey(F.toolAddBib.TextBox, Keys.Return)
        Assert.Equal(Sent("<AddBibOnCourse Bib=""33"" />"), Host.Receive())
        Assert.Equal("", H.Invoke(Function() F.toolAddBib.Text))
    End Sub

    <Fact>
    Public Sub T20_PenaltyCorrection_SentFromGateCells_RefusedLeftOfGate1OrWhenOff()
        Start()
        LoadRace()
        ' This Results row has two gates, so GATE2 holds 2 before it is corrected to 50.
        Send("<Results RaceId=""K1M-1"" MainTitle=""K1 Men"" SubTitle=""Heat 1""><Row Number=""1""><Participant StartOrder=""1"" Bib=""12"" Name=""Miller Tom"" Club=""KC"" Nat=""GER""/><Result Type=""T"" Rank=""1"" Pen=""2"" Time=""95.31"" Total=""97.31"" Gates=""  0  2""/></Row></Results>")
        Send("<TimeOfDay>10:17:01</TimeOfDay>")
        WaitUntil(Function() F.StatusTime.Text = "10:17:01")
        H.Invoke(Sub() F.treeSchedule.SelectedNode = F.treeSchedule.Nodes("K1M-1"))
        Dim G As C1.Win.C1FlexGrid.C1FlexGrid = F.gridControl
        ' PEN lies left of GATE1 and is refused; a gate cell is refused while AllowPenaltyEditing
        ' is off and accepted once it is on.
        Assert.False(Edit(G, 1, "PEN", "0"))
        Settings.AllowPenaltyEditing = False
        Assert.False(Edit(G, 1, "GATE2", "0"))
        Settings.AllowPenaltyEditing = True
        Assert.True(Edit(G, 1, "GATE2", "50"))
        ' The correction names the race selected in the tree and the row's bib along with the gate
        ' number and the new value.
        Assert.Equal(Sent("<PenaltyCorrection RaceId=""K1M-1"" Bib=""12"" Gate=""2"" Value=""50"" />"), Host.Receive())
    End Sub

    <Fact>
    Public Sub T21_SettingsPanel_AppliesFeaturesAndRebuildsTheConnection()
        ' The listener has to exist before the panel switches to specific mode, since the rebuilt
        ' connection then goes out to this port.
        Dim Listener As New TcpListener(IPAddress.Loopback, frmTerminal.VIEWER_MAIN)
        Listener.Start()
        Try
            Start()
            H.Invoke(Sub()
                         F.toolSettings.PerformClick()
                         Assert.True(F.panelSettings.Visible)
                         Assert.True(F.optTimingControls.Checked)
                         ' Turning timing controls off hides START as soon as the panel closes,
                         ' and both options are written to the settings.
                         F.optTimingControls.Checked = False
                         F.optComSpecifc.Checked = True
                         F.btnCloseSettings.PerformClick()
                         Assert.False(F.panelSettings.Visible)
                         Assert.False(OnCourse.Cols("START").Visible)
                     End Sub)
            Assert.False(Settings.AllowTimingControls)
            Assert.True(Settings.SpecificConnection)
            Dim Stream As NetworkStream = Accept(Listener)
            ' A TimeOfDay arriving over TCP and showing in the status proves the window now reads
            ' from the rebuilt connection.
            Dim B() As Byte = Text.Encoding.UTF8.GetBytes(Sent("<TimeOfDay>12:00:00</TimeOfDay>") & "|")
            Stream.Write(B, 0, B.Length)
            WaitUntil(Function() F.StatusTime.Text = "12:00:00")
        Finally
            Listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub T22_BackupSwitch_SavesModeChangesImageAndUsesTheBackupPorts()
        Start()
        Dim MainImage As Image = H.Invoke(Function() F.statusSystem.Image)
        ' Switching to Backup stores the mode in the settings and swaps the status image.
        H.Invoke(Sub() F.statusSystemBackup.PerformClick())
        Assert.Equal("Backup", Settings.SystemMode)
        Assert.NotSame(MainImage, H.Invoke(Function() F.statusSystem.Image))
        ' HostPorts with Backup binds the host's backup port; disposing it frees that port for
        ' later tests, and switching to Main afterwards leaves the mode at Main again.
        Using BackupHost As New HostPorts(Backup:=True)
            BackupHost.Send(Sent("<TimeOfDay>10:30:00</TimeOfDay>", "Backup"))
            WaitUntil(Function() F.StatusTime.Text = "10:30:00")
            AddBib("8")
            Assert.Equal(Sent("<AddBibOnCourse Bib=""8"" />", "Backup"), BackupHost.Receive())
        End Using
        H.Invoke(Sub() F.statusSystemMain.PerformClick())
        Assert.Equal("Main", Settings.SystemMode)
    End Sub

    <Fact>
    Public Sub T23_Quit_NoKeepsTheWindow_YesSavesLayoutAndClosesTheSockets()
        Start()
        ' The probe binds the main viewer UDP port with address reuse off, so it succeeds only
        ' while no other socket holds that port.
        Dim PortFree = Function()
                           Using Probe As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
                               Probe.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, False)
                               Try
                                   Probe.Bind(New IPEndPoint(IPAddress.Any, frmTerminal.VIEWER_MAIN))
                                   Return True
                               Catch ex As SocketException
                                   Return False
                               End Try
                           End Using
                       End Function
        ' Answering No keeps the window, and Close returns False at once because it waits 0 ms for
        ' the UI thread when the answer is not Yes.
        Assert.False(H.Close(DialogResult.No))
        H.Invoke(Sub()
                     Assert.True(F.Visible)
                     ' The layout changed after the refused quit is what the confirmed quit must
                     ' save.
                     F.ClientSize = New Size(1000, 550)
                     F.SplitContainer.SplitterDistance = 200
                 End Sub)
        Assert.False(PortFree())
        ' On Yes, Close waits up to 10 s for the UI thread to end; after that the size and
        ' splitter are in the settings and the port can be bound again.
        Assert.True(H.Close(DialogResult.Yes))
        Assert.Equal(New Size(1000, 550), Settings.FormSize)
        Assert.Equal(200, Settings.SplitterPosition)
        Assert.True(PortFree())
    End Sub

    <Fact>
    Public Sub T24_RuntimeError_AppendedToTheErrorLog()
        ' The log is c:\Canoe123ErrorLog.txt; Mono (MONO_IOMAP=all) writes it into a folder "c:"
        ' under the working directory, so the test works in a folder of its own.
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "Canoe123Term.Tests")
        IO.Directory.CreateDirectory(IO.Path.Combine(Folder, "c:"))
        Dim Before As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = Folder
        Try
            ' The log starts with an earlier line so the test can show the error is appended
            ' rather than written over.
            IO.File.WriteAllText("c:\Canoe123ErrorLog.txt", "earlier" & vbLf)
            Start()
            ' The non-numeric NrGates makes the window fail while handling the message; the log
            ' must name DataInput and quote the last message, wrapped for the Main system.
            Send("<RaceConfig NrGates=""eight"" NrSplits=""1"" GateConfig=""N"" GateCaptions=""""/>")
            WaitUntil(Function() IO.File.ReadAllText("c:\Canoe123ErrorLog.txt").Contains("Runtime Error in:DataInput"))
            Dim Log As String = IO.File.ReadAllText("c:\Canoe123ErrorLog.txt")
            Assert.StartsWith("earlier", Log)
            Assert.Contains("DataInput Last Message:" & Environment.NewLine & "<Canoe123 System=""Main""><RaceConfig NrGates=""eight""", Log)
        Finally
            ' Restoring the working directory in Finally keeps later tests from running inside the
            ' temporary folder.
            Environment.CurrentDirectory = Before
        End Try
    End Sub

End Class
