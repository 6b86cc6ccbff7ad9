Imports System.Timers
Imports System.Collections.Concurrent


Public Class clsUDP
#Region "Private variables"
    ''' <summary>
    ''' Shared instance built with receiving enabled; its constructor runs the full start-up
    ''' sequence, so it opens the database entry, binds a port from the 51000 range and starts
    ''' listening when the type is first used.
    ''' </summary>
    Public Shared WithEvents SharedUdp As New clsUDP(True)
    Public Event UDPReceivedCommand(ByVal UDPReceivedCommand As UDPCommandObject)
    Public Event ShutDown()
    ''' <summary>
    ''' Runs the blocking receive loop off the calling thread; cancellation support lets Close ask
    ''' the loop to stop.
    ''' </summary>
    Private WithEvents bwUDPReceive As New System.ComponentModel.BackgroundWorker() With {.WorkerSupportsCancellation = True}
    Private _udpReceiveClient As Net.Sockets.UdpClient
    ''' <summary>
    ''' Port 0 binds the send socket to any free local port, so it never competes with the receive
    ''' ports taken in InitPort.
    ''' </summary>
    Private ReadOnly _udpSendClient As New Net.Sockets.UdpClient(0)
    ''' <summary>
    ''' First port tried by InitPort; up to 51 ports (51000 to 51050) are attempted.
    ''' </summary>
    Private Const StartPort As Integer = 51000
    ''' <summary>
    ''' Written to the InstanceID column of each new row this instance inserts.
    ''' </summary>
    Private ReadOnly _instanceGuid As Guid = Guid.NewGuid
    Private _conSldbConnectionString As String
    Private _myPort As Integer
    Private _myIpAddresses As String()
    Private _udpClosing As Boolean = False
    ''' <summary>
    ''' Starts at the minimum DateTime, so the first GetIpAddresses call always reads the table.
    ''' </summary>
    Private _lastIpRefresh As DateTime = New DateTime()
    Private ReadOnly _refreshIpTableInterval As New TimeSpan(0, 1, 0)
    Private WithEvents _tmrImHere As Timers.Timer
    ''' <summary>
    ''' Presence refresh period; RemoveOld also uses it to compute its cutoff.
    ''' </summary>
    Private _imHereInterval As New TimeSpan(4, 0, 0)
    ''' <summary>
    ''' Substrings searched for in exception messages by ErrorIsNetwork.
    ''' </summary>
    Private _networkErrorMessages As String() =
            {"SQL Server", "Timeout", "SqlException", "transport-level error"}
    Private _cachedIpAddresses As List(Of LocalIpAddress)
    ''' <summary>
    ''' Maps a received command's text to the time it was last seen, for duplicate suppression in
    ''' IgnoreCommand.
    ''' </summary>
    Private ReadOnly _recentCommands As New ConcurrentDictionary(Of String, Date)
    ''' <summary>
    ''' A repeat of the same command text within 500 ms is dropped.
    ''' </summary>
    Private ReadOnly _ignoreTimeout As New TimeSpan(0, 0, 0, 0, 500)
#End Region
    '
#Region "public methods"

    ''' <summary>
    ''' Order matters: the connection string must exist before any table work, and GetMyIpAddresses
    ''' must run before UpdatePresence because the row queries are built from _myIpAddresses. If the
    ''' database or port set-up fails, the constructor returns early, leaving later steps undone.
    ''' </summary>
    Public Sub New(Optional enableReceive As Boolean = True)
        Try
            If Not InitialiseSldb() Then Return
            CreateIpAddressesTableIfNotExist()
            If Not InitPort() Then Return
            If enableReceive Then StartReceive()
            InitTmrImHere()
            GetMyIpAddresses()
            UpdatePresence()
        Catch ex As Exception
            LogExToFile("clsUdp - New", ex, {$"enableReceive: {enableReceive}"})
        End Try
    End Sub

    Private Sub UpdatePresence()
        'remove old UDP addresses which haven't been in touch for > 5 hours and update our own entry
        RemoveOld()
        UpdateMyEntry()
    End Sub

    Private Sub InitTmrImHere()
        _tmrImHere = New Timers.Timer(_imHereInterval.TotalMilliseconds)
        With _tmrImHere
            .AutoReset = True
            .Enabled = True
        End With
    End Sub

    Private Sub _tmrImHere_Elapsed(sender As Object, e As ElapsedEventArgs) Handles _tmrImHere.Elapsed
        UpdatePresence()
    End Sub

    Private Sub RemoveOld()
        ' Example: at 15:00 the cutoff is 15:00 minus 4 h minus 1 h = 10:00, so rows not refreshed
        ' for five hours are deleted.
        Dim monitoringCutoff = Now - _imHereInterval - New TimeSpan(1, 0, 0)

        Using conSldb As New SqlClient.SqlConnection(_conSldbConnectionString)
            conSldb.Open()
            Dim deleteCommand As New SqlClient.SqlCommand("DELETE FROM IPAddresses WHERE LastConnected < @Cutoff", conSldb)
            deleteCommand.Parameters.Add("@Cutoff", SqlDbType.DateTime).Value = monitoringCutoff
            deleteCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Loads only rows for this process id at our addresses. It trims duplicates per address to one
    ''' row, then inserts or timestamps that row and writes all changes back in one Update.
    ''' </summary>
    Private Sub UpdateMyEntry()
        Using conSldb As New SqlClient.SqlConnection(_conSldbConnectionString)
            Dim whereClause As String = CreateIpAddressAndPidWhereClause()
            Dim selectAdapter As New SqlClient.SqlDataAdapter("SELECT * FROM IPAddresses" & whereClause, conSldb)
            Dim selectTable As New DataTable
            selectAdapter.Fill(selectTable)
            ' Creating the builder attaches it to the adapter, which then generates the INSERT,
            ' UPDATE and DELETE commands that Update at the end needs.
            Dim sqlBuilder As New SqlClient.SqlCommandBuilder(selectAdapter)
            'now replace any existing entries for the current ip address with an entry for this instance
            Dim dv As New DataView(selectTable)
            Dim ipaddressFilter As String
            For i = 0 To _myIpAddresses.Length - 1
                'filter out any rows which match our ip address
                ipaddressFilter = $"IPAddress='{_myIpAddresses(i)}'"
                dv.RowFilter = ipaddressFilter
                While dv.Count > 1
                    'if we have any rows for us (there should be only one) then remove all but the last one
                    System.Diagnostics.Debug.Print($"clsUdp.UpdateMyEntry - Removing surplus records (ip={_myIpAddresses(i)})")
                    ' Deleting marks the row deleted, which drops it from the view's current rows,
                    ' so Count falls and the loop ends with one row left.
                    dv.Delete(0)
                End While
                If dv.Count = 0 Then
                    'add a new one
                    Dim newRow As DataRow = selectTable.NewRow
                    ' Example: the first address gets -1 and the second -2; the server's identity
                    ' column supplies the real ID on insert.
                    newRow("ID") = -i - 1 'set arbitrary row id. The value doesn't matter but must be < 0, so we can be sure that we are not inadvertently changing any row id values from the database
                    newRow("InstanceID") = _instanceGuid
                    newRow("IPAddress") = _myIpAddresses(i)
                    newRow("Port") = _myPort
                    newRow("LastConnected") = Now()
                    newRow("InstanceName") = GetInstanceName()
                    newRow("pid") = Process.GetCurrentProcess.Id
                    selectTable.Rows.Add(newRow)
                Else
                    'update last connected date
                    Dim currentRow As DataRowView = dv(0)
                    currentRow("LastConnected") = Now
                End If
            Next
            ' Sends all pending deletes, inserts and updates made through the view back to the
            ' IPAddresses table.
            selectAdapter.Update(selectTable)
        End Using
    End Sub

    ''' <summary>
    ''' Deletes every row for this process id at our addresses, so other instances stop sending to
    ''' us after Close.
    ''' </summary>
    Private Sub RemoveMyEntry()
        If _conSldbConnectionString Is Nothing Then Return
        Using conSldb As New SqlClient.SqlConnection(_conSldbConnectionString)
            Dim whereClause As String = CreateIpAddressAndPidWhereClause()
            Dim selectAdapter As New SqlClient.SqlDataAdapter("SELECT * FROM IPAddresses " & whereClause, conSldb)
            Dim selectTable As New DataTable
            selectAdapter.Fill(selectTable)
            Dim sqlBuilder As New SqlClient.SqlCommandBuilder(selectAdapter)
            Dim dv As New DataView(selectTable)
            While dv.Count > 0
                dv.Delete(0)
            End While
            selectAdapter.Update(selectTable)
        End Using
    End Sub
#End Region
    '
#Region "private methods"

    Private Function InitPort() As Boolean
        Dim success As Boolean = False
        ' Tries StartPort+0 through StartPort+50 and stops at the first port that binds.
        For attempt As Integer = 0 To 50
            _myPort = StartPort + attempt
            Try
                ' Mono marks every socket reusable, which would let two instances share a port.
                _udpReceiveClient = New System.Net.Sockets.UdpClient()
                ' Reuse must be switched off before Bind; otherwise a second instance could bind
                ' the same port and the in-use error that moves the loop on would never occur.
                _udpReceiveClient.Client.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, Net.Sockets.SocketOptionName.ReuseAddress, False)
                _udpReceiveClient.Client.Bind(New Net.IPEndPoint(Net.IPAddress.Any, _myPort))
                success = True
            Catch ex As Exception
                ' The in-use message is the expected result of a taken port, so only other errors
                ' are logged.
                If Not ex.Message.Contains("Only one usage of each socket address") Then LogExToFile("InitPort", ex, {$"port {_myPort}"})
                Continue For
            End Try
            ' Reached only after a successful bind, because the Catch always continues to the next
            ' port.
            Exit For
        Next
        If success Then
            LogInfoToFile("InitPort", $"Listening on port {_myPort}")
        Else
            ' Leaves the receive client Nothing on failure, which makes Close return at once.
            _udpReceiveClient = Nothing
            LogInfoToFile("InitPort", $"Connection failed - no ports available")
        End If
        Return success
    End Function

    Private Sub GetMyIpAddresses()
        Dim hostAddresses As System.Net.IPAddress() = System.Net.Dns.GetHostAddresses(System.Net.Dns.GetHostName())
        ' Keeps IPv4 addresses only and drops any whose text starts with "169".
        _myIpAddresses = hostAddresses.Where(Function(a) a.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork AndAlso Not a.ToString.StartsWith("169")).Select(Function(a) a.ToString).ToArray
    End Sub

    Private Function GetInstanceName() As String
        Dim returnString As String = Process.GetCurrentProcess.ProcessName & " - " & Environment.MachineName()
        ' Trims to 50 characters to fit the nvarchar(50) InstanceName column.
        If returnString.Length > 50 Then
            returnString = returnString.Substring(0, 50)
        End If
        Return returnString
    End Function

    Private Function CreateIpAddressAndPidWhereClause() As String
        Dim sb As New Text.StringBuilder
        For i = 0 To _myIpAddresses.Length - 1
            sb.AppendFormat(" or IPAddress = '{0}'", _myIpAddresses(i))
        Next
        If sb.Length = 0 Then sb.Append(" or 1 = 0") 'no address: no entry of ours
        ' Strips the leading " or " (four characters) so the list starts with the first condition;
        ' the fallback " or 1 = 0" becomes "1 = 0", which matches no rows.
        sb.Remove(0, 4)
        Return String.Format(" where ({0}) AND pid = {1}", sb, Process.GetCurrentProcess.Id)
    End Function

    Private Sub CreateIpAddressesTableIfNotExist()
        Try
            ' Checks the system catalogue for a user table named IPAddresses and yields 1 or 0.
            Dim testString As String = "IF  EXISTS (SELECT Name FROM Sysobjects WHERE Name='IPAddresses' AND XTYPE='U')SELECT 1 ELSE SELECT 0"
            Dim val As Integer = DAL.DatabaseUtils.ExecuteScalarAsInteger(testString)
            If val = 0 Then
                'table doesn't exist - create it
                Dim createString As String = "CREATE TABLE [dbo].[IPAddresses](" _
                                             & "[ID] [int] IDENTITY(1,1) NOT NULL," _
                                             & "	[InstanceID] [uniqueidentifier] NOT NULL," _
                                             & " [IPAddress] [nvarchar](50) NOT NULL," _
                                             & "	[Port] [int] NOT NULL," _
                                             & "	[InstanceName] [nvarchar](50) NOT NULL," _
                                             & "	[LastConnected] [datetime] NOT NULL," _
                                             & " CONSTRAINT [PK_IPAddresses_1] PRIMARY KEY CLUSTERED " _
                                             & "(" _
                                             & "[ID] ASC" _
                                             & ") WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" _
                                             & ") ON [PRIMARY]"
                DAL.DatabaseUtils.ExecuteNonQuery(createString)
            End If
            ' The created table has no pid column, so it is always added here; the check inside
            ' AddColumn makes this a no-op once it exists, and existing rows get pid 0.
            AddColumn("IPAddresses", "pid", "int", "0", False)
        Catch ex As Exception
            LogExToFile("CreateIpAddressesTableIfNotExist", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a single conditional batch that adds the column only when sys.columns does not
    ''' already list it for the table.
    ''' </summary>
    Private Sub AddColumn(ByVal tableName As String, ByVal columnName As String, ByVal sqlType As String, Optional defaultValue As String = "", Optional allowNull As Boolean = False)
        Dim sb As New Text.StringBuilder
        sb.AppendFormat("if not Exists(select * from sys.columns where Name = N'{0}' and Object_ID = Object_ID(N'{1}')) ", columnName, tableName)
        sb.AppendFormat("BEGIN ALTER TABLE {0} ADD {1} {2} ", tableName, columnName, sqlType)
        Dim quoteChar As String = "'"
        ' Numeric defaults go in unquoted and text defaults in single quotes. Example: "0" for pid
        ' gives "ALTER TABLE IPAddresses ADD pid int default 0 not null END".
        If IsNumeric(defaultValue) Then quoteChar = ""
        If defaultValue <> "" Then sb.AppendFormat("default {1}{0}{1} ", defaultValue, quoteChar)
        If Not allowNull Then sb.Append("not null ")
        sb.Append("END")
        DAL.DatabaseUtils.ExecuteNonQuery(sb.ToString)
    End Sub

    ''' <summary>
    ''' Log an Exception to the log file
    ''' </summary>
    ''' <param name="ex">An exception of interest</param>
    Private Sub LogExToFile(subject As String, ex As Exception, Optional extraInfo As String() = Nothing)
        ErrorReporter.ErrorLogger.LogToFile("UDP", subject, ex, extraInfo, False)
    End Sub

    Private Sub LogInfoToFile(subject As String, message As String, Optional extraInfo As String() = Nothing)
        ErrorReporter.ErrorLogger.LogToFile("UDP", subject, message, extraInfo, False)
    End Sub

    Private Function ErrorIsNetwork(ex As Exception) As Boolean
        ' True when the message contains any listed substring, case-sensitively.
        Return _networkErrorMessages.Any(Function(f As String) ex.Message.Contains(f))
    End Function
#End Region

    '
#Region "closing down"
    Public Sub Close()
        If _udpReceiveClient Is Nothing Then Return
        ' Set first so Send and StartReceive stop acting while teardown runs.
        _udpClosing = True
        Try
            ' Closing the socket interrupts the blocking Receive in the worker, which then leaves
            ' its loop on the Interrupted error.
            _udpReceiveClient.Close()
            _udpSendClient.Close()
            DisposeTimer(_tmrImHere)
            If bwUDPReceive.IsBusy Then bwUDPReceive.CancelAsync()
            ' Removes our table rows last, after the timer is gone, so no presence update can
            ' re-insert them.
            RemoveMyEntry()
        Catch ex As Exception
            LogExToFile("Close", ex)
        End Try
    End Sub

    Private Shared Sub DisposeTimer(t As Timers.Timer)
        If t Is Nothing Then Return
        t.Enabled = False
        t.Dispose()
    End Sub

#End Region

    Public Sub Send(ByVal udpSendCommand As UDPCommand, Optional ByVal udpSendId As Guid = Nothing, Optional ByVal udpParameters As Specialized.NameValueCollection = Nothing)
        ' Nothing is sent during shutdown or when database set-up failed, since targets come from
        ' the database.
        If _udpClosing OrElse _conSldbConnectionString Is Nothing Then Return
        Try
            Dim localIpAddresses = GetIpAddresses()
            Dim sendObj As New UDPCommandObject(udpSendCommand, udpSendId, udpParameters)
            ' ASCII encoding turns any non-ASCII character into '?', and the receiver decodes with
            ' ASCII as well.
            Dim bytSend As Byte() = System.Text.Encoding.ASCII.GetBytes(sendObj.ToString()) 'convert the message to bytes

            ' Sends one datagram to every distinct address and port in the table, which includes
            ' this instance's own entries.
            For Each localIp As LocalIpAddress In localIpAddresses
                Dim remoteIp = System.Net.IPAddress.Parse(localIp.IpAddress)
                Dim port = localIp.Port
                Dim endPoint As New Net.IPEndPoint(remoteIp, port)
                _udpSendClient.EnableBroadcast = True
                _udpSendClient.BeginSend(bytSend, bytSend.Length, endPoint, New AsyncCallback(AddressOf SendCallBack), _udpSendClient)
            Next
        Catch ex As Exception
            ' On database or network errors, pooled connections are dropped so the next table read
            ' opens fresh ones.
            If ErrorIsNetwork(ex) Then System.Data.SqlClient.SqlConnection.ClearAllPools()
            LogExToFile("Send", ex)
        End Try
    End Sub

    Private Function GetIpAddresses() As List(Of LocalIpAddress)
        ' Serves the cached list for up to one minute. If the database read throws, _lastIpRefresh
        ' is left unchanged, so the next call tries again.
        If Now() - _lastIpRefresh <= _refreshIpTableInterval Then Return _cachedIpAddresses

        Dim dbIpAddresses = DAL.Models.IpAddress.GetList(Nothing)
        ' Distinct uses LocalIpAddress equality, so several rows sharing an address and port
        ' produce one send.
        _cachedIpAddresses = dbIpAddresses.Select(Function(dbIpAddress) New LocalIpAddress(dbIpAddress)).Distinct.ToList
        _lastIpRefresh = Now()
        Return _cachedIpAddresses
    End Function

    ''' <summary>
    ''' Address and port pair used as a send target, compared by value rather than by reference.
    ''' </summary>
    Private Class LocalIpAddress
        Implements IEquatable(Of LocalIpAddress)

        Public Sub New(dbIpAddress As DAL.Models.IpAddress)
            IpAddress = dbIpAddress.IPAddress
            Port = dbIpAddress.Port
        End Sub

        Public Property IpAddress As String
        Public Property Port As Integer

        Public Overloads Function Equals(other As LocalIpAddress) As Boolean Implements IEquatable(Of LocalIpAddress).Equals
            If ReferenceEquals(other, Nothing) Then
                Return False
            ElseIf ReferenceEquals(Me, other) Then
                Return True
            Else
                Return IpAddress = other.IpAddress AndAlso Port = other.Port
            End If
        End Function

        Public Overrides Function GetHashCode() As Integer
            Dim hashIpAddress As Integer = If(IpAddress Is Nothing, 0, IpAddress.GetHashCode())
            Dim hashPort As Integer = Port.GetHashCode()
            ' XOR of the two hashes; equal pairs always produce equal hashes, as Distinct
            ' requires.
            Return hashIpAddress Xor hashPort
        End Function

    End Class

    Private Shared Sub SendCallBack(ByVal ar As IAsyncResult)
        Try
            ' The UdpClient arrives through AsyncState; a disposed client means Close ran mid-send
            ' and is ignored, while other exceptions propagate.
            CType(ar.AsyncState, Net.Sockets.UdpClient).EndSend(ar)
        Catch ex As ObjectDisposedException 'closed while sending
        End Try
    End Sub

    <DebuggerHidden>
    Private Sub StartReceive()
        ' Starts the loop only if it is not already running and shutdown has not begun.
        If Not bwUDPReceive.IsBusy And Not _udpClosing Then bwUDPReceive.RunWorkerAsync()
    End Sub

    Private Sub bwUDPReceive_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bwUDPReceive.DoWork
        ' Must be set before the first ReportProgress, which otherwise throws.
        bwUDPReceive.WorkerReportsProgress = True
        ' Receive overwrites this with the sender's endpoint; the initial value does not filter
        ' which senders are accepted.
        Dim groupEP As New System.Net.IPEndPoint(System.Net.IPAddress.Any, StartPort)
        Do While Not bwUDPReceive.CancellationPending
            Try
                Dim bytReceive As Byte() = _udpReceiveClient.Receive(groupEP)
                Dim sMessage As String = System.Text.Encoding.ASCII.GetString(bytReceive)
                ' Hands the text to ProgressChanged, which runs on the context that called
                ' RunWorkerAsync rather than on this worker thread.
                bwUDPReceive.ReportProgress(-1, sMessage)
            Catch ex As Net.Sockets.SocketException
                ' Interrupted comes from Close closing the socket, so the loop ends; other errors
                ' are logged and receiving continues.
                If ex.SocketErrorCode = Net.Sockets.SocketError.Interrupted Then
                    Return
                Else
                    LogExToFile("bwUDPReceive_DoWork", ex)
                End If
            Catch ex As Exception
                LogExToFile("bwUDPReceive_DoWork", ex)
            End Try
        Loop
    End Sub

    Private Sub bwUDPReceive_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles bwUDPReceive.ProgressChanged
        Try
            If Not bwUDPReceive.CancellationPending Then
                Dim ReceivedCommand As New UDPCommandObject(CStr(e.UserState))
                ' Duplicates of a recently seen command are dropped before any event is raised.
                If IgnoreCommand(ReceivedCommand) Then Exit Sub
                Select Case ReceivedCommand.Command
                    ' Shutdown gets its own event; every other command goes out through
                    ' UDPReceivedCommand.
                    Case Udp.UDPCommand.Shutdown
                        RaiseEvent ShutDown()
                    Case Else
                        RaiseEvent UDPReceivedCommand(ReceivedCommand)
                End Select
            End If
        Catch ex As Exception
            LogExToFile("bwUDPReceive_ProgressChanged", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Purges entries older than 500 ms, then records the command. Example: the same text at 0 ms
    ''' is accepted, at 300 ms ignored (stamp 300), at 700 ms ignored (age 400), and at 1300 ms
    ''' accepted because the 700 entry is purged at age 600.
    ''' </summary>
    Private Function IgnoreCommand(command As UDPCommandObject) As Boolean
        Dim returnVal As Boolean = False
        Try
            'delete old entries from _recentCommands
            Dim old = (From kvp In _recentCommands
                       Where kvp.Value < Now() - _ignoreTimeout).ToList
            ' The key-value pair Remove deletes an entry only if its time still matches, so an
            ' entry refreshed meanwhile survives.
            old.ForEach(Function(kvp) CType(_recentCommands, ICollection(Of KeyValuePair(Of String, Date))).Remove(kvp))
            Dim commandID = command.ToString()
            If Not _recentCommands.TryAdd(commandID, Now()) Then
                'Same command already received within the ignore timeout - ignore
                returnVal = True
                'Update timestamp
                Dim existing As Date
                Dim success As Boolean = _recentCommands.TryGetValue(commandID, existing)
                ' Refreshing the timestamp keeps a command that repeats faster than every 500 ms
                ' suppressed.
                If success Then _recentCommands.TryUpdate(commandID, Now(), existing)
            Else
                returnVal = False
            End If
        Catch ex As Exception
            LogExToFile("IgnoreCommand", ex)
        End Try
        Return returnVal
    End Function

    Private Function InitialiseSldb() As Boolean
        Dim Success As Boolean = False
        Try
            DAL.Connection.InitializeUserConnection(DAL.SqlUsers.SlApps.Udp, False)
            ' On failure the connection string stays Nothing; Send and RemoveMyEntry check for
            ' that.
            _conSldbConnectionString = DAL.Connection.UserConnectionString
            Success = True
        Catch ex As Exception
            LogExToFile("InitialiseSldb", ex)
        End Try
        Return Success
    End Function

End Class
