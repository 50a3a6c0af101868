''' <summary>
''' The rules the terminal's jobs rest on, beyond what each job's own test shows (OFFLINE after the
''' timeout, penalty sums from the keys and OK refused while the clock runs are in the T4, T14 and
''' T13 tests).
''' </summary>
Public Class TerminalRuleTests
    Inherits TerminalTest

    <Fact>
    Public Sub MessagesOfTheOtherSystemAndRepeatsInARowAreIgnored()
        Start()
        Dim Impulse As String = "<TimingInput ChannelFunction=""channelSTF"" ChannelNr=""1"" Time=""10:16:02.50""/>"
        Send("<TimeOfDay>10:17:00</TimeOfDay>")
        Send(Impulse, "Backup")
        Send(Impulse)
        Send(Impulse)
        Send("<TimeOfDay>10:17:01</TimeOfDay>")
        WaitUntil(Function() F.StatusTime.Text = "10:17:01")
        Assert.Equal(1, H.Invoke(Function() F.ImpulseCollection.Count))
        Send(Impulse)
        WaitUntil(Function() F.ImpulseCollection.Count = 2)
    End Sub

    <Fact>
    Public Sub EditRefusedWithoutABibOrWithoutTimingControls()
        Start()
        LoadRace()
        Send("<OnCourse Position=""3"" Total=""3""><Participant Bib="""" Race="""" Warning=""""/></OnCourse>")
        WaitUntil(Function() OnCourse.Rows.Count = 4)
        Assert.False(Edit(OnCourse, 3, "START", "10:17:02.00"))
        H.Invoke(Sub()
                     F.toolSettings.PerformClick()
                     F.optTimingControls.Checked = False
                     F.btnCloseSettings.PerformClick()
                 End Sub)
        Assert.False(Edit(OnCourse, 1, "BIB", "13"))
        Assert.Equal(Nothing, Host.Receive(500))
    End Sub

End Class
