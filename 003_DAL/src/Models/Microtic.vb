Option Strict On

Namespace Models
Public Class Microtic
    Inherits ObjectCrud(Of Microtic)

    ''' <summary>
    ''' Shared by both constructors and GetList, so instances and queries use the same table.
    ''' </summary>
    Private Const TableName As String = "Microtics"

    Public Property MicroTic As String
    Public Property MicroTicID As Guid
    Public Property Random As Boolean

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        ' Each instance built with this constructor gets a fresh identifier before any save.
        MicroTicID = Guid.NewGuid
    End Sub

    ''' <summary>
    ''' The where string is passed on to Lists unchanged.
    ''' </summary>
    Public Shared Function GetList(where As String) As List(Of Microtic)
        Return Lists(Of Microtic).GetList(TableName, where, Nothing)
    End Function

    ''' <summary>
    ''' Shared across all instances. Entries may be up to maxAgeSec old, 10 seconds by default.
    ''' </summary>
    Private Shared ReadOnly _cache As New Cache(Of Microtic)
    Public Shared Function GetCachedMicrotic(id As Guid,
                                                  Optional ByVal maxAgeSec As Integer = 10) As Microtic
        ' Only the Value of the cache response is returned, so callers get the Microtic rather
        ' than the response wrapper.
        Dim response = _cache.GetObject(id, maxAgeSec, True)
        Return response.Value
    End Function
End Class
End Namespace
