Imports DAL.Models.NeedsToPay

Public Class PaymentTests

    <Fact>
    Public Sub MissingPaymentMethodRowIsCreatedOnce()
        ' Deleting the Transfer row first makes GetOneByMethodName create it. Later lookups by
        ' prefix and by name must then find that same single row.
        ExecuteNonQuery("DELETE FROM PaymentMethods WHERE Method = 'Transfer'")
        Dim created = PaymentMethod.GetOneByMethodName(PaymentMethod.Methods.Transfer)
        Assert.Equal(created.PaymentMethodID, PaymentMethod.GetByPrefixName(SystemSettings.PaymentPrefixes.TRA).PaymentMethodID)
        Assert.Equal("Transfer", PaymentMethod.GetList("Method = 'Transfer'").Single().Method)
        ' The ZER prefix resolves to the stored name with its hyphen, not the enum spelling.
        Assert.Equal("Zero-Touch", PaymentMethod.GetByPrefixName(SystemSettings.PaymentPrefixes.ZER).Method)
        ' For Unknown the lookup returns Nothing rather than a row.
        Assert.Null(PaymentMethod.GetOneByMethodName(PaymentMethod.Methods.Unknown))
    End Sub

    <Fact>
    Public Sub ReconcileSettingsAreSavedWithTheMethod()
        Dim pm As New PaymentMethod With {.Method = "Test"}
        Dim rs As New ReconcileSettings With {.DelayDays = 4}
        rs.SetInterval(ReconcileSettings.Intervals.Daily)
        ' The settings are attached before Save, so they are stored with the method and come back
        ' through GetCached by id.
        pm.SetReconcileSettings(rs)
        pm.Save()
        Dim back = PaymentMethod.GetCached(pm.PaymentMethodID).GetReconcileSettings()
        Assert.Equal((ReconcileSettings.Intervals.Daily, 4), (back.GetInterval(), back.DelayDays))
    End Sub

    <Fact>
    Public Sub NeedsToPayMovesOnlyFromTheOriginalStatusAndResets()
        Dim ntp As New NeedsToPay With {.OrderNumber = "o1", .NoOfAttempts = 2}
        ntp.Save()
        Dim id = ntp.NeedstoPayID
        ' GetOneWithStatus moves the row from the first status to the second and returns it. A
        ' second call finds no Pending row and returns Nothing, as does an unknown id.
        Assert.Equal(Statuses.Processing, GetOneWithStatus(Statuses.Pending, Statuses.Processing, id).GetStatus())
        Assert.Null(GetOneWithStatus(Statuses.Pending, Statuses.Processing, id))
        Assert.Null(GetOneWithStatus(Statuses.Pending, Statuses.Processing, Guid.NewGuid()))
        Assert.Equal(Statuses.Processing, GetOneById(id).GetStatus())
        ' Reset puts the row back to Pending, with zero attempts and an empty order number.
        NeedsToPay.Reset(id)
        Dim back = GetOneById(id)
        Assert.Equal((Statuses.Pending, 0, ""), (back.GetStatus(), back.NoOfAttempts, back.OrderNumber))
    End Sub

    <Fact>
    Public Sub SpztValidateListsEveryFailedCheck()
        Dim pcp As New Pcp With {.PatientID = Guid.NewGuid(), .StartDate = Today.AddMonths(-3), .EndDate = Today.AddMonths(3)}
        pcp.Save()
        Dim s As New Spzt With {.PCPID = pcp.PatientsCareProgramID, .PatientID = pcp.PatientID, .PaymentDate = Today.AddMonths(-2)}
        ' Validate gathers every failed check into Error, one per line and joined by CRLF, rather
        ' than stopping at the first failure.
        s.Validate()
        Dim lines = s.Error.Split({vbCrLf}, StringSplitOptions.None)
        Assert.Equal({"Program is not Scheduled Pay and Zero Touch", "Payment amount must be greater than zero", "Bank account must be set"}, lines.Take(3))
        ' The age message carries a due date after a fixed prefix, so only the prefix is compared.
        Assert.StartsWith("Payment is too old, due ", lines(3))
        Dim bank As New BankAccount()
        bank.Save()
        ' Setting the program's payment type, class and bank account, plus a positive amount,
        ' clears the first three checks.
        pcp.PaymentType = "Zero-Touch"
        pcp.PaymentClass = "Schedule Pay"
        pcp.BankAccountID = bank.BankAccountID
        pcp.Save()
        s.PaymentAmount = 5D
        ' A payment dated today passes with Error Nothing. A date four months ahead falls past the
        ' program's end, three months ahead.
        For Each c In {(0, Nothing), (4, "Scheduled payment falls outside of care program")}
            s.PaymentDate = Today.AddMonths(c.Item1)
            s.Validate()
            Assert.Equal(c.Item2, s.Error)
        Next
        ' An unknown program id yields just this one error.
        s.PCPID = Guid.NewGuid()
        s.Validate()
        Assert.Equal("Invalid PatientsCareProgramID", s.Error)
        ' With the real program restored but an unknown NeedsToPayID set, Validate still reports
        ' an invalid program id.
        s.NeedsToPayID = Guid.NewGuid()
        s.PCPID = pcp.PatientsCareProgramID
        s.Validate()
        Assert.Equal("Invalid PatientsCareProgramID", s.Error)
    End Sub

    <Fact>
    Public Sub LedgerSumsItsPaymentsAndJunctionsMoveToAnotherPayment()
        Dim product As New Product With {.ProductType = "Payment"}
        product.Save()
        Dim l As New Ledger With {.Total = 100D, .ProductID = product.ProductID}
        l.Save()
        For Each paid In {30D, 20D}
            Dim j As New LedgerPaymentJunction With {.LedgerID = l.LedgerID, .PaymentID = Guid.NewGuid(), .PaidAmount = paid}
            j.Save()
        Next
        ' RefreshPaidAmount sums PaidAmount over the ledger's junction rows: 30 + 20 = 50. That is
        ' short of the total of 100, so Paid is False.
        l.RefreshPaidAmount()
        Assert.Equal((50D, False, True), (l.PaidAmount, l.Paid, l.IsPayment()))
        ' IsPayment follows the product's current type, so it changes once the product is saved as
        ' a service.
        product.ProductType = "Service"
        product.Save()
        Assert.False(l.IsPayment())
        Dim newPayment = Guid.NewGuid()
        ' Ordering by PaidAmount puts the 20 row first. SetPaymentID repoints it to another
        ' payment while it stays on the same ledger, so the ledger still has two junctions.
        LedgerPaymentJunction.GetListByLedgerId(l.LedgerID, "PaidAmount").First().SetPaymentID(newPayment)
        Assert.Equal((l.LedgerID, 20D), LedgerPaymentJunction.GetListByPaymentId(newPayment).Select(Function(j) (j.LedgerID, j.PaidAmount)).Single())
        Assert.Equal(2, LedgerPaymentJunction.GetListByLedgerId(l.LedgerID).Count)
        ' Lowering the total to the summed 50 makes the ledger Paid, so an equal amount counts as
        ' paid.
        l.Total = 50D
        l.RefreshPaidAmount()
        Assert.True(l.Paid)
    End Sub

End Class
