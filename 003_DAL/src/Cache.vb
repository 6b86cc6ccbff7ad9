Imports System.Reflection

''' <summary>
''' Values kept in memory with the time they were stored. A value younger than maxAgeSec is served
''' from here; a model cache that misses builds T from the key through T's one-argument constructor.
''' </summary>
Public Class Cache(Of T)
    Implements ICache(Of T)

    Public Class ResponseObject
        Public InCache As Boolean
        Public Value As T
    End Class

    ''' <summary>
    ''' Keyed by the caller's object, such as a boxed Guid or the comma-joined list text; each entry
    ''' holds the time it was stored and the value.
    ''' </summary>
    Private ReadOnly _items As New Dictionary(Of Object, KeyValuePair(Of Date, T))

    Private Shared Function ListKey(ids As List(Of String)) As String
        Return String.Join(",", ids)
    End Function

    Public Sub SetObject(ids As List(Of String), value As T) Implements ICache(Of T).SetObject
        SetObject(ListKey(ids), value)
    End Sub

    Public Sub SetObject(key As Object, value As T) Implements ICache(Of T).SetObject
        SyncLock _items
            _items(key) = New KeyValuePair(Of Date, T)(Now, value)
        End SyncLock
    End Sub

    Public Function GetObject(ids As List(Of String), maxAgeSec As Integer) As ResponseObject Implements ICache(Of T).GetObject
        ' List keys are joined with commas, so ids a and b become the key a,b. The list overload
        ' never builds a value on a miss.
        Return GetObject(ListKey(ids), maxAgeSec, False)
    End Function

    Public Function GetObject(key As Object, maxAgeSec As Integer, Optional newFromKey As Boolean = True) As ResponseObject Implements ICache(Of T).GetObject
        Dim entry As KeyValuePair(Of Date, T)
        SyncLock _items
            ' An entry is fresh if it was stored less than maxAgeSec seconds ago. Stored at
            ' 10:00:00 with maxAgeSec 10, it is served until just before 10:00:10; with 0 it is
            ' never served.
            If _items.TryGetValue(key, entry) AndAlso entry.Key.AddSeconds(maxAgeSec) > Now Then
                Return New ResponseObject With {.InCache = True, .Value = entry.Value}
            End If
        End SyncLock
        ' The lock is already released, so two callers missing the same key can each build a
        ' value, and the later SetObject is kept. The lookup takes the first public constructor
        ' with exactly one parameter, which for the models is New(drOrId As Object).
        Dim ctor = GetType(T).GetConstructors().FirstOrDefault(Function(c) c.GetParameters().Length = 1)
        If Not newFromKey OrElse ctor Is Nothing Then Return New ResponseObject With {.InCache = False}
        Dim value As T
        Try
            value = DirectCast(ctor.Invoke(New Object() {key}), T)
        Catch ex As TargetInvocationException
            ' Passes on the constructor's own exception instead of the reflection wrapper.
            Throw ex.InnerException
        End Try
        SetObject(key, value)
        Return New ResponseObject With {.InCache = False, .Value = value}
    End Function

    Public Sub Reset() Implements ICache(Of T).Reset
        SyncLock _items
            _items.Clear()
        End SyncLock
    End Sub

End Class
