Namespace Models
Public Class PaymentClass
    Inherits ObjectCrud(Of PaymentClass) 'base class provides the save method and handles the on delete trigger

#Region "Properties"
    Public Property Name As String
    Public Property PaymentClassID As Guid
#End Region

#Region "Constructors"
    Public Sub New(drOrId As Object)
        ' The table name is singular, unlike the other models.
        MyBase.New(drOrId, TableName) 'Passing in a DataRow of values or a database ID of a record to load
    End Sub
    Public Sub New()
        MyBase.New(TableName) 'we handle the New PaymentClassID below
        ' The ID is assigned here, so a new payment class has its key before its first Save.
        PaymentClassID = Guid.NewGuid()
    End Sub
    Private Const TableName As String = "PaymentClass"
#End Region

End Class
End Namespace
