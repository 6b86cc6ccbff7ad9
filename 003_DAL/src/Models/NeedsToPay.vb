' Models a pending card payment in the NeedsToPay table, with the card details, patient, amount,
' attempt count and a status stored as the name of a Statuses member. SetStatus and GetStatus
' convert between that text and the enum, and the raw SQL in GetOneWithStatus and Reset writes the
' same names. GetOneWithStatus moves a record from one status to another with an update that only
' applies while the old status is still in place, then re-reads the record to report the outcome.
' Reset puts a record back to Pending with no attempts.
Option Strict On

Namespace Models
Public Class NeedsToPay
    Inherits ObjectCrud(Of NeedsToPay)

    ''' <summary>
    ''' These are stored as their names, so renaming a member leaves rows that no longer parse.
    ''' </summary>
    Public Enum Statuses
        Pending = 0
        Processing = 1
        Failed = 2
        Success = 3
        Deleted = 4
    End Enum

    Private Const TableName As String = "NeedsToPay"

    Public Property Amount As Decimal
    Public Property CCCVN As String
    Public Property CCExpiryMonth As String
    Public Property CCExpiryYear As String
    Public Property CCHolderName As String
    Public Property CCNumber As String
    Public Property CCProvidername As String
    Public Property [Date] As Date
    Public Property DetailedStatus As String
    Public Property LastAttemptOn As Date
    Public Property Message As String
    Public Property NeedstoPayID As Guid
    Public Property NoOfAttempts As Integer
    Public Property OrderNumber As String
    Public Property ParentID As Guid
    Public Property PatientEmail As String
    Public Property PatientID As Guid
    Public Property PatientMobilePhone As String
    Public Property PCPID As Guid
    Public Property ReceiptNumber As String
    Public Property SettlementDate As Date
    Public Property Status As String
    Public Property TransactionDate As Date
    Public Property UserID As Guid
    Public Property ZTPaymentAccount As Guid

    Public Sub New(dr As Object)
        MyBase.New(dr, TableName)
    End Sub

    ''' <summary>
    ''' A new record starts as Pending with a fresh id, a server-time date, blank card fields, zero
    ''' attempts and a fixed early LastAttemptOn.
    ''' </summary>
    Public Sub New()
        MyBase.New(TableName)
        NeedstoPayID = Guid.NewGuid
        SetStatus(Statuses.Pending)
        [Date] = MyDateAndTime.GetServerTime(100)
        CCCVN = ""
        CCExpiryMonth = ""
        CCExpiryYear = ""
        CCNumber = ""
        LastAttemptOn = #1/1/1900#
        NoOfAttempts = 0
    End Sub

    Public Function BankAccount() As DAL.Models.BankAccount
        ' An empty account id returns Nothing without a lookup.
        If ZTPaymentAccount = Guid.Empty Then Return Nothing
        Return DAL.Models.BankAccount.GetCachedBankAccount(ZTPaymentAccount, 10)
    End Function

    Public Function Patient() As DAL.Models.Patient
        If PatientID = Guid.Empty Then Return Nothing
        Return DAL.Models.Patient.GetCachedPatient(PatientID, 10)
    End Function

    Public Sub SetCcHolderName(cchName As String)
        CCHolderName = StringProcessing.ToLetters(cchName, True)
    End Sub

    Public Sub SetStatus(s As Statuses)
        Status = s.ToString
    End Sub

    Public Function GetStatus() As Statuses
        Dim value As Statuses
        ' When Status is blank or unknown, TryParse leaves value at its default of 0, so the
        ' record reads as Pending.
        [Enum].TryParse(Status, value)
        Return value
    End Function

    Public Function CreateLogMessage(source As String) As String
        ' The PatientID must resolve to a patient, because FullName is read from Patient() with no
        ' check; Amount is formatted as currency in the current culture.
        Return $"{Patient().FullName} | {Amount:c} | Marked for ZT payment | {source}"
    End Function

    Public Overrides Function ToString() As String
        Dim sb As New Text.StringBuilder
        sb.AppendLine($"ntpId: {NeedstoPayID}")
        sb.AppendLine($"patientId: {PatientID}")
        sb.AppendLine($"Date: {[Date]}")
        sb.AppendLine($"Amount: {Amount}")
        sb.AppendLine($"Status: {Status}")
        Return sb.ToString
    End Function

    Public Shared Function GetOne(Optional ByVal where As String = Nothing,
                                  Optional ByVal orderBy As String = Nothing) As NeedsToPay
        Return Lists(Of NeedsToPay).GetOne(TableName, where, orderBy)
    End Function

    Public Shared Function GetOneWithStatus(ByVal originalStatus As Statuses,
                                            ByVal finalStatus As Statuses,
                                            ByVal ntpId As Guid) As NeedsToPay
        Return GetOneWithStatus(originalStatus, finalStatus, $"NeedsToPayID = '{ntpId}'")
    End Function

    Public Shared Function GetOneWithStatus(ByVal originalStatus As Statuses,
                                            ByVal finalStatus As Statuses,
                                            Optional ByVal where As String = Nothing,
                                            Optional ByVal orderBy As String = Nothing) As NeedsToPay
        Dim ntp = GetOne(where, orderBy)
        If ntp Is Nothing Then Return Nothing
        ' Leaves early without writing when the stored status is not the expected one.
        If ntp.GetStatus <> originalStatus Then Return Nothing

        ' Interpolating the enums writes names such as 'Processing', matching what SetStatus
        ' stores; the Status condition makes the update change nothing if the status moved since
        ' the read.
        Dim q = $"UPDATE NeedsToPay SET Status = '{finalStatus}' WHERE NeedsToPayID = '{ntp.NeedstoPayID}' AND Status = '{originalStatus}'"
        ExecuteNonQuery(q)
        Dim nntp = GetOneById(ntp.NeedstoPayID)
        ' The re-read decides the result: the record is returned only when its status now equals
        ' finalStatus.
        Return If(nntp.GetStatus = finalStatus, nntp, Nothing)
    End Function

    Public Shared Function GetOneById(NeedsToPayId As Guid) As NeedsToPay
        Return Lists(Of NeedsToPay).GetOne(TableName, $"NeedsToPayID = '{NeedsToPayId}'", Nothing)
    End Function

    Public Shared Function GetList(Optional ByVal where As String = Nothing,
                                   Optional ByVal orderBy As String = Nothing) As List(Of NeedsToPay)
        Return Lists(Of NeedsToPay).GetList(TableName, where, orderBy)
    End Function

    Public Shared Sub SaveDataTableChanges(dt As DataTable)
        ChangeSet.SaveDataTableChanges(Of NeedsToPay)(dt, TableName)
    End Sub

    ''' <summary>
    ''' Whatever the current status, this clears the attempt count and order number and sets the
    ''' status back to Pending.
    ''' </summary>
    Public Shared Sub Reset(needsToPayId As Guid)
        Dim q = $"UPDATE NeedsToPay SET NoOfAttempts  = 0, Status = 'Pending', OrderNumber = '' " &
            $"WHERE NeedsToPayID = '{needsToPayId}'"
        ExecuteNonQuery(q)
    End Sub
End Class
End Namespace
