Imports DAL.Models.SlClient
Imports DAL.Models.Table

Public Class ModelRulesTests

    <Fact>
    Public Sub SlClientComparesVersionsAndBuildsUris()
        Dim c As New SlClient With {.Version = "1.2.3.4"}
        Assert.True(c.IsVersionNewer("1.2.3.3"))
        Assert.False(c.IsVersionNewer("1.2.3.4"))
        ' Both links share one base with the version used twice, once as the folder and once as
        ' the file stem. Only the extension differs.
        Dim u = "https://www.updates.example/files/updates/1.2.3.4/1.2.3.4."
        Assert.Equal({u & "zip", u & "htm"}, {c.ZipUri().ToString(), c.ChangeLogUri().ToString()})
    End Sub

    <Theory>
    <InlineData("Clinical", IxmenexSku.Clinical)>
    <InlineData("176", IxmenexSku.Full)>
    <InlineData("Bogus", IxmenexSku.Express)>
    <InlineData(Nothing, IxmenexSku.Express)>
    Public Sub SlClientSkuFallsBackToExpress(moduleName As String, expected As IxmenexSku)
        ' Each name must map the same way whether it is read from the plain Module value or from
        ' its TripleDES-encoded form. An unknown name or Nothing falls back to Express.
        Assert.Equal(expected, New SlClient With {.Module = moduleName}.Sku())
        Assert.Equal(expected, SkuFromEncrypted(Global.Encryption.Encryption.TripleDesEncode(moduleName)))
    End Sub

    <Theory>
    <InlineData("Zero-Touch", PaymentMethod.Methods.ZeroTouch)>
    <InlineData("Pre-Paid Credit", PaymentMethod.Methods.PrePaidCredit)>
    <InlineData("Write Off", PaymentMethod.Methods.WriteOff)>
    <InlineData("HICAPS", PaymentMethod.Methods.HICAPS)>
    <InlineData(Nothing, PaymentMethod.Methods.Other)>
    Public Sub PaymentMethodGetMethodMapsStoredNames(method As String, expected As PaymentMethod.Methods)
        ' Each stored name maps to its enum member, hyphens and spaces included, and a Nothing
        ' name maps to Other.
        Assert.Equal(expected, New PaymentMethod With {.Method = method}.GetMethod())
    End Sub

    <Theory>
    <InlineData(False, True, True, States.NotAvailable)>
    <InlineData(True, True, True, States.Loaded)>
    <InlineData(True, True, False, States.AvailableAndActive)>
    <InlineData(True, False, False, States.AvailableAndInactive)>
    Public Sub TableStateChecksAvailabilityThenPatient(available As Boolean, active As Boolean, hasPatient As Boolean, expected As States)
        ' Availability is checked first, so an unavailable table is NotAvailable even with a
        ' patient. An available table with a non-empty PatientID is Loaded; without one, Active
        ' picks between the two available states.
        Dim t As New Table With {.Available = available, .Active = active, .PatientID = If(hasPatient, Guid.NewGuid(), Guid.Empty)}
        Assert.Equal(expected, t.GetState())
    End Sub

    <Theory>
    <InlineData(States.NotAvailable, False, False)>
    <InlineData(States.AvailableAndInactive, False, True)>
    <InlineData(States.AvailableAndActive, True, True)>
    Public Sub TableSetStateClearsPatientAndWhatTheStateDrops(state As States, keepsLastPatient As Boolean, keepsDoctor As Boolean)
        Dim last = Guid.NewGuid(), doctor = Guid.NewGuid()
        Dim t As New Table With {.PatientID = Guid.NewGuid(), .ArrivalID = Guid.NewGuid(), .LastPatientID = last, .LoggedOnDoctorID = doctor}
        ' SetState always empties PatientID and ArrivalID. NotAvailable also drops LastPatientID
        ' and LoggedOnDoctorID, AvailableAndInactive keeps only the doctor, and AvailableAndActive
        ' keeps both.
        t.SetState(state)
        Assert.Equal(state, t.GetState())
        Assert.Equal((Guid.Empty, Guid.Empty), (t.PatientID, t.ArrivalID))
        Assert.Equal(If(keepsLastPatient, last, Guid.Empty), t.LastPatientID)
        Assert.Equal(If(keepsDoctor, doctor, Guid.Empty), t.LoggedOnDoctorID)
    End Sub

    <Theory>
    <InlineData("Daily")>
    <InlineData("Weekly")>
    <InlineData("Monthly")>
    Public Sub MaintenanceJobIsDueOnceItsIntervalHasPassed(job As String)
        Dim n = Date.Now
        ' Each stamp sits one minute short of its interval (a day, seven days, a calendar month),
        ' so no job is due yet.
        Dim m As New Maintenance With {.Daily = n.AddDays(-1).AddMinutes(1), .Weekly = n.AddDays(-7).AddMinutes(1), .Monthly = n.AddMonths(-1).AddMinutes(1)}
        Assert.False(m.MaintenanceDue())
        ' CallByName reads the chosen property by name and writes it back two minutes earlier,
        ' which puts only that job one minute past its interval.
        CallByName(m, job, CallType.Let, CDate(CallByName(m, job, CallType.Get)).AddMinutes(-2))
        ' Only the shifted job reports due, and that one due job is enough to make MaintenanceDue
        ' true.
        Assert.Equal({job = "Daily", job = "Weekly", job = "Monthly"}, {m.DailyDue(), m.WeeklyDue(), m.MonthlyDue()})
        Assert.True(m.MaintenanceDue())
    End Sub

End Class
