Imports System.Net.Mail

Public Class EmailSmsItemTests

    <Fact>
    Public Sub SetStatusLogsEveryStateAndMovesStatusForwardOnly()
        Dim item As New EmailSmsItem()
        item.Save()
        Dim t = #1/1/2024 10:00:00 AM#
        item.SetStatus("send", "a", t)
        item.SetStatus("Delivered", "b", t.AddMinutes(1))
        item.SetStatus("Sent", "c", t.AddMinutes(2))
        ' Repeating send with the same time as the first call adds no entry, so five calls leave
        ' four log entries.
        item.SetStatus("send", "repeat", t)
        item.SetStatus("weird", "d", t.AddMinutes(3))
        ' The status keeps the furthest state reached: Delivered, at its own time. The later Sent
        ' and the unknown weird do not move it back.
        Assert.Equal(("Delivered", t.AddMinutes(1)), (item.Status, item.StatusDate))
        Dim log = item.GetStatusLog()
        ' Status text is matched regardless of case, so send counts as Sent. Unknown text is
        ' logged as Other, with the capitalised text put before the details. The entries come back
        ' in the order Other, Sent, Sent, Delivered.
        Assert.Equal({"Other", "Sent", "Sent", "Delivered"}, log.Select(Function(s) s.Status))
        Assert.Equal({"Weird: d", "a", "c", "b"}, log.Select(Function(s) s.Details))
    End Sub

    <Fact>
    Public Sub GetErrorGivesTheLatestErrorDetails()
        Dim item As New EmailSmsItem()
        item.Save()
        ' Before any error status is set, GetError gives Nothing.
        Assert.Null(item.GetError())
        item.SetStatus(EmailSmsItemState.Statuses.Error, "first")
        ' The second error is dated a minute past server time, so it is the latest. Its details
        ' are both returned and thrown as the exception message. Error is accepted as an enum
        ' value or as text.
        item.SetStatus("Error", "second", GetServerTime(0).AddMinutes(1))
        Assert.Equal("second", item.GetError())
        Assert.Equal("second", Assert.Throws(Of Exception)(Sub() item.ThrowErrorIfPresent()).Message)
    End Sub

    <Fact>
    Public Sub NewFromMailMessageSavesTheItemAndArchivesTheMessage()
        Dim patient = Guid.NewGuid()
        Using mm As New MailMessage("clinic@localhost", "ann@localhost", "Hello", "Body text")
            mm.CC.Add("cc@localhost")
            ' The call saves the item itself, so it can be read back by ID. Recipients are stored
            ' as TO: and CC: lists, and the source name becomes the single status log entry.
            Dim item = EmailSmsItem.NewFromMailMessage(mm, "tests", SmtpServer.EmailTypes.Marketing, Guid.Empty, patient)
            Dim back = EmailSmsItem.GetOneById(item.EmailSmsItemID)
            Assert.Equal(("Email", "Marketing", "Created", "TO: ann@localhost; CC: cc@localhost", "Hello", patient),
                         (back.MessageType, back.MessageCategory, back.Status, back.To, back.Subject, back.PatientID))
            Assert.Equal("Source: tests", back.GetStatusLog().Single().Details)
            ' The message is archived as a reviewed .eml patient document named after the subject.
            ' It is stored under Documents in the data storage path by its document ID.
            Dim doc = PatientDocument.GetOneById(item.PatientDocumentID)
            Assert.Equal((patient, ".eml", "Email - Hello", True), (doc.PatientID, doc.Type, doc.Name, doc.Reviewed))
            Dim stored = Path.Combine(SystemSettings.GetCachedSystemSettings().DataStoragePath, "Documents", $"{doc.PatientDocumentID}.eml")
            Assert.Contains("Subject: Hello", File.ReadAllText(stored))
            doc.DeleteDocument()
        End Using
    End Sub

End Class
