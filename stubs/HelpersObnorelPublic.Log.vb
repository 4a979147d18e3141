' Stand-in for the outside helper library HelpersObnorelPublic (Log): appends titled, time-stamped
' entries to a text file, written from the callers in src/.
Namespace HelpersObnorelPublic

    Public Class Log

        Private Shared ReadOnly fileLock As New Object

        ''' <summary>Appends "[time] title" and the message to the file, creating its folder when missing.</summary>
        Public Shared Sub WriteLine(filePath As String, title As String, message As String)
            Dim sb As New System.Text.StringBuilder
            sb.AppendFormat("[{0:yyyy-MM-dd HH:mm:ss}] {1}", Now, title)
            sb.AppendLine()
            sb.AppendLine(message)
            SyncLock fileLock
                Dim folder As String = Path.GetDirectoryName(filePath)
                If Not String.IsNullOrEmpty(folder) AndAlso Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
                File.AppendAllText(filePath, sb.ToString)
            End SyncLock
        End Sub

    End Class

End Namespace
