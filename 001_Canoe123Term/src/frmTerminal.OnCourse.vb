' Turns operator input on the on-course grid into XML commands for the timing server: bib and race
' assignments, time edits, gate penalties, completion marks and timing-control toggles. Each
' command is an XmlDocument whose root is a Canoe123 element carrying My.Settings.SystemMode. It
' is sent through mTXSocket as its OuterXml followed by "|", and is skipped when that socket is
' Nothing. BeforeEdit decides which cells may be edited, and AfterEdit then dispatches by column
' name to TransmitTime, ClickOK or an EditBibOnCourse message. KeyUp routes penalty keys to
' PenGate, which recolours the gate cell locally before sending. Two timers hold state: timTimeout
' marks the display offline, and timImpulsesLocked ends the impulse-recovery mode started from the
' menu.
Imports C1.Win.C1FlexGrid
Imports System.Xml

Partial Public Class frmTerminal
    Inherits System.Windows.Forms.Form

    'Transmit socket

    Private Sub timTimeout_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timTimeout.Tick
        Try
            'switch to offline mode if we haven't seen a result for a while
            If StatusTime.Text <> "OFFLINE" Then
                ' The OFFLINE text check makes later ticks do nothing, so the styling and row
                ' clearing happen once per switch to offline.
                StatusTime.Text = "OFFLINE"
                StatusTime.ForeColor = Color.White
                StatusTime.BackColor = Color.Red
                ' Rows.Count = 1 keeps only the header row at index 0, so every competitor row is
                ' removed until the grid is filled again.
                gridOnCourse.Rows.Count = 1
            End If
        Catch ex As Exception
            ' Every handler here logs the exception and returns without rethrowing, so a failed
            ' event never reaches the form's message loop.
            LogError("timTimeout", ex)
        End Try
    End Sub

    Private Sub gridOnCourse_AfterEdit(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RowColEventArgs) Handles gridOnCourse.AfterEdit
        Try
            'Scans impulse -> user puts bib
            ' sends an EditBib + Times to server
            ' Server sends result immediately back

            'If we have bib info, send to Canoe123
            If Me.gridOnCourse.Cols(e.Col).Name = "BIB" Then
                'Start XML document
                Dim lDoc As XmlDocument = New XmlDocument
                Dim lRoot As XmlElement = lDoc.CreateElement("Canoe123")
                lRoot.SetAttribute("System", My.Settings.SystemMode)
                lDoc.AppendChild(lRoot)

                'Create new element
                Dim lConfig As XmlElement = lDoc.CreateElement("EditBibOnCourse")
                lRoot.AppendChild(lConfig)
                ' Position is the grid's current row index; row 0 is the header, so the first
                ' competitor row is position 1.
                lConfig.SetAttribute("Position", Me.gridOnCourse.Row.ToString)
                lConfig.SetAttribute("Bib", Me.gridOnCourse(e.Row, e.Col))
                ' A plain bib edit carries an empty RaceId; the RACE branch below sends the same
                ' element with a race id filled in.
                lConfig.SetAttribute("RaceId", "")

                ' The "|" after each document marks where one message ends on the stream.
                If mTXSocket IsNot Nothing Then mTXSocket.Send(lDoc.OuterXml + "|")

            ElseIf Me.gridOnCourse.Cols(e.Col).Name = "OK" Then
                'click ok
                ClickOK()

            ElseIf Me.gridOnCourse.Cols(e.Col).Name = "RACE" Then
                'if no race defined, do nothing
                Dim ldayRace = ""
                Try
                    ' The RACE cell holds the value chosen from the combo list, and
                    ' mScheduledRaces turns it into the race id that is sent. Any lookup failure
                    ' is swallowed and leaves ldayRace empty, so nothing is sent.
                    ldayRace = Me.mScheduledRaces.Item(Me.gridOnCourse(e.Row, "RACE"))
                Catch ex As Exception

                End Try
                If ldayRace <> "" Then
                    'Start XML document
                    Dim lDoc As XmlDocument = New XmlDocument
                    Dim lRoot As XmlElement = lDoc.CreateElement("Canoe123")
                    lRoot.SetAttribute("System", My.Settings.SystemMode)
                    lDoc.AppendChild(lRoot)

                    'Create new element
                    Dim lConfig As XmlElement = lDoc.CreateElement("EditBibOnCourse")
                    lRoot.AppendChild(lConfig)
                    lConfig.SetAttribute("Position", Me.gridOnCourse.Row.ToString)
                    ' Bib comes from the BIB column of the edited row because the edited cell
                    ' itself holds the race.
                    lConfig.SetAttribute("Bib", Me.gridOnCourse(e.Row, "BIB"))
                    lConfig.SetAttribute("RaceId", ldayRace)

                    If mTXSocket IsNot Nothing Then mTXSocket.Send(lDoc.OuterXml + "|")

                End If
            Else
                'Send edit command to Canoe123
                'This is sent to Canoe123 but not to other terminals
                'Other terminals will see the result command
                TransmitTime(e.Row, e.Col)
            End If

        Catch ex As Exception
            LogError("gridOnOurse_AfterEdit", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Sends the value of one time cell as a Timing message for that row's bib and that column's
    ''' channel.
    ''' </summary>
    Private Sub TransmitTime(ByVal Row As Integer, ByVal Col As Integer)
        Try

            ' VB compares Nothing equal to an empty string, so both a missing and an empty bib
            ' skip the send.
            Dim lBib As String = Me.gridOnCourse(Row, "BIB")
            If lBib <> "" Then
                'START, SPLIT1, etc
                Dim lChannel As String = Me.gridOnCourse.Cols(Col).Name

                'Start XML document
                Dim lDoc As XmlDocument = New XmlDocument
                Dim lRoot As XmlElement = lDoc.CreateElement("Canoe123")
                lRoot.SetAttribute("System", My.Settings.SystemMode)
                lDoc.AppendChild(lRoot)

                'Create new element
                Dim lConfig As XmlElement = lDoc.CreateElement("Timing")
                lRoot.AppendChild(lConfig)
                lConfig.SetAttribute("Bib", lBib)
                ' The column name itself is the channel identifier sent, so time columns must be
                ' named START, SPLIT1 and so on.
                lConfig.SetAttribute("ChannelPosition", lChannel)
                ' The raw cell content is sent; an empty cell sends an empty Time, which
                ' toolRaceDeleteImpulse_Click relies on to remove a time.
                lConfig.SetAttribute("Time", Me.gridOnCourse(Row, Col))

                If mTXSocket IsNot Nothing Then mTXSocket.Send(lDoc.OuterXml + "|")

            End If

        Catch ex As Exception
            LogError("TransmitTime", ex)
        End Try
    End Sub

    Private Sub gridOnCourse_BeforeEdit(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RowColEventArgs) Handles gridOnCourse.BeforeEdit
        Try
            If Not My.Settings.AllowTimingControls Then
                ' Without timing controls every cell is read-only, including BIB and RACE.
                e.Cancel = True
                Exit Sub
            End If

            ' Cleared on every edit so the race dropdown set for a RACE edit does not carry over
            ' to the next column edited.
            gridOnCourse.ComboList = ""

            'Don´t allow editing after FINISH
            Dim lGate1Index As Integer = gridOnCourse.Cols("Gate1").Index
            ' Gate columns are changed through KeyUp penalties, not typing. Cancel is set but the
            ' handler keeps running, so later checks can only add cancellations.
            If e.Col >= lGate1Index Then
                e.Cancel = True
            End If

            ' BIB stays editable on an empty row, which is how a bib is first assigned; every
            ' other column needs a bib already present.
            If Me.gridOnCourse.Cols(e.Col).Name = "BIB" Then
            Else
                If Me.gridOnCourse.Cols(e.Col).Name = "RACE" Then
                    'Don´t allow editing if no race has been defined
                    If Me.mRaceCombo = "" Then
                        e.Cancel = True
                        Exit Sub
                    End If

                    ' mRaceCombo is used as the C1FlexGrid combo list for this one edit.
                    Me.gridOnCourse.ComboList = Me.mRaceCombo
                End If

                'Don´t allow editing if empty bib (come to think of it, this should not happen)
                If Me.gridOnCourse(e.Row, "BIB") Is Nothing Then
                    e.Cancel = True
                ElseIf CStr(Me.gridOnCourse(e.Row, "BIB")).Trim = "" Then
                    e.Cancel = True
                End If
            End If

        Catch ex As Exception
            LogError("gridOnCourse_BeforeEdit", ex)
        End Try

    End Sub

    Private Sub gridOnCourse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles gridOnCourse.Click
        Try
            If My.Settings.AllowTimingControls Then
                ' Row 0 is the header. Clicking the OK cell and editing it in AfterEdit both lead
                ' to ClickOK.
                If Me.gridOnCourse.Row > 0 Then
                    If Me.gridOnCourse.Col = Me.gridOnCourse.Cols("ok").Index Then
                        ClickOK()
                    End If
                End If
            End If

        Catch ex As Exception
            LogError("gridOnCourse_Click", ex)
        End Try
    End Sub


    Private Sub ClickOK()
        Try
            ' A boat is running when START has a value and FINISH is still empty. For example,
            ' START filled and FINISH blank blocks completion, while both filled allows it.
            Dim lIsRunning As Boolean = (Me.gridOnCourse(Me.gridOnCourse.Row, "START") <> "") And (Me.gridOnCourse(Me.gridOnCourse.Row, "FINISH") = "")
            If lIsRunning Then
                ' Unchecks the cell so the grid never shows a running boat as completed.
                Me.gridOnCourse(Me.gridOnCourse.Row, Me.gridOnCourse.Col) = False
                Me.statusInfo.Text = "Not allowed - use OUT-Menu to remove from course if time is running!"
                Exit Sub
            End If

            ' A non-numeric bib makes this conversion throw, and the exception is logged in the
            ' Catch below.
            Dim lBib As Integer = Me.gridOnCourse(Me.gridOnCourse.Row, "bib")
            Dim lNewValue As Boolean = Me.gridOnCourse(Me.gridOnCourse.Row, Me.gridOnCourse.Col)
            ' Only a checked value sends Completed; unchecking sends nothing, so completion is
            ' never withdrawn from this terminal.
            If lNewValue Then
                PenCompleted(lBib)
            Else
                ' Don´t allow unsetting of complete
            End If

        Catch ex As Exception
            LogError("ClickOK", ex)
        End Try
    End Sub

    Private Sub gridOnCourse_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles gridOnCourse.KeyUp
        Try
            If My.Settings.AllowPenaltiesOnCourse Then
                Dim lBib As Integer = 0
                Try
                    ' An empty or non-numeric bib leaves lBib at 0, and the keystroke is then
                    ' ignored.
                    If CStr(Me.gridOnCourse(Me.gridOnCourse.Row, "bib")) <> "" Then
                        lBib = Me.gridOnCourse(Me.gridOnCourse.Row, "bib")
                    End If
                Catch es As Exception
                End Try

                If lBib > 0 Then
                    'Get first gate column
                    Dim lFirstGateCol As Integer = Me.gridOnCourse.Cols("Gate1").Index

                    'Calculate gate number
                    Dim lGate As Integer = 0
                    ' Gates are numbered from 1. With Gate1 at column index 10, column 10 gives
                    ' gate 1 and column 12 gives gate 3, while columns before Gate1 leave lGate at
                    ' 0.
                    If Me.gridOnCourse.Col >= lFirstGateCol Then lGate = Me.gridOnCourse.Col - (lFirstGateCol - 1)

                    If lGate > 0 Then
                        Dim lValue As Integer = 0
                        Try
                            If CStr(Me.gridOnCourse(Me.gridOnCourse.Row, Me.gridOnCourse.Col)) <> "" Then
                                ' The cell's current number is the base the pressed penalty is
                                ' added to; an empty or non-numeric cell counts as 0.
                                lValue = Me.gridOnCourse(Me.gridOnCourse.Row, Me.gridOnCourse.Col)
                            End If
                        Catch es As Exception
                        End Try

                        ' Penalties add to the current value, e.g. 2 then 2 again sends "4", and
                        ' PenGate shows the sum in the cell.
                        Select Case e.KeyCode
                            Case Keys.NumPad1, Keys.D1
                                'Pen 1
                                PenGate(Me.gridOnCourse.Row, lBib, lGate, (lValue + 1).ToString)

                            Case Keys.NumPad2, Keys.D2
                                'Pen 2
                                PenGate(Me.gridOnCourse.Row, lBib, lGate, (lValue + 2).ToString)

                            Case Keys.NumPad5, Keys.D5
                                'Pen 50
                                PenGate(Me.gridOnCourse.Row, lBib, lGate, (lValue + 50).ToString)

                            ' Zero resets the gate to "0" whatever it held before, instead of
                            ' adding to it.
                            Case Keys.NumPad0, Keys.D0
                                'Clear penalty
                                PenGate(Me.gridOnCourse.Row, lBib, lGate, "0")
                        End Select
                    End If
                End If
            End If
        Catch ex As Exception
            LogError("gridOnCourse_KeyUp", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows a penalty in the gate cell, then sends it as a Scoring message. The display step has
    ''' its own Try, so a styling failure never stops the send.
    ''' </summary>
    Private Sub PenGate(ByVal Row As Integer, ByVal Bib As Integer, ByVal Gate As Integer, ByVal Value As String)
        Try
            Try
                'Show gate if update has gone through
                Dim lGate1Index As Integer = Me.gridOnCourse.Cols("Gate1").Index

                'First clear all gate-styles before this gate
                If Row > 0 Then
                    Dim lCellRange As CellRange
                    ' Runs over gates 1 through Gate, including the current gate, which is
                    ' restyled just below. Cells with no style or the Normal style get stTemp0,
                    ' and any other styled cell keeps its style.
                    For lIndex As Integer = 0 To Gate - 1
                        lCellRange = Me.gridOnCourse.GetCellRange(Row, lGate1Index + lIndex)
                        If Not (lCellRange.Style IsNot Nothing AndAlso lCellRange.Style.Name <> "Normal") Then
                            lCellRange.Style = Me.gridOnCourse.Styles("stTemp0")
                        End If
                    Next

                    'Then set style for current gate
                    'Note: gate starts at 1 and not at 0
                    lCellRange = Me.gridOnCourse.GetCellRange(Row, lGate1Index + Gate - 1)
                    If Value = "0" Then
                        lCellRange.Style = Me.gridOnCourse.Styles("stTemp0")
                        ' The text written here is the base value that the next KeyUp on this cell
                        ' adds to.
                        Me.gridOnCourse(Row, lGate1Index + Gate - 1) = "0"
                    ElseIf Value = "1" Then
                        lCellRange.Style = Me.gridOnCourse.Styles("stTemp2")
                        Me.gridOnCourse(Row, lGate1Index + Gate - 1) = "1"
                    ElseIf Value = "2" Then
                        lCellRange.Style = Me.gridOnCourse.Styles("stTemp2")
                        Me.gridOnCourse(Row, lGate1Index + Gate - 1) = "2"
                    ElseIf Value = "50" Then
                        lCellRange.Style = Me.gridOnCourse.Styles("stTemp50")
                        Me.gridOnCourse(Row, lGate1Index + Gate - 1) = "50"
                    Else
                        ' A sum such as "4" or "52" is shown as sent, coloured as OnCourse colours it.
                        lCellRange.Style = Me.gridOnCourse.Styles(If(Value = "4" Or Value = "6", "stTemp2", "stTemp50"))
                        Me.gridOnCourse(Row, lGate1Index + Gate - 1) = Value
                    End If
                End If

            Catch se As Exception
                'Do nothing if this doesn´t work
            End Try

            ' A send failure is logged; the cell keeps its temporary colour.
            Try
                'Build document
                Dim lDoc As XmlDocument = New XmlDocument
                Dim lRoot As XmlElement = lDoc.CreateElement("Canoe123")
                lRoot.SetAttribute("System", My.Settings.SystemMode)
                lDoc.AppendChild(lRoot)

                Dim lScoring As XmlElement = lDoc.CreateElement("Scoring")
                lRoot.AppendChild(lScoring)
                ' The Penalty child carries the gate number and the value text exactly as written
                ' to the cell, sums included.
                lScoring.SetAttribute("Bib", Bib.ToString)

                'Add gate row
                Dim lGate As XmlElement = lDoc.CreateElement("Penalty")
                lScoring.AppendChild(lGate)
                lGate.SetAttribute("Gate", Gate.ToString)
                lGate.SetAttribute("Value", Value)

                'Send document to decoder
                If mTXSocket IsNot Nothing Then mTXSocket.Send(lDoc.OuterXml + "|")

            Catch ex As Exception
                LogError("PenGate", ex)
            End Try
        Catch ex As Exception
            LogError("PenGate", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the same Scoring element as PenGate, with Completed set to Y and no Penalty child.
    ''' </summary>
    Private Sub PenCompleted(ByVal Bib As Integer)
        Try
            'Build document
            Dim lDoc As XmlDocument = New XmlDocument
            Dim lRoot As XmlElement = lDoc.CreateElement("Canoe123")
            lRoot.SetAttribute("System", My.Settings.SystemMode)
            lDoc.AppendChild(lRoot)

            Dim lScoring As XmlElement = lDoc.CreateElement("Scoring")
            lRoot.AppendChild(lScoring)
            lScoring.SetAttribute("Bib", Bib.ToString)
            lScoring.SetAttribute("Completed", "Y")

            'Send document to decoder
            If mTXSocket IsNot Nothing Then mTXSocket.Send(lDoc.OuterXml + "|")

        Catch ex As Exception
            LogError("PenCompleted", ex)
        End Try
    End Sub

    Private Sub gridOnCourse_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles gridOnCourse.MouseUp
        Try
            'Start/Stop timing control
            If My.Settings.AllowTimingControls Then
                ' A right-click on a time cell asks the server to start or stop a timing control
                ' for that bib and channel.
                If e.Button = Windows.Forms.MouseButtons.Right Then
                    ' MouseRow and MouseCol give the cell under the pointer, which may differ from
                    ' the selected cell.
                    If Me.gridOnCourse.MouseRow > 0 Then
                        Dim lFinalBib As String = Me.gridOnCourse(Me.gridOnCourse.MouseRow, "BIB")
                        If lFinalBib <> "" Then
                            'get channelposition START, SPLIT1, etc
                            Dim lChannel As String = Me.gridOnCourse.Cols(Me.gridOnCourse.MouseCol).Name

                            'Construct XML document
                            Dim lDoc As XmlDocument = New XmlDocument

                            Dim lRoot As XmlElement = lDoc.CreateElement("Canoe123")
                            lRoot.SetAttribute("System", My.Settings.SystemMode)
                            lDoc.AppendChild(lRoot)

                            Dim lTiming As XmlElement = lDoc.CreateElement("Timing")
                            lRoot.AppendChild(lTiming)
                            lTiming.SetAttribute("Bib", lFinalBib)
                            lTiming.SetAttribute("ChannelPosition", lChannel)
                            ' No image in the cell means no active control, so HasChannel 1 asks
                            ' to start one; an image means stop. The image is not changed here.
                            If Me.gridOnCourse.GetCellImage(Me.gridOnCourse.MouseRow, Me.gridOnCourse.MouseCol) Is Nothing Then
                                'Start timing control
                                lTiming.SetAttribute("HasChannel", "1")
                            Else
                                'Stop timing control
                                lTiming.SetAttribute("HasChannel", "0")
                            End If

                            If mTXSocket IsNot Nothing Then mTXSocket.Send(lDoc.OuterXml + "|")
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            LogError("gridOnCourse_Mouseup", ex)
        End Try
    End Sub

    Private Sub toolRaceRecoverImpulse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles toolRaceRecoverImpulse.Click
        Try
            ' Both settings must be on; otherwise the status bar explains the restriction.
            If My.Settings.AllowTimingControls And My.Settings.AllowImpulseHistory Then
                Select Case Me.gridOnCourse.Cols(Me.gridOnCourse.Col).Name
                    ' Only the four time columns can receive a recovered impulse.
                    Case "START", "SPLIT1", "SPLIT2", "FINISH"
                        ' lock the impulse panel until an impulse has been chosen
                        timImpulsesLocked.Start()
                        SplitContainer.Panel2.BackColor = Color.Red
                        statusInfo.Text = "Double Click on the impulse you want to assign to the current field!"
                    Case Else
                        statusInfo.Text = "Position the cursor on the cell for which you need to recover a timing impuls"
                End Select
            Else
                statusInfo.Text = "Only available if Terminal is used as full timing console!"
            End If
        Catch ex As Exception
            LogError("toolRaceRecoverImpulse", ex)
        End Try
    End Sub

    Private Sub timImpulsesLocked_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timImpulsesLocked.Tick
        Try
            ' resume the autolocking of new panels, when lock timeout has expired
            timImpulsesLocked.Stop()
            SplitContainer.Panel2.BackColor = Color.DarkGray
            statusInfo.Text = ""
            ImpulsesDraw()
        Catch ex As Exception
            LogError("timImpulsesLocked_Tick", ex)
        End Try
    End Sub

    Private Sub toolRaceDeleteImpulse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles toolRaceDeleteImpulse.Click
        ' if time is running or connection to decoder is lost,
        ' impulses may get lost.
        ' With this function, a wrong start or split or hangling impulse
        ' can be eliminated by removing the time in the field.
        Try

            With gridOnCourse
                ' Row 0 is the header, and the selected column must be one of the four time
                ' channels.
                If .Row > 0 And _
                    (.Cols(.Col).Name = "START" Or .Cols(.Col).Name = "SPLIT1" Or .Cols(.Col).Name = "SPLIT2" Or .Cols(.Col).Name = "FINISH") Then
                    ' A Nothing cell compares equal to an empty string here, so it also reports
                    ' that there is no time.
                    If .Item(.Row, .Col) <> "" Then
                        .Item(.Row, .Col) = ""
                        ' The cell is cleared before TransmitTime reads it, so an empty Time is
                        ' sent for that channel. TransmitTime still sends nothing if the row has
                        ' no bib.
                        TransmitTime(.Row, .Col)
                    Else
                        statusInfo.Text = "There is no time!"
                    End If
                Else
                    statusInfo.Text = "Invalid Column for a timing impulse to be deleted!"
                End If
            End With

        Catch ex As Exception
            LogError("toolRaceDeleteImpulse", ex)
        End Try
    End Sub

End Class
