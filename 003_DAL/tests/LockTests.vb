''' <summary>
''' Tests the named lock kept as a row in the Locks table. They cover taking, refreshing and
''' releasing it, refusal while another machine or process holds it until it expires, and a race
''' with a claim made in another transaction. Row reads the lock's row directly, so each test can
''' check the holder's machine, Pid and expiry. Every test uses the one CloudPatientCheck lock and
''' leaves it free at the end.
''' </summary>
<Collection("Shared database state")>
Public Class LockTests

    Private Const Type As Lock.LockTypes = Lock.LockTypes.CloudPatientCheck
    Private Shared ReadOnly Minute As TimeSpan = TimeSpan.FromMinutes(1)

    Private Shared Function Row() As DataRow
        Return GetDataRow($"SELECT * FROM Locks WHERE Name = '{Type}'")
    End Function

    <Fact>
    Public Sub LockIsTakenRefreshedAndReleased()
        ' The holder is recorded as this machine and process, and a second GetLock from the same
        ' process is refused.
        Assert.True(Lock.GetLock(Type, Minute))
        Dim held = Row()
        Assert.Equal((Environment.MachineName, Process.GetCurrentProcess().Id), (held("MachineName"), held("Pid")))
        Assert.False(Lock.GetLock(Type, Minute))
        Assert.True(Lock.RefreshLock(Type, TimeSpan.FromMinutes(5)))
        ' Refreshing sets the expiry to the new length from now, so five minutes lands more than
        ' three past the one-minute expiry.
        Assert.True(Row()("Expires") > CDate(held("Expires")).AddMinutes(3))
        Lock.ReleaseLock(Type)
        ' Release blanks the holder and sets the expiry to 1 Jan 2000, after which this process
        ' can no longer refresh.
        Assert.Equal(("", 0, #1/1/2000#), (Row()("MachineName"), Row()("Pid"), Row()("Expires")))
        Assert.False(Lock.RefreshLock(Type, Minute))
    End Sub

    ''' <summary>
    ''' A different machine name or a different Pid each counts as another holder.
    ''' </summary>
    <Theory>
    <InlineData("MachineName = 'another-host'")>
    <InlineData("Pid = Pid + 1")>
    Public Sub LockOfAnotherProcessIsRefusedUntilItExpires(otherHolder As String)
        Assert.True(Lock.GetLock(Type, Minute))
        ExecuteNonQuery($"UPDATE Locks SET {otherHolder}, Expires = {ToSqlQueryDate(GetServerTime(0).AddSeconds(2))} WHERE Name = '{Type}'")
        Dim holder = Row().ItemArray
        Assert.False(Lock.GetLock(Type, Minute))
        Assert.False(Lock.RefreshLock(Type, Minute))
        Lock.ReleaseLock(Type)
        ' A release by a non-holder leaves the row exactly as it was.
        Assert.Equal(holder, Row().ItemArray)
        Threading.Thread.Sleep(2100)
        ' Once the 2-second expiry has passed, the lock can be taken over.
        Assert.True(Lock.GetLock(Type, Minute))
        Lock.ReleaseLock(Type)
    End Sub

    <Fact>
    Public Sub ClaimOfALockAnotherProcessTookMeanwhileIsRefused()
        Assert.True(Lock.GetLock(Type, Minute))
        Lock.ReleaseLock(Type)
        ' A separate connection lets the other claim keep its own open transaction on the Locks
        ' row.
        InitializeUserConnection(SqlUsers.SlApps.Workstation, False)
        Using conn As New SqlClient.SqlConnection(UserConnectionString)
            conn.Open()
            Dim other = conn.BeginTransaction()
            ExecuteNonQuery($"UPDATE Locks SET MachineName = 'another-host', Expires = {ToSqlQueryDate(GetServerTime(0).AddMinutes(1))} WHERE Name = '{Type}'", conn, other)
            ' GetLock reads the lock open, then its claim waits on the row until the other claim is saved.
            Dim mine = Threading.Tasks.Task.Run(Function() Lock.GetLock(Type, Minute))
            Threading.Thread.Sleep(1000)
            other.Commit()
            ' When the other transaction commits, the waiting claim sees the row taken and returns
            ' False.
            Assert.False(mine.Result)
        End Using
        Assert.Equal("another-host", Row()("MachineName"))
        ' Moving the expiry back into the past frees the lock for later tests.
        ExecuteNonQuery($"UPDATE Locks SET Expires = '2000-01-01' WHERE Name = '{Type}'")
    End Sub

End Class
