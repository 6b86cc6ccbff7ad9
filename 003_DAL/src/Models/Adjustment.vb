' Maps rows of the PatientsAdjustments table to objects through the ObjectCrud base class. The
' shared lookups pass an optional filter and sort order, together with the table name, on to
' Lists.
Namespace Models

    Public Class Adjustment
        Inherits ObjectCrud(Of Adjustment)

        Private Const TableName As String = "PatientsAdjustments"

        Public Property [Date] As DateTime
        Public Property Details As String
        Public Property Details2 As String
        Public Property [Event] As String
        Public Property PatientID As Guid
        Public Property PatientsAdjustmentID As Guid
        Public Property UserID As Guid
        Public Property OldSystemId As String

        ''' <summary>
        ''' Passes the row-or-id argument and the table name straight to the base class.
        ''' </summary>
        Public Sub New(drOrId As Object)
            MyBase.New(drOrId, TableName)
        End Sub

        ''' <summary>
        ''' A new record gets a fresh PatientsAdjustmentID at once, so it already has a key before
        ''' its first save.
        ''' </summary>
        Public Sub New()
            MyBase.New(TableName)
            PatientsAdjustmentID = Guid.NewGuid()
        End Sub

        Public Shared Function GetOne(Optional where As String = Nothing, Optional orderBy As String = Nothing) As Adjustment
            Return Lists(Of Adjustment).GetOne(TableName, where, orderBy)
        End Function

        Public Shared Function GetList(Optional where As String = Nothing, Optional orderBy As String = Nothing) As List(Of Adjustment)
            Return Lists(Of Adjustment).GetList(TableName, where, orderBy)
        End Function

    End Class

End Namespace
