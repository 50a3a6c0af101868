' Sets up and fills three C1FlexGrid grids on the terminal form. gridOnCourse and gridControl get
' named cell styles, plus gate column visibility, widths and header colours taken from the gate
' count, the gate config string and the sector marker setting. gridControl is then filled with one
' race's result rows, and gridImpulses lists the collected timing impulses by channel.
' InitController must run before ShowController, because ShowController looks up the stScore0,
' stScore2 and stScore50 styles that InitController adds to gridControl. Both Init methods look up
' Sector1Green, Sector2Green, Sector1Red and Sector2Red by name without creating them, so these
' must already be in each grid's styles.
Imports C1.Win.C1FlexGrid

Partial Public Class frmTerminal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Upper bound on gate columns. Each grid needs this many consecutive columns starting at
    ''' GATE1, since the loops address up to GATE1.Index + 29.
    ''' </summary>
    Private Const MAX_GATES As Integer = 30


    ''' <summary>
    ''' Rebuilds gridControl for one race. The row count comes from ResultInfos(RaceId).Rows, and
    ''' row n is filled from ResultRows under the key RaceId &amp; "." &amp; n, e.g. "R1.3" for row
    ''' 3 of race "R1".
    ''' </summary>
    Private Sub ShowController(ByVal RaceId As String)

        ' Static keeps the previously shown race across calls. It is set only after a full fill,
        ' so the early exit for an unknown race leaves it unchanged.
        Static lastRaceId As String

        Dim rg As CellRange

        Dim ci As clsResultInfo
        Dim ri As clsResultRow

        Dim CurrRowIndx As Integer

        Dim ColIndx As Integer
        Dim GateIndx As Integer

        ' Switching races drops all data rows first, so nothing from the old race survives. For
        ' the same race, rows are kept and overwritten in place.
        If RaceId <> lastRaceId Then gridControl.Rows.Count = 1

        ci = ResultInfos(RaceId)

        ' Unknown race: only the header row remains.
        If ci Is Nothing Then
            gridControl.Rows.Count = 1
            Exit Sub
        Else
            ' One header row plus one row per result.
            gridControl.Rows.Count = ci.Rows + 1
        End If

        For CurrRowIndx = 1 To ci.Rows

            ri = ResultRows(RaceId & "." & CurrRowIndx.ToString)
            If Not (ri Is Nothing) Then

                gridControl.Item(CurrRowIndx, "raceid") = RaceId
                gridControl.Item(CurrRowIndx, "bib") = ri.Bib
                gridControl.Item(CurrRowIndx, "pen") = ri.Pen
                gridControl.Item(CurrRowIndx, "time") = ri.Time
                gridControl.Item(CurrRowIndx, "total") = ri.Total
                gridControl.Item(CurrRowIndx, "name") = ri.Name
                gridControl.Item(CurrRowIndx, "noc") = ri.Nat

                ' Gate n lives at column GATE1.Index + n - 1.
                GateIndx = gridControl.Cols("GATE1").Index

                ' Rows are reused for the same race, so gate cells beyond this row's Gates text
                ' lose the value and colour of the competitor who had the row before.
                For ColIndx = ri.Gates.Length \ 3 + 1 To MAX_GATES
                    ' Example: a Gates text of 24 characters holds 8 gates, so the cells for gates
                    ' 9 to 30 are blanked and reset to the normal style.
                    gridControl.Item(CurrRowIndx, GateIndx + ColIndx - 1) = ""
                    gridControl.GetCellRange(CurrRowIndx, GateIndx + ColIndx - 1).Style = gridControl.Styles(CellStyleEnum.Normal)
                Next

                ' Gates is fixed-width text with 3 characters per gate. Integer division drops a
                ' trailing partial slot, so a length of 10 yields 3 gates and the 10th character
                ' is ignored.
                If ri.Gates.Length > 0 Then
                    For ColIndx = 1 To ri.Gates.Length \ 3
                        ' Each slot is trimmed, so "  2" is stored as "2" and can match the
                        ' comparisons below.
                        gridControl.Item(CurrRowIndx, GateIndx + ColIndx - 1) = ri.Gates.Substring((ColIndx - 1) * 3, 3).Trim
                        rg = gridControl.GetCellRange(CurrRowIndx, GateIndx + ColIndx - 1)
                        ' Colour by penalty text: "0" gets stScore0; 1, 2, 4 and 6 get stScore2;
                        ' 50, 52, 54, 100, 102 and 150 get stScore50; anything else, including a
                        ' blank slot, gets the normal style.
                        If gridControl.Item(CurrRowIndx, GateIndx + ColIndx - 1) = "0" Then
                            rg.Style = gridControl.Styles("stScore0")
                        ElseIf gridControl.Item(CurrRowIndx, GateIndx + ColIndx - 1) = "2" Or _
                               gridControl.Item(CurrRowIndx, GateIndx + ColIndx - 1) = "1" Or _
                               gridControl.Item(CurrRowIndx, GateIndx + ColIndx - 1) = "4" Or _
                               gridControl.Item(CurrRowIndx, GateIndx + ColIndx - 1) = "6" Then
                            rg.Style = gridControl.Styles("stScore2")
                        ElseIf gridControl.Item(CurrRowIndx, GateIndx + ColIndx - 1) = "50" Or _
                               gridControl.Item(CurrRowIndx, GateIndx + ColIndx - 1) = "52" Or _
                               gridControl.Item(CurrRowIndx, GateIndx + ColIndx - 1) = "54" Or _
                               gridControl.Item(CurrRowIndx, GateIndx + ColIndx - 1) = "100" Or _
                               gridControl.Item(CurrRowIndx, GateIndx + ColIndx - 1) = "102" Or _
                               gridControl.Item(CurrRowIndx, GateIndx + ColIndx - 1) = "150" Then
                            rg.Style = gridControl.Styles("stScore50")
                        Else
                            rg.Style = gridControl.Styles(CellStyleEnum.Normal)
                        End If
                    Next
                End If

            Else

                ' A row index within the count but with no ResultRows entry: the listed text
                ' columns are emptied, while raceid and the gate cells are not written in this
                ' branch.
                gridControl.Item(CurrRowIndx, "bib") = ""
                gridControl.Item(CurrRowIndx, "pen") = ""
                gridControl.Item(CurrRowIndx, "time") = ""
                gridControl.Item(CurrRowIndx, "total") = ""
                gridControl.Item(CurrRowIndx, "name") = ""
                gridControl.Item(CurrRowIndx, "noc") = ""

            End If

        Next

        ' Recorded only after a complete fill, so the next call for this race keeps the existing
        ' rows.
        lastRaceId = RaceId

    End Sub

    ''' <summary>
    ''' Configures gridOnCourse: registers named styles, sizes and hides the split and gate columns,
    ''' then shows the grid. Any exception is logged under "InitTerminal" and the remaining setup is
    ''' skipped, leaving the grid as far as it got.
    ''' </summary>
    Private Sub InitTerminal()

        ' Tracks which sector the current gate belongs to. It starts in sector 1 and flips after
        ' each gate listed in SectorMarkers.
        Dim boolGreen As Boolean = True
        Dim grx As System.Drawing.Graphics
        Dim ColWidthGate As Integer

        Dim stGreenGate As CellStyle
        Dim stRedGate As CellStyle
        Dim stBib As CellStyle
        Dim stScore0 As CellStyle
        Dim stScore2 As CellStyle
        Dim stScore50 As CellStyle
        Dim stTotal As CellStyle
        Dim stError As CellStyle
        Dim stTemp0 As CellStyle
        Dim stTemp2 As CellStyle
        Dim stTemp50 As CellStyle


        Dim rowOK As CellStyle
        Dim rowErr As CellStyle
        Dim rowCompletedOK As CellStyle
        Dim rowCompletedErr As CellStyle


        Dim ColIndx As Integer
        Dim GateStartColumn As Integer

        Dim i As Integer

        Try
            With gridOnCourse

                ' Styles are registered by name so other code can fetch them with .Styles("name").
                ' Several are created and coloured here but not applied in this method.
                stGreenGate = .Styles.Add("stGreenGate")
                stRedGate = .Styles.Add("stRedGate")
                stScore0 = .Styles.Add("stScore0")
                stScore2 = .Styles.Add("stScore2")
                stScore50 = .Styles.Add("stScore50")
                stError = .Styles.Add("stError")
                stBib = .Styles.Add("stBib")
                stBib.TextAlign = TextAlignEnum.CenterCenter
                stBib.BackColor = Color.FromArgb(240, 240, 240)
                stBib.Border.Color = Color.FromArgb(32, 32, 32)
                stBib.Border.Style = BorderStyleEnum.Raised
                stError.BackColor = Color.Red
                stError.ForeColor = Color.White
                stTotal = .Styles.Add("stTotal")
                stTotal.Font = New System.Drawing.Font(gridOnCourse.Font, FontStyle.Bold)

                stTemp0 = .Styles.Add("stTemp0")
                stTemp2 = .Styles.Add("stTemp2")
                stTemp50 = .Styles.Add("stTemp50")

                rowOK = .Styles.Add("rowOK")
                rowErr = .Styles.Add("rowErr")
                rowCompletedOK = .Styles.Add("rowCompletedOK")
                rowCompletedErr = .Styles.Add("rowCompletedErr")

                stGreenGate.ForeColor = Color.DarkGreen
                stGreenGate.BackColor = Color.FromArgb(240, 240, 240)
                stRedGate.ForeColor = Color.Red
                stRedGate.BackColor = Color.FromArgb(240, 240, 240)

                stScore0.BackColor = Color.GreenYellow
                stScore2.BackColor = Color.Yellow
                stScore50.BackColor = Color.LightCoral
                stTemp0.BackColor = Color.FromArgb(170, 242, 162)
                stTemp2.BackColor = Color.FromArgb(250, 245, 115)
                stTemp50.BackColor = Color.FromArgb(242, 199, 201)

                rowErr.ForeColor = Color.Red
                rowCompletedErr.ForeColor = Color.Red
                rowCompletedOK.BackColor = Color.FromArgb(230, 230, 230)
                rowCompletedErr.BackColor = Color.FromArgb(230, 230, 230)

                ' Graphics from the form measures sample strings in the form's Font to size the
                ' columns. It is disposed once all widths are set.
                grx = CreateGraphics()


                ' Gate columns are as wide as a two-digit penalty plus 2 pixels.
                ColWidthGate = CInt(grx.MeasureString("50", Font).Width) + 2

                ' Centres the header text of every column except column 0.
                For ColIndx = 1 To .Cols.Count - 1
                    .Cols(ColIndx).StyleFixedDisplay.TextAlign = TextAlignEnum.CenterCenter
                Next

                ' With timing controls disabled in settings, the mNrSplits field itself is set to
                ' 0, which hides both split columns and also changes the value any later reader
                ' sees.
                If Not My.Settings.AllowTimingControls Then mNrSplits = 0

                ' A value of 1 shows only SPLIT1, 2 shows both, and any other value hides both.
                Select Case mNrSplits
                    Case 1
                        .Cols("SPLIT1").Visible = True
                        .Cols("SPLIT2").Visible = False
                    Case 2
                        .Cols("SPLIT1").Visible = True
                        .Cols("SPLIT2").Visible = True
                    Case Else
                        .Cols("SPLIT1").Visible = False
                        .Cols("SPLIT2").Visible = False
                End Select

                GateStartColumn = .Cols("GATE1").Index

                ' The first mNrGates gate columns are shown and styled, and the rest up to
                ' MAX_GATES are hidden. An mNrGates above 30 still shows only 30.
                For i = 1 To MAX_GATES

                    If i <= mNrGates Then
                        .Cols(GateStartColumn + i - 1).Visible = True
                        .Cols(GateStartColumn + i - 1).Width = ColWidthGate
                        .Cols(GateStartColumn + i - 1).TextAlign = TextAlignEnum.CenterCenter
                        ' Header style: gates past the end of mGateConfig get plain stGreenGate.
                        ' Otherwise "N" gives the green sector style and any other character the
                        ' red one, each in its sector 1 or sector 2 variant according to
                        ' boolGreen.
                        If i > mGateConfig.Length Then
                            .Cols(GateStartColumn + i - 1).StyleFixed = stGreenGate
                        ElseIf mGateConfig.Chars(i - 1) = "N" Then
                            If boolGreen Then
                                .Cols(GateStartColumn + i - 1).StyleFixed = .Styles("Sector1Green")
                            Else
                                .Cols(GateStartColumn + i - 1).StyleFixed = .Styles("Sector2Green")
                            End If
                        Else
                            If boolGreen Then
                                .Cols(GateStartColumn + i - 1).StyleFixed = .Styles("Sector1Red")
                            Else
                                .Cols(GateStartColumn + i - 1).StyleFixed = .Styles("Sector2Red")
                            End If
                        End If
                        ' SectorMarkers is searched for ";n;", so each gate number must be
                        ' enclosed in semicolons, e.g. ";5;12;". With that value, gates 1–5 use
                        ' Sector1 styles, 6–12 use Sector2, and 13 onward use Sector1 again. Here
                        ' the toggle runs only for visible gates.
                        If My.Settings.SectorMarkers.IndexOf(";" & i.ToString & ";") >= 0 Then
                            boolGreen = Not boolGreen
                        End If

                    Else
                        .Cols(GateStartColumn + i - 1).Visible = False
                    End If

                Next i


                ' Widths come from sample strings of the widest expected content, e.g. a clock
                ' time with milliseconds for Start, the splits and Finish.
                .Cols("Race").Width = CInt(grx.MeasureString("K1-Men HT1xxx yy", Font).Width)
                .Cols("Bib").Width = CInt(grx.MeasureString("1234", Font).Width)
                .Cols("Start").Width = CInt(grx.MeasureString("99:99:99.999", Font).Width)
                .Cols("Split1").Width = CInt(grx.MeasureString("99:99:99.999", Font).Width)
                .Cols("Split2").Width = CInt(grx.MeasureString("99:99:99.999", Font).Width)
                .Cols("Finish").Width = CInt(grx.MeasureString("99:99:99.999", Font).Width)
                .Cols("Pen").Width = CInt(grx.MeasureString("999", Font).Width)
                .Cols("Time").Width = CInt(grx.MeasureString("9999.99", Font).Width)
                .Cols("Total").Width = CInt(grx.MeasureString("9999.99", Font).Width)
                grx.Dispose()

                ' The grid is shown only after all columns are configured.
                .Visible = True

            End With
        Catch ex As Exception

            LogError("InitTerminal", ex)

        End Try

    End Sub

    ''' <summary>
    ''' Applies the same style and gate setup as InitTerminal to gridControl, without the split
    ''' columns, the error style or the Race, Start and Finish widths. It must run before
    ''' ShowController, which relies on its stScore styles.
    ''' </summary>
    Private Sub InitController()

        Dim boolGreen As Boolean = True
        Dim grx As System.Drawing.Graphics
        Dim ColWidthGate As Integer

        Dim stGreenGate As CellStyle
        Dim stRedGate As CellStyle
        Dim stBib As CellStyle
        Dim stScore0 As CellStyle
        Dim stScore2 As CellStyle
        Dim stScore50 As CellStyle
        Dim stTotal As CellStyle
        Dim stTemp0 As CellStyle
        Dim stTemp2 As CellStyle
        Dim stTemp50 As CellStyle


        Dim rowOK As CellStyle
        Dim rowErr As CellStyle
        Dim rowCompletedOK As CellStyle
        Dim rowCompletedErr As CellStyle


        Dim ColIndx As Integer
        Dim GateStartColumn As Integer

        Dim i As Integer

        Try

            With gridControl

                stGreenGate = .Styles.Add("stGreenGate")
                stRedGate = .Styles.Add("stRedGate")
                stScore0 = .Styles.Add("stScore0")
                stScore2 = .Styles.Add("stScore2")
                stScore50 = .Styles.Add("stScore50")
                stBib = .Styles.Add("stBib")
                stBib.TextAlign = TextAlignEnum.CenterCenter
                stBib.BackColor = Color.FromArgb(240, 240, 240)
                stBib.Border.Color = Color.FromArgb(32, 32, 32)
                stBib.Border.Style = BorderStyleEnum.Raised
                stTotal = .Styles.Add("stTotal")
                ' The bold total font is derived from gridOnCourse's font, not gridControl's.
                stTotal.Font = New System.Drawing.Font(gridOnCourse.Font, FontStyle.Bold)

                stTemp0 = .Styles.Add("stTemp0")
                stTemp2 = .Styles.Add("stTemp2")
                stTemp50 = .Styles.Add("stTemp50")

                rowOK = .Styles.Add("rowOK")
                rowErr = .Styles.Add("rowErr")
                rowCompletedOK = .Styles.Add("rowCompletedOK")
                rowCompletedErr = .Styles.Add("rowCompletedErr")

                stGreenGate.ForeColor = Color.DarkGreen
                stGreenGate.BackColor = Color.FromArgb(240, 240, 240)
                stRedGate.ForeColor = Color.Red
                stRedGate.BackColor = Color.FromArgb(240, 240, 240)

                stScore0.BackColor = Color.GreenYellow
                stScore2.BackColor = Color.Yellow
                stScore50.BackColor = Color.LightCoral
                stTemp0.BackColor = Color.FromArgb(170, 242, 162)
                stTemp2.BackColor = Color.FromArgb(250, 245, 115)
                stTemp50.BackColor = Color.FromArgb(242, 199, 201)

                rowErr.ForeColor = Color.Red
                rowCompletedErr.ForeColor = Color.Red
                rowCompletedOK.BackColor = Color.FromArgb(230, 230, 230)
                rowCompletedErr.BackColor = Color.FromArgb(230, 230, 230)

                grx = CreateGraphics()


                ColWidthGate = CInt(grx.MeasureString("50", Font).Width) + 2

                For ColIndx = 1 To .Cols.Count - 1
                    .Cols(ColIndx).StyleFixedDisplay.TextAlign = TextAlignEnum.CenterCenter
                Next

                ' Gate columns are located relative to GATE1, so gate n is at GATE1.Index + n - 1,
                ' the same layout ShowController fills.
                GateStartColumn = .Cols("GATE1").Index

                For i = 1 To MAX_GATES

                    If i <= mNrGates Then
                        .Cols(GateStartColumn + i - 1).Visible = True
                        .Cols(GateStartColumn + i - 1).Width = ColWidthGate
                        .Cols(GateStartColumn + i - 1).TextAlign = TextAlignEnum.CenterCenter
                        If i > mGateConfig.Length Then
                            .Cols(GateStartColumn + i - 1).StyleFixed = stGreenGate
                        ElseIf mGateConfig.Chars(i - 1) = "N" Then
                            If boolGreen Then
                                .Cols(GateStartColumn + i - 1).StyleFixed = .Styles("Sector1Green")
                            Else
                                .Cols(GateStartColumn + i - 1).StyleFixed = .Styles("Sector2Green")
                            End If
                        Else
                            If boolGreen Then
                                .Cols(GateStartColumn + i - 1).StyleFixed = .Styles("Sector1Red")
                            Else
                                .Cols(GateStartColumn + i - 1).StyleFixed = .Styles("Sector2Red")
                            End If
                        End If
                    Else
                        .Cols(GateStartColumn + i - 1).Visible = False
                    End If
                    ' Unlike InitTerminal, the sector toggle runs for hidden gates too. Hidden
                    ' gates all come after the visible ones, so the visible header colours come
                    ' out the same.
                    If My.Settings.SectorMarkers.IndexOf(";" & i.ToString & ";") >= 0 Then
                        boolGreen = Not boolGreen
                    End If
                Next i

                .Cols("Bib").Width = CInt(grx.MeasureString("1234", Font).Width)
                .Cols("Pen").Width = CInt(grx.MeasureString("999", Font).Width)
                .Cols("Time").Width = CInt(grx.MeasureString("9999.99", Font).Width)
                .Cols("Total").Width = CInt(grx.MeasureString("9999.99", Font).Width)
                grx.Dispose()

                .Visible = True

            End With

        Catch ex As Exception

            ' Errors are logged under "InitController", and any setup after the failing step is
            ' skipped.
            LogError("InitController", ex)

        End Try

    End Sub


    ''' <summary>
    ''' Rebuilds gridImpulses from ImpulseCollection. Adjacent impulses whose offsets from the
    ''' official time format the same share a row, and each impulse's time text goes into the column
    ''' of the channel it is assigned to.
    ''' </summary>
    Private Sub ImpulsesDraw()

        Dim RowIndx As Integer

        Dim TimeString As String
        Dim gateTime As sybelio.RaceTime
        Dim scoreTime As sybelio.RaceTime
        Dim gateTimeString As String

        Dim ci As clsCollectedImpulse

        Dim strCol As String

        ' While the lock timer runs, the grid is left as it is and no rebuild happens.
        If timImpulsesLocked.Enabled Then Exit Sub

        Try

            With gridImpulses

                ' Painting is suspended during the rebuild and resumed after AutoSizeCols.
                .Redraw = False
                .Cols("UNASSIGNED").Style.ForeColor = Color.Red

                ' Keeps only the header row; all data rows are rebuilt on each call.
                .Rows.Count = 1

                TimeString = ""

                scoreTime = New sybelio.RaceTime
                If Not OfficialTime Is Nothing Then scoreTime.Value = OfficialTime.Value

                For Each ci In ImpulseCollection

                    gateTime = New sybelio.RaceTime(ci.TimeString)

                    ' Offset is the official time minus the impulse time, floored at zero, so
                    ' every impulse later than the official time shows 0. Rows are grouped by this
                    ' formatted offset, not by the raw impulse time. With no official time set, the
                    ' official time counts as 0.
                    scoreTime = New sybelio.RaceTime(If(OfficialTime Is Nothing, 0, OfficialTime.Value) - gateTime.Value)
                    If scoreTime.Value < 0 Then scoreTime.Value = 0
                    gateTimeString = scoreTime.ToString(0)

                    ' The offset is compared only with the previous impulse's, so equal offsets
                    ' that are not adjacent in the collection get separate rows. For example,
                    ' offsets formatting as 5, 5, 7, 5 give three rows.
                    If gateTimeString <> TimeString Then
                        .Rows.Count += 1
                        RowIndx = .Rows.Count - 1
                        TimeString = gateTimeString
                    End If
                    .Item(RowIndx, "time") = gateTimeString

                    ' Assigned holds the name of a channel function. A value matching none of the
                    ' eight goes to UNASSIGNED, whose text is shown in red.
                    strCol = "UNASSIGNED"
                    If ci.Assigned = ChannelFunctions.channelSTF.ToString Then strCol = "STF"
                    If ci.Assigned = ChannelFunctions.channelSTM.ToString Then strCol = "STM"
                    If ci.Assigned = ChannelFunctions.channelI1F.ToString Then strCol = "I1F"
                    If ci.Assigned = ChannelFunctions.channelI1M.ToString Then strCol = "I1M"
                    If ci.Assigned = ChannelFunctions.channelI2F.ToString Then strCol = "I2F"
                    If ci.Assigned = ChannelFunctions.channelI2M.ToString Then strCol = "I2M"
                    If ci.Assigned = ChannelFunctions.channelFIF.ToString Then strCol = "FIF"
                    If ci.Assigned = ChannelFunctions.channelFIM.ToString Then strCol = "FIM"

                    ' An error while placing a single impulse is swallowed, so the remaining
                    ' impulses still draw.
                    Try
                        ' Each channel holds one impulse per row. If the cell is taken, e.g. two
                        ' STF impulses with the same offset, a new row is added with the same time
                        ' text.
                        If CStr(.Item(RowIndx, strCol)) = "" Then
                            .Item(RowIndx, strCol) = ci.TimeString
                        Else
                            .Rows.Count += 1
                            RowIndx = .Rows.Count - 1
                            .Item(RowIndx, strCol) = ci.TimeString
                            .Item(RowIndx, "time") = gateTimeString

                        End If
                    Catch ex As Exception

                    End Try

                Next

                ' Columns are sized to the content just written.
                .AutoSizeCols()

                .Redraw = True

            End With

        Catch ex As Exception

            ' Logged under "ImpulseDraw", which differs from the method's name.
            LogError("ImpulseDraw", ex)

        End Try

    End Sub

End Class
