Imports System.IO
Imports System.Reflection
Imports System.Text

Namespace Models
''' <summary>
''' Generic base class that copies a row of the table named at construction onto this instance's
''' public properties by reflection, and writes them back as INSERT, UPDATE or DELETE statements.
''' _origObject holds a T snapshot taken after each load or save. Save uses that snapshot to choose
''' update over insert, and SaveChangedFields compares against it so only edited columns are
''' written.
''' </summary>
Public Class ObjectCrud(Of T As New)
    Implements ICloneable

    ''' <summary>
    ''' Snapshot of the last loaded or saved state. Nothing means this instance has not yet loaded
    ''' or saved a record.
    ''' </summary>
    Private _origObject As T
    ''' <summary>
    ''' Set only by the constructors that take a table name; the parameterless constructor leaves it
    ''' Nothing.
    ''' </summary>
    Private ReadOnly _tableName As String

    ''' <summary>
    ''' For "local use only" objects. These cannot CRUD and are not intended for use in the  DAL
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Constructs a new class without any data 
    ''' Build one with a tablename
    ''' </summary>
    ''' <param name="tableName">the name of the table to construct the class for</param>
    Public Sub New(tableName As String)
        _tableName = tableName
    End Sub

    ''' <summary>
    ''' Constructs the new class with an existing record from the database
    '''  Build one with an ID AND a tablename
    ''' </summary>
    ''' <param name="drOrId">the Id of the item you are constructing OR a datarow OR the xml value of the item</param>
    ''' <param name="tableName">the name of the table the item is located in</param>
    Public Sub New(drOrId As Object, tableName As String)
        _tableName = tableName
        ' A Nothing drOrId yields a Nothing row, which ParseDr turns into an "Item not found"
        ' exception.
        Dim dr = GetDr(drOrId)
        ParseDr(dr, Me)
    End Sub

    Private Function GetDr(drOrIdOrXml As Object) As DataRow
        If drOrIdOrXml Is Nothing Then
            Return Nothing
        End If
        ' Dispatch goes by runtime type name. Any type whose name contains "Row" is cast to
        ' DataRow, and a String is read as XML, so an id supplied as a String is not looked up by
        ' id. Anything else is reduced to a Guid and fetched by id.
        Dim t = drOrIdOrXml.GetType().Name
        If t.Contains("Row") Then
            Return DirectCast(drOrIdOrXml, DataRow)
        End If
        If t = "String" Then
            Return ParseXmlToDr(CStr(drOrIdOrXml))
        End If
        Dim id = Clean.CleanGuid(drOrIdOrXml)
        Return GetDrFromId(id)
    End Function

    Private Function ParseXmlToDr(xml As String) As DataRow
        Dim ds As New DataSet()
        ' ReadXml infers the schema, and only the first row of the first table is used; XML that
        ' yields no rows makes Rows(0) throw.
        ds.ReadXml(New StringReader(xml))
        Return ds.Tables(0).Rows(0)
    End Function

    Private Function GetDrFromId(id As Guid) As DataRow
        ' The key column name comes from DatabaseUtils, and the Guid's text form is placed inside
        ' quotes in the WHERE clause.
        Dim idFieldName = DatabaseUtils.GetIdFieldName(_tableName)
        Return DatabaseUtils.GetDataRow(String.Format("Select * FROM {1} WHERE {2} = '{0}'", id, _tableName, idFieldName))
    End Function

    ''' <summary>
    ''' Parses a dataRow into a class. With field matching such that if the table has fields or the class 
    '''    has addtional fields they are simply skipped 
    ''' </summary>
    Public Sub ParseDr(dr As DataRow, self As Object)
        If dr Is Nothing Then Throw New Exception($"Item not found in {_tableName}")
        Dim dataColumns As DataColumnCollection = dr.Table.Columns
        Dim selfType As Type = self.GetType()
        For Each column As DataColumn In dataColumns
            ' Null columns are skipped, so the property keeps whatever value the instance already
            ' had.
            If dr(column.ColumnName).GetType().Name = "DBNull" Then Continue For
            ' Columns are matched to public properties by exact name; a column without a matching
            ' property is ignored, and so is a property without a matching column.
            Dim prop As PropertyInfo = selfType.GetProperty(column.ColumnName)
            If prop Is Nothing Then Continue For
            Dim propType = prop.PropertyType.Name
            Dim value
            ' Conversion order: matching type names are assigned directly, Guid properties go
            ' through ParseGuid, and Byte[] properties take the UTF-16 bytes of a non-binary value
            ' (the string "ab" gives 4 bytes). Everything else goes through CTypeDynamic, which
            ' throws when no conversion exists.
            If propType = dr(column.ColumnName).GetType().Name Then
                value = dr(column.ColumnName)
            ElseIf propType = "Guid" Then
                value = ParseGuid(dr(column.ColumnName))
            ElseIf propType = "Byte[]" Then
                value = Encoding.Unicode.GetBytes(dr(column.ColumnName))
            Else
                value = CTypeDynamic(dr(column.ColumnName), prop.PropertyType)
            End If
            prop.SetValue(self, value)
        Next
        ' The snapshot is taken only after every property is set, so it matches the loaded row.
        _origObject = self.Clone
    End Sub

    Private Function ParseGuid(o As Object) As Guid
        Dim s = Clean.CleanString(o, "")
        Dim g As Guid
        ' The TryParse result is ignored, so unparsable or empty text yields Guid.Empty rather
        ' than an error.
        Guid.TryParse(s, g)
        Return g
    End Function

    ''' <summary>
    ''' Checks to see if the object exists, has an ID. If it does then it saves that way, if this is a new object then it asumes this is an insert
    ''' </summary>
    Public Overridable Sub Save(Optional ignoreRendavioFields As Boolean = True)
        If _origObject IsNot Nothing Then 'this already has an Id so we know it exists, just update changed fields
            SaveChangedFields()
        Else 'the Id is empty so we know this is a new record, insert it!
            SaveNewRecord(ignoreRendavioFields)
        End If
        _origObject = CType(Clone(), T)
    End Sub

    ''' <summary>
    ''' Always inserts, even for a loaded object, then makes the inserted state the new baseline.
    ''' </summary>
    Public Sub SaveAsNew(Optional ignoreRendavioFields As Boolean = True)
        SaveNewRecord(ignoreRendavioFields)
        _origObject = CType(Clone(), T)
    End Sub

    Public Sub Delete()
        Dim query As String
        Dim cmd As New SqlClient.SqlCommand
        ' LedgerPaymentJunction is identified by the LedgerID and PaymentID pair, so both are
        ' matched. Every other table is matched on its single id column, passed as a parameter
        ' with Nothing sent as DBNull.
        Select Case _tableName
            Case "LedgerPaymentJunction"
                Dim ledgerID As Guid = CallByName(Me, "LedgerID", CallType.Get)
                Dim paymentID As Guid = CallByName(Me, "PaymentID", CallType.Get)
                query = $"DELETE FROM {_tableName} WHERE LedgerID = '{ledgerID}' AND PaymentID = '{paymentID}'"
            Case Else
                Dim idFieldName = DatabaseUtils.GetIdFieldName(_tableName)
                Dim id = CallByName(Me, idFieldName, CallType.Get)
                query = $"Delete From {_tableName} Where {idFieldName} = @IdValue"
                cmd.Parameters.AddWithValue("@IdValue", If(id, DBNull.Value))
        End Select
        cmd.CommandText = query
        DatabaseUtils.ExecuteNonQuery(cmd)
    End Sub

    Private Sub SaveNewRecord(ignoreRendavioFields As Boolean)
        Dim allFields As List(Of String) = GetAllFields()
        ' This is a substring match: any property whose name contains "Rendavio" is left out of
        ' the insert while the flag is True.
        If ignoreRendavioFields Then allFields = allFields.Where(Function(f) Not f.Contains("Rendavio")).ToList()
        Dim idFieldName As String = DatabaseUtils.GetIdFieldName(_tableName)
        Dim isIdentity As Boolean = False
        If idFieldName IsNot Nothing Then
            Dim nameOfIdDeclaredType As String = CallByName(Me, idFieldName, CallType.Get).GetType().Name
            ' An Int32 id is treated as database-generated: it is dropped from the column list and
            ' read back after the insert. Any other id type, such as Guid, is inserted with
            ' whatever value the caller set.
            isIdentity = nameOfIdDeclaredType = "Int32"
            If isIdentity Then allFields = allFields.Where(Function(f) f <> idFieldName).ToList()
        End If

        Dim fieldNames As New List(Of String)
        Dim cmd As New SqlClient.SqlCommand
        Dim paramNames As New List(Of String)
        For Each fieldName In allFields
            Dim value = CallByName(Me, fieldName, CallType.Get)
            value = CleanObj(value)
            ' Nothing and DateTime.MinValue become DBNull in CleanObj and are left out of the
            ' column list entirely, so the database decides those columns' values.
            If value Is DBNull.Value Then Continue For
            Dim paramName = $"@{fieldName}"
            paramNames.Add(paramName)
            fieldNames.Add($"[{fieldName}]")
            cmd.Parameters.AddWithValue(paramName, value)
        Next
        Dim paramStr = String.Join(", ", paramNames.ToArray)
        Dim fieldStr = String.Join(", ", fieldNames.ToArray)
        Dim query = $"INSERT INTO {_tableName} ({fieldStr}) VALUES ({paramStr})"
        cmd.CommandText = query
        If isIdentity Then
            ' The database generates the id: it is read back so later saves and deletes find the row.
            cmd.CommandText &= "; SELECT SCOPE_IDENTITY()"
            ' SCOPE_IDENTITY returns a numeric value that CInt narrows for the Int32 id property.
            ' Only this identity path is wrapped in DeadlockRetry.
            CallByName(Me, idFieldName, CallType.Set, CInt(DeadlockRetry(Function() DatabaseUtils.ExecuteScalar(cmd))))
        Else
            DatabaseUtils.ExecuteNonQuery(cmd)
        End If
    End Sub

    Private Function GetAllFields() As List(Of String)
        Dim returnList As New List(Of String)
        ' Every public readable property is a candidate column; ApplySpecialExceptions then drops
        ' per-table exclusions.
        For Each prop In [GetType]().GetProperties()
            If prop.CanRead Then
                returnList.Add(prop.Name)
            End If
        Next
        ApplySpecialExceptions(returnList)
        Return returnList
    End Function

    Private Sub ApplySpecialExceptions(allFields As List(Of String))
        'there are certain tables that need special treatment and exceptions to the rule of "save everything"
        Select Case _tableName
            Case "PatientDocuments"
                allFields.Remove("DocID") 'We don't save the DocID
            Case "AuditLog"
                ' AuditLog rows are inserted without their Details property.
                allFields.Remove("Details")
        End Select
    End Sub

    Public Sub SaveChangedFields(Optional origObject As T = Nothing)
        ' A caller-supplied baseline overrides the snapshot. When no field differs, no statement
        ' is sent.
        Dim compareObject = If(origObject Is Nothing, _origObject, origObject)
        Dim changedFields = ObjectChanges.GetChangedFields(Me, compareObject)
        If changedFields.Count = 0 Then
            Exit Sub
        End If
        Dim cmd As New SqlClient.SqlCommand
        Dim query As New StringBuilder($"UPDATE {_tableName} SET ")
        For Each fieldName In changedFields
            Dim paramName = $"@{fieldName}"
            query.Append($"[{fieldName}]={paramName}, ")
            Dim prop = Me.GetType().GetProperty(fieldName)
            Dim value = prop.GetValue(Me)
            value = CleanObj(value)
            ' Byte arrays get an explicit VarBinary parameter, so a DBNull value still carries a
            ' binary type instead of one inferred by AddWithValue.
            If prop.PropertyType.Name = "Byte[]" Then
                Dim param As New SqlClient.SqlParameter(paramName, SqlDbType.VarBinary)
                param.Value = value
                cmd.Parameters.Add(param)
            Else
                cmd.Parameters.AddWithValue(paramName, value)
            End If

        Next
        ' Removes the trailing ", " left by the loop: "SET [A]=@A, [B]=@B, " becomes "SET [A]=@A,
        ' [B]=@B".
        query.Remove(query.Length - 2, 2)
        Select Case _tableName
            Case "LedgerPaymentJunction"
                query.AppendFormat(" Where LedgerID = '{0}' AND PaymentID = '{1}'",
                                   Clean.CleanGuid(CallByName(Me, "LedgerID", CallType.Get)),
                                   Clean.CleanGuid(CallByName(Me, "PaymentID", CallType.Get)))
            Case Else
                Dim idFieldName = DatabaseUtils.GetIdFieldName(_tableName)
                Dim idObj = CallByName(Me, idFieldName, CallType.Get)
                ' Guid ids pass through Clean.CleanGuid, while other id types such as Int32 are
                ' bound as they are. @WhereIdValue is kept separate from the SET parameters, which
                ' are named after fields.
                Dim idValue As Object = If(idObj.GetType().Name = "Guid", CObj(Clean.CleanGuid(idObj)), idObj)
                query.AppendFormat(" Where {0} = @WhereIdValue", idFieldName)
                cmd.Parameters.AddWithValue("@WhereIdValue", idValue)
        End Select
        cmd.CommandText = query.ToString
        DatabaseUtils.ExecuteNonQuery(cmd)
    End Sub

    ''' <summary>
    ''' Maps values for SQL parameters: Nothing and DateTime.MinValue become DBNull, strings pass
    ''' through Clean.CleanForXml, and all other values are returned unchanged.
    ''' </summary>
    Private Shared Function CleanObj(o) As Object
        If o Is Nothing Then Return DBNull.Value
        Select Case o.GetType().Name
            Case "DateTime"
                Return If(CDate(o) = DateTime.MinValue, DBNull.Value, o)
            Case "String"
                Return Clean.CleanForXml(CStr(o))
            Case Else
                Return o
        End Select
    End Function


    Public Function Clone() As Object Implements ICloneable.Clone
        ' Builds a new T and copies each readable property of this instance onto it by name. Save
        ' and ParseDr store the result as the change-tracking snapshot.
        Dim o As New T
        For Each prop In [GetType]().GetProperties()
            If prop.CanRead Then
                CallByName(o, prop.Name, CallType.Set, prop.GetValue(Me, Nothing))
            End If
        Next
        Return o
    End Function


    Public Function GetAuditLogDetails(newObject As T, auditLogId As Guid) As List(Of AuditLogDetail)
        ' Fields are chosen by comparing the snapshot with newObject, but old values are read from
        ' Me. The two agree only while Me is unchanged since its last load or save.
        Dim changedFields = ObjectChanges.GetChangedFields(_origObject, newObject)
        Dim alList As New List(Of AuditLogDetail)
        For Each f In changedFields
            ' The id column is flagged so that AuditLogDetail can record it differently from
            ' ordinary values.
            Dim isId = (DatabaseUtils.GetIdFieldName(_tableName) = f)
            Dim detail As New AuditLogDetail With {
                .AuditLogID = auditLogId,
                .ColumnName = f
            }
            detail.SetOldValue(CallByName(Me, f, CallType.Get), isId)
            detail.SetNewValue(CallByName(newObject, f, CallType.Get), isId)
            alList.Add(detail)
        Next
        Return alList
    End Function

    Public Function GetAuditLogDetails(auditLogId As Guid, auditType As AuditTypes) As List(Of AuditLogDetail)
        ' Produces one detail per field for a whole-record entry. Nothing values are skipped,
        ' DateTime.MinValue is recorded as Nothing, Create fills only the new value and Delete
        ' only the old one.
        Dim allFields = GetAllFields()
        Dim alList As New List(Of AuditLogDetail)
        For Each f In allFields
            Dim value = CallByName(Me, f, CallType.Get)
            If value Is Nothing Then
                Continue For
            End If
            If value.GetType().Name = "DateTime" Then
                value = If(CDate(value) = Date.MinValue, Nothing, value)
            End If
            Dim isId As Boolean = (DatabaseUtils.GetIdFieldName(_tableName) = f)
            Dim detail As New AuditLogDetail With {
                .AuditLogID = auditLogId,
                .ColumnName = f
            }
            Select Case auditType
                Case AuditTypes.Create
                    detail.SetNewValue(value, isId)
                Case AuditTypes.Delete
                    detail.SetOldValue(value, isId)
            End Select
            alList.Add(detail)
        Next
        Return alList
    End Function

    ''' <summary>
    ''' Selects which side of each AuditLogDetail the whole-record GetAuditLogDetails overload
    ''' fills.
    ''' </summary>
    Public Enum AuditTypes
        Create
        [Delete]
    End Enum

End Class
End Namespace
