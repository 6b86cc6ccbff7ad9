' Pulls queued email delivery events for the current practice from a notification web service,
' applies each one to the matching EmailSmsItem, strips addresses that hard-bounced from patients
' and parents, and deletes each handled event from the service. CheckForAndApplyUpdates holds a
' named database lock while it fetches batches, groups events by MessageId in timestamp order, and
' reports progress through the StatusUpdated event. ApplyUpdate runs the same steps for a single
' event. Both paths share the private helpers below.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Text
Imports DAL
Imports DAL.Models
Imports Newtonsoft.Json

Public Class Ses

#Region " Classes "
    Public Class SesItem
#Region " Constructors "

#End Region 'Constructors

#Region " Properties "
        ''' <summary>
        ''' Backing field for Info; the setter also fills InfoParsed, so both stay in step whenever
        ''' JSON deserialization or code assigns Info.
        ''' </summary>
        Private _info As String
        <JsonProperty("info")> _
        Public Property Info() As String
            Get
                Return Me._info
            End Get
            Set(value As String)
                Me._info = value
                ' The info payload arrives as a JSON string inside the event, so it is parsed a
                ' second time here into typed fields.
                Me.InfoParsed = JsonConvert.DeserializeObject(Of InfoFields)(Me._info)
            End Set
        End Property
        <JsonProperty("eventType")> _
        Public Property EventType As String
        <JsonProperty("expires")> _
        Public Property Expires As Long
        <JsonProperty("practiceId")> _
        Public Property PracticeId As String
        <JsonProperty("messageId")> _
        Public Property MessageId As String
        <JsonProperty("timestamp")> _
        Public Property Timestamp As Long
        ''' <summary>
        ''' Excluded from JSON so it is never read or written directly; it is only derived from
        ''' Info.
        ''' </summary>
        <JsonIgnore()>
        Public Property InfoParsed As InfoFields
#End Region 'Properties

#Region " Methods "
        ''' <summary>
        ''' Timestamp is in Unix epoch milliseconds; for example, 1000 becomes one second after the
        ''' epoch, shown in the machine's local time zone.
        ''' </summary>
        Public Function TimestampAsDate() As DateTime
            Return EpochToDateTime(Me.Timestamp)
        End Function
        Private Function EpochToDateTime(epoch As Long) As DateTime
            Return DateTimeOffset.FromUnixTimeMilliseconds(epoch).LocalDateTime
        End Function
#End Region 'Methods

        Public Class Recipient
            <JsonProperty("emailAddress")> _
            Public Property EmailAddress As String
            <JsonProperty("action")> _
            Public Property Action As String
            <JsonProperty("status")> _
            Public Property Status As String
            <JsonProperty("diagnosticCode")> _
            Public Property DiagnosticCode As String
            ''' <summary>
            ''' Joins the four fields with ", "; a field that is Nothing shows as an empty slot
            ''' between commas.
            ''' </summary>
            Public Overrides Function ToString() As String
                Dim sItems As New List(Of String) From {
                    Me.EmailAddress,
                    Me.Action,
                    Me.Status,
                    Me.DiagnosticCode
                }
                Return String.Join(", ", sItems)
            End Function
        End Class
        Public Class InfoFields
            <JsonProperty("smtpResponse")> _
            Public Property SmtpResponse As String
            <JsonProperty("processingTimeMillis")> _
            Public Property ProcessingTimeMillis As String
            <JsonProperty("userAgent")> _
            Public Property UserAgent As String
            <JsonProperty("ipAddress")> _
            Public Property IpAddress As String
            <JsonProperty("link")> _
            Public Property Link As String
            <JsonProperty("bounceType")> _
            Public Property BounceType As String
            <JsonProperty("reportingMTA")> _
            Public Property ReportingMta As String
            <JsonProperty("bouncedRecipients")> _
            Public Property BouncedRecipients As List(Of Recipient)
            <JsonProperty("bounceSubType")> _
            Public Property BounceSubType As String
            <JsonProperty("feedbackId")> _
            Public Property FeedbackId As String
            <JsonProperty("remoteMtaIp")> _
            Public Property RemoteMtaIp As String
            <JsonProperty("complainedRecipients")> _
            Public Property ComplainedRecipients As List(Of Recipient)
            <JsonProperty("complaintFeedbackType")> _
            Public Property ComplaintFeedbackType As String
            <JsonProperty("arrivalDate")> _
            Public Property ArrivalDate As String
            ''' <summary>
            ''' Builds one "Label: value" line per property that is set, found by reflection, and
            ''' skips properties that are Nothing. UpdateEsiStatus stores this text as the status
            ''' detail.
            ''' </summary>
            Public Overrides Function ToString() As String
                Dim pis As PropertyInfo() = Me.GetType.GetProperties()
                Dim sb As New StringBuilder
                For Each pi As PropertyInfo In pis
                    Dim val As Object = pi.GetValue(Me)
                    If val Is Nothing Then Continue For
                    ' Any property whose type name contains "List" is cast to List(Of Recipient).
                    ' That holds for both recipient lists, and each recipient is joined with " |
                    ' ".
                    If pi.PropertyType.Name.Contains("List") Then
                        Dim vals As List(Of Recipient) = DirectCast(val, List(Of Recipient))
                        val = String.Join(" | ", vals.Select(Function(v) v.ToString()))

                    End If
                    sb.AppendLine(String.Format("{0}: {1}", StringProcessing.AddSpacesToPascalCase(pi.Name, False), val))
                Next
                Return sb.ToString()
            End Function
        End Class
    End Class
#End Region 'Classes

#Region " Delegates, Events, Views "
    ''' <summary>
    ''' Raised once for each progress change of the current batch's reporter.
    ''' </summary>
    Public Event StatusUpdated As StatusUpdatedEventHandler
    Public Delegate Sub StatusUpdatedEventHandler(status As ProgressChangedEventArgs)
#End Region 'Delegates, Events, Views

#Region " Declarations "
    ''' <summary>
    ''' Falls back to the built-in root when the SesUrlRoot app setting is absent.
    ''' </summary>
    Private Shared ReadOnly UrlRoot As String = If(Configuration.ConfigurationManager.AppSettings("SesUrlRoot"), "https://notifications.example")
    ''' <summary>
    ''' The "{0}" placeholder is kept on purpose and is later filled with the practice id, giving
    ''' root/ses/&lt;practiceId&gt;.
    ''' </summary>
    Private Shared ReadOnly UrlGetList As String = String.Format("{0}/ses/{1}", UrlRoot, "{0}")
    ''' <summary>
    ''' Becomes root/ses/&lt;practiceId&gt;/&lt;timestamp&gt;; DeleteItem fills it, so an event is
    ''' identified by practice and timestamp rather than by message id.
    ''' </summary>
    Private Shared ReadOnly UrlDeleteItem As String = String.Format("{0}/ses/{1}/{2}", UrlRoot, "{0}", "{1}")
    ''' <summary>
    ''' A new reporter is assigned for each fetched batch. WithEvents moves the handler to the new
    ''' instance, so progress restarts per batch.
    ''' </summary>
    Private WithEvents _progressReporter As Progress.Reporter
#End Region 'Declarations

#Region " Methods "
    Private Sub _progressReporter_ProgressChanged(status As ProgressChangedEventArgs) Handles _progressReporter.ProgressChanged
        RaiseEvent StatusUpdated(status)
    End Sub
    Public Sub CheckForAndApplyUpdates()
        ' The lock times out after ten minutes. If it is not acquired, the exception is thrown
        ' before the Try, so it is neither reported nor followed by a lock release.
        Dim lckGot As Boolean = Lock.GetLock(DAL.Models.Lock.LockTypes.SesUpdate, New TimeSpan(0, 10, 0))
        If Not lckGot Then
            ' The lock in use (GetOpenLock finds only an expired one, so it gave Nothing here).
            Dim lck As DAL.Models.Lock = Lists(Of DAL.Models.Lock).GetOne("Locks", $"Name = '{DAL.Models.Lock.LockTypes.SesUpdate}'")
            Throw New Exception(String.Format("Cannot acquire lock. In use on machine '{0}', pid {1}", lck.MachineName, lck.Pid))
        End If
        Try
            Dim ss As SystemSettings = SystemSettings.GetCachedSystemSettings(10)
            Dim url As String = String.Format(UrlGetList, ss.PracticeID)
            Dim items As List(Of SesItem)
            Dim deleteFailed As Boolean = False
            ' The loop ends when a fetch returns no items, so each processed item has to be
            ' deleted from the service to keep it out of the next fetch. An item whose delete
            ' failed would come back in every fetch, so the loop also ends after that batch.
            Do
                items = DAL.Http.GetList(Of SesItem)(url)
                _progressReporter = New Progress.Reporter(items.Count)
                ' Sorting before grouping keeps each group's events in time order, so an item's
                ' status is applied oldest to newest and the latest event's status is the last one
                ' set.
                Dim esiItems As List(Of IGrouping(Of String, SesItem)) = items.OrderBy(Function(item) item.Timestamp).GroupBy(Function(item) item.MessageId).ToList
                For Each g As IGrouping(Of String, SesItem) In esiItems
                    Dim item As SesItem = g.First()
                    ' Looked up once per message. If no item matches, esi is Nothing; the status
                    ' update and save are then skipped, but bounce handling and deletion still
                    ' run.
                    Dim esi As EmailSmsItem = EmailSmsItem.GetOne(String.Format("MessageId = '{0}'", SqlQuote(item.MessageId)), Nothing)
                    For Each si In g
                        UpdateEsiStatus(esi, si)
                        CheckToDisableBouncedEmails(si)
                        If Not DeleteItem(si) Then deleteFailed = True
                        _progressReporter.IncrementProgress()
                    Next
                    ' Saved and notified once per message, after all of its events have been
                    ' applied.
                    SaveAndNotifyEsiChanges(esi)
                Next
            Loop Until items.Count = 0 OrElse deleteFailed
        Catch ex As Exception
            Config.ReportError("Ses - CheckForAndApplyUpdates", ex, Nothing)
        Finally
            Lock.ReleaseLock(DAL.Models.Lock.LockTypes.SesUpdate)
        End Try
    End Sub
    ''' <summary>
    ''' Unlike the batch loop, this path saves before handling bounces and ignores whether the
    ''' delete succeeded.
    ''' </summary>
    Public Shared Sub ApplyUpdate(item As SesItem)
        Try
            Dim esi = EmailSmsItem.GetOne(String.Format("MessageId = '{0}'", SqlQuote(item.MessageId)), Nothing)
            UpdateEsiStatus(esi, item)
            SaveAndNotifyEsiChanges(esi)
            CheckToDisableBouncedEmails(item)
            DeleteItem(item)
        Catch errEx As Exception
            Config.ReportError("Ses - ApplyUpdate", errEx, Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a quoted SQL literal; for example, a'b
    ''' becomes a''b.
    ''' </summary>
    Private Shared Function SqlQuote(value As String) As String
        If value Is Nothing Then Return Nothing
        Return value.Replace("'", "''")
    End Function
    Private Shared Sub UpdateEsiStatus(esi As EmailSmsItem, item As SesItem)
        If esi Is Nothing OrElse item Is Nothing Then Exit Sub
        ' The event type becomes the status, the parsed info text becomes the detail, and the
        ' event time becomes the local timestamp.
        esi.SetStatus(item.EventType, item.InfoParsed.ToString, item.TimestampAsDate)
    End Sub
    Private Shared Sub SaveAndNotifyEsiChanges(esi As EmailSmsItem)
        If esi Is Nothing Then Exit Sub
        esi.Save(True)
        Email.NotifyEsiChanges(esi)
    End Sub
    Private Shared Sub CheckToDisableBouncedEmails(item As SesItem)
        If item Is Nothing Then Exit Sub
        Try
            ' Only permanent-style bounces clear addresses. Transient bounces and other event
            ' types leave contacts untouched.
            If item.EventType <> "bounce" Then Exit Sub
            If item.InfoParsed.BounceType = "Transient" Then Exit Sub
            ' A missing InfoParsed or recipient list throws here; the Catch reports it, so the
            ' caller still goes on to delete the event.
            Dim emails As List(Of String) = item.InfoParsed.BouncedRecipients.Select(Function(br) br.EmailAddress).ToList
            DisableBouncedEmails(emails)
        Catch errEx As Exception
            Config.ReportError("Ses - CheckToDisableBouncedEmails", errEx, Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' For each bounced address, this clears it from every patient and parent that uses it, adds
    ''' notes, and queues one patient message for each affected patient.
    ''' </summary>
    Private Shared Sub DisableBouncedEmails(bouncedEmails As List(Of String))
        For Each be As String In bouncedEmails
            Dim patientsToRemoveEmail As New List(Of Guid)
            'patient email address was sent an email
            Dim patients As List(Of Patient) = Patient.GetList(String.Format("Email = '{0}'", SqlQuote(be)), Nothing)
            For Each p In patients
                With p
                    .AppendNote(String.Format("Bounced email removed from patient: {0}", be), True, "System")
                    ' Only the patient's own email field is cleared, after a note records which
                    ' address was removed.
                    .Email = ""
                    .Save(True)
                    patientsToRemoveEmail.Add(.PatientID)
                End With
            Next
            'parent email address was sent an email
            Dim parents As List(Of Parent) = Parent.GetList(String.Format("HomeEmail = '{0}' OR StatementEmail = '{0}'", SqlQuote(be)), Nothing)
            For Each p In parents
                With p
                    ' Matching either parent field clears both fields and turns off statement
                    ' emailing.
                    .HomeEmail = ""
                    .StatementEmail = ""
                    .StatementsByEmail = False
                    .Save(True)
                    ' Every patient of the parent gets a family note, and their ids are added so
                    ' they also receive the message below.
                    Dim patientsByParentId As List(Of Patient) = Patient.GetList(String.Format("ParentID = '{0}'", p.ParentID), Nothing)
                    patientsByParentId.ForEach( _
                        Sub(patient)
                            With patient
                                .AppendNote(String.Format("Bounced email removed from family: {0}", be), True, "System")
                                .Save(True)
                            End With
                        End Sub)
                    Dim patientIds As List(Of Guid) = patientsByParentId.Select(Function(patient) patient.PatientID).ToList
                    patientsToRemoveEmail.AddRange(patientIds)
                End With
            Next
            ' Distinct stops a patient from getting two messages when they matched directly and
            ' also belong to a matching parent.
            Dim patientIdsDistinct = patientsToRemoveEmail.Distinct.ToList()
            patientIdsDistinct.ForEach( _
                Sub(patientId)
                    Dim msg As New PatientsMessage()
                    With msg
                        .Message = String.Format("Email bounced and removed: {0}", be)
                        .SetDeliverAt(PatientsMessage.DeliverAts.Patient)
                        .PatientID = patientId
                        .Save(True)
                    End With
                End Sub)
        Next
    End Sub
    Private Shared Function DeleteItem(item As SesItem) As Boolean
        ' Exit Function here returns the Boolean default, so a Nothing item counts as a failed
        ' delete.
        If item Is Nothing Then Exit Function
        Try
            Dim url As String = String.Format(UrlDeleteItem, item.PracticeId, item.Timestamp)
            DAL.Http.Delete(url)
            Return True
        Catch errEx As Exception
            Config.ReportError("Ses-DeleteItem", errEx, {String.Format("MessageId: {0}", item.MessageId)})
            Return False
        End Try
    End Function
#End Region 'Methods

End Class
