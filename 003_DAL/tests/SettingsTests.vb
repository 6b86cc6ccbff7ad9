Imports DAL.Models.ReconcileSettings

Public Class SettingsTests

    <Fact>
    Public Sub ReconcileSettingsJsonRoundTripKeepsEverything()
        Dim rs As New ReconcileSettings With {.TimeZone = "UTC", .DelayDays = 3, .ExportPath = "/x", .XeroAccountNumber = "090"}
        ' Schedule mode plus a changed day 2 entry check that each day's Include and Time survive
        ' GetJson and FromJson.
        rs.SetInterval(Intervals.Schedule)
        rs.Schedule(2).Include = False
        rs.Schedule(2).Time = Date.Today.AddHours(6)
        Dim back = ReconcileSettings.FromJson(rs.GetJson())
        Assert.Equal(Intervals.Schedule, back.GetInterval())
        Assert.Equal(("UTC", 3, "/x", "090"), (back.TimeZone, back.DelayDays, back.ExportPath, back.XeroAccountNumber))
        ' All seven days come back, and day 2 is looked up by DayNumber rather than by position.
        Assert.Equal(7, back.Schedule.Count)
        Dim tuesday = back.Schedule.First(Function(s) s.DayNumber = 2)
        Assert.False(tuesday.Include)
        Assert.Equal(Date.Today.AddHours(6), tuesday.Time)
    End Sub

    <Theory>
    <InlineData(Nothing)>
    <InlineData("{not json")>
    Public Sub ReconcileSettingsFromBadJsonGivesDefaults(json As String)
        ' Nothing and malformed JSON both give interval None and a full schedule numbered 0 to 6,
        ' instead of an error.
        Dim rs = ReconcileSettings.FromJson(json)
        Assert.Equal(Intervals.None, rs.GetInterval())
        Assert.Equal({0, 1, 2, 3, 4, 5, 6}, rs.Schedule.Select(Function(s) s.DayNumber))
    End Sub

    ''' <summary>
    ''' Builds a UTC schedule at the given hour. With no days listed every day is included;
    ''' otherwise only those day numbers are.
    ''' </summary>
    Private Shared Function Scheduled(hour As Integer, ParamArray days() As Integer) As ReconcileSettings
        Dim rs As New ReconcileSettings With {.TimeZone = "UTC"}
        For Each s In rs.Schedule
            s.Include = days.Length = 0 OrElse days.Contains(s.DayNumber)
            s.Time = Date.Today.AddHours(hour)
        Next
        Return rs
    End Function

    <Theory>
    <InlineData(6, "2024-01-03 00:00", "2024-01-03 06:00")>
    <InlineData(0, "2024-01-06 00:00", "2024-01-07 00:00")>
    <InlineData(6, "2024-01-03 10:00", "2024-01-04 06:00")>
    Public Sub NextDateIsTheFirstScheduledTimeAfterLastDate(hour As Integer, lastDate As String, expected As String)
        ' The result is strictly after lastDate. From midnight, hour 6 gives 06:00 that day, and
        ' from 10:00 it gives 06:00 the next day. Hour 0 from midnight gives the next midnight,
        ' because an equal time does not count.
        Assert.Equal(Date.Parse(expected), Scheduled(hour).NextDate(Date.Parse(lastDate)))
    End Sub

    <Fact>
    Public Sub NextDateUsesOnlyIncludedDays()
        ' With only day 5 included, a Wednesday leads to the Friday at midnight. Day 9 matches no
        ' entry, so no day is included and NextDate throws.
        Assert.Equal(#1/5/2024#, Scheduled(0, 5).NextDate(#1/3/2024#))
        Assert.Equal("No days selected in schedule", Assert.Throws(Of Exception)(Function() Scheduled(0, 9).NextDate(#1/3/2024#)).Message)
    End Sub

    <Fact>
    Public Sub NextDateIsTheScheduleZonesTimeInLocalTime()
        ' Thursday 17:30 in Sydney (UTC+11 in January) is Thursday 06:30 UTC.
        Dim rs = Scheduled(0, 4)
        rs.TimeZone = "Australia/Sydney"
        rs.Schedule(4).Time = #17:30#
        ' utc marks a wall time as UTC and converts it to local time, because NextDate takes and
        ' returns local times.
        Dim utc = Function(d As Date) Date.SpecifyKind(d, DateTimeKind.Utc).ToLocalTime()
        Assert.Equal(utc(#1/4/2024 6:30#), rs.NextDate(utc(#1/1/2024#)))
        ' From Thursday noon UTC that day's slot has already passed, so the answer is a week
        ' later.
        Assert.Equal(utc(#1/11/2024 6:30#), rs.NextDate(utc(#1/4/2024 12:00#)))
    End Sub

    <Theory>
    <InlineData("", "pending", "")>
    <InlineData("{not json", "pending", "")>
    <InlineData("{""Status"":""active""}", "active", "")>
    <InlineData("{""ApiKey"":""k1"",""Status"":""active""}", "active", "k1")>
    Public Sub MedipassSettingsReadJsonOrDefaults(json As String, status As String, apiKey As String)
        ' Empty or malformed JSON gives status "pending" and an empty key. ToString writes JSON
        ' that rebuilds the same values.
        Dim m As New MedipassSettings(json)
        Assert.Equal((status, apiKey), (m.Status, m.ApiKey))
        Dim back As New MedipassSettings(m.ToString())
        Assert.Equal((status, apiKey), (back.Status, back.ApiKey))
    End Sub

End Class
