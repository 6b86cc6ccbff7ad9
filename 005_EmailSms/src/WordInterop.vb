' Builds a Word mail-merge document for one patient in two stages. CreateMergeFiles first queries
' the patient, appointments, practitioner, latest exam and current user into a shared DataSet. It
' then writes them as a tab-delimited header line and one data line to Merge.txt, and can
' optionally render the newest image of each image type as a jpg in the merge images folder.
' CreateMergedDocument then runs Word on a separate STA thread, which merges a template against
' Merge.txt, updates fields, inserts a barcode, embeds linked pictures, optionally prints, and
' moves the result to its destination. CreateMergeFiles must run first, because the merge reads
' the file it writes. Failures on the Word thread are stored in MergeError rather than thrown.
Imports System
Imports System.IO
Imports System.Runtime.InteropServices

Imports DAL

Imports Barcode = BarcodeLib.Barcode

Partial Public Class WordInterop

    ''' <summary>
    ''' Filters the patient, care program, appointment, exam and image queries in GetMergeData and
    ''' WriteMergeData.
    ''' </summary>
    Public Property PatientId As Guid
    ''' <summary>
    ''' Selects the single PractitionerData row.
    ''' </summary>
    Public Property PractitionerId As Guid
    ''' <summary>
    ''' Selects the CurrentUser row written to the merge file.
    ''' </summary>
    Public Property UserId As Guid
    ''' <summary>
    ''' When True, the merged document is printed after it is saved and before Word closes it.
    ''' </summary>
    Public Property Print As Boolean
    ''' <summary>
    ''' When True, WriteMergeData also empties the merge images folder and refills it with one jpg
    ''' per image type of the patient.
    ''' </summary>
    Public Property ImagesRequired As Boolean
    Public Property CreatedPatientDocument As PatientDocument
    ''' <summary>
    ''' Reset at the start of every CreateMergedDocument call and set only in its catch blocks, so a
    ''' caller inspects it after that call returns to learn whether the merge failed.
    ''' </summary>
    Public Property MergeError As Exception 'make a place that can be used for error handling outside the new thread created by CreateMergedDocument
    ''' <summary>
    ''' Kept for the life of the object and reused on each GetMergeData call. Columns added to
    ''' MergeData are guarded by Columns.Contains, so a second call does not add a duplicate column.
    ''' </summary>
    Private ReadOnly _dsMergeData As New DataSet
    ''' <summary>
    ''' Filled once by InitLookups and kept afterwards; HandleGuid reads it to turn doctor and
    ''' Medicare item ids into text while the data line is written.
    ''' </summary>
    Private _dsLookups As DataSet

    ''' <summary>
    ''' Separates fields in Merge.txt. WriteOutData replaces any tab inside a value with " - ", so a
    ''' value can never split into two fields.
    ''' </summary>
    Private Const Delimiter As String = vbTab

    ' "/": Mono's Directory.CreateDirectory takes "C:\MergeImages" as one folder's name, not the C:/MergeImages its files map to.
    Private Const PathMergeImages As String = "C:/MergeImages"

    ''' <summary>
    ''' Fixed once per instance; WriteMergeData writes this file and Word's OpenDataSource reads it.
    ''' </summary>
    Private ReadOnly _filenameMergeTxt As String

    Public Sub New()
        _filenameMergeTxt = Path.Combine(FileUtils.GetSpecialDir(FileUtils.SpecialDir.TempStorage), "Merge.txt")
    End Sub

    ''' <summary>
    ''' The order matters: GetMergeData fills _dsMergeData, and WriteMergeData serialises those
    ''' tables. Errors from either are logged and rethrown to the caller.
    ''' </summary>
    Public Sub CreateMergeFiles()
        GetMergeData()
        WriteMergeData()
    End Sub

    ''' <summary>
    ''' Blocks the caller until the merge thread ends. Because it polls once a second, it returns up
    ''' to about a second after the merge actually finishes.
    ''' </summary>
    Public Sub CreateMergedDocument(ByVal documentTemplateFilename As String,
                                    ByVal destination As String,
                                    docId As Long)
        ' Cleared first, so a value left from an earlier failed merge is not mistaken for a
        ' failure of this one.
        MergeError = Nothing

        ' Word automation runs on its own thread marked single-threaded apartment. The apartment
        ' state has to be set before Start, because it cannot be changed once the thread is
        ' running.
        Dim merger As New Threading.Thread(Sub() CreateMergedDocumentOnStaThread(documentTemplateFilename, destination, docId))
        With merger
            .SetApartmentState(Threading.ApartmentState.STA)
            .Start()
        End With

        'Wait for the merge thread to finish
        While merger.IsAlive
            Threading.Thread.Sleep(1000)
        End While
    End Sub

    ''' <summary>
    ''' Does the whole Word session. Every exception is caught and stored in MergeError, so nothing
    ''' escapes the thread. The result is saved to a temporary file and only moved to destination at
    ''' the end; File.Move throws if destination already exists, and that lands in MergeError too.
    ''' </summary>
    Public Sub CreateMergedDocumentOnStaThread(ByVal documentTemplateFilename As String,
                                    ByVal destination As String,
                                    docId As Long)

        Dim appWord As Microsoft.Office.Interop.Word._Application = Nothing
        Try
            ' Inside the Try: thrown on this thread and not caught, it would end the process.
            If Not File.Exists(documentTemplateFilename) Then
                Throw New Exception("Document Template missing.")
            End If

            ' The temporary file keeps destination's file name but sits in a WordMerge folder
            ' under temp storage.
            Dim tempWordDocumentPath As String = Path.Combine(FileUtils.GetSpecialDir(FileUtils.SpecialDir.TempStorage, {"WordMerge"}), Path.GetFileName(destination))

            'Ensure the template is not read-only
            File.SetAttributes(documentTemplateFilename, FileAttributes.Normal)

            'Launch a new instance of the word
            appWord = New Microsoft.Office.Interop.Word.Application
            ' Word runs hidden, with no window for the user.
            appWord.Visible = False

            'Open the template document
            Dim standardTemplate As Microsoft.Office.Interop.Word._Document =
                appWord.Documents.Open(documentTemplateFilename)
            ' OpenDataSource reads the header line of Merge.txt as the merge field names and the
            ' following line as the single record.
            Dim mergeDocument As Microsoft.Office.Interop.Word.MailMerge =
                standardTemplate.MailMerge
            With mergeDocument
                .OpenDataSource(_filenameMergeTxt)
                ' Sending the merge to a new document makes the merged result the active document
                ' once the template is closed, which the following steps depend on.
                .Destination = Microsoft.Office.Interop.Word.WdMailMergeDestination.wdSendToNewDocument
                .Execute(False)
            End With
            With standardTemplate
                ' Marking the template as saved and closing with False discards it without a save
                ' prompt, so the template file on disk is left unchanged.
                .Saved = True
                .Close(False)
            End With
            standardTemplate = Nothing


            'Set up the active document
            Dim activeDocument As Microsoft.Office.Interop.Word.Document =
                appWord.ActiveDocument
            ' The steps run in order: fields are updated so linked pictures and computed fields
            ' reflect the merged data, the barcode is added, links are broken, and only then is
            ' the file saved.
            With activeDocument
                .Fields.Update()
                InsertBarcode(activeDocument, docId)
                ConvertLinkedImagesToEmbedded(activeDocument)
                .SaveAs(tempWordDocumentPath)

                'Print the document if required
                If Print Then .PrintOut(False)
                'Close it as we don't want to save it
                .Saved = True
                ' The document has already been written by SaveAs, so it is closed without saving
                ' again.
                .Close(False)
            End With

            activeDocument = Nothing

            'Leave the Normal.dot template unchanged
            With appWord
                ' Marking Normal as saved stops Quit from saving or prompting about changes that
                ' automation may have made to it.
                .NormalTemplate.Saved = True
                .Quit(False)
            End With

            ' Clearing the reference tells the Finally block that Word has already been quit.
            appWord = Nothing

            'Finally, move the created document to the right location
            File.Move(tempWordDocumentPath, destination)

        Catch ex As COMException
            'SIC: No user alert, Word is required
            Config.ReportError("WordInterop - CreateMergedDocument - COM Exception, User NOT notified Word is needed", ex)

            ' A COMException is taken to mean Word could not be started or automated; the inner
            ' exception keeps the original detail.
            MergeError = New Exception("Word Merge Error. Is Microsoft Word installed?", ex)
        Catch ex As Exception
            'SIC: No user alert, Word is required
            Config.ReportError("WordInterop - CreateMergedDocument - User NOT notified Word is needed", ex)

            MergeError = New Exception("Word Merge Error. Is Microsoft Word installed?", ex)
        Finally
            ' Still set only after a failure (the end of the Try quits Word and clears it): quit Word unsaved, or it stays running hidden with its documents open.
            If appWord IsNot Nothing Then
                ' This runs only after an earlier failure left Word open. A COMException here is
                ' swallowed, because the process may already be gone.
                Try
                    appWord.NormalTemplate.Saved = True
                    appWord.Quit(False)
                Catch ex As COMException
                    'Word has gone already
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Replaces linked pictures with embedded copies in two passes: floating shapes first, then
    ''' inline pictures. Each pass has its own Try, so a failure in the first pass still lets the
    ''' second pass run. A failure stops only the rest of that pass, and it is logged with the last
    ''' source names seen.
    ''' </summary>
    Private Sub ConvertLinkedImagesToEmbedded(ByVal wrdDoc As Microsoft.Office.Interop.Word._Document)
        'This routine corrects a problem with automatic updating fields having linked graphics
        'All images become dependent on other files, and out of docx/docm
        'When you move the doc, the images disappear, this routine breaks the links so everything travels together as one doc again
        Dim sfn As String = Nothing
        Dim newSfn As String = Nothing
        Dim aShape As Microsoft.Office.Interop.Word.Shape = Nothing
        Try
            'First do the floating images (shapes)
            ' A copy of the list: deleting from the collection while enumerating it would skip the shape after each one deleted.
            For Each aShape In wrdDoc.Shapes.Cast(Of Microsoft.Office.Interop.Word.Shape).ToList()
                ' LinkFormat is Nothing for shapes that are not linked, and those are left alone.
                If aShape.LinkFormat IsNot Nothing Then
                    ' Sources whose path starts with "http:" are left linked.
                    If Not aShape.LinkFormat.SourcePath.StartsWith("http:") Then
                        aShape.Select()
                        sfn = aShape.LinkFormat.SourceFullName()
                        ' Encoded spaces in the link source are turned back into real spaces.
                        ' AddPicture is called with LinkToFile False and SaveWithDocument True, so
                        ' it embeds a copy at the old shape's left, top, width, height and anchor.
                        newSfn = sfn.Replace("%20", " ")
                        ' this shape may be embedded in a group (don't handle)
                        wrdDoc.Shapes.AddPicture(newSfn, False, True, aShape.Left.ToString, aShape.Top.ToString, aShape.Width.ToString, aShape.Height.ToString, aShape.Anchor)
                        ' The linked original is removed only after its embedded replacement
                        ' exists.
                        aShape.Delete()
                    End If
                End If
            Next
        Catch ex As Exception
            'SIC: No user alert, logging will allow attacking the problem
            'Added extra logging information in the hope of revealing what is going wrong
            Dim errData As New List(Of String)
            ' The last file names and shape seen are logged with the error, to show which picture
            ' failed.
            With errData
                .Add(String.Format("sfn: {0}", sfn))
                .Add(String.Format("newSfn: {0}", newSfn))
                .Add(String.Format("aInlineShape: {0}", aShape IsNot Nothing))
                If aShape IsNot Nothing Then
                    .Add(String.Format("aInlineShape.Name: {0}", aShape.Name))
                End If
            End With
            Config.ReportError("WordInterop - CreateMergedDocument - Shape link-breaking failed. Merge continued.", ex, errData.ToArray)
        End Try
        Dim aInlineShape As Microsoft.Office.Interop.Word.InlineShape = Nothing
        Try
            'Then inline pics
            For Each aInlineShape In wrdDoc.InlineShapes
                ' Inline pictures are re-added at the linked picture's Range, so the copy takes
                ' its place in the text flow before the original is deleted.
                If aInlineShape.LinkFormat IsNot Nothing Then
                    aInlineShape.Select()
                    sfn = aInlineShape.LinkFormat.SourceFullName()
                    newSfn = sfn.Replace("%20", " ")
                    wrdDoc.InlineShapes.AddPicture(newSfn, False, True, aInlineShape.Range)
                    aInlineShape.Delete()
                End If
            Next
        Catch ex As Exception
            'SIC: No user alert, logging will allow attacking the problem
            'Added extra logging information in the hope of revealing what is going wrong
            Dim errData As New List(Of String)
            ' Logs the last file names and, when one was reached, the inline shape's type.
            With errData
                .Add(String.Format("sfn: {0}", sfn))
                .Add(String.Format("newSfn: {0}", newSfn))
                .Add(String.Format("aInlineShape: {0}", aInlineShape IsNot Nothing))
                If aInlineShape IsNot Nothing Then
                    .Add(String.Format("aInlineShape.Type: {0}", aInlineShape.Type))
                End If
            End With
            Config.ReportError("WordInterop - CreateMergedDocument - InlineShape link-breaking failed. Merge continued.", ex, errData.ToArray)

        End Try
    End Sub

    ''' <summary>
    ''' Draws the document id as an EAN-13 barcode, rotated 90 degrees, with the size arguments 200
    ''' and 67 passed to Encode.
    ''' </summary>
    Private Shared Function GenerateBarcode(docId As Long) As System.Drawing.Image
        'Make a barcode
        Dim docIdString = docId.ToString("000000000000")
        Using b As New Barcode
            'Rotate the barcode
            b.RotateFlipType = Drawing.RotateFlipType.Rotate90FlipNone
            Return b.Encode(BarcodeLib.TYPE.EAN13, docIdString, 200, 67)
        End Using
    End Function

    ''' <summary>
    ''' Loads every table that is written to Merge.txt. MergeData and PractitionerData rows are
    ''' cleared on repeat calls, and derived columns are added to MergeData only when the patient
    ''' query returns a row.
    ''' </summary>
    Private Sub GetMergeData()
        ' Lookups are loaded before any data, because WriteOutData needs them later for the Guid
        ' fields.
        InitLookups()

        Try
            ' Both tables exist only after a previous call, so the first call skips the clearing.
            If _dsMergeData.Tables("MergeData") IsNot Nothing Then
                _dsMergeData.Tables("MergeData").Clear()
                _dsMergeData.Tables("PractitionerData").Clear()
            End If

            ' The inner joins to Parents and to the preferred doctor in Users mean that a patient
            ' missing either returns no row. In that case the EndDate and appointment columns are
            ' not added, and the patient fields are written blank.
            Dim strSQL As String = String.Format(
                "SELECT TOP 1 GETDATE() as TodaysDate, Parents.FamilyName, " &
                       "Parents.Address1, Parents.Address2, Parents.Suburb, " &
                       "Parents.State, Parents.Postcode, Parents.Country, " &
                       "Parents.HomeFax, Parents.HomePhone, " &
                       "Patients.FirstName, Patients.LastName, Patients.KnownAs, Patients.DOB, " &
                       "Patients.Title, " &
                       "Parents.HomeEmail, Patients.ReadablePatientID AS PatientID, " &
                       "Patients.Email AS PatientsEmail, " &
                       "Users.Title AS DoctorTitle, " &
                       "Users.GivenName AS DoctorGivenName, Users.FamilyName AS DoctorFamilyName, " &
                       "Users.ProviderNumber, " &
                       "Patients.WorkPhone, Patients.MobilePhone, " &
                       "MedicareNumber, MedicareOrdinal, MedicareExpiry " &
                       "FROM Parents INNER JOIN Patients ON Parents.ParentID = Patients.ParentID " &
                       "INNER JOIN Users ON Patients.PreferredDoctorID = Users.UserID " &
                       "WHERE (Patients.PatientID = '{0}')",
                PatientId)

            DatabaseUtils.AddDataTableToDataSet(_dsMergeData, "MergeData", strSQL)


            If _dsMergeData.Tables("MergeData").Rows.Count > 0 Then
                ' Add the EndDate column and get the EndDate from the care plan record,
                ' as 1st January 2000 if no care plan found
                Dim dataColumn As New DataColumn("EndDate", Type.GetType("System.DateTime"))
                ' The column survives between calls in the reused DataSet, so it is only added
                ' when it is not already present.
                If Not _dsMergeData.Tables("MergeData").Columns.Contains("EndDate") Then
                    _dsMergeData.Tables("MergeData").Columns.Add(dataColumn)
                End If

                ' MAX over a left join grouped by patient gives one value per patient, and gives
                ' NULL when the patient has no care programs.
                Dim strCPSQL As String = String.Format(
                    "SELECT MAX(PatientsCarePrograms.EndDate) AS EndDate " &
                    "FROM Patients LEFT OUTER JOIN PatientsCarePrograms " &
                    "ON Patients.PatientID = PatientsCarePrograms.PatientID " &
                    "WHERE Patients.PatientID='{0}' " &
                    "GROUP BY Patients.PatientID",
                    PatientId)
                Dim theCPEndDate As Date = DatabaseUtils.ExecuteScalarAsDate(strCPSQL)
                Dim defaultDate As New Date(2000, 1, 1)
                ' Any date earlier than 1 January 2000 is raised to that date. HandleDate later
                ' prints that exact date as "Not Available", so an end date of 1 January 1990
                ' appears in the letter as "Not Available".
                If theCPEndDate < defaultDate Then
                    theCPEndDate = defaultDate
                End If
                _dsMergeData.Tables("MergeData").Rows(0)("EndDate") = theCPEndDate

                ' Get the information for the next appointment
                Dim strAppts As String = String.Format(
                    "SELECT TOP 2 PatientsAppointments.Date, AppointmentTypes.AppointmentName " &
                    "FROM PatientsAppointments INNER JOIN AppointmentTypes " &
                    "ON PatientsAppointments.AppointmentTypeID = AppointmentTypes.AppointmentTypeID " &
                    "WHERE (PatientsAppointments.Date > GETDATE()) " &
                        "AND (PatientsAppointments.PatientID = '{0}') " &
                        "AND (PatientsAppointments.Status = 'Pending') " &
                        "AND (PatientsAppointments.PatientsAppointmentID " &
                        "NOT IN (SELECT PatientsAppointmentID FROM Arrivals " &
                        "WHERE (PatientID = PatientsAppointments.PatientID) " &
                        "AND (Unloaded = 0))) " &
                    "ORDER BY PatientsAppointments.Date",
                    PatientId)
                ' Takes up to two future appointments with status Pending, earliest first, leaving
                ' out any that have an Arrivals row for the patient with Unloaded = 0.
                DatabaseUtils.AddDataTableToDataSet(_dsMergeData, "NextAppointments", strAppts)
                ' All four columns are added together, so checking the first one covers the other
                ' three.
                If Not _dsMergeData.Tables("MergeData").Columns.Contains("NextAppointmentDate") Then
                    Dim dateColumn As New DataColumn("NextAppointmentDate", Type.GetType("System.DateTime"))
                    _dsMergeData.Tables("MergeData").Columns.Add(dateColumn)
                    Dim typeColumn As New DataColumn("NextAppointmentType", Type.GetType("System.String"))
                    _dsMergeData.Tables("MergeData").Columns.Add(typeColumn)
                    dateColumn = New DataColumn("NextNextAppointmentDate", Type.GetType("System.DateTime"))
                    _dsMergeData.Tables("MergeData").Columns.Add(dateColumn)
                    typeColumn = New DataColumn("NextNextAppointmentType", Type.GetType("System.String"))
                    _dsMergeData.Tables("MergeData").Columns.Add(typeColumn)
                End If
                ' With no qualifying appointment, the date falls back to 1 January 2000 (later
                ' printed as "Not Available") and the type to "None".
                If _dsMergeData.Tables("NextAppointments").Rows.Count > 0 Then
                    _dsMergeData.Tables("MergeData").Rows(0)("NextAppointmentDate") = _dsMergeData.Tables("NextAppointments").Rows(0)("Date")
                    _dsMergeData.Tables("MergeData").Rows(0)("NextAppointmentType") = _dsMergeData.Tables("NextAppointments").Rows(0)("AppointmentName")
                Else
                    'Set as default date (1/1/2000) when there is no future appointment
                    _dsMergeData.Tables("MergeData").Rows(0)("NextAppointmentDate") = New Date(2000, 1, 1)
                    _dsMergeData.Tables("MergeData").Rows(0)("NextAppointmentType") = "None"
                End If

                ' Example: with exactly one future appointment, Next* holds it, while NextNext*
                ' falls back to 1 January 2000 and "None".
                If _dsMergeData.Tables("NextAppointments").Rows.Count > 1 Then
                    _dsMergeData.Tables("MergeData").Rows(0)("NextNextAppointmentDate") = _dsMergeData.Tables("NextAppointments").Rows(1)("Date")
                    _dsMergeData.Tables("MergeData").Rows(0)("NextNextAppointmentType") = _dsMergeData.Tables("NextAppointments").Rows(1)("AppointmentName")
                Else
                    'Set as default date (1/1/2000) when there is no second future appointment
                    _dsMergeData.Tables("MergeData").Rows(0)("NextNextAppointmentDate") = New Date(2000, 1, 1)
                    _dsMergeData.Tables("MergeData").Rows(0)("NextNextAppointmentType") = "None"
                End If
            End If

            ' The practitioner may not exist; an empty PractitionerData table is still written as
            ' blank fields, so the header and data lines keep the same column count.
            strSQL = String.Format(
                "SELECT Practitioners.Title AS PractitionerTitle, " &
                       "Practitioners.GivenName AS PractitionerGivenName, " &
                       "Practitioners.FamilyName AS PractitionerFamilyName, " &
                       "Practitioners.Notes AS PractitionerNotes, " &
                       "Practitioners.Email AS PractitionerEmail, " &
                       "Practices.PracticeName, " &
                       "Practices.Address1 AS PracticeAddress1, " &
                       "Practices.Address2 AS PracticeAddress2, " &
                       "Practices.Suburb AS PracticeSuburb, " &
                       "Practices.Postcode AS PracticePostcode, " &
                       "Practices.State AS PracticeState, " &
                       "Practices.Country AS PracticeCountry, " &
                       "Practices.Telephone AS PracticeTelephone, " &
                       "Practices.Fax AS PracticeFax, " &
                       "Practices.EMail AS PracticeEmail, " &
                       "Practices.Notes AS PracticeNotes " &
                "FROM Practitioners " &
                "INNER JOIN Practices ON Practitioners.PracticeID = Practices.PracticeID " &
                "WHERE Practitioners.PractitionerID = '{0}'",
                PractitionerId)
            DatabaseUtils.AddDataTableToDataSet(_dsMergeData, "PractitionerData", strSQL)

            ' Ordering by date descending and taking TOP 1 keeps only the patient's latest exam.
            strSQL = String.Format(
                "SELECT TOP 1 PatientsExams.Date as ExamDate, " &
                        "Users.Username as ExamPerformedBy, " &
                        "PatientsExams.LiftUsed, " &
                        "PatientsExams.LiftSide, " &
                        "PatientsExams.NotesExam, PatientsExams.NotesDoctor, PatientsExams.NotesPatient, " &
                        "PatientsExams.Diagnosis, " &
                        "PatientsExams.CoMorbities, " &
                        "PatientsExams.GoalsOfCare, " &
                        "PatientsExams.ManagementPlan, " &
                        "PatientsExams.Prognosis, " &
                        "PatientsExams.xrRequestDate, " &
                        "PatientsExams.xrRequestingDr, " &
                        "PatientsExams.xrIndication1, " &
                        "PatientsExams.xrIndication2, " &
                        "PatientsExams.xrIndication3, " &
                        "PatientsExams.xrStudy1, " &
                        "PatientsExams.xrStudy2, " &
                        "PatientsExams.xrStudy3, " &
                        "xrNumImages " &
                "FROM PatientsExams " &
                        "INNER JOIN Users ON PatientsExams.UserID = Users.UserID " &
                        "WHERE (PatientsExams.PatientID = '{0}') ORDER BY PatientsExams.Date DESC",
                PatientId)

            DatabaseUtils.AddDataTableToDataSet(_dsMergeData, "LastExamRecord", strSQL)
            If _dsMergeData.Tables("LastExamRecord").Rows.Count > 0 Then
                ' Each listed exam column in the single row is replaced by the parser's output for
                ' the named dictionary, after the raw value has been cleaned.
                Dim parser As New DictionaryParser

                Dim summaryFieldsAndNames As List(Of SummaryField)
                summaryFieldsAndNames = New List(Of SummaryField)
                ' Each SummaryField pairs an exam column name with the name of the dictionary used
                ' to parse it.
                summaryFieldsAndNames.Add(New SummaryField("Diagnosis", "Diagnosis"))
                summaryFieldsAndNames.Add(New SummaryField("CoMorbities", "CoMorbidities"))
                summaryFieldsAndNames.Add(New SummaryField("GoalsOfCare", "Goals Of Care"))
                summaryFieldsAndNames.Add(New SummaryField("ManagementPlan", "Management Plan"))
                summaryFieldsAndNames.Add(New SummaryField("Prognosis", "Prognosis"))

                For Each field As SummaryField In summaryFieldsAndNames
                    Dim fieldContent As String = Clean.CleanString(_dsMergeData.Tables("LastExamRecord").Rows(0)(field.FieldName))
                    Dim newContent As String = parser.ParseShortString(fieldContent, parser.GetDictionaryId(field.DictionaryName))
                    _dsMergeData.Tables("LastExamRecord").Rows(0)(field.FieldName) = newContent
                Next
            End If

            strSQL = String.Format(
                "Select GivenName as CurrentUserGivenName, FamilyName as CurrrentUserFamilyName from Users where UserID = '{0}'",
                UserId)
            DatabaseUtils.AddDataTableToDataSet(_dsMergeData, "CurrentUser", strSQL)

            ' Double quotes are stripped from the string values of each table written to the data
            ' line.
            RemoveQuotes(_dsMergeData.Tables("MergeData"))
            RemoveQuotes(_dsMergeData.Tables("LastExamRecord"))
            RemoveQuotes(_dsMergeData.Tables("PractitionerData"))
            RemoveQuotes(_dsMergeData.Tables("CurrentUser"))
        Catch ex As Exception
            ' Logged here and rethrown, so WriteMergeData does not run on partial data.
            Config.ReportError("WordInterop - GetMergeData", ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Only row 0 is changed, because only the first row of each table is written.
    ''' </summary>
    Private Sub RemoveQuotes(dt As DataTable)
        If dt.Rows.Count > 0 Then
            For Each dc As DataColumn In dt.Columns
                If dc.DataType Is Type.GetType("System.String") Then dt.Rows(0).Item(dc.ColumnName) = dt.Rows(0).Item(dc.ColumnName).ToString.Replace("""", "")
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes one header line made of all four tables' column names, then one data line with their
    ''' first-row values, in the same table order, so each field lines up with its name. Access
    ''' denied on the file is reported with a fixed message; other errors are logged and rethrown.
    ''' </summary>
    Private Sub WriteMergeData()
        Try
            ' Clears a read-only flag so that the overwrite below can open the file.
            If File.Exists(_filenameMergeTxt) Then File.SetAttributes(_filenameMergeTxt, FileAttributes.Normal)

            Using sw As New StreamWriter(_filenameMergeTxt, False)
                ' Only the first table starts with no delimiter; the others start with a tab, so
                ' the tables join into one line. For example, columns A and B followed by C give
                ' "A<tab>B<tab>C".
                WriteOutHeader(_dsMergeData.Tables("MergeData"), sw, String.Empty)
                WriteOutHeader(_dsMergeData.Tables("CurrentUser"), sw, vbTab)
                WriteOutHeader(_dsMergeData.Tables("PractitionerData"), sw, vbTab)
                WriteOutHeader(_dsMergeData.Tables("LastExamRecord"), sw, vbTab)
                ' Ends the header line; the data line that follows is written without a trailing
                ' line break.
                sw.WriteLine()

                WriteOutData(_dsMergeData.Tables("MergeData"), sw, String.Empty)
                WriteOutData(_dsMergeData.Tables("CurrentUser"), sw, vbTab)
                WriteOutData(_dsMergeData.Tables("PractitionerData"), sw, vbTab)
                WriteOutData(_dsMergeData.Tables("LastExamRecord"), sw, vbTab)
                sw.Close()
            End Using

            'Image markers in documents: images are saved to an extra folder, and their names are restricted to the image type name
            If ImagesRequired Then
                ' Old jpgs are deleted first, so pictures from an earlier patient are not picked
                ' up by the template.
                EmptyMergeImages()
                'Write all the image files
                Dim strImageSQL As String = String.Format(
                    "SELECT Images.ImageID, Images.ImageTypeID, Images.PatientID, ImageTypes.Name, Images.Date " &
                    "FROM Images " &
                    "INNER JOIN ImageTypes ON Images.ImageTypeID = ImageTypes.ImageTypeID " &
                    "WHERE PatientID = '{0}'",
                    PatientId)
                DatabaseUtils.AddDataTableToDataSet(_dsMergeData, "ImageList", strImageSQL)

                Dim strImageTypeSQL As String = String.Format(
                    "SELECT Images.ImageTypeID, ImageTypes.Name " &
                    "FROM Images " &
                    "INNER JOIN ImageTypes ON Images.ImageTypeID = ImageTypes.ImageTypeID " &
                    "GROUP BY Images.ImageTypeID, Images.PatientID, ImageTypes.Name " &
                    "HAVING PatientID = '{0}' " &
                    "ORDER BY ImageTypes.Name ",
                    PatientId)
                DatabaseUtils.AddDataTableToDataSet(_dsMergeData, "ImageTypeList", strImageTypeSQL)

                ' Sorting by Date descending makes dv(0) the newest image once the view is
                ' filtered to one type.
                Dim dv As New DataView(_dsMergeData.Tables("ImageList"), "", "Date DESC", DataViewRowState.CurrentRows)
                For Each r As DataRow In _dsMergeData.Tables("ImageTypeList").Rows
                    Using civ As New Imaging.ClinicalImageViewer
                        civ.SQLConnectionString = DAL.Properties.SlbeConnectionString
                        ' The filter is replaced for each image type, narrowing the same view to
                        ' that type's images.
                        dv.RowFilter = "ImageTypeID = '" & r("ImageTypeID").ToString & "'"
                        civ.ShowImage(CType(dv(0)("ImageID"), Guid), True)
                        ' Each file is named after its image type, so the template can point at a
                        ' fixed name for each type.
                        civ.SaveRenderedImage(Path.Combine(PathMergeImages, r("Name") & ".jpg"), True)
                    End Using
                Next
            End If

        Catch ex As UnauthorizedAccessException
            ' The original exception is not logged or kept; the caller only gets this message.
            Throw New Exception("Unable to gain access to the file 'Merge.txt'.")

        Catch ex As Exception
            Config.ReportError("WordInterop - WriteMergeData", ex)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Creates the images folder if it is missing and deletes its jpgs. A file that fails to
    ''' delete, such as one still in use, is skipped and left in place.
    ''' </summary>
    Public Sub EmptyMergeImages()
        If Not Directory.Exists(PathMergeImages) Then Directory.CreateDirectory(PathMergeImages)

        Dim di As New DirectoryInfo(PathMergeImages)
        For Each fi As FileInfo In di.GetFiles("*.jpg")
            Try
                fi.Delete()
            Catch ex As Exception
                'File was in use, and can be ignored
            End Try
        Next
    End Sub

    ''' <summary>
    ''' delim is written only before the first column; after that it becomes a tab. A table that is
    ''' Nothing writes no names.
    ''' </summary>
    Public Sub WriteOutHeader(ByRef dt As DataTable, ByRef output As StreamWriter, delim As String)
        If dt Is Nothing Then Exit Sub
        For Each dc As DataColumn In dt.Columns
            output.Write(delim)
            output.Write(dc.ColumnName)
            delim = Delimiter
        Next
    End Sub

    ''' <summary>
    ''' Writes one value per column from row 0, or a blank value for each column when the table has
    ''' no rows, so the count always matches WriteOutHeader. Dates and Guids are formatted through
    ''' HandleDate and HandleGuid.
    ''' </summary>
    Public Sub WriteOutData(ByRef dt As DataTable, ByRef output As StreamWriter, delim As String)
        For Each dc As DataColumn In dt.Columns
            output.Write(delim)
            Dim data As String = String.Empty
            Dim value As Object
            If dt.Rows.Count = 0 Then
                value = DBNull.Value
            Else
                value = dt.Rows(0).Item(dc)
            End If
            If value Is DBNull.Value Then
                data = String.Empty
            Else
                If TypeOf value Is Date Then
                    data = HandleDate(dc.ColumnName, value)
                ElseIf TypeOf value Is Guid Then
                    data = HandleGuid(dc.ColumnName, CType(value, Guid))
                Else
                    ' Any other type is converted to its string form by this assignment.
                    data = value
                End If

            End If
            ' After trimming, tabs become " - " and line breaks become ", ". CR/LF pairs are
            ' replaced before lone CR or LF, so "a" CR LF "b" becomes "a, b" rather than "a, , b".
            data = data.Trim
            data = data.Replace(Delimiter, " - ")
            data = data.Replace(vbNewLine, ", ")
            data = data.Replace(vbCrLf, ", ")
            data = data.Replace(vbCr, ", ")
            data = data.Replace(vbLf, ", ")
            output.Write(data)
            delim = Delimiter
        Next
    End Sub

    ''' <summary>
    ''' Pairs an exam column in LastExamRecord with the dictionary name that GetMergeData uses to
    ''' parse it.
    ''' </summary>
    Private Class SummaryField
        Property FieldName As String
        Property DictionaryName As String

        Public Sub New(fieldName As String, dictionaryName As String)
            Me.FieldName = fieldName
            Me.DictionaryName = dictionaryName
        End Sub

    End Class

    ''' <summary>
    ''' Exactly 1 January 2000 at midnight means "no value" and prints as "Not Available". DOB,
    ''' ExamDate and xrRequestDate use the short date, TodaysDate the long date, and every other
    ''' date the full date with short time, all in the current culture.
    ''' </summary>
    Private Shared Function HandleDate(key As String, value As Object) As String
        Dim dateFields As String() = {"DOB", "ExamDate", "xrRequestDate"}
        Dim longDateFields As String() = {"TodaysDate"}
        If value = #1/1/2000# Then Return "Not Available"
        If dateFields.Contains(key) Then Return Format(value, "d")
        If longDateFields.Contains(key) Then Return Format(value, "D")
        Return Format(value, "f")
    End Function

    ''' <summary>
    ''' xrRequestingDr becomes a doctor's name and xrStudy1 to xrStudy3 become Medicare item text;
    ''' any other Guid is written in its plain string form.
    ''' </summary>
    Private Function HandleGuid(key As String, value As Guid) As String
        Dim drIdFields As String() = {"xrRequestingDr"}
        Dim medicareItemIdFields As String() = {"xrStudy1", "xrStudy2", "xrStudy3"}
        If drIdFields.Contains(key) Then Return ConvertDrIdToString(value)
        If medicareItemIdFields.Contains(key) Then Return ConvertMedicareItemIdToString(value)
        Return value.ToString
    End Function

    ''' <summary>
    ''' Loads the lookups only on the first call for this instance; later calls reuse them
    ''' unchanged.
    ''' </summary>
    Private Sub InitLookups()
        If _dsLookups IsNot Nothing Then Exit Sub
        _dsLookups = New DataSet
        DatabaseUtils.AddOrRefreshDataTableInDataSet(_dsLookups, "MedicareItems", "Select * from MedicareItems")
        DatabaseUtils.AddOrRefreshDataTableInDataSet(_dsLookups, "Doctors", "Select * from Users")
    End Sub

    ''' <summary>
    ''' Looks up the Users row by its key and returns "Title GivenName FamilyName", or an empty
    ''' string when no row matches.
    ''' </summary>
    Private Function ConvertDrIdToString(drId As Guid) As String
        'Doctors is initialised before this is called so safe to access table.
        Dim dr As DataRow = _dsLookups.Tables("Doctors").Rows.Find(drId)
        If dr Is Nothing Then Return ""
        Return String.Format("{0} {1} {2}", dr("Title"), dr("GivenName"), dr("FamilyName"))

    End Function

    ''' <summary>
    ''' Looks up the MedicareItems row by its key and returns "ItemNo Description", or an empty
    ''' string when no row matches.
    ''' </summary>
    Private Function ConvertMedicareItemIdToString(medicareItemId As Guid) As String
        'MedicareItems is initialised before this is called so safe to access table.
        Dim dr As DataRow = _dsLookups.Tables("MedicareItems").Rows.Find(medicareItemId)
        If dr Is Nothing Then Return ""
        Return String.Format("{0} {1}", dr("ItemNo"), dr("Description"))
    End Function
End Class
