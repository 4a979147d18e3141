' Writes diagnostic text to log files on a fixed local drive, with one public method per topic
' choosing its file and a header before handing the text to HelpersObnorelPublic.Log.WriteLine.
' Most file names carry the date, so those topics roll over daily and the request URL log hourly;
' the editor and poll logs keep fixed names and are emptied by DeleteFileIfTooBig once they pass 2
' MB. Exception overloads flatten the InnerException chain into text and forward it to the
' matching String overload. Most methods catch and discard their own errors, so logging does not
' throw into the caller.
Imports System.Web
Imports System.Xml
Imports HelpersObnorelPublic

Namespace HelpersAutoprov
Public Class Log

    ''' <summary>
    ''' Takes everything before the last backslash as the folder and creates it when missing, so a
    ''' new day's or topic's file can be written; a path with no backslash makes Substring throw,
    ''' which every caller's Try absorbs.
    ''' </summary>
    Private Shared Sub CreateParentDirectory(ByVal filePath As String)
        Dim folder = filePath.Substring(0, filePath.LastIndexOf("\"))
        Dim di As New IO.DirectoryInfo(folder)
        If Not di.Exists Then
            di.Create()
        End If
    End Sub

    'LOG v2
    Public Shared Sub WriteRequestLog(ByVal functionName As String, ByVal respBytes As Byte())
        Try
            ' The file name has no placeholder, so every call writes to the same editor log that
            ' both WriteLog overloads use.
            Dim filePath = String.Format("C:\NinjaAutoprovAppData\NinjaAutoprovEditor.log", HttpContext.Current.Request.PhysicalApplicationPath)
            ' Checked before each write: once the file exceeds 2 MB (2,097,152 bytes) it is
            ' removed and the next write starts a fresh one.
            Log.DeleteFileIfTooBig(filePath, 1024 * 1024 * 2)
            Dim responseLength As Integer = 0
            ' A Nothing response is logged as 0 bytes instead of failing.
            If Not respBytes Is Nothing Then responseLength = respBytes.Length
            HelpersObnorelPublic.Log.WriteLine(filePath, String.Format("{0}()", functionName), String.Format("Response length: {0} bytes", responseLength))
        Catch
        End Try
    End Sub

    'LOG v2.2
    Public Shared Sub WritePollLog(ByVal pollError As String, ByVal URI As String, ByVal respPoll As String)
        Try
            Dim filePath = String.Format("C:\NinjaAutoprovAppData\NinjaAutoprovPolls.log", HttpContext.Current.Request.PhysicalApplicationPath)
            Log.DeleteFileIfTooBig(filePath, 1024 * 1024 * 2)
            ' URI on the first line, then the response with line breaks stripped, each followed by
            ' a newline; e.g. URI a and response x newline y give a, newline, xy, newline.
            Dim message As String = String.Format("{1}{0}{2}{0}", Environment.NewLine, URI, Replace(respPoll, Environment.NewLine, ""))
            HelpersObnorelPublic.Log.WriteLine(filePath, pollError, message)
        Catch
        End Try
    End Sub

    Public Shared Sub LicenseRequestInternal(ByVal xmlDoc As XmlDocument)
        Try
            Dim filePath As String = String.Format("C:\NinjaAutoprovAppData\logs\LicenseRequest\internal_{0:yyyy-MM-dd}.log", Today)
            Dim sb = New System.Text.StringBuilder()
            sb.AppendLine()
            ' The XML is re-indented for reading and starts after an empty line.
            sb.AppendLine(HelpersObnorelPublic.XML.Converts.IndentXML(xmlDoc))
            HelpersObnorelPublic.Log.WriteLine(filePath, "", sb.ToString)
        Catch
        End Try
    End Sub

    Public Shared Sub LicenseRequestExternal(ByVal dt As DataTable)
        Try
            Dim filePath As String = String.Format("C:\NinjaAutoprovAppData\logs\LicenseRequest\external_{0:yyyy-MM-dd}.log", Today)
            Dim xmlDocument = New XmlDocument()
            ' The whole DataSet that owns dt is serialized, so every table in it is logged; a
            ' table with no DataSet throws here and the entry is dropped.
            xmlDocument.LoadXml(dt.DataSet.GetXml)
            Dim sb = New System.Text.StringBuilder()
            sb.AppendLine()
            sb.AppendLine(HelpersObnorelPublic.XML.Converts.IndentXML(xmlDocument))
            HelpersObnorelPublic.Log.WriteLine(filePath, "", sb.ToString)
        Catch
        End Try
    End Sub

    Public Shared Sub [Global](ByVal ex As Exception, ByVal functionPointer As String)
        Try
            Dim filePath As String = String.Format("C:\NinjaAutoprovAppData\logs\Global\global_{0:yyyy-MM-dd}.log", Today)
            Dim sb = New System.Text.StringBuilder()
            sb.AppendLine()
            ' Request.Path needs a live HttpContext; outside a request the access throws and the
            ' entry is silently lost.
            sb.AppendLine(System.Web.HttpContext.Current.Request.Path)
            ' Walks the InnerException chain outermost first, writing Source when present and then
            ' Message, so nested causes appear in order.
            While Not ex Is Nothing
                If Not ex.Source Is Nothing Then sb.AppendLine(ex.Source)
                sb.AppendLine(ex.Message)
                ex = ex.InnerException
            End While
            ' The newline prefix makes the function name begin on a fresh line.
            HelpersObnorelPublic.Log.WriteLine(filePath, Environment.NewLine + functionPointer, sb.ToString)
        Catch
        End Try
    End Sub

    Public Shared Sub AppPools(ByVal ex As Exception)
        Try
            Dim filePath As String = String.Format("C:\NinjaAutoprovAppData\logs\AppPools\apppools_{0:yyyy-MM-dd}.log", Today)
            Dim sb = New System.Text.StringBuilder()
            ' Same chain walk as Global but without the request path, so it works when no
            ' HttpContext exists.
            While Not ex Is Nothing
                If Not ex.Source Is Nothing Then sb.AppendLine(ex.Source)
                sb.AppendLine(ex.Message)
                ex = ex.InnerException
            End While
            HelpersObnorelPublic.Log.WriteLine(filePath, String.Empty, sb.ToString)
        Catch
        End Try
    End Sub

    Public Shared Sub SoftwareSign(ByVal ex As Exception)
        Dim sb = New System.Text.StringBuilder()
        ' Each exception level adds an Exception: line before its message, e.g. an outer error
        ' wrapping one inner error yields four lines.
        While Not ex Is Nothing
            sb.AppendLine("Exception:")
            sb.AppendLine(ex.Message)
            ex = ex.InnerException
        End While
        ' Resolves to the String overload, which picks the file and handles errors.
        SoftwareSign(sb.ToString)
    End Sub

    Public Shared Sub SoftwareSign(ByVal message As String)
        Try
            Dim filePath As String = String.Format("C:\NinjaAutoprovAppData\logs\SoftwareSign\sw_sign_{0:yyyy-MM-dd}.log", Today)
            CreateParentDirectory(filePath)
            HelpersObnorelPublic.Log.WriteLine(filePath, "Software sign", message)
        Catch ex As Exception
            'nothing can be done in catch
        End Try
    End Sub

    Public Shared Sub SoftwarePatchVersion(ByVal ex As Exception)
        Dim sb = New System.Text.StringBuilder()
        While Not ex Is Nothing
            sb.AppendLine("Exception:")
            sb.AppendLine(ex.Message)
            ex = ex.InnerException
        End While
        ' Resolves to the String overload, which picks the file and handles errors.
        SoftwarePatchVersion(sb.ToString)
    End Sub

    Public Shared Sub SoftwarePatchVersion(ByVal message As String)
        Try
            Dim filePath As String = String.Format("C:\NinjaAutoprovAppData\logs\SoftwarePatchVersion\sw_path_ver_{0:yyyy-MM-dd}.log", Today)
            CreateParentDirectory(filePath)
            HelpersObnorelPublic.Log.WriteLine(filePath, "Software patch version", message)
        Catch ex As Exception
            'nothing can be done in catch
        End Try
    End Sub

    'Primena zamene ex na message, da bi moglo iz poziva za line number i Stack iz try-catch da se stavi string sa svim potrebnim detjima.
    Public Shared Sub Licensing(ByVal message As String, Optional ByVal sessionID As String = "")
        Try
            Dim filePath As String = String.Format("C:\NinjaAutoprovAppData\logs\Licensing\licensing_{0:yyyy-MM-dd}.log", Today)
            ' A non-empty sessionID gives that session its own daily file, e.g. session abc writes
            ' licensing_yyyy-MM-dd_abc.log; the > "" test is false for both an empty string and
            ' Nothing.
            If sessionID > "" Then filePath = String.Format("C:\NinjaAutoprovAppData\logs\Licensing\licensing_{0:yyyy-MM-dd}_{1}.log", Today, sessionID)
            CreateParentDirectory(filePath)
            HelpersObnorelPublic.Log.WriteLine(filePath, "Licensing", message)
        Catch ex As Exception
            'nothing can be done in catch
        End Try
    End Sub

    'Primena zamene ex na message, da bi moglo iz poziva za line number i Stack iz try-catch da se stavi string sa svim potrebnim detjima.
    Public Shared Sub LicenseCheck(ByVal message As String)
        Try
            Dim filePath As String = String.Format("C:\NinjaAutoprovAppData\logs\Licensing\license_check_{0:yyyy-MM-dd}.log", Today)
            CreateParentDirectory(filePath)
            HelpersObnorelPublic.Log.WriteLine(filePath, "Licensing", message)
        Catch ex As Exception
            'nothing can be done in catch
        End Try
    End Sub

    'Primena zamene ex na message, da bi moglo iz poziva za line number i Stack iz try-catch da se stavi string sa svim potrebnim detjima.
    Public Shared Sub LicenseCheckPoll(ByVal message As String)
        Try
            ' Poll checks get their own daily file beside license_check in the Licensing folder,
            ' under the header Poll.
            Dim filePath As String = String.Format("C:\NinjaAutoprovAppData\logs\Licensing\license_check_poll_{0:yyyy-MM-dd}.log", Today)
            CreateParentDirectory(filePath)
            HelpersObnorelPublic.Log.WriteLine(filePath, "Poll", message)
        Catch ex As Exception
            'nothing can be done in catch
        End Try
    End Sub

    'Primena zamene ex na message, da bi moglo iz poziva za line number i Stack iz try-catch da se stavi string sa svim potrebnim detjima.
    Public Shared Sub LicenseCheckYoda(ByVal message As String)
        Try
            Dim filePath As String = String.Format("C:\NinjaAutoprovAppData\logs\Licensing\license_check_yoda_{0:yyyy-MM-dd}.log", Today)
            CreateParentDirectory(filePath)
            HelpersObnorelPublic.Log.WriteLine(filePath, "Yoda", message)
        Catch ex As Exception
            'nothing can be done in catch
        End Try
    End Sub

    ''' <summary>
    ''' Unlike SoftwareSign, only the messages are joined, one per line, without an Exception:
    ''' prefix.
    ''' </summary>
    Public Shared Sub LicenseSDK(ByVal ex As Exception)
        Dim sb = New System.Text.StringBuilder()
        While Not ex Is Nothing
            sb.AppendLine(ex.Message)
            ex = ex.InnerException
        End While
        LicenseSDK(sb.ToString)
    End Sub

    Public Shared Sub LicenseSDK(ByVal message As String)
        Try
            Dim filePath As String = String.Format("C:\NinjaAutoprovAppData\logs\Licensing\license_sdk_{0:yyyy-MM-dd}.log", Today)
            CreateParentDirectory(filePath)
            HelpersObnorelPublic.Log.WriteLine(filePath, "SDK", message)
        Catch ex As Exception
            'nothing can be done in catch
        End Try
    End Sub

#Region "Licensing"

    Public Shared Sub LicenseValidation(ComputerID As String, LicenseKey As String, SchemeGUID As String, RegUnregReason As Enums.RegUnregReason)
        Try
            ' Now formats to the same date-only name that Today would give.
            Dim filePath As String = String.Format("C:\NinjaAutoprovAppData\logs\Licensing\validation_{0:yyyy-MM-dd}.log", Now)
            CreateParentDirectory(filePath)
            Dim message = New Text.StringBuilder()
            message.AppendFormat("{0}ComputerID: {1}", Environment.NewLine, ComputerID)
            message.AppendFormat("{0}SchemeGUID: {1}", Environment.NewLine, SchemeGUID)
            message.AppendFormat("{0}LicenseKey: {1}", Environment.NewLine, LicenseKey)
            ' Writes the enum member's name; a value with no named member gives Nothing, which
            ' leaves the field empty.
            message.AppendFormat("{0}UnregReason: {1}", Environment.NewLine, [Enum].GetName(GetType(Enums.RegUnregReason), RegUnregReason))
            HelpersObnorelPublic.Log.WriteLine(filePath, "Validation", message.ToString)
        Catch ex As Exception
            'nothing can be done in catch
        End Try
    End Sub

    Public Shared Sub Yoda(ByVal arrLogs As ArrayList)
        Try
            Dim filePath As String = String.Format("C:\NinjaAutoprovAppData\logs\Licensing\yoda_{0:yyyy-MM-dd}.log", Now)
            CreateParentDirectory(filePath)
            Dim message = New Text.StringBuilder()
            message.AppendFormat("{0:yyyy-MM-dd HH:mm:ss}", Now)
            message.Append(Environment.NewLine)
            ' The list is converted with Environment.NewLine as separator and framed by a
            ' timestamp line and a closing newline.
            message.Append(HelpersObnorelPublic.Common.ArrayToString(arrLogs, Environment.NewLine))
            message.Append(Environment.NewLine)
            ' Appends directly with a StreamWriter instead of WriteLine, so the entry carries only
            ' the timestamp built above.
            Using sw = New IO.StreamWriter(filePath, True)
                sw.Write("")
                sw.Write(message.ToString)
            End Using
        Catch ex As Exception
            'nothing can be done in catch
        End Try
    End Sub

#End Region

    Public Shared Sub WriteLog(ByVal ex As Exception)
        Try
            Dim filePath As String = "C:\NinjaAutoprovAppData\NinjaAutoprovEditor.log"
            ' Same editor file and 2 MB limit as WriteRequestLog; the message starts with the
            ' request path and adds one line per exception, e.g. one inner exception gives three
            ' lines.
            Log.DeleteFileIfTooBig(filePath, 1024 * 1024 * 2)
            Dim message As String = HttpContext.Current.Request.Path

            While Not ex Is Nothing
                message += Environment.NewLine
                message += ex.Message
                ex = ex.InnerException
            End While

            HelpersObnorelPublic.Log.WriteLine(filePath, "Error on function", message)

        Catch
        End Try
    End Sub

    Public Shared Sub WriteLog(ByVal functionName As String, ByVal err As String)
        Try
            ' Same fixed editor file as WriteRequestLog; the application path argument does not
            ' appear in the name.
            Dim filePath = String.Format("C:\NinjaAutoprovAppData\NinjaAutoprovEditor.log", System.Web.HttpContext.Current.Request.PhysicalApplicationPath)
            Log.DeleteFileIfTooBig(filePath, 1024 * 1024 * 2)
            HelpersObnorelPublic.Log.WriteLine(filePath, String.Format("Error in {0}()", functionName), err)
        Catch
        End Try
    End Sub

    Private Shared Sub DeleteFileIfTooBig(ByVal logFilePath As String, ByVal maxLength As Long)
        Try
            Dim fileInfo = New System.IO.FileInfo(logFilePath)
            If fileInfo.Exists AndAlso fileInfo.Length > maxLength Then
                ' The file is renamed with a yyyyMMdd_HHmmss_ prefix; after MoveTo the FileInfo
                ' points at the renamed file, so the Delete below removes it and the original name
                ' is free for the next write.
                fileInfo.MoveTo(IO.Path.Combine(fileInfo.DirectoryName, String.Format("{0}_{1}", Format(Now, "yyyyMMdd_HHmmss"), fileInfo.Name)))
                fileInfo.Delete()
            End If
        Catch ex As Exception
            'nothing can be done in catch
        End Try
    End Sub

    Public Shared Sub WriteRequestUrl(ByVal url As String)
        Try
            ' The HH00 pattern gives one file per hour, e.g. a call at 14:37 writes to the file
            ' ending -1400.log.
            Dim filePath As String = String.Format("C:\NinjaAutoprovAppData\logs\RequestURLs\request_urls_{0:yyyy-MM-dd-HH00}.log", Now)
            Dim folder As String = filePath.Substring(0, filePath.LastIndexOf("\"))
            Dim di As New IO.DirectoryInfo(folder)
            If Not di.Exists Then di.Create()

            Using sw = New IO.StreamWriter(filePath, True)
                ' Each URL is preceded by a newline and a timestamp to the second, so entries stay
                ' one per line.
                sw.Write(Environment.NewLine)
                sw.Write(Format(Now, "yyyy-MM-ddTHH:mm:ss "))
                sw.Write(url)
            End Using
        Catch
        End Try
    End Sub

    Public Class Generics
    End Class

End Class
End Namespace
