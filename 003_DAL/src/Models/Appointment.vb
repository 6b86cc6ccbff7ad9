' Maps one row of the PatientsAppointments table onto an object, with loading and saving done by
' the ObjectCrud base and the shared Lists and ChangeSet helpers. Related records such as type,
' patient, doctor and care program detail are looked up on demand from their ids, mostly through
' cached getters. The stored Status text is normalised by GetStatusAsString, which GetStatus
' parses into the Statuses enum; StatusIs, StatusIn and StatusColour all build on that chain.
' SetDate keeps DayID consistent with the date through a shared day-name table that is loaded
' once.
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Drawing
Imports Encryption

Namespace Models
Public Class Appointment
    Inherits ObjectCrud(Of Appointment)

    ''' <summary>
    ''' Table name passed to both base constructors and to every shared query and save helper below.
    ''' </summary>
    Private Const TableName As String = "PatientsAppointments"

    Public Property AppointmentTypeID As Guid
    Public Property CareProgramDetailID As Guid
    Public Property Confirmed As Boolean
    Public Property CreatedByUserID As Guid
    Public Property CreatedDate As Date
    Public Property [Date] As DateTime
    Public Property DayID As Guid
    Public Property DoctorID As Guid
    Public Property DocumentTemplateID As Guid
    Public Property FollowUpInitiated As Boolean
    Public Property KeepWithReMAP As Boolean
    Public Property MicroTicID As Guid
    Public Property ModifiedByUserID As Guid
    Public Property ModifiedDate As Date
    Public Property NonProgramAppointment As Boolean
    Public Property Note As String
    Public Property OSA As Boolean
    Public Property ParentID As Guid
    Public Property PatientID As Guid
    Public Property PatientsAppointmentID As Guid
    Public Property PatientsCareProgramID As Guid
    Public Property Status As String
    Public Property RendavioChanged As Boolean
    Public Property RendavioClientId As String
    Public Property RendavioHash As Long


    ''' <summary>
    ''' Loads an existing appointment; no defaults are applied here, so every field keeps what the
    ''' base constructor reads.
    ''' </summary>
    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub
    ''' <summary>
    ''' A brand new appointment gets its own id, the creation stamp and NonProgramAppointment set to
    ''' True; the date and DayID are left for SetDate.
    ''' </summary>
    Public Sub New()
        MyBase.New(TableName)
        PatientsAppointmentID = Guid.NewGuid
        CreatedDate = GetServerTime(100)
        CreatedByUserID = CurrentUserId
        NonProgramAppointment = True
    End Sub

    ''' <summary>
    ''' Runs a query on every call, whereas AppointmentName reads the same name through the cached
    ''' appointment type.
    ''' </summary>
    Public Function GetAppointmentName() As String
        Dim sql As String = String.Format("Select AppointmentName from AppointmentTypes " &
                                          "where AppointmentTypeID = '{0}'", AppointmentTypeID)
        Return ExecuteScalarAsString(sql, 0)
    End Function

    ''' <summary>
    ''' The appointment only counts as past once AppBookInterval minutes after its start have gone
    ''' by, compared with local Now; for example, a 10:00 start with an interval of 30 is past from
    ''' 10:30.
    ''' </summary>
    Public Function IsPast() As Boolean
        Dim settings As SystemSettings = SystemSettings.GetCachedSystemSettings(10)
        Return (Me.Date.AddMinutes(settings.AppBookInterval) < Now)
    End Function

    Private _arrival As Arrival
    ''' <summary>
    ''' The first matching arrival is kept per instance; if none exists, _arrival stays Nothing and
    ''' the query runs again on the next call.
    ''' </summary>
    Public Function Arrival() As Arrival
        If _arrival Is Nothing Then
            Dim list = DAL.Models.Arrival.GetList(String.Format("PatientsAppointmentID = '{0}'", PatientsAppointmentID), Nothing)
            If list.Count > 0 Then
                _arrival = list(0)
            End If
        End If
        Return _arrival
    End Function

    ' Used by the calendar to display. Switch to using this from the front-end
    Public Function AppointmentType() As AppointmentType
        ' An empty id skips the lookup, which makes AppointmentName fall back to "Note".
        If AppointmentTypeID = Guid.Empty Then Return Nothing
        Return DAL.Models.AppointmentType.GetCachedAppointmentType(AppointmentTypeID, 10)
    End Function

    Public Function AppointmentName() As String
        Dim at = AppointmentType()
        If at Is Nothing Then Return "Note"
        Return at.AppointmentName
    End Function

    Public Function Patient() As Patient
        If PatientID = Guid.Empty Then Return Nothing
        Return DAL.Models.Patient.GetCachedPatient(PatientID, 10)
    End Function

    Public Function PatientName() As String
        Dim p = Patient()
        If p Is Nothing Then Return ""
        Return p.FullName
    End Function

    Public Function Doctor() As User
        If DoctorID = Guid.Empty Then Return Nothing
        Return User.GetCachedUser(DoctorID, 30)
    End Function

    Public Function DoctorName() As String
        Dim d = Doctor()
        If d Is Nothing Then Return ""
        Return d.GetName
    End Function

    Public Function DoctorShortName() As String
        Dim d = Doctor()
        If d Is Nothing Then Return ""
        Return d.GetShortName
    End Function

    ''' <summary>
    ''' Unlike the other accessors, there is no check for an empty id before the cached lookup.
    ''' </summary>
    Public Function CareProgramDetail() As CareProgramDetail
        Return DAL.Models.CareProgramDetail.GetCachedCareProgramDetail(CareProgramDetailID, 10)
    End Function

    ''' <summary>
    ''' Shared by all instances; maps the English weekday name to its DayID.
    ''' </summary>
    Private Shared _days As Dictionary(Of String, Guid)

    ' This sets the appointment's date and also the DayID
    Public Sub SetDate(ByVal newDate As DateTime)
        InitDays()
        Me.Date = newDate
        ' The key is DayOfWeek.ToString (for example "Monday"), so Days.Day values must match
        ' these names exactly; a missing name throws KeyNotFoundException.
        DayID = _days(newDate.DayOfWeek.ToString)
    End Sub

    Private Sub InitDays()
        ' Filled only on first use, so later changes to the Days table are not seen by this
        ' process; a duplicate Day value makes Add throw.
        If _days IsNot Nothing Then Return
        _days = New Dictionary(Of String, Guid)
        Dim dt As DataTable = DatabaseUtils.GetDataTable("SELECT * FROM Days", False)
        For Each row In dt.Rows
            _days.Add(row("Day"), row("DayID"))
        Next
    End Sub

    Public Sub AppendNote(ByVal newNote As String)
        Note = MyAppend(Note, newNote, "; ", 512)
    End Sub

    Public Enum Statuses
        Cancelled
        Pending
        Fulfilled
        Missed
        MissedAndCancelled
        MissedAndRescheduled
        Rescheduled
    End Enum

    ''' <summary>
    ''' The two compound members are stored with spaces so that the text matches what
    ''' GetStatusAsString returns; every other member is stored as its enum name.
    ''' </summary>
    Public Sub SetStatus(newStatus As Statuses)
        Select Case newStatus
            Case Statuses.MissedAndCancelled
                Status = "Missed and Cancelled"
            Case Statuses.MissedAndRescheduled
                Status = "Missed and Rescheduled"
            Case Else
                Status = newStatus.ToString
        End Select
    End Sub

    Public Function StatusIs(testStatus As Statuses) As Boolean
        Return (testStatus = GetStatus)
    End Function

    ''' <summary>
    ''' A Nothing list yields False instead of throwing.
    ''' </summary>
    Public Function StatusIn(statuses As List(Of Statuses)) As Boolean
        If statuses Is Nothing Then Return False
        Dim currentStatus = GetStatus()
        Return statuses.Contains(currentStatus)
    End Function

    ' In the native payment screen, these statuses can be applied
    '  Cancelled, Fulfilled, Missed and Cancelled, Missed and Rescheduled
    Public Function GetStatusAsString() As String
        ' A blank status is written back into the property as "Pending", so reading the status can
        ' change the object.
        If String.IsNullOrWhiteSpace(Status) Then Status = "Pending"
        Select Case Status.Trim.ToLower
            Case "missed and cancelled"
                Return "Missed and Cancelled"
            Case "missed and rescheduled"
                Return "Missed and Rescheduled"
            Case "pending"
                ' The stored value stays "Pending"; only the returned text becomes "Missed" once
                ' IsPast is true.
                If IsPast() Then
                    Return "Missed"
                Else
                    Return "Pending"
                End If
            Case Else
                ' Any other stored text is trimmed and passed through Capitalize, and GetStatus
                ' must then be able to parse the result as a Statuses name.
                Return Capitalize(Status.Trim)
        End Select
    End Function

    Public Function GetStatus() As Statuses
        Dim str As String = GetStatusAsString()
        Select Case str
            Case "Missed and Cancelled"
                Return Statuses.MissedAndCancelled
            Case "Missed and Rescheduled"
                Return Statuses.MissedAndRescheduled
            Case Else
                ' Enum.Parse here is case-sensitive, so text that is not exactly a member name
                ' throws ArgumentException.
                Return CType([Enum].Parse(GetType(Statuses), str), Statuses)
        End Select
    End Function

    ' This function returns Nothing if no record is found
    Public Shared Function GetOne(Optional where As String = Nothing, Optional orderBy As String = Nothing) As Appointment
        ' where and orderBy are SQL fragments handed to Lists unchanged.
        Return Lists(Of Appointment).GetOne(TableName, where, orderBy)
    End Function

    Public Shared Function GetOneById(patientsAppointmentId As Guid) As Appointment
        Return Lists(Of Appointment).GetOne(TableName, String.Format("PatientsAppointmentID = '{0}'", patientsAppointmentId), Nothing)
    End Function

    ' Always returns a list. List is empty if no records found
    Public Shared Function GetList(Optional where As String = Nothing, Optional orderBy As String = Nothing) As List(Of Appointment)
        Return Lists(Of Appointment).GetList(TableName, where, orderBy)
    End Function

    Public Shared Sub SaveDataTableChanges(dt As DataTable)
        ' Saves the table's rows through ChangeSet, using the Appointment type and this table.
        ChangeSet.SaveDataTableChanges(Of Appointment)(dt, TableName)
    End Sub

    ''' <summary>
    ''' Uses the effective status, so a past Pending appointment is shown in OrangeRed, the same as
    ''' Missed.
    ''' </summary>
    Public Function StatusColour() As Color
        Select Case GetStatus()
            Case Statuses.Cancelled
                Return Color.MediumPurple
            Case Statuses.Pending
                Return Color.Bisque
            Case Statuses.Fulfilled
                Return Color.LightGreen
            Case Statuses.Missed, Statuses.MissedAndCancelled, Statuses.MissedAndRescheduled
                Return Color.OrangeRed
            Case Statuses.Rescheduled
                Return Color.CornflowerBlue
            Case Else
                Return SystemColors.ControlLight
        End Select
    End Function

    Public Function TextColour() As Color
        Dim at As AppointmentType = Me.AppointmentType()
        If at Is Nothing Then
            Return SystemColors.ControlText
        Else
            ' The type's TextColour is read as a packed 32-bit ARGB value.
            Return System.Drawing.Color.FromArgb(Me.AppointmentType.TextColour)
        End If
    End Function

End Class
End Namespace
