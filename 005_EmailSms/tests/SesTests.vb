Imports System.ComponentModel
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

<Collection("services")>
Public Class SesTests

    ''' <summary>
    ''' Timestamps are offsets from an hour ago in Unix milliseconds, so each test sets the order of
    ''' its items through their ms.
    ''' </summary>
    Private Shared ReadOnly T0 As Long = DateTimeOffset.Now.AddHours(-1).ToUnixTimeMilliseconds()

    ''' <summary>
    ''' A queued item as the SES queue serves it, ms after T0; info is JSON in a string.
    ''' </summary>
    Private Shared Function Item(messageId As String, eventType As String, ms As Long, Optional info As Object = Nothing) As JObject
        ' info is serialized to a string, as the queue serves it; the default smtpResponse becomes
        ' the "Smtp Response: 250 Ok" detail checked in the first test.
        Return New JObject From {{"info", JsonConvert.SerializeObject(If(info, New With {.smtpResponse = "250 Ok"}))}, {"eventType", eventType},
            {"expires", 0}, {"practiceId", Services.PracticeId.ToString()}, {"messageId", messageId}, {"timestamp", T0 + ms}}
    End Function

    Private Shared Sub Queue(ParamArray items() As JObject)
        File.WriteAllText(Services.SesQueue, New JArray(items).ToString())
    End Sub

    Private Shared Function Queued() As JArray
        Return JArray.Parse(File.ReadAllText(Services.SesQueue))
    End Function

    Private Shared Function NewSentItem() As EmailSmsItem
        ' A new MessageId ties queued events to this item only; its log starts with Sent.
        Dim esi As New EmailSmsItem With {.MessageId = Guid.NewGuid().ToString()}
        esi.SetStatus(EmailSmsItemState.Statuses.Sent, "sent")
        esi.Save()
        Return esi
    End Function

    Private Shared Function Bounce(type As String, address As String) As Object
        Return New With {.bounceType = type, .bouncedRecipients = {New With {.emailAddress = address, .status = "5.1.1"}}}
    End Function

    Private Shared Function Status(esi As EmailSmsItem) As String
        Return EmailSmsItem.GetOneById(esi.EmailSmsItemID).Status
    End Function

    <Fact>
    Public Sub CheckForAndApplyUpdates_AppliesQueuedItemsOldestFirst_DeletesThem_ReportsProgress()
        Dim a = NewSentItem(), b = NewSentItem()
        ' The items are given out of order: by timestamp they are the unknown message at 500, a at
        ' 1000, b at 1500 and a again at 2000.
        Queue(Item(a.MessageId, "delivery", 2000), Item(a.MessageId, "delivery", 1000), Item(b.MessageId, "open", 1500), Item("unknown", "open", 500))
        Dim ses As New Ses
        Dim progress As New List(Of String)
        AddHandler ses.StatusUpdated, Sub(s As ProgressChangedEventArgs) progress.Add($"{s.ProgressPercentage} {s.UserState}")

        ses.CheckForAndApplyUpdates()

        Dim storedA = EmailSmsItem.GetOneById(a.EmailSmsItemID)
        Assert.Equal("Delivered", storedA.Status)
        Assert.Equal(DateTimeOffset.FromUnixTimeMilliseconds(T0 + 1000).LocalDateTime, storedA.StatusDate, TimeSpan.FromMilliseconds(5)) ' the older one
        ' Both deliveries are logged, even though the status date stays at the first.
        Assert.Equal({"Sent", "Delivered", "Delivered"}, storedA.GetStatusLog().Select(Function(s) s.Status))
        Assert.Equal("Smtp Response: 250 Ok", storedA.GetStatusLog().Last().Details.Trim())
        Assert.Equal("Opened", Status(b))
        ' Every item is deleted once applied, the unknown message's item included.
        Assert.Empty(Queued())
        ' Progress counts items, the unknown one included, so item n of 4 reports n x 25 percent.
        Assert.Equal({"25 1 of 4", "50 2 of 4", "75 3 of 4", "100 4 of 4"}, progress)
        Assert.True(Services.Peer.Received($"19,{a.EmailSmsItemID}"))
    End Sub

    <Fact>
    Public Sub PermanentBounce_ClearsPatientAndFamilyEmail_AddsOneMessagePerPatient_TransientKeepsThem()
        ' address belongs to one family's patient, to the family's home email and to an unrelated
        ' patient; kept only ever gets a transient bounce.
        Dim address = $"{Guid.NewGuid()}@patients.localhost", kept = $"{Guid.NewGuid()}@patients.localhost"
        Dim family As New Parent With {.FamilyName = "Lee", .HomeEmail = address, .StatementEmail = "lees@patients.localhost", .StatementsByEmail = True}
        family.Save()
        Dim direct = NewPatient("Ann", "Lee", email:=address, parentId:=family.ParentID)
        Dim sibling = NewPatient("Bo", "Lee", email:="bo@patients.localhost", parentId:=family.ParentID)
        Dim other = NewPatient("Cy", "Ng", email:=address)
        Dim transient = NewPatient("Di", "Ho", email:=kept)
        Dim esi = NewSentItem()
        Queue(Item(esi.MessageId, "bounce", 100, Bounce("Permanent", address)), Item(esi.MessageId, "bounce", 200, Bounce("Transient", kept)))

        Call New Ses().CheckForAndApplyUpdates()

        Assert.Equal("Bounced", Status(esi))
        Dim f = New Parent(family.ParentID)
        ' The family's statement email and its statements-by-email flag are expected to be cleared
        ' too, though only the home email matched.
        Assert.Equal({"", "", "False"}, {f.HomeEmail, f.StatementEmail, f.StatementsByEmail.ToString()})
        Dim p = New Patient(direct.PatientID), s = New Patient(sibling.PatientID)
        ' The sibling keeps its own email, while the unrelated patient with the same address loses
        ' it.
        Assert.Equal({"", "bo@patients.localhost", "", kept}, {p.Email, s.Email, New Patient(other.PatientID).Email, New Patient(transient.PatientID).Email})
        Assert.Contains($"System: Bounced email removed from patient: {address}", p.Notes)
        Assert.Contains($"System: Bounced email removed from family: {address}", p.Notes)
        Assert.Contains($"System: Bounced email removed from family: {address}", s.Notes)
        ' Ann matches both as a patient and through the family, yet she is expected to get one
        ' message, like the others.
        For Each id In {direct.PatientID, sibling.PatientID, other.PatientID}
            Dim m = PatientsMessage.GetList($"PatientID = '{id}'").Single()
            Assert.Equal({$"Email bounced and removed: {address}", "Patient"}, {m.Message, m.DeliverAt})
        Next
        Assert.Empty(PatientsMessage.GetList($"PatientID = '{transient.PatientID}'"))
    End Sub

    <Fact>
    Public Sub ApplyUpdate_AppliesOneItemAndDeletesItFromTheQueue()
        Dim address = $"{Guid.NewGuid()}@patients.localhost"
        Dim p = NewPatient("Ed", "Ma", email:=address)
        Dim esi = NewSentItem()
        Dim first = Item(esi.MessageId, "bounce", 100, Bounce(Nothing, address)), second = Item(esi.MessageId, "complaint", 200)
        Queue(first, second)
        ' ApplyUpdate is shared and takes one SesItem deserialized from the same JSON that the
        ' queue holds.
        Ses.ApplyUpdate(first.ToObject(Of Ses.SesItem)())
        Assert.Equal("Bounced", Status(esi))
        Assert.Equal("", New Patient(p.PatientID).Email) ' a bounce without a type counts as permanent
        ' Only the applied item is gone; the complaint stays queued unchanged.
        Assert.Equal(second.ToString(), Queued().Single().ToString())
    End Sub

    <Fact>
    Public Sub CheckForAndApplyUpdates_LockHeldElsewhere_ThrowsWithTheHolderAndLeavesTheQueue()
        Dim esi = NewSentItem()
        Queue(Item(esi.MessageId, "delivery", 100))
        ' Any leftover lock is cleared first; then one held by another machine and pid is added,
        ' with an expiry five minutes ahead so that it is still live.
        Exec("DELETE FROM Locks WHERE Name = 'SesUpdate'")
        Exec("INSERT INTO Locks (LockID, Name, MachineName, Pid, Expires) VALUES (@p0, 'SesUpdate', 'desk-2', 4242, @p1)", Guid.NewGuid(), Now.AddMinutes(5))
        Try
            Assert.Equal("Cannot acquire lock. In use on machine 'desk-2', pid 4242", Assert.Throws(Of Exception)(Sub() Call New Ses().CheckForAndApplyUpdates()).Message)
            Assert.Single(Queued())
            Assert.Equal("Sent", Status(esi))
        Finally
            ' The lock is removed even on failure, so that the other tests can take it.
            Exec("DELETE FROM Locks WHERE Name = 'SesUpdate'")
        End Try
    End Sub

    <Fact>
    Public Sub CheckForAndApplyUpdates_DeleteFails_EndsAfterTheBatch_ItemStaysQueued()
        Dim esi = NewSentItem(), i = Item(esi.MessageId, "delivery", 100)
        ' The queue finds its item by "timestamp"; Ses reads names in any case, takes "Timestamp" and deletes nothing (404).
        i("Timestamp") = T0 + 1
        Queue(i)
        ' Runs on a task with a 30 s limit, so a run that keeps retrying the undeletable item
        ' fails the test instead of hanging it.
        Assert.True(Threading.Tasks.Task.Run(Sub() Call New Ses().CheckForAndApplyUpdates()).Wait(30000))
        ' A single Delivered after Sent shows that the item was applied once in the batch.
        Assert.Equal({"Sent", "Delivered"}, EmailSmsItem.GetOneById(esi.EmailSmsItemID).GetStatusLog().Select(Function(s) s.Status))
        Assert.Single(Queued())
    End Sub

End Class
