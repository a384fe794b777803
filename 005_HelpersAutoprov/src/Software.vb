''' <summary>
''' Builds the APR (the phone's licence and parameter file).
''' </summary>
Public Class Software

    ''' <summary>
    ''' Branded scheme: the APR from the merged parameter list.
    ''' </summary>
    Public Shared Function GenerateAPR(ByRef infoError As String, templateVersion As Integer, isDemo As Boolean, schemeGUID As String, aprParams As List(Of PhoneParams.AprParam), license As XLicense.Lic) As Byte()
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Unbranded scheme: the APR from the single settings.
    ''' </summary>
    Public Shared Function GenerateAPR(ByRef infoError As String, templateVersion As Integer, isDemo As Boolean, schemeGUID As String, brandID As Integer, license As XLicense.Lic, fetchUrlSequence As Integer, checkExeName As String, licenseValidation As Boolean, paramSalt As String, skipSIPUserDatainFetchURL As Boolean, skipSIPUserPWDinFetchURL As Boolean, configureAcsProv As Boolean, acsUsername As String, acsPassword As String, isFromRequestURL As Boolean, moreParams As String) As Byte()
        Throw New NotImplementedException()
    End Function

End Class
