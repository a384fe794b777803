Namespace Global.AutoprovLibs.v1
''' <summary>
''' A licence key is stored clear (hex characters only) and shown in blocks of four joined by "-".
''' </summary>
Public Class JugglerLicenser

    ''' <summary>
    ''' The stored form of a key as typed, sent or shown: the "-" between blocks and any spaces are
    ''' removed. Nothing gives "".
    ''' </summary>
    Public Shared Function GetClearCode(code As String) As String
        Return If(code, "").Replace("-", "").Replace(" ", "")
    End Function

    Public Class Formating
        ''' <summary>
        ''' For example "0123456789ABCDEF0123" gives "0123-4567-89AB-CDEF-0123"; a last block may be
        ''' shorter.
        ''' </summary>
        Public Shared Function FormatCode(code As String) As String
            Dim clearCode As String = GetClearCode(code)
            Dim blocks As New List(Of String)
            For i As Integer = 0 To clearCode.Length - 1 Step 4
                blocks.Add(clearCode.Substring(i, Math.Min(4, clearCode.Length - i)))
            Next
            Return String.Join("-", blocks)
        End Function
    End Class

End Class
End Namespace
