Namespace Models
Public Class CareProgram
    Inherits ObjectCrud(Of CareProgram)

    ''' <summary>
    ''' Passed to every base call and list query, so the class maps to this one table.
    ''' </summary>
    Private Const TableName As String = "CarePrograms"

    Public Property CareProgramID As Guid
    Public Property Name As String

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        CareProgramID = Guid.NewGuid()
    End Sub

    Public Shared Function GetList(Optional where As String = Nothing, Optional orderBy As String = Nothing) As List(Of CareProgram)
        Return Lists(Of CareProgram).GetList(TableName, where, orderBy)
    End Function

    Public Shared Function GetOne(Optional where As String = Nothing, Optional orderBy As String = Nothing) As CareProgram
        Return Lists(Of CareProgram).GetOne(TableName, where, orderBy)
    End Function

    ''' <summary>
    ''' Shared by all callers. Cache finds New(drOrId) as the one-argument constructor and builds
    ''' from the Guid on a miss.
    ''' </summary>
    Private Shared ReadOnly _cache As New Cache(Of CareProgram)

    Public Shared Function GetCachedCareProgram(id As Guid, Optional maxAgeSec As Integer = 10) As CareProgram
        ' Repeated lookups within maxAgeSec, which is 10 seconds unless given, return the stored
        ' instance without building it again.
        Return _cache.GetObject(id, maxAgeSec, True).Value
    End Function
End Class
End Namespace
