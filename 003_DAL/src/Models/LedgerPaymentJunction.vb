' Junction rows link one ledger entry to one payment and record the amount of that payment applied
' to it. Ledger.RefreshPaidAmount relies on GetListByLedgerId to total what has been paid against
' an entry. GetListByPaymentId walks the link in the other direction. SetPaymentID moves a link to
' a different payment.
Namespace Models
Public Class LedgerPaymentJunction
    Inherits ObjectCrud(Of LedgerPaymentJunction)

    Public Property LedgerID As Guid
    Public Property PaidAmount As Decimal
    Public Property PaymentID As Guid
    Public Property PaymentNo As String
    Public Property ProviderID As Integer

#Region "Constructors"
    Private Const TableName As String = "LedgerPaymentJunction"
    ''' <summary>
    ''' Built from a loaded row; Lists.GetNew calls this constructor through reflection with one
    ''' DataRow argument.
    ''' </summary>
    Public Sub New(dr)
        MyBase.New(dr, TableName)
    End Sub
    Public Sub New()
        MyBase.New(TableName)
    End Sub
#End Region

#Region "Getters"
    Public Function GetPayment() As Payment
        Return Payment.GetOneById(PaymentID)
    End Function
    Public Function GetLedger() As Ledger
        Return Ledger.GetOneById(LedgerID)
    End Function
#End Region

#Region "Setters"
    ''' <summary>
    ''' The SQL update runs before PaymentID is reassigned, because its WHERE clause must match the
    ''' row by the old PaymentID plus LedgerID; if the property changed first, the filter would look
    ''' for the new id and update nothing. Only after that is the property set and the object saved.
    ''' </summary>
    Public Sub SetPaymentID(ByVal newPaymentId As Guid)
        Dim sqlStatement As String =
            String.Format("UPDATE LedgerPaymentJunction SET PaymentID = '{0}' WHERE PaymentID = '{1}' AND LedgerID = '{2}'", newPaymentId, PaymentID, LedgerID)
        DatabaseUtils.ExecuteNonQuery(sqlStatement)
        Me.PaymentID = newPaymentId
        Me.Save(True)
    End Sub
#End Region

#Region "List-methods"
    Public Shared Function GetOne(Optional ByVal where As String = Nothing,
                                  Optional ByVal orderBy As String = Nothing) _
                                  As LedgerPaymentJunction
        Return Lists(Of LedgerPaymentJunction).GetOne(TableName, where, orderBy)
    End Function

    Public Shared Function GetList(Optional ByVal where As String = Nothing,
                                   Optional ByVal orderBy As String = Nothing) _
                                   As List(Of LedgerPaymentJunction)
        Return Lists(Of LedgerPaymentJunction).GetList(TableName, where, orderBy)
    End Function

    ''' <summary>
    ''' Gives every payment link for one ledger entry, or an empty list when none exist;
    ''' Ledger.RefreshPaidAmount sums these rows.
    ''' </summary>
    Public Shared Function GetListByLedgerId(ByVal ledgerId As Guid,
                                   Optional ByVal orderBy As String = Nothing) _
                                   As List(Of LedgerPaymentJunction)
        Return GetList(String.Format("LedgerID = '{0}'", ledgerId), orderBy)
    End Function

    ''' <summary>
    ''' The reverse lookup, giving every ledger entry link that a single payment covers.
    ''' </summary>
    Public Shared Function GetListByPaymentId(ByVal paymentId As Guid,
                                   Optional ByVal orderBy As String = Nothing) _
                                   As List(Of LedgerPaymentJunction)
        Return GetList(String.Format("PaymentID = '{0}'", paymentId), orderBy)
    End Function
    Public Shared Sub SaveDataTableChanges(ByVal dt As DataTable)
        ChangeSet.SaveDataTableChanges(Of LedgerPaymentJunction)(dt, TableName)
    End Sub
#End Region
End Class
End Namespace
