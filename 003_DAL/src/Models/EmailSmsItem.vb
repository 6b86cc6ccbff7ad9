' Records each outgoing email or SMS as a row in EmailSMSItems, and keeps its delivery history as
' separate EmailSmsItemState rows. NewFromMailMessage builds an item from a MailMessage and logs a
' Created state. It then saves the row and stores the message as an .eml file in a new patient
' document. SetStatus adds a state row only when an identical one is not already recorded. It
' moves the item's own Status only toward higher enum values. GetError and GetStatusLog read those
' state rows back, and a shared cache serves repeated lookups by id.
Imports System.Data.SqlTypes
Imports System.IO
Imports System.Net.Mail
Imports System.Text

Namespace Models

    Public Class EmailSmsItem
        Inherits ObjectCrud(Of EmailSmsItem)

        Private Const TableName As String = "EmailSMSItems"

        Public Property From As String
        Public Property [To] As String
        Public Property Body As String
        Public Property Subject As String
        Public Property Attachments As String
        Public Property EmailSmsItemID As Guid
        Public Property GeneratedBy As String
        Public Property DateCreated As DateTime
        Public Property MessageType As String
        Public Property MessageCategory As String
        Public Property Status As String
        Public Property StatusDate As DateTime
        Public Property MessageId As String
        Public Property UserID As Guid
        Public Property PatientID As Guid
        Public Property PatientDocumentID As Guid
        Public Property BatchID As Guid

        ''' <summary>
        ''' Filled lazily by GetPatientDocument or directly by SaveEmailToPatientDocuments, so later
        ''' calls reuse the same object.
        ''' </summary>
        Private _patientDocument As PatientDocument

        ''' <summary>
        ''' Shared by every instance; GetCachedEmailSmsItem reads from it by id with a maximum age
        ''' in seconds.
        ''' </summary>
        Private Shared ReadOnly Cache As New Cache(Of EmailSmsItem)()

        Public Enum MessageTypes As Integer
            Email = 0
            Sms = 1
        End Enum

        Public Sub New(drOrId As Object)
            MyBase.New(drOrId, TableName)
        End Sub

        ''' <summary>
        ''' Defaults for a new item: NewFromMailMessage later overrides the category and may replace
        ''' the batch id.
        ''' </summary>
        Public Sub New()
            MyBase.New(TableName)
            EmailSmsItemID = Guid.NewGuid()
            UserID = Properties.CurrentUserId
            DateCreated = MyDateAndTime.GetServerTime(100)
            BatchID = Guid.NewGuid()
            SetMessageCategory(SmtpServer.EmailTypes.Transactional)
        End Sub

        Public Sub SetMessageType(mt As MessageTypes)
            MessageType = mt.ToString()
        End Sub

        Public Sub SetMessageCategory(mc As SmtpServer.EmailTypes)
            MessageCategory = mc.ToString()
        End Sub

        ''' <summary>
        ''' Stamps the state with the current server time, so the same status logged twice at
        ''' different moments gives two rows.
        ''' </summary>
        Public Sub SetStatus(s As EmailSmsItemState.Statuses, details As String)
            SetStatus(s.ToString(), details, MyDateAndTime.GetServerTime(0))
        End Sub

        Public Sub SetStatus(s As String, details As String, sd As DateTime)
            Dim parsedStatus As EmailSmsItemState.Statuses = ParseStatusString(s)
            ' SqlDateTime throws for dates outside the SQL datetime range and rounds to its
            ' precision before the date is formatted into the query.
            Dim sqlDate As String = DatabaseUtils.ToSqlQueryDate(New SqlDateTime(sd).Value)
            Dim existing As EmailSmsItemState = EmailSmsItemState.GetOne(String.Format("EmailSmsItemId = '{0}' AND StatusDate = {1} AND Status = '{2}'", EmailSmsItemID, sqlDate, parsedStatus), Nothing)
            ' An existing state with the same item, date and status makes the call a no-op, so
            ' repeated notifications of one event add no duplicates.
            If existing IsNot Nothing Then Return

            ' Only unrecognised strings keep their raw name, capitalised, in front of the details,
            ' because Other alone would lose which event it was.
            Dim fullDetails As String = If(parsedStatus = EmailSmsItemState.Statuses.Other, String.Format("{0}: {1}", StringProcessing.Capitalize(s), details), details)

            Dim state As New EmailSmsItemState()
            With state
                .SetStatus(parsedStatus)
                .StatusDate = sd
                .Details = StringProcessing.MyTrim(fullDetails, 500, False, True)
                .EmailSmsItemID = EmailSmsItemID
                ' Only Created, Sent and Error states carry the current user; the rest get
                ' Guid.Empty.
                .UserID = GetUserId(parsedStatus)
                .Save(True)
            End With

            ' A state ranking below the current one, such as a late callback for an earlier step,
            ' is still logged but leaves Status and StatusDate unchanged; an item with no Status
            ' takes the first state.
            If Status Is Nothing OrElse state.GetStatus() > GetStatus() Then
                Status = state.Status
                StatusDate = state.StatusDate
            End If
        End Sub

        ''' <summary>
        ''' Raises a plain Exception carrying the details of the newest Error state, or does nothing
        ''' when no error was logged.
        ''' </summary>
        Public Sub ThrowErrorIfPresent()
            Dim errorText As String = GetError()
            If errorText Is Nothing Then Return
            Throw New Exception(errorText)
        End Sub

        Public Function GetError() As String
            ' Sorting by StatusDate DESC makes the most recent error win when several exist.
            Dim state As EmailSmsItemState = EmailSmsItemState.GetOne(String.Format("EmailSmsItemID = '{0}' AND Status = 'Error'", EmailSmsItemID), "StatusDate DESC")
            If state Is Nothing Then
                Return Nothing
            Else
                Return state.Details
            End If
        End Function

        Private Function GetUserId(s As EmailSmsItemState.Statuses) As Guid
            Select Case s
                Case EmailSmsItemState.Statuses.Created, EmailSmsItemState.Statuses.Sent, EmailSmsItemState.Statuses.Error
                    Return Properties.CurrentUserId
            End Select
            Return Guid.Empty
        End Function

        Public Function GetStatus() As EmailSmsItemState.Statuses
            Dim result As EmailSmsItemState.Statuses
            ' The parse ignores case; a null or unknown Status falls back to Other.
            If [Enum].TryParse(Of EmailSmsItemState.Statuses)(Status, True, result) Then
                Return result
            Else
                Return EmailSmsItemState.Statuses.Other
            End If
        End Function

        Private Function ParseStatusString(s As String) As EmailSmsItemState.Statuses
            Dim result As EmailSmsItemState.Statuses
            ' Exact enum names match first, with case respected; otherwise the lower-case event
            ' words below are mapped, and anything else becomes Other.
            If [Enum].TryParse(Of EmailSmsItemState.Statuses)(s, result) Then
                Return result
            Else
                Select Case s
                    Case "send"
                        result = EmailSmsItemState.Statuses.Sent
                    Case "reject"
                        result = EmailSmsItemState.Statuses.Rejected
                    Case "delivery"
                        result = EmailSmsItemState.Statuses.Delivered
                    Case "open"
                        result = EmailSmsItemState.Statuses.Opened
                    Case "click"
                        result = EmailSmsItemState.Statuses.Clicked
                    Case "bounce"
                        result = EmailSmsItemState.Statuses.Bounced
                    Case "complaint"
                        result = EmailSmsItemState.Statuses.Complaint
                    Case Else
                        result = EmailSmsItemState.Statuses.Other
                End Select
                Return result
            End If
        End Function

        Public Function GetStatusLog() As List(Of EmailSmsItemState)
            Dim states As List(Of EmailSmsItemState) = EmailSmsItemState.GetList(String.Format("EmailSmsItemID = '{0}'", EmailSmsItemID), Nothing)
            ' Ordered by status rank first and date second, so the log follows the enum order
            ' rather than pure time.
            Return states.OrderBy(Function(esis) esis.GetStatus()).ThenBy(Function(esis) esis.StatusDate).ToList()
        End Function

        ''' <summary>
        ''' Writes all recipients into one text, for example "TO: a@x; CC: b@x". The CC and BCC
        ''' parts are added only when those lists are non-empty.
        ''' </summary>
        Public Sub SetTo(mm As MailMessage)
            Dim sb As New StringBuilder()
            sb.AppendFormat("TO: {0}", mm.To.ToString())
            If mm.CC.Count > 0 Then sb.AppendFormat("; CC: {0}", mm.CC.ToString())
            If mm.Bcc.Count > 0 Then sb.AppendFormat("; BCC: {0}", mm.Bcc.ToString())
            [To] = sb.ToString()
        End Sub

        Public Sub SetSubject(s As String)
            Subject = StringProcessing.MyTrim(s, 500, False, True)
        End Sub

        Public Sub SetBody(s As String)
            ' Subject and body are both cut to 500 characters, so the stored Body is only a
            ' preview; the full message lives in the patient document.
            Body = StringProcessing.MyTrim(s, 500, False, True)
        End Sub

        Public Function GetPatientDocument() As PatientDocument
            ' Loads only when an id is set and nothing is cached yet; without a PatientDocumentID
            ' the result is Nothing.
            If _patientDocument Is Nothing AndAlso PatientDocumentID <> Guid.Empty Then _patientDocument = PatientDocument.GetOneById(PatientDocumentID)
            Return _patientDocument
        End Function

        Public Sub SetBatchId(bId As Guid)
            ' Guid.Empty keeps the batch id generated by the constructor, so each such item forms
            ' its own batch.
            If bId <> Guid.Empty Then BatchID = bId
        End Sub

        ''' <summary>
        ''' The document is saved before its id is copied back into PatientDocumentID. The temporary
        ''' directory holding the .eml is removed afterwards.
        ''' </summary>
        Private Sub SaveEmailToPatientDocuments(mm As MailMessage)
            Dim emlFile As String = MailMessageToEmlFile(mm)
            _patientDocument = New PatientDocument()
            With _patientDocument
                .PatientID = PatientID
                .Name = StringProcessing.MyTrim(String.Format("{0} - {1}", MessageType, Subject), 500, False, True)
                .Reviewed = True
                .MoveFileIn(emlFile, True)
                .Save(True)
                PatientDocumentID = .PatientDocumentID
            End With
            FileUtils.DeleteDirDeep(Path.GetDirectoryName(emlFile))
        End Sub

        Private Function MailMessageToEmlFile(mm As MailMessage) As String
            ' Each call uses a new directory named by a fresh Guid, so the pickup folder holds
            ' exactly the one file that Single expects.
            Dim pickupDir As String = Path.Combine(FileUtils.GetSpecialDir(FileUtils.SpecialDir.TempStorage, Guid.NewGuid().ToString()))
            Using client As New SmtpClient()
                With client
                    ' The pickup-directory delivery method writes the message to disk as an .eml
                    ' file instead of sending it over the network.
                    .DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory
                    .PickupDirectoryLocation = pickupDir
                    .Send(mm)
                End With
                Return Directory.GetFiles(pickupDir).Single()
            End Using
        End Function

        ''' <summary>
        ''' An omitted patientId arrives as Guid.Empty. SetStatus can run before the first Save
        ''' because the constructor already assigned EmailSmsItemID.
        ''' </summary>
        Public Shared Function NewFromMailMessage(mm As MailMessage, generatedBy As String, messageCategory As SmtpServer.EmailTypes, batchId As Guid, Optional patientId As Guid = Nothing, Optional messageId As String = Nothing) As EmailSmsItem
            Dim item As New EmailSmsItem()
            With item
                .SetMessageCategory(messageCategory)
                .SetMessageType(MessageTypes.Email)
                .GeneratedBy = generatedBy
                .SetStatus(EmailSmsItemState.Statuses.Created, String.Format("Source: {0}", generatedBy))
                .MessageId = messageId
                .PatientID = patientId
                .SetBatchId(batchId)
                .From = mm.From.ToString()
                .SetTo(mm)
                .SetSubject(mm.Subject)
                .SetBody(mm.Body)
                ' The attachment names are joined with "; " and cut to 500 characters; the
                ' attachment contents are not stored here.
                .Attachments = StringProcessing.MyTrim(String.Join("; ", mm.Attachments.Select(Function(a) a.Name).ToList()), 500, False, True)
                .Save(True)
                ' Runs after the item row is saved, so a failure while writing the document leaves
                ' the item and its Created state already persisted.
                .SaveEmailToPatientDocuments(mm)
            End With
            Return item
        End Function

        Public Shared Function GetList(Optional where As String = Nothing, Optional orderBy As String = Nothing) As List(Of EmailSmsItem)
            Return Lists(Of EmailSmsItem).GetList(TableName, where, orderBy)
        End Function

        Public Shared Function GetOne(Optional where As String = Nothing, Optional orderBy As String = Nothing) As EmailSmsItem
            Return Lists(Of EmailSmsItem).GetOne(TableName, where, orderBy)
        End Function

        Public Shared Function GetOneById(emailSmsItemId As Guid) As EmailSmsItem
            Return GetOne(String.Format("EmailSmsItemID = '{0}'", emailSmsItemId), Nothing)
        End Function

        ''' <summary>
        ''' By default a cached copy older than 10 seconds is not served as is.
        ''' </summary>
        Public Shared Function GetCachedEmailSmsItem(id As Guid, Optional maxAgeSec As Integer = 10) As EmailSmsItem
            Dim response As Cache(Of EmailSmsItem).ResponseObject = Cache.GetObject(id, maxAgeSec, True)
            Return response.Value
        End Function

        Public Shared Sub SaveDataTableChanges(dt As DataTable)
            ' Applies the edits in a DataTable to EmailSMSItems through ChangeSet.
            ChangeSet.SaveDataTableChanges(Of EmailSmsItem)(dt, TableName)
        End Sub

    End Class

End Namespace
