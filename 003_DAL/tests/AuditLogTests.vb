Imports System.ComponentModel

''' <summary>
''' xUnit runs classes in the same named collection one after another, so these tests never run
''' alongside other "Shared database state" classes.
''' </summary>
<Collection("Shared database state")>
Public Class AuditLogTests

    ''' <summary>
    ''' Saves an audit row whose Deleted and Inserted hold before and after row images as XML, as
    ''' input for the processor.
    ''' </summary>
    Private Shared Function Entry(table As String, change As String, deleted As String, inserted As String) As AuditLogEntry
        Dim e As New AuditLogEntry With {.TableName = table, .ChangeType = change, .Deleted = deleted, .Inserted = inserted, .ChangeDate = Now}
        e.Save()
        Return e
    End Function

    ''' <summary>
    ''' Keyed by ColumnName so assertions can look a detail up by the changed column; two details
    ''' for one column would make ToDictionary throw.
    ''' </summary>
    Private Shared Function Details(e As AuditLogEntry) As Dictionary(Of String, AuditLogDetail)
        Return Lists(Of AuditLogDetail).GetList("AuditLogDetails", $"AuditLogID = '{e.AuditLogID}'").ToDictionary(Function(d) d.ColumnName)
    End Function

    <Fact>
    Public Sub RawAuditsBecomeDetailsOrAreDeleted()
        Dim ledger = Guid.NewGuid(), patient = Guid.NewGuid(), user = Guid.NewGuid()
        ' modified fills the day digit of ModifiedDate, so the two images differ in it even when
        ' total is empty.
        Dim ledgerRow = Function(total As String, modified As String) $"<row LedgerID=""{ledger}"" {total} ModifiedDate=""2024-01-0{modified}T00:00:00"" />"
        ' Total goes from 10 to 20 along with ModifiedDate, yet only Total is expected as a
        ' detail.
        Dim update = Entry("Ledgers", "UPDATE", ledgerRow("Total=""10""", "1"), ledgerRow("Total=""20""", "2"))
        Dim insert = Entry("Patients", "INSERT", Nothing, $"<row PatientID=""{patient}"" FirstName=""Ann"" />")
        Dim delete = Entry("Users", "DELETE", $"<row UserID=""{user}"" Username=""old"" />", Nothing)
        ' Only ModifiedDate differs, an UPDATE with no before image, and a lowercase "update" with
        ' identical images: none should yield a detail, and their rows are expected to be gone.
        Dim dropped As New List(Of AuditLogEntry) From {
            Entry("Ledgers", "UPDATE", ledgerRow("", "1"), ledgerRow("", "2")),
            Entry("Patients", "UPDATE", Nothing, $"<row PatientID=""{patient}"" />"),
            Entry("Patients", "update", $"<row PatientID=""{patient}"" />", $"<row PatientID=""{patient}"" />")}
        ' Eight inserts for table Unsupported, also expected to be deleted.
        dropped.AddRange(Enumerable.Range(0, 8).Select(Function(i) Entry("Unsupported", "INSERT", Nothing, "<row A=""1"" />")))
        Dim progress As New List(Of String)
        Dim p As New AuditLogProcessor()
        ' During each progress event the handler records whether GetOpenLock returns Nothing and
        ' whether the percentage is at most 100.
        AddHandler p.RawAuditProcessing, Sub(a As ProgressChangedEventArgs)
                                             Dim held = Lock.GetOpenLock(Lock.LockTypes.AuditLogProcessing) Is Nothing
                                             progress.Add($"{held} {a.ProgressPercentage <= 100} {a.UserState}")
                                         End Sub
        p.ProcessRawAudits()

        Dim ud = Details(update)
        Assert.Equal({"Total"}, ud.Keys)
        Assert.Equal(("10", "20"), (ud("Total").OldValue, ud("Total").NewValue))
        Dim id = Details(insert)
        Assert.Equal(("Ann", patient), (id("FirstName").NewValue, id("PatientID").RecordID))
        Assert.Equal(("old", user), (Details(delete)("Username").OldValue, Details(delete)("UserID").RecordID))
        For Each kept In {update, insert, delete}
            Dim back As New AuditLogEntry(kept.AuditLogID)
            ' Kept entries stay in AuditLog, marked Processed, with both XML images cleared.
            Assert.Equal((True, Nothing, Nothing), (back.Processed, back.Inserted, back.Deleted))
        Next
        Dim ids = dropped.Select(Function(e) e.AuditLogID).ToList()
        Assert.Equal(0, ExecuteScalarAsInteger($"SELECT COUNT(*) FROM AuditLog WHERE {CreateWhereInClause("AuditLogID", ids)}"))
        Assert.Equal(0, ExecuteScalarAsInteger($"SELECT COUNT(*) FROM AuditLogDetails WHERE {CreateWhereInClause("AuditLogID", ids)}"))
        ' Only the prefix is checked, since the count after "of" depends on how many raw rows
        ' exist.
        Assert.StartsWith("True True 10 of ", progress.First())
        ' After the run returns, GetOpenLock gives a lock back, unlike during the progress events.
        Assert.NotNull(Lock.GetOpenLock(Lock.LockTypes.AuditLogProcessing))
    End Sub

    <Fact>
    Public Sub ProcessingStopsWhenTheLockIsHeldElsewhere()
        Lock.GetLock(Lock.LockTypes.AuditLogProcessing, TimeSpan.FromMinutes(1))
        ' Changing the recorded Pid makes the lock row belong to another process, so
        ' ProcessRawAudits cannot take it.
        ExecuteNonQuery("UPDATE Locks SET Pid = Pid + 1 WHERE Name = 'AuditLogProcessing'")
        Try
            Dim ex = Assert.Throws(Of Exception)(Sub() Call New AuditLogProcessor().ProcessRawAudits())
            Assert.Equal("Unable to secure AuditLogProcessing lock", ex.Message)
        Finally
            ' An expiry in the past frees the lock for the following tests.
            ExecuteNonQuery("UPDATE Locks SET Expires = '2000-01-01' WHERE Name = 'AuditLogProcessing'")
        End Try
    End Sub

End Class
