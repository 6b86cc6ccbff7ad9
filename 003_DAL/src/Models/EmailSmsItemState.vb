Namespace Models
''' <summary>
''' One state in an EmailSmsItem's history. Statuses are ranked: an item's status only moves to a
''' higher one.
''' </summary>
Public Class EmailSmsItemState
    Inherits ObjectCrud(Of EmailSmsItemState)

    Private Const TableName As String = "EmailSmsItemStates"

    ''' <summary>
    ''' Values follow declaration order, from Other = 0 up to Error = 10, so inserting a member
    ''' shifts the value of every member after it. Stored statuses are names, not numbers.
    ''' </summary>
    Public Enum Statuses
        Other
        Created
        Sent
        Delivered
        Opened
        Clicked
        Rejected
        Bounced
        Complaint
        Failed
        [Error]
    End Enum

    Public Property Details As String
    Public Property EmailSmsItemID As Guid
    Public Property EmailSmsItemStateID As Guid
    Public Property Status As String
    Public Property StatusDate As Date
    Public Property UserID As Guid

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        ' A new state gets its own key. No other field is set here.
        EmailSmsItemStateID = Guid.NewGuid()
    End Sub

    Public Sub SetStatus(s As Statuses)
        ' Stores the member name, so Statuses.Sent is kept as the text Sent.
        Status = s.ToString()
    End Sub

    Public Function GetStatus() As Statuses
        Dim result As Statuses
        ' Parsing ignores case and also accepts numeric text, so delivered and 3 both give
        ' Delivered. Nothing or an unknown name gives Other.
        If Not [Enum].TryParse(Status, True, result) Then Return Statuses.Other
        Return result
    End Function

    Public Shared Function GetList(Optional where As String = Nothing, Optional orderBy As String = Nothing) As List(Of EmailSmsItemState)
        Return Lists(Of EmailSmsItemState).GetList(TableName, where, orderBy)
    End Function

    Public Shared Function GetOne(Optional where As String = Nothing, Optional orderBy As String = Nothing) As EmailSmsItemState
        Return Lists(Of EmailSmsItemState).GetOne(TableName, where, orderBy)
    End Function

End Class
End Namespace
