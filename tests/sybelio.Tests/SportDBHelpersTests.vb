''' <summary>
''' Checks the SportDB helpers that build SQL literals, decode season and race ids, and format
''' event, race, address and shooting data for display. Row builds a one-row table named EventData
''' from alternating column names and values, so tests can feed helpers that take a DataRow, a
''' DataRowView or a DataSet.
''' </summary>
Public Class SportDBHelpersTests
    Private Shared Function Row(ParamArray NamesAndValues As Object()) As DataRow
        Dim T As New DataTable("EventData")
        For I As Integer = 0 To NamesAndValues.Length - 1 Step 2
            T.Columns.Add(CStr(NamesAndValues(I)))
        Next
        Dim R As DataRow = T.NewRow
        For I As Integer = 0 To NamesAndValues.Length - 1 Step 2
            ' A Nothing value is stored as DBNull, which is how the helpers see a missing database
            ' field.
            R(CStr(NamesAndValues(I))) = If(NamesAndValues(I + 1), DBNull.Value)
        Next
        T.Rows.Add(R)
        Return R
    End Function

    <Fact>
    Public Sub SqlLiteralsFollowTheServerSetting()
        ' The library's SQLServer setting is "US"; the test config sets AppSettings SQLServer to "DE".
        Assert.Equal("'12/5/2008'", SportDB.sqlDate(#12/5/2008#))
        ' Passing True puts the day first, and the date-time form is expected day first as well.
        Assert.Equal("'5/12/2008'", SportDB.sqlDate(#12/5/2008#, True))
        Assert.Equal("'5/12/2008 10:15:30'", SportDB.sqlDateTime(#12/5/2008 10:15:30 AM#))
        ' The text is cut to three characters before the quote is doubled: O'N becomes 'O''N'.
        Assert.Equal("'O''N'", SportDB.DBString("O'Neil", 3))
        Assert.Equal("server=srv;database=db;Trusted_Connection=no;user id=u;password=p", SportDB.SQLConnectionString("srv", "db", "u", "p"))
    End Sub

    <Fact>
    Public Sub SeasonsAndIdsDecode()
        ' Season 0203 runs from 1 September 2002 to 15 April 2003, or from 1 July to 30 June when
        ' False is passed; 99 is read as 1999.
        Assert.Equal(#9/1/2002#, SportDB.FirstDayOfSeason("0203"))
        Assert.Equal(#7/1/2002#, SportDB.FirstDayOfSeason("0203", False))
        Assert.Equal(#9/1/1999#, SportDB.FirstDayOfSeason("9900"))
        Assert.Equal(#4/15/2003#, SportDB.LastDayOfSeason("0203"))
        Assert.Equal(#6/30/2003#, SportDB.LastDayOfSeason("0203", False))
        Assert.Equal(#4/15/2000#, SportDB.LastDayOfSeason("9900"))
        Assert.Equal("1999/2000", SportDB.FormatSeason("9900", True))
        Assert.Equal("2002/03", SportDB.FormatSeason("0203", False))
        Assert.Equal("2002/03", SportDB.SeasonFromId("0203"))
        Assert.Equal("1999/00", SportDB.SeasonFromId("9900"))

        Const RaceId As String = "BT0203SWRLCP05SMSP"
        ' The last two letters are the discipline, the two before them the category, and the
        ' second letter of the category is the gender.
        Assert.Equal({"SM", "M", "SP"}, {SportDB.GetCategory(RaceId), SportDB.GetGender(RaceId), SportDB.GetDiscipline(RaceId)})
        Assert.Equal("", SportDB.GetDiscipline("BT0203"))
        Assert.Equal("World Cup 5", SportDB.EventFromId(RaceId))
        ' A round number that is not digits is left off, while 05 is shown as 5.
        Assert.Equal("World Cup", SportDB.EventFromId("BT0203SWRLCPxx"))
        Assert.Equal("BT J CEU CP", SportDB.EventFromId("BT0203JCEUCP01"))
        ' Codes match regardless of case; True asks for the short name, and an unknown code is
        ' returned as given.
        Assert.Equal("Sprint", SportDB.DisciplineFromId("sp"))
        Assert.Equal("Mas", SportDB.DisciplineFromId("MB", True))
        Assert.Equal("XX", SportDB.DisciplineFromId("XX"))
    End Sub

    <Fact>
    Public Sub DisplayHelpersOnRows()
        ' A shared month and year are written once, a shared year once, and both dates are written
        ' in full when the year changes.
        Assert.Equal("5 - 7 Dec 2008", SportDB.EventPeriod(#12/5/2008#, #12/7/2008#))
        Assert.Equal("28 Nov - 3 Dec 2008", SportDB.EventPeriod(#11/28/2008#, #12/3/2008#))
        Assert.Equal("28 Dec 2008 - 3 Jan 2009", SportDB.EventPeriod(#12/28/2008#, #1/3/2009#))
        Assert.Equal("Sat 6 Dec 10:15", SportDB.RaceStartTime(#12/6/2008 10:15:00 AM#))
        Assert.Equal("Sat 6 Dec", SportDB.RaceStartTime(#12/6/2008#))
        Assert.Equal("In Progress", SportDB.RaceStatusText(SportDB.RaceDBStatus.Delayed_In_Progress))
        Assert.Equal("", SportDB.RaceStatusText(SportDB.RaceDBStatus.Delayed))

        Assert.Equal("Org1 (NOR)", SportDB.Organizer(Row("org1", "Org1", "org2", Nothing, "orgnoc1", "NOR", "orgnoc2", Nothing)))
        ' When both nations match, the nation is expected once while both organizers stay.
        Assert.Equal("Org1/Org2 (NOR/SWE)", SportDB.Organizer(Row("org1", "Org1", "org2", "Org2", "orgnoc1", "NOR", "orgnoc2", "SWE")))
        Assert.Equal("Org1/Org2 (NOR)", SportDB.Organizer(Row("org1", "Org1", "org2", "Org2", "orgnoc1", "NOR", "orgnoc2", "NO" & "R")))
        Dim Ev As DataRow = Row("venue", "Oslo", "org1", "Org1", "org2", Nothing, "orgnoc1", "NOR", "orgnoc2", Nothing)
        Dim DS As New DataSet
        DS.Tables.Add(Ev.Table)
        ' EventTitle finds the venue and organizers in the table named EventData inside the
        ' DataSet.
        Assert.Equal("Oslo - Org1 (NOR)", SportDB.EventTitle(DS))

        Dim Race As DataRow = Row("Category", "Men", "km", "10", "Discipline", "Sprint", "resId", Nothing)
        ' With resId null, RaceTitle and CompetitionTitle are expected to give the same text.
        Assert.Equal("Men 10 km Sprint", SportDB.RaceTitle(Race))
        Assert.Equal("Men 10 km Sprint", SportDB.CompetitionTitle(Race))
        ' A null km drops the distance together with its unit.
        Assert.Equal("Men Sprint", SportDB.RaceTitle(Row("Category", "Men", "km", Nothing, "Discipline", "Sprint")))

        Dim Address As DataRow = Row("Address", "Street 1" & vbCrLf & "Oslo", "Phone", "123", "Fax", Nothing, "Email", "a@b.no", "Homepage", Nothing)
        ' Line breaks become <br>, and the null Fax and Homepage fields leave no line behind.
        Assert.Equal("Street 1<br>Oslo<br><br><p><font face='Courier New' size='14' color='#000000'><i>Phone:</i>    123<br>" &
                     "<i>Email:</i>&nbsp;&nbsp;&nbsp;&nbsp;<a href=""mailto:a@b.no""><u>a@b.no</u></a><br>", SportDB.FormatAddress(Address))
    End Sub

    <Fact>
    Public Sub ShootingDatesFieldsAndAge()
        Assert.Equal("0+1+2+0", SportDB.FormatShooting("0120", "", False, ""))
        ' Two strings pair up position by position with blanks skipped, and the pairs are joined
        ' by two non-breaking spaces.
        Assert.Equal("1+3&nbsp;&nbsp;2+0", SportDB.FormatShooting(" 1 2", " 3 0", True, ""))
        Assert.Equal("1+3&nbsp;&nbsp;0+2", SportDB.FormatShooting("10", "32", True, "1"))
        Assert.Equal("1&nbsp;&nbsp;0", SportDB.FormatShooting("10", "", True, "1"))
        Assert.Equal("3", SportDB.FormatShootingTotal("3"))
        Assert.Equal("05 Dec 2008", SportDB.FormatDate(#12/5/2008#))

        Dim R As DataRow = Row("n", "42", "e", Nothing)
        Assert.Equal("42", SportDB.DBField(R, "n"))
        Assert.Equal("", SportDB.DBField(R, "e"))
        Dim V As DataRowView = R.Table.DefaultView(0)
        ' True pads on the left to width 5, False pads on the right, and a null field gives only
        ' spaces.
        Assert.Equal("   42", SportDB.DBField(5, True, V, "n"))
        Assert.Equal("42   ", SportDB.DBField(5, False, V, "n"))
        Assert.Equal("     ", SportDB.DBField(5, True, V, "e"))

        ' Age counts birthdays reached: on 15 Dec 2026 someone born on 16 Dec 2000 has not yet
        ' turned 26.
        Assert.Equal(26, SportDB.Age(#1/1/2000#, #12/15/2026#))
        Assert.Equal(25, SportDB.Age(#12/16/2000#, #12/15/2026#))
    End Sub
End Class
