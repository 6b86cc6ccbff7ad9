Imports System.Data.SqlClient

''' <summary>
''' Each application logs in to the suite's database under its own name.
''' </summary>
Public Module Connection

    Public Property UserConnectionString As String

    Public Sub InitializeUserConnection(app As SqlUsers.SlApps, integratedSecurity As Boolean)
        Properties.CurrentApp = app
        Dim csb As New SqlConnectionStringBuilder(My.Settings.NormevoConnectionString) With {
            .IntegratedSecurity = integratedSecurity
        }
        If Not integratedSecurity Then csb.UserID = SqlUsers.GetUserName(app)
        UserConnectionString = csb.ConnectionString
        Properties.SlbeConnectionString = UserConnectionString
    End Sub

End Module
