Imports System.Text

Namespace HelpersAutoprov
Public Class Notifications

    ''' <summary>
    ''' Walks the InnerException chain from outermost to innermost and appends each message followed
    ''' by lineBreak. For example, an exception wrapping one inner exception gives "outer" &amp;
    ''' vbCrLf &amp; "inner" &amp; vbCrLf. If ex is Nothing, the result is an empty string.
    ''' </summary>
    Public Shared Function ExceptionToString(ByVal ex As Exception, Optional ByVal lineBreak As String = vbCrLf)
        Dim sbStringException As New StringBuilder

        Do While (Not ex Is Nothing)
            sbStringException.Append(ex.Message)
            sbStringException.Append(lineBreak)
            ex = ex.InnerException
        Loop

        Return sbStringException.ToString
    End Function


    ''' <summary>
    ''' Sends mail through fixed SMTP settings on port 25. A Nothing or empty receiver list is
    ''' replaced by a single report-type receiver, so mail always has an addressee. Note that an
    ''' empty list passed in by the caller is modified in place.
    ''' </summary>
    Public Shared Sub SendMail(ByVal subject As String, ByVal body As String, ByVal receivers As List(Of HelpersObnorelPublic.EMail.EmailReceiver), ByVal attachments As List(Of HelpersObnorelPublic.EMail.EmailAttachment))

        Dim SMTP As New HelpersObnorelPublic.Structures.SMTP("mail.mailhost.example", 25, False, "system@company.example", "YOUR_SMTP_PASSWORD", "system@company.example", "service-one.example")

        If receivers Is Nothing Then receivers = New List(Of HelpersObnorelPublic.EMail.EmailReceiver)

        If receivers.Count = 0 Then
            receivers.Add(New HelpersObnorelPublic.EMail.EmailReceiver(HelpersObnorelPublic.EMail.EmailReceiverType.Report, "reports@company.example"))
        End If

        HelpersObnorelPublic.EMail.SendMail(SMTP, receivers, subject, body, attachments, "")

    End Sub
End Class
End Namespace
