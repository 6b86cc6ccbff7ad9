Namespace Models
Public Class Parent
    Inherits ObjectCrud(Of Parent)

    ''' <summary>
    ''' Given to both base constructors and to Lists, so every Parent load, list and single fetch
    ''' uses table Parents.
    ''' </summary>
    Private Const TableName As String = "Parents"

    Public Property FamilyName As String
    Public Property GivenName As String
    Public Property HarvestedEmail As String
    Public Property HomeEmail As String
    Public Property MobilePhone As String
    Public Property ParentID As Guid
    Public Property StatementEmail As String
    Public Property StatementsByEmail As Boolean

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        ' A new record gets a fresh ParentID here; the drOrId constructor assigns no key itself.
        ParentID = Guid.NewGuid()
    End Sub

    Public Shared Function GetList(Optional where As String = Nothing, Optional orderBy As String = Nothing) As List(Of Parent)
        Return Lists(Of Parent).GetList(TableName, where, orderBy)
    End Function

    ''' <summary>
    ''' Takes the same filter and ordering text as GetList but returns a single Parent from
    ''' Lists.GetOne.
    ''' </summary>
    Public Shared Function GetOne(Optional where As String = Nothing, Optional orderBy As String = Nothing) As Parent
        Return Lists(Of Parent).GetOne(TableName, where, orderBy)
    End Function

End Class
End Namespace
