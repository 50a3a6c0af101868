''' <summary>
''' D7-D9 (export, change, import back, read the rows the import wrote) and D14 statistics against
''' the SQL Server stand-in, then the paths they rest on.
''' </summary>
Public Class ImportJobsTests

    ''' <summary>
    ''' Appends a row that copies every value of the table's first row, then applies Changes as
    ''' name/value pairs. Copy(Results, "ROWINDEX", 2, "IBUID", "X") sets two columns. The table
    ''' must hold at least one row, and Changes must have an even length.
    ''' </summary>
    Private Shared Function Copy(T As DataTable, ParamArray Changes() As Object) As DataRow
        Dim R = T.NewRow
        R.ItemArray = T.Rows(0).ItemArray
        For I = 0 To Changes.Length - 1 Step 2
            R(CStr(Changes(I))) = Changes(I + 1)
        Next
        T.Rows.Add(R)
        Return R
    End Function

    ''' <summary>
    ''' Each row becomes its values joined by single spaces. A NULL turns into an empty string, so a
    ''' NULL DISID yields "BT9114A1  85" with two spaces.
    ''' </summary>
    Private Shared Function Lines(Sql As String, ParamArray Values() As Object) As String()
        Return Table(Sql, Values).Rows.Cast(Of DataRow).Select(Function(R) String.Join(" ", R.ItemArray)).ToArray
    End Function

    <Fact>
    Public Sub D7_ExportRaceChangeItAndImportItBack()
        ' Clean runs first so that rows left over from an earlier run cannot collide with the keys
        ' inserted here.
        Clean("9107")
        Const R As String = "BT9107SWRLCP01SMSP"
        AddEvent(R.Substring(0, 14), New Date(2007, 1, 1), New Date(2007, 1, 2))
        AddRace(R, New Date(2007, 1, 1, 10, 0, 0))
        AddAthlete("BT9107A1", "Known", "M", New Date(1980, 1, 1))
        AddResult(R, 1, "BT9107A1", 1, "1")
        Using C = Open()
            Dim DS = SportDB.ExportRace(C, R)
            ' One event, race, result and athlete were written, so the export must hold exactly
            ' one row in each of these tables.
            Assert.Equal({1, 1, 1, 1}, {"Events", "Races", "Results", "Athletes"}.Select(Function(T) DS.Tables(T).Rows.Count))
            DS.Tables("Races").Rows(0)("KM") = 12.5
            DS.Tables("Athletes").Rows(0)("REPORTFAMILYNAME") = "Updated"
            ' The new athlete starts as a copy of the known one, so only IBUID and family name
            ' differ. Its new result row points at it through IBUID.
            Copy(DS.Tables("Athletes"), "IBUID", "BT9107A2", "REPORTFAMILYNAME", "New")
            Copy(DS.Tables("Results"), "ROWINDEX", 2, "IBUID", "BT9107A2", "RNK", "2")
            Dim Msg = SportDB.ImportRace(C, DS)
            Assert.DoesNotContain("Error", Msg)
            ' The import's message opens with the count of athletes it inserted: one here,
            ' BT9107A2.
            Assert.StartsWith("New Athletes:1", Msg)
        End Using
        ' The KM changed in the exported DataSet must have been written back to RACES.
        Assert.Equal(12.5, CDbl(Scalar("SELECT KM FROM RACES WHERE RACEID=@p0", R)))
        ' A new athlete is inserted and a known one updated.
        Assert.Equal({"1 Updated", "2 New"}, Lines("SELECT RNK, REPORTFAMILYNAME FROM RESULTS LEFT OUTER JOIN ATHLETES ON RESULTS.IBUID=ATHLETES.IBUID WHERE RACEID=@p0 ORDER BY ROWINDEX", R))
    End Sub

    <Fact>
    Public Sub ImportThatFailsPartWayIsRolledBack()
        Clean("9907")
        Const R As String = "BT9907SWRLCP01SMSP", R2 As String = "BT9907SWRLCP01SWSP"
        AddEvent(R.Substring(0, 14), New Date(2007, 1, 1), New Date(2007, 1, 2))
        ' Both races get a NULL start time. The second race exists only so that its result
        ' occupies the key the copied row will claim.
        AddRace(R, Nothing)
        AddRace(R2, Nothing)
        AddAthlete("BT9907A1", "Known", "M", New Date(1980, 1, 1))
        AddResult(R, 1, "BT9907A1", 1, "1")
        AddResult(R2, 1, "BT9907A1", 1, "1")
        Using C = Open()
            Dim DS = SportDB.ExportRace(C, R)
            ' The second row's key is already taken by the other race's result.
            Copy(DS.Tables("Results"), "RACEID", R2)
            Assert.Contains("Error while Updating Results", SportDB.ImportRace(C, DS))
        End Using
        Assert.Equal({R2 & " 1"}, Lines("SELECT RACEID, ROWINDEX FROM RESULTS WHERE RACEID LIKE 'BT9907%'"))
    End Sub

    <Fact>
    Public Sub D8_ExportCupChangeItAndImportItBack()
        Clean("9108")
        Const Cup As String = "BT9108SWRLCUP1", Cup2 As String = "BT9108SWRLCUP2"
        ' The cup rows are written directly. The referenced race BT9108SWRLCP01SMSP and athlete
        ' BT9108A2 never exist as RACES or ATHLETES rows.
        Exec("INSERT INTO CUPS (CUPID, CUPNAME, SEASONID, SPORTID, EVENTZONEID) VALUES (@p0, 'Cup', '9108', 'BT', 'WRL')", Cup)
        Exec("INSERT INTO CUPRACES (CUPID, RACEID, ORDNR) VALUES (@p0, 'BT9108SWRLCP01SMSP', 1)", Cup)
        Exec("INSERT INTO CUPRESULTS (CUPID, IBUID, RNKIDX) VALUES (@p0, 'BT9108A1', 1)", Cup)
        AddAthlete("BT9108A1", "Known", "M", New Date(1980, 1, 1))
        Using C = Open()
            Dim DS = SportDB.ExportCup(C, Cup)
            ' The cup export joins the athlete's family name into CupResults.
            Assert.Equal("Known", DS.Tables("CupResults").Rows(0)("REPORTFAMILYNAME"))
            DS.Tables("Cups").Rows(0)("CUPNAME") = "Cup Changed"
            Copy(DS.Tables("CupRaces"), "RACEID", "BT9108SWRLCP02SMSP", "ORDNR", 2)
            Copy(DS.Tables("CupResults"), "IBUID", "BT9108A2", "RNKIDX", 2)
            ' The first import updates the cup name and adds one cup race and one cup result to
            ' the existing cup.
            Assert.DoesNotContain("Error", SportDB.ImportCup(C, DS))
            ' A cup not yet in the database is inserted.
            For Each T As DataTable In DS.Tables
                For Each Row As DataRow In T.Rows
                    Row("CUPID") = Cup2
                Next
            Next
            Assert.DoesNotContain("Error", SportDB.ImportCup(C, DS))
        End Using
        Assert.Equal({Cup & " Cup Changed", Cup2 & " Cup Changed"}, Lines("SELECT CUPID, CUPNAME FROM CUPS WHERE CUPID LIKE 'BT9108%' ORDER BY CUPID"))
        Assert.Equal({Cup & " BT9108A1 1", Cup & " BT9108A2 2", Cup2 & " BT9108A1 1", Cup2 & " BT9108A2 2"},
                     Lines("SELECT CUPID, IBUID, RNKIDX FROM CUPRESULTS WHERE CUPID LIKE 'BT9108%' ORDER BY CUPID, RNKIDX"))
        ' Two cup races for each of the two cups.
        Assert.Equal(4, CInt(Scalar("SELECT COUNT(*) FROM CUPRACES WHERE CUPID LIKE 'BT9108%'")))
    End Sub

    <Fact>
    Public Sub D9_ExportEntriesChangeThemAndImportThemBack()
        Clean("9109")
        Const E As String = "BT9109SWRLCP01"
        ' MedSet is the event id, so the medal results keyed by it belong to this event's export.
        AddEvent(E, New Date(2009, 1, 1), New Date(2009, 1, 2), MedSet:=E)
        AddAthlete("BT9109A1", "Known", "M", New Date(1980, 1, 1))
        Exec("INSERT INTO ENTRIES (EVENTID, IBUID, FUNCID) VALUES (@p0, 'BT9109A1', 'ATH')", E)
        Exec("INSERT INTO NOCENTRIES (EVENTID, NOC) VALUES (@p0, 'NOR')", E)
        Exec("INSERT INTO JURIES (EVENTID, IBUID, ORDNR) VALUES (@p0, 'BT9109A1', 1)", E)
        Exec("INSERT INTO MEDALRESULTS (MEDSETID, NOC, GOLD_RANK_NO) VALUES (@p0, 'NOR', 1)", E)
        Using C = Open()
            Dim DS = SportDB.ExportEntries(C, E)
            Assert.Equal({1, 1, 1, 1, 1}, {"NOCEntries", "Entries", "Juries", "MedalResults", "Athletes"}.Select(Function(T) DS.Tables(T).Rows.Count))
            Copy(DS.Tables("Athletes"), "IBUID", "BT9109A2", "REPORTFAMILYNAME", "New")
            Copy(DS.Tables("Entries"), "IBUID", "BT9109A2")
            Copy(DS.Tables("NOCEntries"), "NOC", "SWE")
            Copy(DS.Tables("MedalResults"), "NOC", "SWE", "GOLD_RANK_NO", 2)
            Dim Msg = SportDB.ImportEntries(C, DS)
            Assert.DoesNotContain("Error", Msg)
            Assert.StartsWith("New Athletes:1", Msg)
            ' ExistsAthlete is true for the athlete the import inserted and false for an id never
            ' written.
            Assert.True(SportDB.ExistsAthlete(C, "BT9109A2"))
            Assert.False(SportDB.ExistsAthlete(C, "BT9109A9"))
        End Using
        Assert.Equal({"BT9109A1 Known", "BT9109A2 New"}, Lines("SELECT ENTRIES.IBUID, REPORTFAMILYNAME FROM ENTRIES LEFT OUTER JOIN ATHLETES ON ENTRIES.IBUID=ATHLETES.IBUID WHERE EVENTID=@p0 ORDER BY ENTRIES.IBUID", E))
        Assert.Equal({"NOR", "SWE"}, Lines("SELECT NOC FROM NOCENTRIES WHERE EVENTID=@p0 ORDER BY NOC", E))
        Assert.Equal({"NOR 1", "SWE 2"}, Lines("SELECT NOC, GOLD_RANK_NO FROM MEDALRESULTS WHERE MEDSETID=@p0 ORDER BY NOC", E))
        Assert.Equal({"BT9109A1"}, Lines("SELECT IBUID FROM JURIES WHERE EVENTID=@p0", E))
    End Sub

    ''' <summary>
    ''' A1 shoots "1020" in five World Cup individual races (P 7 of 10, S 10 of 10 each: 85 of 100);
    ''' A2 "0000" in one World Cup and one European Cup race; A3 "1" prone only in one sprint.
    ''' </summary>
    Private Shared Function Statistics(StatId As String) As String()
        ' Every call rebuilds the same data from scratch. The SEASONS row is needed because
        ' BuildStatistics is run for season "9114". The five World Cup races give A1 five results
        ' of 17 hits in 20 shots.
        Clean("9114")
        Exec("INSERT INTO SEASONS (SEASONID, SEASON, ORD) VALUES ('9114', '1991/14', 9114)")
        AddAthlete("BT9114A1", "Shooter", "M", New Date(1980, 1, 1))
        AddAthlete("BT9114A2", "Few", "M", New Date(1980, 1, 1))
        For N = 1 To 5
            ' Race ids run BT9114SWRLCP01SMIN to ...CP05SMIN. A2 adds a second result to the first
            ' of them.
            AddRace("BT9114SWRLCP0" & N & "SMIN", Nothing)
            AddResult("BT9114SWRLCP0" & N & "SMIN", 1, "BT9114A1", 1, "1", "Q", "1020")
        Next
        AddResult("BT9114SWRLCP01SMIN", 2, "BT9114A2", 2, "2", "Q", "0000")
        AddRace("BT9114SCEUCP01SMIN", Nothing)
        AddResult("BT9114SCEUCP01SMIN", 1, "BT9114A2", 1, "1", "Q", "0000")
        AddAthlete("BT9114A3", "Prone", "M", New Date(1980, 1, 1))
        AddRace("BT9114SCEUCP01SMSP", Nothing)
        AddResult("BT9114SCEUCP01SMSP", 1, "BT9114A3", 1, "1", "Q", "1")
        Using C = Open()
            ' The success text is compared exactly as BuildStatistics returns it, spelling
            ' included.
            Assert.Equal("Shooting Statistics generated succesfully.", SportStats.BuildStatistics(C, StatId.ToLower, "", "9114"))
        End Using
        Return Lines("SELECT IBUID, DISID, STATVALUE FROM STATVALUES WHERE STATID=@p0 AND SEASONID='9114' ORDER BY IBUID, DISID", StatId)
    End Function

    <Fact>
    Public Sub D14_ShootingStatisticsOfAllRaces()
        ' Each athlete gets one row with a NULL DISID for all disciplines, plus one row per
        ' discipline shot. A2 has no misses in 40 shots (100) and A3 scores 80 in the sprint.
        Assert.Equal({"BT9114A1  85", "BT9114A1 IN 85", "BT9114A2  100", "BT9114A2 IN 100", "BT9114A3  80", "BT9114A3 SP 80"}, Statistics("SHOOTALL"))
        ' A1 over five races: prone 5 × 7 = 35 of 50, standing 5 × 10 = 50 of 50, and 35 + 50 = 85
        ' of 100. The text ends with five tab characters.
        Assert.Equal("85/100 (85%)" & vbTab & "P:35/50 (70%)" & vbTab & "S:50/50 (100%)" & vbTab & "IN:85/100 (85%)" & New String(vbTab(0), 5),
                     Scalar("SELECT STATTEXT FROM STATVALUES WHERE STATID='SHOOTALL' AND IBUID='BT9114A1' AND DISID IS NULL"))
    End Sub

    <Fact>
    Public Sub ShootWCCountsWorldCupRacesFrom100Shots()
        ' Only A1 is listed. A2 has one World Cup race, A3 has none, and A1 reaches 100 World Cup
        ' shots.
        Assert.Equal({"BT9114A1  85", "BT9114A1 IN 85"}, Statistics("SHOOTWC"))
    End Sub
End Class
