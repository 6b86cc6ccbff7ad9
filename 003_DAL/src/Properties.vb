''' <summary>
''' Module-level settings shared by the whole process: a connection string, a user Guid and the
''' current SlApps value.
''' </summary>
Public Module Properties
  Public Property SlbeConnectionString As String
  Public Property CurrentUserId As Guid
  Public Property CurrentApp As SqlUsers.SlApps
End Module
