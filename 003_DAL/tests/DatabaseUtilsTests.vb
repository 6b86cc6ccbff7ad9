''' <summary>
''' Tests the shared database helpers: deriving a table's ID column name, building SQL IN and NOT IN
''' clauses from lists, comparing two DataTables regardless of row order, and merging a new table's
''' rows into an existing one. Tbl builds the tables for the comparison and merge tests. Each table
''' has an Id column, which is Integer unless another type is passed, and a Name column. It holds
''' one row per comma-separated id.
''' </summary>
Public Class DatabaseUtilsTests

    ''' <summary>
    ''' The expected names follow no single rule. Orders and Classes lose one trailing s, but
    ''' ORDERS, Sounds and GroupUsers keep theirs, so check any new table against these cases.
    ''' PPpreApprovals maps to a key not ending in ID. LedgerPaymentJunction, which the CRUD tests
    ''' treat as keyed by two IDs, gives Nothing.
    ''' </summary>
    <Theory>
    <InlineData("Orders", "OrderID")>
    <InlineData("Staff", "StaffID")>
    <InlineData("ORDERS", "ORDERSID")>
    <InlineData("Classes", "ClasseID")>
    <InlineData("Sounds", "SoundsID")>
    <InlineData("PaymentClass", "PaymentClassID")>
    <InlineData("GroupUsers", "GroupUsersID")>
    <InlineData("PPpreApprovals", "PreApprovalKey")>
    <InlineData("LedgerPaymentJunction", Nothing)>
    Public Sub GetIdFieldNameDropsOneTrailingS(tableName As String, expected As String)
        Assert.Equal(expected, GetIdFieldName(tableName))
    End Sub

    <Fact>
    Public Sub CreateWhereInClauseListsQuotedIds()
        Dim a = Guid.NewGuid(), b = Guid.NewGuid()
        Assert.Equal($"ID IN ('{a}', '{b}')", CreateWhereInClause("ID", New List(Of Guid) From {a, b}))
        Assert.Equal($"ID NOT IN ('{a}')", CreateWhereInClause("ID", New List(Of Guid) From {a}, True))
        ' Single quotes inside string values are doubled, and strings are quoted the same way as
        ' Guids.
        Assert.Equal("N NOT IN ('it''s', 'x')", CreateWhereInClause("N", New List(Of String) From {"it's", "x"}, True))
        ' An empty list yields an equality between two different quoted 36-character strings, so
        ' the clause matches no row.
        Dim m = Text.RegularExpressions.Regex.Match(CreateWhereInClause("ID", New List(Of Guid)), "^'(.{36})' = '(.{36})'$")
        Assert.True(m.Success AndAlso m.Groups(1).Value <> m.Groups(2).Value)
    End Sub

    Private Shared Function Tbl(ids As String, Optional idType As Type = Nothing) As DataTable
        Dim dt As New DataTable("T")
        dt.Columns.Add("Id", If(idType, GetType(Integer)))
        dt.Columns.Add("Name")
        ' RemoveEmptyEntries makes an empty id list give a table with both columns but no rows.
        For Each id In ids.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
            dt.Rows.Add(id, "n" & id)
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Rows are compared as sets of values: 1,2 against 2,1 match, 1,2 against 1,3 or against 1
    ''' differ, and two empty tables with the same columns match.
    ''' </summary>
    <Theory>
    <InlineData("1,2", "2,1", False)>
    <InlineData("1,2", "1,3", True)>
    <InlineData("1,2", "1", True)>
    <InlineData("", "", False)>
    Public Sub TablesDifferIgnoresRowOrder(a As String, b As String, expected As Boolean)
        Assert.Equal(expected, TablesDiffer(Tbl(a), Tbl(b)))
    End Sub

    <Fact>
    Public Sub TablesDifferEdgeCases()
        Assert.False(TablesDiffer(Nothing, Nothing))
        Assert.True(TablesDiffer(Tbl("1"), Nothing))
        ' Two tables without columns still count as different, unlike the two empty Tbl tables
        ' that do have columns.
        Assert.True(TablesDiffer(New DataTable(), New DataTable()))
        ' The same value in a Long column and in an Integer column differs, so the column type is
        ' part of the comparison.
        Assert.True(TablesDiffer(Tbl("1", GetType(Long)), Tbl("1")))
        Dim wider = Tbl("1")
        wider.Columns.Add("X")
        Assert.True(TablesDiffer(wider, Tbl("1")))
        ' Rows marked Deleted are left out, so 1,2,3 with its third row deleted equals 1,2.
        Dim withDeleted = Tbl("1,2,3")
        withDeleted.AcceptChanges()
        withDeleted.Rows(2).Delete()
        Assert.False(TablesDiffer(withDeleted, Tbl("1,2")))
    End Sub

    <Fact>
    Public Sub MergeNewTableReplacesRowsInPlace()
        Dim orig = Tbl("1,2")
        ' The existing table object is returned with its rows replaced by the new ones, and
        ' GetChanges gives Nothing afterwards, so no edits are left pending.
        Assert.Same(orig, MergeNewTable(Tbl("3"), orig))
        Assert.Equal({3}, orig.Rows.Cast(Of DataRow).Select(Function(r) r("Id")))
        Assert.Null(orig.GetChanges())
        Dim empty As New DataTable()
        ' A table with no columns takes on the new table's schema before receiving its rows.
        MergeNewTable(Tbl("4"), empty)
        Assert.Equal({"Id", "Name"}, empty.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal(4, empty.Rows(0)("Id"))
        Dim fresh = Tbl("5")
        ' With no existing table the new one itself comes back. When both arguments are the same
        ' object, it is returned with its rows still in the Added state.
        Assert.Same(fresh, MergeNewTable(fresh, Nothing))
        Dim same = Tbl("5")
        Assert.Same(same, MergeNewTable(fresh, same))
        Assert.Equal(DataRowState.Added, same.Rows(0).RowState)
    End Sub

End Class
