Imports System.Text
Namespace Models
Public Class SlClient
    Public Property ClientName As String
    Public Property Status As String
    Public Property StatusDate As Date
    Public Property Notes As String
    Public Property ClientGUID As Guid
    Public Property [Module] As String
    Public Property Version As String
    Public Property MD5 As String

    Private Const UpdatesUrl = "https://www.updates.example/files/updates/"

    Public Sub New()

    End Sub

    ''' <summary>
    ''' SlClient does not inherit ObjectCrud, so a temporary ObjectCrud instance copies the row's
    ''' columns into this object.
    ''' </summary>
    Public Sub New(dr As DataRow)
        Dim crud = New ObjectCrud(Of SlClient)
        crud.ParseDr(dr, Me)
    End Sub

    ''' <summary>
    ''' Passes this client's Version first and otherVersion second to FileUtils.VersionGreater.
    ''' </summary>
    Public Function IsVersionNewer(otherVersion As String)
        Return FileUtils.VersionGreater(Version, otherVersion)
    End Function

    Public Function ZipUri() As Uri
        Return GetUri("zip")
    End Function

    Public Function ChangeLogUri() As Uri
        Return GetUri("htm")
    End Function

    ''' <summary>
    ''' Builds the address as the base URL, then a Version folder, then a file named after Version.
    ''' For example, Version "2.1" with "zip" ends in "2.1/2.1.zip".
    ''' </summary>
    Private Function GetUri(ext As String) As Uri
        Dim url = $"{UpdatesUrl}{Version}/{Version}.{ext}"
        Return New Uri(url)
    End Function

    Public Function ZipFileName() As String
        Return GetFileName("zip")
    End Function

    Public Function ChangeLogFileName() As String
        Return GetFileName("htm")
    End Function

    ''' <summary>
    ''' Builds the local path DataStoragePath\Updates\{Version}.{extension} from the cached system
    ''' settings.
    ''' </summary>
    Private Function GetFileName(extension As String) As String
        Dim settings = SystemSettings.GetCachedSystemSettings(10)
        Dim fileName = IO.Path.Combine(settings.DataStoragePath, "Updates", $"{Version}.{extension}")
        Return fileName
    End Function

    Public Function Sku() As IxmenexSku
        Return GetSku(Me.Module)
    End Function

    ''' <summary>
    ''' Hashes the local zip and compares the hash with the MD5 property as an exact string match.
    ''' Any error, such as a missing file, returns False.
    ''' </summary>
    Public Function ZipIsValid() As Boolean
        Try
            Dim hash = FileUtils.GetFileMd5(Me.ZipFileName)
            Return hash = Me.MD5
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Notes and MD5 are left out of this text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb = New StringBuilder
        sb.AppendLine($"ClientName: {Me.ClientName}")
        sb.AppendLine($"Status: {Me.Status}")
        sb.AppendLine($"StatusDate: {Me.StatusDate}")
        sb.AppendLine($"ClientGUID: {Me.ClientGUID}")
        sb.AppendLine($"Module: {Me.Module}")
        sb.AppendLine($"Version: {Me.Version}")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Decodes the argument first, then maps the decoded text to a SKU with the same fallback as
    ''' GetSku.
    ''' </summary>
    Public Shared Function SkuFromEncrypted(EncryptedModule) As IxmenexSku
        Dim Version = Encryption.Encryption.TripleDesDecode(EncryptedModule)
        Return GetSku(Version)
    End Function

    ''' <summary>
    ''' Enum.Parse accepts a member name or a numeric string. Null, an empty string or an unknown
    ''' name throws, and that case falls back to Express.
    ''' </summary>
    Private Shared Function GetSku(version As String) As IxmenexSku
        Try
            Return [Enum].Parse(GetType(IxmenexSku), version)
        Catch ex As Exception
            Return IxmenexSku.Express
        End Try
    End Function

    Public Enum IxmenexSku As Integer
        Express = 180
        Drawing = 184
        Clinical = 188
        Full = 176
        Unlimited = 192
    End Enum

    Public Sub Clone()

    End Sub

End Class
End Namespace
