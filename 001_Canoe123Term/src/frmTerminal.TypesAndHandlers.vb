' Part of the terminal form: it declares the nested record types and enums the form uses, and the
' handlers that turn actions on the on-course grid, impulse grid, bib box and control grid into
' XML commands. Each command is a "Canoe123" root tagged with the SystemMode setting and holding
' one child element. The command is sent on mTXSocket with a "|" appended after it, and is dropped
' if no socket exists. Handlers read the current selection in gridOnCourse, report input problems
' in statusInfo, and pass exceptions to LogError, which appends them to a fixed text file.
Partial Public Class frmTerminal
    Inherits System.Windows.Forms.Form

    Private Class clsCollectedImpulse ' Classe per mtorizzare ogni impulso nell'imbuto di raccolta all'arrivo
        Public Assigned As String
        Public Channel As Integer
        Public TimeString As String
    End Class

    Private Class clsResultInfo
        Public MainTitle As String
        Public SubTitle As String
        Public Rows As Integer
        Public Sub New(ByVal uMainTitle As String, ByVal uSubTitle As String, ByVal uRows As Integer)
            Me.MainTitle = uMainTitle
            Me.SubTitle = uSubTitle
            Me.Rows = uRows
        End Sub
    End Class

    ''' <summary>
    ''' Every field is a String, including rank, penalty and total, so no numeric conversion happens
    ''' in this type.
    ''' </summary>
    Private Class clsResultRow
        Public StartOrder As String
        Public Rank As String
        Public Bib As String
        Public Name As String
        Public Nat As String
        Public Club As String
        Public Pen As String
        Public Total As String
        Public Gates As String
        Public Time As String ' Time of the day when passing the finish line
    End Class

    ''' <summary>
    ''' Members take implicit values 0 to 9 in declaration order, so inserting or reordering members
    ''' changes the stored numbers.
    ''' </summary>
    Private Enum ChannelFunctions
        channelSTF
        channelSTM
        channelSTB
        channelI1F
        channelI1M
        channelI2F
        channelI2M
        channelFIF
        channelFIM
        channelFIB
    End Enum

    Private Delegate Sub DataInputDelegate(ByVal Data As String)

    ''' <summary>
    ''' Values run from Scheduled = 0 to Cancelled = 7 in declaration order, and the same ordering
    ''' rule applies.
    ''' </summary>
    Private Enum RaceStatus As Integer
        Scheduled
        StartList
        Delayed
        InProgress
        Unofficial
        Official
        Revised
        Cancelled
    End Enum

    Private Enum SystemModes
        Main
        Backup
    End Enum

    ''' <summary>
    ''' Shared by five menu items; only the Reason attribute differs between them. Delete and remove
    ''' send an empty Reason, while the other three send "CAP", "DNS" or "DNF".
    ''' </summary>
    Private Sub toolRaceDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles toolRaceDelete.Click, toolOutDNS.Click, toolOutDNF.Click, toolOutCAP.Click, toolRemoveFromCourse.Click
        Try
            Dim Bib As String
            Dim Reason As String = ""
            ' Row 0 is excluded, so a selection on the first row never produces a command.
            If gridOnCourse.Row > 0 Then
                Bib = gridOnCourse.Item(gridOnCourse.Row, "bib")
                ' A missing cell value compares equal to "" under VB string comparison, so it is
                ' rejected the same way as an empty bib.
                If Bib <> "" Then
                    If sender Is toolRaceDelete Or sender Is toolRemoveFromCourse Then
                        Reason = ""
                    ElseIf sender Is toolOutCAP Then
                        Reason = "CAP"
                    ElseIf sender Is toolOutDNS Then
                        Reason = "DNS"
                    ElseIf sender Is toolOutDNF Then
                        Reason = "DNF"
                    End If
                    Dim X As Xml.XmlDocument
                    X = New Xml.XmlDocument
                    Dim wmsg As Xml.XmlElement
                    wmsg = X.CreateElement("Canoe123")
                    wmsg.SetAttribute("System", My.Settings.SystemMode)
                    X.AppendChild(wmsg)
                    Dim wElement As Xml.XmlElement
                    wElement = X.CreateElement("RemoveFromCourse")
                    wmsg.AppendChild(wElement)
                    wElement.SetAttribute("Bib", Bib)
                    ' Position is the raw grid row index, so selecting row 3 sends Position="3".
                    wElement.SetAttribute("Position", gridOnCourse.Row)
                    wElement.SetAttribute("Reason", Reason)
                    If Not mTXSocket Is Nothing Then mTXSocket.Send(X.OuterXml & "|")
                    statusInfo.Text = ""
                Else
                    statusInfo.Text = "Select a valid row to remove from Course"
                End If
            Else
                statusInfo.Text = "Select row to remove from Course"
            End If
        Catch ex As Exception
            LogError("toolOutCap_Click", ex)
        End Try
    End Sub

    Private Sub gridImpulses_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles gridImpulses.DoubleClick
        Dim Text As String = ""
        Try
            ' Takes the value of the exact impulse cell that was double-clicked, not a whole row.
            Text = gridImpulses.Item(gridImpulses.Row, gridImpulses.Col)
            ' Nothing and whitespace-only text are both rejected before any target checks run.
            If Not Text Is Nothing AndAlso Text.Trim <> "" Then
                If gridOnCourse.Row > 0 And gridOnCourse.Col > 0 Then
                    If CStr(gridOnCourse.Item(gridOnCourse.Row, "bib")) <> "" Then
                        ' Only the four time columns, matched by column name, can receive a time.
                        If gridOnCourse.Cols(gridOnCourse.Col).Name = "START" Or gridOnCourse.Cols(gridOnCourse.Col).Name = "SPLIT1" Or gridOnCourse.Cols(gridOnCourse.Col).Name = "SPLIT2" Or gridOnCourse.Cols(gridOnCourse.Col).Name = "FINISH" Then
                            ' An already filled time is never overwritten; the user must clear it
                            ' first.
                            If gridOnCourse.Item(gridOnCourse.Row, gridOnCourse.Col) = "" Then
                                gridOnCourse.Item(gridOnCourse.Row, gridOnCourse.Col) = Text
                                ' Called only after the cell holds the new time, with the row and
                                ' column indices of that cell.
                                TransmitTime(gridOnCourse.Row, gridOnCourse.Col)
                            Else
                                statusInfo.Text = "The destination time must be empty for safety!"
                            End If
                        Else
                            statusInfo.Text = "Select a valid time column on course"
                        End If
                    Else
                        statusInfo.Text = "The destination row has no bib number"
                    End If
                Else
                    statusInfo.Text = "Select a valid row on course"
                End If
            Else
                statusInfo.Text = "There is no time in the cell you clicked!"
            End If
        Catch ex As Exception
            LogError("gridImpulses_DoubleCLick", ex)
        End Try
    End Sub

    Public Sub LogError(ByVal S As String, ByVal ex As Exception)
        Try
            ' The second constructor argument opens the file for appending, so entries build up
            ' across runs.
            Dim Output As New IO.StreamWriter("c:\Canoe123ErrorLog.txt", True)
            Try
                ' If the timestamp line throws, the inner Catch writes the same line without the
                ' date, so the entry is still logged.
                Output.WriteLine(Now.ToString("d M yyyy HH:mm:ss") & " Runtime Error in:" & S)
            Catch innerEx As Exception
                Output.WriteLine("Runtime Error in:" & S)
            End Try
            Output.WriteLine(ex.Message)
            Output.WriteLine(ex.StackTrace)
            Output.WriteLine(ex.Source)
            Output.WriteLine("--------------------------------------------------------")
            Output.Close()
        Catch exx As Exception
        End Try
    End Sub

    Private Sub treeSchedule_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles treeSchedule.AfterSelect
        ' The selected node's Name is used directly as the race id.
        CurrentRaceId = e.Node.Name
        ShowController(CurrentRaceId)
    End Sub

    Private Sub toolAddBib_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles toolAddBib.KeyUp
        ' Acts only on Return; other keys leave the box untouched.
        If e.KeyCode = Keys.Return Then
            Dim X As Xml.XmlDocument
            X = New Xml.XmlDocument
            Dim wmsg As Xml.XmlElement
            wmsg = X.CreateElement("Canoe123")
            wmsg.SetAttribute("System", My.Settings.SystemMode)
            X.AppendChild(wmsg)
            Dim wElement As Xml.XmlElement
            wElement = X.CreateElement("AddBibOnCourse")
            wmsg.AppendChild(wElement)
            wElement.SetAttribute("Bib", toolAddBib.Text.Trim)
            ' The box is cleared before sending, whether or not a socket exists.
            toolAddBib.Text = ""
            If Not mTXSocket Is Nothing Then mTXSocket.Send(X.OuterXml & "|")
        End If
    End Sub

    Private Sub gridControl_BeforeEdit(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RowColEventArgs) Handles gridControl.BeforeEdit
        ' Editing is allowed only when all three checks pass: the setting is on, the column is
        ' GATE1 or later, and the row's race is not locked.
        If My.Settings.AllowPenaltyEditing = True Then
            If e.Col >= Me.gridControl.Cols("GATE1").Index Then
                If RaceLocked(Me.gridControl.Rows(e.Row)("RaceId")) = False Then
                Else
                    e.Cancel = True
                End If
            Else
                e.Cancel = True
            End If
        Else
            e.Cancel = True
        End If
    End Sub

    Private Sub gridControl_AfterEdit(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RowColEventArgs) Handles gridControl.AfterEdit
        Dim X As Xml.XmlDocument
        X = New Xml.XmlDocument
        Dim wmsg As Xml.XmlElement
        wmsg = X.CreateElement("Canoe123")
        wmsg.SetAttribute("System", My.Settings.SystemMode)
        X.AppendChild(wmsg)
        Dim wElement As Xml.XmlElement
        wElement = X.CreateElement("PenaltyCorrection")
        wmsg.AppendChild(wElement)
        wElement.SetAttribute("RaceId", Me.gridControl.Item(e.Row, "RaceId"))
        wElement.SetAttribute("Bib", Me.gridControl.Item(e.Row, "Bib"))
        ' Converts the column into a 1-based gate number; with GATE1 at column 10, an edit in
        ' column 12 sends Gate="3".
        wElement.SetAttribute("Gate", (e.Col - Me.gridControl.Cols("GATE1").Index + 1).ToString)
        ' Sends the cell's value after the edit, so each committed edit produces one correction
        ' command.
        wElement.SetAttribute("Value", Me.gridControl.Item(e.Row, e.Col))
        If Not mTXSocket Is Nothing Then mTXSocket.Send(X.OuterXml & "|")
    End Sub

    ''' <summary>
    ''' Returns False for every RaceId, so the BeforeEdit lock check never cancels an edit.
    ''' </summary>
    Private Function RaceLocked(ByVal RaceId As String) As Boolean
        Return False
    End Function

End Class
