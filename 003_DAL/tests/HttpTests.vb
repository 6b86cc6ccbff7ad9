Imports System.Net
Imports System.Threading.Tasks

Public Class HttpTests
    Implements IDisposable

    ''' <summary>
    ''' The JSON shape the local server sends and echoes back.
    ''' </summary>
    Public Class Item
        Public Property Name As String
        Public Property N As Integer
    End Class

    Private ReadOnly _listener As New HttpListener()
    Private ReadOnly _url As String
    ''' <summary>
    ''' One entry per request as method, path and body, filled by the server thread and read by the
    ''' tests to see what was sent.
    ''' </summary>
    Private ReadOnly _requests As New List(Of String)

    Public Sub New()
        ' Binding to port 0 lets the OS pick a free port. The probe is then released so the
        ' HttpListener can take the port, giving each test instance its own server.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        _url = $"http://127.0.0.1:{CType(probe.LocalEndpoint, IPEndPoint).Port}/"
        probe.Stop()
        _listener.Prefixes.Add(_url)
        _listener.Start()
        ' The server loop runs on a pool thread for the life of the instance.
        Task.Run(AddressOf Serve)
    End Sub

    ' Answers /item, /items and /echo (the posted body); anything else is 404.
    Private Sub Serve()
        While _listener.IsListening
            Dim ctx As HttpListenerContext
            ' GetContext throws once Dispose closes the listener, which ends the loop.
            Try
                ctx = _listener.GetContext()
            Catch
                Return
            End Try
            Dim body = New StreamReader(ctx.Request.InputStream).ReadToEnd()
            ' Locked because the server thread adds entries while a test thread may read the list.
            SyncLock _requests
                _requests.Add($"{ctx.Request.HttpMethod} {ctx.Request.Url.AbsolutePath} {body}")
            End SyncLock
            Dim reply = "missing"
            Select Case ctx.Request.Url.AbsolutePath
                Case "/item" : reply = "{""Name"":""a"",""N"":1}"
                Case "/items" : reply = "[{""Name"":""a"",""N"":1},{""Name"":""b"",""N"":2}]"
                Case "/echo" : reply = body
                Case Else : ctx.Response.StatusCode = 404
            End Select
            ' A 404 still carries the body missing, which the Delete test expects as the exception
            ' message.
            Dim bytes = Text.Encoding.UTF8.GetBytes(reply)
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the listener stops the server loop.
        _listener.Close()
    End Sub

    <Fact>
    Public Sub GetAndGetListReadJson()
        Dim one = DAL.Http.Get(Of Item)(_url & "item")
        Assert.Equal(("a", 1), (one.Name, one.N))
        Assert.Equal({"a", "b"}, DAL.Http.GetList(Of Item)(_url & "items").Select(Function(i) i.Name))
    End Sub

    <Fact>
    Public Sub PostToObjectSendsJsonAndReadsTheReply()
        ' A non-ASCII name checks that the body goes out and comes back as UTF-8. The recorded
        ' body shows compact JSON with properties in declaration order.
        Dim back = DAL.Http.PostToObject(Of Item)(_url & "echo", New Item With {.Name = "é", .N = 5})
        Assert.Equal(("é", 5), (back.Name, back.N))
        Assert.Equal({"POST /echo {""Name"":""é"",""N"":5}"}, _requests)
    End Sub

    <Fact>
    Public Sub DeleteSendsDeleteAndFailingStatusesThrow()
        DAL.Http.Delete(_url & "item")
        Assert.Equal({"DELETE /item "}, _requests)
        ' A failing status makes Delete throw an Exception carrying the reply body, while Get
        ' raises WebException.
        Assert.Equal("missing", Assert.Throws(Of Exception)(Sub() DAL.Http.Delete(_url & "gone")).Message)
        Assert.Throws(Of WebException)(Function() DAL.Http.Get(Of Item)(_url & "gone"))
    End Sub

End Class
