' Holds the database record for one patient document and manages its stored file and a temporary
' local copy. The stored file lives under the DataStoragePath's Documents folder. Its name is the
' document's Guid followed by the Type extension. The local copy goes to a temp cache folder under
' a readable name built from the date, the patient's name and the document name. Loading, saving
' and deleting records goes through the ObjectCrud base and the Lists helpers against the
' PatientDocuments table.
Imports System.IO
Imports DAL.Models

Public Class PatientDocument
    Inherits ObjectCrud(Of PatientDocument)

    Private Const TableName As String = "PatientDocuments"

    Public Property [Date] As DateTime
    Public Property Deliver As Boolean
    Public Property Delivered As Boolean
    Public Property DocID As Int64
    Public Property IncludeInReport As Boolean
    Public Property Name As String
    Public Property OldSystemId As String
    Public Property PatientDocumentID As Guid
    Public Property PatientID As Guid
    Public Property Reviewed As Boolean
    Public Property Type As String

    ''' <summary>
    ''' The first GetPatient call loads the patient and keeps it for this object's lifetime.
    ''' </summary>
    Dim _patient As Patient

    Public Sub New(dr As Object)
        MyBase.New(dr, TableName)
    End Sub

    ''' <summary>
    ''' A new record gets a fresh id, which also names its stored file, and the current time.
    ''' </summary>
    Public Sub New()
        MyBase.New(TableName)
        PatientDocumentID = Guid.NewGuid
        [Date] = Now
    End Sub

#Region " FILE STORAGE "

    Public Function GetFileName() As String
        Dim s = SystemSettings.GetCachedSystemSettings(10)
        ' Type is appended exactly as stored, so a Type of ".pdf" gives "{id}.pdf".
        Return Path.Combine(s.DataStoragePath, "Documents", $"{PatientDocumentID}{Type}")
    End Function

    Public Function GetExtension() As String
        Return Type.ToLower
    End Function

    Public Sub SetExtension(filename As String)
        ' Path.GetExtension keeps the leading dot, so Type holds values like ".pdf".
        Type = Path.GetExtension(filename).ToLower
    End Sub

    Public Sub MoveFileIn(originalFilename As String, Optional deleteOriginal As Boolean = True)
        ' Type must be set before GetFileName, because the stored name ends with it. File.Copy is
        ' called without overwrite, so if the file already exists it throws and the original is
        ' kept.
        SetExtension(originalFilename)
        Dim fn = GetFileName()
        File.Copy(originalFilename, fn)
        If deleteOriginal Then FileUtils.DeleteFile(originalFilename)
    End Sub

    Public Function CreateLocalCopy() As String
        Dim fn = GetLocalFileName()
        ' The copy overwrites, so each call refreshes the cached file.
        FileUtils.DeleteFile(fn)
        File.Copy(GetFileName(), fn, True)
        Return fn
    End Function

    Public Sub RemoveLocalCopy()
        Dim fn = GetLocalFileName()
        FileUtils.DeleteFile(fn)
    End Sub

    Private Function GetLocalFileName() As String
        Dim docPatient = GetPatient()
        ' The name joins the time as yyyyMMdd-HHmm, the patient's full name and the document name,
        ' then adds the extension after cleaning.
        Dim localName = FileUtils.CleanFileName($"{[Date]:yyyyMMdd-HHmm} {docPatient.FullName}; {Name}")
        localName = localName & GetExtension()
        localName = Path.Combine(FileUtils.GetSpecialDir(FileUtils.SpecialDir.TempStorage, "PatientDocumentCache"), localName)
        Return localName
    End Function

    Private Function GetPatient() As Patient
        If _patient IsNot Nothing Then Return _patient
        _patient = Patient.GetOneById(PatientID)
        Return _patient
    End Function

    Public Sub DeleteDocument()
        FileUtils.DeleteFile(GetFileName())
        ' The stored file is removed first, then the record.
        Delete()
    End Sub

    Public Function FileExists() As Boolean
        Return File.Exists(GetFileName())
    End Function

#End Region

    Public Shared Shadows Function GetList(Optional where As String = Nothing, Optional orderBy As String = Nothing) As List(Of PatientDocument)
        Return Lists(Of PatientDocument).GetList(TableName, where, orderBy)
    End Function

    Public Shared Shadows Function GetOne(Optional where As String = Nothing, Optional orderBy As String = Nothing) As PatientDocument
        Return Lists(Of PatientDocument).GetOne(TableName, where, orderBy)
    End Function

    Public Shared Function GetOneById(PatientDocumentId As Guid) As PatientDocument
        Return GetOne($"PatientDocumentID = '{PatientDocumentId}'")
    End Function

    Public Shared Sub SaveDataTableChanges(dt As DataTable)
        ChangeSet.SaveDataTableChanges(Of PatientDocument)(dt, TableName)
    End Sub

End Class
