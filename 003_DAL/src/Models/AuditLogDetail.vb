Namespace Models
''' <summary>
''' One changed column of an audited row, with its old and new value as text.
''' </summary>
Public Class AuditLogDetail
    Inherits ObjectCrud(Of AuditLogDetail)

    Private Const TableName As String = "AuditLogDetails"

    Public Property AuditLogDetailID As Guid
    Public Property AuditLogID As Guid
    Public Property ColumnName As String
    Public Property NewValue As String
    Public Property OldValue As String
    Public Property RecordID As Guid

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        AuditLogDetailID = Guid.NewGuid()
    End Sub

    ''' <summary>
    ''' The value of the row's key column also names the audited record.
    ''' </summary>
    Public Sub SetOldValue(value As Object, isId As Boolean)
        OldValue = ValueToString(value)
        If isId Then RecordID = Clean.CleanGuid(value)
    End Sub

    Public Sub SetNewValue(value As Object, isId As Boolean)
        NewValue = ValueToString(value)
        If isId Then RecordID = Clean.CleanGuid(value)
    End Sub

    Private Shared Function ValueToString(value As Object) As String
        If TypeOf value Is Date Then Return CDate(value).ToString("yyyy-MM-dd HH:mm:ss")
        Return Clean.CleanString(value, Nothing)
    End Function

End Class
End Namespace
