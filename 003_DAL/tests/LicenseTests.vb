Imports DAL.Models.License

''' <summary>
''' Sharing this collection with the lock tests stops xUnit from running the two classes in parallel
''' against the same rows.
''' </summary>
<Collection("Shared database state")>
Public Class LicenseTests
    Implements IDisposable

    ''' <summary>
    ''' Both are read when the test instance is created, before the test changes anything, and
    ''' Dispose writes their values back.
    ''' </summary>
    Private ReadOnly _settings As New SystemSettings(True)
    Private ReadOnly _maintenance As New Maintenance(True)

    ' Puts back only the licence's fields: other parts' tests change other settings meanwhile.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim ss As New SystemSettings(True)
        ss.PracticeID = _settings.PracticeID
        ss.EncryptedStatus = _settings.EncryptedStatus
        ss.EncryptedDateOfStatus = _settings.EncryptedDateOfStatus
        ss.EncryptedCheckDate = _settings.EncryptedCheckDate
        ss.SLModule = _settings.SLModule
        ss.PurchaseEmail = _settings.PurchaseEmail
        ss.Save()
        ' The maintenance dates cleared or stamped by the first-run test are put back from the
        ' copy taken at the start.
        _maintenance.SaveChangedFields(New Maintenance(True))
    End Sub

    <Fact>
    Public Sub FirstRunInitialisesAnActiveUnlimitedLicence()
        ' With PracticeID and the maintenance dates cleared, the next License treats this as a
        ' first run.
        ExecuteNonQuery("UPDATE SystemSettings SET PracticeID = NULL")
        ExecuteNonQuery("UPDATE Maintenance SET Daily = NULL, Weekly = NULL, Monthly = NULL")
        Dim lic As New License()
        Assert.True(lic.IsFirstTime)
        Assert.Equal((Statuses.Active, SlClient.IxmenexSku.Unlimited), (lic.Status, lic.Sku))
        ' The first run stamps the current time on all three maintenance dates.
        Dim m As New Maintenance(True)
        Assert.InRange(m.Daily, Now.AddMinutes(-1), Now.AddMinutes(1))
        Assert.Equal((m.Daily, m.Daily), (m.Weekly, m.Monthly))
        ' A second load finds the practice ID saved by the first and keeps the same status and
        ' SKU.
        Dim again As New License()
        Assert.False(again.IsFirstTime)
        Assert.NotEqual(Guid.Empty, again.PracticeId)
        Assert.Equal((lic.PracticeId, Statuses.Active, SlClient.IxmenexSku.Unlimited), (again.PracticeId, again.Status, again.Sku))
    End Sub

    ''' <summary>
    ''' The status is graded on the days since the stored check date. Up to 3 days stays Active.
    ''' From 4 to 14 days it becomes PendingReadOnly, with the days left counting down as 14 minus
    ''' the days, so 4 gives 10. From 15 days it is ReadOnly. A saved ReadOnly stays ReadOnly, and
    ''' PendingReadOnly falls to ReadOnly after 5 days.
    ''' </summary>
    <Theory>
    <InlineData(3, Statuses.Active, Statuses.Active, 0)>
    <InlineData(4, Statuses.Active, Statuses.PendingReadOnly, 10)>
    <InlineData(14, Statuses.Active, Statuses.PendingReadOnly, 0)>
    <InlineData(15, Statuses.Active, Statuses.ReadOnly, 0)>
    <InlineData(0, Statuses.ReadOnly, Statuses.ReadOnly, 0)>
    <InlineData(5, Statuses.PendingReadOnly, Statuses.ReadOnly, 0)>
    Public Sub ReloadedLicenceIsGradedByTheStoredCheckDate(daysAgo As Integer, saved As Statuses, expected As Statuses, daysLeft As Integer)
        Dim lic As New License() With {.Status = saved, .LastCheckDate = Now.AddDays(-daysAgo).AddHours(-12)}
        lic.Save()
        Dim back As New License()
        Assert.Equal((expected, daysLeft), (back.Status, back.DaysToReadOnly()))
        ' Only the ReadOnly status counts as inactive.
        Assert.Equal(expected <> Statuses.ReadOnly, back.IsActive())
    End Sub

End Class
