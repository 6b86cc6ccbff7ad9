' Acts as a cross-process mutex kept in the Locks table, with one row per LockTypes name. A row is
' held while its Expires is later than the database's GetDate(), and its owner is the MachineName
' plus Pid pair that IsMine checks. GetLock makes sure the row exists, finds it while it is
' expired, claims it with an update that only applies while it is still expired, then re-reads it
' to confirm ownership. A holder calls RefreshLock before the duration runs out to keep the lock,
' and ReleaseLock to hand it back early.
Namespace Models
Public Class Lock
    Inherits ObjectCrud(Of Lock)

    ''' <summary>
    ''' The member name, not the number, is written to the Name column and matched in every query,
    ''' so renaming a member makes EnsureLockExists create a new row.
    ''' </summary>
    Public Enum LockTypes
        MailChimpIxmenex = 0
        CloudPatientCheck = 1
        AuditLogProcessing = 2
        WebUpdate = 3
        SesUpdate = 4
        LauncherUpdate = 5
    End Enum

    Private Const TableName As String = "Locks"

    Public Property Expires As Date
    Public Property LockID As Guid
    Public Property MachineName As String
    Public Property Name As String
    Public Property Pid As Integer

    Public Sub New(dr As Object)
        MyBase.New(dr, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        LockID = Guid.NewGuid
        MachineName = ""
        Name = ""
    End Sub

    Public Function IsMine() As Boolean
        Return MachineName = Environment.MachineName _
        AndAlso Pid = Process.GetCurrentProcess.Id
    End Function

    ''' <summary>
    ''' Setting Expires to the year 2000 puts it before the database clock, so GetOpenLock sees the
    ''' row as free again.
    ''' </summary>
    Public Sub Clear()
        MachineName = ""
        Pid = 0
        Expires = New Date(2000, 1, 1)
    End Sub

    ''' <summary>
    ''' Creates the row if missing, claims it only while it is still expired, then re-reads it. If
    ''' another process claimed it first, this claim changes nothing and this returns False.
    ''' </summary>
    Public Shared Function GetLock(ByVal type As LockTypes,
                                   ByVal duration As TimeSpan) As Boolean
        EnsureLockExists(type)
        Dim openLock = GetOpenLock(type)
        If openLock Is Nothing Then Return False

        With openLock
            Try
                .MachineName = Environment.MachineName
                .Pid = Process.GetCurrentProcess.Id
                .Expires = MyDateAndTime.GetServerTime(100) + duration
                ' The Expires < GetDate() condition means that if another process claimed the row
                ' after GetOpenLock read it, zero rows change.
                Dim cmd As New SqlClient.SqlCommand($"UPDATE {TableName} SET MachineName = @MachineName, Pid = @Pid, Expires = @Expires WHERE LockID = @LockID AND Expires < GetDate()")
                cmd.Parameters.AddWithValue("@MachineName", .MachineName)
                cmd.Parameters.AddWithValue("@Pid", .Pid)
                cmd.Parameters.AddWithValue("@Expires", .Expires)
                cmd.Parameters.AddWithValue("@LockID", .LockID)
                ' If anything in the Try throws, control falls through to the re-read below, which
                ' alone decides the result.
                If DatabaseUtils.ExecuteNonQuery(cmd) = 0 Then Return False
            Catch
            End Try
        End With

        ' The re-read only finds the row if it is now unexpired, and IsMine then confirms that
        ' this machine and process wrote it.
        Dim closedLock = GetClosedLock(type)
        Return If(closedLock Is Nothing, False, closedLock.IsMine)
    End Function

    ''' <summary>
    ''' Returns False once the lock has expired, even when this process was the last holder; the
    ''' caller must then use GetLock again.
    ''' </summary>
    Public Shared Function RefreshLock(type As LockTypes,
                                       duration As TimeSpan) As Boolean
        Dim datalock = GetClosedLock(type)
        If datalock Is Nothing Then Return False

        With datalock
            If Not .IsMine Then Return False
            .Expires = MyDateAndTime.GetServerTime(100) + duration
            .Save(True)
        End With

        Return True
    End Function

    ''' <summary>
    ''' Does nothing when the lock has already expired or belongs to another process.
    ''' </summary>
    Public Shared Sub ReleaseLock(type As LockTypes)
        Dim dataLock = GetClosedLock(type)
        If dataLock Is Nothing Then Return

        With dataLock
            If Not .IsMine Then Return
            .Clear()
            .Save(True)
        End With
    End Sub

    Private Shared Function GetClosedLock(type As LockTypes) As Lock
        Return GetOne($"Name = '{type}' AND Expires >= GetDate()")
    End Function

    Public Shared Function GetOpenLock(type As LockTypes) As Lock
        Return GetOne($"Name = '{type}' AND Expires < GetDate()")
    End Function

    ''' <summary>
    ''' A missing row is created with an expiry in the past, so the first GetLock can claim it at
    ''' once.
    ''' </summary>
    Private Shared Sub EnsureLockExists(type As LockTypes)
        Dim datalock = GetOne($"Name = '{type}'")
        If datalock IsNot Nothing Then Return

        datalock = New Lock()
        With datalock
            .Name = type.ToString
            .Expires = New Date(2000, 1, 1)
            .Save(True)
        End With
    End Sub

    Private Shared Function GetOne(Optional ByVal where As String = Nothing,
                                   Optional ByVal orderBy As String = Nothing) As Lock
        Return Lists(Of Lock).GetOne(TableName, where, orderBy)
    End Function

End Class
End Namespace
