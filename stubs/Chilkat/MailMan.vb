' Stand-in for Chilkat.MailMan and Chilkat.Email (the Chilkat library is not served here), over
' System.Net.Mail. It carries no licence of its own: UnlockComponent answers that the component is ready.
Imports System.Net.Mail

Namespace Chilkat
    Public Class Email
        Public Property Subject As String
        Public Property Body As String
        Public Property From As String
        Friend ReadOnly Recipients As New List(Of MailAddress)

        Public Sub AddTo(ByVal friendlyName As String, ByVal emailAddress As String)
            Recipients.Add(New MailAddress(emailAddress, friendlyName))
        End Sub
    End Class

    Public Class MailMan
        Public Property SmtpHost As String
        Public Property SmtpPort As Integer = 25
        Public Property SmtpSsl As Boolean
        Public Property SmtpUsername As String
        Public Property SmtpPassword As String
        Public Property LastErrorText As String = ""
        Private client As SmtpClient

        Public Function UnlockComponent(ByVal unlockCode As String) As Boolean
            Return True
        End Function

        Public Function SendEmail(ByVal email As Email) As Boolean
            Try
                client = New SmtpClient(SmtpHost, SmtpPort)
                ' EnableSsl in System.Net.Mail means STARTTLS on a plain connection, while
                ' Chilkat's SmtpSsl opens an implicit SSL/TLS connection, so a server that wants
                ' implicit TLS (often on port 465) fails with this stub.
                client.EnableSsl = SmtpSsl
                If Not String.IsNullOrEmpty(SmtpUsername) Then client.Credentials = New Net.NetworkCredential(SmtpUsername, SmtpPassword)
                Using message As New MailMessage()
                    message.From = New MailAddress(email.From)
                    For Each recipient As MailAddress In email.Recipients
                        message.To.Add(recipient)
                    Next
                    message.Subject = email.Subject
                    message.Body = email.Body
                    client.Send(message)
                End Using
                Return True
            Catch ex As Exception
                LastErrorText = ex.Message
                Return False
            End Try
        End Function

        Public Function CloseSmtpConnection() As Boolean
            If client IsNot Nothing Then client.Dispose()
            client = Nothing
            Return True
        End Function
    End Class
End Namespace
