Namespace Models
Public Class DocumentTemplate
    Inherits ObjectCrud(Of DocumentTemplate) 'base class provides the save method and handles the on delete trigger

#Region "Properties"
    Public Property Admin As Boolean
    Public Property DocumentTemplateID As Guid
    Public Property DocumentTemplateTypeID As Guid
    Public Property Educational As Boolean
    Public Property Exercise As Boolean
    Public Property Extension As String
    Public Property Images As Boolean
    Public Property Name As String
    Public Property NeedsReview As Boolean
    Public Property ReferralLetter As Boolean
#End Region

#Region "Constructors"
    Public Sub New(dr As Object)
        MyBase.New(dr, TableName) 'Passing in a DataRow of values or a database ID of a record to load
    End Sub
    Public Sub New()
        MyBase.New(TableName) 'we handle the New DocumentTemplateID below
        ' The ID is assigned here, so a new template has its key before its first Save.
        DocumentTemplateID = Guid.NewGuid()
    End Sub
    Private Const TableName As String = "DocumentTemplates"
#End Region

#Region "Methods"
    Public Function FileName() As String
        ' The settings come from a cache that is at most 10 seconds old.
        Dim settings = SystemSettings.GetCachedSystemSettings(10)
        ' No dot is added between the ID and Extension, so Extension must carry its own leading
        ' dot and must not be Nothing. For example, ".DOCX" gives Templates\<id>.docx under
        ' DataStoragePath. Unlike ExtensionInLowerCase, this does not trim.
        Return System.IO.Path.Combine(settings.DataStoragePath, "Templates", String.Format("{0}{1}", DocumentTemplateID, Extension.ToLower()))
    End Function
    Public Function ExtensionInLowerCase() As String
        Return Extension.Trim().ToLower()
    End Function
#End Region

#Region "Shared Methods"
    Public Shared Function GetList(where As String)
        ' where is placed verbatim after WHERE, so an empty or Nothing value leaves an incomplete
        ' query.
        Dim dt = GetDataTable($"Select * FROM {TableName} WHERE {where}", False)
        Return (From dr As DataRow In dt.Rows Select New DocumentTemplate(dr)).ToList
    End Function

    'This cache is necessary for the schedule report that loops through every service part of every appointment and does database calls for each
    Private Shared ReadOnly _cache As New Cache(Of DocumentTemplate)
    Public Shared Function GetCachedDocumentTemplate(id As Guid, Optional ByVal maxAgeSec As Integer = 10) As DocumentTemplate
        Dim ro = _cache.GetObject(id, maxAgeSec, True)
        Return ro.Value
    End Function
#End Region

End Class
End Namespace
