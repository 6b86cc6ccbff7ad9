' Gives the data layer one place to run SQL Server queries: non-query, scalar and table reads.
' Each call opens a connection from the configured connection string unless the caller passes one.
' The connection-level methods mostly hand their work to DeadlockRetry as a lambda, and
' ExecuteScalar by SQL text also consults a module-wide cache keyed on the query string. The typed
' scalar and list helpers feed raw results through Clean, and the table helpers build DataTables
' and refresh them inside DataSets. The remaining functions build SQL text fragments, check row
' state and query the information schema.
Imports System
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Data
Imports System.Linq
Public Module DatabaseUtils

    ''' <summary>
    ''' Used only by the SQL-text overload of ExecuteScalar, so entries are keyed on the exact SQL
    ''' text; two queries that differ only in whitespace get separate entries.
    ''' </summary>
    Private ReadOnly _sqlCache As New Cache(Of Object)

    ''' <summary>
    ''' Opens a new connection for this call and disposes it before returning the rows-affected
    ''' count.
    ''' </summary>
    Public Function ExecuteNonQuery(sql As String) As Integer
        Return DeadlockRetry(Function()
                                 Using conn As New SqlConnection(My.Settings.NormevoConnectionString)
                                     conn.Open()
                                     Using sqlCmd = New SqlCommand(sql, conn)
                                         Return sqlCmd.ExecuteNonQuery()
                                     End Using
                                 End Using
                             End Function)
    End Function

    ''' <summary>
    ''' The caller owns conn: it is opened here only if it is not already open and is left open
    ''' afterwards, so several statements can share it and trans, which must belong to that
    ''' connection.
    ''' </summary>
    Public Function ExecuteNonQuery(sql As String, conn As SqlConnection, Optional trans As SqlTransaction = Nothing) As Integer
        Return DeadlockRetry(Function()
                                 If conn.State <> ConnectionState.Open Then
                                     conn.Open()
                                 End If

                                 Using sqlCmd = New SqlCommand(sql, conn, trans)
                                     Return sqlCmd.ExecuteNonQuery()
                                 End Using
                             End Function)
    End Function

    ''' <summary>
    ''' Binds the caller's command, with its parameters, to a fresh connection that is disposed on
    ''' return, so the command is left pointing at a closed connection.
    ''' </summary>
    Public Function ExecuteNonQuery(sqlCmd As SqlCommand) As Integer
        Return DeadlockRetry(Function()
                                 Using conn As New SqlConnection(My.Settings.NormevoConnectionString)
                                     sqlCmd.Connection = conn
                                     conn.Open()
                                     Return sqlCmd.ExecuteNonQuery()
                                 End Using
                             End Function)
    End Function

    ''' <summary>
    ''' Checks the cache first. On a miss the query runs, and its result is passed to SetObject
    ''' under the SQL text, whether that is Nothing for an empty result set or DBNull for a SQL
    ''' NULL.
    ''' </summary>
    Public Function ExecuteScalar(sql As String, Optional cacheSec As Integer = 0) As Object
        Dim r = _sqlCache.GetObject(sql, cacheSec)
        If r.InCache Then Return r.Value

        Return DeadlockRetry(Function()
                                 Using conn As New SqlConnection(My.Settings.NormevoConnectionString)
                                     conn.Open()
                                     Using sqlCmd = New SqlCommand(sql, conn)
                                         Dim retVal = sqlCmd.ExecuteScalar()
                                         _sqlCache.SetObject(sql, retVal)
                                         Return retVal
                                     End Using
                                 End Using
                             End Function)
    End Function

    ''' <summary>
    ''' Unlike the SQL-text overload, this one bypasses both the cache and DeadlockRetry and runs
    ''' the command once on a connection that is disposed afterwards.
    ''' </summary>
    Public Function ExecuteScalar(cmd As SqlCommand) As Object
        Using conn = New SqlConnection(My.Settings.NormevoConnectionString)
            cmd.Connection = conn
            conn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' The only typed scalar helper that lets the caller choose cacheSec; the other SQL-text
    ''' helpers pass the default of 0.
    ''' </summary>
    Public Function ExecuteScalarAsString(sql As String, Optional cacheSec As Integer = 0) As String
        Return Clean.CleanString(ExecuteScalar(sql, cacheSec))
    End Function


    Public Function ExecuteScalarAsGuid(sql As String) As Guid
        Return Clean.CleanGuid(ExecuteScalar(sql))
    End Function

    Public Function ExecuteScalarAsDate(sql As String) As Date
        Return Clean.CleanDate(ExecuteScalar(sql), DateTime.MinValue)
    End Function

    Public Function ExecuteScalarAsInteger(sql As String) As Integer
        Return Clean.CleanNumberInteger(ExecuteScalar(sql))
    End Function

    ''' <summary>
    ''' Takes the uncached command path, which TableExists and DbColumnExists use for their
    ''' parameterised counts.
    ''' </summary>
    Public Function ExecuteScalarAsInteger(cmd As SqlCommand) As Integer
        Return Clean.CleanNumberInteger(ExecuteScalar(cmd))
    End Function

    Public Function ExecuteScalarAsBoolean(sql As String) As Boolean
        Return Clean.CleanBoolean(ExecuteScalar(sql), False)
    End Function

    Public Function ExecuteScalarAsDecimal(sql As String) As Decimal
        Return Clean.CleanNumber(ExecuteScalar(sql))
    End Function

#Region "GetDataTable, Add Table To DataSet, GetDataRow"
    ''' <summary>
    ''' Keeps the existing DataTable object when the name is already present, so anything holding a
    ''' reference to it sees the refreshed rows rather than a replaced table.
    ''' </summary>
    Public Sub AddOrRefreshDataTableInDataSet(ds As DataSet, tableName As String, sql As String)
        If ds.Tables.Contains(tableName) Then
            RefreshDataTable(ds.Tables(tableName), sql)
        Else
            Dim dt As DataTable = GetDataTable(sql)
            dt.TableName = tableName
            ds.Tables.Add(dt)
        End If
    End Sub

    ''' <summary>
    ''' AddWithKey copies the primary key and column constraints from the result schema, so
    ''' Rows.Find and key checks work on the returned table. With schemaOnly the table gets columns
    ''' but no rows.
    ''' </summary>
    Public Function GetDataTable(sql As String, Optional schemaOnly As Boolean = False) As DataTable
        Return DeadlockRetry(Function()
                                 Dim dt = New DataTable()
                                 Using conn As New SqlConnection(My.Settings.NormevoConnectionString)
                                     Using sqlDa = New SqlDataAdapter(sql, conn)
                                         sqlDa.MissingSchemaAction = MissingSchemaAction.AddWithKey
                                         If schemaOnly Then
                                             sqlDa.FillSchema(dt, SchemaType.Mapped)
                                         Else
                                             sqlDa.Fill(dt)
                                         End If
                                     End Using
                                 End Using
                                 Return dt
                             End Function)
    End Function

    ''' <summary>
    ''' Fill opens conn if it is closed and closes it again afterwards, but leaves an already open
    ''' connection open. The transaction is set on the select command because SQL Server rejects
    ''' commands on a connection with a pending local transaction unless they carry it. Unlike the
    ''' other overloads, no key information is added.
    ''' </summary>
    Public Function GetDataTable(sql As String, conn As SqlConnection, Optional trans As SqlTransaction = Nothing) As DataTable
        Return DeadlockRetry(Function()
                                 Dim dt = New DataTable()
                                 Using sqlDA = New SqlDataAdapter(sql, conn)
                                     sqlDA.SelectCommand.Transaction = trans
                                     sqlDA.Fill(dt)
                                 End Using
                                 Return dt
                             End Function)
    End Function

    ''' <summary>
    ''' Attaches the caller's command to a new connection, which Fill opens and closes around the
    ''' read.
    ''' </summary>
    Public Function GetDataTable(sqlCmd As SqlCommand) As DataTable
        Return DeadlockRetry(Function()
                                 Dim dt = New DataTable()
                                 Using conn As New SqlConnection(My.Settings.NormevoConnectionString)
                                     sqlCmd.Connection = conn
                                     Using sqlDA = New SqlDataAdapter(sqlCmd)
                                         sqlDA.MissingSchemaAction = MissingSchemaAction.AddWithKey
                                         sqlDA.Fill(dt)
                                     End Using
                                 End Using
                                 Return dt
                             End Function)
    End Function

    ''' <summary>
    ''' Builds a fresh table from sql and copies it into dt through MergeNewTable, which rewrites dt
    ''' only when the contents differ.
    ''' </summary>
    Public Sub RefreshDataTable(dt As DataTable, sql As String)
        DeadlockRetry(Sub()
                          Dim refreshDt = GetDataTable(sql)
                          MergeNewTable(refreshDt, dt)
                      End Sub)
    End Sub

    ''' <summary>
    ''' Returns origDt untouched when TablesDiffer finds no difference, including when both are
    ''' Nothing; when only origDt is Nothing, newDt itself is returned.
    ''' </summary>
    Public Function MergeNewTable(newDt As DataTable, origDt As DataTable) As DataTable
        If Not TablesDiffer(newDt, origDt) Then Return origDt
        If origDt Is Nothing Then Return newDt

        ' A table with no columns makes TablesDiffer throw on Columns(0) and so report a
        ' difference, which is why such a table reaches this point and receives newDt's column
        ' names and types.
        If origDt.Columns.Count = 0 Then
            'this is an empty table
            origDt.TableName = newDt.TableName
            For Each dc As DataColumn In newDt.Columns
                Dim nDc As DataColumn = New DataColumn(dc.ColumnName, dc.DataType)
                origDt.Columns.Add(nDc)
            Next
        End If

        ' Rows are copied by position through ItemArray, so origDt's columns must match newDt's in
        ' order and type. AcceptChanges then marks every copied row Unchanged so an adapter would
        ' not treat them as inserts.
        origDt.Clear()
        For Each dr As DataRow In newDt.Rows
            origDt.Rows.Add(dr.ItemArray)
        Next
        origDt.AcceptChanges()

        Return origDt
    End Function

    ''' <summary>
    ''' Both tables are sorted on their first column before rows are compared by position, so the
    ''' source row order does not matter but the first column should identify rows. Example: with
    ''' three rows and two columns in each, row 0 of each sorted view is compared, then row 1,
    ''' stopping at the first mismatch. Any exception, such as a table with no columns, counts as a
    ''' difference.
    ''' </summary>
    Public Function TablesDiffer(ByRef dt1 As DataTable, ByRef dt2 As DataTable) As Boolean
        If dt1 Is Nothing And dt2 Is Nothing Then Return False
        If dt1 Is Nothing OrElse dt2 Is Nothing Then Return True

        Dim retVal As Boolean = False
        Try
            Dim dv1 As DataView = New DataView(dt1, "", dt1.Columns(0).ColumnName, DataViewRowState.CurrentRows)
            Dim dv2 As DataView = New DataView(dt2, "", dt2.Columns(0).ColumnName, DataViewRowState.CurrentRows)
            If dv1.Count <> dv2.Count Then Return True
            If dt1.Columns.Count <> dt2.Columns.Count Then Return True
            For i As Integer = 0 To dv1.Count - 1
                If RowsDiffer(dv1(i).Row, dv2(i).Row) Then
                    retVal = True
                    Exit For
                End If
            Next i
        Catch ex As Exception
            Return True
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Uses dr1's column count, relying on TablesDiffer having already checked that both tables
    ''' have the same count. Values compare through Equals, so two DBNull values are equal, while an
    ''' Integer 1 and a Long 1 differ because Equals checks the boxed type.
    ''' </summary>
    Private Function RowsDiffer(ByVal dr1 As DataRow, ByVal dr2 As DataRow) As Boolean
        Dim dt As DataTable = dr1.Table
        For col As Integer = 0 To dt.Columns.Count - 1
            If dr1(col) Is Nothing And dr2(col) Is Nothing Then
                Continue For
            ElseIf dr1(col) Is Nothing Then
                Return True
            ElseIf Not dr1(col).Equals(dr2(col)) Then
                Return True
            End If
        Next col
        Return False
    End Function


    ''' <summary>
    ''' DataSet.Tables.Add throws if a table named tableName already exists;
    ''' AddOrRefreshDataTableInDataSet handles that case.
    ''' </summary>
    Public Sub AddDataTableToDataSet(ds As DataSet, tableName As String, sql As String)
        Dim dt As DataTable = GetDataTable(sql)
        dt.TableName = tableName
        ds.Tables.Add(dt)
    End Sub
    Public Sub AddDataTableToDataSet(ds As DataSet, tableName As String, sqlCmd As SqlCommand)
        Dim dt As DataTable = GetDataTable(sqlCmd)
        dt.TableName = tableName
        ds.Tables.Add(dt)
    End Sub

    ''' <summary>
    ''' Returns the first row, or Nothing when the query yields none; the row stays attached to its
    ''' table, so the other rows remain reachable through its Table property.
    ''' </summary>
    Public Function GetDataRow(sql As String) As DataRow
        Dim dt = GetDataTable(sql)
        If dt.Rows.Count = 0 Then Return Nothing
        Return dt.Rows(0)
    End Function

    Public Function GetDataRow(sqlCmd As SqlCommand) As DataRow
        Dim dt = GetDataTable(sqlCmd)
        If dt.Rows.Count = 0 Then Return Nothing
        Return dt.Rows(0)
    End Function


    ''' <summary>
    ''' fieldName must be a column in the result or the DataRow indexer throws; each value goes
    ''' through Clean.CleanString.
    ''' </summary>
    Public Function GetListOfString(sql As String, fieldName As String) As List(Of String)
        Dim dt = GetDataTable(sql)
        If dt.Rows.Count = 0 Then Return New List(Of String)
        Return dt.Rows.Cast(Of DataRow).Select(Function(dr) Clean.CleanString(dr(fieldName))).ToList()
    End Function

    Public Function GetListOfGuid(sql As String, fieldName As String) As List(Of Guid)
        Dim dt = GetDataTable(sql)
        If dt.Rows.Count = 0 Then Return New List(Of Guid)
        Return dt.Rows.Cast(Of DataRow).Select(Function(dr) Clean.CleanGuid(dr(fieldName))).ToList()
    End Function

#End Region

    ''' <summary>
    ''' Derives the key column name from the table name by convention. Example: Orders loses its
    ''' trailing s and gives OrderID, while Staff keeps its name and gives StaffID. Names in
    ''' irregularFieldNames get their mapped value, and LedgerPaymentJunction gets Nothing. Both
    ''' lookups and the lowercase s test are case-sensitive.
    ''' </summary>
    Public Function GetIdFieldName(tableName As String) As String
        Dim badTableNames = New List(Of String) From {"LedgerPaymentJunction"}
        If badTableNames.Contains(tableName) Then Return Nothing

        Dim irregularFieldNames = New Dictionary(Of String, String) From {
            {"PPpreApprovals", "PreApprovalKey"},
            {"GroupUsers", "GroupUsersID"},
            {"Sounds", "SoundsID"},
            {"PaymentClass", "PaymentClassID"},
            {"Dictionaries", "DictionaryID"}
        }

        If irregularFieldNames.ContainsKey(tableName) Then Return irregularFieldNames(tableName)

        Dim s As String = If(tableName.EndsWith("s"), tableName.Substring(0, tableName.Length - 1), tableName)

        Return $"{s}ID"
    End Function

    Public Function RowDeletedOrDetached(dr As DataRow) As Boolean
        Return dr.RowState = DataRowState.Deleted OrElse dr.RowState = DataRowState.Detached
    End Function

    Public Function RowIsValid(dr As DataRow) As Boolean
        Return Not RowIsInValid(dr)
    End Function

    Public Function RowIsInValid(dr As DataRow) As Boolean
        'return true if missing, deleted or detached
        If dr Is Nothing Then Return True
        Return RowDeletedOrDetached(dr)
    End Function

    Public Sub DeleteAllRows(dt As DataTable)
        'just deletes all non deleted rows, if they are already deleted, then GO AWAY
        For i As Integer = dt.Rows.Count - 1 To 0 Step -1
            Dim dr As DataRow = dt.Rows(i)
            If Not RowDeletedOrDetached(dr) Then
                dr.Delete()
            End If
        Next
    End Sub
    ''' <summary>
    ''' T needs a public constructor that takes one argument compatible with drIdXml, or Activator
    ''' throws MissingMethodException; DataTableToList passes each DataRow here.
    ''' </summary>
    Public Function NewOfType(Of T)(drIdXml As Object) As T
        Return Activator.CreateInstance(GetType(T), drIdXml)
    End Function

    ''' <summary>
    ''' Produces a single-quoted literal with milliseconds and a 24-hour clock, ready to place
    ''' directly in SQL text.
    ''' </summary>
    Public Function ToSqlQueryDate(d As Date) As String
        Return $"'{Format(d, "yyyy-MM-dd HH:mm:ss.fff")}'"
    End Function

    ''' <summary>
    ''' Doubles each apostrophe so the text can sit inside a single-quoted SQL literal; for example
    ''' it's becomes it''s.
    ''' </summary>
    Public Function CleanApostrophes(s As String) As String
        If s Is Nothing Then Return ""
        Return s.Replace("'", "''")
    End Function


    Public Function CreateWhereInClause(fieldName As String, guids As List(Of Guid), Optional notIn As Boolean = False) As String
        ' An empty IN list is not valid SQL, so this returns a condition between two fresh GUIDs
        ' that never matches, or with notIn one that always does.
        If guids.Count = 0 Then
            Return $"'{Guid.NewGuid()}' {If(notIn, "<>", "=")} '{Guid.NewGuid()}'"
        End If

        ' Example: fieldName Id with two GUIDs gives Id IN ('a', 'b'), each GUID in its hyphenated
        ' form, or Id NOT IN (...) when notIn is set.
        Return String.Format("{0} {1}IN ({2})", fieldName, If(notIn, "NOT ", ""),
                             String.Join(", ", guids.Select(Function(g) String.Format("'{0}'", g))))
    End Function

    Public Function CreateWhereInClause(fieldName As String, ids As List(Of String), Optional notIn As Boolean = False) As String
        ' An empty list reuses the GUID overload's constant condition, so fieldName plays no part
        ' in it. Otherwise each id is quoted after its apostrophes are doubled.
        If ids.Count = 0 Then Return CreateWhereInClause(fieldName, New List(Of Guid), notIn)
        Return String.Format("{0} {1}IN ({2})", fieldName, If(notIn, "NOT ", ""),
                             String.Join(", ", ids.Select(Function(id) $"'{CleanApostrophes(id)}'")))
    End Function

    ''' <summary>
    ''' Skips deleted or detached rows and builds each T from its DataRow through NewOfType.
    ''' </summary>
    Public Function DataTableToList(Of T)(dt As DataTable) As List(Of T)
        Return dt.Rows.Cast(Of DataRow).
            Where(Function(dr) RowIsValid(dr)).
            Select(Function(dr) NewOfType(Of T)(dr)).
            ToList()
    End Function

    Public Function TableExists(tableName As String) As Boolean
        Dim sql = "SELECT COUNT(*) FROM information_schema.tables where TABLE_NAME = @tableName"

        Using cmd As New SqlCommand(sql)
            ' Nothing is replaced by an empty string because a parameter whose value is Nothing is
            ' not sent to SQL Server, which then reports it as missing.
            cmd.Parameters.AddWithValue("@tableName", If(tableName, ""))
            ' Any positive count means a table with this name exists in some schema.
            Dim x = ExecuteScalarAsInteger(cmd)
            Return x > 0
        End Using
    End Function

    Public Function DbColumnExists(tableName As String, columnName As String) As Boolean
        Dim sql = "SELECT count(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE [TABLE_NAME] = @tableName AND [COLUMN_NAME] = @columnName"

        Using cmd As New SqlCommand(sql)
            cmd.Parameters.AddWithValue("@tableName", If(tableName, ""))
            cmd.Parameters.AddWithValue("@columnName", If(columnName, ""))
            ' Matches by name only, so a column of that name in a same-named table of any schema
            ' counts.
            Dim x = ExecuteScalarAsInteger(cmd)
            Return x > 0
        End Using
    End Function


End Module
