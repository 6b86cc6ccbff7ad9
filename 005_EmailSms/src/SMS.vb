' Builds the final SMS text by merging placeholders into Message and adding the signature. It then
' turns the number into a "+country digits" form and sends it either through the API gateway or by
' email to the configured provider domain, depending on SmsServerType. The EmailSmsItem is saved
' as Created before anything is sent. Afterwards it is saved again as Sent or Failed, so every
' call leaves one record. SendToPatient finds the number from the patient and keeps that patient
' for logging. The shared helpers reuse the same number rules for validation, cleanup and building
' the email address.
Imports DAL
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Text
Imports DAL.Models

''' <summary>
''' Sends one SMS through the Rendavio gateway or an email-to-SMS relay. Every attempt is recorded as
''' an EmailSmsItem.
''' </summary>
Public Class Sms

    Public Property Message As String


    Public Property UserId As Guid
    Public Property PatientId As Guid
    Public Property AppointmentId As Guid
    Public Property EmailType As SmtpServer.EmailTypes

    Public Property GeneratedBy As String


    ''' <summary>
    ''' Set only by GetPatientMobile. Send uses it for the name in the log and falls back to the raw
    ''' number when it is not set.
    ''' </summary>
    Private _patient As Patient

    ''' <summary>
    ''' The patient lookup runs before Send's Try block, so an invalid PatientId throws to the
    ''' caller and no record is created.
    ''' </summary>
    Public Function SendToPatient(<CallerMemberName> Optional memberName As String = "",
                        Optional batchId As Guid = Nothing) As EmailSmsItem
        Dim mobileNumber As String = GetPatientMobile()
        Return Send(mobileNumber, memberName, batchId)
    End Function

    ''' <summary>
    ''' Failures inside the Try block are not rethrown. The record is marked Failed with the
    ''' exception message, the error is logged, and the record is returned. Only the settings
    ''' lookup, which runs before the Try, can throw to the caller.
    ''' </summary>
    Public Function Send(mobileNumber As String, <CallerMemberName> Optional memberName As String = "",
                         Optional batchId As Guid = Nothing) As EmailSmsItem

        Dim settings As SystemSettings = SystemSettings.GetCachedSystemSettings(10)

        Dim result As New EmailSmsItem
        Try

            With result
                .SetMessageCategory(SmtpServer.EmailTypes.Unknown)
                .SetMessageType(EmailSmsItem.MessageTypes.Sms)
                ' An explicit GeneratedBy takes priority over the compiler-supplied caller name.
                .GeneratedBy = If(String.IsNullOrWhiteSpace(Me.GeneratedBy), memberName, Me.GeneratedBy)
                .SetStatus(EmailSmsItemState.Statuses.Created, $"By {.GeneratedBy}")
                .PatientID = PatientId
                .SetBatchId(batchId)

                .From = settings.PracticeName
                .To = Clean.CleanString(mobileNumber)
                ' The subject first holds the unmerged template. Both send paths overwrite it with
                ' the final text once sending succeeds.
                .SetSubject(Message)
                .Save()
            End With

            ' A new Merge is created for each call, so placeholder values always come from the
            ' current ids.
            Dim merger As New Merge With {
              .UserId = UserId,
              .PatientId = PatientId,
              .AppointmentId = AppointmentId
            }

            Dim mergedMsg As String = merger.CreateFromTemplate(Me.Message)

            Dim smsSignature As String = settings.SMSSignature.Trim()

            Dim msg As String = If(String.IsNullOrWhiteSpace(smsSignature), mergedMsg,
                                   $"{mergedMsg} - {smsSignature}")

            ' The number is normalized only after the record has been saved, so an invalid number
            ' leaves a saved record marked Failed.
            Dim [to] As String = NumberToE164(mobileNumber)
            Dim patientToName As String = If(_patient Is Nothing, mobileNumber, _patient.FullName)
            Config.LogToFile("SendSMS", $"Sending SMS to {patientToName}",
                             New List(Of String) From {$"To: {[to]} - {patientToName}", $"Body: {Clean.TrimStringWithEllipsis(msg, 200)}"})
            Select Case settings.SmsServerType
                Case "Rendavio"
                    ' The patient is read again by id here. If there is no patient, empty strings
                    ' are passed in place of its identifiers.
                    Dim rendavioPatient As Patient = Patient.GetOneById(PatientId)
                    Dim rendavioActions As New Rendavio.Actions(settings.RendavioApiKey, False)

                    If rendavioPatient Is Nothing Then
                        rendavioActions.SendSms("", "", "", [to], msg)
                    Else
                        rendavioActions.SendSms(rendavioPatient.RendavioClientId, rendavioPatient.KnownAs, rendavioPatient.LastName, [to], msg)
                    End If
                    With result
                        .SetSubject(msg)
                        .To = [to]
                        .SetStatus(EmailSmsItemState.Statuses.Sent, "Sent to Rendavio")

                        .Save()
                    End With

                Case Else
                    ' Only logs the problem and carries on. The email address is then built from
                    ' whatever SMSProvider holds.
                    If String.IsNullOrWhiteSpace(settings.SMSProvider) OrElse settings.SMSProvider.Trim() = "@sms.example" Then
                        Config.LogToFile("SendSMS", "SMS Provider not configured", Nothing)
                    End If

                    ' The address is the E.164 digits followed by the provider suffix. MailAddress
                    ' throws if the result is malformed, and the Catch block then records the
                    ' failure.
                    Dim smsEmail As String = E164ToSmsEmail([to])
                    Dim address As New Net.Mail.MailAddress(smsEmail)
                    Dim smsMail As New Email
                    With smsMail
                        .From = Email.FromOptions.Practice
                        .Body = msg
                        .GeneratedBy = "SMS sending via SMTP"
                        .Send(address, EmailType, memberName, batchId)
                    End With
                    With result
                        .SetSubject(msg)
                        .To = [to]
                        .SetStatus(EmailSmsItemState.Statuses.Sent, $"Email sent to: {smsEmail}")

                        .Save()
                    End With

            End Select

        Catch ex As Exception
            With result
                .SetStatus(EmailSmsItemState.Statuses.Failed, ex.Message)
                .Save()
            End With
            ' The log only shows whether an API key is set, never the key itself.
            Config.LogToFile("SendSMS", ex, New List(Of String) From {
                $"mobile: {mobileNumber}",
                $"SmsServerType: {settings.SmsServerType}",
                $"RendavioApiKey: {If(String.IsNullOrEmpty(settings.RendavioApiKey), "(not set)", "(set)")}"
            })
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Throws when no patient matches. The patient is kept in _patient for Send's log line.
    ''' </summary>
    Private Function GetPatientMobile() As String
        _patient = Patient.GetOneById(PatientId)
        If _patient Is Nothing Then Throw New Exception("Invalid PatientId")
        Return _patient.MobilePhone
    End Function

    ''' <summary>
    ''' Drops every non-digit, then requires at least 8 digits. A leading 0 is replaced by the
    ''' country code. For example, "07700 900123" becomes "07700900123", and then "+" plus
    ''' PhoneCountryCode plus "7700900123". A number such as "447700900123" has no leading 0 and
    ''' just gets a "+" in front.
    ''' </summary>
    Private Shared Function NumberToE164(mobileNumber As String) As String
        Dim invalid As New Exception($"Invalid Mobile Number: {mobileNumber}")
        If mobileNumber Is Nothing Then Throw invalid

        Dim digitsOnly As New StringBuilder
        For Each c As Char In mobileNumber
            If Char.IsDigit(c) Then
                digitsOnly.Append(c)
            End If
        Next
        mobileNumber = digitsOnly.ToString()

        If Not ValidNumberLength(mobileNumber) Then Throw invalid

        If mobileNumber.Substring(0, 1) = "+" Then Return mobileNumber
        If mobileNumber.Substring(0, 1) <> "0" Then Return "+" & mobileNumber

        mobileNumber = mobileNumber.Remove(0, 1)
        Return $"+{Config.Ss.PhoneCountryCode}{mobileNumber}"

    End Function

    ''' <summary>
    ''' Removes the first character, which is the "+". For example, "+447700900123" becomes
    ''' "447700900123" followed by SMSProvider.
    ''' </summary>
    Private Shared Function E164ToSmsEmail(e164 As String) As String

        If Not ValidNumberLength(e164) Then Throw New Exception("Invalid Mobile Number")
        Dim numberStr As String = e164.Substring(1, e164.Length - 1)
        Return $"{numberStr}{Config.Ss.SMSProvider}"
    End Function
    Public Shared Function NumberToSmsEmail(mobileNumber As String) As String
        Dim e164 As String = NumberToE164(mobileNumber)
        Return E164ToSmsEmail(e164)
    End Function

    ''' <summary>
    ''' Checks only a minimum of 8 characters; there is no upper limit.
    ''' </summary>
    Private Shared Function ValidNumberLength(number As String) As Boolean
        If String.IsNullOrEmpty(number) Then Return False
        If number.Length < 8 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Joins the character count and the SMS count, each passed through PluralizeAsRequired. Throws
    ''' if message is Nothing.
    ''' </summary>
    Public Shared Function GetSmsDescription(message As String) As String
        Dim smsDescription As New StringBuilder
        smsDescription.AppendFormat("{0}", StringProcessing.PluralizeAsRequired(message.Length, "character"))
        Dim numberOfSms As Integer = GetNumberOfSmsS(message)

        smsDescription.AppendFormat(
          " ({0})", StringProcessing.PluralizeAsRequired(numberOfSms, "SMS"))
        Return smsDescription.ToString()
    End Function

    ''' <summary>
    ''' Counts one SMS per started block of 160 characters. Exactly 160 characters counts as 1 and
    ''' an empty message counts as 0. A Nothing message throws.
    ''' </summary>
    Public Shared Function GetNumberOfSmsS(message As String) As Integer
        ' VB's "/" divides as floating point, so 161 characters gives 161/160 = 1.00625, which
        ' rounds up to 2, and 320 characters gives 2.
        Dim numberOfSms As Integer = CInt(Math.Ceiling(message.Length / 160))
        If message.Length = 0 Then numberOfSms = 0
        Return numberOfSms
    End Function

    ''' <summary>
    ''' True when NumberToE164 accepts the number; any exception it raises is treated as invalid.
    ''' </summary>
    Public Shared Function IsValidMobileNumber(mobileNumber As String) As Boolean
        Try
            NumberToE164(mobileNumber)
            Return True
        Catch ex As Exception
            Return False

        End Try
    End Function
    ''' <summary>
    ''' Returns the normalized "+digits" form, or Nothing when the number fails the same checks.
    ''' </summary>
    Public Shared Function CleanMobileNumber(mobileNumber As String) As String
        Try
            Return NumberToE164(mobileNumber)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
