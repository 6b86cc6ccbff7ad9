Namespace Models
Public Class AppointmentType
    Inherits ObjectCrud(Of AppointmentType)

    Private Const TableName As String = "AppointmentTypes"

    Public Property AppointmentName As String
    Public Property AppointmentTypeID As Guid
    ''' <summary>
    ''' A packed ARGB colour, as Color.ToArgb gives it.
    ''' </summary>
    Public Property TextColour As Integer

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        ' Only the parameterless constructor assigns a fresh key here.
        AppointmentTypeID = Guid.NewGuid()
    End Sub

    Public Shared Function GetList(Optional where As String = Nothing, Optional orderBy As String = Nothing) As List(Of AppointmentType)
        Return Lists(Of AppointmentType).GetList(TableName, where, orderBy)
    End Function

    Public Shared Function GetOne(Optional where As String = Nothing, Optional orderBy As String = Nothing) As AppointmentType
        Return Lists(Of AppointmentType).GetOne(TableName, where, orderBy)
    End Function

    ''' <summary>
    ''' One cache shared by all callers. On a miss, Cache builds the value through New(drOrId),
    ''' passing the Guid as the argument.
    ''' </summary>
    Private Shared ReadOnly _cache As New Cache(Of AppointmentType)

    Public Shared Function GetCachedAppointmentType(id As Guid, Optional maxAgeSec As Integer = 10) As AppointmentType
        ' Within maxAgeSec (10 seconds by default), every caller gets the same stored instance, so
        ' a change made to it is seen by the others until it expires or is replaced.
        Return _cache.GetObject(id, maxAgeSec, True).Value
    End Function
End Class
End Namespace
