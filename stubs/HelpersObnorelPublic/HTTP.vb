' Stand-in for the outside library HelpersObnorelPublic: only the members this program calls, written from its callers.
Imports System.Net

''' <summary>Answers to the current request (HttpContext.Current.Response) and an HTTP GET.</summary>
Public NotInheritable Class HTTP

    Public Enum ResponseType
        ''' <summary>Raw binary body (application/octet-stream), no download prompt.</summary>
        Binary
        ''' <summary>A file download: Content-Disposition attachment with the file name.</summary>
        Attachment
    End Enum

    Public Enum ServerVariablesOutputFormat
        Html
    End Enum

    ''' <summary>The text, replacing anything written to the response so far.</summary>
    Public Shared Sub ResponseString(ByVal text As String)
        Dim resp As HttpResponse = HttpContext.Current.Response
        resp.Clear()
        resp.Write(text)
    End Sub

    ''' <summary>
    ''' The bytes as the whole response (none when data is Nothing). contentType Nothing means
    ''' application/octet-stream; endResponse ends the request after writing.
    ''' </summary>
    Public Shared Sub ResponseBYTE(ByVal data As Byte(), ByVal fileName As String, ByVal type As ResponseType, ByVal contentType As String, Optional ByVal endResponse As Boolean = False)
        Dim resp As HttpResponse = HttpContext.Current.Response
        resp.Clear()
        resp.ContentType = If(contentType, "application/octet-stream")
        If type = ResponseType.Attachment Then resp.AddHeader("Content-Disposition", String.Format("attachment; filename=""{0}""", fileName))
        If data IsNot Nothing Then resp.BinaryWrite(data)
        If endResponse Then resp.End()
    End Sub

    ''' <summary>The server variables of the current request, as an HTML table.</summary>
    Public Shared Function GetServerVariables(ByVal format As ServerVariablesOutputFormat) As String
        Dim vars As Specialized.NameValueCollection = HttpContext.Current.Request.ServerVariables
        Dim sb As New Text.StringBuilder("<table>")
        For Each key As String In vars.AllKeys
            sb.AppendFormat("<tr><td>{0}</td><td>{1}</td></tr>", HttpUtility.HtmlEncode(key), HttpUtility.HtmlEncode(vars(key)))
        Next
        Return sb.Append("</table>").ToString()
    End Function

    ''' <summary>
    ''' GET of the URL within timeoutSeconds: the body, with the answer's status in statusCode;
    ''' "" when no answer came (status RequestTimeout or ServiceUnavailable).
    ''' </summary>
    Public Shared Function ReadFromURL(ByRef statusCode As HttpStatusCode, ByVal url As String, Optional ByVal timeoutSeconds As Integer = 30) As String
        Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        request.Timeout = timeoutSeconds * 1000
        request.ReadWriteTimeout = timeoutSeconds * 1000
        Dim response As HttpWebResponse
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException
            response = CType(ex.Response, HttpWebResponse)
            If response Is Nothing Then
                statusCode = If(ex.Status = WebExceptionStatus.Timeout, HttpStatusCode.RequestTimeout, HttpStatusCode.ServiceUnavailable)
                Return ""
            End If
        End Try
        Using response
            statusCode = response.StatusCode
            Using reader As New IO.StreamReader(response.GetResponseStream())
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function

End Class
