' Stand-in for the outside helper library HelpersObnorelPublic (EMail, Structures.SMTP): sends mail
' through System.Net.Mail, written from the callers in src/.
Imports System.Net.Mail

Namespace HelpersObnorelPublic.Structures

    ''' <summary>SMTP server settings and the sender.</summary>
    Public Class SMTP
        Public Property Host As String
        Public Property Port As Integer
        Public Property EnableSsl As Boolean
        Public Property User As String
        Public Property Password As String
        Public Property FromAddress As String
        Public Property FromName As String

        Public Sub New(host As String, port As Integer, enableSsl As Boolean, user As String, password As String, fromAddress As String, fromName As String)
            Me.Host = host
            Me.Port = port
            Me.EnableSsl = enableSsl
            Me.User = user
            Me.Password = password
            Me.FromAddress = fromAddress
            Me.FromName = fromName
        End Sub
    End Class

End Namespace

Namespace HelpersObnorelPublic

    Public Class EMail

        Public Enum EmailReceiverType
            Report
        End Enum

        Public Class EmailReceiver
            Public Property ReceiverType As EmailReceiverType
            Public Property Address As String

            Public Sub New(receiverType As EmailReceiverType, address As String)
                Me.ReceiverType = receiverType
                Me.Address = address
            End Sub
        End Class

        Public Class EmailAttachment
            Public Property FileName As String
            Public Property Content As Byte()

            Public Sub New(fileName As String, content As Byte())
                Me.FileName = fileName
                Me.Content = content
            End Sub
        End Class

        ''' <summary>Sends a plain-text mail to the receivers with the attachments; replyTo is used when not empty.</summary>
        Public Shared Sub SendMail(smtp As Structures.SMTP, receivers As List(Of EmailReceiver), subject As String, body As String, attachments As List(Of EmailAttachment), replyTo As String)
            Using msg As New MailMessage
                msg.From = New MailAddress(smtp.FromAddress, smtp.FromName)
                For Each receiver As EmailReceiver In receivers
                    msg.To.Add(receiver.Address)
                Next
                If Not String.IsNullOrEmpty(replyTo) Then msg.ReplyToList.Add(replyTo)
                msg.Subject = subject
                msg.Body = body
                If attachments IsNot Nothing Then
                    For Each att As EmailAttachment In attachments
                        msg.Attachments.Add(New Attachment(New MemoryStream(att.Content), att.FileName))
                    Next
                End If
                Using client As New SmtpClient(smtp.Host, smtp.Port)
                    client.EnableSsl = smtp.EnableSsl
                    If Not String.IsNullOrEmpty(smtp.User) Then client.Credentials = New System.Net.NetworkCredential(smtp.User, smtp.Password)
                    client.Send(msg)
                End Using
            End Using
        End Sub

    End Class

End Namespace
