''' <summary>
''' Converts between app or user identities and the SQL login names built from them, and turns a
''' login name back into a readable one. A user name is the prefix "SU" plus the user's GUID without
''' hyphens; an app name is "SA" plus the GUID registered for that app in AppIds, and the System app
''' maps to dbo. GetFriendlyUserName reverses this: dbo becomes "System", a 34-character name is
''' split into prefix and GUID, and the GUID resolves to an SlApps name or, through the user cache,
''' to a person's name.
''' </summary>
Public Module SqlUsers
  Private Const AppPrefix As String = "SA"
  Private Const UserPrefix As String = "SU"

  Private ReadOnly AppIds As Dictionary(Of SlApps, Guid) = New Dictionary(Of SlApps, Guid) From {
    {SlApps.Workstation, New Guid("023621d1-e79f-4464-b7da-63f95341d1be")},
    {SlApps.Arrivals, New Guid("840f245b-649a-4d97-ba12-e4265048da1e")},
    {SlApps.Calling, New Guid("2fb70c66-1bb7-4538-b8bd-a8e35831bf0e")},
    {SlApps.Checkout, New Guid("624b6710-ae71-41f1-aae1-6fe6f531651d")},
    {SlApps.DicomReceiver, New Guid("dd7359fa-ba7e-4de6-9c62-a370feafaed6")},
    {SlApps.DocFiler, New Guid("2266c33c-4ad8-44da-860e-371109e12c78")},
    {SlApps.EmailHarvester, New Guid("18e36cff-1d69-43c2-b0bf-98f650df72d2")},
    {SlApps.Hl7Filer, New Guid("5f308066-f935-4b36-984b-ea47cda49ed3")},
    {SlApps.Launcher, New Guid("72f81991-1102-4459-a61a-60e0c93b48a8")},
    {SlApps.SqlMaintenance, New Guid("93626f0e-5a15-4a6f-867a-9c3711467bd0")},
    {SlApps.Syncrotron, New Guid("4ebd6bac-6219-4f5e-ac99-84c2635f0f69")},
    {SlApps.Udp, New Guid("073f6f70-7b0f-4b89-99a1-91a6296482ef")},
    {SlApps.ZeroTouch, New Guid("f4b908c2-ec32-43ce-bd17-155864b7e8cb")}
  }

  Public Enum SlApps
    NotSet
    Arrivals
    Calling
    Checkout
    DicomReceiver
    DocFiler
    EmailHarvester
    Hl7Filer
    Launcher
    SqlMaintenance
    Syncrotron
    System
    Udp
    Workstation
    ZeroTouch
  End Enum

  Public Function GetUserName(userId As Guid) As String
    Dim userstring = $"{UserPrefix}{userId}"
    Return userstring.Replace("-", "")
  End Function

  Public Function GetUserName(slApp As SlApps) As String
    If slApp = SlApps.System Then Return "dbo"
    ' NotSet has no entry, so the dictionary indexer throws KeyNotFoundException for it.
    Dim id As Guid = AppIds(slApp)
    Dim userstring = $"{AppPrefix}{id}"
    Return userstring.Replace("-", "")
  End Function

  Private Function IsAppId(sqlUserId As String) As Boolean
    Return sqlUserId.StartsWith(AppPrefix)
  End Function

  Public Function GetFriendlyUserName(sqlUserId As String) As String
    If sqlUserId = "dbo" Then Return "System"
    ' 34 is two prefix letters plus the 32 hex digits of an unhyphenated GUID; any other length is
    ' returned unchanged.
    If sqlUserId.Length <> 34 Then Return sqlUserId
    Dim hexId = sqlUserId.Substring(2, sqlUserId.Length - 2)
    Dim parsedId As New Guid(hexId)
    If IsAppId(sqlUserId) Then
      Dim app = AppIds.FirstOrDefault(Function(item) item.Value = parsedId).Key
      Return app.ToString()
    End If
    Dim user = Models.User.GetCachedUser(parsedId, 30)
    Return user.GetName()
  End Function

End Module
