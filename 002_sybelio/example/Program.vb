' The library's example: formats a race time with RaceTime, then lists a season's schedule from
' the database through SportDB (App.config names the server). Argument: a season id such as 2627.
Module Program

    Sub Main(ByVal Args As String())
        Dim Time As New RaceTime("1:02:03.456", 3)
        Console.WriteLine("Race time " & Time.FullTimeString.Trim & " shown to tenths: " & Time.ToString(1))

        Dim Season As String = If(Args.Length > 0, Args(0), "2627")
        Dim Schedule As DataSet = SportDB.Schedule("S" & Season, "")
        If SportDB.LastError <> "" Then Console.WriteLine(SportDB.LastError)
        Console.WriteLine("Schedule of season " & SportDB.FormatSeason(Season, True) & ":")
        For Each Race As DataRow In Schedule.Tables("Schedule").Rows
            Console.WriteLine(SportDB.RaceStartTime(CDate(Race("startTime"))) & "  " & SportDB.RaceTitle(Race) & ", " & Race("Venue") & " - " & SportDB.Organizer(Race))
        Next
    End Sub

End Module
