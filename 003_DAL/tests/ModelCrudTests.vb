''' <summary>
''' Tests the generic model base shared by Patient, Sound, LedgerPaymentJunction and others. It
''' covers loading by ID, DataRow or XML, inserting only set fields, saving only changed ones,
''' insert as new, filtered and sorted lists, delete, the max-age cache, writing DataTable changes
''' back, paging, and identity-keyed tables. Most tests tag their rows with a fresh GUID in a name
''' or module column, so their queries find only their own data. MaintenanceRow maps a model onto a
''' table by inheriting ObjectCrud and passing the table name.
''' </summary>
Public Class ModelCrudTests

    ''' <summary>
    ''' The last name defaults to a fresh GUID, so each call makes a row no other test matches.
    ''' </summary>
    Private Shared Function NewPatient(Optional lastName As String = Nothing, Optional firstName As String = "Ann") As Patient
        Dim p As New Patient With {.FirstName = firstName, .LastName = If(lastName, Guid.NewGuid().ToString("N"))}
        p.Save()
        Return p
    End Function

    <Fact>
    Public Sub NewModelInsertsOnlyItsSetFields()
        ' HarvestedEmail has no column in Patients: left Nothing, it is not sent.
        Dim p = NewPatient()
        Dim dr = GetDataRow($"SELECT * FROM Patients WHERE PatientID = '{p.PatientID}'")
        ' Notes and DOB were never set, so their columns stay NULL instead of being written with
        ' empty or default values.
        Assert.Equal(("Ann", p.LastName, True, True), (dr("FirstName"), dr("LastName"), IsDBNull(dr("Notes")), IsDBNull(dr("DOB"))))
    End Sub

    <Fact>
    Public Sub ModelLoadsByIdDataRowOrXml()
        Dim p = NewPatient()
        Dim dr = GetDataTable($"SELECT * FROM Patients WHERE PatientID = '{p.PatientID}'").Rows(0)
        ' XML attributes map to properties by name, and the DOB text is parsed into a date.
        Dim xml = $"<row PatientID=""{p.PatientID}"" FirstName=""Ann"" DOB=""2001-02-03T00:00:00"" />"
        For Each loaded In {New Patient(p.PatientID), New Patient(dr), New Patient(xml)}
            Assert.Equal((p.PatientID, "Ann"), (loaded.PatientID, loaded.FirstName))
        Next
        Assert.Equal(#2/3/2001#, New Patient(xml).DOB)
        ' Loading an unknown ID throws, with the table name in the message.
        Assert.Equal("Item not found in Patients", Assert.Throws(Of Exception)(Function() New Patient(Guid.NewGuid())).Message)
    End Sub

    <Fact>
    Public Sub SaveWritesOnlyChangedFieldsAndSaveAsNewInserts()
        Dim p = NewPatient()
        ' The Notes change made outside survives Save because only FirstName, the field changed on
        ' this object, is written.
        ExecuteNonQuery($"UPDATE Patients SET Notes = 'set elsewhere' WHERE PatientID = '{p.PatientID}'")
        p.FirstName = "Bea"
        p.Save()
        Dim back As New Patient(p.PatientID)
        Assert.Equal(("Bea", "set elsewhere"), (back.FirstName, back.Notes))
        p.PatientID = Guid.NewGuid()
        ' SaveAsNew inserts under the new ID instead of updating, leaving two rows with these
        ' names.
        p.SaveAsNew()
        Assert.Equal(2, Patient.GetList($"LastName = '{p.LastName}' AND FirstName = 'Bea'").Count)
    End Sub

    <Fact>
    Public Sub GetListAndGetOneFilterAndSort()
        Dim t = Guid.NewGuid().ToString("N")
        For Each n In {"B", "C", "A"}
            NewPatient(t, n)
        Next
        ' The second argument sets the sort order, and GetOne returns the first row in that order.
        ' With no match, GetOne gives Nothing and GetList an empty list.
        Assert.Equal({"C", "B", "A"}, Patient.GetList($"LastName = '{t}'", "FirstName DESC").Select(Function(x) x.FirstName))
        Assert.Equal("A", Patient.GetOne($"LastName = '{t}'", "FirstName").FirstName)
        Assert.Null(Patient.GetOne($"LastName = 'x{t}'"))
        Assert.Empty(Patient.GetList($"LastName = 'x{t}'"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesOnlyItsRowAndJunctionsGoByBothKeys()
        Dim ledger = Guid.NewGuid(), pays = {Guid.NewGuid(), Guid.NewGuid()}
        Dim junctions = pays.Select(Function(pay) New LedgerPaymentJunction With {.LedgerID = ledger, .PaymentID = pay}).ToList()
        junctions.ForEach(Sub(j) j.Save())
        ' A junction has no single ID, so Delete must match both LedgerID and PaymentID: deleting
        ' the first junction leaves the second.
        junctions(0).Delete()
        Assert.Equal({pays(1)}, LedgerPaymentJunction.GetListByLedgerId(ledger).Select(Function(j) j.PaymentID))
        Dim p = NewPatient()
        p.Delete()
        Assert.Null(Patient.GetOneById(p.PatientID))
    End Sub

    <Fact>
    Public Sub CachedGetterServesItsCopyUntilMaxAge()
        Dim p = NewPatient()
        Assert.Equal("Ann", Patient.GetCachedPatient(p.PatientID, 2).FirstName)
        ExecuteNonQuery($"UPDATE Patients SET FirstName = 'Bea' WHERE PatientID = '{p.PatientID}'")
        ' Within the 2-second max age the cached copy is served even though the row has changed.
        ' After it expires the row is read again.
        Assert.Equal("Ann", Patient.GetCachedPatient(p.PatientID, 2).FirstName)
        Threading.Thread.Sleep(2100)
        Assert.Equal("Bea", Patient.GetCachedPatient(p.PatientID, 2).FirstName)
    End Sub

    <Fact>
    Public Sub SaveDataTableChangesWritesAddedModifiedAndDeletedRows()
        Dim t = Guid.NewGuid().ToString("N")
        Dim sounds = {"Keep", "Gone"}.Select(Function(n) New Sound With {.Module = t, .Name = n}).ToList()
        sounds.ForEach(Sub(s) s.Save())
        Dim dt = GetDataTable($"SELECT * FROM Sounds WHERE [Module] = '{t}'")
        ' Rows.Find works here, so the table comes back keyed on SoundsID.
        dt.Rows.Find(sounds(0).SoundsID)("Name") = "Kept"
        dt.Rows.Find(sounds(1).SoundsID).Delete()
        Dim added = Guid.NewGuid()
        ' Values go in column order: the ID, two unset columns, Module and Name.
        dt.Rows.Add(added, Nothing, Nothing, t, "New")
        Sound.SaveDataTableChanges(dt)
        ' The changes are accepted once written, so nothing is left pending.
        Assert.Null(dt.GetChanges())
        Assert.Equal({"Kept", "New"}, Sound.GetList($"[Module] = '{t}'", "Name").Select(Function(s) s.Name))
        Assert.Equal(added, Sound.GetOne($"[Module] = '{t}' AND Name = 'New'").SoundsID)
    End Sub

    <Fact>
    Public Sub SaveDataTableChangesAddsJunctionRowsWithBothKeys()
        Dim ledger = Guid.NewGuid(), pay = Guid.NewGuid()
        ' Filtering on an unused ledger ID gives an empty table with the right schema to add rows
        ' to.
        Dim dt = GetDataTable($"SELECT * FROM LedgerPaymentJunction WHERE LedgerID = '{ledger}'")
        Dim dr = dt.NewRow()
        dr("LedgerID") = ledger : dr("PaymentID") = pay : dr("PaidAmount") = 12.5D
        dt.Rows.Add(dr)
        LedgerPaymentJunction.SaveDataTableChanges(dt)
        Assert.Equal((pay, 12.5D), LedgerPaymentJunction.GetListByLedgerId(ledger).Select(Function(j) (j.PaymentID, j.PaidAmount)).Single())
    End Sub

    <Fact>
    Public Sub PagedCollectionPagesThroughTheRows()
        Dim t = Guid.NewGuid().ToString("N")
        ' 450 rows are inserted in one statement, enough for two full pages of 200 and a partial
        ' third.
        ExecuteNonQuery("INSERT INTO Sounds (SoundsID, [Module], Name) VALUES " &
                        String.Join(", ", Enumerable.Range(0, 450).Select(Function(i) $"('{Guid.NewGuid()}', '{t}', 'N{i:000}')")))
        Dim pc As New PagedCollection(Of Sound)("Sounds", $"[Module] = '{t}'", "Name")
        Dim page = Function() (pc.ToString(), pc.Collection.Count, pc.Collection(0).Name)
        ' ToString shows the 1-based range of the page and the total.
        Assert.Equal(("1-200 of 450", 200, "N000"), page())
        pc.LoadNextPage()
        Assert.Equal(("201-400 of 450", 200, "N200"), page())
        pc.LoadNextPage()
        Assert.Equal(("401-450 of 450", 50, "N400", True), (pc.ToString(), pc.Collection.Count, pc.Collection(0).Name, pc.AtEnd()))
        pc.LoadNextPage()
        ' Asking for the next page at the end leaves Skip at 400, and the previous page steps back
        ' 200.
        Assert.Equal(400, pc.Skip)
        pc.LoadPreviousPage()
        Assert.Equal(("201-400 of 450", 200, "N200"), page())
        Dim unordered As New PagedCollection(Of Sound)("Sounds", $"[Module] = '{t}'")
        ' Without a sort order there is no paging: all 450 rows load, and Take and TotalCount stay
        ' 0.
        Assert.Equal((450, 0, 0), (unordered.Collection.Count, unordered.Take, unordered.TotalCount))
    End Sub

    ''' <summary>
    ''' Maintenance has an integer identity key, unlike the GUID-keyed models above.
    ''' </summary>
    Public Class MaintenanceRow
        Inherits ObjectCrud(Of MaintenanceRow)
        Public Property MaintenanceID As Integer
        Public Property ComputerName As String
        Public Sub New()
            MyBase.New("Maintenance")
        End Sub
    End Class

    <Fact>
    Public Sub NewRowOfAnIdentityTableIsUpdatedAndDeletedByItsGeneratedId()
        Dim t = Guid.NewGuid().ToString("N")
        Dim row As New MaintenanceRow With {.ComputerName = t}
        ' The first Save inserts and reads back the generated MaintenanceID, which the later Save
        ' and Delete use to find the row.
        row.Save()
        row.ComputerName = "x" & t
        row.Save()
        Assert.Equal("x" & t, ExecuteScalarAsString($"SELECT ComputerName FROM Maintenance WHERE MaintenanceID = {row.MaintenanceID}"))
        row.Delete()
        Assert.Equal(0, ExecuteScalarAsInteger($"SELECT COUNT(*) FROM Maintenance WHERE ComputerName LIKE '%{t}'"))
    End Sub

End Class
