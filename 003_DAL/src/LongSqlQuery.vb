' Updates one column of a table in batches so that progress can be reported and the work stopped
' part-way. Execute first counts the matching rows. It then repeats a bounded UPDATE until a pass
' changes nothing or Cancel sets the shared flag. After each pass it raises ProgressUpdate with a
' percentage and an "x of y" message.
Imports System.ComponentModel

Public Class LongSqlQuery

    Public Property TableName As String
    Public Property IdName As String
    Public Property Key As String
    Public Property Value As String
    Public Property OldValue As String

    Public Property ChunkSize As Int32
    Public Event ProgressUpdate(progress As ProgressChangedEventArgs)

    Dim _cancel As Boolean
    Dim _progress As Int32

    Private Shared Function QuoteLiteral(text As String) As String
        Return If(text, "").Replace("'", "''")
    End Function

    Public Function Execute() As Int32
        ' A ChunkSize of zero means chunks of 100 rows.
        ChunkSize = If(ChunkSize = 0, 100, ChunkSize)

        ' When OldValue is set, only rows holding OldValue are targeted. Otherwise every row whose
        ' Key differs from Value is targeted. Each pass sets Key to Value, so updated rows leave
        ' the filter and the next TOP picks new ones.
        Dim whereClause = If(OldValue Is Nothing, String.Format("{0} <> '{1}'", Key, QuoteLiteral(Value)), String.Format("{0} = '{1}'", Key, QuoteLiteral(OldValue)))

        'get total rows
        Dim sql_count = String.Format("SELECT COUNT(*) FROM {0} WHERE {1}", TableName, whereClause)
        Dim itemCount = DatabaseUtils.ExecuteScalarAsInteger(sql_count)

        'exit if no rows to change
        If itemCount = 0 Then
            RaiseEvent ProgressUpdate(New ProgressChangedEventArgs(100, "Up to date"))
            Return 0
        End If

        Dim sql_update = String.Format("UPDATE {0} SET {1} = '{2}' WHERE {3} IN (SELECT TOP({4}) {3} FROM {0} WHERE {5})", TableName, Key, QuoteLiteral(Value), IdName, ChunkSize, whereClause)
        Dim count = 0
        Dim rowsAffected = 1
        ' The loop stops after the first pass that changes no rows, or before the next pass once
        ' Cancel has run. A pass that is already running completes.
        While rowsAffected > 0 AndAlso _cancel = False

            'update rows
            rowsAffected = DatabaseUtils.ExecuteNonQuery(sql_update)
            count += rowsAffected

            'calculate progress
            _progress = Convert.ToInt32(Math.Floor((count * 100) / itemCount))

            'send progress updates
            Dim message = String.Format("{0} of {1}", count, itemCount)
            Dim progressArgs = New ProgressChangedEventArgs(_progress, message)
            RaiseEvent ProgressUpdate(progressArgs)

        End While
        If _cancel Then
            RaiseEvent ProgressUpdate(New ProgressChangedEventArgs(_progress, "Cancelled"))
        End If

        Return count
    End Function

    Public Sub Cancel()
        _cancel = True
        RaiseEvent ProgressUpdate(New ProgressChangedEventArgs(_progress, "Cancelling..."))
    End Sub

End Class
