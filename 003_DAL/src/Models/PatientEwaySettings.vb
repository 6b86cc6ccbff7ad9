' Wraps a patient's stored eWay card details (token, name, number, expiry) and decides whether
' they have expired. Instances are built in one of two ways. Once the PatientPayerSettings table
' exists, the details live as JSON in a PatientPayerSetting per patient and eWay bank account.
' Before that, they come from the patient record's EwaySettings JSON and eWayToken. Save writes
' back to whichever source the instance was built from, so the constructor used decides where
' changes land.
Imports Newtonsoft.Json

Namespace Models

    Public Class PatientEwaySettings

        Public Property Token As String
        Public Property Name As String
        Public Property Number As String
        Public Property ExpiryMonth As Integer
        Public Property ExpiryYear As Integer
        ''' <summary>
        ''' Set only by the constructor that takes a PatientPayerSetting; Save uses it being Nothing
        ''' to choose the patient-record path.
        ''' </summary>
        Private ReadOnly _pps As PatientPayerSetting
        Private _patient As Models.Patient


        ''' <summary>
        ''' A month of 0, which ClearCard leaves behind, counts as expired.
        ''' </summary>
        Public Function IsExpired() As Boolean
            If Me.ExpiryMonth = 0 Then Return True
            Return Today >= Me.ExpiryDate()
        End Function

        ''' <summary>
        ''' A two-digit year such as 26 becomes 2026. Month 3 then gives the first day of month 4,
        ''' so the card stays valid through all of month 3. ExpiryMonth must be 1 to 12, or the
        ''' DateTime constructor throws.
        ''' </summary>
        Public Function ExpiryDate() As DateTime
            Dim year As Integer = Me.ExpiryYear
            If (year < 2000) Then
                year += 2000
            End If
            Return New DateTime(year, Me.ExpiryMonth, 1).AddMonths(1)
        End Function

        ''' <summary>
        ''' Number must have at least four characters, or Substring throws.
        ''' </summary>
        Public Function Last4() As String
            Return Me.Number.Substring(Me.Number.Length - 4, 4)
        End Function

        Public Function ExpiryDateString() As String
            ' The month is zero-padded to two digits and the year is shown as stored, so 3 and 26
            ' give "03/26".
            Return $"{Me.ExpiryMonth:D2}/{Me.ExpiryYear}"
        End Function

        Public Sub New()

        End Sub

        Public Function GetPatientPayerSettings() As PatientPayerSetting
            Return Me._pps
        End Function

        ''' <summary>
        ''' An empty Json leaves every card field at its default, so IsSet returns False.
        ''' </summary>
        Public Sub New(pps As PatientPayerSetting)
            Me._pps = pps
            If String.IsNullOrEmpty(pps.Json) Then Return
            Me.UpdateFromJson(pps.Json)
        End Sub

        Public Sub UpdateFromJson(json As String)
            If String.IsNullOrWhiteSpace(json) Then Return
            ' Deserializes into a temporary instance built with the parameterless constructor.
            ' Only the five public card properties are copied; the private _pps and _patient
            ' fields are not touched.
            With JsonConvert.DeserializeObject(Of PatientEwaySettings)(json)
                Me.Token = .Token
                Me.Name = .Name
                Me.Number = .Number
                Me.ExpiryMonth = .ExpiryMonth
                Me.ExpiryYear = .ExpiryYear
            End With
        End Sub

        ''' <summary>
        ''' Settings GetOne read from the patient, before the PatientPayerSettings table exists,
        ''' are saved back to the patient record.
        ''' </summary>
        Public Sub Save()
            If Me._pps Is Nothing Then
                Me._patient.EwaySettings = JsonConvert.SerializeObject(Me)
                Me._patient.eWayToken = Me.Token
                Me._patient.Save()
                Return
            End If
            With Me._pps
                .Json = JsonConvert.SerializeObject(Me)
                .Save(True)
            End With
        End Sub

        Public Function IsSet() As Boolean
            Return Not String.IsNullOrEmpty(Me.Token)
        End Function

        Public Sub ClearCard()
            Me.Token = Nothing
            Me.Name = Nothing
            Me.Number = Nothing
            ' Assigning Nothing to an Integer stores 0, so IsExpired returns True afterwards.
            Me.ExpiryMonth = Nothing
            Me.ExpiryYear = Nothing
            Me.Save()
        End Sub

        Public Shared Function GetOne(patientId As Guid, bankAccountId As Guid) As PatientEwaySettings
            If IsMigrated() Then
                Dim pps = PatientPayerSetting.GetOrCreateOne(patientId, bankAccountId, PatientPayerSetting.PatientPayerTypes.eWay)
                Return New PatientEwaySettings(pps)
            Else
                Dim patient = Models.Patient.GetOneById(patientId)
                Dim result = New PatientEwaySettings With {._patient = patient}
                With result
                    .UpdateFromJson(patient.EwaySettings)
                    .Token = patient.eWayToken 'This may be redundant
                    ' A legacy token with no settings JSON gets placeholder card details. The
                    ' far-future expiry keeps IsExpired False so the token stays usable.
                    If Not String.IsNullOrWhiteSpace(.Token) AndAlso String.IsNullOrWhiteSpace(patient.EwaySettings) Then
                        .Name = "Unknown"
                        .Number = "************xxxx"
                        .ExpiryYear = 2199
                        .ExpiryMonth = 1
                    End If
                End With
                Return result
            End If
        End Function

        Private Shared Function IsMigrated() As Boolean
            Return DatabaseUtils.TableExists("PatientPayerSettings")
        End Function

        Public Shared Function GetUnexpiredListByPatientId(patientId As Guid) As List(Of PatientEwaySettings)
            Dim result As New List(Of PatientEwaySettings)()
            ' One PatientPayerSetting per eWay bank account is fetched, or created if none exists,
            ' even when the result is filtered out.
            Dim eways As List(Of BankAccount) = BankAccount.GetList("AccountType = 'eWay'", Nothing)
            For Each eWay As BankAccount In eways
                Dim pps = PatientPayerSetting.GetOrCreateOne(patientId, eWay.BankAccountID, PatientPayerSetting.PatientPayerTypes.eWay)
                Dim setting = New PatientEwaySettings(pps)
                If Not setting.IsExpired() Then
                    result.Add(setting)
                End If
            Next
            Return result
        End Function

    End Class

End Namespace
