' Maps rows of the PatientsAdjustments table to objects, with shared helpers that pass the table
' name and a filter string to the generic Lists and ChangeSet helpers for reads and batch saves.
' The parameterless constructor is for new records, giving a fresh ID and a timestamp taken from
' the server; the other hands an existing value to the ObjectCrud base.
Namespace Models
Public Class PatientsAdjustment
    Inherits ObjectCrud(Of PatientsAdjustment)

    Private Const TableName As String = "PatientsAdjustments"

#Region "Properties"
    Property [Date] As Date
    Property Details As String
    Property Details2 As String
    Property [Event] As String
    Property PatientID As Guid
    Property PatientsAdjustmentID As Guid
    Property UserID As Guid
#End Region

#Region "Constructors and Save handlers"
    Public Sub New(idDrXml As Object)
        MyBase.New(idDrXml, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        PatientsAdjustmentID = Guid.NewGuid
        ' The date comes from the server rather than the local clock.
        [Date] = MyDateAndTime.GetServerTime(100)
    End Sub
#End Region

    ''' <summary>
    ''' Details gets the trimmed text while Details2 gets RTF built from the untrimmed input;
    ''' passing Nothing throws at Trim.
    ''' </summary>
    Public Sub SetDetails(d As String)
        Details = d.Trim
        Details2 = StringProcessing.TextToRtf(d)
    End Sub

#Region "Static"
    Public Shared Function GetOne(Optional where As String = Nothing, Optional orderBy As String = Nothing) As PatientsAdjustment
        Return Lists(Of PatientsAdjustment).GetOne(TableName, where, orderBy)
    End Function

    Public Shared Function GetOneById(PatientsAdjustmentID As Guid) As PatientsAdjustment
        ' The GUID is embedded in quotes in the where clause, giving text such as
        ' PatientsAdjustmentID = '<guid>'.
        Return Lists(Of PatientsAdjustment).GetOne(TableName, $"PatientsAdjustmentID = '{PatientsAdjustmentID}'", Nothing)
    End Function

    Public Shared Function GetList(Optional where As String = Nothing, Optional orderBy As String = Nothing) As List(Of PatientsAdjustment)
        Return Lists(Of PatientsAdjustment).GetList(TableName, where, orderBy)
    End Function

    Public Shared Sub SaveDataTableChanges(dt As DataTable)
        ChangeSet.SaveDataTableChanges(Of PatientsAdjustment)(dt, TableName)
    End Sub
#End Region

End Class
End Namespace
