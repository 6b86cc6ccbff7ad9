' Gives the EmailSms code access to system settings and sends errors and log entries to the
' ErrorReporter library, always tagged with the name "EmailSms".
Imports ErrorReporter
Imports DAL.Models

Module Config

    Public ReadOnly Property Ss As SystemSettings
        Get
            ' Each read of Ss calls the cached lookup again, because this module keeps no copy of
            ' the result.
            Return SystemSettings.GetCachedSystemSettings(10)
        End Get
    End Property

    Public Sub ReportError(source As String, ex As Exception, Optional additionalInfo As String() = Nothing)
        ' A new reporter is created on every call, and none is kept between calls.
        Dim err As New ErrorReporter.ErrorReporter("EmailSms", Nothing)
        err.SendError(source, ex, additionalInfo)
    End Sub

    Public Sub LogToFile(source As String, ex As Exception, Optional additionalInfo As List(Of String) = Nothing)
        ' The logger takes an array, so the list is copied into one, and a missing list is passed
        ' on as Nothing.
        Dim info As String() = If(additionalInfo Is Nothing, Nothing, additionalInfo.ToArray())
        ErrorReporter.ErrorLogger.LogToFile("EmailSms", source, ex, info, False)
    End Sub

    Public Sub LogToFile(source As String, message As String, Optional additionalInfo As List(Of String) = Nothing)
        Dim info As String() = If(additionalInfo Is Nothing, Nothing, additionalInfo.ToArray())
        ErrorReporter.ErrorLogger.LogToFile("EmailSms", source, message, info, False)
    End Sub

End Module
