<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Rows the SportDB tests write and read through SqlClient with parameters (@p0, @p1, ...; a
''' Nothing value is written as NULL). Ids carry the test's own season code at characters 2 to 5,
''' so each test cleans only its own rows.
''' </summary>
Public Module Db
    ''' <summary>
    ''' Tools.SaveSetting in ReadJobsTests takes this as the key path for the SERVER, DATABASE, USER
    ''' and PASSWD values that SportDB.ConnectionOpen reads when its second argument is True.
    ''' </summary>
    Public Const RegistryPath As String = "Software\\VB and VBA Program Settings\\SYBELIO\\SPORTDB\\"

    ''' <summary>
    ''' SportDB.ConnectionOpen assigns the connection to C, so Open returns whatever that call set.
    ''' The caller owns the connection and must close or dispose it.
    ''' </summary>
    Public Function Open() As SqlConnection
        Dim C As SqlConnection = Nothing
        SportDB.ConnectionOpen(C)
        Return C
    End Function

    Private Function Command(C As SqlConnection, Sql As String, Values() As Object) As SqlCommand
        Dim Cmd As New SqlCommand("", C)
        For I = 0 To Values.Length - 1
            If Values(I) Is Nothing Then
                Sql = Text.RegularExpressions.Regex.Replace(Sql, "@p" & I & "\b", "NULL")
            Else
                Cmd.Parameters.AddWithValue("@p" & I, Values(I))
            End If
        Next
        ' CommandText is set after the loop because the loop rewrites Sql for each Nothing value.
        Cmd.CommandText = Sql
        Return Cmd
    End Function

    ''' <summary>
    ''' Each call opens and disposes its own connection and runs without a transaction. It returns
    ''' ExecuteNonQuery's count of affected rows.
    ''' </summary>
    Public Function Exec(Sql As String, ParamArray Values() As Object) As Integer
        Using C = Open()
            Return Command(C, Sql, Values).ExecuteNonQuery()
        End Using
    End Function

    Public Function Table(Sql As String, ParamArray Values() As Object) As DataTable
        Dim T As New DataTable
        Using C = Open()
            Call New SqlDataAdapter(Command(C, Sql, Values)).Fill(T)
        End Using
        Return T
    End Function

    ''' <summary>
    ''' Returns Nothing only when there are no rows. A NULL in the first cell comes back as
    ''' DBNull.Value.
    ''' </summary>
    Public Function Scalar(Sql As String, ParamArray Values() As Object) As Object
        Dim T = Table(Sql, Values)
        Return If(T.Rows.Count = 0, Nothing, T.Rows(0)(0))
    End Function

    ''' <summary>
    ''' Maps each row, in table order, through SportDB.DBField for the named column.
    ''' </summary>
    Public Function Column(T As DataTable, Name As String) As List(Of String)
        Return T.Rows.Cast(Of DataRow).Select(Function(R) SportDB.DBField(R, Name)).ToList
    End Function

    ''' <summary>
    ''' The LIKE pattern "__" &amp; Season &amp; "%" matches any id that has the season code right
    ''' after two leading characters, for example "BT9107SWRLCP01SMSP" for "9107". The equality test
    ''' catches the SEASONS row whose id is the bare code.
    ''' </summary>
    Public Sub Clean(Season As String)
        For Each TC In {"RESULTS RACEID", "RACES RACEID", "EVENTS EVENTID", "ATHLETES IBUID", "ORGANIZERS ORGANIZERID",
                        "VENUES VENUEID", "CUPS CUPID", "CUPRACES CUPID", "CUPRESULTS CUPID", "ENTRIES EVENTID",
                        "NOCENTRIES EVENTID", "JURIES EVENTID", "MEDALRESULTS MEDSETID", "RESOURCES RESID", "BIOS IBUID",
                        "BIOSCONTENTS BIOSID", "STATVALUES IBUID", "SEASONS SEASONID"}
            Dim P = TC.Split(" "c)
            Exec("DELETE FROM " & P(0) & " WHERE " & P(1) & " LIKE @p0 OR " & P(1) & " = @p1", "__" & Season & "%", Season)
        Next
    End Sub

    ''' <summary>Sport, season, class, zone, type and number come from the 14-character id.</summary>
    Public Sub AddEvent(Id As String, Start As Object, EndDate As Date, Optional Org As String = Nothing, Optional SubOrg As String = Nothing,
                        Optional Hidden As Integer = 0, Optional MedSet As String = Nothing)
        ' The 14-character id is cut into its parts. "BT9107SWRLCP01" gives sport "BT", season
        ' "9107", class "S", zone "WRL", type "CP", number 1, venue "Venue 01" and, with no Org,
        ' organizer "OR9107". Start is an Object so that Nothing writes a NULL start date.
        Exec("INSERT INTO EVENTS (EVENTID, SPORTID, SEASONID, EVENTCLASSID, EVENTZONEID, EVENTTYPEID, EVENTNR, VENUE, STARTDATE, ENDDATE, ORGANIZERID, SUBORGANIZERID, HIDDEN, MEDSETID) " &
             "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13)",
             Id, Id.Substring(0, 2), Id.Substring(2, 4), Id.Substring(6, 1), Id.Substring(7, 3), Id.Substring(10, 2), CInt(Id.Substring(12, 2)),
             "Venue " & Id.Substring(12, 2), Start, EndDate, If(Org, "OR" & Id.Substring(2, 4)), SubOrg, Hidden, MedSet)
    End Sub

    Public Sub AddOrg(Id As String, Name As String, Noc As String)
        Exec("INSERT INTO ORGANIZERS (ORGANIZERID, ORGANIZER, NOC) VALUES (@p0, @p1, @p2)", Id, Name, Noc)
    End Sub

    ''' <summary>Event, category and discipline come from the race id.</summary>
    Public Sub AddRace(Id As String, Start As Object, Optional Km As Object = 10.0, Optional Status As Integer = 1, Optional Venue As String = Nothing)
        ' "BT9107SWRLCP01SMSP" gives event "BT9107SWRLCP01", category "SM" and discipline "SP".
        ' Passing Nothing for Start or Km writes NULL.
        Exec("INSERT INTO RACES (RACEID, EVENTID, CATID, DISID, STARTTIME, KM, STATUSID, VENUEID) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)",
             Id, Id.Substring(0, 14), Id.Substring(14, 2), Id.Substring(16, 2), Start, Km, Status, Venue)
    End Sub

    Public Sub AddAthlete(Id As String, Family As String, Gender As String, Birth As Date, Optional Noc As String = "NOR")
        ' Every test athlete gets the given name "Given". The Gender argument goes to GENID.
        Exec("INSERT INTO ATHLETES (IBUID, REPORTFAMILYNAME, REPORTGIVENNAME, NOC, BIRTHDATE, GENID) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
             Id, Family, "Given", Noc, Birth, Gender)
    End Sub

    Public Sub AddResult(RaceId As String, Row As Integer, Ibuid As String, Rank As Object, Rnk As String, Optional Status As String = "Q",
                         Optional Shootings As String = Nothing)
        ' Rank is an Object so that Nothing stores a NULL rank next to a text RNK such as "2=" or
        ' "".
        Exec("INSERT INTO RESULTS (RACEID, ROWINDEX, IBUID, RANK, RNK, STATUS, SHOOTINGS) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
             RaceId, Row, Ibuid, Rank, Rnk, Status, Shootings)
    End Sub
End Module
