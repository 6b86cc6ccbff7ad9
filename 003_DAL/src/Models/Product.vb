Namespace Models
Public Class Product
    Inherits ObjectCrud(Of Product)

    Private Const TableName As String = "Products"

    ''' <summary>
    ''' ProductType stores one of these names as text; Product must stay the first member, value 0,
    ''' because GetProductType falls back to the default value.
    ''' </summary>
    Public Enum ProductTypes
        Product
        Service
        Payment
    End Enum

    Public Property ProductName As String
    Public Property Price As Decimal
    Public Property ProductID As Guid
    Public Property ProductType As String

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        ' New records get a fresh ProductID; the drOrId constructor sets none.
        ProductID = Guid.NewGuid()
    End Sub

    Public Shared Function GetList(Optional where As String = Nothing, Optional orderBy As String = Nothing) As List(Of Product)
        Return Lists(Of Product).GetList(TableName, where, orderBy)
    End Function

    Public Shared Function GetOne(Optional where As String = Nothing, Optional orderBy As String = Nothing) As Product
        Return Lists(Of Product).GetOne(TableName, where, orderBy)
    End Function

    Public Shared Function GetOneById(productId As Guid) As Product
        ' The where text quotes the Guid in its default hyphenated form.
        Return GetOne($"ProductID = '{productId}'")
    End Function

    ''' <summary>
    ''' The type is stored as the member's name; unknown text reads as Product.
    ''' </summary>
    Public Function GetProductType() As ProductTypes
        ' TryParse ignores case, so "service" gives Service; on a failed parse, including a
        ' Nothing ProductType, result stays 0, which is Product.
        Dim result As ProductTypes
        [Enum].TryParse(ProductType, True, result)
        Return result
    End Function
End Class
End Namespace
