' Maps one row of the Payments table onto an object, with loading and saving done by the
' ObjectCrud base and the shared Lists and ChangeSet helpers. A new payment gets its own id, the
' server time, the local machine name and an empty receipt number. PaymentMethod looks up the
' linked method on every call.
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports Encryption

Namespace Models
Public Class Payment
    Inherits ObjectCrud(Of Payment)

    ''' <summary>
    ''' Table name used by both constructors and by every shared helper.
    ''' </summary>
    Private Const TableName As String = "Payments"

    Public Property Amount As Decimal
    Public Property BankAccountID As Guid
    Public Property ChequeBankAndBranch As String
    Public Property ChequeDrawer As String
    Public Property CreditCardCVN As String
    Public Property CreditCardExpiry As Date
    Public Property CreditCardName As String
    Public Property CreditCardNumber As String
    Public Property [Date] As DateTime
    Public Property Notes As String
    Public Property ParentID As Guid
    Public Property PaymentID As Guid
    Public Property PaymentMethodID As Guid
    Public Property ReceiptNumber As String
    Public Property ZTMachineName As String

    Public Sub New()
        MyBase.New(TableName)
        PaymentID = Guid.NewGuid
        Me.Date = GetServerTime(100)
        ' Records which machine created the payment, with the name passed through Clean.TrimString
        ' with a length of 100.
        ZTMachineName = Clean.TrimString(Environment.MachineName, 100)
        ' Set to an empty string because ReceiptNumber must not be null when saved.
        ReceiptNumber = "" ' needs to default to not null
    End Sub

    ''' <summary>
    ''' Loads an existing payment; none of the new-payment defaults are applied.
    ''' </summary>
    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Function PaymentMethod() As PaymentMethod
        ' Not cached, so every call runs a query for the current PaymentMethodID.
        Return DAL.PaymentMethod.GetOne(String.Format("PaymentMethodID = '{0}'", PaymentMethodID), Nothing)
    End Function

    ' This function returns Nothing if no record is found
    Public Shared Function GetOne(Optional where As String = Nothing, Optional orderBy As String = Nothing) As Payment
        Return Lists(Of Payment).GetOne(TableName, where, orderBy)
    End Function

    Public Shared Function GetOneById(paymentId As Guid) As Payment
        ' The id is formatted as a quoted value into the where clause passed to Lists.
        Return Lists(Of Payment).GetOne(TableName, String.Format("paymentID = '{0}'", paymentId), Nothing)
    End Function

    ' Always returns a list. List is empty if no records found
    Public Shared Function GetList(Optional where As String = Nothing, Optional orderBy As String = Nothing) As List(Of Payment)
        Return Lists(Of Payment).GetList(TableName, where, orderBy)
    End Function

    Public Shared Sub SaveDataTableChanges(dt As DataTable)
        ChangeSet.SaveDataTableChanges(Of Payment)(dt, TableName)
    End Sub

End Class
End Namespace
