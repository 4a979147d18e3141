' Stand-in for the outside helper library HelpersObnorelPublic (InOut): file, stream and byte
' helpers, written from the callers in src/.
Namespace HelpersObnorelPublic

    Public Class InOut

        ''' <summary>The text of the file; "" and ex set when it can't be read.</summary>
        Public Shared Function ReadTextData(filePath As String, ByRef ex As Exception) As String
            Try
                Return File.ReadAllText(filePath)
            Catch e As Exception
                ex = e
                Return String.Empty
            End Try
        End Function

        ''' <summary>Writes (replaces) the file with the text; False and ex set on failure.</summary>
        Public Shared Function WriteTextData(filePath As String, text As String, ByRef ex As Exception) As Boolean
            Try
                File.WriteAllText(filePath, text)
                Return True
            Catch e As Exception
                ex = e
                Return False
            End Try
        End Function

        ''' <summary>The bytes of the file; Nothing and errMsg set when it can't be read.</summary>
        Public Shared Function FileToByteArray(ByRef errMsg As String, fileName As String) As Byte()
            Try
                Return File.ReadAllBytes(fileName)
            Catch ex As Exception
                errMsg = ex.Message
                Return Nothing
            End Try
        End Function

        ''' <summary>Reads up to length bytes from the stream (fewer when it ends first).</summary>
        Public Shared Function StreamToByteArray(stream As Stream, length As Long) As Byte()
            Dim buffer(CInt(length) - 1) As Byte
            Dim total As Integer = 0
            While total < buffer.Length
                Dim n As Integer = stream.Read(buffer, total, buffer.Length - total)
                If n = 0 Then Exit While
                total += n
            End While
            If total < buffer.Length Then Array.Resize(buffer, total)
            Return buffer
        End Function

        Public Shared Function ByteArrayToString(bytes As Byte(), encoding As System.Text.Encoding) As String
            Return encoding.GetString(bytes)
        End Function

    End Class

End Namespace
