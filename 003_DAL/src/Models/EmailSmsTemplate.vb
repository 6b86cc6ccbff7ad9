' Maps rows of the EmailSMSTemplates table to objects through the ObjectCrud base, which loads a
' record from a DataRow or an id and saves it. The shared lookups build a SQL where clause as text
' and pass it to Lists for GetOne and GetList, and GetOneById and GetByName both go through
' GetOne. A shared Cache answers repeated lookups by id. Attachments are not held on the object
' but read on each call from a separate link table.
Namespace Models
Public Class EmailSmsTemplate
    Inherits ObjectCrud(Of EmailSmsTemplate) 'base class provides the save method and handles the on delete trigger

    Private Const TableName As String = "EmailSMSTemplates"

    Public Property Body As String
    Public Property EmailSMSTemplateID As Guid
    Public Property Name As String
    Public Property Subject As String
    Public Property System As Boolean
    Public Property MessageType As String
    Public Property DisableAutoSignature As Boolean

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName) 'Passing in a DataRow of values or a database ID of a record to load
    End Sub
    Public Sub New()
        MyBase.New(TableName) 'we handle the New EmailSMSTemplateID below
        EmailSMSTemplateID = Guid.NewGuid()
        DisableAutoSignature = False
    End Sub

    Public Function AttachmentDocumentTemplateIds() As List(Of Guid)
        ' Reads the linked DocumentTemplate ids from the EmailTemplateAttachments table on every
        ' call, and returns an empty list when the template has none.
        Dim dt = GetDataTable($"Select DocumentTemplateID From EmailTemplateAttachments where EmailSMSTemplateID = '{EmailSMSTemplateID}'", False)
        Return dt.Rows.Cast(Of DataRow).Select(Function(dr) CType(dr("DocumentTemplateID"), Guid)).ToList()
    End Function

    Public Shared Function GetList(where As String) As List(Of EmailSmsTemplate)
        Return Lists(Of EmailSmsTemplate).GetList(TableName, where, Nothing)
    End Function
    Public Shared Function GetOne(Optional where As String = Nothing, Optional orderBy As String = Nothing) As EmailSmsTemplate
        Return Lists(Of EmailSmsTemplate).GetOne(TableName, where, orderBy)
    End Function
    Public Shared Function GetOneById(emailSmsTemplateId As Guid) As EmailSmsTemplate
        Return GetOne($"EmailSmsTemplateID = '{emailSmsTemplateId}'")
    End Function
    Public Shared Function GetByName(name As String) As EmailSmsTemplate
        ' Only system templates match. A null name is treated as empty, and each single quote is
        ' doubled so that a name like it's becomes 'it''s' inside the SQL text.
        Return GetOne($"system = 1 and name = '{If(name, "").Replace("'", "''")}'")
    End Function

    Private Shared ReadOnly Cache As New Cache(Of EmailSmsTemplate)
	Public Shared Function GetCachedEmailSmsTemplate(id As Guid, Optional maxAgeSec As Integer = 10) As EmailSmsTemplate
		' The id and maxAgeSec, 10 seconds unless given, are passed to the one cache that every
		' caller of this class shares.
		Dim ro = Cache.GetObject(id, maxAgeSec, True)
		Return ro.Value
	End Function
	Public Shared Sub SaveDataTableChanges(dt As DataTable)
        ' Hands the added, changed and deleted rows of the table to ChangeSet, which saves them
        ' against EmailSMSTemplates.
        ChangeSet.SaveDataTableChanges(Of EmailSmsTemplate)(dt, TableName)
    End Sub

End Class
End Namespace
