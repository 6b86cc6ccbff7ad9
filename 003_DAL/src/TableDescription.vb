''' <summary>
''' Builds a readable description of one database row by selecting a per-table SQL expression for
''' the row's key. A shared registry, filled on first use, pairs each table with its key columns and
''' a descriptor expression, which may be a column, a concatenation or a correlated subquery.
''' Callers either give a table name, whose key columns come from GetIdFieldNames, or give key
''' column names straight to GetDescriptor. GetDescriptor picks the registry entry, quotes the ids
''' into a SELECT and returns the result through DatabaseUtils.ExecuteScalarAsString.
''' </summary>
Public Class TableDescription
  ''' <summary>
  ''' Column names matched when no table name is given; they default to the key column names.
  ''' </summary>
  Private Property FieldName1 As String
  Private Property FieldName2 As String
  Private ReadOnly _idName1 As String
  Private ReadOnly _idName2 As String
  Private ReadOnly _tableName As String
  Private ReadOnly _descriptorName As String
  ''' <summary>
  ''' Nothing until InitTableDescriptions runs; being non-Nothing is what stops it from refilling.
  ''' </summary>
  Private Shared _tableDescriptions As List(Of TableDescription)
  ''' <summary>
  ''' Only the keys matter, as the set of described tables; it is filled by the constructor, so it
  ''' stays empty until the registry is built.
  ''' </summary>
  Private Shared _tablesWithDescription As New Dictionary(Of String, String)

  Private Sub New(tableName As String, idName1 As String, descriptorName As String,
              Optional fieldName1 As String = Nothing, Optional fieldName2 As String = Nothing,
              Optional idName2 As String = Nothing)
    _tableName = tableName
    _idName1 = idName1
    _idName2 = idName2
    _descriptorName = descriptorName
    Me.FieldName1 = If(fieldName1 Is Nothing, idName1, fieldName1)
    Me.FieldName2 = If(fieldName2 Is Nothing, idName2, fieldName2)
    ' The ContainsKey check lets one table appear in several entries without Add throwing.
    If Not _tablesWithDescription.ContainsKey(tableName) Then _tablesWithDescription.Add(tableName, Nothing)

  End Sub

  Private Shared Sub InitTableDescriptions()
    If _tableDescriptions IsNot Nothing Then Return
    _tableDescriptions = New List(Of TableDescription)
    With _tableDescriptions
      .Add(New TableDescription("AppointmentTypes", "AppointmentTypeID", "AppointmentName"))
      .Add(New TableDescription("BankAccounts", "BankAccountID", "AccountName"))
      .Add(New TableDescription("CarePrograms", "CareProgramID", "Name"))
      ' Descriptor text goes into the SELECT list verbatim, so a subquery can refer to the outer
      ' table by name, as CareProgramDetails.CareProgramID does here.
      .Add(New TableDescription("CareProgramDetails", "CareProgramDetailID", "'Care program ' + (Select Name FROM CarePrograms WHERE CareProgramID = CareProgramDetails.CareProgramID)"))
      .Add(New TableDescription("ClinicalEvents", "ClinicalEventID", "EventName"))
      .Add(New TableDescription("Days", "DayID", "Day"))
      .Add(New TableDescription("Dictionaries", "DictionaryID", "Name"))
      .Add(New TableDescription("DictionaryHeadings", "DictionaryHeadingID", "DictionaryHeading"))
      .Add(New TableDescription("DocumentTemplates", "DocumentTemplateID", "Name"))
      .Add(New TableDescription("DocumentTemplateTypes", "DocumentTemplateTypeID", "Name"))
      .Add(New TableDescription("EmailSMSTemplates", "EmailSMSTemplateID", "Name"))
      .Add(New TableDescription("Groups", "GroupID", "GroupName"))
      .Add(New TableDescription("HicapsFunds", "ID", "FundName"))
      .Add(New TableDescription("HicapsProvider", "ID", "ProviderName"))
      .Add(New TableDescription("Homepages", "Homepage", "Homepage"))
      .Add(New TableDescription("ImageTypes", "ImageTypeID", "Name"))
      .Add(New TableDescription("InventoryLocations", "LocationID", "Location"))
      ' CONVERT style 120 is yyyy-mm-dd hh:mi:ss, so such descriptors end with the row's date and
      ' time.
      .Add(New TableDescription("Ledgers", "LedgerID", "(select knownas + ' ' + lastname + ' ' from patients where patientid = ledgers.patientid) + LEFT(CONVERT(VARCHAR, LedgerDate, 120), 20)"))
      ' The one two-key entry: the second key, PaymentID, is passed by position, and
      ' GetIdFieldNames has a matching special case.
      .Add(New TableDescription("LedgerPaymentJunction", "LedgerID", "(select knownas + ' ' + lastname + ' Ledger ' from patients where patientid = (select patientid from ledgers where ledgerid = LedgerPaymentJunction.ledgerid)) + LEFT(CONVERT(VARCHAR, (select [Date] from payments where paymentid = LedgerPaymentJunction.paymentid), 120), 20)", , , "PaymentID"))
      .Add(New TableDescription("MicroTics", "MicroTicID", "MicroTic"))
      .Add(New TableDescription("OrderMethods", "OrderMethodID", "MethodName"))
      .Add(New TableDescription("OrthoTests", "OrthoTestID", "OrthoTest"))
      .Add(New TableDescription("Parents", "ParentID", "FamilyName"))
      .Add(New TableDescription("Patients", "PatientID", "KnownAs + ' ' + LastName"))
      .Add(New TableDescription("PatientsAppointments", "PatientsAppointmentID", "(select knownas + ' ' + lastname + ' ' from patients where patientid = PatientsAppointments.patientid) + LEFT(CONVERT(VARCHAR, [Date], 120), 20)"))
      .Add(New TableDescription("PaymentClass", "PaymentClassID", "Name"))
      .Add(New TableDescription("PaymentMethods", "PaymentMethodID", "Method"))
      .Add(New TableDescription("Payments", "PaymentID", "(select familyName + ' ' from parents where parentid = payments.parentid) + LEFT(CONVERT(VARCHAR, [Date], 120), 20)"))
      .Add(New TableDescription("Practitioners", "PractitionerID", "Title + ' ' + GivenName + ' ' + FamilyName"))
      .Add(New TableDescription("PractitionerTypes", "PractitionerTypeID", "PractitionerType"))
      .Add(New TableDescription("Products", "ProductID", "ProductName"))
      .Add(New TableDescription("Promotions", "PromotionID", "PromotionName"))
      .Add(New TableDescription("PromotionTypes", "PromotionTypeID", "PromotionTypeName"))
      .Add(New TableDescription("Provider", "ProviderID", "ProviderName"))
      .Add(New TableDescription("ShiftComponents", "ShiftComponentID", "ShiftComponentName"))
      .Add(New TableDescription("Shifts", "ShiftID", "ShiftName"))
      .Add(New TableDescription("ShiftSets", "ShiftSetID", "Name"))
      .Add(New TableDescription("SmtpServers", "SmtpServerID", "ServerName"))
      .Add(New TableDescription("Sounds", "SoundsID", "Name"))
      .Add(New TableDescription("Stocktakes", "StocktakeID", "'Date performed ' + LEFT(CONVERT(VARCHAR, DatePerformed, 120), 20)"))
      .Add(New TableDescription("Suppliers", "SupplierID", "Name"))
      .Add(New TableDescription("Tables", "TableID", "Name"))
      .Add(New TableDescription("Tags", "TagID", "TagName"))
      .Add(New TableDescription("Users", "UserID", "UserName"))
      ' Gives DoctorID as FieldName1, so a lookup by column name DoctorID resolves to Users keyed
      ' on UserID.
      .Add(New TableDescription("Users", "UserID", "UserName", "DoctorID"))
    End With
  End Sub
  Public Shared Function GetDescriptorFromTableName(tableName As String, id1 As Object, Optional id2 As Object = Nothing) As String
    InitTableDescriptions()
    ' InitTableDescriptions must run first, since only the constructor fills the dictionary;
    ' unknown tables return Nothing before any query is built.
    If Not _tablesWithDescription.ContainsKey(tableName) Then Return Nothing
    Dim idFieldNames = GetIdFieldNames(tableName)
    ' With a table name supplied, GetDescriptor matches the entry by table and builds the WHERE
    ' clause from that entry's own key columns.
    Return GetDescriptor(idFieldNames(0), id1, idFieldNames(1), id2, tableName)
  End Function

  Public Shared Function GetIdFieldNames(tableName As String) As List(Of String)
    ' The list always has two items: the junction table's two keys, or the single key from
    ' DatabaseUtils followed by Nothing.
    If tableName = "LedgerPaymentJunction" Then Return New List(Of String) From {"LedgerID", "PaymentID"}
    Dim list = New List(Of String) From {DatabaseUtils.GetIdFieldName(tableName)}
    list.Add(Nothing)
    Return list
  End Function

  ''' <summary>
  ''' Example: GetDescriptor("PatientID", 42) matches Patients and runs Select KnownAs + ' ' +
  ''' LastName from Patients where PatientID = '42'.
  ''' </summary>
  Public Shared Function GetDescriptor(columnName As String, id1 As Object, Optional columnName2 As Object = Nothing,
                                          Optional id2 As Object = Nothing, Optional tableName As String = Nothing) As String
    InitTableDescriptions()
    ' Matched by table name when one is given (HicapsFunds and HicapsProvider share the key ID),
    ' otherwise by column names only.
    Dim row = _tableDescriptions.FirstOrDefault(Function(td) If(tableName Is Nothing, td.FieldName1 = columnName And td.FieldName2 = columnName2, td._tableName = tableName))
    If row Is Nothing Then Return Nothing
    ' Ids are formatted as text and single quotes are doubled before going inside a quoted
    ' literal; a Nothing id1 becomes an empty string.
    Dim safeId1 = $"{id1}".Replace("'", "''")
    Dim command = $"Select {row._descriptorName} from {row._tableName} where {row._idName1} = '{safeId1}'"
    ' The second key condition is added only when id2 is given; otherwise only the first key
    ' filters the rows.
    If id2 IsNot Nothing Then
      Dim safeId2 = $"{id2}".Replace("'", "''")
      command = $"{command} AND {row._idName2} = '{safeId2}'"
    End If
    Return DatabaseUtils.ExecuteScalarAsString(command, 20)
  End Function

End Class
