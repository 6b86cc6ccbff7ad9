Namespace Models

''' <summary>
''' Map to database object "Shifts"
''' </summary>
Public Class Shift
    Inherits ObjectCrud(Of Shift)

#Region " Fields "

    ''' <summary>
    ''' "Site" this shift is connected to... (Not uid)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DayID As Guid

    ''' <summary>
    ''' Unique Identifier for this table
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ShiftID As Guid

    ''' <summary>
    ''' Name of this shift
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ShiftName As String

    ''' <summary>
    ''' GUID of the shift set to which this shift once belonged
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ShiftSetID As Guid

    ''' <summary>
    ''' User this shift belongs to.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property UserID As Guid


#End Region

#Region " Constructors "

    Public Sub New(drOrId)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        ShiftID = Guid.NewGuid
    End Sub

#End Region

#Region " Methods "

    Public Shared Sub SaveDataTableChanges(dt As DataTable)
        ChangeSet.SaveDataTableChanges(Of Shift)(dt, TableName)
    End Sub

#End Region

#Region " Fields and Constants "

    Private Const TableName As String = "Shifts"

#End Region

End Class

End Namespace
