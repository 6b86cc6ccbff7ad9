Imports DAL.StringProcessing
Imports System.Runtime.CompilerServices
Imports System.Text

''' <summary>
'''     Come here to get all your date stuff done!
''' </summary>
Public Module MyDateAndTime

    Private _serverTimeRetrievalDate As Date
    Private _serverTime As Date

    ''' <summary>
    '''     Generate a string that tells the user which week they are in with regards to a Baby Due Date
    ''' </summary>
    ''' <param name="babyDueDate">Due Date</param>
    Public Function BabyDueIn(babyDueDate As Date) As String

        Dim sb As StringBuilder = New StringBuilder
        Dim days, weeks, remainderDays As Integer

        ' Find our DD difference from today in days and weeks
        days = DateDiff(DateInterval.Day, Date.Today, babyDueDate) ' difference in days
        ' Truncate rounds toward zero, so weeks and remainderDays keep the sign of days. For
        ' example, 17 days gives 2 weeks 3 days, and -10 days gives -1 week and -3 days.
        weeks = Math.Truncate(DateDiff(DateInterval.Day, Date.Today, babyDueDate) / 7) ' difference in weeks
        remainderDays = days - (7 * weeks)

        ' If we select a due date in the past, the calculation will include a negative weeks difference.
        ' We should avoid telling the user negative weeks and negative days
        weeks = Math.Abs(weeks)
        remainderDays = Math.Abs(remainderDays)

        ' If in past, show weeks first
        If weeks <> 0 Then sb.Append(weeks.ToString)
        If weeks = 1 Then sb.Append(" week ")
        If weeks > 1 Then sb.Append(" weeks ")

        If remainderDays <> 0 Then sb.Append(remainderDays.ToString)
        If remainderDays = 1 Then sb.Append(" day ")
        If remainderDays > 1 Then sb.Append(" days ")


        ' Make sure we say something about today
        If days = 0 Then sb.Append("TODAY!")
        ' Past dates keep the week and day text before this, e.g. "1 week 3 days Post Term". At
        ' exactly 0 days only "TODAY!" is written.
        If days < 0 Then sb.Append("Post Term")

        ' Let's go!
        Return sb.ToString

    End Function

    ''' <summary>
    '''     Returns the next date (relative to from) that falls on desiredDayOfWeek.
    '''     By default if starts calculating from today.
    ''' </summary>
    <Extension()>
    Public Function NextDayOfWeek(desiredDayOfWeek As DayOfWeek,
                                  Optional from As Date = #1/1/1900#) As Date
        ' An optional Date needs a constant default, so #1/1/1900# means "not given". Passing that
        ' exact date also uses Date.Now, time of day included.
        If from = #1/1/1900# Then from = Date.Now

        Dim daysToAdd As Integer = CInt(from.DayOfWeek)
        Dim desiredDay As Integer = CInt(desiredDayOfWeek)

        ' The result is always after from. If from already falls on the desired day, it moves a
        ' full week ahead: Monday to Monday is +7, Monday to Wednesday is +2.
        If desiredDay <= daysToAdd Then desiredDay += 7
        Return from.AddDays(desiredDay - daysToAdd)
    End Function


    ''' <summary>
    '''     Returns the number of days (inclusive of start and end date) between two dates.
    ''' </summary>
    Public Function GetDaysDuration(fromDate As Date, toDate As Date) As Integer
        ' Times of day are ignored. The same date gives 1, the 1st to the 3rd gives 3, and a
        ' toDate before fromDate gives 0 or less.
        Return (toDate.Date - fromDate.Date).Days + 1
    End Function

    ''' <summary>
    ''' Produces a string like "1 week, 2 days ago", which focuses on human understandability.
    ''' </summary>
    ''' <param name="earlyLate">
    ''' When False: "1 day ago"
    ''' When True: "1 day late"
    ''' </param>
    <Extension()>
    Public Function HumanizeTimespan(ts As TimeSpan, Optional earlyLate As Boolean = False) As String
        ' Units are computed from the magnitude. InOrAgo takes the direction from the sign of the
        ' original ts.
        Dim t = ts.Duration()
        Dim s As String

        ' Above 7 days the text is weeks plus days, e.g. 10.6 days gives 1 week and 4 days (3.6
        ' rounds to 4).
        If t.TotalDays > 7 Then
            Dim weeks = CInt(Math.Floor(t.TotalDays / 7))
            Dim days = CInt(Math.Round(t.TotalDays Mod 7))
            s = FormatHumanizeTimespan(ts, weeks, "week", days, "day", earlyLate)
        ElseIf t.TotalHours > 24 Then
            Dim days = CInt(Math.Floor(t.TotalDays))
            Dim hours = t.Hours
            s = FormatHumanizeTimespan(ts, days, "day", hours, "hour", earlyLate)
        ElseIf t.TotalMinutes > 60 Then
            Dim hours = CInt(Math.Floor(t.TotalHours))
            Dim minutes = t.Minutes
            s = FormatHumanizeTimespan(ts, hours, "hour", minutes, "minute", earlyLate)
        Else
            Dim minutes = CInt(Math.Round(t.TotalMinutes))
            s = InOrAgo(ts, PluralizeAsRequired(minutes, "minute"), earlyLate)
        End If

        Return s
    End Function

    Private Function FormatHumanizeTimespan(ts As TimeSpan,
                                            value1 As Integer, unit1 As String,
                                            value2 As Integer, unit2 As String,
                                            earlyLate As Boolean) As String
        Dim s = PluralizeAsRequired(value1, unit1)
        ' A zero second unit is left out, giving "2 weeks" rather than "2 weeks, 0 days".
        If value2 <> 0 Then s = String.Format("{0}, {1}", s, PluralizeAsRequired(value2, unit2))
        Return InOrAgo(ts, s, earlyLate)
    End Function

    Private Function InOrAgo(ts As TimeSpan, s As String, earlyLate As Boolean) As String
        If earlyLate Then
            ' A negative span means the past ("late" / "ago"). Zero or positive means the future
            ' ("early" / "in").
            If ts.Ticks < 0 Then
                Return String.Format("{0} late", s)
            Else
                Return String.Format("{0} early", s)
            End If
        Else
            If ts.Ticks < 0 Then
                Return String.Format("{0} ago", s)
            Else
                Return String.Format("in {0}", s)
            End If

        End If
    End Function

    ''' <summary>
    '''     Gets a string that gives you the number of years and months and... duration
    '''     from a given date of birth until today.
    ''' </summary>
    Public Function GetPrettyAge(dobObj As Object) As String
        Try
            Dim dob = Clean.CleanDate(dobObj, #1/1/1753#, #12/31/9999#).Date

            ' Determine most recent and next upcoming birthday.
            Dim nearBirthday = GetNearBirthday(dob)
            Dim today = Now.Date
            ' A birthday falling today is not < today, so lastBd becomes a year ago and
            ' daysUntilNextBd is 0, which triggers the TODAY return.
            Dim lastBd = If(nearBirthday < today, nearBirthday, nearBirthday.AddYears(-1))
            Dim daysSinceLastBd = CInt((today - lastBd).TotalDays)
            Dim daysUntilNextBd = CInt((lastBd.AddYears(1) - today).TotalDays)

            ' If upcoming birthday is next financial year, record that as a separate number here.
            ' Otherwise set to 0.
            Dim daysUntilNextFy = If(lastBd.Year <> today.Year, daysUntilNextBd, 0)
            Dim isNextBirthdayNextFy = daysUntilNextFy <> 0

            ' Use a cheeky reduced back year value (minus one if applicable) to number of whole years that
            ' has elapsed since DOB.
            Dim dobYear = (today.Year - dob.Year) - If(isNextBirthdayNextFy, 1, 0)

            ' Month difference with potential carry-over adjustment based on date.
            Dim dobMonth = (today.Month - dob.Month) - If(today.Day >= dob.Day, 0, 1)

            ' If DOB month intercedes current month (even with a carry over adjustment) then factor in those past months from the previous year.
            dobMonth = If(dobMonth < 0, dobMonth + 12, dobMonth)

            Dim age = New StringBuilder

            If daysUntilNextBd = 0 Then Return $"{dobYear}y TODAY"

            age.AppendFormat("{0}y {1}m", dobYear, dobMonth)

            ' daysSinceLastBd plus daysUntilNextBd is a whole year, so at most one of these two
            ' suffixes is added.
            If daysSinceLastBd < 21 Then
                age.AppendFormat(" ({0} days)", daysSinceLastBd)
            End If

            If daysUntilNextBd < 21 Then
                age.AppendFormat(" ({0} days)", daysUntilNextBd)
            End If

            Return age.ToString
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the birthday in the current year.
    ''' If the person was born on Feb 29th and that date does not exist this year,
    ''' Feb 28th is used instead.
    ''' </summary>
    Private Function GetNearBirthday(dob As Date) As Date

        Try
            ' New Date throws for 29 Feb in a non-leap year. Only that case is retried as 28 Feb;
            ' any other failure is rethrown.
            Return New Date(Now.Year, dob.Month, dob.Day)
        Catch ex As Exception
            If dob.Month = 2 AndAlso dob.Day = 29 Then
                dob = New Date(dob.Year, 2, 28)
                Return GetNearBirthday(dob)
            Else
                Throw
            End If
        End Try
    End Function

    ''' <summary>
    ''' Given a date, returns the first day of the week.
    ''' The first day of the week may be specified.
    ''' </summary>
    <Extension>
    Public Function StartOfWeek(dt As Date, Optional start As DayOfWeek = DayOfWeek.Monday) As Date

        ' Adding 7 before Mod keeps diff in the range 0 to 6 when dt's day comes before start. For
        ' example, Sunday(0) with a Monday(1) start gives 6, stepping back to the previous Monday.
        Dim diff As Integer = (7 + (dt.DayOfWeek - start)) Mod 7
        Return dt.AddDays(-1 * diff).Date()
    End Function


    ''' <summary>
    ''' Pull down the datetime from our server. Useful for time sensitive operations.
    ''' </summary>
    ''' <param name="maxAgeMs">Return a cached result if possible, but only if the last updated server time is no older than this value in milliseconds.</param>
    Public Function GetServerTime(Optional maxAgeMs As Integer = 100) As Date

        ' The cached value is reused only if it was fetched within maxAgeMs by the local clock. A
        ' maxAgeMs of 0 or less always queries.
        If _serverTimeRetrievalDate > Now.AddMilliseconds(-maxAgeMs) Then Return _serverTime

        Dim sql = "SELECT GETDATE()"
        _serverTime = DatabaseUtils.ExecuteScalarAsDate(sql)
        _serverTimeRetrievalDate = Now
        Return _serverTime
    End Function


    Public Enum SpecialDates
        LongTimeAgo
        StartOfLastMonth
        EndOfLastMonth
        StartOfLastFinancialYear
        EndOfLastFinancialYear
    End Enum

    ''' <summary>
    '''     Creates the more informal dates used on the receptionist page
    ''' </summary>
    ''' <param name="specialDate">Enumeration of the date type you want to retrieve</param>
    Public Function GetSpecialDate(specialDate As SpecialDates) As Date

        Dim date1 As Date

        Select Case specialDate
            Case SpecialDates.LongTimeAgo
                ' Used in records like transactions, anything that didn't exist when the program started
                ' Returns JAN 1 2000
                date1 = #1/1/2000#

            Case SpecialDates.StartOfLastMonth
                ' Work out last month and roll back until the first of the month
                date1 = GetSpecialDate(SpecialDates.EndOfLastMonth)
                ' Moving to the 1st of this month before subtracting a month avoids day clamping.
                ' Subtracting a month from 31/5 would give 30/4, not 1/4.
                date1 = date1.AddDays(1)
                date1 = date1.AddMonths(-1)
                ' Returns 1/5/2009 if today is 3/6/2009

            Case SpecialDates.EndOfLastMonth
                ' Roll date back until first of this month, therefore being the last of last month
                date1 = Today()
                ' Subtracting today's day number lands on the last day of the previous month,
                ' whatever its length.
                date1 = date1.AddDays(-Today().Day)
                ' Returns 31/5/2009 if today is 3/6/2009

            Case SpecialDates.StartOfLastFinancialYear
                ' If after June, return 1st July of the previous year
                ' If before July, return 1st July two years ago

                If Now.Month > 6 Then
                    date1 = New Date(Now.Year - 1, 7, 1)
                Else
                    date1 = New Date(Now.Year - 2, 7, 1)
                End If

            Case SpecialDates.EndOfLastFinancialYear
                ' If month after June, return 30 june this year
                ' If month before July, return 30th june previous year
                If Now.Month > 6 Then
                    date1 = New Date(Now.Year, 6, 30)
                Else
                    date1 = New Date(Now.Year - 1, 6, 30)
                End If

            Case Else
                ' Otherwise 0 hours, 0 minutes, 0 days...
                date1 = #12:00:00 AM#
        End Select

        Return date1


    End Function

End Module
