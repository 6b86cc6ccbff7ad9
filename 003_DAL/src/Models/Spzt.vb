' Maps rows of the ScheduledPayZeroTouch table, each a planned payment for a patient's care
' program, and checks whether that payment can go ahead. Validate loads the linked care program
' and writes its findings into the Error property. Error is left as Nothing when every rule
' passes. Validate does not save the record, so callers must persist the result themselves.
Namespace Models
Public Class Spzt
    Inherits ObjectCrud(Of Spzt)

    Private Const TableName As String = "ScheduledPayZeroTouch"

    Public Property CreatedBy As String
    Public Property PaymentDate As DateTime
    Public Property CreatedDate As DateTime
    Public Property PaymentAmount As Decimal
    Public Property NeedsToPayID As Guid
    Public Property PCPID As Guid
    Public Property ScheduledPayZeroTouchID As Guid
    Public Property PatientID As Guid
    Public Property ParentID As Guid
    Public Property ScheduledPayStartDate As DateTime
    Public Property [Error] As String

    Public Sub New()
        MyBase.New(TableName)
        ScheduledPayZeroTouchID = Guid.NewGuid()
    End Sub

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Function GetPatientsCareProgram() As Pcp
        Return Pcp.GetOne($"PatientsCareProgramID = '{PCPID}'")
    End Function

    Public Function GetPatient() As Patient
        Return Patient.GetOne($"PatientID = '{PatientID}'")
    End Function

    Public Sub Validate()

        ' A row that is already linked to a NeedsToPayID is not checked again and keeps its
        ' current Error.
        If Me.NeedsToPayID <> Guid.Empty Then Exit Sub
        Dim careProgram = Pcp.GetOneById(Me.PCPID, Me.PatientID)
        ' Without a program, the remaining rules cannot be evaluated, so this single message
        ' replaces them all.
        If careProgram Is Nothing Then
            [Error] = "Invalid PatientsCareProgramID"
            Exit Sub
        End If

        Dim dateIsInPcp = careProgram.ContainsDate(PaymentDate)

        Dim programIsScheduledPayAndZeroTouch = careProgram.PaymentType = "Zero-Touch" AndAlso
                careProgram.PaymentClass = "Schedule Pay"

        Dim amountSet = PaymentAmount > Decimal.Zero

        ' The date is compared with the current time, not with the program dates. For example,
        ' with now at 15 March, a payment dated 14 February counts as too old and one dated 16
        ' February does not.
        Dim dateIsOverAMonthOld = PaymentDate < DateTime.Now.AddMonths(-1)

        Dim hasBankAccount = careProgram.GetBankAccount IsNot Nothing

        ' Each failing rule adds its own message, so several problems are reported together
        ' instead of stopping at the first one.
        Dim ls = New List(Of String)
        If Not dateIsInPcp Then ls.Add("Scheduled payment falls outside of care program")
        If Not programIsScheduledPayAndZeroTouch Then ls.Add("Program is not Scheduled Pay and Zero Touch")
        If Not amountSet Then ls.Add("Payment amount must be greater than zero")
        If Not hasBankAccount Then ls.Add("Bank account must be set")
        If dateIsOverAMonthOld Then ls.Add(
            $"Payment is too old, due {MyDateAndTime.HumanizeTimespan(Me.PaymentDate - DateTime.Now, False)}")
        If ls.Count = 0 Then
            Me.Error = Nothing
        Else
            ' The messages are joined one per line and passed through MyTrim with a limit of 200
            ' before being stored.
            Me.Error = MyTrim(String.Join(vbCrLf, ls), 200, False, True)
        End If


    End Sub

    Public Shared Function GetOne(Optional ByVal where As String = Nothing, Optional ByVal orderBy As String = Nothing) As Spzt
        Return Lists(Of Spzt).GetOne(TableName, where, orderBy)
    End Function

    Public Shared Function GetOneById(SPZTId As Guid) As Spzt
        Return Lists(Of Spzt).GetOne(TableName, $"ScheduledPayZeroTouchID = '{SPZTId}'", Nothing)
    End Function

    Public Shared Function GetList(Optional ByVal where As String = Nothing, Optional ByVal orderBy As String = Nothing) As List(Of Spzt)
        Return Lists(Of Spzt).GetList(TableName, where, orderBy)
    End Function

#Region "Save changes from DataTable"

    Public Shared Sub SaveDataTableChanges(dt As DataTable)
        ChangeSet.SaveDataTableChanges(Of Spzt)(dt, TableName)
    End Sub

#End Region

End Class
End Namespace
