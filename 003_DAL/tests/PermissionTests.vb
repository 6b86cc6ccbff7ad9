''' <summary>
''' Checks that permissions are combined across all of the current user's groups: one group grants
''' CanAdmin, neither grants CanClinical, and the lookback comes out as 30 of the values 7 and 30.
''' The collection keeps it apart from other tests that share database state, and Finally restores
''' the previous CurrentUserId.
''' </summary>
<Collection("Shared database state")>
Public Class PermissionTests

    <Fact>
    Public Sub PermissionsComeFromTheCurrentUsersGroups()
        Dim user = Guid.NewGuid()
        For Each g In {(1, 7), (0, 30)}
            Dim group = Guid.NewGuid()
            ExecuteNonQuery($"INSERT INTO Groups (GroupID, CanAdmin, CanClinical, CanReportOthersLookbackDays) VALUES ('{group}', {g.Item1}, 0, {g.Item2})")
            ExecuteNonQuery($"INSERT INTO GroupUsers (GroupUsersID, GroupID, UserID) VALUES ('{Guid.NewGuid()}', '{group}', '{user}')")
        Next
        Dim before = Properties.CurrentUserId
        Properties.CurrentUserId = user
        Try
            Assert.True(HasPermission(PermissionType.CanAdmin))
            Assert.False(HasPermission(PermissionType.CanClinical))
            Assert.Equal(30, CanReportOthersLookbackDays())
        Finally
            Properties.CurrentUserId = before
        End Try
    End Sub

End Class
