Imports System.Net.Mail
Imports System.Text.RegularExpressions

''' <summary>
''' Turns database and user values into plain .NET values. Nothing, DBNull and input that cannot be
''' read give the default.
''' </summary>
Public Module Clean

    Private Function IsEmpty(o As Object) As Boolean
        Return o Is Nothing OrElse TypeOf o Is DBNull
    End Function

    Public Function CleanString(o As Object, Optional defaultValue As String = "") As String
        If IsEmpty(o) Then Return defaultValue
        Return o.ToString()
    End Function

    Public Function CleanGuid(o As Object) As Guid
        If IsEmpty(o) Then Return Guid.Empty
        If TypeOf o Is Guid Then Return DirectCast(o, Guid)
        Dim g As Guid
        ' A failed parse leaves g as Guid.Empty, so unreadable text gives the same result as an
        ' empty value.
        Guid.TryParse(o.ToString(), g)
        Return g
    End Function

    ''' <summary>
    ''' A date before minDate becomes minDate, one after maxDate becomes maxDate; minDate is also
    ''' the default.
    ''' </summary>
    Public Function CleanDate(o As Object, minDate As Date, Optional maxDate As Date = #12/31/9999 11:59:59 PM#) As Date
        If IsEmpty(o) Then Return minDate
        Dim d As Date
        If TypeOf o Is Date Then
            d = DirectCast(o, Date)
        ElseIf Not Date.TryParse(o.ToString(), d) Then
            Return minDate
        End If
        If d < minDate Then Return minDate
        If d > maxDate Then Return maxDate
        Return d
    End Function

    Public Function CleanNumber(o As Object, Optional defaultValue As Decimal = 0) As Decimal
        If IsEmpty(o) Then Return defaultValue
        Dim d As Decimal
        ' Checked first because a Boolean's text, True or False, would not parse as a number.
        If TypeOf o Is Boolean Then Return If(CBool(o), 1, 0)
        ' NumberStyles.Any allows currency symbols, group separators and parentheses, so under an
        ' en-US culture "$1,234.50" gives 1234.50 and "(5)" gives -5.
        If Decimal.TryParse(Convert.ToString(o, Globalization.CultureInfo.CurrentCulture), Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, d) Then Return d
        Return defaultValue
    End Function

    Public Function CleanNumberInteger(o As Object, Optional defaultValue As Integer = 0) As Integer
        If IsEmpty(o) Then Return defaultValue
        ' Decimal.MinValue marks a failed parse, since no Integer can equal it. Values outside the
        ' Integer range also fall back to the default.
        Dim d = CleanNumber(o, Decimal.MinValue)
        If d = Decimal.MinValue OrElse d > Integer.MaxValue OrElse d < Integer.MinValue Then Return defaultValue
        ' Truncates toward zero: 3.9 gives 3 and -3.9 gives -3.
        Return CInt(Math.Truncate(d))
    End Function

    Public Function CleanBoolean(o As Object, defaultValue As Boolean) As Boolean
        If IsEmpty(o) Then Return defaultValue
        If TypeOf o Is Boolean Then Return CBool(o)
        Dim s = o.ToString().Trim()
        Dim b As Boolean
        ' Text such as true or FALSE is read first. Otherwise any number counts, so 0 gives False,
        ' 2 gives True and abc gives the default.
        If Boolean.TryParse(s, b) Then Return b
        Dim n As Decimal
        If Decimal.TryParse(s, n) Then Return n <> 0
        Return defaultValue
    End Function

    ''' <summary>
    ''' Drops the characters that XML 1.0 cannot hold, so the value survives a DataSet XML snapshot.
    ''' </summary>
    Public Function CleanForXml(s As String) As String
        If s Is Nothing Then Return Nothing
        Return New String(s.Where(Function(c) XmlConvertIsValid(c)).ToArray())
    End Function

    Private Function XmlConvertIsValid(c As Char) As Boolean
        ' IsXmlChar rejects each surrogate half on its own, so halves are kept explicitly to let
        ' characters outside the basic plane, which are stored as pairs, pass through.
        Return Xml.XmlConvert.IsXmlChar(c) OrElse Char.IsSurrogate(c)
    End Function

    Public Function TrimString(s As String, maxLength As Integer) As String
        If s Is Nothing OrElse s.Length <= maxLength Then Return s
        Return s.Substring(0, maxLength)
    End Function

    Public Function TrimStringWithEllipsis(s As String, maxLength As Integer) As String
        If s Is Nothing OrElse s.Length <= maxLength Then Return s
        ' Three characters are kept for the dots, so abcdefgh with maxLength 6 becomes abc...
        Return s.Substring(0, Math.Max(0, maxLength - 3)) & "..."
    End Function

    Public Function IsValidEmail(s As String) As Boolean
        If String.IsNullOrWhiteSpace(s) Then Return False
        If Not Regex.IsMatch(s, "^[^@\s]+@[^@\s]+\.[^@\s]+$") Then Return False
        Try
            Return New MailAddress(s).Address = s
        Catch
            Return False
        End Try
    End Function

End Module
