''' <summary>
''' Computes per-athlete, per-season shooting accuracy from race results and stores it in
''' STATVALUES. BuildStatistics routes supported stat ids to statShooting. For each season,
''' statShooting deletes the old rows for that stat, then reads qualifying result rows ordered by
''' athlete. It parses each row's shooting digit string into an AthleteShootings accumulator and
''' calls Write when the athlete changes and again at season end. Write derives totals, then inserts
''' one summary row plus one row per discipline code that has shots. These inserts go through a
''' second connection because the reader still holds the first one.
''' </summary>
Public Class SportStats

    ''' <summary>
    ''' Accumulator for one athlete in one season. statShooting sets the four identity fields and
    ''' adds to the p and s counters, then calls Write exactly once per group.
    ''' </summary>
    Private Class AthleteShootings
        Public SQLConn As SqlClient.SqlConnection
        Public IBUID As String
        Public SeasonId As String
        Public StatId As String

        ''' <summary>
        ''' Shot counters grow in steps of 5 per stage, plus spare digits for RL. Hit counters grow
        ''' by 5 minus the miss digit. The TO fields are overwritten by MakeTotals, so any value
        ''' assigned to them directly is lost.
        ''' </summary>
        Public pTOShot As Integer = 0
        Public pTOHit As Integer = 0
        Public pINShot As Integer = 0
        Public pINHit As Integer = 0
        Public pSPShot As Integer = 0
        Public pSPHit As Integer = 0
        Public pPUShot As Integer = 0
        Public pPUHit As Integer = 0
        Public pMSShot As Integer = 0
        Public pMSHit As Integer = 0
        Public pRLShot As Integer = 0
        Public pRLHit As Integer = 0
        Public sTOShot As Integer = 0
        Public sTOHit As Integer = 0
        Public sINShot As Integer = 0
        Public sINHit As Integer = 0
        Public sSPShot As Integer = 0
        Public sSPHit As Integer = 0
        Public sPUShot As Integer = 0
        Public sPUHit As Integer = 0
        Public sMSShot As Integer = 0
        Public sMSHit As Integer = 0
        Public sRLShot As Integer = 0
        Public sRLHit As Integer = 0

        ''' <summary>
        ''' Combined p+s counts, set only by MakeTotals and read only by Write.
        ''' </summary>
        Private tTOShot As Integer
        Private tINShot As Integer
        Private tSPShot As Integer
        Private tPUShot As Integer
        Private tMSShot As Integer
        Private tRLShot As Integer
        Private tTOHit As Integer
        Private tINHit As Integer
        Private tSPHit As Integer
        Private tPUHit As Integer
        Private tMSHit As Integer
        Private tRLHit As Integer


        ''' <summary>
        ''' Write calls this first, so every t field is current before it is checked or printed.
        ''' </summary>
        Private Sub MakeTotals()
            pTOShot = pINShot + pSPShot + pPUShot + pMSShot + pRLShot
            pTOHit = pINHit + pSPHit + pPUHit + pMSHit + pRLHit
            sTOShot = sINShot + sSPShot + sPUShot + sMSShot + sRLShot
            sTOHit = sINHit + sSPHit + sPUHit + sMSHit + sRLHit
            tTOShot = pTOShot + sTOShot
            tTOHit = pTOHit + sTOHit
            tINShot = pINShot + sINShot
            tINHit = pINHit + sINHit
            tSPShot = pSPShot + sSPShot
            tSPHit = pSPHit + sSPHit
            tPUShot = pPUShot + sPUShot
            tPUHit = pPUHit + sPUHit
            tMSShot = pMSShot + sMSShot
            tMSHit = pMSHit + sMSHit
            tRLShot = pRLShot + sRLShot
            tRLHit = pRLHit + sRLHit
        End Sub

        ''' <summary>
        ''' Integer division truncates, so 2 hits of 3 shots gives 200 \ 3 = 66. A Shot of zero
        ''' would raise DivideByZeroException, which is why every caller first checks that its shot
        ''' count is above zero.
        ''' </summary>
        Private Function Prozent(ByVal Shot As Integer, ByVal Hit As Integer) As Integer
            Prozent = 100 * Hit \ Shot
        End Function

        ''' <summary>
        ''' Produces text like "17/20 (85%)".
        ''' </summary>
        Private Function StatFormat(ByVal Shot As Integer, ByVal Hit As Integer) As String
            StatFormat = Hit.ToString & "/" & Shot.ToString & " (" & Prozent(Shot, Hit).ToString & "%)"
        End Function

        Public Sub Write()
            MakeTotals()

            ' This early return also covers the empty accumulator statShooting creates before the
            ' first row. That object has no SQLConn set, and returning before the command is built
            ' keeps it from being used.
            If tTOShot = 0 Then
                Exit Sub
            End If

            Dim cmd As New SqlClient.SqlCommand("", SQLConn)
            Dim sb As New System.Text.StringBuilder

            ' For SHOOTWC, an athlete with fewer than 100 total shots gets no rows at all, not
            ' even per-discipline ones.
            If StatId = "SHOOTWC" And tTOShot < 100 Then
                Exit Sub
            End If

            ' STATVALUE is the whole-number total percentage. STATTEXT has seven tab-terminated
            ' slots: total, P, S, IN, SP, PU, MS, RL. For 17 of 20 with P 7/10 and S 10/10, all in
            ' IN, it is "17/20 (85%)⇥P:7/10 (70%)⇥S:10/10 (100%)⇥IN:17/20 (85%)" followed by four
            ' empty tab slots.
            sb.Append("INSERT STATVALUES (STATID, IBUID, SEASONID, STATVALUE, STATTEXT) VALUES (@STATID, ")
            sb.Append("@IBUID, @SEASONID, ")
            sb.Append(Prozent(tTOShot, tTOHit).ToString & ", ")
            ' The text goes into the SQL as a quoted literal, while the three ids are passed as
            ' parameters.
            sb.Append("'" & StatFormat(tTOShot, tTOHit) & vbTab)
            If pTOShot > 0 Then
                sb.Append("P:" & StatFormat(pTOShot, pTOHit) & vbTab)
            Else
                ' An empty slot still gets its tab, so later sections keep fixed positions for
                ' whoever splits the text.
                sb.Append(vbTab)
            End If
            If sTOShot > 0 Then
                sb.Append("S:" & StatFormat(sTOShot, sTOHit) & vbTab)
            Else
                sb.Append(vbTab)
            End If

            ' Discipline slots use the combined p+s counts, not the per-group ones.
            If tINShot > 0 Then
                sb.Append("IN:" & StatFormat(tINShot, tINHit) & vbTab)
            Else
                sb.Append(vbTab)
            End If

            If tSPShot > 0 Then
                sb.Append("SP:" & StatFormat(tSPShot, tSPHit) & vbTab)
            Else
                sb.Append(vbTab)
            End If
            If tPUShot > 0 Then
                sb.Append("PU:" & StatFormat(tPUShot, tPUHit) & vbTab)
            Else
                sb.Append(vbTab)
            End If
            If tMSShot > 0 Then
                sb.Append("MS:" & StatFormat(tMSShot, tMSHit) & vbTab)
            Else
                sb.Append(vbTab)
            End If
            If tRLShot > 0 Then
                sb.Append("RL:" & StatFormat(tRLShot, tRLHit) & vbTab)
            Else
                sb.Append(vbTab)
            End If
            sb.Append("')")
            cmd.CommandText = sb.ToString
            cmd.Parameters.AddWithValue("@STATID", StatId)
            cmd.Parameters.AddWithValue("@IBUID", IBUID)
            cmd.Parameters.AddWithValue("@SEASONID", SeasonId)
            cmd.ExecuteNonQuery()

            ' Per-discipline rows are written after the summary row, and only for codes with at
            ' least one shot.
            If tINShot > 0 Then
                WriteDis("IN", tINShot, tINHit, pINShot, pINHit, sINShot, sINHit)
            End If
            If tSPShot > 0 Then
                WriteDis("SP", tSPShot, tSPHit, pSPShot, pSPHit, sSPShot, sSPHit)
            End If
            If tPUShot > 0 Then
                WriteDis("PU", tPUShot, tPUHit, pPUShot, pPUHit, sPUShot, sPUHit)
            End If
            If tMSShot > 0 Then
                WriteDis("MS", tMSShot, tMSHit, pMSShot, pMSHit, sMSShot, sMSHit)
            End If
            If tRLShot > 0 Then
                WriteDis("RL", tRLShot, tRLHit, pRLShot, pRLHit, sRLShot, sRLHit)
            End If

        End Sub

        ''' <summary>
        ''' Inserts the per-discipline row. It uses the same layout as the summary, but with only
        ''' the total, P and S slots.
        ''' </summary>
        Private Sub WriteDis(ByVal disId As String, ByVal Shot As Integer, ByVal Hit As Integer, _
            ByVal pShot As Integer, ByVal pHit As Integer, ByVal sShot As Integer, ByVal sHit As Integer)
            Dim cmd As New SqlClient.SqlCommand("", SQLConn)
            Dim sb As New System.Text.StringBuilder

            ' disId is concatenated into the SQL text, and the shown callers pass only the fixed
            ' codes IN, SP, PU, MS and RL.
            sb.Append("INSERT STATVALUES (STATID, DISID, IBUID, SEASONID, STATVALUE, STATTEXT) VALUES (@STATID, '" & disId & "', ")
            sb.Append("@IBUID, @SEASONID, ")
            sb.Append(Prozent(Shot, Hit).ToString & ", ")
            sb.Append("'" & StatFormat(Shot, Hit) & vbTab)
            If pShot > 0 Then
                sb.Append("P:" & StatFormat(pShot, pHit) & vbTab)
            Else
                sb.Append(vbTab)
            End If
            If sShot > 0 Then
                sb.Append("S:" & StatFormat(sShot, sHit) & vbTab)
            Else
                sb.Append(vbTab)
            End If

            sb.Append("')")
            cmd.CommandText = sb.ToString
            cmd.Parameters.AddWithValue("@STATID", StatId)
            cmd.Parameters.AddWithValue("@IBUID", IBUID)
            cmd.Parameters.AddWithValue("@SEASONID", SeasonId)
            cmd.ExecuteNonQuery()

        End Sub
    End Class

    ''' <summary>
    ''' StatId is compared upper-cased, so "shootall" also matches. Unknown ids return the message
    ''' without touching the database.
    ''' </summary>
    Public Shared Function BuildStatistics(ByRef SQLConn As SqlClient.SqlConnection, ByVal StatId As String, ByVal NOCFilter As String, ByVal SeasonFilter As String) As String
        Dim Result As String = "Statistic type not yet supported."

        Select Case StatId.ToUpper
            Case "SHOOTWC", "SHOOTALL"
                Result = statShooting(StatId.ToUpper, SQLConn, NOCFilter, SeasonFilter)
        End Select

        BuildStatistics = Result
    End Function

    ''' <summary>
    ''' Rebuilds StatId's rows for each selected season and returns a success text. Exceptions from
    ''' any query propagate to the caller.
    ''' </summary>
    Private Shared Function statShooting(ByVal StatId As String, ByRef SQLConn As SqlClient.SqlConnection, ByVal NOCFilter As String, ByVal SeasonFilter As String) As String
        Dim Result As String = "Shooting Statistics generated succesfully."
        Dim Season, DisId, CurrentIBUID, IBUID As String
        Dim S, i As Integer
        Dim Cmd As New SqlClient.SqlCommand("", SQLConn)
        Dim rDA As SqlClient.SqlDataAdapter
        Dim rDR As SqlClient.SqlDataReader
        Dim AthleteShooting As AthleteShootings
        Dim dtSeason As New DataTable
        Dim dtAthlete As New DataTable

        ' The starting accumulator is empty, so the first row's IBUID never equals "" and triggers
        ' a Write that exits at zero shots.
        CurrentIBUID = ""
        AthleteShooting = New AthleteShootings

        ' The reader opened on SQLConn keeps that connection busy, because SqlConnection normally
        ' allows no other command while a reader is open. All inserts inside the loop therefore go
        ' through SQLConn2.
        Dim SQLConn2 As New SqlClient.SqlConnection
        SportDB.ConnectionOpen(SQLConn2, False)

        'Basedaten aufbauen
        If SeasonFilter = "" Then
            ' An empty filter processes every season in ORD order.
            Cmd.CommandText = "SELECT SEASONID FROM SEASONS ORDER BY ORD"
        Else
            Cmd.CommandText = "SELECT SEASONID FROM SEASONS WHERE SEASONID=@SEASONID"
            ' This parameter is removed by Parameters.Clear at the start of each season pass.
            Cmd.Parameters.AddWithValue("@SEASONID", SeasonFilter)
        End If

        rDA = New SqlClient.SqlDataAdapter(Cmd)
        rDA.Fill(dtSeason)

        ' Rows are indexed from 0, hence S - 1.
        For S = 1 To dtSeason.Rows.Count
            Season = dtSeason.Rows(S - 1)("SeasonId")

            ' Alte Einträge löschen
            Cmd.Parameters.Clear()
            ' DISID is not in the filter, so both summary and per-discipline rows for this stat
            ' and season are removed. Rerunning the build therefore replaces the rows rather than
            ' duplicating them.
            Cmd.CommandText = "DELETE STATVALUES WHERE STATID=@STATID AND SEASONID=@SEASONID"
            Cmd.Parameters.AddWithValue("@STATID", StatId)
            Cmd.Parameters.AddWithValue("@SEASONID", Season)
            Cmd.ExecuteNonQuery()

            ' The SELECT reuses the @SEASONID parameter added for the DELETE. @STATID also stays
            ' attached but is not referenced by either query.
            Select Case StatId
                Case "SHOOTWC"
                    ' Only race ids beginning with "BT", the season id, and then SWRLC or SWRLOG
                    ' are counted. The other filters drop team entries, non-Q statuses and rows
                    ' without an athlete id.
                    Cmd.CommandText = "SELECT RESULTS.IBUID, SHOOTINGS, SPARESHOOTINGS, RACES.DISID, RACES.CATID, ATHLETES.ISTEAM " & _
                        "FROM RESULTS LEFT OUTER JOIN RACES ON RESULTS.RACEID=RACES.RACEID " & _
                        "LEFT OUTER JOIN ATHLETES ON RESULTS.IBUID=ATHLETES.IBUID " & _
                        "WHERE (RESULTS.RACEID LIKE 'BT' + @SEASONID + 'SWRLC%' or RESULTS.RACEID LIKE 'BT' + @SEASONID + 'SWRLOG%') " & _
                        "AND STATUS='Q' AND RESULTS.IBUID IS NOT NULL " & _
                        "AND ATHLETES.ISTEAM=0 ORDER BY RESULTS.IBUID"
                Case "SHOOTALL"
                    ' Any race id beginning with "BT" and the season id is counted.
                    Cmd.CommandText = "SELECT RESULTS.IBUID, SHOOTINGS, SPARESHOOTINGS, RACES.DISID, RACES.CATID, ATHLETES.ISTEAM " & _
                        "FROM RESULTS LEFT OUTER JOIN RACES ON RESULTS.RACEID=RACES.RACEID " & _
                        "LEFT OUTER JOIN ATHLETES ON RESULTS.IBUID=ATHLETES.IBUID " & _
                        "WHERE RESULTS.RACEID LIKE 'BT' + @SEASONID + '%' " & _
                        "AND STATUS='Q' AND RESULTS.IBUID IS NOT NULL " & _
                        "AND ATHLETES.ISTEAM=0 ORDER BY RESULTS.IBUID"
            End Select

            rDR = Cmd.ExecuteReader

            While rDR.Read

                IBUID = rDR("ibuid")

                ' Grouping depends on ORDER BY IBUID. If an athlete's rows were not contiguous,
                ' that athlete would be written more than once for the season.
                If IBUID <> CurrentIBUID Then
                    If Not AthleteShooting Is Nothing Then
                        AthleteShooting.Write()
                    End If

                    AthleteShooting = New AthleteShootings
                    AthleteShooting.IBUID = IBUID
                    AthleteShooting.SeasonId = Season
                    AthleteShooting.SQLConn = SQLConn2
                    AthleteShooting.StatId = StatId

                    CurrentIBUID = IBUID
                End If

                ' Rows with category MX add no shots, but they can still start a new athlete group
                ' above.
                If CStr(rDR("catid")) <> "MX" Then

                    DisId = rDR("disId")
                    Dim ShootP As String = ""
                    Dim ShootS As String = ""

                    ' A null shooting string stays empty, so the discipline loops run zero times.
                    If rDR("shootings") IsNot DBNull.Value Then
                        ShootP = rDR("shootings")
                    End If

                    Select Case DisId
                        Case "IN"
                            ' For IN, stages 1 and 3 count to the p group and the others to s. For
                            ' "1020": p gets 10 shots and 4+3=7 hits; s gets 10 shots and 10 hits.
                            For i = 1 To ShootP.Length()
                                Select Case ShootP.Chars(i - 1)
                                    ' Characters other than 0 to 5 add nothing, but they still
                                    ' advance i, so they shift which stage the later digits count
                                    ' as.
                                    Case "0"c To "5"c
                                        If i = 1 Or i = 3 Then
                                            AthleteShooting.pINShot += 5
                                            AthleteShooting.pINHit += 5 - CInt(ShootP.Substring(i - 1, 1))
                                        Else
                                            AthleteShooting.sINShot += 5
                                            AthleteShooting.sINHit += 5 - CInt(ShootP.Substring(i - 1, 1))
                                        End If
                                End Select
                            Next
                        Case "SP"
                            For i = 1 To ShootP.Length()
                                Select Case ShootP.Chars(i - 1)
                                    Case "0"c To "5"c
                                        ' For SP, only the first stage is p.
                                        If i = 1 Then
                                            AthleteShooting.pSPShot += 5
                                            AthleteShooting.pSPHit += 5 - CInt(ShootP.Substring(i - 1, 1))
                                        Else
                                            AthleteShooting.sSPShot += 5
                                            AthleteShooting.sSPHit += 5 - CInt(ShootP.Substring(i - 1, 1))
                                        End If
                                End Select
                            Next
                        Case "PU"
                            For i = 1 To ShootP.Length()
                                Select Case ShootP.Chars(i - 1)
                                    Case "0"c To "5"c
                                        ' For PU, the first two stages are p.
                                        If i = 1 Or i = 2 Then
                                            AthleteShooting.pPUShot += 5
                                            AthleteShooting.pPUHit += 5 - CInt(ShootP.Substring(i - 1, 1))
                                        Else
                                            AthleteShooting.sPUShot += 5
                                            AthleteShooting.sPUHit += 5 - CInt(ShootP.Substring(i - 1, 1))
                                        End If
                                End Select
                            Next
                        Case "MS"
                            For i = 1 To ShootP.Length()
                                Select Case ShootP.Chars(i - 1)
                                    Case "0"c To "5"c
                                        ' MS splits stages like PU: the first two are p.
                                        If i = 1 Or i = 2 Then
                                            AthleteShooting.pMSShot += 5
                                            AthleteShooting.pMSHit += 5 - CInt(ShootP.Substring(i - 1, 1))
                                        Else
                                            AthleteShooting.sMSShot += 5
                                            AthleteShooting.sMSHit += 5 - CInt(ShootP.Substring(i - 1, 1))
                                        End If
                                End Select
                            Next
                        Case "RL"
                            For i = 1 To ShootP.Length()
                                Select Case ShootP.Chars(i - 1)
                                    Case "0"c To "5"c
                                        ' For RL, only the first stage is p.
                                        If i = 1 Then
                                            AthleteShooting.pRLShot += 5
                                            AthleteShooting.pRLHit += 5 - CInt(ShootP.Substring(i - 1, 1))
                                        Else
                                            AthleteShooting.sRLShot += 5
                                            AthleteShooting.sRLHit += 5 - CInt(ShootP.Substring(i - 1, 1))
                                        End If
                                End Select
                            Next

                            ' Spare digits add to the shot count only, never to hits. With
                            ' shootings "1" and spare "1", pRLShot is 6 and pRLHit is 4, giving
                            ' 66%.
                            If rDR("spareshootings") IsNot DBNull.Value Then
                                ShootS = rDR("spareshootings")
                                For i = 1 To ShootS.Length
                                    Select Case ShootS.Chars(i - 1)
                                        Case "0"c To "5"c
                                            If i = 1 Then
                                                AthleteShooting.pRLShot += CInt(ShootS.Substring(i - 1, 1))
                                            Else
                                                AthleteShooting.sRLShot += CInt(ShootS.Substring(i - 1, 1))
                                            End If
                                    End Select
                                Next
                            End If

                    End Select
                End If

            End While
            ' The reader must be closed before Cmd runs the next season's DELETE on SQLConn.
            rDR.Close()

            ' Flushes the last athlete of the season, because no later IBUID change will trigger
            ' its Write.
            If Not AthleteShooting Is Nothing Then
                AthleteShooting.Write()
            End If
            ' Resetting both means the next season starts a fresh group, even if it begins with
            ' the same athlete.
            AthleteShooting = Nothing
            CurrentIBUID = ""

        Next      '### dtSeason

        ' Only the connection opened here is closed; SQLConn stays with the caller.
        SQLConn2.Close()
        statShooting = Result
    End Function

End Class
