Imports System.IO

Namespace Global.AutoprovLibs.v2
Public Class Setup

    ''' <summary>
    ''' Builds the phone's setup from the software template and the APR; the setup is returned in
    ''' softwareBuffer. The setup is the template, zeros, the APR and the APR's length (4 bytes, little
    ''' endian): the phone finds its APR at the end of the setup or, once signed, just before the
    ''' signature. The zeros make the length 8-aligned, so the signer pads nothing after the APR.
    ''' retMsg tells the step reached; signing works in destinationFolder (the scheme's folder of the
    ''' software folder) on files that are deleted again.
    ''' </summary>
    Public Shared Sub BuildPhoneSfx(ByRef retMsg As String, ByRef softwareBuffer As Byte(), ByRef destinationFolder As String, aprBuffer As Byte(), softwareFolder As String, templatePath As String, schemeGUID As String, brandName As String, brandIsAllowed As Boolean, brandFileName As String, archiveName As String, params As String, isFromRequestURL As Boolean, signSoftware As Boolean)
        retMsg = "Reading the setup template " & templatePath
        Dim template() As Byte = File.ReadAllBytes(templatePath)

        Dim pad As Integer = (8 - (template.Length + aprBuffer.Length + 4) Mod 8) Mod 8
        Using ms As New MemoryStream
            ms.Write(template, 0, template.Length)
            ms.Write(New Byte(pad - 1) {}, 0, pad)
            ms.Write(aprBuffer, 0, aprBuffer.Length)
            ms.Write(BitConverter.GetBytes(aprBuffer.Length), 0, 4)
            softwareBuffer = ms.ToArray()
        End Using

        If signSoftware Then
            ' The maker's signing tool is not available: Debian's osslsigncode signs with the
            ' project's own certificate (Resources.res_files.signtool_certificate, no password).
            destinationFolder = Path.Combine(softwareFolder, schemeGUID)
            Directory.CreateDirectory(destinationFolder)
            Dim work As String = Path.Combine(destinationFolder, Guid.NewGuid().ToString("N"))
            Try
                File.WriteAllBytes(work & ".pfx", Global.Resources.res_files.signtool_certificate)
                File.WriteAllBytes(work & ".unsigned", softwareBuffer)
                retMsg = "Signing the setup"
                Dim psi As New ProcessStartInfo("osslsigncode", String.Format("sign -pkcs12 ""{0}.pfx"" -n ""{1}"" -in ""{0}.unsigned"" -out ""{0}.signed""", work, Replace(brandName, """", ""))) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
                Using p As Process = Process.Start(psi)
                    retMsg &= ": " & p.StandardError.ReadToEnd() & p.StandardOutput.ReadToEnd()
                    p.WaitForExit()
                    If p.ExitCode <> 0 Then Throw New IOException("osslsigncode ended with exit code " & p.ExitCode)
                End Using
                softwareBuffer = File.ReadAllBytes(work & ".signed")
            Finally
                For Each ext As String In {".pfx", ".unsigned", ".signed"}
                    File.Delete(work & ext)
                Next
            End Try
        End If
    End Sub

End Class
End Namespace
