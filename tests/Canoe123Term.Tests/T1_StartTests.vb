''' <summary>
''' Checks the state the main window starts in: the client size and splitter position written to the
''' settings before the harness creates the window are applied, the title holds "V" and the assembly
''' version's first three parts followed by a space, and both status items show images.
''' </summary>
Public Class T1_StartTests

    <Fact>
    Public Sub Start_ShowsVersionTitleSavedLayoutAndStatusBar()
        Canoe123Term.My.MySettings.Default.FormSize = New Size(900, 500)
        Canoe123Term.My.MySettings.Default.SplitterPosition = 150
        Using h As New TerminalHarness()
            Dim version As String = GetType(frmTerminal).Assembly.GetName().Version.ToString(3)
            h.Invoke(Sub()
                         Assert.Contains("V" & version & " ", h.Form.Text)
                         Assert.Equal(New Size(900, 500), h.Form.ClientSize)
                         Assert.Equal(150, h.Form.SplitContainer.SplitterDistance)
                         Assert.Contains("Network", h.Form.statusNetwork.Text)
                         Assert.NotNull(h.Form.statusNetwork.Image)
                         Assert.NotNull(h.Form.statusSystem.Image)
                     End Sub)
        End Using
    End Sub

End Class
