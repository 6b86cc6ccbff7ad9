Imports System.Data.SqlClient

Namespace Models
Public Class PatientsMessage
    Inherits ObjectCrud(Of PatientsMessage) 'base class provides the save method and handles the on delete trigger

    Private Const TableName As String = "PatientsMessages"

#Region "Properties"
    Public Property DeliverAt As String
    Public Property DeliveryDate As Date
    Public Property Message As String
    Public Property PatientID As Guid
    Public Property PatientsMessageID As Guid
    Public Property UserID As Guid
#End Region

#Region "Constructors"
    Public Sub New(idDrXml As Object)
        MyBase.New(idDrXml, TableName) 'Passing in a DataRow of values or a database ID of a record to load
    End Sub
    Public Sub New()
        MyBase.New(TableName) 'we handle the New PatientMessageID in sub New below
        PatientsMessageID = Guid.NewGuid()
        ' New messages default to today, to delivery at arrival, and to the Admin special user as
        ' author.
        DeliveryDate = Date.Now
        DeliverAt = DeliverAts.Arrival.ToString() 'this is the default value
        UserID = User.GetSpecialUserId(User.SpecialUsers.Admin)
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Member names are stored as text in DeliverAt, so renaming a member breaks rows already
    ''' saved.
    ''' </summary>
    Public Enum DeliverAts
        Adjustment
        Arrival
        Departure
        Patient
    End Enum
    Public Sub SetDeliverAt(da As DeliverAts)
        DeliverAt = da.ToString
    End Sub
    Public Function GetDeliverAt() As DeliverAts
        Dim ret As DeliverAts
        ' The match ignores case. Unknown or empty stored text makes TryParse leave ret at 0,
        ' which is Adjustment, not the Arrival default set in New.
        [Enum].TryParse(DeliverAt, True, ret)
        Return ret
    End Function
#End Region

#Region "Shared Methods"
    Public Shared Function GetOne(Optional where As String = Nothing, Optional orderBy As String = Nothing) As PatientsMessage
        Return Lists(Of PatientsMessage).GetOne(TableName, where, orderBy)
    End Function
    Public Shared Function GetList(Optional where As String = Nothing, Optional orderBy As String = Nothing) As List(Of PatientsMessage)
        Return Lists(Of PatientsMessage).GetList(TableName, where, orderBy)
    End Function
    'This cache is necessary for the schedule report that loops through every service part of every appointment and does database calls for each
    Private Shared ReadOnly Cache As New Cache(Of PatientsMessage)
    Public Shared Function GetCachedPatientsMessage(id As Guid, Optional ByVal maxAgeSec As Integer = 10) As PatientsMessage
        Dim ro = Cache.GetObject(id, maxAgeSec, True)
        Return ro.Value
    End Function
    ''' <summary>
    ''' Writes the added, changed and deleted rows of dt back to the PatientsMessages table.
    ''' </summary>
    Public Shared Sub SaveDataTableChanges(dt As DataTable)
        ChangeSet.SaveDataTableChanges(Of PatientsMessage)(dt, TableName)
    End Sub
#End Region

End Class
End Namespace
