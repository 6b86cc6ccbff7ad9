' Compares objects property by property through reflection. UpdateObject copies each readable and
' writable property from source onto dest where the values differ, and GetChangedFields returns
' the names of the readable properties that differ. Both rely on FieldsDiffer, which treats
' Nothing and list values as empty and compares byte arrays element by element.
Imports System.Reflection

Namespace Models
Public Module ObjectChanges
    Public Sub UpdateObject(Of T)(ByVal source As T, ByVal dest As T)
        ' Properties come from the runtime type of source, so dest must expose the same
        ' properties.
        For Each pInfo In source.GetType.GetProperties
            If pInfo.CanRead AndAlso pInfo.CanWrite Then
                Dim SourceValue = pInfo.GetValue(source)
                Dim DestValue = pInfo.GetValue(dest)
                If FieldsDiffer(SourceValue, DestValue) Then pInfo.SetValue(dest, SourceValue)
            End If
        Next
    End Sub

    Public Function GetChangedFields(Of T)(ByVal orig As Object,
                                           ByVal other As T) As List(Of String)
        Dim result As New List(Of String)
        ' When other is Nothing, orig's properties are used and every other value is Nothing, so
        ' the result names each property whose orig value is neither Nothing nor a list.
        For Each pInfo In If(other Is Nothing, orig, other).GetType.GetProperties
            If pInfo.CanRead Then
                Dim otherValue = If(other Is Nothing, Nothing, CallByName(other, pInfo.Name, CallType.Get))
                Dim origValue = pInfo.GetValue(orig, Nothing)
                If FieldsDiffer(otherValue, origValue) Then result.Add(pInfo.Name)
            End If
        Next
        Return result
    End Function

    Private Function FieldsDiffer(ByVal origValue As Object,
                                  ByVal currValue As Object) As Boolean
        ' Any type whose name contains "List" counts as empty, so two list values never count as
        ' different.
        Dim oNull = origValue Is Nothing OrElse IsList(origValue)
        Dim bNull = currValue Is Nothing OrElse IsList(currValue)
        If oNull Then Return Not bNull 'differ if the current value is not null
        If bNull Then Return True 'differ since the original value is not null

        Select Case origValue.GetType.Name
            Case "Byte[]" : Return BytesDiffer(CType(origValue, Byte()), CType(currValue, Byte()))
            ' On Object operands this <> is late-bound, comparing values rather than references.
            Case Else : Return origValue <> currValue
        End Select
    End Function

    Private Function BytesDiffer(ByVal b1 As Byte(), ByVal b2 As Byte()) As Boolean
        ' True unless both arrays have the same length and the same bytes in the same order.
        Return Not b1.SequenceEqual(b2)
    End Function

    Private Function IsList(ByVal currentValue As Object) As Boolean
        Return currentValue.GetType.Name.Contains("List")
    End Function
End Module
End Namespace
