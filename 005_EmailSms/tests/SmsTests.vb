Imports Newtonsoft.Json.Linq

''' <summary>
''' Tests in the "services" collection don't run in parallel with each other, because they change
''' shared settings and read shared log files and the mail folder.
''' </summary>
<Collection("services")>
Public Class SmsTests

    <Fact>
    Public Sub SendToPatient_ThroughRendavio_SendsTheMergedMessageWithTheSignature()
        Dim p = NewPatient("Ann", "Lee", "0412 345 678")
        p.RendavioClientId = "client-7"
        p.Save()
        ' This switches the SMS server to Rendavio. The Finally block sets it back to "Email" even
        ' if an assertion fails, so later tests in the collection still go through the email
        ' relay.
        Settings(Sub(s) s.SmsServerType = "Rendavio")
        Try
            Dim item = New Sms With {.PatientId = p.PatientID, .Message = "Hi ~KnownAs~, see you soon"}.SendToPatient()

            ' The last line of the Rendavio log is parsed as JSON. Its "item" object holds the
            ' display name with the E.164 number, the merged text with the signature, and the
            ' client ids.
            Dim sent = JObject.Parse(File.ReadAllLines(Services.RendavioLog).Last())("item")
            Assert.Equal({"Annie Lee <+61412345678>", "Hi Annie, see you soon - Ixmenex", "client-7"}, {sent("number"), sent("info"), sent("clientIds")(0)}.Select(Function(v) CStr(v)))
            Dim stored = EmailSmsItem.GetOneById(item.EmailSmsItemID)
            ' GeneratedBy is expected to match this test's own name, although no generator was
            ' passed to SendToPatient.
            Assert.Equal({"Sent", "Sms", "+61412345678", "Hi Annie, see you soon - Ixmenex", "SendToPatient_ThroughRendavio_SendsTheMergedMessageWithTheSignature"},
                         {stored.Status, stored.MessageType, stored.To, stored.Subject, stored.GeneratedBy})
            Assert.Equal(p.PatientID, stored.PatientID)
        Finally
            Settings(Sub(s) s.SmsServerType = "Email")
        End Try
    End Sub

    <Fact>
    Public Sub Send_ThroughTheEmailRelay_MailsTheE164DigitsAtTheProvider()
        ' A fresh Guid makes the text unique, so the relay record and the mail file found below
        ' can only come from this run.
        Dim msg = $"Your table is ready {Guid.NewGuid()}"
        Dim item = New Sms With {.Message = msg}.Send("0412 345 678", "Reception")

        Dim stored = EmailSmsItem.GetOneById(item.EmailSmsItemID)
        Assert.Equal({"Sent", "+61412345678", $"{msg} - Ixmenex", "Reception"}, {stored.Status, stored.To, stored.Subject, stored.GeneratedBy})
        ' The status log keeps the relay address: the E.164 digits without "+" at the
        ' sms.localhost domain.
        Assert.Equal("Email sent to: 61412345678@sms.localhost", stored.GetStatusLog().Last().Details)
        ' The relay email is a separate EmailSmsItem, found by its "TO: " prefixed address and the
        ' signed body.
        Dim relay = EmailSmsItem.GetOne($"[To] = 'TO: 61412345678@sms.localhost' AND Body = '{msg} - Ixmenex'")
        Assert.Equal({"Sent", "SMS sending via SMTP"}, {relay.Status, relay.GeneratedBy})
        ' Single fails if no mail file, or more than one, holds the message.
        Dim mail = Directory.GetFiles(Path.Combine(Services.Maildir, "new")).Select(Function(f) File.ReadAllText(f)).Single(Function(m) m.Contains(msg))
        Assert.Contains("X-RcptTo: 61412345678@sms.localhost", mail)
        Assert.Contains("From: ""Ixmenex Practice"" <practice@localhost>", mail)
    End Sub

    <Fact>
    Public Sub Send_InvalidNumber_IsStoredAsFailed_UnknownPatientThrowsBeforeAnyRecord()
        ' A bad number is still stored, with status Failed and the raw input in To.
        Dim item = New Sms With {.Message = "x"}.Send("1234-567")
        Dim stored = EmailSmsItem.GetOneById(item.EmailSmsItemID)
        Assert.Equal({"Failed", "1234-567"}, {stored.Status, stored.To})
        Assert.Equal("Invalid Mobile Number: 1234-567", stored.GetStatusLog().Last().Details)

        Dim unknown = Guid.NewGuid()
        ' An unknown patient throws instead, and the empty list below shows that no record was
        ' written for it.
        Assert.Equal("Invalid PatientId", Assert.Throws(Of Exception)(Sub() Call New Sms With {.PatientId = unknown, .Message = "x"}.SendToPatient()).Message)
        Assert.Empty(EmailSmsItem.GetList($"PatientID = '{unknown}'"))
    End Sub

    ''' <summary>
    ''' For "(04) 1234-5678" the digits are 0412345678, and the leading 0 becomes 61, giving
    ''' 61412345678. "12345678" has no leading 0 and stays as it is.
    ''' </summary>
    <Theory>
    <InlineData("0412 345 678", "61412345678@sms.localhost")>
    <InlineData("(04) 1234-5678", "61412345678@sms.localhost")>
    <InlineData("+44 7700 900123", "447700900123@sms.localhost")>
    <InlineData("12345678", "12345678@sms.localhost")>
    Public Sub NumberToSmsEmail_KeepsDigits_ALeading0BecomesTheCountryCode(number As String, expected As String)
        Assert.Equal(expected, Sms.NumberToSmsEmail(number))
        Assert.True(Sms.IsValidMobileNumber(number))
        ' CleanMobileNumber returns the same digits with a leading "+".
        Assert.Equal("+" & expected.Split("@"c)(0), Sms.CleanMobileNumber(number))
    End Sub

    <Theory>
    <InlineData("1234567")>
    <InlineData("abc-defg-hij")>
    <InlineData("")>
    <InlineData(Nothing)>
    Public Sub FewerThan8Digits_AreInvalid(number As String)
        ' Inputs with fewer than 8 digits are rejected, including empty and Nothing. Cleaning
        ' gives Nothing, and the exception message shows the input, which is empty for Nothing.
        Assert.False(Sms.IsValidMobileNumber(number))
        Assert.Null(Sms.CleanMobileNumber(number))
        Assert.Equal($"Invalid Mobile Number: {number}", Assert.Throws(Of Exception)(Sub() Sms.NumberToSmsEmail(number)).Message)
    End Sub

    <Fact>
    Public Sub NumberOfSmsS_OnePerStarted160Characters_DescriptionCountsBoth()
        ' The count is the length divided by 160, rounded up: 159 and 160 give 1, and 320 gives 2.
        Assert.Equal({0, 1, 1, 1, 2}, {"", "a", New String("a"c, 159), New String("a"c, 160), New String("a"c, 320)}.Select(AddressOf Sms.GetNumberOfSmsS))
        Assert.Equal("1 character (1 SMS)", Sms.GetSmsDescription("a"))
        ' 170 characters need two parts, and the plural "SMSs" is used for both 0 and 2.
        Assert.Equal("170 characters (2 SMSs)", Sms.GetSmsDescription(New String("a"c, 170)))
        Assert.Equal("0 characters (0 SMSs)", Sms.GetSmsDescription(""))
    End Sub

End Class
