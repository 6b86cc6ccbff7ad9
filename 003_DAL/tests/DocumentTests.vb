Imports System.Drawing

Public Class DocumentTests

    ''' <summary>
    ''' Writes the text to a uniquely named file in the temp folder and returns its path, so
    ''' parallel tests never share a file.
    ''' </summary>
    Private Shared Function TempFile(ext As String, Optional text As String = "doc") As String
        Dim f = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ext)
        File.WriteAllText(f, text)
        Return f
    End Function

    <Fact>
    Public Sub DocumentFileIsMovedInCopiedOutAndDeleted()
        ' The patient must be saved first because the document refers to its PatientID, and the
        ' patient's names appear in the local copy's file name.
        Dim p As New Patient With {.FirstName = "Ann", .LastName = "Lee"}
        p.Save()
        Dim src = TempFile(".PDF")
        Dim doc As New PatientDocument With {.PatientID = p.PatientID, .Name = "Scan", .[Date] = #2/3/2024 4:05:06 AM#}
        ' MoveFileIn removes the source file and records the extension in lower case as the type,
        ' so .PDF becomes .pdf.
        doc.MoveFileIn(src)
        doc.Save()
        Assert.False(File.Exists(src))
        Assert.Equal((".pdf", True), (doc.Type, doc.FileExists()))
        ' The copy is named from the document date as yyyyMMdd-HHmm, then the patient's first and
        ' last name, a semicolon and the document name. So 3 Feb 2024 04:05:06 gives
        ' 20240203-0405. The copy holds the stored file's contents.
        Dim local = doc.CreateLocalCopy()
        Assert.Equal(("20240203-0405 Ann Lee; Scan.pdf", "doc"), (Path.GetFileName(local), File.ReadAllText(local)))
        ' DeleteDocument removes both the stored file and the database row.
        doc.DeleteDocument()
        Assert.False(doc.FileExists())
        Assert.Null(PatientDocument.GetOneById(doc.PatientDocumentID))
        File.Delete(local)
    End Sub

    <Fact>
    Public Sub ImageZoomComesFromTheBitmap()
        Dim png = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".PNG")
        Using b As New Bitmap(300, 200)
            b.Save(png, System.Drawing.Imaging.ImageFormat.Png)
        End Using
        Dim img As New PatientImage()
        Assert.Null(img.GetFileName())
        img.MoveFileIn(png)
        ' A 300-pixel-wide bitmap gives a zoom of 1.5 / 300.
        Assert.Equal(1.5 / 300, img.Zoom)
        ' Images are stored in the Images folder of the data storage path, named by image ID with
        ' a lower-case extension.
        Assert.Equal(Path.Combine(SystemSettings.GetCachedSystemSettings().DataStoragePath, "Images", $"{img.ImageID}.png"), img.GetFileName())
        Dim notImage As New PatientImage()
        notImage.MoveFileIn(TempFile(".jpg"), False)
        ' A text file named .jpg, moved in with False, gets the fixed zoom 0.0004.
        Assert.Equal(0.0004, notImage.Zoom)
        File.Delete(img.GetFileName())
        File.Delete(notImage.GetFileName())
    End Sub

    <Fact>
    Public Sub SoundIsSavedFoundAndDeleted()
        ' The apostrophe in the name checks that GetOneByName copes with a quote in its filter.
        Dim name = $"Bell's {Guid.NewGuid()}"
        Dim s As New Sound With {.Name = name, .Location = "Sounds/bell.wav"}
        s.Save()
        Assert.Equal(s.SoundsID, Sound.GetOneByName(name).SoundsID)
        ' A relative Location is resolved under the data storage path, while a rooted one is
        ' returned unchanged.
        Assert.Equal(Path.Combine(SystemSettings.GetCachedSystemSettings().DataStoragePath, "Sounds/bell.wav"), s.GetFilename())
        Assert.Equal("/elsewhere/bell.wav", New Sound With {.Location = "/elsewhere/bell.wav"}.GetFilename())
        s.Delete()
        Assert.Null(Sound.GetOneByName(name))
    End Sub

End Class
