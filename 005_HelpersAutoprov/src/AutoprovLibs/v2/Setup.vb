Namespace Global.AutoprovLibs.v2
Public Class Setup

    ''' <summary>
    ''' Builds the phone's setup from the software template and the APR; the setup is returned in
    ''' softwareBuffer.
    ''' </summary>
    Public Shared Sub BuildPhoneSfx(ByRef retMsg As String, ByRef softwareBuffer As Byte(), ByRef destinationFolder As String, aprBuffer As Byte(), softwareFolder As String, templatePath As String, schemeGUID As String, brandName As String, brandIsAllowed As Boolean, langID As String, brandID As String, params As String, isFromRequestURL As Boolean, signSoftware As Boolean)
        Throw New NotImplementedException()
    End Sub

End Class
End Namespace
