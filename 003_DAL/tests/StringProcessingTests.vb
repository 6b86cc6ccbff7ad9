''' <summary>
''' Checks the string helpers: appending with trimming, cutting text to length with an optional
''' ellipsis, pluralizing, capitalizing, splitting words at case changes, and filters that keep only
''' ASCII letters and digits. It also checks that RTF conversion trims the text, breaks lines only
''' at CRLF and escapes special characters.
''' </summary>
Public Class StringProcessingTests

    <Fact>
    Public Sub MyAppendSkipsEmptySidesAndKeepsTheEnd()
        Assert.Equal("b", MyAppend(DBNull.Value, "b"))
        Assert.Equal("a; b", MyAppend("a", "b"))
        ' The joined text "abcdef ghijkl" has 13 characters, so with limit 10 it is cut from the
        ' front to its last 7 characters after "...".
        Assert.Equal("... ghijkl", MyAppend("abcdef", "ghijkl", " ", 10))
    End Sub

    <Theory>
    <InlineData(12, True, True, "abcdefghijkl")>
    <InlineData(10, True, True, "...fghijkl")>
    <InlineData(10, True, False, "cdefghijkl")>
    <InlineData(10, False, True, "abcdefg...")>
    <InlineData(10, False, False, "abcdefghij")>
    Public Sub MyTrimCutsFromEitherEnd(maxLen As Integer, fromEnd As Boolean, ellipsis As Boolean, expected As String)
        ' The ellipsis uses three of the maxLen characters: 7 characters are kept plus "...", at
        ' whichever end is cut.
        Assert.Equal(expected, MyTrim("abcdefghijkl", maxLen, fromEnd, ellipsis))
    End Sub

    <Fact>
    Public Sub PluralizeAndCapitalize()
        Assert.Equal({"0 items", "1 item", "2 items"}, {0, 1, 2}.Select(Function(i) PluralizeAsRequired(i, "item")))
        Assert.Null(Capitalize(Nothing))
        Assert.Equal("Hello ABC World", Capitalize("hello ABC world"))
    End Sub

    <Theory>
    <InlineData("ThisIsATest", False, "This Is ATest")>
    <InlineData("ThisIsATest", True, "This Is A Test")>
    <InlineData(" ", False, "")>
    Public Sub AddSpacesToPascalCaseSplitsWords(text As String, preserveAcronyms As Boolean, expected As String)
        ' Without preserveAcronyms a run of capitals stays together. Whitespace-only input gives
        ' an empty string.
        Assert.Equal(expected, AddSpacesToPascalCase(text, preserveAcronyms))
    End Sub

    <Fact>
    Public Sub SpaceAndKebabCaseSplitOnlyLowerThenUpper()
        Assert.Equal("foo bar", ToSpaceCase("fooBar"))
        ' A digit before a capital causes no split, and text that is already spaced stays
        ' unchanged.
        Assert.Equal("ab2Cd HTTP", ToSpaceCase("ab2Cd HTTP"))
        Assert.Equal("foo-bar-baz", ToKebabCase("FooBarBaz"))
    End Sub

    ' The examples in the function's comment.
    <Theory>
    <InlineData("NowIsYourChance", "Now Is Your Chance")>
    <InlineData("NowIsYOURChance", "Now Is YOUR Chance")>
    Public Sub CamelCaseToSpaceCaseKeepsAcronyms(s As String, expected As String)
        Assert.Equal(expected, CamelCaseToSpaceCase(s))
    End Sub

    <Fact>
    Public Sub CharacterFiltersKeepAsciiOnly()
        ' Non-ASCII letters such as ë are dropped rather than transliterated, and False drops
        ' spaces as well.
        Assert.Equal("Zo 12b", ToLettersAndNumbers("Zoë 12-b!"))
        Assert.Equal("Zo12b", ToLettersAndNumbers("Zoë 12-b!", False))
        Assert.Equal("Zob", ToLetters("Zoë 12-b!", False))
        Assert.Equal("0298765432", ToDigitsOnly("(02) 9876-5432"))
    End Sub

    <Fact>
    Public Sub TextToRtfTrimsAndBreaksOnlyOnCrLf()
        Dim rtf = TextToRtf(" a" & vbCrLf & "b" & vbLf & "c ")
        Assert.StartsWith("{\rtf1\ansi", rtf)
        ' Outer spaces are trimmed. Only CRLF gets a \par before it, a lone LF passes through
        ' unchanged, and the text ends with \par.
        Assert.EndsWith("\fs16 a\par" & vbCrLf & "b" & vbLf & "c\par\n}", rtf)
        Assert.EndsWith("\fs16 \par\n}", TextToRtf(Nothing))
        ' Backslashes and braces are escaped with a backslash.
        Assert.EndsWith("\fs16 C:\\a\{b\}\par\n}", TextToRtf("C:\a{b}"))
    End Sub

End Class
