Imports System.IO
Imports System.Text

Namespace Global.ErrorReporter
    ''' <summary>
    ''' Appends errors and messages to the application's log file under the suite's TempStorage
    ''' folder (Logs\app.log).
    ''' </summary>
    Public Class ErrorLogger

        ''' <summary>
        ''' Serialises appends from threads of this process, so two records never interleave in one
        ''' file; writes from other processes are not covered.
        ''' </summary>
        Private Shared ReadOnly WriteLock As New Object

        Public Shared Sub LogToFile(app As String, subject As String, ex As Exception, extraInfo As String(), showUser As Boolean)
            ' Exception.ToString carries the type, message, stack trace and inner exceptions. With
            ' no exception, the message line is left empty.
            LogToFile(app, subject, If(ex Is Nothing, "", ex.ToString()), extraInfo, showUser)
        End Sub

        Public Shared Sub LogToFile(app As String, subject As String, message As String, extraInfo As String(), showUser As Boolean)
            Dim sb As New StringBuilder()
            ' Each record is a header line with the time, the machine name in brackets and the
            ' subject, followed by the message and then one line per extra item.
            sb.AppendLine($"{Now:yyyy-MM-dd HH:mm:ss} [{Environment.MachineName}] {subject}")
            sb.AppendLine(message)
            For Each line In If(extraInfo, New String() {})
                sb.AppendLine(line)
            Next
            ' The echo to standard error happens before and outside the lock.
            If showUser Then Console.Error.Write(sb.ToString())
            SyncLock WriteLock
                File.AppendAllText(GetLogFileName(app), sb.ToString())
            End SyncLock
        End Sub

        Public Shared Function GetLogFileName(app As String) As String
            Return Path.Combine(DAL.FileUtils.GetSpecialDir(DAL.FileUtils.SpecialDir.TempStorage, "Logs"), $"{app}.log")
        End Function

    End Class

    ''' <summary>
    ''' Reports an application's errors. There is no error server: each report goes to the
    ''' application's log file.
    ''' </summary>
    Public Class ErrorReporter

        Private ReadOnly _appName As String
        Private ReadOnly _details As String

        Public Sub New(appName As String, details As String)
            _appName = appName
            _details = details
        End Sub

        Public Sub SendError(source As String, ex As Exception, Optional extraInfo As String() = Nothing)
            Dim info = If(extraInfo, New String() {}).ToList()
            ' The reporter's details become the first extra line of every report it sends. Reports
            ' are never echoed to the console.
            If Not String.IsNullOrEmpty(_details) Then info.Insert(0, _details)
            ErrorLogger.LogToFile(_appName, source, ex, info.ToArray(), False)
        End Sub

    End Class
End Namespace
