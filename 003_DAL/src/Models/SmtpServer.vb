' Maps rows of the SmtpServers table to mail server settings and chooses which server mail goes
' through. GetCurrent reads the marketing or transactional server ID from cached system settings.
' When no ID applies, it falls back to a fixed row looked up by server name. Otherwise it returns
' the row from a shared cache keyed by that ID.
Imports System.Net.Mail
Imports Newtonsoft.Json
Imports Encryption
Namespace Models
Public Class SmtpServer
    Inherits DAL.Models.ObjectCrud(Of SmtpServer)

    Private Const TableName As String = "SmtpServers"

    Public Property AllowCertException As Boolean
    Public Property Authenticate As Boolean
    Public Property CertThumbprint As String
    Public Property Description As String
    Public Property MaxSendRate As Integer
    Public Property Password As String
    Public Property Port As Integer
    Public Property ServerName As String
    Public Property SmtpServerID As Guid
    Public Property TlsEnabled As Boolean
    Public Property Username As String
    Public Property IsSystem As Boolean

    Public Enum EmailTypes
        Marketing
        Transactional
        Unknown
    End Enum

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    ''' <summary>
    ''' A new record gets its own ID, no certificate exception and an empty thumbprint rather than
    ''' Nothing.
    ''' </summary>
    Public Sub New()
        MyBase.New(TableName)
        SmtpServerID = Guid.NewGuid()
        AllowCertException = False
        CertThumbprint = ""
    End Sub

    ''' <summary>
    ''' All callers of GetCurrent share this cache, and its entries are keyed by server ID.
    ''' </summary>
    Private Shared ReadOnly _cache As New Cache(Of SmtpServer)

    ''' <summary>
    ''' Returns most current Smtp server settings from Settings variable copy. Set default settings if server is not found.
    ''' </summary>
    ''' <param name="maxAgeSec">Max age of server to use before checking for a new one.</param>
    Public Shared Function GetCurrent(Optional emailType As EmailTypes = EmailTypes.Marketing,
                               Optional maxAgeSec As Integer = 10) As SmtpServer

        ' The settings are always read with a 10 second age, so maxAgeSec only affects the server
        ' cache lookup further down.
        Dim ss = SystemSettings.GetCachedSystemSettings(10)
        Dim smtpguid As Guid
        ' Unknown matches no case, so smtpguid stays Guid.Empty and the call returns the fallback
        ' server, as it does when the setting itself is empty.
        Select Case emailType
            Case EmailTypes.Marketing
                smtpguid = ss.SmtpServerID
            Case EmailTypes.Transactional
                smtpguid = ss.SmtpServerTransID
        End Select
        If smtpguid = Guid.Empty Then Return SlTransactionalServer()

        Dim response = _cache.GetObject(smtpguid, maxAgeSec, True)
        Return response.Value

    End Function


    Public Shared Function GetOne(Optional ByVal where As String = Nothing, Optional ByVal orderBy As String = Nothing) As SmtpServer
        Return Lists(Of SmtpServer).GetOne(TableName, where, orderBy)
    End Function
    Public Shared Function GetOneById(smtpServerId As Guid) As SmtpServer
        Return GetOne($"SmtpServerID = '{smtpServerId}'")
    End Function
    Private Shared Function SlTransactionalServer() As SmtpServer
        Return GetOne("ServerName = 'APSoutheast2'")
    End Function

    ''' <summary>
    ''' If parsing fails, Enum.TryParse leaves emailtype at its default value. An empty or unmatched
    ''' setting therefore yields Marketing, the first enum member.
    ''' </summary>
    Public Shared Function GetDefaultSmsSmtp() As EmailTypes

        Dim ss = SystemSettings.GetCachedSystemSettings(10)
        Dim emailtype As EmailTypes
        [Enum].TryParse(ss.SmsSmtpServer, emailtype)
        Return emailtype

    End Function

End Class
End Namespace
