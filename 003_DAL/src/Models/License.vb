' License status, kept in SystemSettings as Triple DES encoded strings, is loaded, derived and
' saved here. The constructor loads the settings; with no practice ID yet, FirstTimeInit creates
' one, sets defaults and saves, otherwise each stored value is decoded. Status comes from the
' stored text together with the days since the last check, so LastCheckDate must be decoded before
' the status. Save encodes every value back and writes the settings.
Imports DAL.Models.SlClient

Namespace Models
Public Class License
    Public Enum Statuses
        Active
        [ReadOnly]
        PendingReadOnly
    End Enum

#Region "Constructors"
    ''' <summary>
    ''' Days allowed since the last check before the license counts as read only.
    ''' </summary>
    Const MaxDaysToReadOnly As Integer = 14
    ''' <summary>
    ''' Loaded once in the constructor and reused by Save, so both work on the same settings record.
    ''' </summary>
    Private _ss As SystemSettings

    Public Property Status As Statuses
    Public Property StatusDate As DateTime
    Public Property LastCheckDate As DateTime
    Public Property Sku As IxmenexSku
    Public Property PracticeId As Guid
    Public Property PurchaseEmail As String
    Public Property IsFirstTime As Boolean

    Public Sub New()
        _ss = New SystemSettings(True)
        If _ss.PracticeID = Guid.Empty Then
            'This is the first time Ixmenex is running because we never 
            'created your practice ID.
            FirstTimeInit()
        Else
            'We already have a practice...
            'Decrypt all our settings
            Me.LastCheckDate = DateFromEncryptedDate(_ss.EncryptedCheckDate)
            ' This relies on LastCheckDate, already decoded just above, to count the days since
            ' the last check.
            SetStatusFromString(Encryption.Encryption.TripleDesDecode(_ss.EncryptedStatus))
            Me.StatusDate = DateFromEncryptedDate(_ss.EncryptedDateOfStatus)

            ' A blank module setting falls back to the Express sku.
            If String.IsNullOrWhiteSpace(_ss.SLModule) Then
                Sku = IxmenexSku.Express
            Else
                Dim decryptedString As String = Encryption.Encryption.TripleDesDecode(_ss.SLModule)
                ' Enum.Parse throws on a name that is not in the enum, and nothing here catches
                ' it, so the constructor fails.
                Sku = CInt([Enum].Parse(GetType(IxmenexSku), decryptedString))
            End If
            PracticeId = _ss.PracticeID
            PurchaseEmail = Encryption.Encryption.TripleDesDecode(_ss.PurchaseEmail)
        End If
    End Sub

    ''' <summary>
    ''' Any decode or conversion failure returns the current time, so a corrupt check date reads as
    ''' checked just now, 0 days ago.
    ''' </summary>
    Private Function DateFromEncryptedDate(ByVal encryptedDate As String) As Date
        Try
            Dim decryptedString As String = Encryption.Encryption.TripleDesDecode(encryptedDate)
            Return Convert.ToDateTime(decryptedString)
        Catch ex As Exception
            Return Now
        End Try
    End Function

    ''' <summary>
    ''' The Save call writes the new practice ID, so the next construction takes the decode branch.
    ''' The Maintenance dates are then set to the database's current time.
    ''' </summary>
    Private Sub FirstTimeInit()
        'Ok, we know we haven't initted before
        'So we'll do it now
        IsFirstTime = True
        'When we first load for a new practice, we always have a new practice id
        PracticeId = Guid.NewGuid
        Sku = IxmenexSku.Unlimited
        Status = Statuses.Active
        Me.StatusDate = Now
        Me.LastCheckDate = Now
        Save()
        DatabaseUtils.ExecuteNonQuery("update Maintenance set daily = GetDate(), weekly = GetDate(), monthly = GetDate()")
    End Sub
#End Region

#Region "Status Setters"
    ''' <summary>
    ''' Worked values for stored text "Active": 2 days since the check stays Active, 10 days becomes
    ''' PendingReadOnly, and 15 days becomes ReadOnly. Any other text becomes ReadOnly.
    ''' </summary>
    Public Function SetStatusFromString(ByVal stringStatus As String) As Statuses
        Select Case stringStatus
            Case Is = "Active"
                Dim test As Integer = GetDaysSinceChecked()
                If test > MaxDaysToReadOnly Then
                    Status = Statuses.ReadOnly
                ElseIf test > 3 Then
                    Status = Statuses.PendingReadOnly
                Else
                    Status = Statuses.Active
                End If
            Case Else 'Status = "Read Only"
                Status = Statuses.ReadOnly
        End Select
        Return Status
    End Function

    ''' <summary>
    ''' Only Active is written as "Active"; PendingReadOnly and ReadOnly are both written as "Read
    ''' Only", which SetStatusFromString reads back as ReadOnly.
    ''' </summary>
    Private Function StatusToString(ByVal myStatus As Statuses)
        Select Case myStatus
            Case License.Statuses.Active
                Return "Active"
            Case Else
                Return "Read Only"
        End Select
    End Function

    ''' <summary>
    ''' Or does not short-circuit, so the day count is always computed. PendingReadOnly still counts
    ''' as active until 14 days have passed.
    ''' </summary>
    Public Function IsActive() As Boolean
        If Status = License.Statuses.ReadOnly Or GetDaysSinceChecked() > MaxDaysToReadOnly Then Return False
        Return True
    End Function

    Private Function GetDaysSinceChecked() As Integer
        ' Days counts whole days and drops the remainder, so 14 days and 23 hours gives 14.
        Return DateTime.Now.Subtract(LastCheckDate).Days
    End Function

    ''' <summary>
    ''' For PendingReadOnly with 10 days since the check this returns 4; every other status returns
    ''' 0.
    ''' </summary>
    Public Function DaysToReadOnly()
        If Status <> Statuses.PendingReadOnly Then Return 0
        Return MaxDaysToReadOnly - GetDaysSinceChecked()
    End Function

#End Region

#Region "Save"
    ''' <summary>
    ''' Dates use the "u" format, which Convert.ToDateTime reads back in DateFromEncryptedDate; the
    ''' sku is stored by enum name for Enum.Parse.
    ''' </summary>
    Public Sub Save()
        _ss.EncryptedStatus = Encryption.Encryption.TripleDesEncode(StatusToString(Status))
        _ss.EncryptedDateOfStatus = Encryption.Encryption.TripleDesEncode(StatusDate.ToString("u"))
        _ss.EncryptedCheckDate = Encryption.Encryption.TripleDesEncode(LastCheckDate.ToString("u"))
        _ss.SLModule = Encryption.Encryption.TripleDesEncode(Sku.ToString())
        _ss.PracticeID = PracticeId
        _ss.PurchaseEmail = Encryption.Encryption.TripleDesEncode(PurchaseEmail)
        _ss.Save(True)
    End Sub
#End Region
End Class
End Namespace
