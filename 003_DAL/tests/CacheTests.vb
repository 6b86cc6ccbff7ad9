''' <summary>
''' Checks Cache using in-memory values only. Age is judged on each call, not when a value is
''' stored: one entry can be stale under a 1-second limit and fresh under a 10-second one, and Reset
''' empties the cache. List keys match by content and order. For a class value type, a miss passes
''' the key to the type's constructor, stores the result and lets constructor exceptions reach the
''' caller; passing False, or using a list key, skips that step and yields Nothing.
''' </summary>
Public Class CacheTests

    Public Class Probe
        Public ReadOnly Key As Object
        Public Sub New(key As Object)
            If key.Equals("bad") Then Throw New ArgumentException("bad key")
            Me.Key = key
        End Sub
    End Class

    <Fact>
    Public Sub ValuesExpireAfterMaxAge()
        Dim c As New DAL.Cache(Of Object)
        Assert.False(c.GetObject("k", 10).InCache)
        c.SetObject("k", 42)
        Dim r = c.GetObject("k", 1)
        Assert.True(r.InCache)
        Assert.Equal(42, r.Value)
        Threading.Thread.Sleep(1100)
        Assert.False(c.GetObject("k", 1).InCache)
        Assert.True(c.GetObject("k", 10).InCache)
        c.Reset()
        Assert.False(c.GetObject("k", 10).InCache)
    End Sub

    <Fact>
    Public Sub ListKeysMatchByContent()
        Dim c As New DAL.Cache(Of Object)
        c.SetObject(New List(Of String) From {"a", "b"}, "v")
        Assert.Equal("v", c.GetObject(New List(Of String) From {"a", "b"}, 10).Value)
        Assert.False(c.GetObject(New List(Of String) From {"b", "a"}, 10).InCache)
    End Sub

    <Fact>
    Public Sub ModelMissBuildsFromKeyAndStoresIt()
        Dim c As New DAL.Cache(Of Probe)
        Dim r = c.GetObject(5, 10)
        Assert.False(r.InCache)
        Assert.Equal(5, r.Value.Key)
        Assert.Same(r.Value, c.GetObject(5, 10).Value)
        Assert.Null(c.GetObject(6, 10, False).Value)
        Assert.Null(c.GetObject(New List(Of String) From {"7"}, 10).Value)
        Assert.Equal("bad key", Assert.Throws(Of ArgumentException)(Function() c.GetObject("bad", 10)).Message)
    End Sub

End Class
