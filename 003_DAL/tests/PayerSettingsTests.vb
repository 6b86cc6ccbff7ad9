Imports DAL.Models.PatientStripeSettings

Public Class PayerSettingsTests

    ''' <summary>
    ''' Builds a card that expires in January of the given year.
    ''' </summary>
    Private Shared Function Card(id As String, number As String, year As Integer) As CardDetails
        Return New CardDetails With {.Id = id, .Number = number, .ExpMonth = 1, .ExpYear = year}
    End Function

    ''' <summary>
    ''' Saves a bank account of the given type and returns its new id, so each settings row gets its
    ''' own account.
    ''' </summary>
    Private Shared Function NewAccount(type As String) As Guid
        Dim b As New BankAccount With {.AccountType = type}
        b.Save()
        Return b.BankAccountID
    End Function

    <Fact>
    Public Sub CardsComeFromThePatientUntilPayerSettingsExist()
        Dim p As New Patient With {.StripeSettings = "{""Id"":""cus_1"",""Card"":{""Id"":""card_1"",""Number"":""4242424242424242"",""ExpMonth"":1,""ExpYear"":2099}}", .eWayToken = "tok"}
        p.Save()
        ' The table's CREATE statement is read from the schema script before the drop, so the
        ' Finally block can rebuild the table. The relative path climbs up from the test output
        ' folder.
        Dim schema = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src/Schema.sql"))
        ' Without the PatientPayerSettings table, both settings types read the patient's own
        ' fields, and saves round-trip whatever bank id is passed.
        ExecuteNonQuery("DROP TABLE PatientPayerSettings")
        Try
            Dim stripe = PatientStripeSettings.GetOne(p.PatientID, Guid.NewGuid())
            Assert.Equal(("cus_1", "4242"), (stripe.Id, stripe.Card.Last4()))
            Dim eway = PatientEwaySettings.GetOne(p.PatientID, Guid.NewGuid())
            ' Data that holds only a token gives Name "Unknown", the masked last four "xxxx", and
            ' not expired.
            Assert.Equal(("tok", "Unknown", "xxxx", False), (eway.Token, eway.Name, eway.Last4(), eway.IsExpired()))
            stripe.Card = Card("card_3", "5555555555554444", 2099)
            stripe.Save()
            eway.Token = "tok3"
            eway.Save()
            Assert.Equal(("4444", "tok3"), (PatientStripeSettings.GetOne(p.PatientID, Guid.Empty).Card.Last4(), PatientEwaySettings.GetOne(p.PatientID, Guid.Empty).Token))
            stripe.ClearCard()
            eway.ClearCard()
            Assert.Equal((False, False), (PatientStripeSettings.GetOne(p.PatientID, Guid.Empty).IsCardSet(), PatientEwaySettings.GetOne(p.PatientID, Guid.Empty).IsSet()))
        Finally
            ' The lazy regex takes the CREATE TABLE text up to the next line that starts with GO.
            ' GO is a batch separator and is not run as SQL.
            ExecuteNonQuery(Text.RegularExpressions.Regex.Match(schema, "CREATE TABLE \[dbo\]\.\[PatientPayerSettings\][\s\S]*?(?=\nGO)").Value)
        End Try
        ' With the table back, a new bank id starts with no card set.
        Dim bank = Guid.NewGuid()
        Dim after = PatientStripeSettings.GetOne(p.PatientID, bank)
        Assert.False(after.IsCardSet())
        after.Card = Card("card_2", "4000000000000077", 2099)
        after.Save()
        Assert.Equal("0077", PatientStripeSettings.GetOne(p.PatientID, bank).Card.Last4())
        after.ClearCard()
        Assert.False(PatientStripeSettings.GetOne(p.PatientID, bank).IsCardSet())
        Dim ew = PatientEwaySettings.GetOne(p.PatientID, bank)
        Assert.False(ew.IsSet())
        ew.Token = "tok2"
        ew.Save()
        Assert.Equal("tok2", PatientEwaySettings.GetOne(p.PatientID, bank).Token)
        ew.ClearCard()
        Assert.False(PatientEwaySettings.GetOne(p.PatientID, bank).IsSet())
        ' One row is expected per settings type for this patient and bank id. Clearing a card
        ' leaves its row in place.
        Assert.Equal(2, PatientPayerSetting.GetList($"PatientID = '{p.PatientID}'").Count)
    End Sub

    <Fact>
    Public Sub UnexpiredListsCoverEveryAccountOfTheirType()
        Dim patient = Guid.NewGuid()
        ' One card expired in January 2000 and one expires in 2099, and each sits on its own
        ' account.
        For Each c In {("expired", 2000), ("live", 2099)}
            Dim s = PatientStripeSettings.GetOne(patient, NewAccount("stripe"))
            s.Card = Card(c.Item1, "1111", c.Item2)
            s.Save()
        Next
        ' An extra account of the card type with no settings must add no entry to the list.
        NewAccount("stripe")
        ' Token expiry years are two digits here: 99 counts as unexpired and 20 as expired.
        For Each e In {("live", 99), ("old", 20)}
            Dim ew = PatientEwaySettings.GetOne(patient, NewAccount("eWay"))
            ew.Token = e.Item1
            ew.ExpiryMonth = 1
            ew.ExpiryYear = e.Item2
            ew.Save()
        Next
        Assert.Equal({"live"}, PatientStripeSettings.GetUnexpiredListByPatientId(patient).Select(Function(x) x.Card.Id))
        Assert.Equal({"live"}, PatientEwaySettings.GetUnexpiredListByPatientId(patient).Select(Function(x) x.Token))
    End Sub

End Class
