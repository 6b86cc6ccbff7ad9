Namespace Models

    ''' <summary>
    ''' Link row putting one user in one group, stored in GroupUsers.
    ''' </summary>
    Public Class GroupUser
        Inherits ObjectCrud(Of GroupUser)

        Private Const TableName As String = "GroupUsers"

        Public Property GroupID As Guid
        Public Property GroupUsersID As Guid
        Public Property UserID As Guid

        ''' <summary>
        '''     Construct from an existing database record
        ''' </summary>
        ''' <param name="dr">DataRow</param>
        Public Sub New(dr As Object)
            MyBase.New(dr, TableName)
        End Sub

        ''' <summary>
        '''     Construct a new Model (not yet saved to database)
        ''' </summary>
        Public Sub New()
            MyBase.New(TableName)
            ' Key made here so the link has an ID before it is saved.
            GroupUsersID = Guid.NewGuid
        End Sub

    End Class

End Namespace
