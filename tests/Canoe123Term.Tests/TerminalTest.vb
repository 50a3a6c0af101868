Imports C1.Win.C1FlexGrid

''' <summary>
''' Base of the job tests: settings that point the terminal at this machine, the host's UDP ports,
''' the running window, and a race as the host sends it.
''' </summary>
Public MustInherit Class TerminalTest
    Implements IDisposable

    Protected Const RACE_CONFIG As String = "<RaceConfig NrGates=""8"" NrSplits=""1"" GateConfig=""NNRNNNRN"" GateCaptions=""1,2,3,4,5,6,7,8""/>"
    Protected Const SCHEDULE As String = "<Schedule><Race RaceId=""K1M-1"" ShortTitle=""K1M Heat 1"" RaceStatus=""3""/><Race RaceId=""C1W-1"" ShortTitle=""C1W Heat 1"" RaceStatus=""1""/><Race RaceId=""K1W-1"" ShortTitle=""K1W Heat 1"" RaceStatus=""5""/></Schedule>"
    ' Position 1 has finished, position 2 is running (START without FINISH).
    Protected Const ON_COURSE_1 As String = "<OnCourse Position=""1"" Total=""2""><Participant Bib=""12"" Race=""K1M Heat 1"" Warning=""""/><Result Type=""T"" Pen=""52"" Time=""95.31"" Total=""147.31""/><Result Type=""C"" Gates=""0,2,50,,-,0,0,2"" dtStart=""10:15:01.12"" dtSplit1=""10:15:45.30"" dtSplit2="""" dtFinish=""10:16:36.43"" chStart=""0"" chSplit1=""0"" chSplit2=""0"" chFinish=""0""/></OnCourse>"
    Protected Const ON_COURSE_2 As String = "<OnCourse Position=""2"" Total=""2""><Participant Bib=""7"" Race=""C1W Heat 1"" Warning=""Gate 3 missed?""/><Result Type=""T"" Pen=""2"" Time="""" Total=""""/><Result Type=""C"" Gates=""0,2,,,,,,"" dtStart=""10:16:02.50"" dtSplit1="""" dtSplit2="""" dtFinish="""" chStart=""0"" chSplit1=""1"" chSplit2=""0"" chFinish=""1""/></OnCourse>"

    Friend ReadOnly Settings As Canoe123Term.My.MySettings = Canoe123Term.My.MySettings.Default
    Protected Host As HostPorts
    Protected H As TerminalHarness

    Protected Sub New()
        Settings.BroadcastAddress = "127.0.0.1"
        Settings.Canoe123Main = "127.0.0.1"
        Settings.Canoe123Backup = "127.0.0.1"
        Settings.LocalAdapter = "(default)"
        Settings.SystemMode = "Main"
        Settings.SpecificConnection = False
        Settings.AllowTimingControls = True
        Settings.AllowImpulseHistory = True
        Settings.AllowPenaltyControl = True
        Settings.AllowPenaltyEditing = True
        Settings.AllowPenaltiesOnCourse = True
        Settings.FormSize = New Size(1200, 600)
        Settings.SplitterPosition = 250
    End Sub

    ''' <summary>Opens the host's ports and starts the window with the settings as they stand.</summary>
    Protected Sub Start()
        Host = New HostPorts()
        H = New TerminalHarness()
    End Sub

    Protected ReadOnly Property F As frmTerminal
        Get
            Return H.Form
        End Get
    End Property

    Protected ReadOnly Property OnCourse As C1FlexGrid
        Get
            Return H.Form.gridOnCourse
        End Get
    End Property

    Protected Function Col(Grid As C1FlexGrid, Name As String) As Integer
        Return H.Invoke(Function() Grid.Cols(Name).Index)
    End Function

    Protected Function Cell(Grid As C1FlexGrid, Row As Integer, Name As String) As String
        Return H.Invoke(Function() CStr(Grid(Row, Name)))
    End Function

    Protected Function StyleName(Grid As C1FlexGrid, Row As Integer, Name As String) As String
        Return H.Invoke(Function() Grid.GetCellRange(Row, Grid.Cols(Name).Index).Style.Name)
    End Function

    ''' <summary>Sends one message of the Main system as the host does.</summary>
    Protected Sub Send(Body As String, Optional System As String = "Main")
        Host.Send("<Canoe123 System=""" & System & """>" & Body & "</Canoe123>")
    End Sub

    ''' <summary>Waits until a check, run on the UI thread, holds.</summary>
    Protected Sub WaitUntil(Check As Func(Of Boolean), Optional TimeoutMs As Integer = 5000)
        Dim Until As Date = Now.AddMilliseconds(TimeoutMs)
        Do Until H.Invoke(Check)
            If Now > Until Then Assert.Fail("timed out waiting on the terminal")
            Threading.Thread.Sleep(50)
        Loop
    End Sub

    ''' <summary>The host's view: the next message the terminal sent, with its Canoe123 wrapper.</summary>
    Protected Function Sent(Body As String, Optional System As String = "Main") As String
        Return "<Canoe123 System=""" & System & """>" & Body & "</Canoe123>"
    End Function

    ''' <summary>The time of day, the race set-up, the schedule and two boats on course.</summary>
    Protected Sub LoadRace()
        Send("<TimeOfDay>10:17:00</TimeOfDay>")
        Send(RACE_CONFIG)
        Send(SCHEDULE)
        Send(ON_COURSE_1)
        Send(ON_COURSE_2)
        WaitUntil(Function() OnCourse.Rows.Count = 3 AndAlso CStr(OnCourse(2, "BIB")) = "7")
    End Sub

    ''' <summary>The user selects a cell, presses F2, types the text and presses Enter; False when no editor opened.</summary>
    Protected Function Edit(Grid As C1FlexGrid, Row As Integer, Name As String, Text As String) As Boolean
        H.ClickCell(Grid, Row, Col(Grid, Name))
        H.PressKey(Grid, Keys.F2)
        Return H.Invoke(Function()
                            If Grid.Controls.Count = 0 Then Return False
                            Dim Editor As Control = Grid.Controls(0)
                            If TypeOf Editor Is ComboBox Then CType(Editor, ComboBox).SelectedItem = Text Else Editor.Text = Text
                            TerminalHarness.Raise(Editor, "OnKeyDown", New KeyEventArgs(Keys.Enter))
                            Return True
                        End Function)
    End Function

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        If H IsNot Nothing Then H.Dispose()
        If Host IsNot Nothing Then Host.Dispose()
    End Sub
End Class
