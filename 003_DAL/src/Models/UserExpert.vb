' Maps rows of the UserExperts table, each linking a user, a patient and an expert with start,
' completion and cancellation state. The parameterless constructor gives each new row its own
' UserExpertID, and edits made in a DataTable are written back through ChangeSet.
Namespace Models
Public Class UserExpert
    Inherits ObjectCrud(Of UserExpert)

    Private Const TableName As String = "UserExperts"

    Public Property Cancelled As Boolean
    Public Property Completed As Boolean
    Public Property CompletionTime As DateTime
    Public Property ExpertID As Guid
    Public Property ParentExpertDetailID As Guid
    Public Property PatientID As Guid
    Public Property StartTime As DateTime
    Public Property UserExpertID As Guid
    Public Property UserID As Guid

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        UserExpertID = Guid.NewGuid()
    End Sub

#Region "Save changes from DataTable"

    Public Shared Sub SaveDataTableChanges(dt As DataTable)
        ChangeSet.SaveDataTableChanges(Of UserExpert)(dt, TableName)
    End Sub

#End Region

End Class
End Namespace
