Imports System.Data.SqlClient
Imports System.Media
Namespace Models
''' <summary>
''' Treatment table row: its availability, current patient and the process that has claimed it.
''' </summary>
Public Class Table
    Inherits DAL.Models.ObjectCrud(Of Table)

    Private Const TableName As String = "Tables"

    Public Property Active As Boolean
    Public Property ArrivalID As Guid
    Public Property Available As Boolean
    Public Property LastPatientID As Guid
    Public Property Location As String
    Public Property LoggedOnDoctorID As Guid
    Public Property Name As String
    Public Property PatientID As Guid
    Public Property PID As Integer
    Public Property TableID As Guid
    Public Property TickerTime As DateTime

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        TableID = Guid.NewGuid()
    End Sub

    Public Enum States
        NotAvailable
        AvailableAndInactive
        AvailableAndActive
        Loaded
    End Enum

    Public Function GetState() As States
        ' Availability is checked first, so an unavailable table reports NotAvailable even while a
        ' patient is still set. A set patient outranks Active.
        If Not Me.Available Then
            Return States.NotAvailable
        ElseIf Me.PatientID <> Guid.Empty Then
            Return States.Loaded
        Else
            Return If(Me.Active, States.AvailableAndActive, States.AvailableAndInactive)
        End If

    End Function

    ''' <summary>
    ''' This changes only the object and saves nothing. Every state clears the current patient and
    ''' arrival. AvailableAndActive keeps LastPatientID, so the calling interval still counts from
    ''' the previous patient.
    ''' </summary>
    Public Sub SetState(newState As States)
        Select Case newState
            Case States.NotAvailable
                Available = False
                Active = False
                LastPatientID = Guid.Empty
                LoggedOnDoctorID = Guid.Empty
            Case States.AvailableAndInactive
                Available = True
                Active = False
                LastPatientID = Guid.Empty
            Case States.AvailableAndActive
                Available = True
                Active = True
        End Select
        RemovePatient()
    End Sub

    Public Sub RemovePatient()
        Me.ArrivalID = Guid.Empty
        Me.PatientID = Guid.Empty
    End Sub


    ''' <summary>
    ''' Returns true if there is not last patient, or if the waiting time between
    ''' patients is great enough.
    ''' </summary>
    Public Function ReadyToCall() As Boolean
        ' first needs to be active and available
        If GetState() <> States.AvailableAndActive Then Return False

        ' greenlight if there is no last patient
        If Me.LastPatientID = Guid.Empty Then Return True

        ' if the delay has been exceeded then greenlight else red
        Dim ss = SystemSettings.GetCachedSystemSettings(10)
        Dim currTime = MyDateAndTime.GetServerTime(10)
        ' With a CallingInterval of 60 and a server time of 10:00:00, this gives 09:59:00. The
        ' table is ready only if the last unload was strictly earlier.
        Dim earliestAllowedTime = currTime.AddSeconds(-ss.CallingInterval)
        Dim unloadedTime = GetUnloadedTime()
        Return unloadedTime < earliestAllowedTime

    End Function

    Private Function GetUnloadedTime() As DateTime
        ' LastPatientID is read from the saved row, not this object, so an unsaved change is not
        ' seen. The query takes that patient's latest unload from any arrival, whichever table it
        ' was on.
        Dim sql = "select top(1) UnLoadedTime from arrivals 
                where UnloadedTime is not null and PatientID = (select LastPatientID from tables where TableID = '{0}')
                order by UnloadedTime desc"
        sql = String.Format(sql, TableID)
        Return DatabaseUtils.ExecuteScalarAsDate(sql)
    End Function

    Public Sub SetAndSavePid()
        ' This claims the table for this process, and IsSamePid compares against the saved value.
        PID = Process.GetCurrentProcess().Id
        Save()
    End Sub

    ''' <summary>
    ''' PID 0 means no process holds the table. A PID only counts while a process with that ID and a
    ''' name containing Ixmenex is running, so another program that reuses the ID does not hold the
    ''' table. Under Mono every other managed process is named mono-sgen, so its command line
    ''' (/proc/PID/cmdline, where there is one) counts as its name too.
    ''' </summary>
    Public Function IsSamePid() As Boolean

        ' if the PID is set
        If PID <> 0 Then

            ' but the process is not running anymore
            If Not Process.GetProcesses().Any(Function(p) p.Id = PID AndAlso (p.ProcessName & CommandLine(p.Id)).Contains("Ixmenex")) Then

                ' unset the PID so that this can be checked from the other side of the program
                PID = 0
                Save()
                Return False
            End If
        End If

        ' if the pid is this process then return true
        Return PID = Process.GetCurrentProcess().Id
    End Function

    Private Shared Function CommandLine(pid As Integer) As String
        Dim path = $"/proc/{pid}/cmdline"
        Return If(IO.File.Exists(path), IO.File.ReadAllText(path), "")
    End Function

    Public Shared Function GetList(Optional ByVal where As String = Nothing, Optional ByVal orderBy As String = Nothing) As List(Of Table)
        Return Lists(Of Table).GetList(TableName, where, orderBy)
    End Function

    Public Shared Function GetOne(Optional ByVal where As String = Nothing, Optional ByVal orderBy As String = Nothing) As Table
        Return Lists(Of Table).GetOne(TableName, where, orderBy)
    End Function

    Public Shared Function GetOneById(TableId As Guid) As Table
        Return GetOne($"TableID = '{TableId}'")
    End Function

    Public Shared Function GetOneForThisLocation() As Table
        Dim ss = SystemSettings.GetCachedSystemSettings(10)
        ' Tables are matched to the Windows user name or the machine name, depending on the
        ' setting.
        Dim location As String = If(ss.LocateTablesByUserName, Environment.UserName, Environment.MachineName)
        Return GetOne($"Location = '{If(location, "").Replace("'", "''")}'")
    End Function

    Private Shared ReadOnly _cache As New Cache(Of Table)

    Public Shared Function GetCachedTable(id As Guid, Optional maxAgeSec As Integer = 10) As Table
        ' The returned copy may be up to maxAgeSec seconds old.
        Dim response = _cache.GetObject(id, maxAgeSec, True)
        Return response.Value
    End Function

#Region "Save changes from DataTable"

    Public Shared Sub SaveDataTableChanges(dt As DataTable)
        ChangeSet.SaveDataTableChanges(Of Table)(dt, TableName)
    End Sub

#End Region

End Class
End Namespace
