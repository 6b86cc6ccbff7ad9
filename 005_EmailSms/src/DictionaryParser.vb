Imports System.Data.SqlClient
Imports DAL

''' <summary>
''' Rewrites the short text of an exam field through a dictionary: each item of the text that is a
''' heading's short code becomes the heading (table DictionaryHeadings of table Dictionaries).
''' </summary>
Public Class DictionaryParser

    ''' <summary>
    ''' Guid.Empty when no dictionary has this name.
    ''' </summary>
    Public Function GetDictionaryId(name As String) As Guid
        Dim cmd As New SqlCommand("SELECT DictionaryID FROM Dictionaries WHERE Name = @Name")
        cmd.Parameters.AddWithValue("@Name", If(name, ""))
        Return Clean.CleanGuid(DatabaseUtils.ExecuteScalar(cmd))
    End Function

    ''' <summary>
    ''' Items are separated by ";" or ","; an item that is no short code of the dictionary stays as
    ''' written. For example "lbp; Headache" with LBP = "Low back pain" gives "Low back pain; Headache".
    ''' </summary>
    Public Function ParseShortString(text As String, dictionaryId As Guid) As String
        If String.IsNullOrWhiteSpace(text) Then Return text
        Dim cmd As New SqlCommand("SELECT ShortCode, DictionaryHeading FROM DictionaryHeadings WHERE DictionaryID = @DictionaryID")
        cmd.Parameters.AddWithValue("@DictionaryID", dictionaryId)
        Dim headings = DatabaseUtils.GetDataTable(cmd).Rows.Cast(Of DataRow).
            GroupBy(Function(r) Clean.CleanString(r("ShortCode")).Trim(), StringComparer.OrdinalIgnoreCase).
            ToDictionary(Function(g) g.Key, Function(g) Clean.CleanString(g.First()("DictionaryHeading")), StringComparer.OrdinalIgnoreCase)
        Dim items = text.Split({";"c, ","c}).Select(Function(i) i.Trim()).Where(Function(i) i <> "")
        Return String.Join("; ", items.Select(Function(i) If(headings.ContainsKey(i), headings(i), i)))
    End Function

End Class
