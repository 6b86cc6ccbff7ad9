' Holds a patient's Stripe customer and card details, stored as JSON, and chooses where that JSON
' lives. When the PatientPayerSettings table exists, GetOne loads or creates a PatientPayerSetting
' for each patient and bank account and reads its Json. Otherwise it reads the StripeSettings text
' on the patient record and ignores the bank account. Save writes the public properties back to
' whichever source the object came from. CardDetails adds expiry checks and an ordering that puts
' cards with a later expiry first.
Imports Newtonsoft.Json

Namespace Models
Public Class PatientStripeSettings
    Public Property Id() As String
    Public Property Name() As String
    Public Property Email() As String
    Public Property Card() As CardDetails

    Public Class CardDetails
        Implements IComparable(Of CardDetails)

        Public Property Id As String
        Public Property Number As String
        Public Property ExpMonth As Int32
        Public Property ExpYear As Int32

        Public Function IsExpired() As Boolean
            Return Today >= ExpiryDate()
        End Function

        Public Function ExpiryDate() As DateTime
            If ExpYear = 0 OrElse ExpMonth = 0 Then
                Return DateTime.MinValue
            End If
            ' A card is valid through its whole expiry month. Month 3 gives the 1st of month 4, so
            ' IsExpired turns true from the 1st of month 4. A month outside 1 to 12 throws.
            Return New DateTime(ExpYear, ExpMonth, 1).AddMonths(1)
        End Function

        Public Function Last4() As String
            ' Needs a Number of at least four characters. A shorter or null Number throws.
            Return Number.Substring(Number.Length - 4, 4)
        End Function

        Public Function ExpiryDateString() As String
            ' The month is padded to two digits and put first, so month 3 of year 30 gives
            ' "03/30".
            Return String.Format("{1:D2}/{0}", ExpYear, ExpMonth)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            If obj Is Nothing Then Return False

            Dim objAsCard As CardDetails = TryCast(obj, CardDetails)

            ' Requires the exact same runtime type, so an instance of a derived class never equals
            ' a plain CardDetails, even when the Ids match.
            If objAsCard Is Nothing OrElse Me.[GetType]() IsNot obj.[GetType]() Then
                Return False
            End If

            Return objAsCard.Id = Me.Id
        End Function

        Public Overrides Function GetHashCode() As Int32
            Dim hash As Int32 = 17
            ' Suitable nullity checks etc, of course :)
            If Me.Id IsNot Nothing Then hash = hash * 23 + Me.Id.GetHashCode()
            Return hash
        End Function

        Public Function CompareTo(other As CardDetails) As Int32 Implements IComparable(Of CardDetails).CompareTo
            'so we try to return the newer card first
            If Me.ExpiryDate() = other.ExpiryDate Then
                Return 0
            Else
                ' An earlier expiry returns 1, so sorting puts later-expiring cards first. A card
                ' with month or year 0 uses DateTime.MinValue and sorts last.
                Return If(Me.ExpiryDate() < other.ExpiryDate(), 1, -1)
            End If
        End Function
    End Class

    ''' <summary>
    ''' Only one of these two is set: _pps for the table-backed path and _patient for the older
    ''' path. Json.NET does not serialize private fields, so neither is written into the JSON.
    ''' </summary>
    Private ReadOnly _pps As PatientPayerSetting
    Private _patient As Patient

    Public Function GetPatientPayerSettings() As PatientPayerSetting
        Return _pps
    End Function

    Public Sub New()
    End Sub

    Public Sub New(pps As PatientPayerSetting)
        _pps = pps
        UpdateFromJson(pps.Json)
    End Sub

    Public Sub UpdateFromJson(json As String)
        ' Null or empty JSON leaves the current values as they are, so a newly created setting
        ' keeps all properties Nothing.
        If String.IsNullOrEmpty(json) Then
            Return
        End If
        Dim pss = JsonConvert.DeserializeObject(Of PatientStripeSettings)(json)
        With pss
            Id = .Id
            Name = .Name
            Email = .Email
            Card = .Card
        End With
    End Sub

    ''' <summary>
    ''' Saves to the PatientPayerSetting, or, for settings GetOne read from the patient before that
    ''' table exists, to the patient record.
    ''' </summary>
    Public Sub Save()
        If _pps Is Nothing Then
            _patient.StripeSettings = JsonConvert.SerializeObject(Me)
            _patient.Save()
            Return
        End If
        With _pps
            .Json = JsonConvert.SerializeObject(Me)
            .Save()
        End With
    End Sub

    Public Function IsCardSet() As Boolean
        Return Card IsNot Nothing AndAlso Not String.IsNullOrEmpty(Card.Id)
    End Function

    Public Sub ClearCard()
        Me.Id = Nothing
        Me.Name = Nothing
        Me.Email = Nothing
        Me.Card = Nothing
        Save()
    End Sub

    Public Shared Function GetOne(patientId As Guid, bankAccountId As Guid) As PatientStripeSettings
        ' The existence of the table decides which storage is used, so the same call can read
        ' different data before and after that table is created.
        If IsMigrated() Then
            Dim pps = PatientPayerSetting.GetOrCreateOne(patientId, bankAccountId, PatientPayerSetting.PatientPayerTypes.stripe)
            Return New PatientStripeSettings(pps)
        Else
            Dim pat = Patient.GetOneById(patientId)
            ' _pps stays Nothing here, and that is what sends Save to the patient record.
            Dim pss = New PatientStripeSettings With {._patient = pat}
            pss.UpdateFromJson(pat.StripeSettings)
            Return pss
        End If
    End Function

    Private Shared Function IsMigrated() As Boolean
        Return TableExists(PatientPayerSetting.TableName)
    End Function

    Public Shared Function GetUnexpiredListByPatientId(patientId As Guid) As List(Of PatientStripeSettings)
        Dim l As New List(Of PatientStripeSettings)
        Dim stripeBankAccounts = BankAccount.GetList("AccountType = 'stripe'", Nothing)
        For Each ba As BankAccount In stripeBankAccounts
            ' This creates a stored setting for every stripe account that lacks one. Only a
            ' setting holding an unexpired card is kept.
            Dim pps = PatientPayerSetting.GetOrCreateOne(patientId, ba.BankAccountID, PatientPayerSetting.PatientPayerTypes.stripe)
            Dim pss = New PatientStripeSettings(pps)
            If pss.Card IsNot Nothing AndAlso Not pss.Card.IsExpired() Then
                l.Add(pss)
            End If
        Next
        Return l
    End Function

    ''' <summary>
    ''' No Type filter is added here, so only the caller's where decides which payer rows are parsed
    ''' as Stripe settings.
    ''' </summary>
    Public Shared Function GetList(Optional where As String = Nothing, Optional orderBy As String = Nothing) As List(Of PatientStripeSettings)
        Dim l = PatientPayerSetting.GetList(where, orderBy)
        Return (From pps As PatientPayerSetting In l Select New PatientStripeSettings(pps)).ToList
    End Function
End Class
End Namespace
