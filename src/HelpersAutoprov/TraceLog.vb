' Writes a licensing trace with the call stack when a license key, and optionally a phone id,
' matches an entry in the configured logging list. The entry goes through Log.Licensing into its
' daily file, and any failure is discarded.
Imports System.Web

Namespace HelpersAutoprov
Public Class TraceLog

    Public Shared Sub TraceLogCaller_LicenseKey(ByVal licenseKey As String, ByVal phoneId As String, ByVal comment As String)
        ' Empty or Nothing keys return at once, before the configuration is read.
        If String.IsNullOrEmpty(licenseKey) Then Return
        Try
            Dim cfg = AutoprovLibs.v2.Config.GetConfig(False, 0)
            If Not cfg Is Nothing AndAlso Not cfg.Logging Is Nothing Then
                ' Dashes are stripped only from the configured key, so the caller's key must
                ' already be without dashes; an empty phoneId matches any entry, otherwise PhoneID
                ' may hold the raw id or its MD5 hash.
                If cfg.Logging.Find(Function(x) Replace(x.LicenseKey, "-", "") = licenseKey And (String.IsNullOrEmpty(phoneId) Or x.PhoneID = phoneId Or x.PhoneID = HelpersObnorelPublic.Crypt.MD5.MD5Hash(phoneId))) IsNot Nothing Then
                    Dim msg = New System.Text.StringBuilder()
                    msg.Append(HttpContext.Current.Request.Url.ToString)
                    msg.Append("License key:" & vbTab & licenseKey)
                    If Not String.IsNullOrEmpty(phoneId) Then msg.Append("Phone id:" & vbTab & phoneId)
                    If Not String.IsNullOrEmpty(comment) Then msg.Append("Comment:" & vbTab & comment)
                    Dim sTrace = New System.Diagnostics.StackTrace()
                    Dim depth As Integer = 0
                    ' Frames run from this method outward, each indented one tab deeper; the walk
                    ' stops after the Page OnInit frame, leaving out the frames below it.
                    For Each frame As System.Diagnostics.StackFrame In sTrace.GetFrames
                        Dim indent As String = String.Join("", Enumerable.Repeat(vbTab, depth))
                        msg.AppendLine()
                        msg.Append(indent & frame.GetMethod.Name)
                        msg.AppendLine()
                        msg.Append(indent & frame.GetMethod.ReflectedType.Name)
                        msg.AppendLine()
                        depth += 1
                        If frame.GetMethod.Name = "OnInit" And frame.GetMethod.ReflectedType.Name = "Page" Then
                            Exit For
                        End If
                    Next
                    Log.Licensing(msg.ToString)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
End Namespace
