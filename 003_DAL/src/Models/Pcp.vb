Namespace Models
Public Class Pcp
    Inherits ObjectCrud(Of Pcp)

    Private Const TableName As String = "PatientsCarePrograms"

    Public Property BankAccountID As Guid
    Public Property CareProgramID As Guid
    Public Property EndDate As Date
    Public Property PatientID As Guid
    Public Property PatientsCareProgramID As Guid
    Public Property PaymentClass As String
    Public Property PaymentType As String
    Public Property StartDate As Date

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        ' New records get a fresh PatientsCareProgramID; the drOrId constructor sets none.
        PatientsCareProgramID = Guid.NewGuid()
    End Sub

    Public Shared Function GetList(Optional where As String = Nothing, Optional orderBy As String = Nothing) As List(Of Pcp)
        Return Lists(Of Pcp).GetList(TableName, where, orderBy)
    End Function

    Public Shared Function GetOne(Optional where As String = Nothing, Optional orderBy As String = Nothing) As Pcp
        Return Lists(Of Pcp).GetOne(TableName, where, orderBy)
    End Function

    Public Shared Function GetOneById(pcpId As Guid, patientId As Guid) As Pcp
        ' Both IDs must match, so a pcpId paired with another patient's ID finds no row.
        Return GetOne($"PatientsCareProgramID = '{pcpId}' AND PatientID = '{patientId}'")
    End Function

    ''' <summary>
    ''' The program runs from the start of StartDate to the end of EndDate.
    ''' </summary>
    Public Function ContainsDate(d As Date) As Boolean
        ' With StartDate at 10:30 on the 1st and EndDate on the 31st, any moment from midnight of
        ' the 1st up to, but not including, midnight after the 31st counts, since both times of
        ' day are dropped.
        Return d >= StartDate.Date AndAlso d < EndDate.Date.AddDays(1)
    End Function

    Public Function GetBankAccount() As BankAccount
        ' An unset BankAccountID returns Nothing without touching the cache; otherwise the lookup
        ' goes through BankAccount's cache with 10 as its age argument.
        If BankAccountID = Guid.Empty Then Return Nothing
        Return BankAccount.GetCachedBankAccount(BankAccountID, 10)
    End Function
End Class
End Namespace
