' Stand-in for the outside library HelpersObnorelPublic: only the members this program calls, written from its callers.

Public NotInheritable Class InOut

    ''' <summary>The whole file; on failure Nothing, with the reason in errorMessage.</summary>
    Public Shared Function FileToByteArray(ByRef errorMessage As String, ByVal filePath As String) As Byte()
        Try
            Return IO.File.ReadAllBytes(filePath)
        Catch ex As Exception
            errorMessage = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>Exactly length bytes from the stream, or Nothing when it holds fewer.</summary>
    Public Shared Function StreamToByteArray(ByVal stream As IO.Stream, ByVal length As Integer) As Byte()
        Dim buffer(length - 1) As Byte
        Dim total As Integer = 0
        Do While total < length
            Dim n As Integer = stream.Read(buffer, total, length - total)
            If n <= 0 Then Return Nothing
            total += n
        Loop
        Return buffer
    End Function

    ''' <summary>The text of the file, UTF-8 or as its byte order mark says; its caller names no encoding ("").</summary>
    Public Shared Function ReadTextData(ByVal filePath As String, Optional ByVal encodingName As String = "") As String
        Return IO.File.ReadAllText(filePath, System.Text.Encoding.UTF8)
    End Function

End Class
