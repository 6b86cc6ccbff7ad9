Namespace Models
Public Class Arrival
    Inherits ObjectCrud(Of Arrival)

    Private Const TableName As String = "Arrivals"

    Public Property ArrivalID As Guid
    Public Property ArrivalTime As Date
    Public Property PatientID As Guid
    Public Property PatientsAppointmentID As Guid

    Public Sub New(drOrId As Object)
        ' The argument and the Arrivals table name both go to ObjectCrud. Arrival keeps no cache
        ' of its own.
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        ' A new arrival gets its own key at once. No other field is set, so ArrivalTime stays at
        ' Date's default until assigned.
        ArrivalID = Guid.NewGuid()
    End Sub

    Public Shared Function GetList(Optional where As String = Nothing, Optional orderBy As String = Nothing) As List(Of Arrival)
        ' where and orderBy go to Lists unchanged, with Arrivals as the table.
        Return Lists(Of Arrival).GetList(TableName, where, orderBy)
    End Function

    Public Shared Function GetOne(Optional where As String = Nothing, Optional orderBy As String = Nothing) As Arrival
        Return Lists(Of Arrival).GetOne(TableName, where, orderBy)
    End Function

End Class
End Namespace
