Imports System.Drawing
Imports DAL.Models.Appointment

Public Class ClinicModelTests

    <Fact>
    Public Sub TableIsReadyOnceTheCallingIntervalHasPassed()
        Dim last = Guid.NewGuid()
        ' A table that is available and active, with no last patient, is ready at once.
        Dim t As New Table With {.Available = True, .Active = True}
        t.Save()
        Assert.True(t.ReadyToCall())
        t.LastPatientID = last
        t.Save()
        ' CallingInterval is used as seconds here and comes from the cached settings row.
        Dim interval = SystemSettings.GetCachedSystemSettings().CallingInterval
        ' Arrival times below come from the server clock, so this guards against a skew that would
        ' move them across the interval.
        Assert.InRange(GetServerTime(0), Now.AddSeconds(-5), Now.AddSeconds(5))
        ' With an interval of 30, the first arrival is 60 seconds old and the table is ready; the
        ' second, 15 seconds old, makes it not ready even though the older arrival remains.
        For Each secondsAgo In {interval * 2, interval \ 2}
            Dim unloaded = ToSqlQueryDate(GetServerTime(0).AddSeconds(-secondsAgo))
            ExecuteNonQuery($"INSERT INTO Arrivals (ArrivalID, PatientID, UnloadedTime) VALUES ('{Guid.NewGuid()}', '{last}', {unloaded})")
            Assert.Equal(secondsAgo > interval, t.ReadyToCall())
        Next
        t.Available = False
        ' Setting Available to False is enough, without saving, to make it not ready.
        Assert.False(t.ReadyToCall())
    End Sub

    <Fact>
    Public Sub TableIsFoundByLocationAndClaimedByPid()
        ' Clears earlier tables at this machine's location so that GetOneForThisLocation finds
        ' this one.
        ExecuteNonQuery($"DELETE FROM Tables WHERE Location = '{Environment.MachineName}'")
        Dim t As New Table With {.Location = Environment.MachineName}
        t.Save()
        Assert.Equal(t.TableID, Table.GetOneForThisLocation().TableID)
        t.SetAndSavePid()
        Assert.Equal(Process.GetCurrentProcess().Id, Table.GetOneById(t.TableID).PID)
        ' Only a running process whose name holds "Ixmenex" keeps the claim; the test host's does not.
        Assert.False(t.IsSamePid())
        ' When the claim is not kept, IsSamePid also resets the stored PID to 0.
        Assert.Equal(0, Table.GetOneById(t.TableID).PID)
        ' A suite program that runs under another process name (mono-sgen under Mono) keeps its claim
        ' until it ends.
        Dim other = Process.Start("sh", "-c ""sleep 30; :"" Ixmenex.exe")
        t.PID = other.Id
        t.Save()
        ' IsSamePid is False for another process's ID but leaves that stored PID in place while
        ' the process runs.
        Assert.False(t.IsSamePid())
        Assert.Equal(other.Id, Table.GetOneById(t.TableID).PID)
        other.Kill()
        other.WaitForExit()
        Assert.False(t.IsSamePid())
        ' Once that process has exited, the stored PID is cleared to 0.
        Assert.Equal(0, Table.GetOneById(t.TableID).PID)
        t.Delete()
    End Sub

    <Fact>
    Public Sub SetDateTakesTheDayFromDaysAndNotesAppend()
        Dim a As New Appointment()
        a.SetDate(#1/7/2024 9:00:00 AM#)
        ' The date literal falls on a Sunday, and DayID takes that Days row's key.
        Assert.Equal(ExecuteScalarAsGuid("SELECT DayID FROM Days WHERE [Day] = 'Sunday'"), a.DayID)
        a.AppendNote("one")
        a.AppendNote("two")
        ' Notes are joined with "; ".
        Assert.Equal("one; two", a.Note)
    End Sub

    <Theory>
    <InlineData("", -10, Statuses.Pending, "Bisque")>
    <InlineData("Pending", -60, Statuses.Missed, "OrangeRed")>
    <InlineData("missed and cancelled", 60, Statuses.MissedAndCancelled, "OrangeRed")>
    <InlineData("fulfilled", -60, Statuses.Fulfilled, "LightGreen")>
    Public Sub StatusComesFromTheTextAndTheBookingInterval(status As String, minutesAhead As Integer, expected As Statuses, colour As String)
        ' AppBookInterval is 15 minutes: a pending appointment is missed only once that has passed too.
        Dim a As New Appointment With {.Status = status, .[Date] = Now.AddMinutes(minutesAhead)}
        ' GetStatus matches the text ignoring case and treats empty as Pending; a pending
        ' appointment 60 minutes past becomes Missed, while the other given statuses keep their
        ' value whatever the time.
        Assert.Equal((expected, minutesAhead < -15, colour), (a.GetStatus(), a.IsPast(), a.StatusColour().Name))
    End Sub

    <Fact>
    Public Sub TextColourAndNamesComeFromLinkedRows()
        Dim at As New AppointmentType With {.AppointmentName = "Check", .TextColour = Color.Red.ToArgb()}
        Dim p As New Patient With {.FirstName = "Ann", .LastName = "Lee"}
        Dim doctor As New User With {.Title = "Dr", .GivenName = "Bo", .FamilyName = "Kay", .Username = "bk"}
        Dim plain As New User With {.Username = "plain"}
        Dim parent As New Parent With {.GivenName = "Cy", .FamilyName = "Lee"}
        ' Save is called late-bound on Object, which needs Option Strict Off.
        For Each o In New Object() {at, p, doctor, plain, parent}
            o.Save()
        Next
        Dim a As New Appointment With {.AppointmentTypeID = at.AppointmentTypeID, .PatientID = p.PatientID, .DoctorID = doctor.UserID}
        Assert.Equal((Color.Red.ToArgb(), "Check"), (a.TextColour().ToArgb(), a.AppointmentName()))
        ' DoctorName joins Title, GivenName and FamilyName, and the short form drops the family
        ' name.
        Assert.Equal(("Ann Lee", "Dr Bo Kay", "Dr Bo"), (a.PatientName(), a.DoctorName(), a.DoctorShortName()))
        Dim empty As New Appointment()
        ' With no linked rows, the appointment falls back to SystemColors.ControlText, the name
        ' "Note" and empty names.
        Assert.Equal((SystemColors.ControlText, "Note", "", ""), (empty.TextColour(), empty.AppointmentName(), empty.PatientName(), empty.DoctorName()))
        ' A user with no names is shown by Username.
        Assert.Equal(("Dr Bo Kay", "plain"), (GetFriendlyUserName(GetUserName(doctor.UserID)), GetFriendlyUserName(GetUserName(plain.UserID))))
        ' A Parents row is described by FamilyName alone.
        Assert.Equal("Lee", TableDescription.GetDescriptorFromTableName("Parents", parent.ParentID))
    End Sub

End Class
