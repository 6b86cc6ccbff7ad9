' Helpers for joining, trimming, case conversion, character filtering and RTF wrapping. Most take
' an Object and first pass it through Clean.CleanString with an empty default, then work on the
' text. The filters each delete every character outside an allowed set, using negated-class
' regexes built once in shared fields.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

Public Module StringProcessing
  Private ReadOnly rxLettersAndNumbers As New Regex("[^A-Za-z0-9]")
  Private ReadOnly rxLettersAndNumbersAndSpace As New Regex("[^A-Za-z0-9 ]")
  Private ReadOnly rxLetters As New Regex("[^A-Za-z]")
  Private ReadOnly rxLettersAndSpace As New Regex("[^A-Za-z ]")
  Private ReadOnly rxDigits As New Regex("[^0-9]")

  Public Function MyAppend(s1 As Object, s2 As Object, Optional separator As String = "; ", Optional maxLen As Integer = 99999) As String
    s1 = Clean.CleanString(s1, "")
    s2 = Clean.CleanString(s2, "")
    ' When one side is empty the other is returned as is, with no separator and no length limit.
    If s1 = "" Then Return s2
    If s2 = "" Then Return s1
    ' Over maxLen the start is cut and "..." prefixed, keeping the newest text: maxLen 10 on "abc;
    ' defghijk" (13 chars) gives "...efghijk".
    Return MyTrim($"{s1}{separator}{s2}", maxLen, True, True)
  End Function

  Public Function MyTrim(s As Object, Optional maxLen As Integer = 99999,
                         Optional fromEnd As Boolean = False, Optional withEllipsis As Boolean = False) As String
    s = Clean.CleanString(s, "")
    If s.length <= maxLen Then Return s
    If fromEnd Then
      If withEllipsis Then
        ' Keeps maxLen - 3 characters so the result with "..." is exactly maxLen long; expects
        ' maxLen of at least 3.
        Return $"...{s.Substring(s.Length - maxLen + 3)}"
      Else
        Return s.Substring(s.Length - maxLen)
      End If
    Else
      If withEllipsis Then
        Return $"{s.Substring(0, maxLen - 3)}..."
      Else
        Return s.Substring(0, maxLen)
      End If
    End If

  End Function

  Public Function PluralizeAsRequired(i As Integer, s As String) As String
    ' Adds "s" for every count but 1, including 0 and negatives.
    Return $"{i} {s}{If(i = 1, "", "s")}"
  End Function

  Public Function Capitalize(s As String) As String
    If s Is Nothing Then Return s
    Dim cultureInfo As CultureInfo = Thread.CurrentThread.CurrentCulture
    Dim textInfo As TextInfo = cultureInfo.TextInfo
    ' Uses the current thread's culture; TextInfo.ToTitleCase leaves words that are all capitals
    ' unchanged.
    Return textInfo.ToTitleCase(s)
  End Function

  Public Function AddSpacesToPascalCase(text As String, Optional preserveAcronyms As Boolean = False) As String
    If String.IsNullOrWhiteSpace(text) Then Return String.Empty
    Dim newText As New StringBuilder(text.Length * 2)
    newText.Append(text(0))
    For i As Integer = 1 To text.Length - 1
      If Char.IsUpper(text(i)) Then
        ' A space goes before a capital that follows a non-space, non-capital character; with
        ' preserveAcronyms, also before the last capital of a run when a non-capital follows, so
        ' "HTMLPage" becomes "HTML Page" instead of staying joined.
        If (text(i - 1) <> " "c AndAlso Not Char.IsUpper(text(i - 1))) OrElse
           (preserveAcronyms AndAlso Char.IsUpper(text(i - 1)) AndAlso
            i < text.Length - 1 AndAlso Not Char.IsUpper(text(i + 1))) Then _
            newText.Append(" "c)
      End If
      newText.Append(text(i))
    Next
    Return newText.ToString()
  End Function

  Public Function ToSpaceCase(str As String) As String
    ' Only a lowercase-then-capital pair splits, so "myHTTPValue" gives "my hTTPValue".
    Return Regex.Replace(str, "[a-z][A-Z]", Function(m) m.Value(0) & " " & Char.ToLower(m.Value(1)))
  End Function

  Public Function ToKebabCase(str As String) As String
    ' Example: "backColorRed" gives "back-color-red"; the final ToLower also lowers any capitals
    ' that were not split.
    Return Regex.Replace(str, "[a-z][A-Z]", Function(m) m.Value(0) & "-" & Char.ToLower(m.Value(1))).ToLower()
  End Function

  Public Function CamelCaseToSpaceCase(s As String) As String
    ' Examples: splitCamelCase("NowIsYourChance") gives Now Is Your Chance,
    '   splitCamelCase("NowIsYOURChance") gives Now Is YOUR Chance,
    ' splitCamelCase("NOWIsYOURChance") gives NOW Is YOUR Chance
    Return Regex.Replace(s, "(\B[A-Z]+?(?=[A-Z][^A-Z])|\B[A-Z]+?(?=[^A-Z]))", " $1")
  End Function

  Public Function IdsToString(ids As List(Of Guid)) As String
    ' An empty list gives an empty string.
    Return String.Join(", ", ids.Select(Function(id) $"{id}"))
  End Function

  Public Function ToLettersAndNumbers(s As Object, Optional allowSpaces As Boolean = True) As String
    Dim rx = If(allowSpaces, rxLettersAndNumbersAndSpace, rxLettersAndNumbers)
    Return rx.Replace(Clean.CleanString(s, ""), "")
  End Function

  Public Function ToLetters(s As Object, Optional allowSpaces As Boolean = True) As String
    Dim rx = If(allowSpaces, rxLettersAndSpace, rxLetters)
    Return rx.Replace(Clean.CleanString(s, ""), "")
  End Function

  Public Function ToDigitsOnly(s As Object) As String
    Dim s1 = Clean.CleanString(s, "")
    Return rxDigits.Replace(s1, "")
  End Function

  Public Function TextToRtf(s As String) As String
    Dim s1 = If(s Is Nothing, "", s)
    Dim nl = $"\par{vbCrLf}"
    ' Only CRLF pairs become paragraph breaks; a lone LF stays as is. Backslashes and braces are
    ' RTF's own, so they are escaped first.
    Dim s2 = s1.Trim.Replace("\", "\\").Replace("{", "\{").Replace("}", "\}").Replace(vbCrLf, nl)
    ' RTF \fs counts half-points, so \fs16 sets 8-point text; the closing \par ends the last
    ' paragraph.
    Return "{\rtf1\ansi\deff0{\fonttbl{\f0\fnil\fcharset0 Microsoft Sans Serif;}}" _
    & "\n\viewkind4\uc1\pard\lang1033\f0\fs16 " _
    & s2 _
    & "\par" _
    & "\n}"
  End Function

End Module
