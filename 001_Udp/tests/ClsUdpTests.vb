Imports System.Collections.Concurrent
Imports System.Net
Imports System.Threading

''' <summary>
''' Presence and commands through the database stand-in, with a second instance in another process
''' (the Peer program). Only loopback: the tests stop before registering any other address.
''' </summary>
<Collection("Udp")>
Public Class ClsUdpTests

    ''' <summary>
    ''' Also leaves xunit's synchronization context: the receiving BackgroundWorker never
    ''' completes, and xunit would wait for it at the end of the test.
    ''' </summary>
    Private Shared Sub RequireLoopbackOnly()
        SynchronizationContext.SetSynchronizationContext(Nothing)
        Dim addresses = Dns.GetHostAddresses(Dns.GetHostName()).Where(Function(a) a.AddressFamily = Sockets.AddressFamily.InterNetwork)
        If addresses.Any(Function(a) Not IPAddress.IsLoopback(a)) Then
            Throw New InvalidOperationException($"This host name resolves to {String.Join(", ", addresses)}: run the tests in their own network namespace (run-tests.sh) so that only 127.0.0.1 is registered.")
        End If
    End Sub

    Private Shared Function Rows(where As String) As DataTable
        Return DAL.DatabaseUtils.GetDataTable($"SELECT * FROM IPAddresses WHERE {where}")
    End Function

    <Fact>
    Public Sub SharedInstanceRegistersItselfAndCloseRemovesIt()
        RequireLoopbackOnly()
        Dim mine = clsUDP.SharedUdp
        Assert.True(DAL.DatabaseUtils.TableExists("IPAddresses"))
        Assert.True(DAL.DatabaseUtils.DbColumnExists("IPAddresses", "pid"))
        DAL.DatabaseUtils.ExecuteNonQuery($"INSERT INTO IPAddresses (InstanceID, IPAddress, Port, InstanceName, LastConnected, pid) VALUES ('{Guid.NewGuid()}', '127.0.0.1', 1, 'old', '2000-01-01', -1)")
        Using peer As New PeerProcess()
            ' The peer's start removed the stale entry and registered the peer on another port.
            Assert.Equal(0, Rows("pid = -1").Rows.Count)
            Dim row = Rows($"pid = {peer.Pid}").Rows.Cast(Of DataRow).Single()
            Dim myRow = Rows($"pid = {Process.GetCurrentProcess().Id}").Rows.Cast(Of DataRow).Single()
            Assert.Equal("127.0.0.1", row("IPAddress"))
            Assert.InRange(CInt(row("Port")), 51000, 51050)
            Assert.NotEqual(myRow("Port"), row("Port"))
            Assert.False(String.IsNullOrEmpty(CStr(row("InstanceName"))))
            peer.Close()
            Assert.Equal(0, Rows($"pid = {peer.Pid}").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub CommandsReachAnotherProcessOnceWithin500Ms()
        RequireLoopbackOnly()
        Using peer As New PeerProcess()
            Dim id = Guid.NewGuid()
            Dim cmd As New UDPCommandObject(UDPCommand.ObjectChanged, id, New NameValueCollection From {{"Collection", "Patient, Parent"}})
            clsUDP.SharedUdp.Send(cmd.Command, cmd.GUID, cmd.Parameters)
            Assert.Equal($"CMD {cmd}", peer.NextLine())
            clsUDP.SharedUdp.Send(cmd.Command, cmd.GUID, cmd.Parameters)
            Thread.Sleep(700)
            clsUDP.SharedUdp.Send(cmd.Command, cmd.GUID, cmd.Parameters)
            Assert.Equal($"CMD {cmd}", peer.NextLine())
            Assert.Null(peer.NextLine(1000))
            clsUDP.SharedUdp.Send(UDPCommand.Shutdown, id)
            Assert.Equal("SHUTDOWN", peer.NextLine())
        End Using
    End Sub

    ''' <summary>
    ''' Three copies of each command at once, as an instance registered under three addresses gets them; again after
    ''' the ignore timeout, while the old entries are being removed. Each command is delivered once a round.
    ''' </summary>
    <Fact>
    Public Sub CopiesArrivingTogetherAreDeliveredOnce()
        RequireLoopbackOnly()
        Using peer As New PeerProcess(), client As New Sockets.UdpClient()
            Dim port = CInt(Rows($"pid = {peer.Pid}").Rows(0)("Port"))
            Dim cmds = Enumerable.Range(0, 100).Select(Function(i) New UDPCommandObject(UDPCommand.Patients, Guid.NewGuid()).ToString()).ToList()
            For round = 1 To 2
                For Each bytes In cmds.Select(Function(c) Text.Encoding.ASCII.GetBytes(c))
                    For copy = 1 To 3
                        client.Send(bytes, bytes.Length, "127.0.0.1", port)
                    Next
                    Thread.Sleep(1)
                Next
                Thread.Sleep(700)
            Next
            Dim received As New List(Of String)
            Do
                received.Add(peer.NextLine(1000))
            Loop While received.Last() IsNot Nothing
            Assert.Equal(cmds.Concat(cmds).Select(Function(c) $"CMD {c}").OrderBy(Function(l) l), received.Where(Function(l) l IsNot Nothing).OrderBy(Function(l) l))
        End Using
    End Sub

    ''' <summary>
    ''' The Peer program in its own process, registered before this process sends anything.
    ''' </summary>
    Private Class PeerProcess
        Implements IDisposable

        Private ReadOnly _process As Process
        Private ReadOnly _lines As New BlockingCollection(Of String)
        Public ReadOnly Pid As Integer

        Public Sub New()
            Dim exe = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Peer.exe")
            _process = Process.Start(New ProcessStartInfo("mono", $"""{exe}""") With {
                .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True})
            AddHandler _process.OutputDataReceived, Sub(s, e) If e.Data IsNot Nothing Then _lines.Add(e.Data)
            _process.BeginOutputReadLine()
            Dim ready = NextLine(30000)
            Assert.StartsWith("READY", ready)
            Pid = CInt(ready.Split(" "c)(1))
        End Sub

        Public Function NextLine(Optional timeoutMs As Integer = 5000) As String
            Dim line As String = Nothing
            _lines.TryTake(line, timeoutMs)
            Return line
        End Function

        Public Sub Close()
            If _process.HasExited Then Return
            _process.StandardInput.Close()
            _process.WaitForExit(15000)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
            If Not _process.HasExited Then _process.Kill()
        End Sub
    End Class

End Class
