''' <summary>
''' Unit tests of the Clean converters and string helpers, none of which touch the database. Each
''' converter turns Nothing, DBNull and unreadable input into the caller's default instead of
''' throwing. The cases pin the boundary rules: dates clamped to a range, integers truncated and
''' overflow caught, the words and numbers read as booleans, and how trimming counts its ellipsis.
''' </summary>
Public Class CleanTests

    <Fact>
    Public Sub EmptyValuesGiveTheDefault()
        For Each o In {Nothing, DBNull.Value}
            Assert.Equal("d", CleanString(o, "d"))
            Assert.Equal(Guid.Empty, CleanGuid(o))
            Assert.Equal(#1/1/2000#, CleanDate(o, #1/1/2000#))
            Assert.Equal(7D, CleanNumber(o, 7))
            Assert.Equal(7, CleanNumberInteger(o, 7))
            Assert.True(CleanBoolean(o, True))
        Next
    End Sub

    <Fact>
    Public Sub CleanGuidReadsGuidsAndText()
        Dim g = Guid.NewGuid()
        Assert.Equal({g, g, Guid.Empty}, {CleanGuid(g), CleanGuid(g.ToString()), CleanGuid("no guid")})
    End Sub

    <Theory>
    <InlineData("2020-05-06", "2020-05-06")>
    <InlineData("1990-01-01", "2000-01-01")>
    <InlineData("2040-01-01", "2030-12-31")>
    <InlineData("no date", "2000-01-01")>
    Public Sub CleanDateClampsToRange(input As String, expected As String)
        Assert.Equal(Date.Parse(expected), CleanDate(input, #1/1/2000#, #12/31/2030#))
    End Sub

    <Fact>
    Public Sub NumbersReadBooleansAndText()
        Assert.Equal({1D, 0D, 12.5D, 3D}, {CleanNumber(True), CleanNumber(False), CleanNumber("12.5"), CleanNumber("abc", 3)})
        ' CleanNumberInteger truncates toward zero, so 12.9 gives 12 and -12.9 gives -12, while
        ' 1.0E+20, beyond Integer range, gives the default 5.
        Assert.Equal({12, -12, 5, 5}, {CleanNumberInteger("12.9"), CleanNumberInteger(-12.9), CleanNumberInteger(1.0E+20, 5), CleanNumberInteger("x", 5)})
    End Sub

    <Theory>
    <InlineData(" False ", True, False)>
    <InlineData("2", False, True)>
    <InlineData("0", True, False)>
    <InlineData("maybe", True, True)>
    Public Sub CleanBooleanReadsWordsAndNumbers(input As String, defaultValue As Boolean, expected As Boolean)
        ' Padding and case are ignored, any nonzero number is True and "0" is False, and other
        ' words give the default.
        Assert.Equal(expected, CleanBoolean(input, defaultValue))
    End Sub

    <Fact>
    Public Sub CleanForXmlAndTrims()
        ' Character 1 and the noncharacter U+FFFE are dropped, while the tab and the emoji's
        ' surrogate pair are kept.
        Assert.Equal("ab" & vbTab & "c😀", CleanForXml("a" & ChrW(1) & "b" & vbTab & "c😀" & ChrW(&HFFFE)))
        Assert.Equal({"abc", "abc"}, {TrimString("abcdef", 3), TrimString("abc", 3)})
        ' The ellipsis counts toward the length, so a limit of 5 leaves "ab..."; a limit under 3
        ' still returns the full "...".
        Assert.Equal({"ab...", "..."}, {TrimStringWithEllipsis("abcdefg", 5), TrimStringWithEllipsis("abcdefg", 2)})
    End Sub

    <Theory>
    <InlineData("a.b@example.com", True)>
    <InlineData("a b@example.com", False)>
    <InlineData("<ab@example.com>", False)>
    <InlineData("", False)>
    Public Sub IsValidEmailWantsOnePlainAddress(s As String, expected As Boolean)
        Assert.Equal(expected, IsValidEmail(s))
    End Sub

End Class
