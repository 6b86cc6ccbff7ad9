Namespace Models
''' <summary>
''' A raw audit entry: the changed table and XML snapshots of the row before (Deleted) and after
''' (Inserted) the change.
''' </summary>
Public Class AuditLogEntry
    Inherits ObjectCrud(Of AuditLogEntry)

    Private Const AuditTableName As String = "AuditLog"

    Public Class AuditLogFilter
        ''' <summary>
        ''' Tables whose entries are turned into details; entries of any other table are deleted.
        ''' </summary>
        Public Shared ReadOnly supportedTables As New List(Of String) From {
            "DocumentTemplates", "MicroTics", "CareProgramDetails", "Arrivals", "Patients", "Parents",
            "AppointmentTypes", "CarePrograms", "EmailSMSTemplates", "Groups", "GroupUsers", "Ledgers",
            "LedgerPaymentJunction", "NeedsToPay", "PatientDocuments", "PatientsAdjustments",
            "PatientsAppointments", "PatientsCarePrograms", "PatientsMessages", "PaymentMethods",
            "Payments", "Products", "SmtpServers", "SystemSettings", "Users", "ShiftComponents",
            "ShiftBreakdowns", "Shifts", "ShiftSets"}
    End Class

    Public Property AuditLogID As Guid
    Public Property ChangeDate As Date
    Public Property ChangeType As String
    Public Property Deleted As String
    Public Property Ignore As Boolean
    Public Property Inserted As String
    Public Property Processed As Boolean
    Public Property TableName As String

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, AuditTableName)
    End Sub

    Public Sub New()
        MyBase.New(AuditTableName)
        AuditLogID = Guid.NewGuid()
    End Sub

    Public Shared Function GetPagedCollection(where As String, take As Integer, skip As Integer) As PagedCollection(Of AuditLogEntry)
        Return New PagedCollection(Of AuditLogEntry)(AuditTableName, where, "ChangeDate, AuditLogID", take, skip)
    End Function

End Class
End Namespace
