' Holds the times daily, weekly and monthly maintenance last ran, read from the Maintenance table,
' and reports which are due. Callers check the Due methods, run the work, then call the matching
' Reset.
Option Strict On

Namespace Models
Public Class Maintenance
    Inherits ObjectCrud(Of Maintenance)

    Private Const TableName As String = "Maintenance"

    Public Property ComputerName As String
    Public Property Daily As Date
    Public Property MaintenanceID As Integer
    Public Property Monthly As Date
    Public Property Weekly As Date

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Fills the properties from the row returned by the query, whatever withData is.
    ''' </summary>
    Public Sub New(withData As Boolean)
        MyBase.New(TableName)
        Dim dr = GetDataRow("Select * from Maintenance")
        ParseDr(dr, Me)
    End Sub

    Public Function DailyDue() As Boolean
        ' A run at 09:00 becomes due just after 09:00 the next day, compared with local time.
        Return Daily.AddDays(1) < Now
    End Function

    Public Function WeeklyDue() As Boolean
        Return Weekly.AddDays(7) < Now
    End Function

    Public Function MonthlyDue() As Boolean
        ' AddMonths clamps to month length, so a run on the 31st becomes due after the last day of
        ' a shorter next month.
        Return Monthly.AddMonths(1) < Now
    End Function

    Public Sub ResetDaily()
        Daily = Now
    End Sub

    Public Sub ResetWeekly()
        Weekly = Now
    End Sub

    Public Sub ResetMonthly()
        Monthly = Now
    End Sub

    Public Function MaintenanceDue() As Boolean
        Return DailyDue() OrElse
            WeeklyDue() OrElse MonthlyDue()
    End Function
End Class
End Namespace
