Imports System.Collections.Specialized
Imports System.Net
Imports System.Net.Mail
Imports DAL.Models
Imports Udp

''' <summary>
''' One e-mail, sent through the SMTP server that SmtpServer.GetCurrent picks for its type and
''' recorded as an EmailSmsItem with its Sent or Error status.
''' </summary>
Public Class Email

    Public Enum FromOptions
        Donotreply
        Practice
    End Enum

    Public Property From As FromOptions
    Public Property Subject As String
    Public Property Body As String
    Public Property GeneratedBy As String

    ''' <summary>
    ''' A failed send is stored with its error and then thrown.
    ''' </summary>
    Public Function Send(toAddress As MailAddress, emailType As SmtpServer.EmailTypes, Optional generatedBy As String = "",
                         Optional batchId As Guid = Nothing) As EmailSmsItem
        Dim server = SmtpServer.GetCurrent(emailType)
        Using mm As New MailMessage(GetFromAddress(), toAddress) With {.Subject = Subject, .Body = Body}
            Dim item = EmailSmsItem.NewFromMailMessage(mm, If(String.IsNullOrWhiteSpace(Me.GeneratedBy), generatedBy, Me.GeneratedBy), emailType, batchId)
            Try
                Using client As New SmtpClient(server.ServerName, server.Port) With {.EnableSsl = server.TlsEnabled}
                    If server.Authenticate Then client.Credentials = New NetworkCredential(server.Username, server.Password)
                    client.Send(mm)
                End Using
                item.SetStatus(EmailSmsItemState.Statuses.Sent, $"Sent via {server.ServerName}")
            Catch ex As Exception
                item.SetStatus(EmailSmsItemState.Statuses.Error, ex.Message)
                Throw
            Finally
                item.Save()
                NotifyEsiChanges(item)
            End Try
            Return item
        End Using
    End Function

    ''' <summary>
    ''' The practice's own address, or a do-not-reply address at the practice's domain.
    ''' </summary>
    Private Function GetFromAddress() As MailAddress
        Dim practice As New MailAddress(Config.Ss.PracticeEmail, Config.Ss.PracticeName)
        If From = FromOptions.Practice Then Return practice
        Return New MailAddress($"donotreply@{practice.Host}", Config.Ss.PracticeName)
    End Function

    ''' <summary>
    ''' Tells the other running instances that the item changed.
    ''' </summary>
    Public Shared Sub NotifyEsiChanges(esi As EmailSmsItem)
        Dim nvc As New NameValueCollection From {{"Id", esi.EmailSmsItemID.ToString()}}
        clsUDP.SharedUdp.Send(UDPCommand.EmailSmsItem, esi.EmailSmsItemID, nvc)
    End Sub

End Class
