' Stand-in for the outside library HelpersTerziusPublic: only the members this program calls, written from its
' callers (the licence page's handlers).
Imports System.Security.Cryptography
Imports System.Web.Script.Serialization

Public Class json
    ''' <summary>Writes the object as JSON as the whole response of the current request.</summary>
    Public Shared Sub ResponseJSonObject(obj As Object)
        Dim response As HttpResponse = HttpContext.Current.Response
        response.Clear()
        response.ContentType = "application/json"
        response.Write(New JavaScriptSerializer().Serialize(obj))
    End Sub
End Class

Public Class Enums
    Public Enum RamdomType
        UpperCaseAndNumbers
    End Enum
End Class

Public Class Common
    ''' <summary>A random string of the given length, of the characters the type names (A-Z and 0-9).</summary>
    Public Shared Function GetRandomString(length As Integer, type As Enums.RamdomType) As String
        Const chars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
        Dim bytes(length - 1) As Byte
        Using rng As New RNGCryptoServiceProvider
            rng.GetBytes(bytes)
        End Using
        Dim out As New Text.StringBuilder
        For Each b As Byte In bytes
            out.Append(chars(b Mod chars.Length))
        Next
        Return out.ToString
    End Function

    ''' <summary>The first length characters (at most 32) of a new GUID's hex digits.</summary>
    Public Shared Function NewGUID(length As Integer) As String
        Return Guid.NewGuid.ToString("N").Substring(0, length)
    End Function
End Class
