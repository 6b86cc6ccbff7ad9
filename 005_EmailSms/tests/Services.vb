Imports System.Collections.Concurrent
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Udp

''' <summary>
''' Started once for all tests (in a network namespace with only loopback, as run-tests.sh runs them, since Udp sends
''' to every address registered): a fresh database of their own from Schema.sql, so that no other test assembly shares
''' its settings row or IPAddresses; an SMTP server writing a maildir; the SES and Rendavio stand-ins on App.config's
''' ports; another instance, the Peer program, printing the UDP commands it receives.
''' </summary>
Public Class Services
    Implements IDisposable

    Public Shared ReadOnly Dir As String = AppDomain.CurrentDomain.BaseDirectory
    Public Shared ReadOnly Data As String = Path.Combine(Dir, "data"), Maildir As String = Path.Combine(Dir, "maildir")
    Public Shared ReadOnly SesQueue As String = Path.Combine(Dir, "ses-queue.json"), RendavioLog As String = Path.Combine(Dir, "rendavio.log")
    Public Shared ReadOnly PracticeId As Guid = Guid.NewGuid(), SmtpId As Guid = Guid.NewGuid(), ClosedSmtpId As Guid = Guid.NewGuid()
    Public Shared Peer As PeerProcess
    Private ReadOnly _started As New List(Of Process)

    Public Sub New()
        SynchronizationContext.SetSynchronizationContext(Nothing) ' else xunit waits for Udp's never-ending receiver
        Dim addresses = Dns.GetHostAddresses(Dns.GetHostName()).Where(Function(a) a.AddressFamily = AddressFamily.InterNetwork)
        If addresses.Any(Function(a) Not IPAddress.IsLoopback(a)) Then Throw New InvalidOperationException(
            $"This host name resolves to {String.Join(", ", addresses)}: run the tests in their own network namespace (run-tests.sh).")
        CreateDatabase()
        Try
            StartAll()
        Catch
            Dispose()
            Throw
        End Try
    End Sub

    Private Shared Sub CreateDatabase()
        Dim csb As New SqlConnectionStringBuilder(CType(ConfigurationManager.GetSection("applicationSettings/DAL.My.MySettings"), ClientSettingsSection).
            Settings.Get("NormevoConnectionString").Value.ValueXml.InnerText)
        ' Under Mono, DAL's My.Settings reads the program's .config (the Peer's is a copy of App.config), not this assembly's.
        CType(GetType(DatabaseUtils).Assembly.GetType("DAL.My.MySettings").GetProperty("Default").GetValue(Nothing), ApplicationSettingsBase)("NormevoConnectionString") = csb.ConnectionString
        Dim name = csb.InitialCatalog
        csb.InitialCatalog = "Ixmenex"
        Using c As New SqlConnection(csb.ConnectionString)
            c.Open()
            Try
                Call New SqlCommand($"DROP DATABASE [{name}]", c).ExecuteNonQuery()
            Catch ex As SqlException ' none yet
            End Try
            Call New SqlCommand($"CREATE DATABASE [{name}]", c).ExecuteNonQuery()
            c.ChangeDatabase(name)
            For Each batch In Regex.Split(File.ReadAllText(Path.Combine(Dir, "Schema.sql")), "^\s*GO\s*$", RegexOptions.Multiline).Where(Function(b) b.Trim() <> "")
                Call New SqlCommand(batch, c).ExecuteNonQuery()
            Next
        End Using
    End Sub

    Private Sub StartAll()
        For Each d In {"Documents", "Templates", "Images"}
            Directory.CreateDirectory(Path.Combine(Data, d))
        Next
        If Directory.Exists(Maildir) Then Directory.Delete(Maildir, True)
        File.Delete(RendavioLog)
        File.Delete(SesQueue)
        Dim smtpPort = FreePort(), sesPort = New Uri(ConfigurationManager.AppSettings("SesUrlRoot")).Port, rendavioPort = New Uri(ConfigurationManager.AppSettings("RendavioUrl")).Port
        Start("/usr/bin/python3", $"-m aiosmtpd -n -c aiosmtpd.handlers.Mailbox ""{Maildir}"" -l 127.0.0.1:{smtpPort}", smtpPort)
        Start("mono", $"""{Path.Combine(Dir, "SesStandIn.exe")}"" --queue ""{SesQueue}"" --port {sesPort}", sesPort)
        Start("mono", $"""{Path.Combine(Dir, "RendavioStandIn.exe")}"" --key ""es-key=EmailSms Tests"" --log ""{RendavioLog}"" --port {rendavioPort}", rendavioPort)
        Exec("INSERT INTO SmtpServers (SmtpServerID, ServerName, Port, TlsEnabled, Authenticate) VALUES (@p0, '127.0.0.1', @p1, 0, 0), (@p2, '127.0.0.1', @p3, 0, 0)",
             SmtpId, smtpPort, ClosedSmtpId, FreePort())
        Exec("UPDATE SystemSettings SET DataStoragePath = @p0, PracticeID = @p1, SmtpServerID = @p2, SmtpServerTransID = @p2, RendavioApiKey = 'es-key', SMSSignature = 'Ixmenex'",
             Data, PracticeId, SmtpId)
        ' The peer reads the tests' database from a copy of this assembly's config (its own build writes a plain one).
        File.Copy(Path.Combine(Dir, "EmailSms.Tests.dll.config"), Path.Combine(Dir, "Peer.exe.config"), True)
        Peer = New PeerProcess()
        ' This process only sends; its first look-up of the instances comes after the peer registered. Once Udp parses a
        ' received command with System.Web, Mono's test host reads no more appSettings (xunit/xunit#728), which Ses and
        ' Rendavio need: so its own entry is taken out again.
        clsUDP.SharedUdp.ToString()
        Exec("DELETE FROM IPAddresses WHERE pid = @p0", Process.GetCurrentProcess().Id)
    End Sub

    Private Sub Start(exe As String, args As String, port As Integer)
        If Listening(port) Then Throw New InvalidOperationException($"port {port} is in use")
        _started.Add(Process.Start(New ProcessStartInfo(exe, args) With {.UseShellExecute = False}))
        For i = 1 To 150
            If Listening(port) Then Return
            Thread.Sleep(100)
        Next
        Throw New TimeoutException($"{exe} {args} did not start")
    End Sub

    Private Shared Function Listening(port As Integer) As Boolean
        Try
            Using New TcpClient("127.0.0.1", port)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Peer?.Dispose()
        clsUDP.SharedUdp.Close()
        _started.ForEach(Sub(p) p.Kill())
    End Sub

    ''' <summary>
    ''' The Peer program of 001_Udp's tests, reading the tests' database from its copy of App.config.
    ''' </summary>
    Public Class PeerProcess
        Implements IDisposable
        Private ReadOnly _process As Process
        Private ReadOnly _lines As New BlockingCollection(Of String)

        Public Sub New()
            _process = Process.Start(New ProcessStartInfo("mono", $"""{Path.Combine(Dir, "Peer.exe")}""") With {
                .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True})
            AddHandler _process.OutputDataReceived, Sub(s, e) If e.Data IsNot Nothing Then _lines.Add(e.Data)
            _process.BeginOutputReadLine()
            If Not Received("READY", "") Then Throw New TimeoutException("the peer did not start")
        End Sub

        ''' <summary>
        ''' Whether it printed, within 30 s, a received command that starts with the prefix; the lines before are dropped.
        ''' </summary>
        Public Function Received(prefix As String, Optional kind As String = "CMD ") As Boolean
            Dim line As String = Nothing
            While _lines.TryTake(line, 30000)
                If line.StartsWith(kind & prefix) Then Return True
            End While
            Return False
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _process.StandardInput.Close()
            If Not _process.WaitForExit(15000) Then _process.Kill()
        End Sub
    End Class

End Class

<CollectionDefinition("services")>
Public Class ServicesCollection
    Implements ICollectionFixture(Of Services)
End Class

Public Module Db
    Public Sub Exec(sql As String, ParamArray args() As Object)
        Dim cmd As New SqlCommand(sql)
        For i = 0 To args.Length - 1
            cmd.Parameters.AddWithValue($"@p{i}", args(i))
        Next
        DatabaseUtils.ExecuteNonQuery(cmd)
    End Sub

    ''' <summary>
    ''' Changes the cached settings row and saves it, so the code sees the change at once.
    ''' </summary>
    Public Sub Settings(change As Action(Of SystemSettings))
        Dim ss = SystemSettings.GetCachedSystemSettings(10)
        change(ss)
        ss.Save()
    End Sub

    Public Function NewPatient(first As String, last As String, Optional mobile As String = Nothing, Optional email As String = Nothing,
                               Optional parentId As Guid = Nothing) As Patient
        Dim p As New Patient With {.FirstName = first, .LastName = last, .KnownAs = first & "ie", .MobilePhone = mobile, .Email = email, .ParentID = parentId}
        p.Save()
        Return p
    End Function
End Module
