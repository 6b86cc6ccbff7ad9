Namespace Models
Public Class Patient
    Inherits ObjectCrud(Of Patient)

    Private Const TableName As String = "Patients"

    Public Property DOB As Date
    Public Property Email As String
    Public Property EwaySettings As String
    Public Property eWayToken As String
    Public Property FirstName As String
    Public Property HarvestedEmail As String
    Public Property KnownAs As String
    Public Property LastName As String
    Public Property MobilePhone As String
    Public Property Notes As String
    Public Property ParentID As Guid
    Public Property PatientID As Guid
    Public Property RendavioClientId As String
    Public Property StripeSettings As String

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        ' Only a new record gets a fresh PatientID; the drOrId constructor sets no key here.
        PatientID = Guid.NewGuid()
    End Sub

    ''' <summary>
    ''' First and last name, blank parts left out.
    ''' </summary>
    Public Function FullName() As String
        ' FirstName "Ann" with LastName Nothing gives "Ann", with no trailing space, because blank
        ' parts never reach Join.
        Return String.Join(" ", {FirstName, LastName}.Where(Function(p) Not String.IsNullOrWhiteSpace(p)))
    End Function

    ''' <summary>
    ''' Adds a line to the patient's notes, signed by author and, if withDate, dated. Not saved.
    ''' </summary>
    Public Sub AppendNote(newNote As String, withDate As Boolean, author As String)
        ' For author "bk" and note "Called", withDate gives the local time as yyyy-MM-dd HH:mm
        ' followed by " bk: Called", otherwise just "bk: Called"; MyAppend is given vbCrLf as the
        ' separator.
        Dim line = If(withDate, $"{Now:yyyy-MM-dd HH:mm} {author}: {newNote}", $"{author}: {newNote}")
        Notes = MyAppend(Notes, line, vbCrLf)
    End Sub

    Public Shared Function GetList(Optional where As String = Nothing, Optional orderBy As String = Nothing) As List(Of Patient)
        Return Lists(Of Patient).GetList(TableName, where, orderBy)
    End Function

    Public Shared Function GetOne(Optional where As String = Nothing, Optional orderBy As String = Nothing) As Patient
        Return Lists(Of Patient).GetOne(TableName, where, orderBy)
    End Function

    Public Shared Function GetOneById(patientId As Guid) As Patient
        ' The Guid is written in its default hyphenated form inside quotes, forming the where text
        ' for GetOne.
        Return GetOne($"PatientID = '{patientId}'")
    End Function

    ''' <summary>
    ''' Shared, so one cache keyed by PatientID serves every caller in the process.
    ''' </summary>
    Private Shared ReadOnly _cache As New Cache(Of Patient)

    ''' <summary>
    ''' An entry older than maxAgeSec counts as missing, and True makes the cache build a Patient
    ''' from the id and store it; calls within that age share one instance and miss later edits to
    ''' the row.
    ''' </summary>
    Public Shared Function GetCachedPatient(id As Guid, Optional maxAgeSec As Integer = 10) As Patient
        Return _cache.GetObject(id, maxAgeSec, True).Value
    End Function

End Class
End Namespace
