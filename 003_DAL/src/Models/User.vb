' Maps rows of the Users table to User objects and adds display-name helpers, a shared per-id
' cache and a fixed ID for the special admin user. Reads go through Lists or PagedCollection with
' the table name and a where-clause string, and batch edits go through ChangeSet. A new User gets
' a fresh UserID and PDFFitToHeight set on, while its other Boolean properties start False.
Namespace Models
Public Class User
    Inherits ObjectCrud(Of User)

    Private Const TableName As String = "Users"

    ''' <summary>
    ''' GetSpecialUserId maps each member to a fixed GUID.
    ''' </summary>
    Public Enum SpecialUsers
        Admin
    End Enum

#Region "Properties"


    Property DefaultAppointmentTypeID As Guid
    Property DefaultBankAccountID As Guid
    Property Email As String


    Property ExpertsAlwaysOnTopEnable As Boolean


    Property FamilyName As String
    Property GivenName As String
    Property HicapsProvider As Boolean
    Property HicapsProviderID As Guid
    Property InActive As Boolean


    Property IsDoctor As Boolean


    Property OldSystemId As String
    Property Password As String
    Property PDFFitToHeight As Boolean
    Property PDFFitToWidth As Boolean
    Property PDFTwoSideBySide As Boolean
    Property PhotoPath As String


    Property PractitionerTypeID As Guid
    Property ProductID As Guid
    Property ProviderNumber As String
    Property SignaturePath As String
    Property TicketID As String
    Property Title As String
    Property UserID As Guid
    Property Username As String
    Property RendavioChanged As Boolean
    Property RendavioClientId As String
    Property RendavioHash As Long

#End Region

#Region "Constructors and Save handlers"
    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        UserID = Guid.NewGuid
        ' This is the only preference that starts on.
        PDFFitToHeight = True
    End Sub
#End Region

    ''' <summary>
    ''' Joins the non-blank parts with single spaces; Nothing, "Ann", "Lee" gives "Ann Lee". If all
    ''' three are blank, Username is returned instead, which may itself be Nothing.
    ''' </summary>
    Public Function GetName() As String
        Dim uncleaned = New List(Of String) From {Title, GivenName, FamilyName}
        Dim cleaned = uncleaned.Where(Function(p) Not String.IsNullOrWhiteSpace(p)).ToList
        Dim name = String.Join(" ", cleaned)
        If Not String.IsNullOrWhiteSpace(name) Then Return name
        Return Username
    End Function

    ''' <summary>
    ''' Blank parts are kept here, so a Nothing Title with GivenName "Ann" gives " Ann", and there
    ''' is no Username fallback.
    ''' </summary>
    Public Function GetShortName() As String
        Dim uncleaned = New List(Of String) From {Title, GivenName}
        Return String.Join(" ", uncleaned)
    End Function

    Public Shared Function GetUsers(Optional whereClause As String = Nothing) As List(Of User)
        ' Results come back sorted by Username.
        Return New PagedCollection(Of User)(TableName, whereClause, "Username", 0, 0).Collection
    End Function




#Region "Static Methods"
    Public Shared Function GetList(Optional where As String = Nothing, Optional orderBy As String = Nothing) As List(Of User)
        Return Lists(Of User).GetList(TableName, where, orderBy)
    End Function

    Public Shared Function GetOne(Optional where As String = Nothing, Optional orderBy As String = Nothing) As User
        Return Lists(Of User).GetOne(TableName, where, orderBy)
    End Function

    Public Shared Function GetOneById(userId As Guid) As User
        Return Lists(Of User).GetOne(TableName, $"UserID = '{userId}'", Nothing)
    End Function

    Public Shared Function GetCurrentUser() As User
        ' Filters on Properties.CurrentUserId through Lists, not through the cache below.
        Return Lists(Of User).GetOne(TableName, $"UserID = '{Properties.CurrentUserId}'", Nothing)

    End Function

#Region "Caching"

    ''' <summary>
    ''' Shared by every caller in the process and keyed by user ID.
    ''' </summary>
    Private Shared _cache As New Cache(Of User)

    ''' <summary>
    ''' Returns the Value of the cache entry for this ID, with maxAgeSec passed as the age limit (30
    ''' seconds unless given).
    ''' </summary>
    Public Shared Function GetCachedUser(id As Guid, Optional maxAgeSec As Integer = 30) As User
        Dim ro = _cache.GetObject(id, maxAgeSec, True)
        Return ro.Value
    End Function
#End Region


    Public Shared Sub SaveDataTableChanges(dt As DataTable)
        ChangeSet.SaveDataTableChanges(Of User)(dt, TableName)
    End Sub

    Public Shared Function GetSpecialUserId(specialUser As SpecialUsers) As Guid
        Select Case specialUser
            Case SpecialUsers.Admin
                Return New Guid("00000000-0000-0000-0000-000000000001")
        End Select

        ' Reached only by a value that no Case matches; Nothing as a Guid is Guid.Empty, all
        ' zeros.
        Return Nothing
    End Function
#End Region

End Class
End Namespace
