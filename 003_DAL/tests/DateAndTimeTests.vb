''' <summary>
''' Tests the date helpers: the due-date countdown text, the next given weekday after a time,
''' inclusive day counts, humanized time spans, age text with birthday notes, the start of a week,
''' and fixed report dates. Several cases build their inputs from Date.Today or Date.Now, so the
''' expectations hold on whatever day the tests run.
''' </summary>
Public Class DateAndTimeTests

    ''' <summary>
    ''' 17 days reads as 2 weeks 3 days with a trailing space, and 8 days uses the singular forms. A
    ''' due date of today gives TODAY!. A past date gives the same unsigned figures followed by Post
    ''' Term, so -10 gives 1 week 3 days Post Term.
    ''' </summary>
    <Theory>
    <InlineData(17, "2 weeks 3 days ")>
    <InlineData(8, "1 week 1 day ")>
    <InlineData(0, "TODAY!")>
    <InlineData(-10, "1 week 3 days Post Term")>
    Public Sub BabyDueInGivesWeeksAndDaysWithoutSign(days As Integer, expected As String)
        Assert.Equal(expected, BabyDueIn(Date.Today.AddDays(days)))
    End Sub

    ''' <summary>
    ''' From Monday 1 Jan 2024 at 09:30, the result keeps the time of day and is always later.
    ''' Asking for Monday gives the 8th, not the 1st, and Sunday gives the 7th.
    ''' </summary>
    <Theory>
    <InlineData(DayOfWeek.Monday, 8)>
    <InlineData(DayOfWeek.Wednesday, 3)>
    <InlineData(DayOfWeek.Sunday, 7)>
    Public Sub NextDayOfWeekIsAlwaysAfterFrom(day As DayOfWeek, expectedDay As Integer)
        Assert.Equal(New Date(2024, 1, expectedDay, 9, 30, 0), day.NextDayOfWeek(New Date(2024, 1, 1, 9, 30, 0)))
    End Sub

    <Fact>
    Public Sub NextDayOfWeekStartsFromNowByDefault()
        Dim before = Date.Now
        Dim d = DayOfWeek.Friday.NextDayOfWeek()
        Assert.Equal(DayOfWeek.Friday, d.DayOfWeek)
        ' With no start time it counts from now, so the result lands between one and seven days
        ' ahead.
        Assert.InRange(d, before.AddDays(1), Date.Now.AddDays(7))
    End Sub

    ''' <summary>
    ''' Days are counted by calendar date with both ends included. 23:00 back to 01:00 on the same
    ''' day gives 1, and the 1st to the 3rd gives 3. The 3rd back to the 1st gives -1, not -3.
    ''' </summary>
    <Theory>
    <InlineData("2024-01-01 23:00", "2024-01-01 01:00", 1)>
    <InlineData("2024-01-01 23:00", "2024-01-03 01:00", 3)>
    <InlineData("2024-01-03", "2024-01-01", -1)>
    Public Sub GetDaysDurationCountsBothEnds(fromDate As String, toDate As String, expected As Integer)
        Assert.Equal(expected, GetDaysDuration(Date.Parse(fromDate), Date.Parse(toDate)))
    End Sub

    ''' <summary>
    ''' Units step down with size: 15264 minutes (about 10.6 days) gives 1 week, 4 days, so the last
    ''' unit is rounded. 1560 minutes gives days and hours, and under a day gives hours and minutes.
    ''' A negative span reads as ago. With earlyLate set, the words become late and early, and zero
    ''' counts as early.
    ''' </summary>
    <Theory>
    <InlineData(15264, False, "in 1 week, 4 days")>
    <InlineData(-20160, False, "2 weeks ago")>
    <InlineData(1560, False, "in 1 day, 2 hours")>
    <InlineData(2520, False, "in 1 day, 18 hours")>
    <InlineData(125, False, "in 2 hours, 5 minutes")>
    <InlineData(100, False, "in 1 hour, 40 minutes")>
    <InlineData(-5, True, "5 minutes late")>
    <InlineData(0, True, "0 minutes early")>
    Public Sub HumanizeTimespanPicksUnitsAndDirection(minutes As Double, earlyLate As Boolean, expected As String)
        Assert.Equal(expected, TimeSpan.FromMinutes(minutes).HumanizeTimespan(earlyLate))
    End Sub

    ''' <summary>
    ''' Exactly 30 years ago today gives TODAY. A birthday 10 days past shows 30y 0m with the day
    ''' count. One due in 5 days shows 29y 11m with the days still to go.
    ''' </summary>
    <Theory>
    <InlineData(0, "30y TODAY")>
    <InlineData(-10, "30y 0m (10 days)")>
    <InlineData(5, "29y 11m (5 days)")>
    Public Sub GetPrettyAgeNotesRecentAndComingBirthdays(daysFromToday As Integer, expected As String)
        Assert.Equal(expected, GetPrettyAge(Date.Today.AddDays(daysFromToday).AddYears(-30)))
    End Sub

    <Fact>
    Public Sub GetPrettyAgeGivesMonthsAndTakesLeapDayBirthdays()
        Assert.Equal("30y 3m", GetPrettyAge(Date.Today.AddMonths(-3).AddYears(-30)))
        ' 29 Feb falls back to 28 Feb in a year without it.
        Dim y = Date.Today.Year
        Dim bd = New Date(y, 2, If(Date.IsLeapYear(y), 29, 28))
        ' The expected age is one less than the year difference until this year's birthday has
        ' come.
        Assert.StartsWith($"{y - 2000 - If(Date.Today < bd, 1, 0)}y ", GetPrettyAge(#2/29/2000#))
    End Sub

    ''' <summary>
    ''' The time of day is dropped. A date already on the start day stays on it, and any other date
    ''' steps back to the latest start day before it, so Wednesday 3 Jan with a Sunday start gives
    ''' 31 Dec 2023.
    ''' </summary>
    <Theory>
    <InlineData("2024-01-07 10:00", DayOfWeek.Monday, "2024-01-01")>
    <InlineData("2024-01-03 15:30", DayOfWeek.Monday, "2024-01-01")>
    <InlineData("2024-01-01", DayOfWeek.Monday, "2024-01-01")>
    <InlineData("2024-01-03", DayOfWeek.Sunday, "2023-12-31")>
    Public Sub StartOfWeekStepsBackToStartDay(dt As String, start As DayOfWeek, expected As String)
        Assert.Equal(Date.Parse(expected), Date.Parse(dt).StartOfWeek(start))
    End Sub

    <Fact>
    Public Sub SpecialDatesAreLastMonthAndLastFinancialYear()
        Assert.Equal(#1/1/2000#, GetSpecialDate(SpecialDates.LongTimeAgo))
        Dim endLm = GetSpecialDate(SpecialDates.EndOfLastMonth)
        Assert.Equal(New Date(Date.Today.Year, Date.Today.Month, 1), endLm.AddDays(1))
        Assert.Equal(New Date(endLm.Year, endLm.Month, 1), GetSpecialDate(SpecialDates.StartOfLastMonth))
        ' The financial year starts on 1 July. The last complete one started between one and two
        ' years before today, and it ends the day before the next start.
        Dim startFy = GetSpecialDate(SpecialDates.StartOfLastFinancialYear)
        Assert.Equal((7, 1), (startFy.Month, startFy.Day))
        Assert.InRange(Date.Today, startFy.AddYears(1), startFy.AddYears(2).AddDays(-1))
        Assert.Equal(startFy.AddYears(1).AddDays(-1), GetSpecialDate(SpecialDates.EndOfLastFinancialYear))
    End Sub

End Class
