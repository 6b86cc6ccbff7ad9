' Replaces ~Field~ placeholders in a text template with values for a patient, appointments, a user
' and the site settings. The values are read on the first CreateFromTemplate call and cached in
' _mergeData for the life of the instance. The ids must therefore be set before that first call,
' and changing them afterwards has no effect. Only names in FieldList are replaced. A known name
' that has no value becomes an empty string, and any other ~token~ is left untouched.
Imports System.Data.SqlClient
Imports DAL
Imports DAL.Models

Public Class Merge
    Public Property UserId As Guid

    Public Property PatientId As Guid

    Public Property AppointmentId As Guid

    ''' <summary>
    ''' Filled at most once per instance, by GetNewMergeData.
    ''' </summary>
    Private _mergeData As Dictionary(Of String, String)

    Shared ReadOnly PatientFieldList As New List(Of String) From {
      "KnownAs",
      "FirstName",
      "LastName"
    }
    Shared ReadOnly AppointmentFieldList As New List(Of String) From {
      "MissedAppointmentName",
      "MissedAppointmentDate",
      "MissedAppointmentDoctor",
      "MissedAppointmentDoctorShort",
      "AppointmentName",
      "AppointmentDate",
      "AppointmentDoctor",
      "AppointmentDoctorShort",
      "NextAppointmentName",
      "NextAppointmentDate",
      "NextAppointmentDoctor",
      "NextAppointmentDoctorShort",
      "NextNextAppointmentName",
      "NextNextAppointmentDate",
      "NextNextAppointmentDoctor",
      "NextNextAppointmentDoctorShort",
      "TimeSinceLastAdjustment"
    }
    Shared ReadOnly UserFieldList As New List(Of String) From {
      "UserName",
      "UserFullName"
    }

    Shared ReadOnly SiteFieldList As New List(Of String) From {
      "PracticeName",
      "PracticeTelephone",
      "PracticeEmail",
      "PracticeAddress"
    }


    ''' <summary>
    ''' Builds a new list on each read, in the order patient, appointment, user, site. Every name
    ''' here is replaced in every call, even if its group was never loaded.
    ''' </summary>
    Shared ReadOnly Property FieldList As List(Of String)
        Get
            Return _
              PatientFieldList.Concat(AppointmentFieldList).Concat(UserFieldList).Concat(SiteFieldList).ToList
        End Get
    End Property

    ''' <summary>
    ''' Returns the input unchanged if it is Nothing or has no "~". For example, "Dear ~KnownAs~
    ''' ~Foo~" becomes "Dear X ~Foo~" when KnownAs is X, because Foo is not in FieldList.
    ''' </summary>
    Function CreateFromTemplate(template As String) As String
        Dim result = template
        If template Is Nothing OrElse Not template.Contains("~") Then Return result

        If _mergeData Is Nothing Then
            _mergeData = GetNewMergeData()
        End If

        For Each key In FieldList
            result = result.Replace($"~{key}~", GetValue(key))
        Next

        Return result
    End Function

    ''' <summary>
    ''' Missing keys give an empty string, which erases placeholders for data that was not loaded,
    ''' such as a patient with no future appointments.
    ''' </summary>
    Private Function GetValue(key As String) As String
        If Not _mergeData.ContainsKey(key) Then Return ""
        Return _mergeData.Item(key)
    End Function

    ''' <summary>
    ''' Each group is added only when its source exists, so absent groups simply leave their keys
    ''' out. Dictionary.Add throws on a repeated key, and each prefix and group is added at most
    ''' once here.
    ''' </summary>
    Private Function GetNewMergeData() As Dictionary(Of String, String)

        Dim result As New Dictionary(Of String, String)

        Dim p As Patient = If(PatientId = Guid.Empty, Nothing, Patient.GetOneById(PatientId))
        If p IsNot Nothing Then
            PatientFieldList.ForEach(Sub(f) result.Add(f, GetField(f, p)))
        End If

        ' The current appointment uses an empty prefix, which produces keys such as
        ' AppointmentDate.
        Dim a As Appointment = If(AppointmentId = Guid.Empty, Nothing, New Appointment(AppointmentId))
        If a IsNot Nothing Then
            AddAppointment(result, a, "")
        End If

        ' Gets up to two future pending appointments, soonest first. Row 0 fills the Next* keys
        ' and row 1 fills the NextNext* keys. This query runs even when PatientId is empty.
        Dim sqlCmd As New SqlCommand(
          "select top(2) * from PatientsAppointments where status = 'pending' and date > getdate() and PatientID=@PatientID and appointmenttypeid <> '00000000-0000-0000-0000-000000000000' order by date")
        sqlCmd.Parameters.AddWithValue("@PatientID", PatientId)
        Dim table As DataTable = DatabaseUtils.GetDataTable(sqlCmd)

        If table.Rows.Count > 0 Then
            AddAppointment(result, New Appointment(table.Rows(0)), "Next")
        End If
        If table.Rows.Count > 1 Then
            AddAppointment(result, New Appointment(table.Rows(1)), "NextNext")
        End If

        ' "Missed" is the most recent pending appointment whose date has already passed.
        sqlCmd =
    New SqlCommand(
      "select top(1) * from PatientsAppointments where status = 'pending' and date < getdate() and PatientID=@PatientID and appointmenttypeid <> '00000000-0000-0000-0000-000000000000' order by date desc")
        sqlCmd.Parameters.AddWithValue("@PatientID", PatientId)
        Dim row As DataRow = DatabaseUtils.GetDataRow(sqlCmd)

        If row IsNot Nothing Then
            AddAppointment(result, New Appointment(row), "Missed")
        End If

        If UserId <> Guid.Empty Then
            Dim u As User = New User(UserId)
            result.Add("UserName", u.Username)
            result.Add("UserFullName", u.GetName)
        End If

        ' Site fields are always added. They are read from Config.Ss by property name.
        SiteFieldList.ForEach(Sub(f) result.Add(f, GetField(f, Config.Ss)))

        ' Takes the patient's latest adjustment by date. If there is none the value is "Never";
        ' otherwise it is the difference between the adjustment date and now, made readable by
        ' HumanizeTimespan.
        Dim lastAdjustment As PatientsAdjustment =
          PatientsAdjustment.GetOne($"PatientID = '{PatientId}'", "Date DESC")

        Dim timeSinceLastAdjustment As String = If(lastAdjustment Is Nothing, "Never", (lastAdjustment.Date - Now).
          HumanizeTimespan(False))
        result.Add("TimeSinceLastAdjustment", timeSinceLastAdjustment)

        Return result
    End Function


    ''' <summary>
    ''' The prefix is put in front of the key names, so "Next" gives NextAppointmentName and
    ''' NextAppointmentDate. The date uses the "g" format, short date and time in the current
    ''' culture.
    ''' </summary>
    Private Shared Sub AddAppointment(mergeData As Dictionary(Of String, String), appointment As Appointment, prefix As String)

        With mergeData
            .Add($"{prefix}AppointmentName", appointment.GetAppointmentName)
            .Add($"{prefix}AppointmentDate", appointment.Date.ToString("g"))
            .Add($"{prefix}AppointmentDoctor", appointment.DoctorName)
            .Add($"{prefix}AppointmentDoctorShort", appointment.DoctorShortName)
        End With

    End Sub

    ''' <summary>
    ''' Reads the property called fieldName through late-bound CallByName. Every entry in
    ''' PatientFieldList and SiteFieldList must therefore match a readable property on Patient or on
    ''' Config.Ss, or the call fails at run time.
    ''' </summary>
    Private Shared Function GetField(fieldName As String, o As Object) As String
        Return Clean.CleanString(CallByName(o, fieldName, CallType.Get))
    End Function

End Class
