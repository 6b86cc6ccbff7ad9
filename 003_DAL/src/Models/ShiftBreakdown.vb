Namespace Models

''' <summary>
''' Map to database table "ShiftBreakdowns"
''' </summary>
Public Class ShiftBreakdown
    Inherits ObjectCrud(Of ShiftBreakdown)

#Region " Fields "

    ''' <summary>
    ''' End hour
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Finish As Date

    ''' <summary>
    ''' GUID of this section of the shift.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ShiftBreakDownID As Guid

    ''' <summary>
    ''' The ShiftComponent within the shift.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ShiftComponentID As Guid

    ''' <summary>
    ''' GUID of the bigger shift that this belongs to.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ShiftID As Guid

    ''' <summary>
    ''' Start hour
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Start As Date

#End Region

#Region " Constructors "

    Public Sub New(drOrId)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        ShiftBreakDownID = Guid.NewGuid
    End Sub

#End Region

#Region " Methods "

    Public Shared Sub SaveDataTableChanges(dt As DataTable)
        ChangeSet.SaveDataTableChanges(Of ShiftBreakdown)(dt, TableName)
    End Sub

#End Region

#Region " Fields and Constants "

    Private Const TableName As String = "ShiftBreakdowns"

#End Region

End Class

End Namespace
