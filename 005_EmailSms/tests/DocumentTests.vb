Imports System.Drawing
Imports System.IO.Compression
Imports System.Xml.Linq
Imports Word = Microsoft.Office.Interop.Word

<Collection("services")>
Public Class DocumentTests

    ''' <summary>
    ''' WordprocessingML main namespace: the w prefix in the package WriteDocx builds, and the
    ''' namespace ReadDocx searches for paragraphs and text runs.
    ''' </summary>
    Private Const W = "http://schemas.openxmlformats.org/wordprocessingml/2006/main"

    ''' <summary>
    ''' A simple field with no result text, so only a merge fills it; the instruction is
    ''' XML-escaped, which turns the quotes around an INCLUDEPICTURE path into entities inside the
    ''' attribute.
    ''' </summary>
    Private Shared Function Field(code As String) As String
        Return $"<w:fldSimple w:instr="" {Security.SecurityElement.Escape(code)} ""/>"
    End Function

    ''' <summary>
    ''' The text goes in unescaped, so callers pass only text without markup characters; xml:space
    ''' keeps pieces such as a lone space or "By " from being trimmed.
    ''' </summary>
    Private Shared Function Text(t As String) As String
        Return $"<w:r><w:t xml:space=""preserve"">{t}</w:t></w:r>"
    End Function

    ''' <summary>
    ''' A minimal WordprocessingML package, one paragraph for each argument.
    ''' </summary>
    Private Shared Sub WriteDocx(file As String, ParamArray paragraphs() As String)
        ' Opening tag shared by both relationship parts: the package-level one adds the link to
        ' word/document.xml, and the document-level one stays empty.
        Dim rels = "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships"">"
        Using zip = ZipFile.Open(file, ZipArchiveMode.Create)
            ' Four parts: content types, package relationships, document relationships and the
            ' body, where each argument becomes one w:p, followed by an empty section.
            For Each part In {
                ("[Content_Types].xml", "<Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/>" &
                    "<Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/word/document.xml"" ContentType=""application/vnd.openxmlformats-officedocument.wordprocessingml.document.main+xml""/></Types>"),
                ("_rels/.rels", rels & "<Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"" Target=""word/document.xml""/></Relationships>"),
                ("word/_rels/document.xml.rels", rels & "</Relationships>"),
                ("word/document.xml", $"<w:document xmlns:w=""{W}""><w:body>{String.Concat(paragraphs.Select(Function(p) $"<w:p>{p}</w:p>"))}<w:sectPr/></w:body></w:document>")}
                ' Disposing the writer closes the entry stream before the next CreateEntry, which
                ' Create mode needs because only one entry may be open for writing at a time.
                Using s As New StreamWriter(zip.CreateEntry(part.Item1).Open())
                    s.Write(part.Item2)
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The document's paragraphs as text, then each picture as "extension width x height".
    ''' </summary>
    Private Shared Function ReadDocx(file As String) As String()
        Using zip = ZipFile.OpenRead(file)
            Dim body = XDocument.Load(zip.GetEntry("word/document.xml").Open())
            ' Each w:p becomes one line of its w:t texts joined, so a paragraph holding only a
            ' picture gives an empty string.
            Dim lines = body.Descendants(XName.Get("p", W)).Select(Function(p) String.Concat(p.Descendants(XName.Get("t", W)).Select(Function(t) t.Value))).ToList()
            ' Media parts follow in archive order; each entry stream is copied to a MemoryStream
            ' first because Image.FromStream needs a seekable stream.
            For Each e In zip.Entries.Where(Function(m) m.FullName.StartsWith("word/media/"))
                Using ms As New MemoryStream(), s = e.Open()
                    s.CopyTo(ms)
                    Using img = Image.FromStream(ms)
                        lines.Add($"{Path.GetExtension(e.Name)} {img.Width} x {img.Height}")
                    End Using
                End Using
            Next
            Return lines.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Saving gives the template its DocumentTemplateID; FileName() is then where each test writes
    ''' the template's content before rendering.
    ''' </summary>
    Private Shared Function NewTemplate(name As String, extension As String, Optional images As Boolean = False) As DocumentTemplate
        Dim t As New DocumentTemplate With {.Name = name, .Extension = extension, .Images = images}
        t.Save()
        Return t
    End Function

    Private Shared Function Render(patientId As Guid, userId As Guid, ParamArray templates() As DocumentTemplate) As List(Of PatientDocument)
        ' Templates are rendered by ID in argument order, and the tests expect one PatientDocument
        ' back for each, in that same order.
        Return New DocumentTemplateRendering With {.PatientId = patientId, .UserId = userId}.RenderFromTemplatesIds(templates.Select(Function(t) t.DocumentTemplateID).ToList())
    End Function

    <Fact>
    Public Sub RenderFromTemplatesIds_MergesWordTemplates_CopiesOthers_OneDocumentEach()
        Dim doctor As New User With {.Title = "Dr", .GivenName = "Sam", .FamilyName = "Reid"}
        doctor.Save()
        Dim parentId = Guid.NewGuid(), patientId = Guid.NewGuid(), typeId = Guid.NewGuid(), imageId = Guid.NewGuid(), dictionaryId = Guid.NewGuid(), itemId = Guid.NewGuid()
        Exec("INSERT INTO Parents (ParentID, FamilyName) VALUES (@p0, 'Lee')", parentId)
        Exec("INSERT INTO Patients (PatientID, ParentID, FirstName, LastName, PreferredDoctorID) VALUES (@p0, @p1, 'Ann', 'Lee', @p2)", patientId, parentId, doctor.UserID)
        Exec("INSERT INTO MedicareItems (MedicareItemID, ItemNo, Description) VALUES (@p0, '58106', 'Lumbosacral spine X-ray')", itemId)
        ' The doctor is the current user, the preferred doctor and the requesting doctor;
        ' xrRequestingDr and xrStudy1 hold IDs that the letter expects as "Dr Sam Reid" and "58106
        ' Lumbosacral spine X-ray".
        Exec("INSERT INTO PatientsExams (PatientsExamID, PatientID, UserID, [Date], Diagnosis, xrRequestingDr, xrStudy1) VALUES (@p0, @p1, @p2, @p3, 'lbp, HA; sprain', @p2, @p4)",
             Guid.NewGuid(), patientId, doctor.UserID, Now, itemId)
        Exec("INSERT INTO Dictionaries (DictionaryID, Name) VALUES (@p0, 'Diagnosis')", dictionaryId)
        ' Two headings in the Diagnosis dictionary: the assert expects "lbp" and "HA" expanded to
        ' their headings, the unmatched "sprain" kept, and all three joined with "; ".
        Exec("INSERT INTO DictionaryHeadings (DictionaryHeadingID, DictionaryID, ShortCode, DictionaryHeading) VALUES (@p0, @p1, 'LBP', 'Low back pain'), (@p2, @p1, 'HA', 'Headache')",
             Guid.NewGuid(), dictionaryId, Guid.NewGuid())
        Exec("INSERT INTO ImageTypes (ImageTypeID, Name) VALUES (@p0, 'Lateral')", typeId)
        ' A Lateral image of 30 x 20 pixels stored under its ID; the INCLUDEPICTURE field asks for
        ' Lateral.jpg, and the letter is expected to hold a .jpg of that size.
        Exec("INSERT INTO Images (ImageID, ImageTypeID, PatientID, [Date], Rotation, X0, Y0, Zoom, FlipX, FlipY) VALUES (@p0, @p1, @p2, @p3, 0, 0, 0, 1, 1, 1)", imageId, typeId, patientId, Now)
        Using b As New Bitmap(30, 20)
            b.Save(Path.Combine(Services.Data, "Images", $"{imageId}.png"), Drawing.Imaging.ImageFormat.Png)
        End Using
        ' No image folder yet, as in a fresh working directory: the merge makes it.
        If Directory.Exists("C:/MergeImages") Then Directory.Delete("C:/MergeImages", True)
        Dim letter = NewTemplate("Letter", ".docx", images:=True), leaflet = NewTemplate("Leaflet", ".txt")
        ' Five paragraphs; the last holds only the picture field, which is why the expected text
        ' has an empty line before the pictures.
        WriteDocx(letter.FileName(), Field("MERGEFIELD FirstName") & Text(" ") & Field("MERGEFIELD LastName"), Text("Diagnosis: ") & Field("MERGEFIELD Diagnosis"),
                  Text("By ") & Field("MERGEFIELD CurrentUserGivenName"), Field("MERGEFIELD xrRequestingDr") & Text(": ") & Field("MERGEFIELD xrStudy1"), Field("INCLUDEPICTURE ""C:\\MergeImages\\Lateral.jpg"""))
        File.WriteAllText(leaflet.FileName(), "Stretch daily")

        Dim docs = Render(patientId, doctor.UserID, letter, leaflet)

        Assert.Equal({"Letter .docx", "Leaflet .txt"}, docs.Select(Function(d) $"{d.Name} {d.Type}"))
        Assert.Equal(2, PatientDocument.GetList($"PatientID = '{patientId}'").Count)
        ' Each document has its own DocID from the database, and so its own barcode.
        Assert.NotEqual(docs(0).DocID, docs(1).DocID)
        ' The barcode (EAN-13 drawn 200 x 67, turned upright) and the rendered image, linked by the merge, then embedded.
        Assert.Equal({"Ann Lee", "Diagnosis: Low back pain; Headache; sprain", "By Sam", "Dr Sam Reid: 58106 Lumbosacral spine X-ray", "", ".png 67 x 200", ".jpg 30 x 20"}, ReadDocx(docs(0).GetFileName()))
        Assert.Equal("Stretch daily", File.ReadAllText(docs(1).GetFileName()))
        ' The merge data file is tab-separated, with a header row of field names and then the
        ' values; the column is found by name, so field order does not matter.
        Dim mergeFile = File.ReadAllLines(Path.Combine(FileUtils.GetSpecialDir(FileUtils.SpecialDir.TempStorage), "Merge.txt")).Select(Function(l) l.Split(vbTab(0))).ToArray()
        Assert.Equal("Ann", mergeFile(1)(Array.IndexOf(mergeFile(0), "FirstName")))
        For Each d In docs
            ' Received drops the lines before its match, so this also expects the peer to get one
            ' command 20 per document, in the order rendered.
            Assert.True(Services.Peer.Received($"20,{patientId},Collection=PatientDocument&Id={d.PatientDocumentID}"))
        Next
    End Sub

    <Fact>
    Public Sub RenderFromTemplatesIds_MissingTemplateFile_Throws_MergeErrorDeletesTheDocument()
        Dim p = NewPatient("Cy", "Ng")
        Dim missing = NewTemplate("Gone", ".pdf"), leaflet = NewTemplate("Leaflet", ".txt"), broken = NewTemplate("Broken", ".docx")
        ' The template's file was never written, so rendering fails before any document is stored.
        Assert.Equal("Document Template does not exist.", Assert.Throws(Of Exception)(Sub() Render(p.PatientID, Guid.Empty, missing)).Message)
        Assert.Empty(PatientDocument.GetList($"PatientID = '{p.PatientID}'"))
        ' Gone when the merge starts: the merge thread reports it.
        Dim interop As New WordInterop
        ' Called directly, the merge does not throw for a missing file; the error is kept in
        ' MergeError, with the cause as its inner exception.
        interop.CreateMergedDocument(missing.FileName(), Path.Combine(Services.Data, "gone.docx"), 1)
        Assert.Equal("Document Template missing.", interop.MergeError.InnerException.Message)

        File.WriteAllText(leaflet.FileName(), "x")
        File.WriteAllText(broken.FileName(), "not a Word document")
        ' Running counts Word instances; it is taken before the failing render, so the check after
        ' it shows that Word was quit.
        Dim running = Word._Application.Running
        ' The leaflet is rendered first and stays; the broken Word file fails the merge, whose
        ' error is wrapped with the template's name, and its document is removed.
        Dim ex = Assert.Throws(Of Exception)(Sub() Render(p.PatientID, Guid.Empty, leaflet, broken))
        Assert.Equal({"Unable to merge Broken", "Word Merge Error. Is Microsoft Word installed?"}, {ex.Message, ex.InnerException.Message})
        Assert.Equal({"Leaflet"}, PatientDocument.GetList($"PatientID = '{p.PatientID}'").Select(Function(d) d.Name))
        Assert.Equal(running, Word._Application.Running) ' Word quit
    End Sub

    <Fact>
    Public Sub RenderFromTemplatesIds_PrintsEachMergedDocumentOnlyWithPrintOut()
        Dim note = NewTemplate("Note", ".docx"), leaflet = NewTemplate("Leaflet", ".txt")
        WriteDocx(note.FileName(), Text("Note"))
        File.WriteAllText(leaflet.FileName(), "x")
        ' Printed is a running count, so each pass measures its own difference; only the Word
        ' template is printed, and only when PrintOut is set.
        For Each withPrintOut In {True, False}
            Dim printed = Word._Document.Printed
            Dim docs = New DocumentTemplateRendering With {.PatientId = NewPatient("Fay", "Hu").PatientID, .PrintOut = withPrintOut}.
                RenderFromTemplatesIds({note.DocumentTemplateID, leaflet.DocumentTemplateID}.ToList())
            Assert.Equal((2, If(withPrintOut, 1, 0)), (docs.Count, Word._Document.Printed - printed))
        Next
    End Sub

    <Fact>
    Public Sub RenderFromTemplatesIds_EmbedsEveryLinkedFloatingPicture()
        Dim p = NewPatient("Eve", "Ito"), t = NewTemplate("Plan", ".docx"), pic = Path.Combine(Services.Data, "dot.png")
        Using b As New Bitmap(8, 6)
            b.Save(pic, Drawing.Imaging.ImageFormat.Png)
        End Using
        WriteDocx(t.FileName(), Text("Plan"))
        Dim app As New Word.Application, d = app.Documents.Open(t.FileName())
        For i = 1 To 3
            ' Each shape is floating, linked to the file and not saved with it, so the saved
            ' package holds none of their images.
            d.Shapes.AddPicture(pic, True, False) ' linked only
        Next
        d.SaveAs(t.FileName())
        app.Quit()
        ' The barcode plus three embedded copies of the picture are expected, so every linked
        ' floating shape, not just the first, must be embedded.
        Assert.Equal({"Plan", ".png 67 x 200", ".png 8 x 6", ".png 8 x 6", ".png 8 x 6"}, ReadDocx(Render(p.PatientID, Guid.Empty, t)(0).GetFileName()))
    End Sub

End Class
