''' <summary>
''' Checks the naming rules. A Guid gives SU plus its 32 hex digits, an app gives SA plus 32 hex
''' digits, System gives dbo, and NotSet has no entry. Friendly names decode apps and leave other
''' names unchanged.
''' </summary>
Public Class SqlUsersTests

    <Fact>
    Public Sub UserNamesArePrefixAndHexDigits()
        Dim g = Guid.NewGuid()
        Assert.Equal("SU" & g.ToString("N"), GetUserName(g))
        Assert.Matches("^SA[0-9a-f]{32}$", GetUserName(SlApps.Calling))
        Assert.Equal("dbo", GetUserName(SlApps.System))
        Assert.Throws(Of KeyNotFoundException)(Function() GetUserName(SlApps.NotSet))
    End Sub

    <Fact>
    Public Sub FriendlyNamesDecodeAppsOnly()
        Assert.Equal("Calling", GetFriendlyUserName(GetUserName(SlApps.Calling)))
        Assert.Equal("System", GetFriendlyUserName("dbo"))
        Assert.Equal("sa", GetFriendlyUserName("sa"))
        Assert.Equal("NotSet", GetFriendlyUserName("SA" & Guid.NewGuid().ToString("N")))
    End Sub

End Class
