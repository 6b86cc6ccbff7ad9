''' <summary>
''' Tests the file helpers: byte counts as text, numeric version comparison, file name cleaning, the
''' MD5 of a file, in-use detection, and deleting and renaming files that may be read-only or
''' missing. Each test makes and removes its own temp files.
''' </summary>
Public Class FileUtilsTests

    ''' <summary>
    ''' The unit changes only above 1024 of the smaller one, so exactly 1024 stays in Bytes and 1536
    ''' becomes 1.5 KB. One decimal place is always shown.
    ''' </summary>
    <Theory>
    <InlineData(1024L, "1024.0 Bytes")>
    <InlineData(1536L, "1.5 KB")>
    <InlineData(3145728L, "3.0 MB")>
    <InlineData(5368709120L, "5.0 GB")>
    <InlineData(2199023255552L, "2.0 TB")>
    <InlineData(2251799813685248L, "2.0 ")>
    Public Sub BytesToStringPicksTheUnit(b As Long, expected As String)
        Assert.Equal(expected, BytesToString(b))
    End Sub

    <Theory>
    <InlineData("1.2.3.4", "1.2.3.4", False)>
    <InlineData("1.0.0.10", "1.0.0.9", True)>
    <InlineData("1.0.0.0", "0.255.255.255", True)>
    <InlineData("", "0.0.0.1", False)>
    <InlineData("0.0.0.1", "5", True)>
    <InlineData("1.2.3", "1.2", True)>
    <InlineData("6.1.7601.17514 (win7sp1_rtm.101119-1850)", "6.1.7601.17513", True)>
    <InlineData("1.0.1.0", "1.0.0.300", True)>
    Public Sub VersionGreaterComparesNumerically(v1 As String, v2 As String, expected As Boolean)
        Assert.Equal(expected, VersionGreater(v1, v2))
    End Sub

    <Fact>
    Public Sub VersionGreaterOnVersionsIsStrict()
        ' The Version overload is strict: 1.10 beats 1.9, and equal versions give False.
        Assert.True(VersionGreater(New Version(1, 10), New Version(1, 9)))
        Assert.False(VersionGreater(New Version(1, 9), New Version(1, 9)))
    End Sub

    <Fact>
    Public Sub CleanFileNameRemovesInvalidCharactersAndTrims()
        ' The first character the platform lists as invalid is used, so the case holds on any OS.
        ' Slashes are removed too and spaces trimmed, and nothing left gives an empty string.
        Dim bad = Path.GetInvalidFileNameChars()(0)
        Assert.Equal("report.pdf", CleanFileName($"  re{bad}port/.pdf "))
        Assert.Equal("", CleanFileName($"{bad}/"))
    End Sub

    <Fact>
    Public Sub GetFileMd5GivesLowercaseHex()
        Dim f = Path.GetTempFileName()
        File.WriteAllText(f, "abc")
        ' The hash is written as lower-case hex, and a missing file throws FileNotFoundException.
        Assert.Equal("900150983cd24fb0d6963f7d28e17f72", GetFileMd5(f))
        File.Delete(f)
        Assert.Throws(Of FileNotFoundException)(Function() GetFileMd5(f))
    End Sub

    <Fact>
    Public Sub IsFileInUseOnlyWhileOpenElsewhereAndLeavesTheFile()
        Dim f = Path.GetTempFileName()
        File.WriteAllText(f, "abc")
        Assert.False(IsFileInUse(f))
        ' A file held open by another stream counts as in use. The check leaves the content
        ' intact, and for a missing file it reports False without creating one.
        Using File.OpenRead(f)
            Assert.True(IsFileInUse(f))
        End Using
        Assert.Equal("abc", File.ReadAllText(f))
        File.Delete(f)
        Assert.False(IsFileInUse(f))
        Assert.False(File.Exists(f))
    End Sub

    <Fact>
    Public Sub DeleteFileRemovesReadOnlyFilesAndAcceptsMissingOnes()
        Dim f = Path.GetTempFileName()
        File.SetAttributes(f, FileAttributes.ReadOnly)
        ' Read-only files are deleted, and deleting a file that is already gone still returns
        ' True.
        Assert.True(DeleteFile(f))
        Assert.False(File.Exists(f))
        Assert.True(DeleteFile(f))
    End Sub

    <Fact>
    Public Sub RenameFileKeepsTheFolder()
        Dim dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        Dim f = Path.Combine(dir, "a.txt")
        File.WriteAllText(f, "x")
        File.SetAttributes(f, FileAttributes.ReadOnly)
        ' The new name is applied within the file's own folder, and read-only files can be renamed
        ' too.
        Assert.True(RenameFile(f, "b.txt"))
        Assert.Equal({Path.Combine(dir, "b.txt")}, Directory.GetFiles(dir))
        ' Renaming a file that no longer exists reports True.
        Assert.True(RenameFile(f, "c.txt"))
        File.WriteAllText(f, "y")
        ' Renaming fails when the target name is taken or when the new name holds a path.
        Assert.False(RenameFile(f, "b.txt"))
        Assert.False(RenameFile(f, Path.Combine(dir, "d.txt")))
        Directory.Delete(dir, True)
    End Sub

End Class
