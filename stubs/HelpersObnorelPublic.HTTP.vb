' Stand-in for the outside helper library HelpersObnorelPublic (HTTP): writing bytes as the
' current ASP.NET response and a plain HTTP GET, written from the callers in src/.
Imports System.Web

Namespace HelpersObnorelPublic

    Public Class HTTP

        Public Enum ResponseType
            XML
            Attachment
        End Enum

        ''' <summary>
        ''' Replaces the current response with the bytes (content type from responseType, the file name in
        ''' Content-Disposition, Content-Length) and ends the response.
        ''' </summary>
        Public Shared Sub ResponseBYTE(bytes As Byte(), fileName As String, responseType As ResponseType, encoding As System.Text.Encoding)
            Dim response As HttpResponse = HttpContext.Current.Response
            response.Clear()
            If responseType = ResponseType.XML Then
                response.ContentType = "text/xml"
                response.AddHeader("Content-Disposition", String.Format("inline; filename={0}", fileName))
            Else
                response.ContentType = "application/octet-stream"
                response.AddHeader("Content-Disposition", String.Format("attachment; filename={0}", fileName))
            End If
            If encoding IsNot Nothing Then response.ContentEncoding = encoding
            response.AddHeader("Content-Length", bytes.Length.ToString)
            response.BinaryWrite(bytes)
            response.End()
        End Sub

        ''' <summary>
        ''' GETs the URL (timeout in seconds) and returns the body. statusCode gets the HTTP status; without
        ''' an answer it gets RequestTimeout (timeout) or ServiceUnavailable.
        ''' </summary>
        Public Shared Function ReadFromURL(ByRef statusCode As System.Net.HttpStatusCode, url As String, timeoutSeconds As Integer) As String
            Dim req As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(url), System.Net.HttpWebRequest)
            req.Method = "GET"
            req.Timeout = timeoutSeconds * 1000
            Dim resp As System.Net.HttpWebResponse
            Try
                resp = CType(req.GetResponse(), System.Net.HttpWebResponse)
            Catch ex As System.Net.WebException When ex.Response IsNot Nothing
                resp = CType(ex.Response, System.Net.HttpWebResponse)
            Catch ex As System.Net.WebException
                statusCode = If(ex.Status = System.Net.WebExceptionStatus.Timeout, System.Net.HttpStatusCode.RequestTimeout, System.Net.HttpStatusCode.ServiceUnavailable)
                Return String.Empty
            End Try
            Using resp
                statusCode = resp.StatusCode
                Using reader As New IO.StreamReader(resp.GetResponseStream())
                    Return reader.ReadToEnd()
                End Using
            End Using
        End Function

    End Class

End Namespace
