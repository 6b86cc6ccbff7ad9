''' <summary>
''' Exercises Merge.CreateFromTemplate, which replaces ~Name~ fields in a text with values drawn
''' from the patient, appointments, user, practice and adjustments that the tests store. The first
''' test places appointments around a current one to pin down which rows count as next, following
''' and missed. The second checks what comes out with no data, with no fields and with a null
''' template.
''' </summary>
<Collection("services")>
Public Class MergeTests

    ''' <summary>
    ''' Saves an appointment, Pending unless told otherwise, and returns its ID so that it can serve
    ''' as the current appointment.
    ''' </summary>
    Private Shared Function NewAppointment(patientId As Guid, typeId As Guid, doctorId As Guid, [date] As Date, Optional status As String = "Pending") As Guid
        Dim a As New Appointment With {.PatientID = patientId, .AppointmentTypeID = typeId, .DoctorID = doctorId, .Date = [date], .Status = status}
        a.Save()
        Return a.PatientsAppointmentID
    End Function

    Private Shared Function NewType(name As String) As Guid
        Dim id = Guid.NewGuid()
        Exec("INSERT INTO AppointmentTypes (AppointmentTypeID, AppointmentName) VALUES (@p0, @p1)", id, name)
        Return id
    End Function

    <Fact>
    Public Sub CreateFromTemplate_FillsPatientAppointmentUserAndPracticeFields()
        Dim p = NewPatient("Ann", "Lee")
        Dim doctor As New User With {.Title = "Dr", .GivenName = "Sam", .FamilyName = "Reid", .Username = "sreid"}
        doctor.Save()
        ' A fixed 9 am base keeps every appointment on a whole-day offset; the expected dates use
        ' the same values with the g format.
        Dim today = Date.Today.AddHours(9)
        Dim current = NewAppointment(p.PatientID, NewType("Initial"), doctor.UserID, today.AddDays(-1), "Completed")
        NewAppointment(p.PatientID, NewType("Review"), doctor.UserID, today.AddDays(2))
        NewAppointment(p.PatientID, NewType("Adjust"), doctor.UserID, today.AddDays(5))
        NewAppointment(p.PatientID, NewType("Later"), doctor.UserID, today.AddDays(9))
        ' The note and the cancelled appointment fall tomorrow, before Review; the expected text
        ' skips both, so Next is +2 days, NextNext is +5, and +9 is never shown.
        NewAppointment(p.PatientID, Guid.Empty, doctor.UserID, today.AddDays(1)) ' a note: no appointment type
        NewAppointment(p.PatientID, NewType("Cancelled"), doctor.UserID, today.AddDays(1), "Cancelled")
        ' Of the past Pending appointments, the expected Missed one is at -3 days, not the older
        ' one at -8.
        NewAppointment(p.PatientID, NewType("Missed"), doctor.UserID, today.AddDays(-3))
        NewAppointment(p.PatientID, NewType("Older"), doctor.UserID, today.AddDays(-8))
        ' This later adjustment gives "3 days, 2 hours ago"; the older one is ignored.
        Call New PatientsAdjustment With {.PatientID = p.PatientID, .Date = Now.AddDays(-3).AddHours(-2)}.Save()
        Call New PatientsAdjustment With {.PatientID = p.PatientID, .Date = Now.AddDays(-20)}.Save()

        Dim merge As New Merge With {.PatientId = p.PatientID, .AppointmentId = current, .UserId = doctor.UserID}
        Dim text = merge.CreateFromTemplate(
            "~FirstName~ ~LastName~ (~KnownAs~) | ~AppointmentName~ ~AppointmentDate~ ~AppointmentDoctor~/~AppointmentDoctorShort~ | " &
            "~NextAppointmentName~ ~NextAppointmentDate~ ~NextAppointmentDoctorShort~ | ~NextNextAppointmentName~ ~NextNextAppointmentDate~ | " &
            "~MissedAppointmentName~ ~MissedAppointmentDate~ ~MissedAppointmentDoctor~ | ~UserName~ ~UserFullName~ | " &
            "~PracticeName~, ~PracticeTelephone~, ~PracticeEmail~, ~PracticeAddress~ | ~TimeSinceLastAdjustment~ | ~Unknown~ ~ x")

        ' An unknown field and a lone tilde are expected to pass through unchanged.
        Assert.Equal(
            $"Ann Lee (Annie) | Initial {today.AddDays(-1):g} Dr Sam Reid/Dr Sam | " &
            $"Review {today.AddDays(2):g} Dr Sam | Adjust {today.AddDays(5):g} | " &
            $"Missed {today.AddDays(-3):g} Dr Sam Reid | sreid Dr Sam Reid | " &
            "Ixmenex Practice, 02 9000 0000, practice@localhost, 1 Main Street | 3 days, 2 hours ago | ~Unknown~ ~ x", text)
    End Sub

    <Fact>
    Public Sub CreateFromTemplate_FieldsWithoutData_BecomeEmpty_NoAdjustmentIsNever()
        Dim p = NewPatient("Bo", "Ng")
        Dim merge As New Merge With {.PatientId = p.PatientID}
        Assert.Equal("Bo: [] [] [] Never", merge.CreateFromTemplate("~FirstName~: [~AppointmentName~] [~NextAppointmentDate~] [~UserName~] ~TimeSinceLastAdjustment~"))
        Assert.Equal("no fields", New Merge().CreateFromTemplate("no fields"))
        Assert.Null(New Merge().CreateFromTemplate(Nothing))
    End Sub

End Class
