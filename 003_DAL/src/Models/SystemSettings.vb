Namespace Models
''' <summary>
''' The practice's single settings row.
''' </summary>
Public Class SystemSettings
    Inherits ObjectCrud(Of SystemSettings)

    Private Const TableName As String = "SystemSettings"

    ''' <summary>
    ''' Prefixes of payment references, one per payment method.
    ''' </summary>
    Public Enum PaymentPrefixes
        EFT
        HIC
        PRE
        ZER
        CHO
        WRI
        STR
        TRA
    End Enum

    Public Property AppBookInterval As Integer
    Public Property CallingInterval As Integer
    Public Property DataStoragePath As String
    Public Property EncryptedCheckDate As String
    Public Property EncryptedDateOfStatus As String
    Public Property EncryptedStatus As String
    Public Property LocateTablesByUserName As Boolean
    Public Property PhoneCountryCode As String
    Public Property PracticeAddress As String
    Public Property PracticeEmail As String
    Public Property PracticeID As Guid
    Public Property PracticeName As String
    Public Property PracticeTelephone As String
    Public Property PurchaseEmail As String
    Public Property RendavioApiKey As String
    Public Property SLModule As String
    Public Property SmsServerType As String
    Public Property SMSProvider As String
    Public Property SMSSignature As String
    Public Property SmsSmtpServer As String
    Public Property SmtpServerID As Guid
    Public Property SmtpServerTransID As Guid
    Public Property SystemSettingID As Guid
    Public Property UseFingerScanners As Boolean

    Public Sub New()
    End Sub

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    ''' <summary>
    ''' withData only selects this overload; the row is loaded whatever its value.
    ''' </summary>
    Public Sub New(withData As Boolean)
        MyBase.New(TableName)
        ' Only the first row is used.
        ParseDr(GetDataRow("Select * from SystemSettings"), Me)
    End Sub

    ''' <summary>
    ''' Holds a single entry, keyed by the table name, shared by every caller in the process.
    ''' </summary>
    Private Shared ReadOnly _cache As New Cache(Of SystemSettings)

    Public Shared Function GetCachedSystemSettings(Optional maxAgeSec As Integer = 10) As SystemSettings
        ' False stops the cache from building a value out of the key on a miss; an entry older
        ' than maxAgeSec also counts as a miss.
        Dim r = _cache.GetObject(TableName, maxAgeSec, False)
        If r.InCache Then Return r.Value
        ' A miss loads the row through the Boolean constructor and stores it: with maxAgeSec 10, a
        ' call 5 seconds after a load returns that same instance and one 12 seconds after reads
        ' the table again.
        Dim ss As New SystemSettings(True)
        _cache.SetObject(TableName, ss)
        Return ss
    End Function

End Class
End Namespace
