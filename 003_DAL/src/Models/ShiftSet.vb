Namespace Models

Public Class ShiftSet
    Inherits ObjectCrud(Of ShiftSet)

#Region " Fields "

    Public Property Name As String
    Public Property ShiftSetID As Guid
    Public Property StartDate As Date
    Public Property uHoursEnd As Integer
    Public Property uHoursStart As Integer
    Public Property UserID As Guid

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Loads an existing shift set from either a DataRow or an id, through the base class, against
    ''' the ShiftSets table.
    ''' </summary>
    Public Sub New(drOrId)
        MyBase.New(drOrId, TableName)
    End Sub

    ''' <summary>
    ''' A new shift set gets a fresh Guid as its key, so unsaved instances never share an id.
    ''' </summary>
    Public Sub New()
        MyBase.New(TableName)
        ShiftSetID = Guid.NewGuid
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Hands the DataTable to ChangeSet, typed to ShiftSet and bound to the same table name used by
    ''' the constructors.
    ''' </summary>
    Public Shared Sub SaveDataTableChanges(dt As DataTable)
        ChangeSet.SaveDataTableChanges(Of ShiftSet)(dt, TableName)
    End Sub

#End Region

#Region " Fields and Constants "

    Private Const TableName As String = "ShiftSets"

#End Region

End Class

End Namespace
