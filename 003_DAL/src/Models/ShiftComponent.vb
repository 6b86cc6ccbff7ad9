Namespace Models

Public Class ShiftComponent
    Inherits ObjectCrud(Of ShiftComponent)

#Region " Fields "

    Public Property AdjustingTime As Boolean
    Public Property ShiftComponentColour As Integer
    Public Property ShiftComponentID As Guid
    Public Property ShiftComponentName As String

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Loads an existing record from either a DataRow or an id, through the base class, against the
    ''' ShiftComponents table.
    ''' </summary>
    Public Sub New(drOrId)
        MyBase.New(drOrId, TableName)
    End Sub

    ''' <summary>
    ''' A new record gets a fresh Guid as its key, so unsaved instances never share an id.
    ''' </summary>
    Public Sub New()
        MyBase.New(TableName)
        ShiftComponentID = Guid.NewGuid
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Hands the DataTable to ChangeSet, typed to ShiftComponent and bound to the same table name
    ''' used by the constructors.
    ''' </summary>
    Public Shared Sub SaveDataTableChanges(dt As DataTable)
        ChangeSet.SaveDataTableChanges(Of ShiftComponent)(dt, TableName)
    End Sub

#End Region

#Region " Fields and Constants "

    Private Const TableName As String = "ShiftComponents"

#End Region

End Class

End Namespace
