' Ledger entry objects map rows of the Ledgers table onto typed properties, with loading, saving
' and bulk table changes handed to ObjectCrud, Lists and ChangeSet. An entry's paid state comes
' from the LedgerPaymentJunction rows that share its LedgerID. RefreshPaidAmount loads those rows,
' totals their amounts into PaidAmount, then calls SetPaid to compare that total with Total.
Namespace Models
Public Class Ledger
    Inherits ObjectCrud(Of Ledger)

    Public Property Billed As Decimal
    Public Property DoctorID As Guid
    Public Property Fee As Decimal
    Public Property GST As Decimal
    Public Property InsuranceDate As DateTime
    Public Property InsurancePaid As Boolean
    Public Property LedgerDate As DateTime
    Public Property LedgerID As Guid
    Public Property ModifiedByUserID As Guid
    Public Property ModifiedDate As DateTime
    Public Property NeedsToPayID As Guid
    Public Property Paid As Boolean
    Public Property PaidAmount As Decimal
    Public Property ParentID As Guid
    Public Property PatientID As Guid
    Public Property PatientsAppointmentID As Guid
    Public Property PatientsCareProgramID As Guid
    Public Property ProductID As Guid
    Public Property Quantity As Integer
    Public Property StateTax As Decimal
    Public Property ThirdPartyPaid As Decimal
    Public Property Total As Decimal
    Public Property UserID As Guid
    Public Property Void As Boolean

#Region "Constructors"
    Private Const TableName As String = "Ledgers"

    ''' <summary>
    ''' Wraps existing data handed to the base class; Lists.GetNew reaches this constructor with a
    ''' DataRow, since the parameter is untyped.
    ''' </summary>
    Public Sub New(idDrXml)
        MyBase.New(idDrXml, TableName)
    End Sub
    ''' <summary>
    ''' A new entry gets its own LedgerID, a server-supplied date and a default quantity of one
    ''' before it is ever saved.
    ''' </summary>
    Public Sub New()
        MyBase.New(TableName)
        LedgerID = System.Guid.NewGuid()
        LedgerDate = MyDateAndTime.GetServerTime(100)
        Quantity = 1
    End Sub
#End Region

#Region "Getters"
    Public Function GetProduct() As Product
        Return Product.GetOneById(ProductID)
    End Function
    ''' <summary>
    ''' Each call runs a fresh Product lookup through GetProduct, so repeated checks mean repeated
    ''' queries.
    ''' </summary>
    Public Function IsPayment() As Boolean
        Return GetProduct.GetProductType = Product.ProductTypes.Payment
    End Function
#End Region

#Region "Setters"
    Public Sub SetPaid()
        ' Paid is true once payments cover the total: Total 100 and PaidAmount 100 gives 0, so
        ' Paid; PaidAmount 60 leaves 40, so not paid; overpayment or a zero Total also counts as
        ' paid.
        Paid = (Total - PaidAmount) <= 0
    End Sub

    ''' <summary>
    ''' With no junction rows the sum is 0, so PaidAmount becomes 0; only the in-memory properties
    ''' change, and nothing is saved here.
    ''' </summary>
    Public Sub RefreshPaidAmount()
        Dim lpjs As List(Of LedgerPaymentJunction) = LedgerPaymentJunction.GetListByLedgerId(LedgerID)
        PaidAmount = lpjs.Sum(Function(lpj As LedgerPaymentJunction) lpj.PaidAmount)
        SetPaid()
    End Sub
#End Region

#Region "List-methods"
    Public Shared Function GetOne(Optional ByVal where As String = Nothing,
                                  Optional ByVal orderBy As String = Nothing) _
                                  As Ledger
        Return Lists(Of Ledger).GetOne(TableName, where, orderBy)
    End Function

    Public Shared Function GetOneById(ByVal ledgerId As Guid) As Ledger
        ' The Guid is formatted into the filter text, and Nothing comes back when no row matches.
        Return Lists(Of Ledger).GetOne(TableName, String.Format("LedgerID = '{0}'", ledgerId))
    End Function

    Public Shared Function GetList(Optional ByVal where As String = Nothing,
                                   Optional ByVal orderBy As String = Nothing) _
                                   As List(Of Ledger)
        Return Lists(Of Ledger).GetList(TableName, where, orderBy)
    End Function

    ''' <summary>
    ''' Writes the changes held in the DataTable back to the Ledgers table through ChangeSet.
    ''' </summary>
    Public Shared Sub SaveDataTableChanges(ByVal dt As DataTable)
        ChangeSet.SaveDataTableChanges(Of Ledger)(dt, TableName)
    End Sub
#End Region
End Class
End Namespace
