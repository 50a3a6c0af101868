Imports System.Xml
Imports C1.Win.C1FlexGrid
Imports System.Text

Partial Public Class frmTerminal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Cap on ImpulseCollection. Once an insert pushes the count past this value, the last item is
    ''' removed, so the history never holds more than 10000 impulses.
    ''' </summary>
    Private Const MAX_COLLECTEDIMPULSES As Integer = 10000

    ''' <summary>
    ''' Parses one XML message and acts on each child of the root, in document order. TimeOfDay
    ''' updates the clock, RaceConfig rebuilds both grids when the course layout changes, and
    ''' OnCourse fills one row of gridOnCourse. Schedule rebuilds the race list, Results stores rows
    ''' for ShowController, and TimingInput feeds the impulse history. Any exception after parsing
    ''' is logged, and the raw message is appended to a file.
    ''' </summary>
    Sub DataInput(ByVal Data As String)
        Try
            ' The row count before processing is kept so the grid cursor can be moved at the end
            ' if this message added or removed rows.
            Dim RowCount As Integer = gridOnCourse.Rows.Count
            Dim xml As XmlDocument = New XmlDocument
            ' With no resolver set, the parser does not fetch external resources such as DTDs
            ' while loading.
            xml.XmlResolver = Nothing
            Dim r As C1.Win.C1FlexGrid.CellRange
            Try
                xml.LoadXml(Data)
            Catch ex As Exception
                ' Malformed XML is only written to debug output, and the message is dropped before
                ' any state changes.
                Debug.WriteLine("XML Error:" & ex.Message)
                Debug.WriteLine(Data)
                Exit Sub
            End Try
            Dim SystemMode As String = ""
            ' The System attribute is checked for Nothing first, so a root without it leaves
            ' SystemMode empty instead of raising.
            If xml.FirstChild.Attributes("System") IsNot Nothing Then SystemMode = xml.FirstChild.Attributes("System").Value
            ' FirstChild is the first node of the document. A message must start directly with the
            ' Canoe123 root, because a leading XML declaration would become FirstChild and the
            ' message would be rejected.
            If xml.FirstChild.Name = "Canoe123" And SystemMode = My.Settings.SystemMode Then
                For i As Integer = 1 To xml.FirstChild.ChildNodes.Count
                    Select Case xml.FirstChild.ChildNodes(i - 1).Name
                        Case "TimeOfDay"
                            StatusTime.Text = xml.FirstChild.ChildNodes(i - 1).InnerText
                            ' The same text sets OfficialTime, which ImpulsesDraw uses as the
                            ' reference when computing impulse offsets.
                            OfficialTime.FromTime(StatusTime.Text, 0)
                            StatusTime.BackColor = Color.Black
                            StatusTime.ForeColor = Color.Yellow
                            ' Stopping and starting the timer restarts its interval, so it elapses
                            ' only after a full interval passes with no TimeOfDay element.
                            timTimeout.Stop()
                            timTimeout.Start()
                        Case "RaceConfig"
                            Dim RaceConfig As XmlNode = xml.FirstChild.ChildNodes(i - 1)
                            ' Attribute text is converted implicitly. A missing or non-numeric
                            ' attribute throws into the outer Catch, and the rest of the message
                            ' is skipped.
                            Dim NrGates As Integer = RaceConfig.Attributes("NrGates").Value
                            Dim NrSplits As Integer = RaceConfig.Attributes("NrSplits").Value
                            Dim GateConfig As String = RaceConfig.Attributes("GateConfig").Value
                            Dim GateCaptions As String = RaceConfig.Attributes("GateCaptions").Value

                            'gate positions changed? -> reset interface (clear art grid, redefine gridOncourse etc)
                            If NrGates <> mNrGates Or NrSplits <> mNrSplits Or GateConfig <> mGateConfig Then
                                ' The fields must be stored before the two init calls, because
                                ' both read mNrGates and mGateConfig, and InitTerminal also reads
                                ' mNrSplits.
                                mNrGates = NrGates : mNrSplits = NrSplits : mGateConfig = GateConfig
                                InitTerminal()
                                ' InitController adds the stScore styles that ShowController looks
                                ' up on gridControl.
                                InitController()
                            End If
                        Case "OnCourse"
                            Dim OnCourse As XmlNode = xml.FirstChild.ChildNodes(i - 1)
                            ' Position is the grid row for this competitor. Row 0 is the header,
                            ' so Position 1 is the first data row.
                            Dim Position As Integer = OnCourse.Attributes("Position").Value
                            Dim Total As Integer = OnCourse.Attributes("Total").Value
                            ' MaxOnCourse stays 0, so the row count becomes 1 + Total. Any rows
                            ' beyond Total are dropped.
                            Dim MaxOnCourse As Integer = 0
                            ' When the first competitor arrives on an empty grid, the cursor is
                            ' placed on row 1 in the gate1 column. In every other case the grid is
                            ' only resized.
                            If Total = 1 And gridOnCourse.Rows.Count = 1 Then
                                gridOnCourse.Rows.Count = 1 + Total + MaxOnCourse
                                gridOnCourse.Row = 1
                                gridOnCourse.Col = gridOnCourse.Cols("gate1").Index
                            Else
                                gridOnCourse.Rows.Count = 1 + Total + MaxOnCourse
                            End If
                            ' With Total 0 only the header row remains. Continue For skips this
                            ' element's children and moves on to the next root child.
                            If Total = 0 Then Continue For
                            ' A Position beyond Total grows the grid to fit. For example, Total 2
                            ' with Position 4 gives 5 rows.
                            If Position >= gridOnCourse.Rows.Count Then gridOnCourse.Rows.Count = Position + 1
                            gridOnCourse(Position, 0) = Position.ToString
                            For Each Participant As XmlNode In OnCourse.ChildNodes
                                Select Case Participant.Name
                                    Case "Participant"
                                        ' A different bib means a new competitor in this row, so
                                        ' the ok cell is cleared and does not carry over.
                                        If gridOnCourse(Position, "bib") <> Participant.Attributes("Bib").Value Then gridOnCourse(Position, "ok") = False

                                        gridOnCourse(Position, "bib") = Participant.Attributes("Bib").Value
                                        gridOnCourse(Position, "race") = Participant.Attributes("Race").Value
                                        ' A non-empty warning gets the red stError style. An empty
                                        ' one resets the cell to the normal style so an earlier
                                        ' red does not persist.
                                        If Participant.Attributes("Warning").Value <> "" Then
                                            gridOnCourse(Position, "warning") = Participant.Attributes("Warning").Value
                                            r = gridOnCourse.GetCellRange(Position, gridOnCourse.Cols("warning").Index)
                                            r.Style = gridOnCourse.Styles("stError")
                                        Else
                                            gridOnCourse(Position, "warning") = ""
                                            r = gridOnCourse.GetCellRange(Position, gridOnCourse.Cols("warning").Index)
                                            r.Style = gridOnCourse.Styles(CellStyleEnum.Normal)
                                        End If
                                        gridOnCourse.SetCellStyle(Position, gridOnCourse.Cols("bib").Index, gridOnCourse.Styles("stBib"))
                                    Case "Result"
                                        ' Type T carries the penalty, total and time. Type C
                                        ' carries the gate scores and the timing cells.
                                        If Participant.Attributes("Type").Value = "T" Then
                                            gridOnCourse(Position, "pen") = Participant.Attributes("Pen").Value
                                            gridOnCourse(Position, "total") = Participant.Attributes("Total").Value
                                            gridOnCourse.SetCellStyle(Position, gridOnCourse.Cols("total").Index, gridOnCourse.Styles("stTotal"))
                                            gridOnCourse(Position, "time") = Participant.Attributes("Time").Value
                                        End If
                                        If Participant.Attributes("Type").Value = "C" Then
                                            'no clear definition right now, just take gate 1.
                                            Dim iFirstGate As Integer = gridOnCourse.Cols("Gate1").Index
                                            'Fill gate-scores behind the clock...
                                            For iRaceGate As Integer = 0 To Participant.Attributes("Gates").Value.Split(",").Length - 1
                                                ' Gates is comma-separated, one entry per gate,
                                                ' filling consecutive columns from Gate1. For
                                                ' example, "0,2,,50" fills four columns.
                                                r = gridOnCourse.GetCellRange(Position, iFirstGate + iRaceGate)
                                                ' A cell whose style name contains Temp keeps its
                                                ' current text, so incoming values do not overwrite
                                                ' it.
                                                If r.Style Is Nothing OrElse r.Style.Name.IndexOf("Temp") = -1 Then
                                                    gridOnCourse(Position, iFirstGate + iRaceGate) = Participant.Attributes("Gates").Value.Split(",")(iRaceGate)
                                                End If
                                                ' Colouring works like this: "0" gets stScore0; "1",
                                                ' "2", "4" and "6" get stScore2; empty or "-" gets
                                                ' the normal style unless the cell has a Temp style;
                                                ' any other value gets stScore50. So "0,2,,50" gives
                                                ' green-yellow, yellow, normal and coral. A
                                                ' non-empty value replaces a Temp style even though
                                                ' its text was not written.
                                                If Participant.Attributes("Gates").Value.Split(",")(iRaceGate) = "0" Then
                                                    r.Style = gridOnCourse.Styles("stScore0")
                                                ElseIf Participant.Attributes("Gates").Value.Split(",")(iRaceGate) = "1" Or Participant.Attributes("Gates").Value.Split(",")(iRaceGate) = "2" Or Participant.Attributes("Gates").Value.Split(",")(iRaceGate) = "4" Or Participant.Attributes("Gates").Value.Split(",")(iRaceGate) = "6" Then
                                                    r.Style = gridOnCourse.Styles("stScore2")
                                                ElseIf Participant.Attributes("Gates").Value.Split(",")(iRaceGate) = "" Or Participant.Attributes("Gates").Value.Split(",")(iRaceGate) = "-" Then
                                                    If r.Style Is Nothing OrElse r.Style.Name.IndexOf("Temp") = -1 Then r.Style = gridOnCourse.Styles(CellStyleEnum.Normal)
                                                ElseIf Participant.Attributes("Gates").Value.Split(",")(iRaceGate) <> "" And Participant.Attributes("Gates").Value.Split(",")(iRaceGate) <> "-" Then
                                                    r.Style = gridOnCourse.Styles("stScore50")
                                                End If
                                            Next
                                            '--- Gate Times
                                            gridOnCourse(Position, "START") = Participant.Attributes("dtStart").Value
                                            ' The start, split and finish texts are written even
                                            ' when InitTerminal has hidden the split columns.
                                            gridOnCourse(Position, "SPLIT1") = Participant.Attributes("dtSplit1").Value
                                            gridOnCourse(Position, "SPLIT2") = Participant.Attributes("dtSplit2").Value
                                            gridOnCourse(Position, "FINISH") = Participant.Attributes("dtFinish").Value

                                            ' Each ch flag equal to "1" puts ClockBitMap in the
                                            ' matching timing cell. Any other value removes the
                                            ' image, so the icon always reflects the latest
                                            ' message.
                                            If Participant.Attributes("chStart").Value = "1" Then
                                                gridOnCourse.SetCellImage(Position, gridOnCourse.Cols("START").Index, ClockBitMap)
                                            Else
                                                gridOnCourse.SetCellImage(Position, gridOnCourse.Cols("START").Index, Nothing)
                                            End If
                                            If Participant.Attributes("chSplit1").Value = "1" Then
                                                gridOnCourse.SetCellImage(Position, gridOnCourse.Cols("SPLIT1").Index, ClockBitMap)
                                            Else
                                                gridOnCourse.SetCellImage(Position, gridOnCourse.Cols("SPLIT1").Index, Nothing)
                                            End If
                                            If Participant.Attributes("chSplit2").Value = "1" Then
                                                gridOnCourse.SetCellImage(Position, gridOnCourse.Cols("SPLIT2").Index, ClockBitMap)
                                            Else
                                                gridOnCourse.SetCellImage(Position, gridOnCourse.Cols("SPLIT2").Index, Nothing)
                                            End If
                                            If Participant.Attributes("chFinish").Value = "1" Then
                                                gridOnCourse.SetCellImage(Position, gridOnCourse.Cols("FINISH").Index, ClockBitMap)
                                            Else
                                                gridOnCourse.SetCellImage(Position, gridOnCourse.Cols("FINISH").Index, Nothing)
                                            End If
                                        End If
                                End Select
                            Next

                        Case "Schedule"
                            ' With neither setting on, Schedule messages are ignored and the
                            ' previous race list stays as it was.
                            If My.Settings.AllowPenaltyControl Or My.Settings.AllowTimingControls Then
                                Dim Schedule As XmlNode = xml.FirstChild.ChildNodes(i - 1)

                                Dim RaceCombo As StringBuilder = New StringBuilder()
                                ' The race list, the tree and the combo text are rebuilt from
                                ' scratch on every Schedule message.
                                mScheduledRaces.Clear()
                                treeSchedule.Nodes.Clear()
                                Dim foundcurrent As Boolean = False
                                For j As Integer = 1 To Schedule.ChildNodes.Count
                                    ' Races that are Official, Revised or Cancelled are left out.
                                    ' Every other status is listed.
                                    Dim Status As Integer = Schedule.ChildNodes(j - 1).Attributes("RaceStatus").Value
                                    If Not Status = RaceStatus.Official And Not Status = RaceStatus.Revised And Not Status = RaceStatus.Cancelled Then
                                        Try
                                            'just try to avoid double gemeldete Teilnehmerreihenfolge...
                                            mScheduledRaces.Add(Schedule.ChildNodes(j - 1).Attributes("ShortTitle").Value, Schedule.ChildNodes(j - 1).Attributes("RaceId").Value)
                                            If RaceCombo.Length > 0 Then RaceCombo.Append("|")
                                            RaceCombo.Append(Schedule.ChildNodes(j - 1).Attributes("ShortTitle").Value)
                                            If CurrentRaceId = Schedule.ChildNodes(j - 1).Attributes("RaceId").Value Then _
                                             foundcurrent = True
                                            If My.Settings.AllowPenaltyControl Then _
                                             treeSchedule.Nodes.Add(Schedule.ChildNodes(j - 1).Attributes("RaceId").Value, Schedule.ChildNodes(j - 1).Attributes("ShortTitle").Value)
                                        Catch ex As Exception
                                            Dim found As Boolean = False
                                            ' The suffix starts at 2, and the loop stops once nbr
                                            ' passes 5, so the titles tried are "X 2" to "X 6". If
                                            ' all five fail, the race is left out. For example, a
                                            ' third race titled X becomes "X 3" when X and "X 2"
                                            ' are already taken.
                                            Dim nbr As Integer = 1
                                            Do
                                                nbr += 1
                                                Try
                                                    mScheduledRaces.Add(Schedule.ChildNodes(j - 1).Attributes("ShortTitle").Value & " " & nbr.ToString(), Schedule.ChildNodes(j - 1).Attributes("RaceId").Value)
                                                    If RaceCombo.Length > 0 Then RaceCombo.Append("|")
                                                    RaceCombo.Append(Schedule.ChildNodes(j - 1).Attributes("ShortTitle").Value & " " & nbr.ToString())
                                                    If CurrentRaceId = Schedule.ChildNodes(j - 1).Attributes("RaceId").Value Then _
                                                     foundcurrent = True
                                                    If My.Settings.AllowPenaltyControl Then _
                                                     treeSchedule.Nodes.Add(Schedule.ChildNodes(j - 1).Attributes("RaceId").Value, Schedule.ChildNodes(j - 1).Attributes("ShortTitle").Value & " " & nbr.ToString())
                                                    found = True
                                                Catch ex2 As Exception
                                                    'try again
                                                End Try
                                            Loop Until found Or nbr > 5
                                        End Try
                                    End If
                                Next
                                ' The combo text is the listed titles joined with "|" in schedule
                                ' order, for example "A|B|A 2".
                                mRaceCombo = RaceCombo.ToString()
                                If Not foundcurrent Then
                                    ' If the current race is no longer listed, the selection is
                                    ' cleared. ShowController then finds no ResultInfos entry for
                                    ' "" and leaves the judge grid with only its header.
                                    CurrentRaceId = ""
                                    ShowController("") 'clear
                                End If
                            End If
                        Case "Results"
                            Dim Result As XmlNode = xml.FirstChild.ChildNodes(i - 1)
                            Dim RaceId As String = Result.Attributes("RaceId").Value
                            Dim ResultRowNr As Integer = 0
                            Dim ResultRowNrMax As Integer = 0

                            ' The race's info is removed first. If parsing throws partway through,
                            ' the race has no ResultInfos entry until a later Results message, and
                            ' ShowController shows it empty.
                            ResultInfos.Remove(RaceId)
                            For Each PartResult As XmlNode In Result.ChildNodes
                                ResultRowNr = PartResult.Attributes("Number").Value
                                ' Each result row is keyed by race id, a dot and StartOrder.
                                ' ShowController reads the keys by row number 1 to Rows, so
                                ' StartOrder serves as the row number.
                                Dim ResultRow As New clsResultRow
                                For Each PR As XmlNode In PartResult.ChildNodes
                                    Select Case PR.Name
                                        Case "Participant"
                                            ResultRow.StartOrder = PR.Attributes("StartOrder").Value
                                            ResultRow.Bib = PR.Attributes("Bib").Value
                                            ResultRow.Name = PR.Attributes("Name").Value
                                            ResultRow.Club = PR.Attributes("Club").Value
                                            ResultRow.Nat = PR.Attributes("Nat").Value
                                        Case "Result"
                                            If PR.Attributes("Type").Value = "T" Then
                                                ResultRow.Rank = PR.Attributes("Rank").Value
                                                ResultRow.Pen = PR.Attributes("Pen").Value
                                                ResultRow.Time = PR.Attributes("Time").Value
                                                ResultRow.Total = PR.Attributes("Total").Value
                                                ResultRow.Gates = PR.Attributes("Gates").Value
                                            End If

                                    End Select
                                Next
                                ' Removing before adding replaces any existing row with the same
                                ' key, instead of Add failing on a duplicate.
                                ResultRows.Remove(RaceId & "." & ResultRow.StartOrder.ToString)
                                ResultRows.Add(RaceId & "." & ResultRow.StartOrder.ToString, ResultRow)
                                ' The highest StartOrder becomes the row count stored in
                                ' ResultInfos.
                                If ResultRow.StartOrder > ResultRowNrMax Then ResultRowNrMax = ResultRow.StartOrder
                            Next
                            'delete excess cells
                            ResultRowNr = ResultRowNrMax
                            ' Rows left over from an earlier, longer list are deleted. Keys are
                            ' removed from max + 1 upward until one is missing. For example, 12
                            ' earlier rows and 9 now removes keys 10, 11 and 12.
                            ResultRowNr += 1
                            Do While ResultRows.Contains(RaceId & "." & ResultRowNr.ToString)
                                ResultRows.Remove(RaceId & "." & ResultRowNr.ToString())
                                ResultRowNr += 1
                            Loop
                            ' ShowController sizes the judge grid from the row count stored here.
                            ResultInfos.Add(RaceId, New clsResultInfo(Result.Attributes("MainTitle").Value, Result.Attributes("SubTitle").Value, ResultRowNrMax))
                            ' The judge grid is redrawn only when this is the race currently
                            ' shown.
                            If CurrentRaceId = RaceId Then
                                ShowController(RaceId)
                            End If
                        Case "TimingInput"
                            'Impuls-History
                            If My.Settings.AllowImpulseHistory Then
                                Dim TimingInput As XmlNode = xml.FirstChild.ChildNodes(i - 1)

                                Dim ChannelFunk As String = TimingInput.Attributes("ChannelFunction").Value
                                Dim ChannelNr As Integer = TimingInput.Attributes("ChannelNr").Value
                                Dim TimeString As String = TimingInput.Attributes("Time").Value

                                Dim ci As New clsCollectedImpulse
                                ci.Assigned = ChannelFunk
                                ci.TimeString = TimeString
                                ci.Channel = ChannelNr
                                'Collected-Impulses-Array
                                If ImpulseCollection.Count = 0 Then
                                    ImpulseCollection.Add(ci)
                                Else
                                    ImpulseCollection.Add(ci, , 1)
                                End If
                                ' The collection is newest first, so removing the item at Count
                                ' drops the oldest impulse.
                                If Me.ImpulseCollection.Count > MAX_COLLECTEDIMPULSES Then _
                                    ImpulseCollection.Remove(ImpulseCollection.Count)
                                ' ImpulsesDraw rebuilds gridImpulses from the whole collection,
                                ' unless timImpulsesLocked is running.
                                ImpulsesDraw()
                            End If
                    End Select
                Next
            Else
                ' A wrong root name or system mode ignores the whole message.
                Debug.WriteLine("Ungülitges XML")
            End If

            ' When the row count changed and the cursor is in the bib column, the cursor jumps to
            ' the last row. Otherwise, if rows were removed, it moves up one row.
            If gridOnCourse.Rows.Count <> RowCount And gridOnCourse.Col = gridOnCourse.Cols("bib").Index Then
                gridOnCourse.Row = gridOnCourse.Rows.Count - 1
            ElseIf gridOnCourse.Rows.Count < RowCount Then
                ' The cursor moves up only from row 2 or below, so it never lands on the header
                ' row.
                If gridOnCourse.Row > 1 Then gridOnCourse.Row -= 1
            End If
        Catch ex As Exception
            Try
                ' The raw message is appended to the file so the failing input can be inspected.
                ' Errors writing the file are swallowed so LogError still runs.
                Dim sw As New System.IO.StreamWriter("c:\Canoe123ErrorLog.txt", True)
                sw.WriteLine("DataInput Last Message:")
                sw.WriteLine(Data)
                sw.Close()
            Catch ex2 As Exception
            End Try
            LogError("DataInput", ex)
        End Try
    End Sub
End Class
