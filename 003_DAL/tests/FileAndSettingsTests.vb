Imports DAL.FileUtils

Public Class FileAndSettingsTests

    ''' <summary>
    ''' Read once for the class, and the expected paths below are built from it.
    ''' </summary>
    Private Shared ReadOnly DataPath As String = SystemSettings.GetCachedSystemSettings().DataStoragePath

    <Fact>
    Public Sub WorkstationSettingsRoundTripAsJson()
        Dim file = Path.Combine(GetSpecialDir(SpecialDir.TempStorage), "Workstation", "Settings.json")
        ' Any existing settings file is kept and written back in Finally, so the workstation's own
        ' settings survive the test.
        Dim before = If(IO.File.Exists(file), IO.File.ReadAllText(file), Nothing)
        Try
            Dim s = GetWorkstationSettings()
            s.PrinterLabel = $"Label {Guid.NewGuid()}"
            s.MagnifierX = 3
            s.Save()
            ' The saved file must contain the property as JSON text, with a space after the colon.
            Assert.Contains($"""PrinterLabel"": ""{s.PrinterLabel}""", IO.File.ReadAllText(file))
            Dim back = GetWorkstationSettings()
            Assert.Equal((s.PrinterLabel, 3), (back.PrinterLabel, back.MagnifierX))
        Finally
            If before Is Nothing Then IO.File.Delete(file) Else IO.File.WriteAllText(file, before)
        End Try
        ' These asserts assume a test setup where finger scanners are turned off in the system
        ' settings.
        Assert.False(SystemSettings.GetCachedSystemSettings().UseFingerScanners)
        Assert.False(FingerScannerWantedAndInstalled())
    End Sub

    <Fact>
    Public Sub SpecialDirsLieUnderTheDataStoragePath()
        ' Special folders are fixed sub-folders of the data storage path, and an optional file
        ' name is appended. Appointment type sounds sit in a folder inside Sounds.
        Assert.Equal(Path.Combine(DataPath, "Images", "a.jpg"), GetSpecialDir(SpecialDir.Images, "a.jpg"))
        Assert.Equal(Path.Combine(DataPath, "Sounds", "AppointmentTypes"), GetSpecialDir(SpecialDir.AppointmentTypeSounds))
        Assert.Equal(Path.Combine(DataPath, "Documents"), GetSpecialDir(SpecialDir.IxmenexDocuments))
        ' Asking for a special folder creates it, so the test deletes it afterwards.
        Dim made = GetSpecialDir(SpecialDir.Updates, Guid.NewGuid().ToString())
        Assert.True(Directory.Exists(made))
        Directory.Delete(made)
        Assert.True(DataStoragePathValid())
        Assert.Null(GetDataStoragePathError(DataPath))
    End Sub

    <Fact>
    Public Sub DataStoragePathErrorNamesTheFirstBadFolder()
        Dim root = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        ' A missing root is reported before any sub-folder is checked.
        Assert.Equal($"Path '{root}' does not exist or you do not have access permissions", GetDataStoragePathError(root))
        For Each d In {"DICOM", "Documents", "Images", "Sounds", "SystemImages", "Templates", "Updates"}
            Directory.CreateDirectory(Path.Combine(root, d))
        Next
        ' These seven folders make a complete store, and removing Sounds makes the error name that
        ' folder.
        Directory.Delete(Path.Combine(root, "Sounds"))
        Assert.Equal($"Missing required directory '{Path.Combine(root, "Sounds")}'", GetDataStoragePathError(root))
        ' A folder in the way of the test file makes Documents unwritable, even for root.
        Directory.CreateDirectory(Path.Combine(root, "Documents", "TestFile.txt"))
        ' Documents is reported as the failing folder.
        Assert.Equal($"Cannot write to '{Path.Combine(root, "Documents")}'", GetDataStoragePathError(root))
        Directory.Delete(root, True)
    End Sub

    <Fact>
    Public Sub UpdateZipIsValidOnlyWithItsMd5()
        ' The digest given is the MD5 of the text abc, which the test then writes into the zip. A
        ' missing zip or any other digest, such as 0, makes the zip invalid.
        Dim c As New SlClient With {.Version = Guid.NewGuid().ToString("N"), .MD5 = "900150983cd24fb0d6963f7d28e17f72"}
        Assert.False(c.ZipIsValid())
        IO.File.WriteAllText(c.ZipFileName(), "abc")
        ' The zip is named by the version inside the Updates folder.
        Assert.Equal(Path.Combine(DataPath, "Updates", $"{c.Version}.zip"), c.ZipFileName())
        Assert.True(c.ZipIsValid())
        c.MD5 = "0"
        Assert.False(c.ZipIsValid())
        IO.File.Delete(c.ZipFileName())
    End Sub

    <Fact>
    Public Sub ExecHiddenProcessCapturesOutputAndKillsSlowProcesses()
        ' Output is captured when True is passed. A shellCommand runs through the started shell
        ' and gives the same output as a direct echo.
        Assert.Equal("hello" & vbLf, ExecHiddenProcess(New ProcessStartInfo("echo", "hello"), True))
        Assert.Equal("hi" & vbLf, ExecHiddenProcess(New ProcessStartInfo("sh"), True, shellCommand:="echo hi"))
        Dim marker = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Dim slow As New ProcessStartInfo("sh", $"-c ""sleep 1; touch {marker}""")
        ' Once maxWaitMs passes, the call throws Process timed out and the process is killed, so
        ' the marker it would write after one second never appears.
        Assert.Equal("Process timed out", Assert.Throws(Of Exception)(Function() ExecHiddenProcess(slow, maxWaitMs:=200)).Message)
        Threading.Thread.Sleep(1500)
        Assert.False(IO.File.Exists(marker))
        Dim sw = Stopwatch.StartNew()
        ' Even while output is captured, a timed-out process does not hold the call until it ends:
        ' the throw comes well within 2 seconds of a 3-second sleep.
        Assert.Throws(Of Exception)(Function() ExecHiddenProcess(New ProcessStartInfo("sh", "-c ""echo hi; sleep 3"""), True, 200))
        Assert.InRange(sw.ElapsedMilliseconds, 0L, 2000L)
    End Sub

End Class
