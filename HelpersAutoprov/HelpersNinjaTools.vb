' Wraps one COM encryption component, kept as a single instance in ASP.NET application state, and
' exposes string encryption and decryption, byte-buffer encryption and decryption, and key-buffer
' generation. Every public method first calls GetNinjaToolsFromApplication, which returns the
' cached instance or, when none can be read, creates one from its CLSID and tries to cache it for
' later requests.
Imports NinjaTools

Public Class HelpersNinjaTools

    ''' <summary>
    ''' Failures reading or writing application state, such as having no current HttpContext, are
    ''' swallowed, so callers still get a working instance that simply isn't cached.
    ''' </summary>
    Private Shared Function GetNinjaToolsFromApplication() As NinjaComTools
        Dim Out As NinjaComTools = Nothing

        Try
            Out = DirectCast(System.Web.HttpContext.Current.Application("Application_NinjaToolsHelper"), NinjaComTools)
        Catch ex As Exception

        End Try


        If Out Is Nothing Then
            Dim t As Type = System.Runtime.InteropServices.Marshal.GetTypeFromCLSID(New Guid("019C2D47-7B0B-4BBD-8EFB-A2A2B021215B"))
            Out = DirectCast(Activator.CreateInstance(t), NinjaComTools)

            Try
                System.Web.HttpContext.Current.Application("Application_NinjaToolsHelper") = Out
            Catch ex As Exception

            End Try
        End If
        Return Out
    End Function

    Public Shared Function EncryptString(PlainStr As String, SaltKey As String) As String
        Dim tools As NinjaTools.NinjaComTools = GetNinjaToolsFromApplication()

        Return tools.EncryptString(PlainStr, SaltKey)

    End Function

    Public Shared Function DecryptString(EncryptedStr As String, SaltKey As String) As String
        Dim tools As NinjaTools.NinjaComTools = GetNinjaToolsFromApplication()

        Return tools.DecryptString(EncryptedStr, SaltKey)

    End Function

    Public Shared Function EncryptBuffer(inBuff() As Byte, salt As String, cryptType As NinjaTools.BufferCryptType) As Byte()
        Dim tools As NinjaTools.NinjaComTools = GetNinjaToolsFromApplication()
        ' The output array has the same length as the input, and the component writes into it; an
        ' empty input gives an upper bound of -1 and so a zero-length array.
        Dim outBuff(inBuff.Length - 1) As Byte

        Dim success = tools.EncryptBuffer(inBuff, outBuff, salt, cryptType)

        Return outBuff
    End Function

    Public Shared Function DecryptBuffer(inBuff() As Byte, salt As String, cryptType As NinjaTools.BufferCryptType) As Byte()
        Dim tools As NinjaTools.NinjaComTools = GetNinjaToolsFromApplication()
        Dim outBuff(inBuff.Length - 1) As Byte

        Dim success = tools.DecryptBuffer(inBuff, outBuff, salt, cryptType)
        ' Nothing signals that the component reported a failed decryption, so callers must check
        ' for it before using the result.
        If Not success Then Return Nothing

        Return outBuff
    End Function

    ''' <summary>
    ''' Returns the decoded key bytes, or Nothing with err set to the exception message; err is left
    ''' unchanged on success.
    ''' </summary>
    Public Shared Function GenerateKeyBuffer(ByRef err As String, ByRef paramsWritten As Integer, TemplateFileName As String, AllParams As String, Optional salt As String = "") As Byte()
        Dim tools As NinjaTools.NinjaComTools = GetNinjaToolsFromApplication()
        Dim outBuff() As Byte

        Try
            ' CreateBufferBase64 is reached through the INinjaComTools interface and returns
            ' Base64 text; a Base64 decoding failure lands in the same Catch as a component error.
            Dim out = DirectCast(tools, NinjaTools.INinjaComTools).CreateBufferBase64(TemplateFileName, AllParams, paramsWritten, salt)
            outBuff = System.Convert.FromBase64String(out)
        Catch ex As Exception
            err = ex.Message
            outBuff = Nothing
        End Try

        Return outBuff
    End Function

End Class
