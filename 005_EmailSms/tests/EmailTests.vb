Imports System.Net.Mail

<Collection("services")>
Public Class EmailTests

    ''' <summary>
    ''' The message that the SMTP server stored with this subject, as text (headers with the envelope's X-RcptTo).
    ''' </summary>
    Public Shared Function Delivered(subject As String) As String
        ' Reads every stored message in the maildir; SingleOrDefault gives Nothing when none has
        ' the subject and throws if two do, which is why each test puts a new Guid in its subject.
        Return Directory.GetFiles(Path.Combine(Services.Maildir, "new")).Select(Function(f) File.ReadAllText(f)).SingleOrDefault(Function(m) m.Contains($"Subject: {subject}"))
    End Function

    <Fact>
    Public Sub Send_DeliversWithThePracticeSender_StoresTheItemWithItsEmlAndTellsOtherInstances()
        Dim subject = $"Hello {Guid.NewGuid()}"
        Dim item = New Email With {.From = Email.FromOptions.Practice, .Subject = subject, .Body = "See you soon"}.
            Send(New MailAddress("ann@patients.localhost"), SmtpServer.EmailTypes.Marketing, "EmailTests")

        Dim message = Delivered(subject)
        Assert.Contains("From: ""Ixmenex Practice"" <practice@localhost>", message)
        Assert.Contains("X-RcptTo: ann@patients.localhost", message)
        Assert.Contains("See you soon", message)
        Dim stored = EmailSmsItem.GetOneById(item.EmailSmsItemID)
        Assert.Equal({"Sent", "Email", "Marketing", "EmailTests", subject}, {stored.Status, stored.MessageType, stored.MessageCategory, stored.GeneratedBy, stored.Subject})
        ' The status log is expected to hold the creation and then the send, in that order.
        Assert.Equal({"Created", "Sent"}, stored.GetStatusLog().Select(Function(s) s.Status))
        Dim eml = stored.GetPatientDocument()
        Assert.Equal(".eml", eml.Type)
        Assert.Contains("See you soon", File.ReadAllText(eml.GetFileName()))
        ' Command 19 carrying the item's ID tells other instances about the new item.
        Assert.True(Services.Peer.Received($"19,{item.EmailSmsItemID},Id={item.EmailSmsItemID}"))
    End Sub

    <Fact>
    Public Sub Send_DoNotReply_UsesThePracticeDomainAndItsOwnGeneratedBy()
        Dim subject = $"Reminder {Guid.NewGuid()}"
        Dim item = New Email With {.From = Email.FromOptions.Donotreply, .Subject = subject, .Body = "x", .GeneratedBy = "Reminders"}.
            Send(New MailAddress("bob@patients.localhost"), SmtpServer.EmailTypes.Transactional, "ignored")
        Assert.Contains("From: ""Ixmenex Practice"" <donotreply@localhost>", Delivered(subject))
        ' GeneratedBy set on the Email is expected to win over the argument passed to Send, here
        ' "ignored".
        Assert.Equal("Reminders", item.GeneratedBy)
    End Sub

    <Fact>
    Public Sub Send_ThroughTheServerOfItsType_FailureIsStoredWithTheErrorAndThrown()
        ' ClosedSmtpId points at a free port that nothing listens on, so sending fails; Finally
        ' restores the server because every test in the collection shares the settings row.
        Settings(Sub(s) s.SmtpServerTransID = Services.ClosedSmtpId)
        Try
            Dim subject = $"Invoice {Guid.NewGuid()}"
            Dim ex = Assert.ThrowsAny(Of SmtpException)(Sub() Call New Email With {.Subject = subject, .Body = "x"}.
                Send(New MailAddress("cy@patients.localhost"), SmtpServer.EmailTypes.Transactional, "EmailTests"))
            ' Send threw before returning the item, so the item is found by its unique subject.
            Dim stored = EmailSmsItem.GetOne($"Subject = '{subject}'")
            Assert.Equal("Error", stored.Status)
            Assert.Equal(ex.Message, stored.GetError())
            Assert.Null(Delivered(subject))
            ' Other instances are told even when sending fails.
            Assert.True(Services.Peer.Received($"19,{stored.EmailSmsItemID}"))
        Finally
            Settings(Sub(s) s.SmtpServerTransID = Services.SmtpId)
        End Try
    End Sub

End Class
