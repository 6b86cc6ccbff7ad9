Imports System.ComponentModel
Imports System.Data.SqlClient

Public Class DatabaseUtilsDbTests

    ''' <summary>
    ''' Inserts a BankAccounts row with literal SQL and returns its new key.
    ''' </summary>
    Private Shared Function NewAccount(name As String, type As String) As Guid
        Dim id = Guid.NewGuid()
        ExecuteNonQuery($"INSERT INTO BankAccounts (BankAccountID, AccountName, AccountType) VALUES ('{id}', '{name}', '{type}')")
        Return id
    End Function

    <Fact>
    Public Sub ExecuteNonQueryInItsThreeForms()
        Dim id = NewAccount("a", "t")
        Dim sql = $"SELECT AccountName FROM BankAccounts WHERE BankAccountID = '{id}'"
        ' Sets UserConnectionString, which the test then opens itself so it can control the
        ' transaction.
        InitializeUserConnection(SqlUsers.SlApps.Workstation, False)
        Using conn As New SqlConnection(UserConnectionString)
            conn.Open()
            Using trans = conn.BeginTransaction()
                ' This overload runs on the given connection inside the given transaction and
                ' returns the number of rows affected.
                Assert.Equal(1, ExecuteNonQuery($"UPDATE BankAccounts SET AccountName = 'b' WHERE BankAccountID = '{id}'", conn, trans))
                trans.Rollback()
            End Using
            ' After the rollback, the connection is still open and a separate read still sees "a".
            Assert.Equal((ConnectionState.Open, "a"), (conn.State, ExecuteScalarAsString(sql)))
        End Using
        ' The command carries no connection, so ExecuteNonQuery supplies one; @id binds the Guid
        ' directly.
        Dim cmd As New SqlCommand("UPDATE BankAccounts SET AccountName = @n WHERE BankAccountID = @id")
        cmd.Parameters.AddWithValue("@n", "c")
        cmd.Parameters.AddWithValue("@id", id)
        Assert.Equal((1, "c"), (ExecuteNonQuery(cmd), ExecuteScalarAsString(sql)))
    End Sub

    <Fact>
    Public Sub TypedScalarsConvertAndTheCachedOneWaitsCacheSec()
        Dim id = Guid.NewGuid()
        ExecuteNonQuery($"INSERT INTO Ledgers (LedgerID, Total, Quantity, Paid, LedgerDate) VALUES ('{id}', 12.5, 3, 1, '2024-05-06 07:08:09')")
        Dim q = Function(col As String) $"SELECT {col} FROM Ledgers WHERE LedgerID = '{id}'"
        ' Each typed scalar converts its column: the key to Guid, Total to Decimal, Quantity to
        ' Integer from text or from a SqlCommand, and Paid's 1 to True.
        Assert.Equal((id, 12.5D, 3, 3, True), (ExecuteScalarAsGuid(q("LedgerID")), ExecuteScalarAsDecimal(q("Total")), ExecuteScalarAsInteger(q("Quantity")),
                                              ExecuteScalarAsInteger(New SqlCommand(q("Quantity"))), ExecuteScalarAsBoolean(q("Paid"))))
        Assert.Equal(#5/6/2024 7:08:09 AM#, ExecuteScalarAsDate(q("LedgerDate")))
        ' Total reads back as "12.50", with the column's two decimal places.
        Assert.Equal("12.50", ExecuteScalarAsString(q("Total"), 10))
        ExecuteNonQuery($"UPDATE Ledgers SET Total = 1 WHERE LedgerID = '{id}'")
        ' After the update, the call with cacheSec 10 still returns the earlier "12.50", while the
        ' call without it reads "1.00".
        Assert.Equal(("12.50", "1.00"), (ExecuteScalarAsString(q("Total"), 10), ExecuteScalarAsString(q("Total"))))
    End Sub

    <Fact>
    Public Sub TablesRowsAndListsComeWithTheirKeys()
        ' A fresh 32-hex-digit tag used as AccountType keeps this test's rows apart from others.
        Dim t = Guid.NewGuid().ToString("N")
        Dim x = NewAccount("x", t), y = NewAccount("y", t)
        Dim sql = $"SELECT * FROM BankAccounts WHERE AccountType = '{t}' ORDER BY AccountName"
        Dim dt = GetDataTable(sql)
        ' GetDataTable sets the primary key, so Rows.Find locates a row by its Guid.
        Assert.Equal(("BankAccountID", "y"), (dt.PrimaryKey.Single().ColumnName, dt.Rows.Find(y)("AccountName")))
        Dim schema = GetDataTable(sql, True)
        ' Passing True returns the columns with no rows.
        Assert.Equal((0, 3), (schema.Rows.Count, schema.Columns.Count))
        ' GetDataRow gives the first row in query order, and Nothing when no row matches.
        Assert.Equal("x", GetDataRow(sql)("AccountName"))
        Assert.Null(GetDataRow($"SELECT * FROM BankAccounts WHERE AccountType = 'x{t}'"))
        Assert.Equal({"x", "y"}, GetListOfString(sql, "AccountName"))
        Assert.Equal({x, y}, GetListOfGuid(sql, "BankAccountID"))
        Dim inSql = Function(ids As List(Of Guid)) $"SELECT BankAccountID FROM BankAccounts WHERE {CreateWhereInClause("BankAccountID", ids)}"
        Assert.Equal({y}, GetListOfGuid(inSql(New List(Of Guid) From {y}), "BankAccountID"))
        ' An empty list gives a clause that matches no row.
        Assert.Empty(GetListOfGuid(inSql(New List(Of Guid)), "BankAccountID"))
        Dim ofT = Function(clause As String) GetListOfGuid($"SELECT BankAccountID FROM BankAccounts WHERE AccountType = '{t}' AND {clause} ORDER BY AccountName", "BankAccountID")
        ' With the third argument True, an empty list instead gives a clause that matches every
        ' row, for Guid and String lists alike.
        Assert.Equal({x, y}, ofT(CreateWhereInClause("BankAccountID", New List(Of Guid), True)))
        Assert.Equal({x, y}, ofT(CreateWhereInClause("AccountName", New List(Of String), True)))
        Assert.Empty(ofT(CreateWhereInClause("AccountName", New List(Of String))))
        Dim ds As New DataSet()
        AddOrRefreshDataTableInDataSet(ds, "Accounts", sql)
        Dim held = ds.Tables("Accounts")
        NewAccount("z", t)
        AddOrRefreshDataTableInDataSet(ds, "Accounts", sql)
        ' The refresh reloads the same DataTable in place, so a reference held from the first call
        ' sees the third row.
        Assert.Equal((held, 3), (ds.Tables("Accounts"), held.Rows.Count))
    End Sub

    <Fact>
    Public Sub TableAndColumnExistenceChecks()
        ' Nothing as a table name gives False rather than an error.
        Assert.Equal((True, False, False), (TableExists("Patients"), TableExists("NoSuchTable"), TableExists(Nothing)))
        Assert.Equal((True, False), (DbColumnExists("Patients", "LastName"), DbColumnExists("Patients", "NoSuchColumn")))
    End Sub

    <Fact>
    Public Sub LongSqlQueryUpdatesInBatchesAndReports()
        Dim t = Guid.NewGuid().ToString("N")
        ExecuteNonQuery("INSERT INTO Sounds (SoundsID, Name) VALUES " & String.Join(", ", Enumerable.Range(0, 5).Select(Function(i) $"('{Guid.NewGuid()}', 'old{t}')")))
        Dim run = Function(cancelOnFirst As Boolean)
                      ' Renames Name from OldValue to Value on Sounds rows, at most ChunkSize rows
                      ' per batch, keyed by SoundsID.
                      Dim q As New LongSqlQuery With {.TableName = "Sounds", .IdName = "SoundsID", .Key = "Name", .OldValue = $"old{t}", .Value = $"new{t}", .ChunkSize = 2}
                      Dim log As New List(Of String)
                      AddHandler q.ProgressUpdate, Sub(a As ProgressChangedEventArgs)
                                                       log.Add($"{a.ProgressPercentage} {a.UserState}")
                                                       ' Cancelling inside the first progress event stops
                                                       ' the run after that batch.
                                                       If cancelOnFirst AndAlso log.Count = 1 Then q.Cancel()
                                                   End Sub
                      Dim count = q.Execute()
                      Return $"{count}: {String.Join(" | ", log)}"
                  End Function
        ' First run: one batch, 2 of 5, gives 40 percent; the cancel is then reported at that
        ' percentage, and 2 rows count as changed.
        Assert.Equal("2: 40 2 of 5 | 40 Cancelling... | 40 Cancelled", run(True))
        ' The second run finds the 3 rows left: 2 of 3 reports 66, the fraction truncated, then 3
        ' of 3 is reported at 100 twice.
        Assert.Equal("3: 66 2 of 3 | 100 3 of 3 | 100 3 of 3", run(False))
        ' A third run finds nothing left, changes 0 rows and reports "Up to date" at 100.
        Assert.Equal("0: 100 Up to date", run(False))
        Assert.Equal(5, ExecuteScalarAsInteger($"SELECT COUNT(*) FROM Sounds WHERE Name = 'new{t}'"))
    End Sub

    <Fact>
    Public Sub DescriptorsRenderTheRowAsText()
        ' FirstName is unset, so the "Ann" in the descriptor comes from KnownAs.
        Dim p As New Patient With {.KnownAs = "Ann", .LastName = "Lee"}
        p.Save()
        Dim u As New User With {.Username = "alee"}
        u.Save()
        Dim l As New Ledger With {.PatientID = p.PatientID, .LedgerDate = #3/4/2024 5:06:07 AM#}
        l.Save()
        Dim pay = Guid.NewGuid()
        ExecuteNonQuery($"INSERT INTO Payments (PaymentID, [Date]) VALUES ('{pay}', '2024-03-05 01:02:03')")
        Dim j As New LedgerPaymentJunction With {.LedgerID = l.LedgerID, .PaymentID = pay}
        j.Save()
        Dim d = Function(table As String, id As Guid) TableDescription.GetDescriptorFromTableName(table, id)
        ' Users are described by Username, and GetDescriptor resolves column DoctorID to that same
        ' Users description.
        Assert.Equal(("Ann Lee", "alee", "alee"), (d("Patients", p.PatientID), d("Users", u.UserID), TableDescription.GetDescriptor("DoctorID", u.UserID)))
        ' Ledgers are described by the patient's name and LedgerDate as yyyy-MM-dd HH:mm:ss.
        Assert.Equal("Ann Lee 2024-03-04 05:06:07", d("Ledgers", l.LedgerID))
        ' The junction takes both keys and combines the ledger's patient name, the word Ledger and
        ' the payment's date.
        Assert.Equal("Ann Lee Ledger 2024-03-05 01:02:03", TableDescription.GetDescriptorFromTableName("LedgerPaymentJunction", l.LedgerID, pay))
        ' A table with no descriptor rule gives Nothing.
        Assert.Null(d("Unlisted", p.PatientID))
        Dim product As New Product With {.ProductName = "Knee brace"}
        product.Save()
        Dim shift = Guid.NewGuid(), dictionary = Guid.NewGuid()
        ExecuteNonQuery($"INSERT INTO Shifts (ShiftID, ShiftName) VALUES ('{shift}', 'Early')")
        ExecuteNonQuery($"INSERT INTO Dictionaries (DictionaryID, Name) VALUES ('{dictionary}', 'Knee')")
        Assert.Equal(("Knee brace", "Early", "Knee"), (d("Products", product.ProductID), d("Shifts", shift), d("Dictionaries", dictionary)))
        Dim fund = Guid.NewGuid(), provider = Guid.NewGuid(), stocktake = Guid.NewGuid()
        ExecuteNonQuery($"INSERT INTO HicapsFunds (ID, FundName) VALUES ('{fund}', 'Fund')")
        ExecuteNonQuery($"INSERT INTO HicapsProvider (ID, ProviderName) VALUES ('{provider}', 'Dr Lee')")
        ExecuteNonQuery($"INSERT INTO Stocktakes (StocktakeID, DatePerformed) VALUES ('{stocktake}', '2024-03-05 01:02:03')")
        ' Stocktakes are described by the prefix "Date performed" followed by the date.
        Assert.Equal(("Fund", "Dr Lee", "Date performed 2024-03-05 01:02:03"), (d("HicapsFunds", fund), d("HicapsProvider", provider), d("Stocktakes", stocktake)))
    End Sub

End Class
