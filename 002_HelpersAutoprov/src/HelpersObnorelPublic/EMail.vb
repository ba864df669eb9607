Imports System.Net
Imports System.Net.Mail

Namespace HelpersObnorelPublic
    ''' <summary>
    ''' Sends HTML mail over SMTP with UTF-8 subject and body; any failure returns False with the
    ''' exception's message in err.
    ''' </summary>
    Public Class EMail

        ''' <summary>
        ''' SendMail never reads ReceiverType, so every listed receiver goes to To whatever its
        ''' type.
        ''' </summary>
        Public Enum EmailReceiverType
            Normal
        End Enum

        Public Class EmailReceiver
            Public Property ReceiverType As EmailReceiverType
            Public Property Address As String

            Public Sub New(ByVal receiverType As EmailReceiverType, ByVal address As String)
                Me.ReceiverType = receiverType
                Me.Address = address
            End Sub
        End Class

        ''' <summary>
        ''' Sends an HTML mail through the SMTP server of smtp (its user name and password as
        ''' credentials when a user name is given). Normal receivers go to To; attachments are file
        ''' paths (Nothing for none). Returns False with the message in err on failure; err is ""
        ''' on success.
        ''' </summary>
        Public Shared Function SendMail(ByVal smtp As Structures.SMTP, ByVal receivers As List(Of EmailReceiver), ByVal subject As String, ByVal htmlBody As String, ByVal attachments As List(Of String), ByRef err As String) As Boolean
            err = ""
            Try
                Using msg As New MailMessage
                    msg.From = New MailAddress(smtp.FromAddress, If(smtp.FromName, ""))
                    If receivers IsNot Nothing Then
                        For Each r As EmailReceiver In receivers
                            ' Nothing entries and empty addresses are skipped. A malformed address
                            ' makes MailAddress throw, so the whole send fails.
                            If r IsNot Nothing AndAlso r.Address > "" Then msg.To.Add(New MailAddress(r.Address))
                        Next
                    End If
                    msg.Subject = If(subject, "")
                    msg.Body = If(htmlBody, "")
                    msg.IsBodyHtml = True
                    msg.BodyEncoding = System.Text.Encoding.UTF8
                    msg.SubjectEncoding = System.Text.Encoding.UTF8
                    If attachments IsNot Nothing Then
                        For Each filePath As String In attachments
                            ' Each path is opened as a file here, so one missing file fails the
                            ' send before any connection is made. The Using on msg disposes the
                            ' attachments with it.
                            msg.Attachments.Add(New Attachment(filePath))
                        Next
                    End If
                    Using client As New SmtpClient(smtp.Host, smtp.Port)
                        client.EnableSsl = smtp.EnableSsl
                        client.DeliveryMethod = SmtpDeliveryMethod.Network
                        ' An empty or Nothing user name is not > "", so the client keeps its
                        ' default credential settings.
                        If smtp.Username > "" Then
                            client.UseDefaultCredentials = False
                            client.Credentials = New NetworkCredential(smtp.Username, smtp.Password)
                        End If
                        client.Send(msg)
                    End Using
                End Using
                ' Reached only when Send returns without throwing.
                Return True
            Catch ex As Exception
                ' Bad addresses, unreadable attachments and SMTP errors all arrive here. err keeps
                ' only the outer message.
                err = ex.Message
                Return False
            End Try
        End Function

    End Class
End Namespace
