' Processes unhandled audit log entries in pages of 200 while holding a shared AuditLogProcessing
' lock, turning each entry's stored inserted/deleted row snapshots into per-column detail records.
' ProcessRawAudits drives the loop. For each entry it refreshes the lock and reports progress. It
' deletes entries it cannot or need not describe, strips ignored columns, and saves the remaining
' details. Then it marks the entry processed and clears its snapshots. GetAlds maps the table name
' to a model type, and the generic overloads rebuild objects from the snapshots and compare them
' according to the change type. StopProcessing sets a flag that is checked between entries and
' between pages, and the lock is released in a Finally block even when processing throws.
Imports System.ComponentModel

Namespace Models
    Public Class AuditLogProcessor
        Public Event RawAuditProcessing(ByVal args As ProgressChangedEventArgs)

        ''' <summary>
        ''' Column names whose detail records are removed before saving, so an entry that changed
        ''' only these columns is deleted rather than marked processed; matching is an exact,
        ''' case-sensitive string comparison.
        ''' </summary>
        Private ReadOnly _fieldsToIgnore As List(Of String) = New List(Of String) From {"ReadablePatientIDIndex", "ModifiedByUserID",
                                                                                        "ModifiedDate", "HICAPSClick_Counter", "IsHICAPSClickedForLastPayment",
                                                                                        "LastClickedPaymentButton", "MultiPaymentButtonLastSelection",
                                                                                        "PaymentAndSaleLastSaveSelection", "RendavioChanged", "RendavioHash", "WebUpdateStatus",
                                                                                        "EncryptedStatus", "EncryptedDateOfStatus", "EncryptedCheckDate", "PaymentNoIndex", "HICAPSClick_Counter", "AppBookMaximized"}
        ''' <summary>
        ''' Set by StopProcessing and never reset, so once set, later runs take the lock, fetch one
        ''' page and exit without processing anything.
        ''' </summary>
        Private _stopProcessing As Boolean
        Private _countRawAudits As Integer
        Private _iRawAudits As Integer
        ''' <summary>
        ''' Lock lifetime in minutes; RefreshLock renews one minute before this runs out.
        ''' </summary>
        Private Const LockRefreshIntervalMin As Integer = 5
        Private _lastLockRefresh As DateTime

        Public Sub ProcessRawAudits()
            GetLock()
            Try
                ' Always page 0: every handled entry is either deleted or marked Processed, so it
                ' drops out of the filter and the next query returns the following unprocessed
                ' batch.
                Dim pcOfAles As PagedCollection(Of AuditLogEntry) = GetPagedCollectionOfAles()
                ' The total from the first query is the progress denominator for the whole run,
                ' even as later pages are fetched.
                InitProgress(pcOfAles.TotalCount)
                ' Ends when a query returns an empty page or a stop is requested.
                While pcOfAles.Collection.Count > 0 AndAlso Not _stopProcessing
                    For Each ale As AuditLogEntry In pcOfAles.Collection
                        If _stopProcessing Then Exit For
                        RefreshLock()
                        UpdateProgress()
                        ' Entries for tables outside supportedTables are discarded without
                        ' generating details.
                        If Not AuditLogEntry.AuditLogFilter.supportedTables.Any(Function(ttp) ttp = ale.TableName) Then
                            ' Table isn't needed for processing.
                            ale.Delete()
                            Continue For
                        End If
                        Dim colAlds As List(Of AuditLogDetail) = GetAlds(ale)
                        ' Nothing means the change type was unrecognised or the snapshot it needs
                        ' was missing, e.g. an UPDATE without Deleted data.
                        If colAlds Is Nothing Then
                            ale.Delete()
                            Continue For
                        End If
                        With colAlds
                            ' Ignored columns are removed before saving, so they are never
                            ' persisted as details.
                            .RemoveAll(Function(ald) _fieldsToIgnore.Any(Function(fti) fti = ald.ColumnName))

                            .ForEach(Sub(ald) ald.Save(True))
                            If .Count = 0 Then    ' None of the ALDs had any effective changes.
                                ale.Delete()
                                Continue For
                            End If
                            ale.Processed = True
                            ale.Save(True)
                            ' Once details are saved, the raw snapshots are cleared, leaving only
                            ' the detail records to describe the change.
                            Dim sql As String = $"Update AuditLog SET Inserted = NULL, Deleted = NULL Where AuditLogID = '{ale.AuditLogID}'"
                            ExecuteNonQuery(sql)
                        End With
                    Next
                    ' Re-queries after each page because the previous page's entries no longer
                    ' match the filter.
                    pcOfAles = GetPagedCollectionOfAles()
                End While
            Finally
                ' Runs on both normal exit and exceptions, so a failure mid-page does not hold the
                ' lock until it expires.
                ReleaseLock()
            End Try
        End Sub
        Private Function GetPagedCollectionOfAles() As PagedCollection(Of AuditLogEntry)
            ' Unprocessed, non-ignored entries, 200 per page, page index 0.
            Return AuditLogEntry.GetPagedCollection("Processed = 0 AND Ignore = 0", 200, 0)
        End Function
        Public Sub StopProcessing()
            _stopProcessing = True
        End Sub
        Private Sub InitProgress(ByVal n As Integer)
            _countRawAudits = n
            _iRawAudits = 0
        End Sub
        Private Sub UpdateProgress()
            _iRawAudits += 1
            ' Raises the event only on every 10th entry to limit event traffic.
            If _iRawAudits Mod 10 = 0 Then
                ' E.g. 30 of 120 gives 3000 / 120 = 25%. Min caps the value at 100 in case more
                ' entries are processed than the initial total counted.
                Dim pctProgress As Integer = Math.Min(CInt((_iRawAudits * 100) / _countRawAudits), 100)
                Dim progressText As String = $"{_iRawAudits} of {_countRawAudits}"
                RaiseEvent RawAuditProcessing(New ProgressChangedEventArgs(pctProgress, progressText))
            End If
        End Sub
        Private Sub GetLock()
            ' Tries to take the lock for five minutes; if that fails, it attempts a refresh
            ' instead, and throws only when both calls return False.
            Dim gotLock As Boolean = Lock.GetLock(Lock.LockTypes.AuditLogProcessing, New TimeSpan(0, LockRefreshIntervalMin, 0))
            If Not gotLock Then gotLock = Lock.RefreshLock(Lock.LockTypes.AuditLogProcessing, New TimeSpan(0, LockRefreshIntervalMin, 0))
            If Not gotLock Then Throw New Exception("Unable to secure AuditLogProcessing lock")
            _lastLockRefresh = DateTime.Now
        End Sub
        Private Sub RefreshLock()
            ' Renews once more than four minutes have passed since the last renewal. E.g. renewed
            ' at 10:00, the first entry handled after 10:04 renews again, within the five-minute
            ' lifetime.
            If _lastLockRefresh + New TimeSpan(0, LockRefreshIntervalMin - 1, 0) < DateTime.Now Then
                GetLock()
            End If
        End Sub
        Private Sub ReleaseLock()
            Lock.ReleaseLock(Lock.LockTypes.AuditLogProcessing)
        End Sub
        ''' <summary>
        ''' Selects the model type for the entry's table name so the generic overload can rebuild
        ''' typed objects from the snapshots; unmatched tables yield an empty list, which the caller
        ''' treats as nothing to keep.
        ''' </summary>
        Private Function GetAlds(ByVal auditEntry As AuditLogEntry) As List(Of AuditLogDetail)
            ' This is a kludge, but since most of the ALDs in the DB don't include insert/delete changes in the audit log, they need to manually pass in the object instances.
            ' This can be disregarded when actually going through the audit log itself.
            Select Case auditEntry.TableName
                Case "DocumentTemplates"
                    Return GetAlds(Of DocumentTemplate)(auditEntry)
                Case "MicroTics"
                    Return GetAlds(Of Microtic)(auditEntry)
                Case "CareProgramDetails"
                    Return GetAlds(Of CareProgramDetail)(auditEntry)
                Case "Arrivals"
                    Return GetAlds(Of Arrival)(auditEntry)
                Case "Patients"
                    Return GetAlds(Of Patient)(auditEntry)
                Case "Parents"
                    Return GetAlds(Of Parent)(auditEntry)
                Case "AppointmentTypes"
                    Return GetAlds(Of AppointmentType)(auditEntry)
                Case "CarePrograms"
                    Return GetAlds(Of CareProgram)(auditEntry)
                Case "EmailSMSTemplates"
                    Return GetAlds(Of EmailSmsTemplate)(auditEntry)
                Case "Groups"
                    Return GetAlds(Of [Group])(auditEntry)
                Case "GroupUsers"
                    Return GetAlds(Of GroupUser)(auditEntry)
                Case "Ledgers"
                    Return GetAlds(Of Ledger)(auditEntry)
                Case "LedgerPaymentJunction"
                    Return GetAlds(Of LedgerPaymentJunction)(auditEntry)
                Case "NeedsToPay"
                    Return GetAlds(Of NeedsToPay)(auditEntry)
                Case "PatientDocuments"
                    Return GetAlds(Of PatientDocument)(auditEntry)
                Case "PatientsAdjustments"
                    Return GetAlds(Of PatientsAdjustment)(auditEntry)
                Case "PatientsAppointments"
                    Return GetAlds(Of Appointment)(auditEntry)
                Case "PatientsCarePrograms"
                    Return GetAlds(Of Pcp)(auditEntry)
                Case "PatientsMessages"
                    Return GetAlds(Of PatientsMessage)(auditEntry)
                Case "PaymentMethods"
                    Return GetAlds(Of PaymentMethod)(auditEntry)
                Case "Payments"
                    Return GetAlds(Of Payment)(auditEntry)
                Case "Products"
                    Return GetAlds(Of Product)(auditEntry)
                Case "SmtpServers"
                    Return GetAlds(Of SmtpServer)(auditEntry)
                Case "SystemSettings"
                    Return GetAlds(Of SystemSettings)(auditEntry)
                Case "Users"
                    Return GetAlds(Of User)(auditEntry)
                Case "ShiftComponents"
                    Return GetAlds(Of ShiftComponent)(auditEntry)
                Case "ShiftBreakdowns"
                    Return GetAlds(Of ShiftBreakdown)(auditEntry)
                Case "Shifts"
                    Return GetAlds(Of Shift)(auditEntry)
                Case "ShiftSets"
                    Return GetAlds(Of ShiftSet)(auditEntry)
                    ' Basically, the ALEs for tables not listed above mostly did not generate ALDs. Hence, E/F.
                Case Else
                    Return New List(Of AuditLogDetail)
            End Select
        End Function
        Private Function GetAlds(Of T As {ObjectCrud(Of T), New})(ByVal auditEntry As AuditLogEntry) As List(Of AuditLogDetail)
            ' Each snapshot is rebuilt into a T only when present; an absent snapshot leaves the
            ' variable as Nothing, which GenerateAlds checks.
            Dim inserted As T = If(auditEntry.Inserted Is Nothing, Nothing, NewOfType(Of T)(auditEntry.Inserted))
            Dim deleted As T = If(auditEntry.Deleted Is Nothing, Nothing, NewOfType(Of T)(auditEntry.Deleted))
            Dim colAlds As List(Of AuditLogDetail) = GenerateAlds(auditEntry, deleted, inserted)
            Return colAlds
        End Function
        Private Function GenerateAlds(Of T As {ObjectCrud(Of T), New})(ByVal auditEntry As AuditLogEntry, ByVal deleted As T, ByVal inserted As T) As List(Of AuditLogDetail)
            ' UPDATE compares the old object against the new one. INSERT and DELETE describe the
            ' single snapshot with the Create or Delete audit type.
            Select Case auditEntry.ChangeType
                Case "UPDATE"
                    If deleted IsNot Nothing AndAlso inserted IsNot Nothing Then
                        Return deleted.GetAuditLogDetails(inserted, auditEntry.AuditLogID)
                    End If
                Case "INSERT"
                    If inserted IsNot Nothing Then
                        Return inserted.GetAuditLogDetails(auditEntry.AuditLogID, ObjectCrud(Of T).AuditTypes.Create)
                    End If
                Case "DELETE"
                    If deleted IsNot Nothing Then
                        Return deleted.GetAuditLogDetails(auditEntry.AuditLogID, ObjectCrud(Of T).AuditTypes.Delete)
                    End If
                Case Else
                    Return Nothing
            End Select
            ' Reached when the change type matched but a snapshot that case needs is absent.
            Return Nothing
        End Function
    End Class
End Namespace
