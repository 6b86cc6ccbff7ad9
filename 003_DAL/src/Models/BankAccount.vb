Namespace Models
Public Class BankAccount
    Inherits ObjectCrud(Of BankAccount)

    Private Const TableName As String = "BankAccounts"

    Public Property AccountName As String
    Public Property AccountType As String
    Public Property BankAccountID As Guid

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        ' Only the parameterless constructor assigns a fresh key. AccountName and AccountType stay
        ' Nothing until set.
        BankAccountID = Guid.NewGuid()
    End Sub

    Public Shared Function GetList(Optional where As String = Nothing, Optional orderBy As String = Nothing) As List(Of BankAccount)
        Return Lists(Of BankAccount).GetList(TableName, where, orderBy)
    End Function

    Public Shared Function GetOne(Optional where As String = Nothing, Optional orderBy As String = Nothing) As BankAccount
        Return Lists(Of BankAccount).GetOne(TableName, where, orderBy)
    End Function

    ''' <summary>
    ''' Shared by all callers of GetCachedBankAccount. A miss builds the account through New(drOrId)
    ''' with the Guid as argument and stores it.
    ''' </summary>
    Private Shared ReadOnly _cache As New Cache(Of BankAccount)

    Public Shared Function GetCachedBankAccount(id As Guid, Optional maxAgeSec As Integer = 10) As BankAccount
        ' Value is read straight from the response, so a freshly built account and a cached one
        ' look the same to the caller.
        Return _cache.GetObject(id, maxAgeSec, True).Value
    End Function
End Class
End Namespace
