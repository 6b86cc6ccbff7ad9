''' <summary>
''' Stores and fetches T values keyed by an id list or by any key object; fetches take an age limit,
''' and Reset clears the cache.
''' </summary>
Public Interface ICache(Of T)
  Sub SetObject(ids As List(Of String), value As T)
  Sub SetObject(key As Object, value As T)
  Function GetObject(ids As List(Of String), maxAgeSec As Integer) As Cache(Of T).ResponseObject
  Function GetObject(key As Object, maxAgeSec As Integer, Optional newFromKey As Boolean = True) As Cache(Of T).ResponseObject
  Sub Reset()
End Interface
