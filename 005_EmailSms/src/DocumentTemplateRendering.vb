' Turns a list of document template ids into saved patient documents, one per template, in list
' order. For each template it creates and saves a PatientDocument record, reloads it, announces
' the change over UDP, and then fills the document's file. Word templates are mail-merged through
' one WordInterop shared by the whole batch; any other type is copied as is. UserId, PatientId,
' PractitionerId and PrintOut must be set before the call because the interop is configured from
' them. ProgressChanged is raised once per template, always with a percentage of 0.
Imports System.ComponentModel
Imports System.Collections.Specialized
Imports System.IO
Imports DAL
Imports DAL.Models
Imports Udp

Public Class DocumentTemplateRendering

    Public Property UserId As Guid

    Public Property PatientId As Guid

    Public Property AppointmentId As Guid

    Public Property PractitionerId As Guid

    Public Property PrintOut As Boolean

    Public Event ProgressChanged(status As ProgressChangedEventArgs)

    ReadOnly _wordDocExtensions As New List(Of String) From {".doc", ".docx"}

    ''' <summary>
    ''' Returns an empty list if PatientId is empty or no ids are given. A missing template file or
    ''' a merge error throws partway through the loop, so documents already made for earlier
    ''' templates stay saved and no list is returned.
    ''' </summary>
    Public Function RenderFromTemplatesIds(documentTemplateIds As List(Of Guid)) As List(Of PatientDocument)
        Dim renderedDocuments As New List(Of PatientDocument)
        If PatientId = Guid.Empty Then Return renderedDocuments
        If documentTemplateIds Is Nothing OrElse documentTemplateIds.Count = 0 Then Return renderedDocuments

        ' All templates are loaded first so that GetWordInterop can look at the whole batch before
        ' any rendering starts.
        Dim documentTemplates As List(Of DocumentTemplate) = documentTemplateIds.Select(Function(dtId) New DocumentTemplate(dtId)).ToList()
        Dim interop As WordInterop = GetWordInterop(documentTemplates)
        For Each template As DocumentTemplate In documentTemplates
            If Not File.Exists(template.FileName()) Then Throw New Exception("Document Template does not exist.")

            RaiseEvent ProgressChanged(New ProgressChangedEventArgs(0, $"Rendering '{template.Name}'"))
            ' The record is saved before its file exists so that it has an id and a target path to
            ' render into.
            Dim document As New PatientDocument
            With document
                .Type = template.Extension.ToLower
                .Reviewed = Not template.NeedsReview
                .Name = template.Name
                .PatientID = PatientId
                .Save()
            End With

            ' Reloads the saved record by its id. The reloaded instance is the one that is
            ' announced, rendered into and returned.
            document = New PatientDocument(document.PatientDocumentID)
            NotifyDocChanges(document)
            ' Chooses by the new document's extension: .doc and .docx are merged, and anything
            ' else is copied over the target path, replacing any file already there.
            Select Case document.GetExtension()
                Case ".doc", ".docx"
                    interop.CreateMergedDocument(template.FileName(), document.GetFileName(),
                                                 document.DocID)

                    ' On a merge failure the record for this template is deleted before throwing,
                    ' so it does not remain without a file. Records for earlier templates are
                    ' kept.
                    If interop.MergeError IsNot Nothing Then
                        document.DeleteDocument()
                        Throw New Exception($"Unable to merge {template.Name}", interop.MergeError)
                    End If
                Case Else
                    File.Copy(template.FileName(), document.GetFileName(), True)
            End Select
            ' Runs for both branches, so the output file is writable even if the template it came
            ' from was read-only.
            FileUtils.EnsureNotReadonly(document.GetFileName())
            renderedDocuments.Add(document)
        Next
        Return renderedDocuments
    End Function
    ''' <summary>
    ''' Broadcasts the collection name and the record id, tagged with the patient, so listeners can
    ''' reload that one document.
    ''' </summary>
    Private Sub NotifyDocChanges(pd As PatientDocument)
        Dim nvc As New NameValueCollection From {
            {"Collection", "PatientDocument"},
            {"Id", pd.PatientDocumentID.ToString()}
        }
        clsUDP.SharedUdp.Send(UDPCommand.ObjectChanged, pd.PatientID, nvc)
    End Sub
    ''' <summary>
    ''' Returns Nothing when no template has a Word extension. Otherwise CreateMergeFiles runs once
    ''' for the batch, and ImagesRequired is true if any template in the batch needs images.
    ''' </summary>
    Private Function GetWordInterop(documentTemplates As List(Of DocumentTemplate)) As WordInterop
        Dim interop As WordInterop = Nothing
        If documentTemplates.Any(Function(dt)
                                     Return _wordDocExtensions.Any(Function(wde) dt.ExtensionInLowerCase() = wde)
                                 End Function) Then
            interop = New WordInterop
            With interop
                .PatientId = PatientId
                .PractitionerId = PractitionerId
                .UserId = UserId
                .Print = PrintOut
                .ImagesRequired = documentTemplates.Any(Function(dt) dt.Images)
                .CreateMergeFiles()
            End With
        End If
        Return interop
    End Function
End Class
