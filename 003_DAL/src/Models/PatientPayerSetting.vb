' Stores one payer record for each patient, bank account and payer type, holding provider-specific
' settings as raw JSON text. GetOrCreateOne finds that record or saves a new empty one, so callers
' such as PatientStripeSettings always get a stored row back.
Imports Newtonsoft.Json

Namespace Models
Public Class PatientPayerSetting
    Inherits ObjectCrud(Of PatientPayerSetting) 'base class provides the save method and handles the on delete trigger

    Public Enum PatientPayerTypes
        stripe
        eWay
    End Enum

    Public Property PatientPayerSettingID As Guid
    Public Property PatientID As Guid
    Public Property BankAccountID As Guid
    Public Property Type As String
    Public Property Json As String

    ''' <summary>
    ''' Declared without a type, so it is held as Object. PatientStripeSettings uses it to test
    ''' whether this table exists.
    ''' </summary>
    Public Shared TableName = "PatientPayerSettings"

    Public Sub New(dr As Object)
        MyBase.New(dr, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName) 'we handle the New PatientPayerSettingID in sub New below
        PatientPayerSettingID = Guid.NewGuid()
    End Sub

    Public Shared Function GetOrCreateOne(patientId As Guid, bankAccountId As Guid, type As PatientPayerTypes) As PatientPayerSetting
        ' The enum is written by name, stripe or eWay, which matches what the create branch stores
        ' in Type, so a later call finds the same row.
        Dim where = $"PatientID = '{patientId}' AND BankAccountID = '{bankAccountId}' AND Type = '{type}'"
        Dim one = Lists(Of PatientPayerSetting).GetOne(TableName, where, Nothing)
        If one Is Nothing Then
            one = New PatientPayerSetting() With {
                .PatientID = patientId,
                .BankAccountID = bankAccountId,
                .Type = type.ToString(),
                .Json = Nothing
            }
            ' Saved at once, with a new id and Json still Nothing, so repeated calls for the same
            ' three keys return this row rather than adding another.
            one.Save()
        End If
        Return one
    End Function

    Public Shared Function GetList(Optional where As String = Nothing, Optional orderBy As String = Nothing) As List(Of PatientPayerSetting)
        Return Lists(Of PatientPayerSetting).GetList(TableName, where, orderBy)
    End Function
End Class
End Namespace
