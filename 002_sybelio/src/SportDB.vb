' Shared data-access and formatting helpers for a sports results database on SQL Server.
' ConnectionOpen opens connections from registry or application settings, and the query methods
' fill DataSets with events, races, results, cups, entries and athlete bios. Methods that take a
' connection use the caller's connection as given. Without one, they create a connection, which
' some close before returning and some hand back through a ByRef parameter. Errors are mostly
' caught and written to the shared LastError field instead of being thrown. The Export methods
' read a race, cup or event block into a DataSet, and the matching Import methods call them to get
' the server's current rows before copying imported rows over them by column position; the
' remaining functions turn season, race and event ids, dates, shooting strings and addresses into
' display text.
Option Strict On
Imports System.Configuration
Imports System.Text
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Math
Imports System.Globalization
Imports System.Web.UI.WebControls


''' <summary>
''' All members are Shared, so the class keeps no instance state, and LastError is the only field
''' the methods write.
''' </summary>
Public Class SportDB
    'Shared
    Public Shared FieldSep As String = ","
    Public Shared RowSep As String = vbCrLf
    ''' <summary>
    ''' Shared by every caller and thread. Most methods overwrite it with the latest exception
    ''' message instead of throwing, and only the period overload of Schedule clears it first, so a
    ''' stale message can remain after a later success.
    ''' </summary>
    Public Shared LastError As String

    ''' <summary>
    ''' Status codes as stored in the races' statusID column. RaceStatusText and EventTitles turn
    ''' them into display text, and CupResult counts them toward the cup standings subtitle.
    ''' </summary>
    Enum RaceDBStatus
        Scheduled = 1
        Entered = 2
        StartListOK = 3
        ComingUp = 4
        Delayed = 5
        Canceled = 6
        Postponed = 7
        InProgress = 8
        Delayed_In_Progress = 9
        Completed = 10
        Final = 11
        Revised = 12
    End Enum


    ''' <summary>
    ''' Brings SQLConn into the open state and creates it when it is Nothing. Because the parameter
    ''' is ByRef, a connection created here replaces the caller's Nothing, and the caller is then
    ''' responsible for closing it. An already open connection returns at once with its connection
    ''' string untouched.
    ''' </summary>
    Public Shared Sub ConnectionOpen(ByRef SQLConn As SqlClient.SqlConnection, Optional ByVal UseSportDBSettings As Boolean = False)

        If SQLConn Is Nothing Then
            SQLConn = New SqlClient.SqlConnection
        End If

        If SQLConn.State = ConnectionState.Open Then Exit Sub

        ' With UseSportDBSettings, the server, database, user and password come from the registry
        ' through Tools.GetSetting, each with its own fallback when the value is absent.
        If UseSportDBSettings Then
            Dim Server As String = Tools.GetSetting("Software\\VB and VBA Program Settings\\SYBELIO\\SPORTDB\\", "SERVER", "(local)")
            Dim Database As String = Tools.GetSetting("Software\\VB and VBA Program Settings\\SYBELIO\\SPORTDB\\", "DATABASE", "IBU_BT")
            Dim User As String = Tools.GetSetting("Software\\VB and VBA Program Settings\\SYBELIO\\SPORTDB\\", "USER", "sa")
            Dim Password As String = Tools.GetSetting("Software\\VB and VBA Program Settings\\SYBELIO\\SPORTDB\\", "PASSWD", "")
            SQLConn.ConnectionString = "server=" & Server & ";database=" & Database & _
                ";Trusted_Connection=no;user id=" & User & _
                ";password=" & Password
        Else
            ' Only Server has a fallback here. Database, User and Password must be present in the
            ' application settings, because ToString on a missing value throws outside the Try
            ' below and the exception reaches the caller.
            Dim Server As String = "(local)"
            If ConfigurationSettings.AppSettings("Server") IsNot Nothing Then
                Server = ConfigurationSettings.AppSettings("Server")
            End If
            ' Max Pool Size raises the SqlClient pool limit to 500. With Connection Lifetime=20, a
            ' pooled connection older than 20 seconds is discarded instead of reused when it is
            ' closed.
            SQLConn.ConnectionString = "server=" & Server & ";database=" & ConfigurationSettings.AppSettings("Database").ToString & _
                ";Trusted_Connection=no;user id=" & ConfigurationSettings.AppSettings("User").ToString & _
                ";password=" & ConfigurationSettings.AppSettings("Password").ToString & ";Max Pool Size=500;Connection Lifetime=20"
        End If
        ' A failed Open is not rethrown. The message goes to LastError and the connection stays
        ' closed, so the caller's next command fails with its own exception.
        Try
            SQLConn.Open()
        Catch ex As Exception
            LastError = ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Builds the same kind of login string as the registry branch of ConnectionOpen from explicit
    ''' values, without the pool settings of the configuration branch.
    ''' </summary>
    Public Shared Function SQLConnectionString(ByVal Server As String, ByVal Database As String, ByVal User As String, ByVal Password As String) As String
        Return "server=" & Server & ";database=" & Database & _
            ";Trusted_Connection=no;user id=" & User & _
            ";password=" & Password
    End Function

    ''' <summary>
    ''' Reads the Sport application setting, and a missing setting throws. CompetitionData and
    ''' CompetitionTitle compare this value with "BT" and "CS" to choose ordering and title format.
    ''' </summary>
    Public Shared Function Sport() As String
        Return ConfigurationSettings.AppSettings("Sport").ToString
    End Function

    Public Shared Function sqlDate(ByVal D As DateTime, Optional ByVal German As Boolean = False) As String
        ' Day-first order is used when the SQLServer user setting is "DE" or German is True.
        ' Example: 5 Mar 2008 gives '5/3/2008', otherwise '3/5/2008', quotes included and without
        ' leading zeros.
        If CStr(My.Settings.Item("SQLServer")) = "DE" Or German Then
            Return "'" & D.Day.ToString & "/" & D.Month.ToString & "/" & D.Year.ToString & "'"
        Else
            Return "'" & D.Month.ToString & "/" & D.Day.ToString & "/" & D.Year.ToString & "'"
        End If
    End Function

    Public Shared Function sqlDateTime(ByVal D As DateTime) As String
        ' Unlike sqlDate, the day-first choice here reads the SQLServer application setting rather
        ' than My.Settings. Example: 5 Mar 2008 14:07:09 gives '5/3/2008 14:07:09' for "DE";
        ' otherwise it gives the month first, with a space before the closing quote.
        Dim SQLServer As String = ConfigurationSettings.AppSettings("SQLServer").ToString
        If SQLServer = "DE" Then
            Return "'" & D.Day.ToString & "/" & D.Month.ToString & "/" & D.Year.ToString & " " & D.ToString("HH:mm:ss") & "'"
        Else
            Return "'" & D.Month.ToString & "/" & D.Day.ToString & "/" & D.Year.ToString & " " & D.ToString("HH:mm:ss") & " '"
        End If
    End Function

    ''' <summary>
    ''' Runs one non-query statement and returns the number of rows affected. The result is 0 when
    ''' the command fails, and the message is then passed back through ErrMsg.
    ''' </summary>
    Public Shared Function ExecuteCommands(ByRef SQLConn As SqlConnection, ByVal TSQL As String, Optional ByRef ErrMsg As String = "") As Integer
        Dim i As Integer

        Dim KeepOpen As Boolean = True
        i = 0
        ' KeepOpen turns False only when no connection was passed. In that case the connection
        ' that ConnectionOpen creates below is closed again after the command, while a passed
        ' connection is opened if needed and left open.
        If SQLConn Is Nothing Then KeepOpen = False
        SportDB.ConnectionOpen(SQLConn)

        Dim SQLCmd As New SqlCommand(TSQL, SQLConn)
        Try
            ' On any error, i keeps its initial 0 and ErrMsg receives the message, so a 0 result
            ' alone does not tell failure from "no rows touched".
            i = SQLCmd.ExecuteNonQuery
        Catch ex As Exception
            ErrMsg = ex.Message
        End Try
        If Not KeepOpen Then SQLConn.Close()
        Return i

    End Function


    Public Shared Function RacemanFiles() As String
        Return Tools.GetSetting("Software\\VB and VBA Program Settings\\SYBELIO\\RACEDB\\", "FILES", "d:\raceman\")
    End Function

    ''' <summary>
    ''' Loads the lookup tables (seasons, currents, event classes, zones and types, categories,
    ''' disciplines, sports, genders, organizers, race statuses, archives and NOC) into one DataSet
    ''' on a connection of its own. It returns Nothing on any error.
    ''' </summary>
    Public Shared Function CoreData() As DataSet
'Core enthält die Tabellen die eigentlich nie geändert müssen.
'Also Saisons, Aktuelles, EventClasses, EventZones, EventTypes, Countries, Disciplines, Organisers
        Dim DS As New DataSet("CoreData")

        Dim SQLConn As New SqlConnection
        Try
            ConnectionOpen(SQLConn)

            Dim SQLDA As New SqlDataAdapter
            Dim SQLCmd As New SqlCommand
            ' One SqlCommand serves every table. SelectCommand holds a reference to it, so
            ' changing CommandText before each Fill changes what that Fill reads.
            SQLCmd.Connection = SQLConn

            SQLCmd.CommandText = "SELECT SeasonID, SEASON FROM SEASONS ORDER BY ORD"
            SQLDA.SelectCommand = SQLCmd
            SQLDA.Fill(DS, "Seasons")

            SQLCmd.CommandText = "SELECT * FROM CURRENTS"
            SQLDA.Fill(DS, "Currents")

            SQLCmd.CommandText = "SELECT * FROM EVENTCLASSES ORDER BY ORD"
            SQLDA.Fill(DS, "EventClasses")

            SQLCmd.CommandText = "SELECT * FROM EVENTZONES ORDER BY ORD"
            SQLDA.Fill(DS, "EventZones")

            SQLCmd.CommandText = "SELECT * FROM EVENTTYPES ORDER BY ORD"
            SQLDA.Fill(DS, "EventTypes")

            SQLCmd.CommandText = "SELECT * FROM CATEGORIES"
            SQLDA.Fill(DS, "Categories")

            ' Discipline 'MB' is left out of the lookup table, while DisciplineFromId still maps
            ' the code to a name.
            SQLCmd.CommandText = "SELECT * FROM DISCIPLINES WHERE DISID<>'MB'"
            SQLDA.Fill(DS, "Disciplines")

            SQLCmd.CommandText = "SELECT * FROM SPORTS"
            SQLDA.Fill(DS, "Sports")

            SQLCmd.CommandText = "SELECT * FROM GENDERS"
            SQLDA.Fill(DS, "Genders")

            SQLCmd.CommandText = "SELECT * FROM ORGANIZERS order by Organizer"
            SQLDA.Fill(DS, "Organizers")

            SQLCmd.CommandText = "SELECT * FROM RACESTATUS order by StatusId"
            SQLDA.Fill(DS, "RaceStatus")

            SQLCmd.CommandText = "SELECT * FROM ARCHIVES order by ArchivId"
            SQLDA.Fill(DS, "Archives")

            ' Fill opens a closed connection by itself and closes it again afterwards, so the NOC
            ' table still loads after this Close.
            SQLConn.Close()
            SQLCmd.CommandText = "SELECT * FROM NOC order by NOC"
            SQLDA.Fill(DS, "NOC")

            SQLConn.Close()

            Return DS

        Catch ex As Exception
            LastError = ex.Message
        End Try

        Try
            If SQLConn IsNot Nothing Then
                SQLConn.Close()
            End If
        Catch ex As Exception
        End Try

        ' Reached only after an exception, so callers get Nothing rather than a partially filled
        ' DataSet.
        Return Nothing
    End Function

    ''' <summary>
    ''' Records one change in CHANGELOG: the table name, the primary key text, the current local
    ''' time and the user name. Nothing inserted into the INSERT goes unquoted, because each text
    ''' passes through DBString.
    ''' </summary>
    Public Shared Sub ChangeLog(ByRef SQLConn As SqlClient.SqlConnection, ByVal Tabelle As String, ByVal PKey As String, ByVal UserName As String)
        Dim SB As New StringBuilder
        Dim T As New DateTime
        Dim DS As String

        Try
            T = DateTime.Now
            ' Updated is sent as text in the 'dd MMM yyyy HH:mm:ss' format with the current
            ' culture's month abbreviation, e.g. '05 Dec 2008 14:07:09', and SQL Server converts
            ' it.
            DS = T.ToString("dd MMM yyyy HH:mm:ss")

            SB.Append("INSERT CHANGELOG (Tabelle, PrimaryKey, Updated, UserName) VALUES (")
            SB.Append(DBString(If(Tabelle, "")) & ", ")
            SB.Append(DBString(If(PKey, "")) & ", ")
            SB.Append("'" & DS & "', ")
            SB.Append(DBString(If(UserName, "")) & ")")

            ' ExecuteCommands is called without ErrMsg, so its failure message is discarded. Any
            ' other exception is swallowed by the empty Catch, and the caller gets no sign of
            ' failure.
            ExecuteCommands(SQLConn, SB.ToString)

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Returns the first day of a four-character season id whose first two digits are the season's
    ''' first year. Winter seasons start on 1 September, and other seasons start on 1 July.
    ''' </summary>
    Public Shared Function FirstDayOfSeason(ByVal SeasonId As String, Optional ByVal WinterSeason As Boolean = True) As Date
        If SeasonId.Length = 4 Then
            If WinterSeason Then
                ' A first character of 0, 1 or 2 puts the year in the 2000s, and anything else in
                ' the 1900s. Example: "0203" gives 1 Sep 2002 and "9899" gives 1 Sep 1998.
                If SeasonId.Substring(0, 1) = "0" Or SeasonId.Substring(0, 1) = "1" Or SeasonId.Substring(0, 1) = "2" Then
                    Dim iYear As Integer = 2000
                    Try
                        iYear += CInt(SeasonId.Substring(0, 2))
                    Catch ex As Exception
                        If SeasonId.Substring(0, 2) = "01" Then iYear += 1
                        If SeasonId.Substring(0, 2) = "02" Then iYear += 2
                        If SeasonId.Substring(0, 2) = "03" Then iYear += 3
                        If SeasonId.Substring(0, 2) = "04" Then iYear += 4
                        If SeasonId.Substring(0, 2) = "05" Then iYear += 5
                        If SeasonId.Substring(0, 2) = "06" Then iYear += 6
                        If SeasonId.Substring(0, 2) = "07" Then iYear += 7
                        If SeasonId.Substring(0, 2) = "08" Then iYear += 8
                    End Try
                    Return New Date(iYear, 9, 1)
                Else
                    Return New Date(1900 + CInt(SeasonId.Substring(0, 2)), 9, 1)
                End If
            Else
                ' For a non-winter season the same century rule applies, starting on 1 July:
                ' "0203" gives 1 Jul 2002.
                If SeasonId.Substring(0, 1) = "0" Or SeasonId.Substring(0, 1) = "1" Or SeasonId.Substring(0, 1) = "2" Then
                    Return New Date(2000 + CInt(SeasonId.Substring(0, 2)), 7, 1)
                Else
                    Return New Date(1900 + CInt(SeasonId.Substring(0, 2)), 7, 1)
                End If
            End If
        Else
            ' Any id that is not exactly four characters long yields the current date and time
            ' instead of an error. Schedule's "S" period then spans one year from now.
            Return Date.Now
        End If
    End Function

    ''' <summary>
    ''' The end year is one after the first two digits and is not read from the last two. Example:
    ''' "0203" ends on 15 Apr 2003 in winter and on 30 Jun 2003 otherwise, and "9899" ends on 15 Apr
    ''' 1999.
    ''' </summary>
    Public Shared Function LastDayOfSeason(ByVal SeasonId As String, Optional ByVal WinterSeason As Boolean = True) As Date
        If SeasonId.Length = 4 Then
            If WinterSeason Then
                If SeasonId.Substring(0, 1) = "0" Or SeasonId.Substring(0, 1) = "1" Or SeasonId.Substring(0, 1) = "2" Then
                    Return New Date(2001 + CInt(SeasonId.Substring(0, 2)), 4, 15)
                Else
                    Return New Date(1901 + CInt(SeasonId.Substring(0, 2)), 4, 15)
                End If
            Else
                If SeasonId.Substring(0, 1) = "0" Or SeasonId.Substring(0, 1) = "1" Or SeasonId.Substring(0, 1) = "2" Then
                    Return New Date(2001 + CInt(SeasonId.Substring(0, 2)), 6, 30)
                Else
                    Return New Date(1901 + CInt(SeasonId.Substring(0, 2)), 6, 30)
                End If
            End If
        Else
            Return Date.Now
        End If
    End Function

    ''' <summary>
    ''' Falls back to the season's first day when the event has no STARTDATE. The season id is taken
    ''' from characters 3 to 6 of the event id, the same positions EventFromId skips. An unknown
    ''' event id leaves no row, and Rows(0) throws.
    ''' </summary>
    Public Shared Function FirstDayOfEvent(ByVal EventId As String) As Date
        Dim DS As DataSet = SportDB.EventData(EventId)
        If DS.Tables("EventData").Rows(0).Item("STARTDATE") Is DBNull.Value Then
            Return FirstDayOfSeason(EventId.Substring(2, 4))
        Else
            Return CDate(DS.Tables("EventData").Rows(0).Item("STARTDATE"))
        End If
    End Function

    ''' <summary>
    ''' Turns a period code into a from/to range and delegates to the date-range overload. The first
    ''' character picks the kind, and "S" and "U" read the rest as a season id or a year. A failed
    ''' calculation is logged in LastError, and the overload still runs with any unset date at
    ''' DateTime.MinValue.
    ''' </summary>
    Public Shared Function Schedule(ByVal Period As String, ByVal Filter As String, Optional ByRef UseThisConnection As SqlClient.SqlConnection = Nothing) As DataSet
        ' Period: W=Woche, P=Periode (wie Woche, jedoch um einen Tag verschoben), S=Season, U=Year
        ' Filter: CI,CS,CJ,CY=CiviS,CS,CJ,CY=Biathlon, WRL,CEU,CAS,CNA,CSA=Worldrangliste, BT,CC,SB=Biathlon,Crosscountry,Snowboard, 
        Dim Dstart As DateTime
        Dim Dend As DateTime
        Dim T As DateTime = Now
        Dim YearTo As Integer

        Dim CalcS As String
        Dim CalcT As TimeSpan
        Dim CalcT2 As TimeSpan

        LastError = ""
        Try

            ' An empty Period throws here and lands in the Catch below.
            Select Case Period.Substring(0, 1).ToUpper
                Case "W"
                    ' DayOfWeek.GetHashCode is the enum's integer value, Sunday 0 to Saturday 6,
                    ' so the subtraction goes back to Monday, and Sunday is handled apart as six
                    ' days back. Removing the time of day leaves midnight plus T's milliseconds.
                    ' Example: Wed 10 Dec 2008 14:30:15 gives Mon 8 Dec 00:00:00 to Sun 14 Dec
                    ' 23:59:59.
                    If T.DayOfWeek = DayOfWeek.Sunday Then
                        CalcT = New TimeSpan(6, T.Hour, T.Minute, T.Second)
                    Else
                        CalcT = New TimeSpan(T.DayOfWeek.GetHashCode - 1, T.Hour, T.Minute, T.Second)
                    End If
                    CalcT2 = New TimeSpan(6, 23, 59, 59)
                    Dstart = T.Subtract(CalcT)
                    Dend = Dstart.Add(CalcT2)
                Case "P"
                    ' Starts on the same Monday as "W" but adds 25 days 23:59:59, a 26-day window.
                    ' Example: from Wed 10 Dec 2008 it runs from Mon 8 Dec to Fri 2 Jan 2009
                    ' 23:59:59.
                    If T.DayOfWeek = DayOfWeek.Sunday Then
                        CalcT = New TimeSpan(6, T.Hour, T.Minute, T.Second)
                    Else
                        CalcT = New TimeSpan(T.DayOfWeek.GetHashCode - 1, T.Hour, T.Minute, T.Second)
                    End If
                    Dstart = T.Subtract(CalcT)
                    CalcT2 = New TimeSpan(25, 23, 59, 59)
                    Dend = Dstart.Add(CalcT2)
                Case "S"
                    ' "S0203" starts on 1 Sep 2002 and ends a year later at 31 Aug 2003
                    ' 23:59:59, leap day or not.
                    CalcS = Period.Substring(1)
                    Dstart = FirstDayOfSeason(CalcS)
                    Dend = Dstart.AddYears(1).AddSeconds(-1)
                Case "U"
                    ' The year is read from characters 2 to 5: "U2008" gives 1 Jan 2008 to 31 Dec
                    ' 2008 23:59:59. A non-numeric year falls back to the current year, and a code
                    ' shorter than five characters throws in Substring and reaches the outer
                    ' Catch.
                    CalcS = Period.Substring(1, 4)
                    Try
                        YearTo = CInt(CalcS)
                    Catch ex As Exception
                        YearTo = T.Year
                    End Try
                    Dstart = New Date(YearTo, 1, 1)
                    Dend = Dstart.AddYears(1).AddSeconds(-1)

                Case Else
                    ' Any other code covers today. Subtracting the time of day less one second
                    ' lands on 00:00:01, and 23 hours are added; for example 14:30:15 gives
                    ' 00:00:01 to 23:00:01. When the seconds are 0, TimeSpan normalizes the -1 and
                    ' the result is the same.
                    CalcT = New TimeSpan(0, T.Hour, T.Minute, T.Second - 1)
                    CalcT2 = New TimeSpan(0, 23, 0, 0)
                    Dstart = T.Subtract(CalcT)

                    Dend = Dstart.Add(CalcT2)
            End Select
        Catch ex As Exception
            LastError = "Schedule Error:" & ex.Message
        End Try

        Return Schedule(Dstart, Dend, Filter, UseThisConnection)

    End Function

    ''' <summary>
    ''' Lists races of visible events between FromDate and ToDate, optionally narrowed by Filter and
    ''' ordered by event start and race start. A passed connection must be open and stays open,
    ''' while one created here is closed. On failure LastError is set and the returned DataSet has
    ''' no Schedule table.
    ''' </summary>
    Public Shared Function Schedule(ByVal FromDate As DateTime, ByVal ToDate As DateTime, ByVal Filter As String, Optional ByRef UseThisConnection As SqlClient.SqlConnection = Nothing) As DataSet
        Dim DS As DataSet
        Dim SQLConn As SqlConnection
        Dim SB As StringBuilder
        Dim icount As Integer

        If UseThisConnection Is Nothing Then
            SQLConn = New SqlConnection
            SportDB.ConnectionOpen(SQLConn)
        Else
            SQLConn = UseThisConnection
        End If

        DS = New DataSet

        SB = New StringBuilder

        SB.Append("SELECT dbo.Events.eventID, dbo.races.disID, dbo.races.runNr, dbo.races.resId, ORG1.Organizer AS org1, ORG1.NOC AS orgnoc1, ORG2.Organizer AS org2, ORG2.NOC AS orgnoc2, ")
        SB.Append("dbo.Events.sportID, dbo.Events.SeasonID, dbo.Events.EventClassID, ")
        SB.Append("dbo.Events.EventZoneID, dbo.Events.EventTypeID, dbo.Events.EventNr, ")
        SB.Append("dbo.Events.Venue, dbo.Events.startdate, dbo.Events.enddate, ")
        SB.Append("dbo.races.RaceID, dbo.races.catID, dbo.races.styleID, ")
        SB.Append("dbo.races.startTime, dbo.races.Facility, dbo.races.km, ")
        SB.Append("dbo.races.statusID, categories.category, disciplines.discipline ")
        SB.Append("FROM dbo.Events LEFT OUTER JOIN dbo.races ON dbo.Events.eventID = dbo.races.eventID LEFT OUTER JOIN dbo.organizers ORG1 ON dbo.Events.organizerID = ORG1.organizerID LEFT OUTER JOIN dbo.organizers ORG2 ON dbo.Events.SubOrganizerID = ORG2.organizerID LEFT OUTER JOIN CATEGORIES ON RACES.CATID=CATEGORIES.CATID LEFT OUTER JOIN DISCIPLINES ON RACES.DISID=DISCIPLINES.DISID ")

        ' Equal day and month (the year is not compared) means a single-day request, which is
        ' matched against race start times. Any other range matches events whose start or end
        ' falls inside it, or that span it completely. Example: Mon 8 Dec to Sun 14 Dec also
        ' returns an event running from 5 to 20 Dec.
        If (FromDate.Day = ToDate.Day) And (FromDate.Month = ToDate.Month) Then
            ' RACES.HIDDEN is tested in the WHERE clause, so events without any race rows get NULL
            ' there and drop out despite the LEFT OUTER JOIN.
            SB.Append("WHERE EVENTS.HIDDEN=0 AND RACES.HIDDEN=0 AND DBO.RACES.STARTTIME>=@FromDate and DBO.RACES.STARTTIME<=@TODATE ")

        Else
            SB.Append("WHERE EVENTS.HIDDEN=0 AND RACES.HIDDEN=0 AND (((dbo.Events.startdate >= @FromDate) AND (dbo.Events.startdate <= @ToDate)) or ")
            SB.Append("((dbo.Events.enddate >= @FromDate) AND (dbo.Events.enddate <= @ToDate)) or ")
            SB.Append("(dbo.Events.startdate<= @FromDate AND dbo.Events.endDate >= @Todate)) ")
        End If

        ' Filter codes are found as substrings anywhere in Filter. Each group below ORs its
        ' matches inside one parenthesis that is ANDed to the query. Example: "BTCJ" adds AND
        ' (sportid='BT' ) AND (eventclassid='J' ).
        If Filter <> "" Then
            icount = 0
            If Filter.IndexOf("BT") >= 0 Then
                If icount = 0 Then
                    SB.Append("AND (sportid='BT' ")
                Else
                    SB.Append("OR sportid='BT' ")
                End If
                icount = icount + 1
            End If
            If Filter.IndexOf("AB") >= 0 Then
                If icount = 0 Then
                    SB.Append("AND (sportid='AB' ")
                Else
                    SB.Append("OR sportid='AB' ")
                End If
                icount = icount + 1
            End If
            If Filter.IndexOf("SB") >= 0 Then
                If icount = 0 Then
                    SB.Append("AND (sportid='SB' ")
                Else
                    SB.Append("OR sportid='SB' ")
                End If
                icount = icount + 1
            End If
            ' CC and NC both add the pair CC or NC, so either code selects both sports. When both
            ' occur, the pair is simply written twice.
            If Filter.IndexOf("CC") >= 0 Then
                If icount = 0 Then
                    SB.Append("AND (sportid='CC' OR SPORTID='NC' ")
                Else
                    SB.Append("OR sportid='CC' OR SPORTID='NC' ")
                End If
                icount = icount + 1
            End If
            If Filter.IndexOf("NC") >= 0 Then
                If icount = 0 Then
                    SB.Append("AND (sportid='CC' OR SPORTID='NC' ")
                Else
                    SB.Append("OR sportid='CC' OR SPORTID='NC' ")
                End If
                icount = icount + 1
            End If
            ' CS at position 0 means the sport CS, while CS found later means event class S in the
            ' next group. Example: "CSCJ" gives sportid='CS' and eventclassid='J', without class
            ' S.
            If Filter.IndexOf("CS") = 0 Then
                If icount = 0 Then
                    SB.Append("AND (sportid='CS' ")
                Else
                    SB.Append("OR sportid='CS' ")
                End If
                icount = icount + 1
            End If
            If icount > 0 Then SB.Append(") ")

            icount = 0
            ' The class codes count only when IndexOf is above 0, so a Filter that begins with CJ
            ' or CY adds no class condition for that code.
            If Filter.IndexOf("CS") > 0 Then
                If icount = 0 Then
                    SB.Append("AND (eventclassid='S' ")
                Else
                    SB.Append("OR eventclassid='S' ")
                End If
                icount = icount + 1
            End If
            If Filter.IndexOf("CJ") > 0 Then
                If icount = 0 Then
                    SB.Append("AND (eventclassid='J' ")
                Else
                    SB.Append("OR eventclassid='J' ")
                End If
                icount = icount + 1
            End If
            If Filter.IndexOf("CY") > 0 Then
                If icount = 0 Then
                    SB.Append("AND (eventclassid='Y' ")
                Else
                    SB.Append("OR eventclassid='Y' ")
                End If
                icount = icount + 1
            End If
            If icount > 0 Then SB.Append(") ")

            icount = 0
            ' Zone codes match anywhere in Filter. For example, "BTWRL" adds AND
            ' (eventzoneid='WRL' ) after the sport group.
            If Filter.IndexOf("WRL") >= 0 Then
                If icount = 0 Then
                    SB.Append("AND (eventzoneid='WRL' ")
                Else
                    SB.Append("OR eventzoneid='WRL' ")
                End If
                icount = icount + 1
            End If
            If Filter.IndexOf("CEU") >= 0 Then
                If icount = 0 Then
                    SB.Append("AND (eventzoneid='CEU' ")
                Else
                    SB.Append("OR eventzoneid='CEU' ")
                End If
                icount = icount + 1
            End If
            If Filter.IndexOf("CAS") >= 0 Then
                If icount = 0 Then
                    SB.Append("AND (eventzoneid='CAS' ")
                Else
                    SB.Append("OR eventzoneid='CAS' ")
                End If
                icount = icount + 1
            End If
            If Filter.IndexOf("CNA") >= 0 Then
                If icount = 0 Then
                    SB.Append("AND (eventzoneid='CNA' ")
                Else
                    SB.Append("OR eventzoneid='CNA' ")
                End If
                icount = icount + 1
            End If
            If Filter.IndexOf("CSA") >= 0 Then
                If icount = 0 Then
                    SB.Append("AND (eventzoneid='CSA' ")
                Else
                    SB.Append("OR eventzoneid='CSA' ")
                End If
                icount = icount + 1
            End If
            If icount > 0 Then SB.Append(") ")

        End If

        SB.Append("ORDER BY dbo.Events.startdate, dbo.races.startTime")

        Try
            Dim SDA As New SqlDataAdapter(SB.ToString, SQLConn)
            ' The range is passed as typed DateTime parameters, so no day/month text format is
            ' involved here, unlike sqlDate.
            SDA.SelectCommand.Parameters.Add(New SqlParameter("@FromDate", SqlDbType.DateTime))
            SDA.SelectCommand.Parameters.Add(New SqlParameter("@ToDate", SqlDbType.DateTime))

            SDA.SelectCommand.Parameters("@FromDate").Value = FromDate
            SDA.SelectCommand.Parameters("@ToDate").Value = ToDate

            SDA.Fill(DS, "Schedule")
        Catch ex As Exception
            LastError = "Schedule From Dates: Fromdate:" & FromDate.ToLongDateString & ", ToDate:" & ToDate.ToLongDateString & " " & ex.Message
        End Try

        Try
            If UseThisConnection Is Nothing Then SQLConn.Close()
        Catch ex As Exception
        End Try


        Return DS

    End Function

    ''' <summary>
    ''' Loads all races of one event, shaped like the date-range overload. The caller's connection
    ''' stays open; one created here is closed again.
    ''' </summary>
    Public Shared Function Schedule(ByVal EventID As String, Optional ByRef UseThisConnection As SqlClient.SqlConnection = Nothing) As DataSet
        Dim DS As DataSet
        Dim SQLConn As SqlConnection
        Dim SB As StringBuilder

        If UseThisConnection Is Nothing Then
            SQLConn = New SqlConnection
            SportDB.ConnectionOpen(SQLConn)
        Else
            SQLConn = UseThisConnection
        End If

        DS = New DataSet

        SB = New StringBuilder

        SB.Append("SELECT dbo.Events.eventID, dbo.races.disID, dbo.races.runNr, dbo.races.resID, ORG1.Organizer AS org1, ORG1.NOC AS orgnoc1, ORG2.Organizer AS org2, ORG2.NOC AS orgnoc2, ")
        SB.Append("dbo.Events.sportID, dbo.Events.SeasonID, dbo.Events.EventClassID, ")
        SB.Append("dbo.Events.EventZoneID, dbo.Events.EventTypeID, dbo.Events.EventNr, ")
        SB.Append("dbo.Events.Venue, dbo.Events.startdate, dbo.Events.enddate, ")
        SB.Append("dbo.races.RaceID, dbo.races.catID, dbo.races.styleID, ")
        SB.Append("dbo.races.startTime, dbo.races.Facility, dbo.races.km, ")
        SB.Append("dbo.races.statusID, categories.category, disciplines.discipline ")
        SB.Append("FROM dbo.Events LEFT OUTER JOIN dbo.races ON dbo.Events.eventID = dbo.races.eventID LEFT OUTER JOIN dbo.organizers ORG1 ON dbo.Events.organizerID = ORG1.organizerID LEFT OUTER JOIN dbo.organizers ORG2 ON dbo.Events.SubOrganizerID = ORG2.organizerID LEFT OUTER JOIN CATEGORIES ON RACES.CATID=CATEGORIES.CATID LEFT OUTER JOIN DISCIPLINES ON RACES.DISID=DISCIPLINES.DISID ")

        ' Only the event id filters here. Unlike the date-range overload, hidden events and races
        ' are not excluded.
        SB.Append("WHERE dbo.events.EVENTID=@EventID ")

        SB.Append("ORDER BY dbo.Events.startdate, dbo.races.startTime")

        Try
            Dim SDA As New SqlDataAdapter(SB.ToString, SQLConn)
            SDA.SelectCommand.Parameters.AddWithValue("@EventID", If(EventID, ""))
            SDA.Fill(DS, "Schedule")
        Catch ex As Exception
            LastError = ex.Message
        Finally
            If UseThisConnection Is Nothing Then SQLConn.Close()
        End Try

        Return DS

    End Function

    ''' <summary>
    ''' Formats an event's date span in English month abbreviations, as used for headings. Any
    ''' formatting error gives an empty string.
    ''' </summary>
    Public Shared Function EventPeriod(ByVal FromDate As Date, ByVal ToDate As Date) As String
        Dim SB As New StringBuilder
        Dim C As New CultureInfo("en-US")

        Try
            ' Only the months are compared, so a range within one month shows the start day alone:
            ' 5 to 12 Dec 2008 gives "5 - 12 Dec 2008". Across months the start gets its month,
            ' e.g. "28 Nov - 3 Dec 2008", and across years its year too, e.g. "28 Dec 2008 - 4 Jan
            ' 2009".
            If FromDate.Month = ToDate.Month Then
                ' A two-character format such as "d " is a custom format, so it prints the day
                ' number rather than the short date pattern.
                SB.Append(FromDate.ToString("d "))
            Else
                SB.Append(FromDate.ToString("d MMM ", C))
                If FromDate.Year <> ToDate.Year Then
                    SB.Append(FromDate.ToString("yyyy "))
                End If
            End If

            SB.Append(ToDate.ToString("- d MMM ", C))
            SB.Append(ToDate.ToString("yyyy"))
        Catch ex As Exception
            SB.Length = 0
        End Try

        Return SB.ToString
    End Function

    ''' <summary>
    ''' Formats a race start with an English weekday and month. Only hour 0 counts as no time: 6 Dec
    ''' 2008 10:15 gives "Sat 6 Dec 10:15", while 00:00 and 00:30 both give "Sat 6 Dec".
    ''' </summary>
    Public Shared Function RaceStartTime(ByVal StartDate As Date) As String
        Dim SB As New StringBuilder
        Dim C As New CultureInfo("en-US")

        If StartDate.Hour > 0 Then
            SB.Append(StartDate.ToString("ddd d MMM HH:mm", C))
        Else
            SB.Append(StartDate.ToString("ddd d MMM", C))
        End If

        Return SB.ToString
    End Function

    ''' <summary>
    ''' Formats the organizer pair from a Schedule, EventData or CompetitionData row. It gives "org1
    ''' (noc1)" without a second organizer, otherwise "org1/org2 (noc1/noc2)", reduced to one NOC
    ''' when both codes are equal.
    ''' </summary>
    Public Shared Function Organizer(ByRef dr As DataRow) As String
        Dim SB As New StringBuilder
        Dim S As String
        Dim T As String
        If dr("org2") Is DBNull.Value Then
            SB.Append(dr("org1"))
            SB.Append(" (")
            SB.Append(dr("orgnoc1"))
            SB.Append(")")
        Else
            SB.Append(dr("org1"))
            SB.Append("/")
            SB.Append(dr("org2"))
            SB.Append(" (")
            ' Is compares object references and so catches only the identical object. Equal NOC
            ' texts held in different objects are caught by the string comparison below.
            If dr("orgnoc1") Is dr("orgnoc2") Then
                SB.Append(dr("orgnoc1"))
            Else
                S = CStr(dr("orgnoc1"))
                T = CStr(dr("orgnoc2"))
                If S <> T Then
                    SB.Append(dr("orgnoc1"))
                    SB.Append("/")
                    SB.Append(dr("orgnoc2"))
                Else
                    SB.Append(S)
                End If
            End If
            SB.Append(")")
        End If
        Return SB.ToString
    End Function

    ''' <summary>
    ''' Produces "Category km km Discipline", leaving out the distance when km is NULL. The Try
    ''' keeps a missing km column from failing the title, but Category and Discipline must be
    ''' non-NULL because CStr of DBNull throws.
    ''' </summary>
    Public Shared Function RaceTitle(ByRef dr As DataRow) As String
        Dim SB As New StringBuilder

        SB.Append(CStr(dr("Category")) & " ")
        Try
            If dr("km") IsNot DBNull.Value Then
                SB.Append(CStr(dr("km")) & " km ")
            End If
        Catch ex As Exception
        End Try
        SB.Append(CStr(dr("Discipline")))

        Return SB.ToString
    End Function

    Public Shared Function RaceStatusText(ByVal StatusID As Integer) As String
        ' Delayed (5) and any unknown value fall to Case Else and give an empty string. InProgress
        ' and Delayed_In_Progress share one text.
        Select Case StatusID

            Case Sybelio.SportDB.RaceDBStatus.Canceled
                Return "Canceled"
            Case Sybelio.SportDB.RaceDBStatus.ComingUp
                Return "Coming Up"
            Case Sybelio.SportDB.RaceDBStatus.Entered
                Return "Entrys done"
            Case Sybelio.SportDB.RaceDBStatus.Scheduled
                Return "Scheduled"
            Case Sybelio.SportDB.RaceDBStatus.StartListOK
                Return "Start List"
            Case Sybelio.SportDB.RaceDBStatus.Completed
                Return "Completed"
            Case Sybelio.SportDB.RaceDBStatus.InProgress, Sybelio.SportDB.RaceDBStatus.Delayed_In_Progress
                Return "In Progress"
            Case Sybelio.SportDB.RaceDBStatus.Final
                Return "Final"
            Case Sybelio.SportDB.RaceDBStatus.Revised
                Return "Revised"
            Case Sybelio.SportDB.RaceDBStatus.Postponed
                Return "Postponed"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Lists cup ids and names for a season. The sport and zone conditions are added only when
    ''' those arguments are non-empty, each with its own parameter. On error it returns Nothing and
    ''' sets LastError.
    ''' </summary>
    Public Shared Function CupList(ByVal SeasonID As String, ByVal SportID As String, ByVal EventZoneID As String, Optional ByRef SQLConn As SqlClient.SqlConnection = Nothing) As DataSet
        Dim SB As New StringBuilder
        Dim KeepOpen As Boolean = False
        Dim DS As New DataSet("CupList")

        Try
            ' KeepOpen marks a connection that ConnectionOpen creates here, and the Finally closes
            ' only that one. The closed object is still handed back through the ByRef parameter.
            If SQLConn Is Nothing Then KeepOpen = True

            ConnectionOpen(SQLConn)

            Dim DA As New SqlDataAdapter
            Dim SQLCmd As New SqlCommand

            SQLCmd.Connection = SQLConn
            SB.Append("SELECT Cupid, CupName From Cups WHERE SEASONID=@SeasonID ")
            ' In Visual Basic, Nothing compares equal to "" here, so a Nothing SportID or
            ' EventZoneID leaves its condition out just like an empty one.
            If SportID <> "" Then SB.Append("AND SPORTID=@SportID ")
            If EventZoneID <> "" Then SB.Append("AND EVENTZONEID=@EventZoneID ")

            SQLCmd.CommandText = SB.ToString
            SQLCmd.Parameters.AddWithValue("@SeasonID", If(SeasonID, ""))
            If SportID <> "" Then SQLCmd.Parameters.AddWithValue("@SportID", SportID)
            If EventZoneID <> "" Then SQLCmd.Parameters.AddWithValue("@EventZoneID", EventZoneID)

            DA.SelectCommand = SQLCmd
            DA.Fill(DS, "CupList")

            Return DS
        Catch ex As Exception
            LastError = ex.Message
        Finally
            If KeepOpen AndAlso SQLConn IsNot Nothing Then SQLConn.Close()
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Loads a cup's standings and its races, and adds a one-row CupTitles table with MainTitle,
    ''' SubTitle and Title3. Only a connection created here is closed. Errors while building the
    ''' titles are logged and the standings are still returned.
    ''' </summary>
    Public Shared Function CupResult(ByVal CupId As String, ByRef UseConnection As SqlConnection) As DataSet

        Dim CupDB As New DataSet("CupResult")
        Dim SQLCmd As SqlClient.SqlCommand
        Dim DA As SqlClient.SqlDataAdapter
        Dim KeepOpen As Boolean
        Dim DT As System.Data.DataTable

        Try
            If UseConnection Is Nothing Then KeepOpen = True
            ConnectionOpen(UseConnection)

            Dim i As Integer
            Dim iFinalized As Integer
            Dim iFinalizing As Integer
            Dim iCount As Integer

            DA = New SqlDataAdapter
            SQLCmd = New SqlCommand

            SQLCmd.Connection = UseConnection
            ' Standings come first, ordered by rnkidx, with each athlete's columns joined by
            ' ibuid.
            SQLCmd.CommandText = "SELECT cupresults.*, athletes.* from cupresults left outer join athletes on cupresults.ibuid=athletes.ibuid where cupid=@CupId order by rnkidx"
            SQLCmd.Parameters.AddWithValue("@CupId", If(CupId, ""))
            DA.SelectCommand = SQLCmd
            DA.Fill(CupDB, "CupResult")

            Try
                ' Every CupRaces row carries the cup's columns, so row 0 supplies resID and
                ' CupName for the title. A cup with no races makes Rows(0) throw; the inner Catch
                ' logs it, and the DataSet comes back without CupTitles.
                Dim SqlCountRaces As New SqlCommand("SELECT CUPRACES.*, CUPS.*, RACES.STATUSID FROM CUPRACES LEFT OUTER JOIN CUPS ON CUPRACES.CUPID=CUPS.CUPID LEFT OUTER JOIN RACES ON CUPRACES.RACEID=RACES.RACEID WHERE CUPRACES.CUPID=@CupId ORDER BY ORDNR", UseConnection)
                SqlCountRaces.Parameters.AddWithValue("@CupId", If(CupId, ""))
                DA = New SqlDataAdapter(SqlCountRaces)
                DA.Fill(CupDB, "CupRaces")

                DT = New System.Data.DataTable("CupTitles")

                ' These three strings become the single CupTitles row. The first two default to a
                ' single space and the third to an empty string.
                Dim CupTitles(2) As String

                CupTitles(0) = " "
                CupTitles(1) = " "
                CupTitles(2) = ""

                If Not CupDB.Tables("CupRaces").Rows(0).Item("resID") Is DBNull.Value AndAlso CStr(CupDB.Tables("CupRaces").Rows(0).Item("resID")) <> "" Then
                    ' The Integer language argument selects the stored-procedure overload of
                    ' resString.
                    CupTitles(0) = SportDB.resString(CStr(CupDB.Tables("CupRaces").Rows(0).Item("resID")), 1, False, UseConnection)
                Else
                    'Wenn kein Eintrag steht, dann wird nur der Name des Wettbewerbs ausgegeben und nicht automatisch "Disciplin Cup ..." zusammengestellt. 
                    'Falls ein "_" vorangestellt ist, dann wird der "_" entfernt, und ebenfalls nichts automatisch zusammengestellt
                    CupTitles(0) = CStr(CupDB.Tables("CupRaces").Rows(0).Item("CupName"))
                End If
                ' An empty title makes Chars(0) throw into the inner Catch, so no CupTitles table
                ' is added.
                If (CupTitles(0).Chars(0) = "_") Then
                    CupTitles(0) = CupTitles(0).Substring(1)
                End If

                ' Race counting runs only for cup ids that begin with "BT". Other cups get an
                ' empty subtitle.
                If CupId.IndexOf("BT") = 0 Then
                    iFinalized = 0
                    iFinalizing = 0
                    iCount = CupDB.Tables("CupRaces").Rows.Count

                    For i = 1 To CupDB.Tables("CupRaces").Rows.Count
                        Try
                            ' Canceled, Final and Revised count as done, while Completed and
                            ' InProgress count as done but provisional. Other statuses, and NULL
                            ' ones whose CInt throws into the empty Catch, count as not done.
                            ' Example: 10 races with 7 final and 1 in progress give "Provisional
                            ' Standings after 8 of 10 competitions", and 10 final give "Final
                            ' Result after 10 competitions".
                            Select Case CInt(CupDB.Tables("CupRaces").Rows(i - 1).Item("statusID"))
                                Case SportDB.RaceDBStatus.Canceled, SportDB.RaceDBStatus.Final, SportDB.RaceDBStatus.Revised
                                    iFinalized = iFinalized + 1
                                Case SportDB.RaceDBStatus.Completed, SportDB.RaceDBStatus.InProgress
                                    iFinalized = iFinalized + 1
                                    iFinalizing += 1
                            End Select
                        Catch ex As Exception
                        End Try
                    Next
                    If iFinalized = iCount Then
                        If iFinalizing = 0 Then
                            CupTitles(1) = "Final Result after " & iCount.ToString & " competitions"
                        Else
                            CupTitles(1) = "Provisional Final Standings after " & iCount.ToString & " competitions"
                        End If
                    Else
                        If iFinalizing = 0 Then
                            CupTitles(1) = "Standings after " & iFinalized.ToString & " of " & iCount.ToString & " competitions"
                        Else
                            CupTitles(1) = "Provisional Standings after " & iFinalized.ToString & " of " & iCount.ToString & " competitions"
                        End If
                    End If
                Else
                    CupTitles(1) = ""
                End If

                DT.Columns.Add("MainTitle")
                DT.Columns.Add("SubTitle")
                DT.Columns.Add("Title3")

                ' LoadDataRow with True adds the row already accepted, as an unchanged row.
                DT.LoadDataRow(CupTitles, True)
                CupDB.Tables.Add(DT)
            Catch ex As Exception
                LastError = ex.Message

            End Try
            ' Only a connection created here is closed, and a passed one stays open.
            If KeepOpen Then UseConnection.Close()

            Return CupDB
        Catch ex As Exception
            LastError = ex.Message
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Expands a four-character season id into years, choosing 19xx for a leading 8 or 9 and 20xx
    ''' otherwise, separately for each half. Example: "9900" gives "1999/2000" in the long form and
    ''' "1999/00" in the short form, and "0203" gives "2002/2003" and "2002/03".
    ''' </summary>
    Public Shared Function FormatSeason(ByVal SeasonID As String, ByVal LongVersion As Boolean) As String
        Dim sSeason As String = SeasonID.Substring(0, 2)
        Dim sYear As String = SeasonID.Substring(2, 2)

        If sSeason(0) = "8" Or sSeason(0) = "9" Then
            sSeason = "19" + sSeason
        Else
            sSeason = "20" + sSeason
        End If

        If sYear(0) = "8" Or sYear(0) = "9" Then
            sYear = "19" + sYear
        Else
            sYear = "20" + sYear
        End If

        If LongVersion = True Then
            Return sSeason & "/" & sYear
        Else
            Return sSeason & "/" & sYear.Substring(2, 2)
        End If
    End Function

    ''' <summary>
    ''' Reads a resource text through the stored procedure sp_res1, whose output parameters return
    ''' the long text (up to 200 characters) and the short text (up to 50). When no connection is
    ''' passed, a new one is opened and handed back through UseConnection for the caller to close,
    ''' as CompetitionTitle does.
    ''' </summary>
    Public Shared Function resString(ByVal resID As String, ByVal LangNr As Integer, ByVal ShortVersion As Boolean, ByRef UseConnection As SqlConnection) As String
        Dim SQLCmd As SqlClient.SqlCommand
        Dim Text As SqlParameter
        Dim ShortText As SqlParameter
        Dim RetVal As String

        Try
            If UseConnection Is Nothing Then
                ConnectionOpen(UseConnection)
            End If


            SQLCmd = New SqlClient.SqlCommand("sp_res1", UseConnection)
            SQLCmd.CommandType = CommandType.StoredProcedure

            Dim Param As SqlClient.SqlParameter

            Param = SQLCmd.Parameters.Add("@resID", SqlDbType.VarChar, 16)
            Param.Value = resID
            Text = SQLCmd.Parameters.Add("@text", SqlDbType.NVarChar, 200)
            ShortText = SQLCmd.Parameters.Add("@short", SqlDbType.NVarChar, 50)

            Text.Direction = ParameterDirection.Output
            ShortText.Direction = ParameterDirection.Output
            SQLCmd.ExecuteNonQuery()

            ' A NULL output makes CStr throw, so a missing text returns an empty string with the
            ' message in LastError.
            If ShortVersion Then
                RetVal = CStr(ShortText.Value)
            Else
                RetVal = CStr(Text.Value)
            End If

        Catch ex As Exception
            LastError = ex.Message
            RetVal = ""
        End Try

        Return RetVal

    End Function

    ''' <summary>
    ''' Looks up RESOURCES by resource id and language id. When the short text is requested but is
    ''' empty or NULL, the long text is returned instead. No matching row or any error gives an
    ''' empty string, and a connection created here comes back through UseConnection.
    ''' </summary>
    Public Shared Function resString(ByVal resID As String, ByVal LangId As String, ByVal ShortVersion As Boolean, ByRef UseConnection As SqlConnection) As String
        Dim SQLCmd As SqlClient.SqlCommand
        Dim RetVal As String = ""

        Try
            If UseConnection Is Nothing Then
                ConnectionOpen(UseConnection)
            End If


            SQLCmd = New SqlClient.SqlCommand("SELECT * FROM RESOURCES WHERE RESID=@resID AND LANID=@LangId", UseConnection)
            SQLCmd.Parameters.AddWithValue("@resID", If(resID, ""))
            SQLCmd.Parameters.AddWithValue("@LangId", If(LangId, ""))
            Dim RDR As SqlClient.SqlDataReader = SQLCmd.ExecuteReader
            If RDR.Read Then
                If ShortVersion Then
                    If SportDB.DBField(RDR, "ShortText") = "" Then
                        RetVal = SportDB.DBField(RDR, "Text")
                    Else
                        RetVal = SportDB.DBField(RDR, "ShortText")
                    End If
                Else
                    RetVal = SportDB.DBField(RDR, "Text")
                End If
            End If
            RDR.Close()

            Return RetVal

        Catch ex As Exception
            LastError = ex.Message
            RetVal = ""
        End Try

        Return RetVal

    End Function

    ''' <summary>
    ''' Gathers one event into a DataSet with tables for the event with its organizer names,
    ''' Organizer, SubOrganizer, Races, NOCEntries, Medals, Birthdays, the oldest and youngest man
    ''' and woman, and Officials. It opens and closes its own connection. An error stops the
    ''' remaining queries, is logged in LastError, and the tables loaded so far are returned.
    ''' </summary>
    Public Shared Function EventData(ByVal EventID As String) As DataSet
        Dim E As New DataSet
        Dim SQLConn As New SqlConnection
        Try
            ConnectionOpen(SQLConn)
            Dim Medsetid As String = ""
            Dim DA As SqlDataAdapter
            DA = New SqlDataAdapter("SELECT events.*, ORG1.Organizer AS org1, ORG1.NOC AS orgnoc1, ORG2.Organizer AS org2, ORG2.NOC AS orgnoc2 FROM EVENTS LEFT OUTER JOIN dbo.organizers ORG1 ON dbo.Events.organizerID = ORG1.organizerID LEFT OUTER JOIN dbo.organizers ORG2 ON dbo.Events.SubOrganizerID = ORG2.organizerID WHERE events.eventid=@EventID", SQLConn)
            DA.SelectCommand.Parameters.AddWithValue("@EventID", If(EventID, ""))
            DA.Fill(E, "EventData")
            ' Medals are read only for events whose row has a medsetid.
            If E.Tables("EventData").Rows(0).Item("medsetid") IsNot DBNull.Value Then
                Medsetid = CStr(E.Tables("EventData").Rows(0).Item("medsetid"))
            End If


            DA = New SqlDataAdapter("SELECT * FROM ORGANIZERS WHERE ORGANIZERID=@OrganizerID", SQLConn)
            ' OrganizerID must be non-NULL, because CStr of DBNull throws and stops all the tables
            ' that follow.
            DA.SelectCommand.Parameters.AddWithValue("@OrganizerID", CStr(E.Tables("EventData").Rows(0).Item("organizerID")))
            DA.Fill(E, "Organizer")
            If E.Tables("EventData").Rows(0).Item("SubOrganizerID") IsNot DBNull.Value Then
                DA = New SqlDataAdapter("SELECT * FROM ORGANIZERS WHERE ORGANIZERID=@OrganizerID", SQLConn)
                DA.SelectCommand.Parameters.AddWithValue("@OrganizerID", CStr(E.Tables("EventData").Rows(0).Item("suborganizerID")))
                DA.Fill(E, "SubOrganizer")
            End If
            DA = New SqlDataAdapter("SELECT RACES.*, DISCIPLINES.*, CATEGORIES.* FROM RACES left outer join disciplines on races.disid=disciplines.disid left outer join categories on races.catid=categories.catid WHERE races.EVENTID=@EventID ORDER BY races.STARTTIME", SQLConn)
            DA.SelectCommand.Parameters.AddWithValue("@EventID", If(EventID, ""))
            DA.Fill(E, "Races")
            ' Rows with the NOC code 'TST' are left out of the entries.
            DA = New SqlDataAdapter("SELECT NOCENTRIES.*, NOC.COUNTRY AS NOCNAME FROM NOCENTRIES LEFT OUTER JOIN NOC ON NOCENTRIES.NOC=NOC.NOC WHERE EVENTID=@EventID AND NOCENTRIES.NOC<>'TST' ORDER BY NOCENTRIES.NOC", SQLConn)
            DA.SelectCommand.Parameters.AddWithValue("@EventID", If(EventID, ""))
            DA.Fill(E, "NOCEntries")
            If Not Medsetid = "" Then
                DA = New SqlDataAdapter("SELECT * FROM MEDALRESULTS WHERE MEDSETID=@MedSetID AND gold_rank_no is not null order by gold_rank_no", SQLConn)
                DA.SelectCommand.Parameters.AddWithValue("@MedSetID", Medsetid)
                DA.Fill(E, "Medals")
            End If

            ' Month and day are compared separately. Example: an event from 5 to 12 Dec 2008
            ' matches birthdays with month 12 and day 5 to 12. Age is 2008 minus the birth year,
            ' the age reached during that year. An event across two months, e.g. 28 Nov to 3 Dec,
            ' reads the first month from its start day, then the second month up to its end day.
            DA = New SqlDataAdapter("select athletes.birthdate, (@CalcYear-year(athletes.birthdate)) as age, athletes.noc, athletes.reportfamilyname, athletes.reportgivenname from entries left outer join athletes on athletes.ibuid=entries.ibuid where eventid=@EventID and month(athletes.birthdate)>=@FromMonth and day(athletes.birthdate)>=@FromDay and month(athletes.birthdate)<=@ToMonth and day(athletes.birthdate)<=@ToDay and athletes.archivid<5 order by month(athletes.birthdate), day(athletes.birthdate), age", SQLConn)
            DA.SelectCommand.Parameters.Add(New SqlParameter("@FromMonth", SqlDbType.Int))
            DA.SelectCommand.Parameters.Add(New SqlParameter("@FromDay", SqlDbType.Int))
            DA.SelectCommand.Parameters.Add(New SqlParameter("@ToMonth", SqlDbType.Int))
            DA.SelectCommand.Parameters.Add(New SqlParameter("@ToDay", SqlDbType.Int))
            DA.SelectCommand.Parameters.Add(New SqlParameter("@EventID", SqlDbType.VarChar))
            ' @CalcYear is sent as VarChar, and SQL Server converts it to a number in the
            ' subtraction.
            DA.SelectCommand.Parameters.Add(New SqlParameter("@CalcYear", SqlDbType.VarChar))
            DA.SelectCommand.Parameters("@EventID").Value = EventID

            Dim StartDate As Date = CDate(E.Tables("EventData").Rows(0).Item("StartDate"))
            Dim EndDate As Date = CDate(E.Tables("EventData").Rows(0).Item("EndDate"))

            ' These values cover an event within one month. The block below replaces them when the
            ' event spans two months.
            DA.SelectCommand.Parameters("@FromDay").Value = StartDate.Day
            DA.SelectCommand.Parameters("@FromMonth").Value = StartDate.Month
            DA.SelectCommand.Parameters("@ToMonth").Value = EndDate.Month
            DA.SelectCommand.Parameters("@ToDay").Value = EndDate.Day
            DA.SelectCommand.Parameters("@CalcYear").Value = EndDate.Year

            If StartDate.Month <> EndDate.Month Then
                DA.SelectCommand.Parameters("@ToMonth").Value = StartDate.Month
                ' Day 31 takes the first month to its end, whatever the month's length.
                DA.SelectCommand.Parameters("@ToDay").Value = 31
                ' Each half uses the year of its own month. For 28 Dec 2008 to 4 Jan 2009,
                ' December birthdays get ages for 2008 and January birthdays get ages for 2009.
                DA.SelectCommand.Parameters("@CalcYear").Value = StartDate.Year
                ' Both Fill calls append to the same Birthdays table, so the first month's rows
                ' come before the second month's.
                DA.Fill(E, "Birthdays")
                DA.SelectCommand.Parameters("@FromMonth").Value = EndDate.Month
                DA.SelectCommand.Parameters("@FromDay").Value = 1
                DA.SelectCommand.Parameters("@ToMonth").Value = EndDate.Month
                DA.SelectCommand.Parameters("@ToDay").Value = EndDate.Day
                DA.SelectCommand.Parameters("@CalcYear").Value = EndDate.Year
            End If
            DA.Fill(E, "Birthdays")
            '--- nur max 1 in jedem Fall!
            DA = New SqlDataAdapter("select top 1 athletes.birthdate, athletes.noc, athletes.reportfamilyname, athletes.reportgivenname from entries left outer join athletes on athletes.ibuid=entries.ibuid where eventid=@EventID and birthdate is not null and entries.funcid='ATH' and athletes.genid='M' order by athletes.birthdate", SQLConn)
            DA.SelectCommand.Parameters.Add(New SqlParameter("@EventID", SqlDbType.VarChar))
            DA.SelectCommand.Parameters("@EventID").Value = EventID
            DA.Fill(E, "OldestMan")

            '--- nur max 1 in jedem Fall!
            DA = New SqlDataAdapter("select top 1 athletes.birthdate, athletes.noc, athletes.reportfamilyname, athletes.reportgivenname from entries left outer join athletes on athletes.ibuid=entries.ibuid where eventid=@EventID and birthdate is not null and entries.funcid='ATH' and athletes.genid='W' order by athletes.birthdate", SQLConn)
            DA.SelectCommand.Parameters.Add(New SqlParameter("@EventID", SqlDbType.VarChar))
            DA.SelectCommand.Parameters("@EventID").Value = EventID
            DA.Fill(E, "OldestWoman")

            '--- nur max 1 in jedem Fall!
            DA = New SqlDataAdapter("select top 1 athletes.birthdate, athletes.noc, athletes.reportfamilyname, athletes.reportgivenname from entries left outer join athletes on athletes.ibuid=entries.ibuid where eventid=@EventID and birthdate is not null and entries.funcid='ATH' and athletes.genid='M' order by athletes.birthdate desc", SQLConn)
            DA.SelectCommand.Parameters.Add(New SqlParameter("@EventID", SqlDbType.VarChar))
            DA.SelectCommand.Parameters("@EventID").Value = EventID
            DA.Fill(E, "YoungestMan")

            '--- nur max 1 in jedem Fall!
            DA = New SqlDataAdapter("select top 1 athletes.birthdate, athletes.noc, athletes.reportfamilyname, athletes.reportgivenname from entries left outer join athletes on athletes.ibuid=entries.ibuid where eventid=@EventID and birthdate is not null and entries.funcid='ATH' and athletes.genid='W' order by athletes.birthdate desc", SQLConn)
            DA.SelectCommand.Parameters.Add(New SqlParameter("@EventID", SqlDbType.VarChar))
            DA.SelectCommand.Parameters("@EventID").Value = EventID
            DA.Fill(E, "YoungestWoman")

            ' Officials come from juries in ordnr order, and ATHNOC is the joined athlete's NOC,
            ' kept apart from any NOC column of juries.
            DA = New SqlDataAdapter("select *, athletes.reportfamilyname, athletes.reportgivenname, athletes.noc as ATHNOC from juries left outer join athletes on juries.ibuid=athletes.ibuid where eventid=@EventID order by ordnr", SQLConn)
            DA.SelectCommand.Parameters.AddWithValue("@EventID", If(EventID, ""))
            DA.Fill(E, "Officials")

        Catch ex As Exception
            LastError = ex.Message
        End Try

        Try
            If SQLConn IsNot Nothing Then
                SQLConn.Close()
            End If
        Catch ex As Exception
        End Try

        Return E

    End Function

    ''' <summary>
    ''' Loads one race with its category and discipline, its event through the race's EventID, the
    ''' organizer rows, and all results joined with athlete data. Results are ordered by rowindex
    ''' when the Sport setting is "BT" and by rank then bib otherwise. An unknown race id throws at
    ''' Rows(0) and is logged, and the Finally closes the connection either way.
    ''' </summary>
    Public Shared Function CompetitionData(ByVal RaceID As String) As DataSet
        Dim D As New DataSet
        Dim E As String
        Dim DA As SqlDataAdapter
        Dim SQLConn As New SqlConnection
        Try
            ConnectionOpen(SQLConn)

            DA = New SqlDataAdapter("SELECT races.*, categories.*, disciplines.* from races left outer join categories on races.catid=categories.catid left outer join disciplines on races.disid=disciplines.disid where raceid=@RaceID", SQLConn)
            DA.SelectCommand.Parameters.AddWithValue("@RaceID", If(RaceID, ""))
            DA.Fill(D, "Race")

            E = CStr(D.Tables("Race").Rows(0).Item("EventID"))
            DA = New SqlDataAdapter("SELECT events.*, ORG1.Organizer AS org1, ORG1.NOC AS orgnoc1, ORG2.Organizer AS org2, ORG2.NOC AS orgnoc2 FROM EVENTS LEFT OUTER JOIN dbo.organizers ORG1 ON dbo.Events.organizerID = ORG1.organizerID LEFT OUTER JOIN dbo.organizers ORG2 ON dbo.Events.SubOrganizerID = ORG2.organizerID WHERE events.eventid=@EventID", SQLConn)
            DA.SelectCommand.Parameters.AddWithValue("@EventID", E)
            DA.Fill(D, "EventData")

            DA = New SqlDataAdapter("SELECT * FROM ORGANIZERS WHERE ORGANIZERID=@OrganizerID", SQLConn)
            DA.SelectCommand.Parameters.AddWithValue("@OrganizerID", CStr(D.Tables("EventData").Rows(0).Item("organizerID")))
            DA.Fill(D, "Organizer")

            If D.Tables("EventData").Rows(0).Item("SubOrganizerID") IsNot DBNull.Value Then
                DA = New SqlDataAdapter("SELECT * FROM ORGANIZERS WHERE ORGANIZERID=@OrganizerID", SQLConn)
                DA.SelectCommand.Parameters.AddWithValue("@OrganizerID", CStr(D.Tables("EventData").Rows(0).Item("suborganizerID")))
                DA.Fill(D, "SubOrganizer")
            End If

            If SportDB.Sport = "BT" Then
                DA = New SqlDataAdapter("SELECT results.*, athletes.* from results left outer join athletes on results.ibuid=athletes.ibuid where raceid=@RaceID Order by rowindex", SQLConn)
            Else
                DA = New SqlDataAdapter("SELECT results.*, athletes.* from results left outer join athletes on results.ibuid=athletes.ibuid where raceid=@RaceID Order by rank, bib", SQLConn)
            End If
            DA.SelectCommand.Parameters.AddWithValue("@RaceID", If(RaceID, ""))
            DA.Fill(D, "Results")

        Catch ex As Exception
            LastError = ex.Message
        Finally
            SQLConn.Close()
        End Try

        Return D

    End Function

    ''' <summary>
    ''' Expects the EventData table from CompetitionData or EventData and returns "venue -
    ''' organizer" in Organizer's format. A NULL venue throws.
    ''' </summary>
    Public Shared Function EventTitle(ByRef CompetitionData As DataSet) As String
        Dim S As String = CStr(CompetitionData.Tables("EventData").Rows(0).Item("venue"))
        S += " - " + Organizer(CompetitionData.Tables("EventData").Rows(0))

        Return S
    End Function

    ''' <summary>
    ''' Builds a competition title from a Schedule-style row, in the form chosen by the Sport
    ''' setting. "BT" uses the resource text when resId is set, otherwise "category km km
    ''' discipline", and "CS" uses category and discipline. Other sports, and any exception such as
    ''' a NULL column, return the text built so far, possibly empty.
    ''' </summary>
    Public Shared Function CompetitionTitle(ByRef Dr As DataRow) As String
        Dim SB As New StringBuilder
        Dim S As String
        Try
            S = ConfigurationSettings.AppSettings("Sport").ToString
            Select Case S

                Case "BT"    ' Biathlon

                    If Dr.Item("resId") IsNot DBNull.Value AndAlso CStr(Dr("resId")) <> "" Then
                        ' resString opens a new connection on each call, and it is closed here.
                        Dim ResConn As SqlConnection = Nothing
                        SB.Append(resString(CStr(Dr("resid")), 1, False, ResConn))
                        If ResConn IsNot Nothing Then ResConn.Close()

                    Else
                        SB.Append(CStr(Dr("category")) & " " & CStr(Dr("km")) & " km " & CStr(Dr("discipline")))
                    End If

                Case "CS"    ' Civilian Sports

                    ' 'OF' rows show the category alone. Other disciplines join category and
                    ' discipline, trimmed so that an empty part leaves no stray space.
                    If CStr(Dr("disId")) = "OF" Then    'Official
                        SB.Append(CStr(Dr("category")))
                    Else
                        SB.Append((CStr(Dr("category")) & " " & CStr(Dr("discipline"))).Trim)
                    End If

                    If Dr.Item("runnr") IsNot DBNull.Value Then
                        ' Run numbers are added only for HE, RU, OF and TM; for example, runnr 2
                        ' gives " - 2. Run".
                        If CStr(Dr("disId")) = "HE" Or CStr(Dr("disId")) = "RU" Or CStr(Dr("disId")) = "OF" Or CStr(Dr("disId")) = "TM" Then
                            SB.Append(" - " & CStr(Dr("runnr")) & ". Run")
                        End If
                    End If

            End Select

        Catch ex As Exception
        End Try

        Return SB.ToString
    End Function

    ''' <summary>
    ''' Turns an organizer row into HTML: the address with its line breaks as &lt;br&gt;, then
    ''' Phone, Fax, Email as a mailto link and Homepage as a link opening in a window named "new".
    ''' Each of these appears only when it is not NULL.
    ''' </summary>
    Public Shared Function FormatAddress(ByRef DR As DataRow) As String

        Dim SAddress As String
        Dim I As Integer
        Dim SB As New StringBuilder

        If DR.Item("Address") IsNot DBNull.Value Then
            SAddress = CStr(DR.Item("Address"))
        Else
            SAddress = ""
        End If

        For I = 1 To SAddress.Length
            ' CR becomes <br> and LF is dropped, so a CRLF pair gives one break and a bare LF
            ' gives none.
            If SAddress(I - 1) = Chr(13) Then
                SB.Append("<br>")
            ElseIf SAddress(I - 1) = Chr(10) Then
            Else
                SB.Append(SAddress(I - 1))
            End If
        Next
        SB.Append("<br><br>")

        If DR.Item("Phone") IsNot DBNull.Value Then
            SB.Append("<p><font face='Courier New' size='14' color='#000000'><i>Phone:</i>    " & CStr(DR.Item("Phone")) & "<br>")
        End If
        If DR.Item("Fax") IsNot DBNull.Value Then
            SB.Append("<i>Fax:</i>      " & CStr(DR.Item("Fax")) & "<br>")
        End If
        If DR.Item("Email") IsNot DBNull.Value Then
            SB.Append("<i>Email:</i>&nbsp;&nbsp;&nbsp;&nbsp;<a href=" & Chr(34) & "mailto:" & CStr(DR.Item("Email")) & Chr(34) & "><u>" & CStr(DR.Item("Email")) & "</u></a><br>")
        End If
        If DR.Item("Homepage") IsNot DBNull.Value Then
            SB.Append("<i>Homepage:</i>&nbsp;<a href=" & Chr(34) & "http://" & CStr(DR.Item("Homepage")) & Chr(34) & " target=" & Chr(34) & "new" & Chr(34) & "><u>" & CStr(DR.Item("Homepage")) & "</u></a></p>")
        End If


        Return SB.ToString

    End Function

    ''' <summary>
    ''' The caller's connection must be open. Race is composed as RaceTitle does. With several rows,
    ''' the last one decides Venue, Race and List.
    ''' </summary>
    Public Shared Sub EventTitles(ByVal UseConnection As SqlClient.SqlConnection, ByVal RaceID As String, ByRef Venue As String, ByRef Race As String, ByRef List As String)

        ' The venue comes from the race's own venueid through VENUES, and category and discipline
        ' come through their lookup tables.
        Dim SQLCmd As New SqlClient.SqlCommand("select venues.venueid, venues.venue, venues.place, venues.noc, races.raceid, races.statusid, races.starttime, categories.category, races.km, disciplines.discipline from races left outer join venues on races.venueid=venues.venueid left outer join categories on races.catid=categories.catid left outer join disciplines on races.disid=disciplines.disid where raceid=@RaceID")
        SQLCmd.Parameters.AddWithValue("@RaceID", If(RaceID, ""))
        SQLCmd.Connection = UseConnection
        ' With no matching row the loop never runs, and Venue, Race and List keep the values the
        ' caller passed in.
        Dim Rdr As SqlClient.SqlDataReader = SQLCmd.ExecuteReader
        While Rdr.Read
            Venue = DBField(Rdr, "venue")
            Race = DBField(Rdr, "category") & " " & If(Rdr("km") Is DBNull.Value, "", CStr(Rdr("km")) & " km ") & DBField(Rdr, "discipline")
            ' Statuses 1 to 4 all give "Start List". Delayed (5) has no case of its own and sets
            ' List to an empty string.
            Select Case CInt(Rdr.Item("statusid"))
                Case Sybelio.SportDB.RaceDBStatus.Canceled
                    List = "The Event has been canceled"
                Case Sybelio.SportDB.RaceDBStatus.ComingUp, Sybelio.SportDB.RaceDBStatus.Entered, Sybelio.SportDB.RaceDBStatus.Scheduled, Sybelio.SportDB.RaceDBStatus.StartListOK
                    List = "Start List"
                Case Sybelio.SportDB.RaceDBStatus.Completed
                    List = "Provisional Results"
                Case Sybelio.SportDB.RaceDBStatus.InProgress, Sybelio.SportDB.RaceDBStatus.Delayed_In_Progress
                    List = "Intermediate Results"
                Case Sybelio.SportDB.RaceDBStatus.Final
                    List = "Final Results"
                Case Sybelio.SportDB.RaceDBStatus.Revised
                    List = "Final Results - Revised"
                Case Sybelio.SportDB.RaceDBStatus.Postponed
                    List = "Competition Postponed"
                Case Else
                    List = ""
            End Select
        End While
        Rdr.Close()
    End Sub

    ''' <summary>
    ''' Reads the event, the race, its results and the athletes in those results into the layout
    ''' that ImportRace expects. The event id is the first RacemanLimits.KEYSIZE_EVENT characters of
    ''' the race id. A passed connection is opened if needed and stays open.
    ''' </summary>
    Public Shared Function ExportRace(ByRef SQLConn As SqlClient.SqlConnection, ByVal RaceID As String) As DataSet
        Dim DA As SqlDataAdapter
        Dim DS As New DataSet("SportDB")
        ConnectionOpen(SQLConn)

        DA = New SqlDataAdapter("SELECT * FROM EVENTS WHERE EVENTID=@EventID", SQLConn)
        DA.SelectCommand.Parameters.AddWithValue("@EventID", RaceID.Substring(0, RacemanLimits.KEYSIZE_EVENT))
        DA.Fill(DS, "Events")

        DA = New SqlDataAdapter("SELECT * FROM RACES WHERE RACEID=@RaceID", SQLConn)
        DA.SelectCommand.Parameters.AddWithValue("@RaceID", RaceID)
        DA.Fill(DS, "Races")

        DA = New SqlDataAdapter("SELECT * FROM RESULTS WHERE RACEID=@RaceID", SQLConn)
        DA.SelectCommand.Parameters.AddWithValue("@RaceID", RaceID)
        DA.Fill(DS, "Results")

        Dim I As Integer

        ' The query for this one fixed ibuid serves only to learn ATHLETES' columns, because Fill
        ' creates the columns even when no row matches.
        DA = New SqlDataAdapter("SELECT * FROM ATHLETES WHERE IBUID='BTNOR12701197401'", SQLConn)
        Dim D As New DataTable
        DA.Fill(D)
        Dim SB As New StringBuilder
        SB.Append("SELECT ")
        ' The thirteen column names in the Select Case are left out of the athlete export, and
        ' every other column is listed by name. ImportRace, ExportEntries and ImportEntries build
        ' the same list.
        For I = 1 To D.Columns.Count
            Select Case D.Columns(I - 1).ColumnName.ToLower()
                Case "headshot"
                Case "signedoblig"
                Case "signedarbit"
                Case "signeddopdec"
                Case "signeddoppub"
                Case "ibubib"
                Case "trida"
                Case "signdateoblig"
                Case "signdatearbit"
                Case "signdatedopdec"
                Case "haspassportcopy"
                Case "passportnation"
                Case "persid"
                Case Else
                    If I > 1 Then SB.Append(", ")
                    SB.Append(D.Columns(I - 1).ColumnName)
            End Select
        Next
        ' Only athletes with a result in this race are exported.
        SB.Append(" FROM ATHLETES WHERE IBUID IN (SELECT IBUID FROM RESULTS WHERE RACEID=@RaceID)")
        DA = New SqlDataAdapter(SB.ToString(), SQLConn)
        DA.SelectCommand.Parameters.AddWithValue("@RaceID", RaceID)
        DA.Fill(DS, "Athletes")

        Return DS

    End Function
    ''' <summary>
    ''' Writes an exported race block back into the database. ExportRace reads the server's current
    ''' rows, and the first Events and Races rows of the import are copied over them by column
    ''' position. Unknown athletes are then inserted and every athlete updated, and finally the
    ''' race's results are replaced. Each step has its own transaction, and caught failures are
    ''' collected into the returned text.
    ''' </summary>
    Public Shared Function ImportRace(ByRef SQLConn As SqlConnection, ByRef IData As DataSet) As String

        Dim EData As New DataSet("SportDBCurrent")

        Dim DA As SqlDataAdapter
        Dim DT As DataTable
        Dim DR As DataRow
        Dim EventID As String
        Dim RaceID As String
        Dim CB As SqlCommandBuilder
        Dim TR As SqlTransaction
        Dim icol As Integer
        Dim irow As Integer
        Dim rowcount As Integer

        Dim SB As New StringBuilder

        ConnectionOpen(SQLConn)

        EventID = CStr(IData.Tables("Events").Rows(0).Item("EventID"))
        ' With exactly one race its id is used. Otherwise the event id is used as RaceID for the
        ' insert below and for the export.
        If IData.Tables("Races").Rows.Count = 1 Then
            RaceID = CStr(IData.Tables("Races").Rows(0).Item("RaceID"))
        Else
            RaceID = EventID
        End If

        Try
            ' Inserts a bare RACES row so that ExportRace finds a row to update. When the row
            ' already exists, the insert fails and the empty Catch ignores it.
            Dim SQLCmd As New SqlCommand("INSERT RACES (EVENTID, RACEID) VALUES (@EventID, @RaceID)", SQLConn)
            SQLCmd.Parameters.AddWithValue("@EventID", EventID)
            SQLCmd.Parameters.AddWithValue("@RaceID", RaceID)
            SQLCmd.ExecuteNonQuery()
        Catch ex As Exception
        End Try

        ' EData now holds the server's current rows for this race, including the bare row inserted
        ' above.
        EData = ExportRace(SQLConn, RaceID)

        If Not IData.Tables("Events") Is Nothing Then
            'Update Event-Data
            DA = New SqlDataAdapter("SELECT * FROM EVENTS WHERE EVENTID=@EventID", SQLConn)
            DA.SelectCommand.Parameters.AddWithValue("@EventID", EventID)
            ' FillSchema adds the server's key and column information to the imported table.
            DA.FillSchema(IData.Tables("Events"), SchemaType.Source)
            CB = New SqlCommandBuilder(DA)
            DA.UpdateCommand = CB.GetUpdateCommand
            TR = SQLConn.BeginTransaction()
            DA.UpdateCommand.Transaction = TR
            ' Columns are copied by index, so the imported Events table must have EVENTS' column
            ' order. The event must already exist on the server, because EData's row 0 is written
            ' to directly.
            For icol = 1 To EData.Tables("Events").Columns.Count
                EData.Tables("Events").Rows(0).Item(icol - 1) = IData.Tables("Events").Rows(0).Item(icol - 1)
            Next
            Try
                DA.Update(EData, "Events")
                TR.Commit()
            Catch ex As Exception
                TR.Rollback()
                SB.Append("Error while Updating Event Data:" & ex.Message & vbCrLf)
            End Try

        End If

        If Not IData.Tables("Races") Is Nothing AndAlso IData.Tables("Races").Rows.Count > 0 Then
            'Update Race-Data
            DA = New SqlDataAdapter("SELECT * FROM RACES WHERE RACEID=@RaceID", SQLConn)
            DA.SelectCommand.Parameters.AddWithValue("@RaceID", RaceID)

            DA.FillSchema(IData.Tables("Races"), SchemaType.Source)
            CB = New SqlCommandBuilder(DA)
            DA.UpdateCommand = CB.GetUpdateCommand
            TR = SQLConn.BeginTransaction()
            DA.UpdateCommand.Transaction = TR
            ' Only the first imported race row is applied.
            For icol = 1 To EData.Tables("Races").Columns.Count
                EData.Tables("Races").Rows(0).Item(icol - 1) = IData.Tables("Races").Rows(0).Item(icol - 1)
            Next
            Try
                DA.Update(EData, "Races")
                TR.Commit()
            Catch ex As Exception
                TR.Rollback()
                SB.Append("Error while Updating Race Data:" & ex.Message & vbCrLf)
            End Try

        End If

        If Not IData.Tables("Athletes") Is Nothing AndAlso IData.Tables("Athletes").Rows.Count > 0 Then
            'Update Athlete-Data
            DA = New SqlDataAdapter("SELECT * FROM ATHLETES WHERE IBUID='BTNOR12701197401'", SQLConn)
            Dim D As New DataTable
            DA.Fill(D)
            Dim SB3 As New StringBuilder
            SB3.Append("SELECT ")
            For icol = 1 To D.Columns.Count
                Select Case D.Columns(icol - 1).ColumnName.ToLower()
                    Case "headshot"
                    Case "signedoblig"
                    Case "signedarbit"
                    Case "signeddopdec"
                    Case "signeddoppub"
                    Case "ibubib"
                    Case "trida"
                    Case "signdateoblig"
                    Case "signdatearbit"
                    Case "signdatedopdec"
                    Case "haspassportcopy"
                    Case "passportnation"
                    Case "persid"
                    Case Else
                        If icol > 1 Then SB3.Append(", ")
                        SB3.Append(D.Columns(icol - 1).ColumnName)
                End Select
            Next
            SB3.Append(" FROM ATHLETES WHERE IBUID='?'")
            DA = New SqlDataAdapter(SB3.ToString, SQLConn)
            DA.FillSchema(IData.Tables("Athletes"), SchemaType.Source)
            icol = 0
            EData.Tables("Athletes").Rows.Clear()
            ' Splits the imported athletes: those already on the server stay in IData, and new
            ' ones move to EData's Athletes. The index advances only when a row stays, because
            ' RemoveAt shifts the next row into the same position.
            While icol < IData.Tables("Athletes").Rows.Count
                If SportDB.ExistsAthlete(SQLConn, CStr(IData.Tables("Athletes").Rows(icol).Item("ibuid"))) Then
                    icol = icol + 1
                Else
                    EData.Tables("Athletes").ImportRow(IData.Tables("Athletes").Rows(icol))
                    IData.Tables("Athletes").Rows.RemoveAt(icol)
                End If
            End While
            SB.Append("New Athletes:" & EData.Tables("Athletes").Rows.Count.ToString & vbCrLf)
            ' AcceptChanges marks the remaining athletes, which already exist, as unchanged. The
            ' Update below therefore inserts only the new rows, which are added back next as Added
            ' rows.
            IData.Tables("Athletes").AcceptChanges()

            rowcount = EData.Tables("Athletes").Rows.Count
            For irow = 1 To rowcount
                DR = IData.Tables("Athletes").NewRow
                For icol = 1 To EData.Tables("Athletes").Rows(irow - 1).ItemArray.Length
                    DR.Item(icol - 1) = EData.Tables("Athletes").Rows(irow - 1).ItemArray(icol - 1)
                Next
                IData.Tables("Athletes").Rows.Add(DR)
            Next

            ' GetInsertCommand derives its INSERT from the select built above, so the inserted
            ' columns are the export's column list.
            CB = New SqlCommandBuilder(DA)
            CB.RefreshSchema()
            DA.InsertCommand = CB.GetInsertCommand
            TR = SQLConn.BeginTransaction()
            DA.InsertCommand.Transaction = TR
            DA.Update(IData, "Athletes")
            TR.Commit()
            '-->aktuelle daten einfügen
            DT = IData.Tables("Athletes")
            SB3.Length = 0
            ' Every athlete row, new or existing, is written again here. @p1..@pN follow DT's
            ' column order and @p0 carries the ibuid for the WHERE clause. A row whose UPDATE
            ' fails is skipped and reported in the returned text.
            SB3.Append("UPDATE ATHLETES SET ")
            For icol = 1 To DT.Columns.Count
                If icol > 1 Then SB3.Append(", ")
                SB3.Append(DT.Columns(icol - 1).ColumnName & "=@p" & icol.ToString)
            Next
            SB3.Append(" WHERE IBUID=@p0")
            Dim CMD As SqlCommand
            Dim p As SqlParameter
            For irow = 1 To DT.Rows.Count
                CMD = New SqlCommand(SB3.ToString, SQLConn)
                For icol = 1 To DT.Columns.Count
                    CMD.Parameters.AddWithValue("@p" & icol.ToString, DT.Rows(irow - 1)(icol - 1))
                Next
                p = CMD.Parameters.Add("@p0", SqlDbType.VarChar)
                p.Value = DT.Rows(irow - 1).Item("ibuid")
                Try
                    CMD.ExecuteNonQuery()
                Catch ex As Exception
                    SB.Append("Error while Updating Athlete Data:" & ex.Message & vbCrLf)
                End Try
            Next
        End If

        If Not IData.Tables("Results") Is Nothing AndAlso IData.Tables("Results").Rows.Count > 0 Then
            'Update Results
            RaceID = CStr(IData.Tables("Results").Rows(0).Item("RaceID"))
            ' Existing results of the race are deleted and committed in a transaction of their
            ' own, before the new rows are inserted in a second transaction.
            Dim CMD As New SqlCommand("DELETE RESULTS WHERE RACEID=@RaceID", SQLConn)
            CMD.Parameters.AddWithValue("@RaceID", RaceID)
            TR = SQLConn.BeginTransaction()
            CMD.Transaction = TR
            CMD.ExecuteNonQuery()
            TR.Commit()
            DA = New SqlDataAdapter("SELECT * FROM RESULTS WHERE RACEID=@RaceID", SQLConn)
            DA.SelectCommand.Parameters.AddWithValue("@RaceID", RaceID)
            DA.FillSchema(IData.Tables("Results"), SchemaType.Source)
            CB = New SqlCommandBuilder(DA)

            DA.InsertCommand = CB.GetInsertCommand
            TR = SQLConn.BeginTransaction()
            DA.InsertCommand.Transaction = TR
            EData.Tables("Results").Rows.Clear()
            EData.Tables("Results").AcceptChanges()
            rowcount = IData.Tables("Results").Rows.Count
            For irow = 1 To rowcount
                ' New rows take EData's schema and are filled by column position from the import,
                ' so both tables must have RESULTS' column order.
                DR = EData.Tables("Results").NewRow
                For icol = 1 To DR.ItemArray.Length
                    DR.Item(icol - 1) = IData.Tables("Results").Rows(irow - 1).ItemArray(icol - 1)
                Next
                EData.Tables("Results").Rows.Add(DR)
            Next
            Try
                DA.Update(EData, "Results")
                SB.Append("Commit...")
                TR.Commit()
            Catch ex As Exception
                TR.Rollback()
                SB.Append("Error while Updating Results:" & ex.Message & vbCrLf)
            End Try

        End If


        ' Example return text: "New Athletes:2", a line break, then "Commit...OK", when athletes
        ' and results were both imported without a caught error.
        SB.Append("OK")
        Return SB.ToString

    End Function

    ''' <summary>
    ''' Reads a cup, its cup races, and its results with athlete names and NOC into the layout that
    ''' ImportCup expects. A passed connection is opened if needed and stays open.
    ''' </summary>
    Public Shared Function ExportCup(ByRef SQLConn As SqlClient.SqlConnection, ByVal CupID As String) As DataSet
        Dim DA As SqlDataAdapter
        Dim DS As New DataSet("SportDB")
        ConnectionOpen(SQLConn)

        DA = New SqlDataAdapter("SELECT * FROM CUPS WHERE CUPID=@CupID", SQLConn)
        DA.SelectCommand.Parameters.AddWithValue("@CupID", If(CupID, ""))
        DA.Fill(DS, "Cups")

        DA = New SqlDataAdapter("SELECT * FROM CUPRACES WHERE CUPID=@CupID", SQLConn)
        DA.SelectCommand.Parameters.AddWithValue("@CupID", If(CupID, ""))
        DA.Fill(DS, "CupRaces")

        DA = New SqlDataAdapter("SELECT CUPRESULTS.*, ATHLETES.REPORTFAMILYNAME, ATHLETES.REPORTGIVENNAME, ATHLETES.NOC FROM CUPRESULTS LEFT OUTER JOIN ATHLETES ON CUPRESULTS.IBUID=ATHLETES.IBUID WHERE CUPID=@CupID", SQLConn)
        DA.SelectCommand.Parameters.AddWithValue("@CupID", If(CupID, ""))
        DA.Fill(DS, "CupResults")

        Return DS

    End Function

    ''' <summary>
    ''' Writes a cup block: the cup row is inserted or updated, then the cup's CupRaces and
    ''' CupResults are each deleted and inserted again from the import. The imported Cups table must
    ''' hold at least one row, because its first row gives the cup id before any check.
    ''' </summary>
    Public Shared Function ImportCup(ByRef SQLConn As SqlConnection, ByRef IData As DataSet) As String

        Dim EData As New DataSet("SportDBCurrent")

        Dim DA As SqlDataAdapter
        Dim DR As DataRow
        Dim CupId As String
        Dim CB As SqlCommandBuilder
        Dim TR As SqlTransaction
        Dim iCol As Integer
        Dim iRow As Integer
        Dim rowcount As Integer

        Dim SB As New StringBuilder

        ConnectionOpen(SQLConn)

        CupId = CStr(IData.Tables("Cups").Rows(0).Item("CupID"))

        EData = ExportCup(SQLConn, CupId)

        If Not IData.Tables("Cups") Is Nothing Then
            'Update Cup-Data
            DA = New SqlDataAdapter("SELECT * FROM CUPS WHERE CUPID=@CupID", SQLConn)
            DA.SelectCommand.Parameters.AddWithValue("@CupID", CupId)
            DA.FillSchema(IData.Tables("Cups"), SchemaType.Source)
            CB = New SqlCommandBuilder(DA)
            DA.UpdateCommand = CB.GetUpdateCommand
            DA.InsertCommand = CB.GetInsertCommand
            TR = SQLConn.BeginTransaction()
            DA.UpdateCommand.Transaction = TR
            DA.InsertCommand.Transaction = TR
            ' A cup not yet on the server gets a new row, which Update inserts; an existing cup
            ' has its values overwritten, which Update sends as an update. Both commands share one
            ' transaction.
            If EData.Tables("Cups").Rows.Count = 0 Then
                DR = EData.Tables("Cups").NewRow
                For iCol = 1 To EData.Tables("Cups").Columns.Count
                    DR.Item(iCol - 1) = IData.Tables("Cups").Rows(0).Item(iCol - 1)
                Next
                EData.Tables("Cups").Rows.Add(DR)
            Else
                For iCol = 1 To EData.Tables("Cups").Columns.Count
                    EData.Tables("Cups").Rows(0).Item(iCol - 1) = IData.Tables("Cups").Rows(0).Item(iCol - 1)
                Next
            End If
            Try
                DA.Update(EData, "Cups")
                TR.Commit()
            Catch ex As Exception
                TR.Rollback()
                SB.Append("Error while Updating Cup Data:" & ex.Message & vbCrLf)
            End Try

        End If

        If Not IData.Tables("CupRaces") Is Nothing Then
            'Update CupRaces
            'alte CupRaces löschen
            Dim SQLCmd As New SqlClient.SqlCommand("DELETE CUPRACES WHERE CUPID=@CupID", SQLConn)
            SQLCmd.Parameters.AddWithValue("@CupID", CupId)
            TR = SQLConn.BeginTransaction
            SQLCmd.Transaction = TR
            SQLCmd.ExecuteNonQuery()
            TR.Commit()

            DA = New SqlDataAdapter("SELECT * FROM CUPRACES WHERE CUPID=@CupID", SQLConn)
            DA.SelectCommand.Parameters.AddWithValue("@CupID", CupId)
            DA.FillSchema(IData.Tables("CupRaces"), SchemaType.Source)
            CB = New SqlCommandBuilder(DA)
            DA.InsertCommand = CB.GetInsertCommand
            TR = SQLConn.BeginTransaction()
            DA.InsertCommand.Transaction = TR
            ' Clear followed by AcceptChanges empties EData's table without marking rows as
            ' deleted, so Update sends only inserts for the rows added next.
            EData.Tables("CupRaces").Rows.Clear()
            EData.Tables("CupRaces").AcceptChanges()
            rowcount = IData.Tables("CupRaces").Rows.Count
            For iRow = 1 To rowcount
                DR = EData.Tables("CupRaces").NewRow
                For iCol = 1 To DR.ItemArray.Length
                    DR.Item(iCol - 1) = IData.Tables("CupRaces").Rows(iRow - 1).ItemArray(iCol - 1)
                Next
                EData.Tables("CupRaces").Rows.Add(DR)
            Next
            Try
                DA.Update(EData, "CupRaces")
                TR.Commit()
            Catch ex As Exception
                TR.Rollback()
                SB.Append("Error while Updating CupRaces:" & ex.Message & vbCrLf)
            End Try
        End If

        If Not IData.Tables("CupResults") Is Nothing Then
            'Update CupResults
            'alte CupResults löschen
            Dim SQLCmd As New SqlClient.SqlCommand("DELETE CUPRESULTS WHERE CUPID=@CupID", SQLConn)
            SQLCmd.Parameters.AddWithValue("@CupID", CupId)
            TR = SQLConn.BeginTransaction
            SQLCmd.Transaction = TR
            SQLCmd.ExecuteNonQuery()
            TR.Commit()

            DA = New SqlDataAdapter("SELECT * FROM CUPRESULTS WHERE CUPID=@CupID", SQLConn)
            DA.SelectCommand.Parameters.AddWithValue("@CupID", CupId)
            DA.FillSchema(IData.Tables("CupResults"), SchemaType.Source)
            CB = New SqlCommandBuilder(DA)
            DA.InsertCommand = CB.GetInsertCommand
            TR = SQLConn.BeginTransaction()
            DA.InsertCommand.Transaction = TR
            EData.Tables("CupResults").Rows.Clear()
            EData.Tables("CupResults").AcceptChanges()
            rowcount = IData.Tables("CupResults").Rows.Count
            For iRow = 1 To rowcount
                ' Rows are copied by position over the full ExportCup layout, joined athlete
                ' columns included, so the imported table must have that layout. The generated
                ' INSERT takes only CUPRESULTS' own columns.
                DR = EData.Tables("CupResults").NewRow
                For iCol = 1 To DR.ItemArray.Length
                    DR.Item(iCol - 1) = IData.Tables("CupResults").Rows(iRow - 1).ItemArray(iCol - 1)
                Next
                EData.Tables("CupResults").Rows.Add(DR)
            Next
            Try
                DA.Update(EData, "CupResults")
                SB.Append("Commit...")
                TR.Commit()
            Catch ex As Exception
                TR.Rollback()
                SB.Append("Error while Updating CupResults:" & ex.Message & vbCrLf)
            End Try

        End If


        SB.Append("OK")
        Return SB.ToString

    End Function

    ''' <summary>
    ''' Reads an event with its NOC entries, entries, juries, medal results (whose MedSetID equals
    ''' the event id) and the entered athletes into the layout that ImportEntries expects. A passed
    ''' connection is opened if needed and stays open.
    ''' </summary>
    Public Shared Function ExportEntries(ByRef SQLConn As SqlClient.SqlConnection, ByVal EventID As String) As DataSet
        Dim DA As SqlDataAdapter
        Dim DS As New DataSet("SportDB")
        ConnectionOpen(SQLConn)

        DA = New SqlDataAdapter("SELECT * FROM EVENTS WHERE EVENTID=@EventID", SQLConn)
        DA.SelectCommand.Parameters.AddWithValue("@EventID", If(EventID, ""))
        DA.Fill(DS, "Events")
        DA = New SqlDataAdapter("SELECT * FROM NOCEntries WHERE EVENTID=@EventID", SQLConn)
        DA.SelectCommand.Parameters.AddWithValue("@EventID", If(EventID, ""))
        DA.Fill(DS, "NOCEntries")
        DA = New SqlDataAdapter("SELECT * FROM Entries WHERE EVENTID=@EventID", SQLConn)
        DA.SelectCommand.Parameters.AddWithValue("@EventID", If(EventID, ""))
        DA.Fill(DS, "Entries")
        DA = New SqlDataAdapter("SELECT * FROM Juries WHERE EVENTID=@EventID", SQLConn)
        DA.SelectCommand.Parameters.AddWithValue("@EventID", If(EventID, ""))
        DA.Fill(DS, "Juries")
        ' Medal results are keyed by the event id as MedSetID, while EventData reads the medsetid
        ' from the event row.
        DA = New SqlDataAdapter("SELECT * FROM MedalResults WHERE MedSetID=@EventID", SQLConn)
        DA.SelectCommand.Parameters.AddWithValue("@EventID", If(EventID, ""))
        DA.Fill(DS, "MedalResults")


        Dim I As Integer

        DA = New SqlDataAdapter("SELECT * FROM ATHLETES WHERE IBUID='BTNOR12701197401'", SQLConn)
        Dim D As New DataTable
        DA.Fill(D)
        Dim SB As New StringBuilder
        SB.Append("SELECT ")
        For I = 1 To D.Columns.Count
            Select Case D.Columns(I - 1).ColumnName.ToLower()
                Case "headshot"
                Case "signedoblig"
                Case "signedarbit"
                Case "signeddopdec"
                Case "signeddoppub"
                Case "ibubib"
                Case "trida"
                Case "signdateoblig"
                Case "signdatearbit"
                Case "signdatedopdec"
                Case "haspassportcopy"
                Case "passportnation"
                Case "persid"
                Case Else
                    If I > 1 Then SB.Append(", ")
                    SB.Append(D.Columns(I - 1).ColumnName)
            End Select
        Next
        SB.Append(" FROM ATHLETES WHERE IBUID IN (SELECT IBUID FROM ENTRIES WHERE EVENTID=@EventID)")
        DA = New SqlDataAdapter(SB.ToString, SQLConn)
        DA.SelectCommand.Parameters.AddWithValue("@EventID", If(EventID, ""))
        DA.Fill(DS, "Athletes")

        Return DS

    End Function

    ''' <summary>
    ''' Writes an entries block for an event. New athletes are inserted and every imported athlete
    ''' is updated, then the event's Entries, NOCEntries, Juries and MedalResults are each deleted
    ''' and inserted again. Failures in the reinserts are collected into the returned text.
    ''' </summary>
    Public Shared Function ImportEntries(ByRef SQLConn As SqlConnection, ByRef IData As DataSet) As String

        Dim EData As New DataSet("SportDBCurrent")

        Dim importsentries As Boolean = False

        Dim DA As SqlDataAdapter
        Dim DR As DataRow
        Dim EventID As String
        Dim CB As SqlCommandBuilder
        Dim TR As SqlTransaction
        Dim iCol As Integer
        Dim iRow As Integer
        Dim rowcount As Integer

        Dim SB As New StringBuilder

        ConnectionOpen(SQLConn)

        EventID = CStr(IData.Tables("Events").Rows(0).Item("EventID"))

        EData = ExportEntries(SQLConn, EventID)

        importsentries = False

        If importsentries And Not IData.Tables("Events") Is Nothing Then
            'Update Event-Data
            DA = New SqlDataAdapter("SELECT * FROM EVENTS WHERE EVENTID=@EventID", SQLConn)
            DA.SelectCommand.Parameters.AddWithValue("@EventID", EventID)
            DA.FillSchema(IData.Tables("Events"), SchemaType.Source)
            CB = New SqlCommandBuilder(DA)
            DA.UpdateCommand = CB.GetUpdateCommand
            TR = SQLConn.BeginTransaction()
            DA.UpdateCommand.Transaction = TR
            For iCol = 1 To EData.Tables("Events").Columns.Count
                EData.Tables("Events").Rows(0).Item(iCol - 1) = IData.Tables("Events").Rows(0).Item(iCol - 1)
            Next
            Try
                DA.Update(EData, "Events")
                TR.Commit()
            Catch ex As Exception
                TR.Rollback()
                SB.Append("Error while Updating Event Data:" & ex.Message & vbCrLf)
            End Try

        End If

        ' There is no row-count check here, so an empty Athletes table passes through with no
        ' inserts or updates.
        If Not IData.Tables("Athletes") Is Nothing Then
            'Update Athlete-Data
            DA = New SqlDataAdapter("SELECT * FROM ATHLETES WHERE IBUID='BTNOR12701197401'", SQLConn)
            Dim D As New DataTable
            DA.Fill(D)
            Dim SB3 As New StringBuilder
            SB3.Append("SELECT ")
            For iCol = 1 To D.Columns.Count
                Select Case D.Columns(iCol - 1).ColumnName.ToLower()
                    Case "headshot"
                    Case "signedoblig"
                    Case "signedarbit"
                    Case "signeddopdec"
                    Case "signeddoppub"
                    Case "ibubib"
                    Case "trida"
                    Case "signdateoblig"
                    Case "signdatearbit"
                    Case "signdatedopdec"
                    Case "haspassportcopy"
                    Case "passportnation"
                    Case "persid"
                    Case Else
                        If iCol > 1 Then SB3.Append(", ")
                        SB3.Append(D.Columns(iCol - 1).ColumnName)
                End Select
            Next
            SB3.Append(" FROM ATHLETES WHERE IBUID='?'")
            DA = New SqlDataAdapter(SB3.ToString, SQLConn)
            DA.FillSchema(IData.Tables("Athletes"), SchemaType.Source)
            iCol = 0
            EData.Tables("Athletes").Rows.Clear()
            While iCol < IData.Tables("Athletes").Rows.Count
                If SportDB.ExistsAthlete(SQLConn, CStr(IData.Tables("Athletes").Rows(iCol).Item("ibuid"))) Then
                    iCol = iCol + 1
                Else
                    EData.Tables("Athletes").ImportRow(IData.Tables("Athletes").Rows(iCol))
                    IData.Tables("Athletes").Rows.RemoveAt(iCol)
                End If
            End While
            SB.Append("New Athletes:" & EData.Tables("Athletes").Rows.Count.ToString & vbCrLf)
            IData.Tables("Athletes").AcceptChanges()

            rowcount = EData.Tables("Athletes").Rows.Count
            For iRow = 1 To rowcount
                DR = IData.Tables("Athletes").NewRow
                For iCol = 1 To EData.Tables("Athletes").Rows(iRow - 1).ItemArray.Length
                    DR.Item(iCol - 1) = EData.Tables("Athletes").Rows(iRow - 1).ItemArray(iCol - 1)
                Next
                IData.Tables("Athletes").Rows.Add(DR)
            Next

            CB = New SqlCommandBuilder(DA)
            CB.RefreshSchema()
            DA.InsertCommand = CB.GetInsertCommand
            TR = SQLConn.BeginTransaction()
            DA.InsertCommand.Transaction = TR

            DA.Update(IData, "Athletes")
            TR.Commit()
            '-->aktuelle daten einfügen
            Dim DT As DataTable = IData.Tables("Athletes")
            SB3.Length = 0
            SB3.Append("UPDATE ATHLETES SET ")
            For iCol = 1 To DT.Columns.Count
                If iCol > 1 Then
                    SB3.Append(", ")
                End If
                SB3.Append(DT.Columns(iCol - 1).ColumnName & "=@p" & iCol.ToString)
            Next
            SB3.Append(" WHERE IBUID=@p0")
            Dim CMD As SqlCommand
            Dim P As SqlParameter
            For iRow = 1 To DT.Rows.Count
                CMD = New SqlCommand(SB3.ToString, SQLConn)
                For iCol = 1 To DT.Columns.Count
                    CMD.Parameters.AddWithValue("@p" & iCol.ToString, DT.Rows(iRow - 1)(iCol - 1))
                Next
                P = CMD.Parameters.Add("@p0", SqlDbType.VarChar)
                P.Value = DT.Rows(iRow - 1).Item("ibuid")
                Try
                    ' A failed athlete update is skipped without a message, unlike in ImportRace.
                    CMD.ExecuteNonQuery()
                Catch ex As Exception
                End Try
            Next
        End If

        ' The delete runs and commits first, and the following inserts run in a separate
        ' transaction. A table missing from the import leaves the server's rows for that table
        ' untouched.
        If Not IData.Tables("Entries") Is Nothing Then
            'Update Entries-Data
            Dim SQLCmdE As New SqlClient.SqlCommand("DELETE ENTRIES WHERE eventID=@EventID", SQLConn)
            SQLCmdE.Parameters.AddWithValue("@EventID", EventID)
            TR = SQLConn.BeginTransaction
            SQLCmdE.Transaction = TR
            SQLCmdE.ExecuteNonQuery()
            TR.Commit()
            'alte Entries löschen

            DA = New SqlDataAdapter("SELECT * FROM ENTRIES WHERE EVENTID=@EventID", SQLConn)
            DA.SelectCommand.Parameters.AddWithValue("@EventID", EventID)
            DA.FillSchema(IData.Tables("Entries"), SchemaType.Source)
            CB = New SqlCommandBuilder(DA)
            DA.InsertCommand = CB.GetInsertCommand
            TR = SQLConn.BeginTransaction()
            DA.InsertCommand.Transaction = TR
            EData.Tables("Entries").Rows.Clear()
            EData.Tables("Entries").AcceptChanges()
            rowcount = IData.Tables("Entries").Rows.Count
            For iRow = 1 To rowcount
                DR = EData.Tables("Entries").NewRow
                For iCol = 1 To DR.ItemArray.Length
                    DR.Item(iCol - 1) = IData.Tables("Entries").Rows(iRow - 1).ItemArray(iCol - 1)
                Next
                EData.Tables("Entries").Rows.Add(DR)
            Next
            Try
                DA.Update(EData, "Entries")
                SB.Append("Commit...")
                TR.Commit()
            Catch ex As Exception
                TR.Rollback()
                SB.Append("Error while Updating Entries:" & ex.Message & vbCrLf)
            End Try

        End If

        If Not IData.Tables("NOCEntries") Is Nothing Then
            'Update NocEntries.Data
            Dim SQLCmdE As New SqlClient.SqlCommand("DELETE NOCENTRIES WHERE eventID=@EventID", SQLConn)
            SQLCmdE.Parameters.AddWithValue("@EventID", EventID)
            TR = SQLConn.BeginTransaction
            SQLCmdE.Transaction = TR
            SQLCmdE.ExecuteNonQuery()
            TR.Commit()
            'alte Entries löschen

            DA = New SqlDataAdapter("SELECT * FROM NOCENTRIES WHERE EVENTID=@EventID", SQLConn)
            DA.SelectCommand.Parameters.AddWithValue("@EventID", EventID)
            DA.FillSchema(IData.Tables("NOCEntries"), SchemaType.Source)
            CB = New SqlCommandBuilder(DA)
            DA.InsertCommand = CB.GetInsertCommand
            TR = SQLConn.BeginTransaction()
            DA.InsertCommand.Transaction = TR
            EData.Tables("NOCEntries").Rows.Clear()
            EData.Tables("NOCEntries").AcceptChanges()
            rowcount = IData.Tables("NOCEntries").Rows.Count
            For iRow = 1 To rowcount
                DR = EData.Tables("NOCEntries").NewRow
                For iCol = 1 To DR.ItemArray.Length
                    DR.Item(iCol - 1) = IData.Tables("NOCEntries").Rows(iRow - 1).ItemArray(iCol - 1)
                Next
                EData.Tables("NOCEntries").Rows.Add(DR)
            Next
            Try
                DA.Update(EData, "NOCEntries")
                SB.Append("Commit...")
                TR.Commit()
            Catch ex As Exception
                TR.Rollback()
                SB.Append("Error while Updating NOCEntries:" & ex.Message & vbCrLf)
            End Try
        End If

        If Not IData.Tables("Juries") Is Nothing Then
            'Update juries-data
            Dim SQLCmdE As New SqlClient.SqlCommand("DELETE Juries WHERE eventID=@EventID", SQLConn)
            SQLCmdE.Parameters.AddWithValue("@EventID", EventID)
            TR = SQLConn.BeginTransaction
            SQLCmdE.Transaction = TR
            SQLCmdE.ExecuteNonQuery()
            TR.Commit()
            'alte entries löschen

            DA = New SqlDataAdapter("SELECT * FROM JURIES WHERE EVENTID=@EventID", SQLConn)
            DA.SelectCommand.Parameters.AddWithValue("@EventID", EventID)
            DA.FillSchema(IData.Tables("Juries"), SchemaType.Source)
            CB = New SqlCommandBuilder(DA)
            DA.InsertCommand = CB.GetInsertCommand
            TR = SQLConn.BeginTransaction()
            DA.InsertCommand.Transaction = TR
            EData.Tables("Juries").Rows.Clear()
            EData.Tables("Juries").AcceptChanges()
            rowcount = IData.Tables("Juries").Rows.Count
            For iRow = 1 To rowcount
                DR = EData.Tables("Juries").NewRow
                For iCol = 1 To DR.ItemArray.Length
                    DR.Item(iCol - 1) = IData.Tables("Juries").Rows(iRow - 1).ItemArray(iCol - 1)
                Next
                EData.Tables("Juries").Rows.Add(DR)
            Next
            Try
                DA.Update(EData, "Juries")
                SB.Append("Commit...")
                TR.Commit()
            Catch ex As Exception
                TR.Rollback()
                SB.Append("Error while Updating Juries:" & ex.Message & vbCrLf)
            End Try

        End If

        If Not IData.Tables("MedalResults") Is Nothing Then
            'Update MedalResults-data
            Dim SQLCmdE As New SqlClient.SqlCommand("DELETE MedalResults WHERE medSetID=@EventID", SQLConn)
            SQLCmdE.Parameters.AddWithValue("@EventID", EventID)
            TR = SQLConn.BeginTransaction
            SQLCmdE.Transaction = TR
            SQLCmdE.ExecuteNonQuery()
            TR.Commit()
            'alte entries löschen

            DA = New SqlDataAdapter("SELECT * FROM MEDALRESULTS WHERE MEDSETID=@EventID", SQLConn)
            DA.SelectCommand.Parameters.AddWithValue("@EventID", EventID)
            DA.FillSchema(IData.Tables("MedalResults"), SchemaType.Source)
            CB = New SqlCommandBuilder(DA)
            DA.InsertCommand = CB.GetInsertCommand
            TR = SQLConn.BeginTransaction()
            DA.InsertCommand.Transaction = TR
            EData.Tables("MedalResults").Rows.Clear()
            EData.Tables("MedalResults").AcceptChanges()
            rowcount = IData.Tables("MedalResults").Rows.Count
            For iRow = 1 To rowcount
                DR = EData.Tables("MedalResults").NewRow
                For iCol = 1 To DR.ItemArray.Length
                    DR.Item(iCol - 1) = IData.Tables("MedalResults").Rows(iRow - 1).ItemArray(iCol - 1)
                Next
                EData.Tables("MedalResults").Rows.Add(DR)
            Next
            Try
                DA.Update(EData, "MedalResults")
                SB.Append("Commit...")
                TR.Commit()
            Catch ex As Exception
                TR.Rollback()
                SB.Append("Error while Updating MedalResults:" & ex.Message & vbCrLf)
            End Try

        End If
        SB.Append("OK")
        Return SB.ToString

    End Function
    ''' <summary>
    ''' Loads one athlete's row, their Bios values and the whole BiosContents catalogue that
    ''' BiosData and BiosDBField search. WithResults adds every result with race, event and
    ''' organizer columns, and cup standings whose cup id contains "SWRL", together with the
    ''' season's ord. A passed connection is opened if needed and left open.
    ''' </summary>
    Public Shared Function BiosDatas(ByRef SQLConn As SqlClient.SqlConnection, ByVal IBUID As String, Optional ByVal WithResults As Boolean = False) As DataSet
        Dim DA As SqlDataAdapter
        Dim DS As New DataSet

        ConnectionOpen(SQLConn)

        Dim SQLCmd As New SqlClient.SqlCommand("SELECT * FROM ATHLETES WHERE IBUID=@IBUID", SQLConn)
        SQLCmd.Parameters.AddWithValue("@IBUID", If(IBUID, ""))
        DA = New SqlDataAdapter(SQLCmd)
        DA.Fill(DS, "Athletes")

        SQLCmd = New SqlClient.SqlCommand("SELECT * FROM BIOS WHERE IBUID=@IBUID", SQLConn)
        SQLCmd.Parameters.AddWithValue("@IBUID", If(IBUID, ""))
        DA = New SqlDataAdapter(SQLCmd)
        DA.Fill(DS, "Bios")

        SQLCmd = New SqlClient.SqlCommand("SELECT * FROM BIOSCONTENTS", SQLConn)
        DA = New SqlDataAdapter(SQLCmd)
        DA.Fill(DS, "BiosContents")

        If WithResults Then
            SQLCmd = New SqlClient.SqlCommand("SELECT results.ibuid, results.starttime, RESULTS.STATUS, RESULTS.RNK, RESULTS.RANK, RACES.RACEID, RACES.DISID, EVENTS.EVENTID, EVENTS.STARTDATE, EVENTS.organizerId, EVENTS.suborganizerid, events.eventtypeid, events.eventclassid, events.eventzoneid, ORG1.Organizer AS org1, ORG1.NOC AS orgnoc1, ORG2.Organizer AS org2, ORG2.NOC AS orgnoc2 FROM RESULTS LEFT OUTER JOIN RACES ON RESULTS.RACEID=RACES.RACEID LEFT OUTER JOIN EVENTS ON RACES.EVENTID=EVENTS.EVENTID LEFT OUTER JOIN dbo.organizers ORG1 ON dbo.Events.organizerID = ORG1.organizerID LEFT OUTER JOIN dbo.organizers ORG2 ON dbo.Events.SubOrganizerID = ORG2.organizerID  WHERE IBUID=@IBUID", SQLConn)
            SQLCmd.Parameters.AddWithValue("@IBUID", If(IBUID, ""))
            DA = New SqlDataAdapter(SQLCmd)
            DA.Fill(DS, "Results")

            SQLCmd = New SqlClient.SqlCommand("select cupresults.*,cups.*,seasons.ord from cupresults  left outer join cups on cupresults.cupid=cups.cupid left outer join seasons on cups.seasonid=seasons.seasonid WHERE IBUID=@IBUID AND cupresults.CUPID LIKE '%SWRL%'", SQLConn)
            SQLCmd.Parameters.AddWithValue("@IBUID", If(IBUID, ""))
            DA = New SqlDataAdapter(SQLCmd)
            DA.Fill(DS, "CupResults")

        End If
        Return DS

    End Function

    ''' <summary>
    ''' Finds the athlete column mapped to a bios id, compared without regard to case. An unknown id
    ''' or a NULL mapping gives an empty string.
    ''' </summary>
    Public Shared Function BiosDBField(ByRef BD As DataSet, ByVal BiosId As String) As String
        Dim I As Integer
        For I = 1 To BD.Tables("BiosContents").Rows.Count
            If CStr(BD.Tables("BiosContents").Rows(I - 1).Item("BiosId")).ToUpper = BiosId.ToUpper Then
                If BD.Tables("BiosContents").Rows(I - 1).Item("PersDBField") Is DBNull.Value Then
                    Return ""
                Else
                    Return CStr(BD.Tables("BiosContents").Rows(I - 1).Item("PersDBField"))
                End If
            End If
        Next
        Return ""
    End Function



    ''' <summary>
    ''' A bios id mapped to an athlete column returns that column from the first athlete row.
    ''' Otherwise the value comes from the Bios row with the same id: a Boolean for type "B", an
    ''' Integer for type "I", the raw Data value for other types, Nothing when NULL or absent.
    ''' </summary>
    Public Shared Function BiosData(ByVal BiosID As String, ByVal BD As DataSet) As Object
        Dim I As Integer
        For I = 1 To BD.Tables("BiosContents").Rows.Count
            If BiosID.ToUpper = CStr(BD.Tables("BiosContents").Rows(I - 1).Item("BiosId")).ToUpper Then
                Dim X As String = ""
                If Not BD.Tables("BiosContents").Rows(I - 1).Item("PersDBField") Is DBNull.Value AndAlso CStr(BD.Tables("BiosContents").Rows(I - 1).Item("PersDBField")) <> "" Then
                    X = CStr(BD.Tables("BiosContents").Rows(I - 1).Item("PersDBField"))
                    ' A mapped column is read from the first Athletes row, so that row must exist.
                    Return BD.Tables("Athletes").Rows(0).Item(X)
                Else
                    Dim J As Integer
                    For J = 1 To BD.Tables("BIOS").Rows.Count
                        If BiosID.ToUpper = CStr(BD.Tables("Bios").Rows(J - 1).Item("BiosId")).ToUpper Then
                            ' The DataType of the BiosContents row decides how the matching Bios
                            ' value is read.
                            Select Case CStr(BD.Tables("BiosContents").Rows(I - 1).Item("DataType"))
                                Case "B"
                                    If BD.Tables("Bios").Rows(J - 1).Item("bitData") Is DBNull.Value Then
                                        Return Nothing
                                    Else
                                        Return CBool(BD.Tables("Bios").Rows(J - 1).Item("bitData"))
                                    End If
                                Case "I"
                                    ' For type "I", a NULL Data returns nothing here, and the
                                    ' search goes on through later Bios rows, ending in Nothing
                                    ' when no other row matches.
                                    If BD.Tables("Bios").Rows(J - 1).Item("Data") IsNot DBNull.Value Then Return CInt(BD.Tables("Bios").Rows(J - 1).Item("Data"))
                                Case Else
                                    If BD.Tables("Bios").Rows(J - 1).Item("Data") Is DBNull.Value Then
                                        Return Nothing
                                    Else
                                        Return BD.Tables("Bios").Rows(J - 1).Item("Data")
                                    End If
                            End Select
                        End If
                    Next
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Adds Attribute to the comma-separated ATTRIBUTES of one athlete unless it already occurs
    ''' there; for example, "A,B" with "C" becomes "A,B,C". An unknown ibuid changes nothing, and
    ''' the connection must already be open.
    ''' </summary>
    Public Shared Sub SetPersonAttribute(ByRef SQLCONN As SqlConnection, ByVal ibuid As String, ByVal Attribute As String)
        Dim SQLCmd As New SqlClient.SqlCommand("SELECT ATTRIBUTES FROM ATHLETES WHERE IBUID=@ibuid", SQLCONN)
        SQLCmd.Parameters.AddWithValue("@ibuid", If(ibuid, ""))
        Dim RDR As SqlClient.SqlDataReader = SQLCmd.ExecuteReader(CommandBehavior.SingleRow)
        Dim s As String
        If RDR.Read Then
            s = CStr(RDR.Item(0))
            RDR.Close()
            ' IndexOf is a substring test, so "B" counts as present in "A,BC" and is not added.
            If s.IndexOf(Attribute) = -1 Then
                SQLCmd = New SqlCommand("UPDATE ATHLETES SET ATTRIBUTES=ATTRIBUTES+',' + @Attribute WHERE IBUID=@ibuid", SQLCONN)
                SQLCmd.Parameters.AddWithValue("@Attribute", Attribute)
                SQLCmd.Parameters.AddWithValue("@ibuid", If(ibuid, ""))
                SQLCmd.ExecuteNonQuery()
            End If
        Else
            RDR.Close()
        End If
    End Sub

    ''' <summary>
    ''' Removes every list entry equal to Attribute, comparing entries exactly after splitting on
    ''' commas. Example: "A,BC,B" without "B" becomes "A,BC".
    ''' </summary>
    Public Shared Sub ResetPersonAttribute(ByRef SQLCONN As SqlConnection, ByVal ibuid As String, ByVal Attribute As String)
        Dim SQLCmd As New SqlClient.SqlCommand("SELECT ATTRIBUTES FROM ATHLETES WHERE IBUID=@ibuid", SQLCONN)
        SQLCmd.Parameters.AddWithValue("@ibuid", If(ibuid, ""))
        Dim RDR As SqlClient.SqlDataReader = SQLCmd.ExecuteReader(CommandBehavior.SingleRow)
        Dim s As String
        If RDR.Read Then
            s = CStr(RDR.Item(0))
            RDR.Close()
            ' The substring test only decides whether to rewrite the list. "A,BC" with "B" passes
            ' it and is written back unchanged.
            If s.IndexOf(Attribute) >= 0 Then
                Dim x() As String = s.Split(","c)
                Dim sb As New StringBuilder
                Dim i As Integer
                For i = 0 To x.Length - 1
                    If x(i) <> Attribute Then
                        If sb.Length > 0 Then sb.Append(",")
                        sb.Append(x(i))
                    End If
                Next
                SQLCmd = New SqlCommand("UPDATE ATHLETES SET ATTRIBUTES=@Attributes WHERE IBUID=@ibuid", SQLCONN)
                SQLCmd.Parameters.AddWithValue("@Attributes", sb.ToString)
                SQLCmd.Parameters.AddWithValue("@ibuid", If(ibuid, ""))
                SQLCmd.ExecuteNonQuery()
            End If
        Else
            RDR.Close()
        End If
    End Sub

    Public Shared Function ExistsAthlete(ByRef SQLCONN As SqlClient.SqlConnection, ByVal IBUId As String) As Boolean
        ' Opens the connection if needed. A Nothing argument gets a new connection, which comes
        ' back through SQLCONN still open.
        ConnectionOpen(SQLCONN)
        Dim SQLCmd As New SqlClient.SqlCommand("SELECT IBUID FROM ATHLETES WHERE IBUID=@IBUId", SQLCONN)
        SQLCmd.Parameters.AddWithValue("@IBUId", If(IBUId, ""))
        Dim RDR As SqlClient.SqlDataReader = SQLCmd.ExecuteReader()
        Dim b As Boolean
        If RDR.Read Then
            b = True
        Else
            b = False
        End If
        RDR.Close()
        Return b
    End Function

    ''' <summary>
    ''' Returns a fixed-width text column. NULL gives Length spaces, and other values are trimmed
    ''' and then padded on the left or the right. Example: Length 5 with RightAlign turns "12 " into
    ''' "   12". Longer values are not cut.
    ''' </summary>
    Public Shared Function DBField(ByVal Length As Integer, ByVal RightAlign As Boolean, ByRef DV As DataRowView, ByVal ItemS As String) As String
        If DV.Item(ItemS) Is DBNull.Value Then
            Return "".PadLeft(Length)
        End If
        If RightAlign Then
            Return CStr(DV.Item(ItemS)).Trim.PadLeft(Length)
        Else
            Return CStr(DV.Item(ItemS)).Trim.PadRight(Length)
        End If
    End Function
    ''' <summary>
    ''' The unpadded DBField overloads turn DBNull into an empty string and anything else into its
    ''' CStr text.
    ''' </summary>
    Public Shared Function DBField(ByRef DV As DataRowView, ByVal ItemS As String) As String
        If DV.Item(ItemS) Is DBNull.Value Then
            Return ""
        End If
        Return CStr(DV.Item(ItemS))
    End Function
    Public Shared Function DBField(ByRef DV As DataRow, ByVal ItemS As String) As String
        If DV.Item(ItemS) Is DBNull.Value Then
            Return ""
        End If
        Return CStr(DV.Item(ItemS))
    End Function
    Public Shared Function DBField(ByRef DR As SqlDataReader, ByVal ItemS As String) As String
        If DR.Item(ItemS) Is DBNull.Value Then
            Return ""
        End If
        Return CStr(DR.Item(ItemS))
    End Function

    Public Shared Function Age(
        ByVal BirthDate As DateTime, ByVal Today As DateTime) As Integer
        ' Counts completed years at Today. Example: someone born on 15 Mar 1980 is 27 on 10 Mar
        ' 2008 and 28 on 15 Mar 2008. A 29 Feb birthday counts as reached on 1 Mar in common
        ' years.
        Age = Today.Year - BirthDate.Year
        If Today.Month < BirthDate.Month Or _
                (Today.Month = BirthDate.Month And Today.Day < BirthDate.Day) Then Age -= 1
    End Function

    Public Shared ReadOnly Property CurrentSeason() As String
        Get

            ' Read from the registry on each access, with "0203" as the fallback.
            Return Tools.GetSetting("Software\\VB and VBA Program Settings\\SYBELIO\\SPORTDB", "CURRENTSEASON", "0203")

        End Get
    End Property

    Public Shared Function SeasonFromId(ByVal SeasonId As String) As String
        ' A first character of 0, 1 or 2 means 20xx and anything else 19xx, while the second half
        ' keeps its two digits: "0203" gives "2002/03" and "9900" gives "1999/00". FormatSeason
        ' uses other century rules, so "3031" is "1930/31" here and "2030/2031" there.
        If SeasonId(0) = "0" Or SeasonId(0) = "1" Or SeasonId(0) = "2" Then
            Return "20" + SeasonId.Substring(0, 2) + "/" + SeasonId.Substring(2, 2)
        Else
            Return "19" + SeasonId.Substring(0, 2) + "/" + SeasonId.Substring(2, 2)
        End If

    End Function
    Public Shared Function GetDiscipline(ByVal RaceId As String) As String
        ' By 1-based position, race ids hold the category at characters 15-16, the gender at 16
        ' and the discipline at 17-18, so the category's second character is the gender character.
        ' Ids of up to 16 characters give an empty string in all three functions.
        If RaceId.Length > 16 Then
            Return RaceId.Substring(16, 2)
        Else
            Return ""
        End If
    End Function
    Public Shared Function GetGender(ByVal RaceId As String) As String
        If RaceId.Length > 16 Then
            Return RaceId.Substring(15, 1)
        Else
            Return ""
        End If
    End Function
    Public Shared Function GetCategory(ByVal RaceId As String) As String
        If RaceId.Length > 16 Then
            Return RaceId.Substring(14, 2)
        Else
            Return ""
        End If
    End Function


    ''' <summary>
    ''' Quotes S for SQL text and doubles each single quote inside it. Truncation happens before
    ''' escaping, e.g. "it's" with MaxLength 3 gives "'it'''". Callers pass If(value, "") because
    ''' S.Length is evaluated even when MaxLength is 0, since And does not short-circuit.
    ''' </summary>
    Public Shared Function DBString(ByVal S As String, Optional ByVal MaxLength As Integer = 0) As String
        If MaxLength > 0 And S.Length > MaxLength Then
            S = S.Substring(0, MaxLength)
        End If
        Return "'" + S.Replace("'", "''") + "'"
    End Function

    ''' <summary>
    ''' Lists one athlete's biathlon results with event, organizer, discipline and timing columns,
    ''' narrowed by level, disciplines, position and location. It opens and closes a connection of
    ''' its own.
    ''' </summary>
    Public Shared Function ResultsIndividual(ByVal IBUId As String, ByVal Level As String, ByVal Disciplines As String, ByVal FromSeason As String,
    ByVal ToSeason As String, ByVal Position As String, ByVal Location As String, ByVal OrderBy As String) As DataSet
        Dim DS As New DataSet("ResultsIndividual")
        Dim SB As New StringBuilder(1024)
        Dim I As Integer
        Dim DaBio As SqlDataAdapter
        Dim CmdBio As SqlCommand
        Dim SQLConn As New SqlConnection

        ConnectionOpen(SQLConn)

        SB.Append("select events.eventid, events.eventtypeid, events.seasonId, events.organizerid, events.suborganizerid, ORG1.Organizer AS org1, ORG1.NOC AS orgnoc1, ORG2.Organizer AS org2, ORG2.NOC AS orgnoc2, ")
        SB.Append("races.raceid, races.disId, disciplines.discipline, results.status, results.rnk, results.rank, results.bib, results.leg, athletes.reportfamilyname, athletes.reportgivenname, athletes.noc, results.resnoc, results.totaltime, results.behind, results.shootings, results.shootingtotal ")
        SB.Append("from results left outer join athletes on results.ibuid=athletes.ibuid left outer join races on results.raceid=races.raceid left outer join events on races.eventid=events.eventid LEFT OUTER JOIN dbo.organizers ORG1 ON dbo.Events.organizerID = ORG1.organizerID LEFT OUTER JOIN dbo.organizers ORG2 ON dbo.Events.SubOrganizerID = ORG2.organizerID left outer join disciplines on races.disid=disciplines.disid ")

        SB.Append("where results.ibuid=@IBUId ")
        SB.Append(" AND events.sportid='BT' ")

        ' Levels map to event codes. "OWG" keeps type OG; "WCH" keeps OG, or CH in zone WRL with
        ' class S; "JWCH" keeps class J, zone WRL and type CH. "WC" keeps class S in zone WRL with
        ' type OG, CH or CP, and "CC" keeps class S in zone CEU with type CH or CP. Any other
        ' Level adds no condition.
        Select Case Level
            Case "OWG"
                SB.Append("AND events.eventtypeid='OG' ")
            Case "WCH"
                SB.Append("AND (events.eventtypeid='OG' OR (events.eventtypeid='CH' AND events.eventzoneid='WRL' AND events.eventclassid='S')) ")
            Case "JWCH"
                SB.Append("AND (events.eventclassid='J' AND events.eventzoneid='WRL' and events.eventtypeid='CH') ")
            Case "WC"
                SB.Append("AND (events.eventclassid='S' AND events.eventzoneid='WRL' AND (events.eventtypeid='OG' or events.eventtypeid='CH' or events.eventtypeid='CP')) ")
            Case "CC"
                SB.Append("AND (events.eventclassid='S' AND events.eventzoneid='CEU' AND (events.eventtypeid='CH' or events.eventtypeid='CP')) ")
        End Select

        If Disciplines <> "" Then
            SB.Append("AND (")
            ' Disciplines is a run of two-character codes, each bound to its own parameter.
            ' Example: "SPPU" gives races.disId=@dis1 OR races.disId=@dis2 with 'SP' and 'PU'.
            ' Integer division drops an odd last character.
            For I = 1 To Disciplines.Length \ 2
                If I > 1 Then
                    SB.Append(" OR ")
                End If
                SB.Append("races.disId=@dis" & I.ToString)
            Next
            SB.Append(") ")
        End If

        Select Case Position
            Case "1", "1."
                ' rnk is converted after each '=' is replaced by a space, so a tied rank such as
                ' '=3' counts as 3. The exact places accept any status, while the T ranges require
                ' status 'Q'.
                SB.Append("AND (convert(int,replace(rnk,'=',' '))=1) ")
            Case "2", "2."
                SB.Append("AND (convert(int,replace(rnk,'=',' '))=2) ")
            Case "3", "3."
                SB.Append("AND (convert(int,replace(rnk,'=',' '))=3) ")
            Case "4", "4."

                SB.Append("AND (convert(int,replace(rnk,'=',' '))=4) ")
            Case "T3"
                SB.Append("AND (results.status='Q' AND convert(int,replace(rnk,'=',' '))<=3) ")
            Case "T10"
                SB.Append("AND (results.status='Q' AND convert(int,replace(rnk,'=',' '))<=10) ")
            Case "T30"
                SB.Append("AND (results.status='Q' AND convert(int,replace(rnk,'=',' '))<=30) ")
        End Select

        ' An empty Location or "all" in any casing adds no location condition. Any other value
        ' must match the organizer id or the sub-organizer id.
        If Location <> "" And Not Location.ToLower = "all" Then
            SB.Append("AND (EVENTS.organizerid=@Location or events.suborganizerid=@Location) ")
        End If

        ' Order "D" sorts by date, and any other value sorts by rank first.
        Select Case OrderBy
            Case "D"
                SB.Append("ORDER BY events.startdate, races.starttime ")
            Case Else
                SB.Append("ORDER BY results.rank, events.startdate, races.starttime ")
        End Select

        DaBio = New SqlDataAdapter
        CmdBio = New SqlCommand
        CmdBio.Connection = SQLConn

        CmdBio.CommandText = SB.ToString
        CmdBio.Parameters.AddWithValue("@IBUId", If(IBUId, ""))
        If Disciplines <> "" Then
            For I = 1 To Disciplines.Length \ 2
                CmdBio.Parameters.AddWithValue("@dis" & I.ToString, Disciplines.Substring((I - 1) * 2, 2))
            Next
        End If
        If Location <> "" And Not Location.ToLower = "all" Then
            CmdBio.Parameters.AddWithValue("@Location", Location)
        End If
        DaBio.SelectCommand = CmdBio
        DaBio.Fill(DS, "Results")
        SQLConn.Close()

        Return DS
    End Function

    ''' <summary>
    ''' Lists biathlon races with their event and organizer columns, narrowed like ResultsIndividual
    ''' by level, disciplines and location, and ordered by race start time then event start date.
    ''' </summary>
    Public Shared Function FindCompetitions(ByVal Level As String, ByVal Disciplines As String, ByVal Genders As String, ByVal FromSeason As String, _
     ByVal ToSeason As String, ByVal Location As String) As DataSet
        Dim DS As New DataSet("FindCompetitions")
        Dim SB As New StringBuilder(1024)
        Dim I As Integer
        Dim DaBio As SqlDataAdapter
        Dim CmdBio As SqlCommand
        Dim SQLConn As New SqlConnection

        ConnectionOpen(SQLConn)

        SB.Append("select events.eventid, events.eventtypeid, events.seasonId, events.organizerid, events.suborganizerid, ORG1.Organizer AS org1, ORG1.NOC AS orgnoc1, ORG2.Organizer AS org2, ORG2.NOC AS orgnoc2, ")
        SB.Append("races.*, disciplines.discipline ")
        SB.Append("from races left outer join events on races.eventid=events.eventid LEFT OUTER JOIN dbo.organizers ORG1 ON dbo.Events.organizerID = ORG1.organizerID LEFT OUTER JOIN dbo.organizers ORG2 ON dbo.Events.SubOrganizerID = ORG2.organizerID left outer join disciplines on races.disid=disciplines.disid ")

        SB.Append("WHERE events.sportid='BT' ")

        Select Case Level
            Case "OWG"
                SB.Append("AND events.eventtypeid='OG' ")
            Case "WCH"
                SB.Append("AND (events.eventtypeid='OG' OR (events.eventtypeid='CH' AND events.eventzoneid='WRL' AND events.eventclassid='S')) ")
            Case "JWCH"
                SB.Append("AND (events.eventclassid='J' AND events.eventzoneid='WRL' and events.eventtypeid='CH') ")
            Case "WC"
                SB.Append("AND (events.eventclassid='S' AND events.eventzoneid='WRL' AND (events.eventtypeid='OG' or events.eventtypeid='CH' or events.eventtypeid='CP')) ")
            Case "CC"
                SB.Append("AND (events.eventclassid='S' AND events.eventzoneid='CEU' AND (events.eventtypeid='CH' or events.eventtypeid='CP')) ")
        End Select

        If Disciplines <> "" Then
            SB.Append("AND (")
            For I = 1 To Disciplines.Length \ 2
                If I > 1 Then
                    SB.Append(" OR ")
                End If
                SB.Append("races.disId=@dis" & I.ToString)
            Next
            SB.Append(") ")
        End If

        If Location <> "" And Not Location.ToLower = "all" Then
            SB.Append("AND (EVENTS.organizerid=@Location or events.suborganizerid=@Location) ")
        End If

        SB.Append("ORDER BY races.starttime, events.startdate ")

        DaBio = New SqlDataAdapter
        CmdBio = New SqlCommand
        CmdBio.Connection = SQLConn

        CmdBio.CommandText = SB.ToString
        If Disciplines <> "" Then
            For I = 1 To Disciplines.Length \ 2
                CmdBio.Parameters.AddWithValue("@dis" & I.ToString, Disciplines.Substring((I - 1) * 2, 2))
            Next
        End If
        If Location <> "" And Not Location.ToLower = "all" Then
            CmdBio.Parameters.AddWithValue("@Location", Location)
        End If
        DaBio.SelectCommand = CmdBio
        DaBio.Fill(DS, "Competitions")
        SQLConn.Close()

        Return DS
    End Function

    Public Shared Function FormatShooting(ByVal S As String, ByVal Spare As String, ByVal IsRelay As Boolean, ByVal Leg As String) As String
        Dim SB As New StringBuilder(16)
        Dim I As Integer
        Try
            ' For a relay with no Leg, S and Spare each hold two two-character fields, which are
            ' trimmed of padding. For example, S " 1 3" with Spare " 2 5" gives
            ' "1+2&nbsp;&nbsp;3+5". Without a four-character Spare, only S's fields are shown.
            If IsRelay Then
                If Leg = "" Then
                    If Spare.Length = 4 Then
                        SB.Append(S.Substring(0, 2).Trim + "+" + Spare.Substring(0, 2).Trim)
                        SB.Append("&nbsp;&nbsp;")
                        SB.Append(S.Substring(2, 2).Trim + "+" + Spare.Substring(2, 2).Trim)
                    Else
                        SB.Append(S.Substring(0, 2).Trim)
                        SB.Append("&nbsp;&nbsp;")
                        SB.Append(S.Substring(2, 2).Trim)
                    End If
                Else
                    ' Example leg: S "10" and Spare "32" give "1+3&nbsp;&nbsp;0+2".
                    If Spare.Length = 2 Then
                        SB.Append(S.Substring(0, 1) + "+" + Spare.Substring(0, 1))
                        SB.Append("&nbsp;&nbsp;")
                        SB.Append(S.Substring(1, 1) + "+" + Spare.Substring(1, 1))
                    Else
                        SB.Append(S.Substring(0, 1))
                        SB.Append("&nbsp;&nbsp;")
                        SB.Append(S.Substring(1, 1))
                    End If
                End If
            Else
                ' Outside relays, each character of S is joined with "+", so "0120" gives
                ' "0+1+2+0".
                For I = 1 To S.Length
                    If SB.Length > 0 Then
                        SB.Append("+")
                    End If
                    SB.Append(S(I - 1))
                Next
            End If
        Catch ex As Exception
        End Try
        ' A string too short for its Substring calls ends the formatting early, and the text built
        ' so far is returned.
        Return SB.ToString
    End Function

    Public Shared Function FormatShootingTotal(ByVal S As String) As String
        Return S

    End Function

    Public Shared Function DisciplineFromId(ByVal Id As String, Optional ByVal ShortDis As Boolean = False) As String
        ' Codes are matched without regard to case, and MS and MB share the mass start names. An
        ' unknown code comes back as it was given, in its original casing.
        If ShortDis Then
            Select Case Id.ToUpper
                Case "SP"
                    Return "Spr"
                Case "IN"
                    Return "Ind"
                Case "PU"
                    Return "Pur"
                Case "MS", "MB"
                    Return "Mas"
                Case "RL"
                    Return "Rel"
                Case "TM"
                    Return "Tea"
                Case "PT"
                    Return "Ptr"
                Case Else
                    Return Id
            End Select
        End If

        Select Case Id.ToUpper
            Case "SP"
                Return "Sprint"
            Case "IN"
                Return "Individual"
            Case "PU"
                Return "Pursuit"
            Case "MS", "MB"
                Return "Mass Start"
            Case "RL"
                Return "Relay"
            Case "TM"
                Return "Team"
            Case "PT"
                Return "Patrol"
            Case Else
                Return Id
        End Select
    End Function

    Public Shared Function EventFromId(ByVal RaceId As String) As String
        ' Reads the race id by position: sport at 1-2, class at 7, zone at 8-10, type at 11-12 and
        ' a number at 13-14, skipping the season at 3-6. Example: an id starting "BT0203SWRLCP05"
        ' gives the key "BT S WRL CP" and "World Cup 5". A number of 0, or one that does not
        ' convert, shows plain "World Cup", and unknown keys return the spaced key itself.
        Dim Evnt As String = RaceId.Substring(0, 2) + " " + RaceId.Substring(6, 1) + " " + RaceId.Substring(7, 3) + " " + RaceId.Substring(10, 2)
        Dim nr As Integer

        Try
            nr = CInt(RaceId.Substring(12, 2))
        Catch ex As Exception
        End Try

        Select Case Evnt

            Case "BT S WRL CP"  ' World Cup
                If nr > 0 Then
                    Return "World Cup " & nr.ToString
                Else
                    Return "World Cup"
                End If
            Case "BT S CEU CP"  ' European Cup
                If nr > 0 Then
                    Return "European Cup " & nr.ToString
                Else
                    Return "European Cup"
                End If
            Case "BT S CEU CH"  ' European Champ.
                Return "European Champ."
            Case "BT S WRL CH"  ' World Champ.
                Return "World Champ."
            Case "BT S WRL OG"  ' Olympic Games
                Return "Olympic Games"
            Case "BT S WRL MC"
                Return "CISM"
            Case "BT J WRL CH"
                Return "Junior World Ch."
            Case "BT S WRL MC"
                Return "CISM"
            Case "BT S WRL UC"
                Return "Universiade"
            Case Else
                Return Evnt
        End Select

    End Function

    Public Shared Function FormatDate(ByVal D As Date) As String
        ' Uses English month abbreviations whatever the current culture, so 5 Dec 2008 gives "05
        ' Dec 2008".
        Dim dateFormat As DateTimeFormatInfo = CType(CultureInfo.CreateSpecificCulture("en-US").DateTimeFormat.Clone(), DateTimeFormatInfo)
        Return D.ToString("dd MMM yyyy", dateFormat)
    End Function

    ''' <summary>
    ''' Fills a web DropDownList from Query, with an optional first item NullText whose value is
    ''' empty, and selects the item whose value equals DefaultValue. A passed connection must
    ''' already be open and stays open. With Nothing, a connection is created, closed, and set back
    ''' to Nothing.
    ''' </summary>
    Public Shared Sub BindDropDownList(ByRef DDL As DropDownList, ByVal ValueField As String, ByVal TextField As String, ByVal Query As String, _
            ByRef SQLConn As SqlConnection, ByVal NullText As String, ByVal DefaultValue As String)

        Dim KeepOpen As Boolean = False
        If SQLConn Is Nothing Then
            SQLConn = New SqlConnection
            KeepOpen = True
            ConnectionOpen(SQLConn)
        End If

        Dim SQLCmd As New SqlClient.SqlCommand(Query, SQLConn)
        Dim SQLData As SqlClient.SqlDataReader = SQLCmd.ExecuteReader

        DDL.Items.Clear()

        If NullText <> "" Then DDL.Items.Add(New ListItem(NullText, ""))

        While SQLData.Read
            ' TextField and ValueField must be non-NULL in every row, because CStr of DBNull
            ' throws and leaves the reader open.
            DDL.Items.Add(New ListItem(CStr(SQLData(TextField)), CStr(SQLData(ValueField))))
            If DefaultValue <> "" AndAlso DefaultValue = CStr(SQLData(ValueField)) Then
                DDL.Items(DDL.Items.Count - 1).Selected = True
            End If
        End While
        SQLData.Close()
        If KeepOpen Then
            SQLConn.Close()
            SQLConn = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Fills a Windows Forms ComboBox with two-element string arrays from Query, text first and
    ''' value second. Connection handling matches BindDropDownList.
    ''' </summary>
    Public Shared Sub BindCombolist(ByRef CMB As System.Windows.Forms.ComboBox, ByVal ValueField As String, ByVal TextField As String, ByVal Query As String, _
            ByRef SQLConn As SqlConnection, ByVal NullText As String, ByVal DefaultValue As String)

        Dim KeepOpen As Boolean = False
        If SQLConn Is Nothing Then
            SQLConn = New SqlConnection
            KeepOpen = True
            ConnectionOpen(SQLConn)
        End If

        Dim SQLCmd As New SqlClient.SqlCommand(Query, SQLConn)
        Dim SQLData As SqlClient.SqlDataReader = SQLCmd.ExecuteReader

        CMB.Items.Clear()

        While SQLData.Read
            CMB.Items.Add(New String() {CStr(SQLData(TextField)), CStr(SQLData(ValueField))})
        End While
        SQLData.Close()
        If KeepOpen Then
            SQLConn.Close()
            SQLConn = Nothing
        End If
    End Sub

End Class
