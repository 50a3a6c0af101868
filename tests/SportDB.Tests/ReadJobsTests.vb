Imports System.Configuration

''' <summary>
''' D1-D6 and D10-D13 against the SQL Server stand-in, on rows each test writes, then the rules
''' they rest on.
''' </summary>
Public Class ReadJobsTests

    ''' <summary>
    ''' The server is an argument so that a failing address can be stored. Database, user and
    ''' password always come from the test's app settings.
    ''' </summary>
    Private Shared Sub SaveRegistry(Server As String)
        Tools.SaveSetting(RegistryPath, "SERVER", Server)
        Tools.SaveSetting(RegistryPath, "DATABASE", ConfigurationManager.AppSettings("Database"))
        Tools.SaveSetting(RegistryPath, "USER", ConfigurationManager.AppSettings("User"))
        Tools.SaveSetting(RegistryPath, "PASSWD", ConfigurationManager.AppSettings("Password"))
    End Sub

    <Fact>
    Public Sub D1_ConnectsFromConfigAndRegistry_ExecutesCommands_WritesChangeLog()
        Dim C = Open()
        Assert.Equal(ConnectionState.Open, C.State)
        ' Removing any earlier row first makes the later delete count exactly the one row that
        ' ChangeLog writes.
        SportDB.ExecuteCommands(C, "DELETE CHANGELOG WHERE PRIMARYKEY='BT9101'")
        SportDB.ChangeLog(C, "EVENTS", "BT9101", "tester")
        Dim T = Table("SELECT TABELLE, USERNAME, UPDATED FROM CHANGELOG WHERE PRIMARYKEY=@p0", "BT9101")
        Assert.Equal("EVENTS tester", T.Rows(0)("TABELLE") & " " & T.Rows(0)("USERNAME"))
        ' UPDATED is taken on the server, so a minute either way allows for a clock that differs
        ' from the test machine's.
        Assert.InRange(CDate(T.Rows(0)("UPDATED")), Now.AddMinutes(-1), Now.AddMinutes(1))
        ' ExecuteCommands returns the affected row count, so 1 shows that ChangeLog wrote a single
        ' row.
        Assert.Equal(1, SportDB.ExecuteCommands(C, "DELETE CHANGELOG WHERE PRIMARYKEY='BT9101'"))
        C.Close()

        SaveRegistry(ConfigurationManager.AppSettings("Server"))
        Dim R As SqlConnection = Nothing
        ' With True the connection is built from the registry values just saved, not from the
        ' config file.
        SportDB.ConnectionOpen(R, True)
        Assert.Equal(ConnectionState.Open, R.State)
        R.Close()
    End Sub

    <Fact>
    Public Sub FailedConnectionIsReportedInLastError()
        ' The address names port 1 on this machine, where the test expects no server to accept the
        ' connection.
        SaveRegistry("tcp:127.0.0.1,1")
        ' LastError is cleared so that a non-empty value afterwards can only come from this
        ' attempt.
        SportDB.LastError = ""
        Dim R As SqlConnection = Nothing
        SportDB.ConnectionOpen(R, True)
        ' R is read after the failure, so ConnectionOpen must still have assigned a connection
        ' object, left unopened.
        Assert.NotEqual(ConnectionState.Open, R.State)
        Assert.NotEqual("", SportDB.LastError)
        ' An adapter opens the closed connection itself, fails again, and Schedule reports it.
        Dim DS = SportDB.Schedule(New Date(2031, 1, 1), New Date(2031, 1, 31), "", R)
        ' Schedule records its own failure in LastError and returns a DataSet without the Schedule
        ' table.
        Assert.StartsWith("Schedule From Dates", SportDB.LastError)
        Assert.False(DS.Tables.Contains("Schedule"))
    End Sub

    <Fact>
    Public Sub D2_ScheduleByDatesAndByEvent()
        Clean("9102")
        AddOrg("OR9102", "Org A", "NOR")
        AddEvent("BT9102SWRLCP01", New Date(2031, 1, 10), New Date(2031, 1, 12))
        AddRace("BT9102SWRLCP01SMSP", New Date(2031, 1, 10, 10, 0, 0))
        AddRace("BT9102SWRLCP01SWSP", New Date(2031, 1, 11, 10, 0, 0))
        AddEvent("BT9102SWRLCP02", New Date(2031, 2, 10), New Date(2031, 2, 12))
        AddRace("BT9102SWRLCP02SMSP", New Date(2031, 2, 10, 10, 0, 0))

        ' Rows of other tests may fall in the same range, so only ids containing "9102" are
        ' compared. The February event is outside January.
        Dim S = SportDB.Schedule(New Date(2031, 1, 1), New Date(2031, 1, 31), "").Tables("Schedule")
        Assert.Equal({"BT9102SWRLCP01SMSP", "BT9102SWRLCP01SWSP"}, Column(S, "RaceID").Where(Function(R) R.Contains("9102")))
        ' The title combines category SM, the 10 km from AddRace's default, and discipline SP.
        Assert.Equal("Men 10 km Sprint", SportDB.RaceTitle(S.Select("RaceID='BT9102SWRLCP01SMSP'")(0)))

        ' One day: races picked by their start time.
        S = SportDB.Schedule(New Date(2031, 1, 11), New Date(2031, 1, 11, 23, 0, 0), "").Tables("Schedule")
        Assert.Equal({"BT9102SWRLCP01SWSP"}, Column(S, "RaceID").Where(Function(R) R.Contains("9102")))

        ' The event-id overload returns only the one race of event 02.
        S = SportDB.Schedule("BT9102SWRLCP02").Tables("Schedule")
        Assert.Equal({"BT9102SWRLCP02SMSP"}, Column(S, "RaceID"))
    End Sub

    <Fact>
    Public Sub PeriodCodesCoverWeekPeriodSeasonYearAndToday()
        Clean("9902")
        ' Steps back to this week's Monday. On Sunday (DayOfWeek 0), (0 + 6) Mod 7 = 6 days; on
        ' Wednesday (3), 2 days.
        Dim Monday = Today.AddDays(-((CInt(Today.DayOfWeek) + 6) Mod 7))
        ' Event 01 runs from today to tomorrow, 02 on the 21st day of the period.
        For Each E In {"BT9902SWRLCP01 " & Today.ToString("s"), "BT9902SWRLCP02 " & Monday.AddDays(20).ToString("s"),
                       "BT9902SWRLCP03 1999-10-01T00:00:00", "BT9902SWRLCP04 2000-08-31T00:00:00", "BT9902SWRLCP05 2000-12-31T00:00:00"}
            Dim D = Date.Parse(E.Split(" "c)(1))
            ' Only event 01 spans two days. Each race starts at noon on its event's start date.
            AddEvent(E.Substring(0, 14), D, If(E.Contains("CP01"), D.AddDays(1), D))
            AddRace(E.Substring(0, 14) & "SMSP", D.AddHours(12))
        Next
        ' Returns the two-digit event numbers (characters 12 and 13) of the BT9902 events, in the
        ' order Schedule lists them.
        Dim Found = Function(Period As String) String.Join(" ", Column(SportDB.Schedule(Period, "").Tables("Schedule"), "EventID") _
            .Where(Function(R) R.StartsWith("BT9902")).Select(Function(R) R.Substring(12)))
        Assert.Equal("01", Found("W"))
        Assert.Equal("01 02", Found("P"))
        Assert.Equal("01", Found("T"))
        ' Season code S9900 takes the October 1999 and August 2000 events but not December 2000,
        ' while year U2000 takes August and December 2000 but not October 1999.
        Assert.Equal("03 04", Found("S9900"))
        Assert.Equal("04 05", Found("U2000"))
    End Sub

    <Fact>
    Public Sub ScheduleFiltersBySportClassAndZoneAndLeavesHiddenOut()
        Clean("9802")
        Dim D = New Date(2032, 3, 1)
        ' The ids vary sport (BT, CC, CS), class (S, J) and zone (WRL, CEU). Event 05 is the only
        ' hidden one.
        For Each Id In {"BT9802SWRLCP01", "CC9802SWRLCP02", "BT9802JWRLCH03", "BT9802SCEUCP04", "CS9802SCEUCP05"}
            AddEvent(Id, D, D, Hidden:=If(Id.EndsWith("05"), 1, 0))
            AddRace(Id & "SMSP", D.AddHours(10))
        Next
        Dim Found = Function(Filter As String) String.Join(" ", Column(SportDB.Schedule(D, D.AddDays(2), Filter).Tables("Schedule"), "EventID") _
            .Where(Function(R) R.Substring(2, 4) = "9802").Select(Function(R) R.Substring(12)).OrderBy(Function(R) R))
        ' With no filter every event shows except hidden 05. 05 stays out even where its codes
        ' match, as with "BTCSWRLCEU".
        Assert.Equal("01 02 03 04", Found(""))
        Assert.Equal("01 03 04", Found("BT"))
        Assert.Equal("02", Found("NC"))
        Assert.Equal("03", Found("BTCJ"))
        Assert.Equal("04", Found("CEU"))
        Assert.Equal("01 04", Found("BTCSWRLCEU"))
    End Sub

    <Fact>
    Public Sub NullsSortFirstAndDropOutOfTitles()
        Clean("9702")
        AddOrg("OR9702", "Org A", "NOR")
        ' The event's start date and the second race's start time and km are NULL.
        AddEvent("BT9702SWRLCP01", Nothing, New Date(2033, 1, 2))
        AddRace("BT9702SWRLCP01SMSP", New Date(2033, 1, 1, 10, 0, 0))
        AddRace("BT9702SWRLCP01SWIN", Nothing, Km:=Nothing)
        Dim S = SportDB.Schedule("BT9702SWRLCP01").Tables("Schedule")
        ' The race with a NULL start time comes before the one that has a start.
        Assert.Equal({"BT9702SWRLCP01SWIN", "BT9702SWRLCP01SMSP"}, Column(S, "RaceID"))
        ' With KM NULL the title has no distance part, unlike "Men 10 km Sprint".
        Assert.Equal("Women Individual", SportDB.RaceTitle(S.Rows(0)))
        Assert.Equal("Org A (NOR)", SportDB.Organizer(S.Rows(0)))
        Assert.Equal(New Date(1997, 9, 1), SportDB.FirstDayOfEvent("BT9702SWRLCP01"))
    End Sub

    <Fact>
    Public Sub D3_CoreDataLoadsTheLookupTables()
        Clean("9103")
        ' An ORD of -1000 puts this season first in the Seasons table, which the first-row check
        ' relies on.
        Exec("INSERT INTO SEASONS (SEASONID, SEASON, ORD) VALUES (@p0, @p1, @p2)", "9103", "1991/92", -1000)
        Dim DS = SportDB.CoreData()
        For Each T In {"Seasons", "Currents", "EventClasses", "EventZones", "EventTypes", "Categories", "Disciplines", "Sports", "Genders",
                       "Organizers", "RaceStatus", "Archives", "NOC"}
            Assert.True(DS.Tables.Contains(T), T)
        Next
        Assert.Equal("9103", DS.Tables("Seasons").Rows(0)("SeasonID"))
        Assert.Contains("SP", Column(DS.Tables("Disciplines"), "DISID"))
        Assert.DoesNotContain("MB", Column(DS.Tables("Disciplines"), "DISID"))
        ' The RaceStatus lookup maps STATUSID 11 to "Final".
        Assert.Equal("Final", DS.Tables("RaceStatus").Select("STATUSID=11")(0)("STATUS"))
    End Sub

    <Fact>
    Public Sub D4_EventDataCompetitionDataAndTitles()
        Clean("9104")
        Const E As String = "BT9104SWRLCP01", R As String = E & "SMSP"
        AddOrg("OR9104A", "Org A", "NOR")
        AddOrg("OR9104B", "Org B", "SWE")
        AddEvent(E, New Date(2008, 12, 5), New Date(2008, 12, 12), "OR9104A", "OR9104B", MedSet:=E)
        Exec("INSERT INTO VENUES (VENUEID, VENUE, PLACE, NOC) VALUES ('VE9104', 'Holmenkollen', 'Oslo', 'NOR')")
        ' Final status later gives the list title "Final Results".
        AddRace(R, New Date(2008, 12, 6, 10, 0, 0), 10.0, SportDB.RaceDBStatus.Final, "VE9104")
        AddAthlete("BT9104A1", "Young", "M", New Date(1980, 12, 6))
        AddAthlete("BT9104A2", "Old", "M", New Date(1975, 3, 1))
        AddAthlete("BT9104A3", "Anna", "W", New Date(1990, 12, 20))
        For Each A In {"BT9104A1", "BT9104A2", "BT9104A3"}
            Exec("INSERT INTO ENTRIES (EVENTID, IBUID, FUNCID) VALUES (@p0, @p1, 'ATH')", E, A)
        Next
        Exec("INSERT INTO JURIES (EVENTID, IBUID, ORDNR) VALUES (@p0, 'BT9104A2', 1)", E)
        Exec("INSERT INTO NOCENTRIES (EVENTID, NOC) VALUES (@p0, 'NOR'), (@p0, 'TST')", E)
        Exec("INSERT INTO MEDALRESULTS (MEDSETID, NOC, GOLD_RANK_NO) VALUES (@p0, 'NOR', 1), (@p0, 'SWE', NULL)", E)
        AddResult(R, 2, "BT9104A2", 2, "2")
        AddResult(R, 1, "BT9104A1", 1, "1")

        Dim DS = SportDB.EventData(E)
        Dim Count = Function(T As String) If(DS.Tables.Contains(T), DS.Tables(T).Rows.Count, -1)
        Assert.Equal("1 1 1 1 1 1 1", String.Join(" ", {"Organizer", "SubOrganizer", "Races", "NOCEntries", "Medals", "Birthdays", "Officials"}.Select(Count)))
        ' The event runs 5 to 12 December 2008. Only A1, born 6 December 1980, has a birthday
        ' inside it, turning 2008 − 1980 = 28. A2 (March) and A3 (20 December) fall outside.
        Assert.Equal(28, CInt(DS.Tables("Birthdays").Rows(0)("age")))
        ' Anna is the only woman, so she is both oldest and youngest.
        Assert.Equal("Old Young Anna Anna", String.Join(" ", {"OldestMan", "YoungestMan", "OldestWoman", "YoungestWoman"}.Select(Function(T) DS.Tables(T).Rows(0)("reportfamilyname"))))
        Assert.Equal(New Date(2008, 12, 5), SportDB.FirstDayOfEvent(E))
        ' An event across two months finds the birthdays in both.
        AddEvent("BT9104SWRLCP02", New Date(2008, 11, 28), New Date(2008, 12, 6), "OR9104A")
        AddAthlete("BT9104A4", "November", "W", New Date(1985, 11, 30))
        Exec("INSERT INTO ENTRIES (EVENTID, IBUID, FUNCID) VALUES ('BT9104SWRLCP02', 'BT9104A1', 'ATH'), ('BT9104SWRLCP02', 'BT9104A4', 'ATH')")
        ' The event runs 28 November to 6 December, so both A4's 30 November and A1's 6 December
        ' birthdays are found, listed November first.
        Assert.Equal({"November", "Young"}, Column(SportDB.EventData("BT9104SWRLCP02").Tables("Birthdays"), "reportfamilyname"))

        Dim CD = SportDB.CompetitionData(R)
        ' The results were inserted ROWINDEX 2 first, yet come back as A1 then A2.
        Assert.Equal({"BT9104A1", "BT9104A2"}, Column(CD.Tables("Results"), "IBUID"))
        ' The title joins "Venue 01" from AddEvent, the organizer and sub-organizer names, and
        ' their NOCs.
        Assert.Equal("Venue 01 - Org A/Org B (NOR/SWE)", SportDB.EventTitle(CD))

        Dim Venue = "", Race = "", List = ""
        Using C = Open()
            ' EventTitles fills the three strings through its ByRef arguments, using the
            ' connection it is given.
            SportDB.EventTitles(C, R, Venue, Race, List)
        End Using
        Assert.Equal("Holmenkollen|Men 10 km Sprint|Final Results", Venue & "|" & Race & "|" & List)
    End Sub

    <Fact>
    Public Sub D5_CupListAndCupResult()
        Clean("9105")
        Const Cup As String = "BT9105SWRLCUP1"
        ' The leading underscore of "_Total Score" is absent from MainTitle. The second cup sits
        ' in another zone so that the filters can exclude it.
        Exec("INSERT INTO CUPS (CUPID, CUPNAME, SEASONID, SPORTID, EVENTZONEID) VALUES (@p0, '_Total Score', '9105', 'BT', 'WRL'), ('BT9105SCEUCUP2', 'Other', '9105', 'BT', 'CEU')", Cup)
        AddRace("BT9105SWRLCP01SMSP", Nothing, Status:=SportDB.RaceDBStatus.Final)
        AddRace("BT9105SWRLCP02SMSP", Nothing, Status:=SportDB.RaceDBStatus.Scheduled)
        ' The cup races are inserted out of order; CupRaces comes back ordered by ORDNR.
        Exec("INSERT INTO CUPRACES (CUPID, RACEID, ORDNR) VALUES (@p0, 'BT9105SWRLCP02SMSP', 2), (@p0, 'BT9105SWRLCP01SMSP', 1)", Cup)
        AddAthlete("BT9105A1", "Second", "M", New Date(1980, 1, 1))
        AddAthlete("BT9105A2", "First", "M", New Date(1980, 1, 1))
        Exec("INSERT INTO CUPRESULTS (CUPID, IBUID, RNKIDX) VALUES (@p0, 'BT9105A1', 2), (@p0, 'BT9105A2', 1)", Cup)

        ' Filtering by season, sport "BT" and zone "WRL" drops the CEU cup. Empty filters return
        ' both cups.
        Assert.Equal({Cup}, Column(SportDB.CupList("9105", "BT", "WRL").Tables("CupList"), "CupID"))
        Assert.Equal(2, SportDB.CupList("9105", "", "").Tables("CupList").Rows.Count)

        ' Results come back by RNKIDX, so "First" (rank 1) precedes "Second" despite the insert
        ' order.
        Dim DS = SportDB.CupResult(Cup, Nothing)
        Assert.Equal({"First", "Second"}, Column(DS.Tables("CupResult"), "REPORTFAMILYNAME"))
        Assert.Equal({"BT9105SWRLCP01SMSP", "BT9105SWRLCP02SMSP"}, Column(DS.Tables("CupRaces"), "RACEID"))
        ' Only one of the two cup races has Final status, hence "after 1 of 2".
        Assert.Equal("Total Score|Standings after 1 of 2 competitions", DS.Tables("CupTitles").Rows(0)("MainTitle") & "|" & DS.Tables("CupTitles").Rows(0)("SubTitle"))
    End Sub

    <Fact>
    Public Sub D6_ResourceTextsThroughSpRes1AndByLanguage()
        Clean("9106")
        Exec("INSERT INTO RESOURCES (RESID, LANID, TEXT, SHORTTEXT) VALUES ('RS9106', 'EN', 'Sprint Men', 'Sprint'), ('RS9106', 'DE', 'Sprint Herren', '')")
        Using C = Open()
            ' Language 1 returns the EN texts. True asks for the short text, and an unknown id
            ' yields "".
            Assert.Equal("Sprint Men", SportDB.resString("RS9106", 1, False, C))
            Assert.Equal("Sprint", SportDB.resString("RS9106", 1, True, C))
            Assert.Equal("", SportDB.resString("RS9106X", 1, False, C))
            ' The DE short text is empty, so the full DE text is returned. A language with no row
            ' (FR) yields "".
            Assert.Equal("Sprint Herren", SportDB.resString("RS9106", "DE", True, C))
            Assert.Equal("", SportDB.resString("RS9106", "FR", False, C))
        End Using
    End Sub

    <Fact>
    Public Sub D10_BiosDatasWithAndWithoutResults()
        Clean("9110")
        AddAthlete("BT9110A1", "Bio", "W", New Date(1985, 5, 5), "SWE")
        Exec("INSERT INTO BIOSCONTENTS (BIOSID, PERSDBFIELD, DATATYPE) VALUES ('BC9110N', 'NOC', 'S'), ('BC9110H', '', 'B'), ('BC9110T', NULL, 'S'), ('BC9110I', NULL, 'I')")
        Exec("INSERT INTO BIOS (IBUID, BIOSID, BITDATA, DATA) VALUES ('BT9110A1', 'BC9110H', 1, NULL), ('BT9110A1', 'BC9110T', NULL, 'Skiing'), ('BT9110A1', 'BC9110I', NULL, '42')")
        AddOrg("OR9110", "Org", "NOR")
        AddEvent("BT9110SWRLCP01", New Date(2010, 1, 1), New Date(2010, 1, 2))
        AddRace("BT9110SWRLCP01SWSP", New Date(2010, 1, 1, 10, 0, 0))
        AddResult("BT9110SWRLCP01SWSP", 1, "BT9110A1", 3, "3")
        Exec("INSERT INTO CUPS (CUPID, CUPNAME, SEASONID) VALUES ('BT9110SWRLTOTAL', 'Total', '9110')")
        Exec("INSERT INTO CUPRESULTS (CUPID, IBUID, RNKIDX) VALUES ('BT9110SWRLTOTAL', 'BT9110A1', 4)")

        ' C starts as Nothing. BiosDatas assigns the connection, which both calls use and the test
        ' closes at the end.
        Dim C As SqlConnection = Nothing
        Dim BD = SportDB.BiosDatas(C, "BT9110A1")
        Assert.False(BD.Tables.Contains("Results"))
        ' The three BIOS rows come back. The NOC item is answered from the athlete record rather
        ' than from BIOS.
        Assert.Equal(3, BD.Tables("Bios").Rows.Count)
        Assert.Equal("NOC", SportDB.BiosDBField(BD, "bc9110n"))
        Assert.Equal("SWE", SportDB.BiosData("BC9110N", BD))
        ' BITDATA 1 is returned as True, and the stored text "42" as the integer 42 for DATATYPE
        ' I. Ids match whatever their case.
        Assert.Equal(True, SportDB.BiosData("BC9110H", BD))
        Assert.Equal("Skiing", SportDB.BiosData("bc9110t", BD))
        Assert.Equal(42, SportDB.BiosData("BC9110I", BD))

        ' With True the DataSet also holds the athlete's race results and cup results.
        BD = SportDB.BiosDatas(C, "BT9110A1", True)
        Assert.Equal("Org (NOR)", SportDB.Organizer(BD.Tables("Results").Rows(0)))
        Assert.Equal(4, CInt(BD.Tables("CupResults").Rows(0)("RNKIDX")))
        C.Close()
    End Sub

    <Fact>
    Public Sub D11_PersonAttributesSetAndReset()
        Clean("9111")
        AddAthlete("BT9111A1", "Attr", "M", New Date(1980, 1, 1))
        Dim Attributes = Function() CStr(Scalar("SELECT ATTRIBUTES FROM ATHLETES WHERE IBUID='BT9111A1'"))
        Using C = Open()
            ' Setting X twice keeps one X, giving ",X,Y". Resetting X leaves "Y".
            SportDB.SetPersonAttribute(C, "BT9111A1", "X")
            SportDB.SetPersonAttribute(C, "BT9111A1", "Y")
            SportDB.SetPersonAttribute(C, "BT9111A1", "X")
            Assert.Equal(",X,Y", Attributes())
            SportDB.ResetPersonAttribute(C, "BT9111A1", "X")
            Assert.Equal("Y", Attributes())
        End Using
    End Sub

    <Fact>
    Public Sub D12_ResultsIndividualAndFindCompetitions()
        Clean("9112")
        AddOrg("OR9112", "Org", "NOR")
        AddEvent("BT9112SWRLCP01", New Date(2012, 1, 1), New Date(2012, 1, 3))
        AddEvent("BT9112SCEUCP02", New Date(2012, 2, 1), New Date(2012, 2, 3))
        AddRace("BT9112SWRLCP01SMSP", New Date(2012, 1, 1, 10, 0, 0))
        AddRace("BT9112SWRLCP01SMPU", New Date(2012, 1, 3, 10, 0, 0))
        AddRace("BT9112SCEUCP02SMSP", New Date(2012, 2, 1, 10, 0, 0))
        AddAthlete("BT9112A1", "Searched", "M", New Date(1980, 1, 1))
        AddResult("BT9112SWRLCP01SMSP", 1, "BT9112A1", 2, "2=")
        ' A result with a NULL rank and an empty RNK.
        AddResult("BT9112SWRLCP01SMPU", 1, "BT9112A1", Nothing, "")
        AddResult("BT9112SCEUCP02SMSP", 1, "BT9112A1", 1, "1")
        Dim Races = Function(DS As DataSet) Column(DS.Tables(0), "RaceID")

        ' The WC call never returns the CEU race, and with these arguments only the sprint
        ' remains.
        Assert.Equal({"BT9112SWRLCP01SMSP"}, Races(SportDB.ResultsIndividual("BT9112A1", "WC", "", "", "", "2", "", "D")))
        ' An empty rnk counts as 0, and a NULL rank sorts first.
        Assert.Equal({"BT9112SWRLCP01SMPU", "BT9112SWRLCP01SMSP"}, Races(SportDB.ResultsIndividual("BT9112A1", "WC", "SPPU", "", "", "T3", "OR9112", "R")))
        ' Under CC only the CEU race comes back.
        Assert.Equal({"BT9112SCEUCP02SMSP"}, Races(SportDB.ResultsIndividual("BT9112A1", "CC", "", "", "", "", "all", "D")))

        ' Only the WRL sprint organized by OR9112 matches. The pursuit and the CEU sprint are
        ' excluded.
        Assert.Equal({"BT9112SWRLCP01SMSP"}, Races(SportDB.FindCompetitions("WC", "SP", "", "", "", "OR9112")))
        ' Other data may also match "all", so only containment is checked.
        Assert.Contains("BT9112SCEUCP02SMSP", Races(SportDB.FindCompetitions("CC", "", "", "", "", "all")))
    End Sub

    <Fact>
    Public Sub D13_BindDropDownListAndComboList()
        Const Query As String = "SELECT CATID, CATEGORY FROM CATEGORIES WHERE CATID IN ('SM', 'SW') ORDER BY CATID"
        Dim DDL As New Web.UI.WebControls.DropDownList
        ' With Nothing as connection the method opens its own. "(all)" becomes the first item and
        ' "SW" is selected.
        SportDB.BindDropDownList(DDL, "CATID", "CATEGORY", Query, Nothing, "(all)", "SW")
        Assert.Equal("(all) Men Women", String.Join(" ", DDL.Items.Cast(Of Web.UI.WebControls.ListItem).Select(Function(I) I.Text)))
        Assert.Equal("SW", DDL.SelectedValue)

        Dim CMB As New Windows.Forms.ComboBox
        Dim C = Open()
        SportDB.BindCombolist(CMB, "CATID", "CATEGORY", Query, C, "", "")
        ' Each combo item is a String() of text then value. The empty first-item text adds no
        ' extra item, so the count stays 2, and the passed connection is left open.
        Assert.Equal({"Men", "SM"}, CType(CMB.Items(0), String()))
        Assert.Equal(2, CMB.Items.Count)
        Assert.Equal(ConnectionState.Open, C.State)
        C.Close()
    End Sub
End Class
