Imports Newtonsoft.Json

Namespace Models
Public Class ReconcileSettings

    ''' <summary>
    ''' Serializes every public property, including the Schedule list, with default Json.NET
    ''' settings. FromJson reads this string back.
    ''' </summary>
    Public Overloads Function GetJson() As String
        Return JsonConvert.SerializeObject(Me)
    End Function

    ''' <summary>
    ''' Blank input, or any deserialization failure, gives a fresh default instance with seven
    ''' included days. ObjectCreationHandling.Replace is required because the constructor already
    ''' fills Schedule with seven items. Without Replace, Json.NET would reuse that list and append
    ''' the stored items, leaving fourteen entries.
    ''' </summary>
    Public Shared Function FromJson(json As String) As ReconcileSettings
        If String.IsNullOrWhiteSpace(json) Then
            Return New ReconcileSettings()
        End If

        Try
            Return JsonConvert.DeserializeObject(Of ReconcileSettings)(json, New JsonSerializerSettings With {.ObjectCreationHandling = ObjectCreationHandling.Replace})
        Catch
            Return New ReconcileSettings()
        End Try
    End Function

    Public Sub SetInterval(newInterval As Intervals)
        Me.Interval = newInterval.ToString
    End Sub

    ''' <summary>
    ''' If TryParse fails, its result is reset to 0, which is None. For example, "Daily" returns
    ''' Daily, while "Weekly" returns None.
    ''' </summary>
    Public Function GetInterval() As Intervals
        If (String.IsNullOrEmpty(Me.Interval)) Then Return Intervals.None
        Dim result As Intervals
        [Enum].TryParse(Of Intervals)(Interval, result)
        Return result
    End Function

    Public Enum Intervals
        None
        All
        Daily
        Schedule
    End Enum

    Public Sub New()
        InitSchedule()
    End Sub

    ''' <summary>
    ''' Builds one item for each day number 0 to 6, counted from Sunday as in DayOfWeek. Every item
    ''' is included and set to midnight today, so each slot's time of day is 00:00. Calling this
    ''' again discards any schedule already held.
    ''' </summary>
    Public Sub InitSchedule()
        Me.Schedule = New List(Of ScheduleItem)
        For idx = 0 To 6
            Me.Schedule.Add(New ScheduleItem(idx))
        Next
    End Sub
    Public Enum AccumulationIntervals
        None
        Daily
        Weekly
    End Enum

    ''' <summary>
    ''' The first pass scans Sunday to Saturday of lastDate's week and returns the first included
    ''' slot strictly later than lastDate. The second pass repeats the scan using the last candidate
    ''' plus seven days. Example: lastDate is Wednesday 10:00 and only Monday 09:30 is included. The
    ''' first pass gives Monday 09:30 of the same week, which is not later. The second pass gives
    ''' the following Monday 09:30.
    ''' </summary>
    Public Function NextDate(lastDate As Date) As Date
        'compare weekly
        For i = 0 To 6
            Dim day = Me.Schedule.First(Function(si) si.DayNumber = i)
            If Not day.Include Then Continue For
            NextDate = day.Date(lastDate, TimeZone)
            If NextDate > lastDate Then Return NextDate
        Next

        Dim nextWeek = NextDate.AddDays(7)
        For i = 0 To 6
            Dim day = Me.Schedule.First(Function(si) si.DayNumber = i)
            If Not day.Include Then Continue For
            NextDate = day.Date(nextWeek, TimeZone)
            If NextDate > lastDate Then Return NextDate
        Next

        Throw New Exception("No days selected in schedule")
    End Function

    Public Class ScheduleItem
        Public Property DayNumber As Integer

        Public Property Include As Boolean
        Public Property SpecificTime As Boolean

        Public Property Time As Date

        Public Function GetDayName() As String
            Return CType(Me.DayNumber, DayOfWeek).ToString
        End Function

        ''' <summary>
        ''' A name that does not parse leaves DayNumber at 0, which is Sunday.
        ''' </summary>
        Public Sub SetDayName(dayName As String)
            Dim day As DayOfWeek
            [Enum].TryParse(Of DayOfWeek)(dayName, day)
            DayNumber = day
        End Sub

        Public Sub New(dayNumber)
            Me.DayNumber = dayNumber
            Me.Include = True
            Me.SpecificTime = False
            Me.Time = Today
        End Sub

        ''' <summary>
        ''' Converts dateInWeek into the schedule's time zone and steps back to that week's Sunday.
        ''' It then adds DayNumber days and the minute of day from Time, and converts the result
        ''' back to local time. Example: Wednesday the 14th steps back to Sunday the 11th; with
        ''' DayNumber 1 and Time 09:30 this gives Monday the 12th at 09:30 in that zone.
        ''' </summary>
        Public Function [Date](dateInWeek As Date, timeZone As String) As Date
            Dim fromTz = TimeZoneInfo.ConvertTimeBySystemTimeZoneId(dateInWeek, timeZone)
            Dim dateInWeekStart = fromTz.Date.AddDays(-fromTz.DayOfWeek)
            Dim minute = (Me.Time - Me.Time.Date).TotalMinutes
            Dim newDate = dateInWeekStart.AddDays(Me.DayNumber).AddMinutes(minute)
            Dim toLocal = TimeZoneInfo.ConvertTime(newDate, TimeZoneInfo.FindSystemTimeZoneById(timeZone), TimeZoneInfo.Local)
            Return toLocal
        End Function
    End Class
    Public Property Interval As String
    Public Property TimeZone As String
    Public Property Schedule As List(Of ScheduleItem)


    ''' <summary>
    ''' Number of days ago to export
    ''' </summary>
    ''' <returns></returns>
    Public Property DelayDays As Integer
    Public Property ExportPath As String

    Public Property LastGeneratedDate As Date
    Public Property XeroAccountNumber As String
End Class
End Namespace
