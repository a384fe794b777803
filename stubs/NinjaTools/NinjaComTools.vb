' Stand-in for the outside library NinjaTools (a COM component): only the members this program calls, written
' from its callers. There is no COM here: the application start puts a New NinjaComTools into application state.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public Enum BufferCryptType
    AES = 0
    TripleDES = 1
End Enum

Public Interface INinjaComTools
    Function EncryptString(PlainStr As String, SaltKey As String) As String
    Function DecryptString(EncryptedStr As String, SaltKey As String) As String
    Function EncryptBuffer(inBuff() As Byte, outBuff() As Byte, salt As String, cryptType As BufferCryptType) As Boolean
    Function DecryptBuffer(inBuff() As Byte, outBuff() As Byte, salt As String, cryptType As BufferCryptType) As Boolean
    Function CreateBufferBase64(TemplateFileName As String, AllParams As String, ByRef paramsWritten As Integer, salt As String) As String
End Interface

''' <summary>
''' Keys come from the salt alone, so any instance given the same salt decrypts. No state is kept, so one
''' instance serves concurrent requests. A Nothing string counts as "", as a null BSTR does.
''' </summary>
Public Class NinjaComTools
    Implements INinjaComTools

    ''' <summary>AES (CBC) of the UTF-8 text, as Base64.</summary>
    Public Function EncryptString(PlainStr As String, SaltKey As String) As String Implements INinjaComTools.EncryptString
        Dim plain() As Byte = Encoding.UTF8.GetBytes(PlainStr & "")
        Using alg = CreateCipher(SaltKey, BufferCryptType.AES), enc = alg.CreateEncryptor()
            Return Convert.ToBase64String(enc.TransformFinalBlock(plain, 0, plain.Length))
        End Using
    End Function

    ''' <summary>
    ''' Text that is not Base64 or not encrypted with this salt gives "", so callers can test the result.
    ''' </summary>
    Public Function DecryptString(EncryptedStr As String, SaltKey As String) As String Implements INinjaComTools.DecryptString
        Try
            Dim data() As Byte = Convert.FromBase64String(EncryptedStr & "")
            Using alg = CreateCipher(SaltKey, BufferCryptType.AES), dec = alg.CreateDecryptor()
                Return Encoding.UTF8.GetString(dec.TransformFinalBlock(data, 0, data.Length))
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>Fills outBuff, as long as inBuff, with the data encrypted by the given cipher.</summary>
    Public Function EncryptBuffer(inBuff() As Byte, outBuff() As Byte, salt As String, cryptType As BufferCryptType) As Boolean Implements INinjaComTools.EncryptBuffer
        Return CryptBuffer(inBuff, outBuff, salt, cryptType)
    End Function

    Public Function DecryptBuffer(inBuff() As Byte, outBuff() As Byte, salt As String, cryptType As BufferCryptType) As Boolean Implements INinjaComTools.DecryptBuffer
        Return CryptBuffer(inBuff, outBuff, salt, cryptType)
    End Function

    ''' <summary>
    ''' The APR buffer. The template file holds "\Name=value" lines. Each parameter of AllParams ("|" or
    ''' line separated "\Name=value" entries, as Params and PhoneParams write them; empty ones, those
    ''' without a name and "=", and those starting with ";" are skipped) replaces the template line of
    ''' the same name (case ignored) or is added; paramsWritten is their count. The text is encrypted
    ''' with the salt (DecryptBuffer with BufferCryptType.AES reads it back) and returned as Base64.
    ''' A missing template throws FileNotFoundException.
    ''' </summary>
    Public Function CreateBufferBase64(TemplateFileName As String, AllParams As String, ByRef paramsWritten As Integer, salt As String) As String Implements INinjaComTools.CreateBufferBase64
        Dim lines As New List(Of String)(File.ReadAllLines(TemplateFileName))

        paramsWritten = 0
        For Each p As String In (AllParams & "").Split(New String() {"|", vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            If p.IndexOf("=") < 1 OrElse p.StartsWith(";") Then Continue For
            Dim name As String = p.Substring(0, p.IndexOf("=") + 1)
            Dim at As Integer = lines.FindIndex(Function(l) l.StartsWith(name, StringComparison.OrdinalIgnoreCase))
            If at > -1 Then lines(at) = p Else lines.Add(p)
            paramsWritten += 1
        Next

        Dim plain() As Byte = Encoding.UTF8.GetBytes(String.Join(vbCrLf, lines))
        Dim buff(plain.Length - 1) As Byte
        CryptBuffer(plain, buff, salt, BufferCryptType.AES)
        Return Convert.ToBase64String(buff)
    End Function

    Private Shared Function CreateCipher(salt As String, cryptType As BufferCryptType) As SymmetricAlgorithm
        Dim alg As SymmetricAlgorithm
        If cryptType = BufferCryptType.TripleDES Then alg = TripleDES.Create() Else alg = Aes.Create()
        Using kdf As New Rfc2898DeriveBytes(salt & "", Encoding.ASCII.GetBytes("NinjaTools"), 1000)
            alg.Key = kdf.GetBytes(alg.KeySize \ 8)
            alg.IV = kdf.GetBytes(alg.BlockSize \ 8)
        End Using
        Return alg
    End Function

    ''' <summary>
    ''' Counter mode: the data is XORed with the encrypted counter blocks (starting at the IV), so the
    ''' output is exactly as long as the input and the same call decrypts.
    ''' </summary>
    Private Shared Function CryptBuffer(inBuff() As Byte, outBuff() As Byte, salt As String, cryptType As BufferCryptType) As Boolean
        Using alg = CreateCipher(salt, cryptType)
            Dim counter() As Byte = alg.IV
            Dim keyStream(counter.Length - 1) As Byte
            alg.Mode = CipherMode.ECB
            alg.Padding = PaddingMode.None
            Using enc = alg.CreateEncryptor()
                For i As Integer = 0 To inBuff.Length - 1
                    Dim pos As Integer = i Mod counter.Length
                    If pos = 0 Then
                        enc.TransformBlock(counter, 0, counter.Length, keyStream, 0)
                        For j As Integer = counter.Length - 1 To 0 Step -1
                            counter(j) = CByte((counter(j) + 1) And 255)
                            If counter(j) <> 0 Then Exit For
                        Next
                    End If
                    outBuff(i) = inBuff(i) Xor keyStream(pos)
                Next
            End Using
        End Using
        Return True
    End Function

End Class
