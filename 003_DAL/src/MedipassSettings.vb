' Holds a Medipass API key and status parsed from JSON by the constructor; ToString writes the
' same shape back, so stored text round-trips.
Imports Newtonsoft.Json

Public Class MedipassSettings
    Public Property ApiKey As String
    Public Property Status As String

    Public Sub New(settings As String)
        If String.IsNullOrWhiteSpace(settings) Then
            SetDefaults()
        Else
            ' Blank, malformed or literal null JSON (leaving csi Nothing) all end in defaults.
            Try
                Dim csi = JsonConvert.DeserializeObject(Of MedipassSettings)(settings)
                ApiKey = csi.ApiKey
                Status = csi.Status
            Catch
                SetDefaults()
            End Try
        End If
    End Sub

    Private Sub SetDefaults()
        Status = "pending"
        ApiKey = ""
    End Sub

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me)
    End Function


End Class
