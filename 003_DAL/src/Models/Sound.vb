' Maps rows of the Sounds table to named sound entries and resolves each entry's Location against
' the program's special directory. Shared helpers query the table by filter or by name, and they
' write back the edits made in a DataTable.
Imports System.IO
Imports System.Media
Namespace Models
Public Class Sound
    Inherits DAL.Models.ObjectCrud(Of Sound)

    Private Const TableName As String = "Sounds"

    Public Property Active As Boolean
    Public Property Location As String
    Public Property [Module] As String
    Public Property Name As String
    Public Property SoundsID As Guid

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        SoundsID = Guid.NewGuid()
    End Sub

    ''' <summary>
    ''' Location is read as relative to that directory; if Location is already a rooted path,
    ''' Path.Combine returns it unchanged.
    ''' </summary>
    Public Function GetFilename() As String
        Return Path.Combine(FileUtils.GetSpecialDir(FileUtils.SpecialDir.Ixmenex), Location)
    End Function

    Public Shared Function GetList(Optional ByVal where As String = Nothing, Optional ByVal orderBy As String = Nothing) As List(Of Sound)
        Return Lists(Of Sound).GetList(TableName, where, orderBy)
    End Function

    Public Shared Function GetOne(Optional ByVal where As String = Nothing, Optional ByVal orderBy As String = Nothing) As Sound
        Return Lists(Of Sound).GetOne(TableName, where, orderBy)
    End Function

    ''' <summary>
    ''' A null name becomes an empty string, and each single quote is doubled so the name stays
    ''' inside the SQL literal.
    ''' </summary>
    Public Shared Function GetOneByName(name As String) As Sound
        Return GetOne($"Name = '{If(name, "").Replace("'", "''")}'")
    End Function

#Region "Save changes from DataTable"

    Public Shared Sub SaveDataTableChanges(dt As DataTable)
        ChangeSet.SaveDataTableChanges(Of Sound)(dt, TableName)
    End Sub

#End Region

End Class
End Namespace
