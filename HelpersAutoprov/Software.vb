''' <summary>
''' Builds the APR (the phone's licence and parameter file).
''' </summary>
Public Class Software

    ''' <summary>
    ''' Branded scheme: the APR from the merged parameter list.
    ''' </summary>
    Public Shared Function GenerateAPR(ByRef infoError As String, templateVersion As Integer, isDemo As Boolean, schemeGUID As String, aprParams As List(Of PhoneParams.AprParam), license As XLicense.Lic) As Byte()
        Dim allParams As New List(Of PhoneParams.AprParam)(aprParams)
        SetBaseParams(allParams, isDemo, schemeGUID, license.autoprovURL)

        Return WriteAPR(infoError, allParams)
    End Function

    ''' <summary>
    ''' Unbranded scheme: the APR from the single settings. moreParams (a line list) overrides them.
    ''' </summary>
    Public Shared Function GenerateAPR(ByRef infoError As String, templateVersion As Integer, isDemo As Boolean, schemeGUID As String, brandID As Integer, license As XLicense.Lic, fetchUrlSequence As Integer, checkExeName As String, licenseValidation As Boolean, paramSalt As String, skipSIPUserDatainFetchURL As Boolean, skipSIPUserPWDinFetchURL As Boolean, configureAcsProv As Boolean, acsUsername As String, acsPassword As String, isFromRequestURL As Boolean, moreParams As String) As Byte()
        Dim allParams As New List(Of PhoneParams.AprParam)
        SetBaseParams(allParams, isDemo, schemeGUID, license.autoprovURL)
        PhoneParams.SetAprParamValue(allParams, "\Brand\BrandID", brandID)
        PhoneParams.SetAprParamValue(allParams, "\Brand\CheckExeName", checkExeName)
        PhoneParams.SetAprParamValue(allParams, "\CompilerValue\FetchURLSequence", fetchUrlSequence)
        PhoneParams.SetAprParamValue(allParams, "\CompilerValue\LicenseValidation\Enabled", IIf(licenseValidation, "1", "0"))
        PhoneParams.SetAprParamValue(allParams, "\CompilerValue\SkipSIPUserDatainFetchURL", IIf(skipSIPUserDatainFetchURL, "1", "0"))
        PhoneParams.SetAprParamValue(allParams, "\CompilerValue\SkipSIPUserPWDinFetchURL", IIf(skipSIPUserPWDinFetchURL, "1", "0"))
        PhoneParams.SetAprParamValue(allParams, "\WebApp\ParamSalt", paramSalt)
        PhoneParams.SetAprParamValue(allParams, "\ProjectSpecial\ACSAuth\Enabled", IIf(configureAcsProv, "1", "0"))
        If configureAcsProv Then
            PhoneParams.SetAprParamValue(allParams, "\ProjectSpecial\ACSAuth\Username", acsUsername)
            PhoneParams.SetAprParamValue(allParams, "\ProjectSpecial\ACSAuth\Password", acsPassword)
        End If
        For Each p As PhoneParams.AprParam In PhoneParams.StringToAprParams(moreParams)
            PhoneParams.SetAprParamValue(allParams, p.Name, p.Value)
        Next

        Return WriteAPR(infoError, allParams)
    End Function

    ''' <summary>
    ''' What the phone needs to poll: its scheme (the "sch" of the poll), the server and whether it
    ''' runs as demo (the poll's "isdemo"); the licence page's demo APR starts with them too.
    ''' </summary>
    Public Shared Sub SetBaseParams(ByRef aprParams As List(Of PhoneParams.AprParam), isDemo As Boolean, schemeGUID As String, autoprovURL As String)
        PhoneParams.SetAprParamValue(aprParams, "\License\SchemeGUID", schemeGUID)
        PhoneParams.SetAprParamValue(aprParams, "\License\AutoprovURL", autoprovURL)
        PhoneParams.SetAprParamValue(aprParams, "\License\IsDemo", IIf(isDemo, "1", "0"))
    End Sub

    ''' <summary>
    ''' The APR from the template of the configuration table (AprTemplatePath), encrypted with the
    ''' component's default salt, as the phone reads it before it knows any salt. On failure
    ''' infoError tells why and Nothing is returned.
    ''' </summary>
    Private Shared Function WriteAPR(ByRef infoError As String, aprParams As List(Of PhoneParams.AprParam)) As Byte()
        Dim drConfig As DataRow = HelpersObnorelPublic.SQL2.SELECT_ROW_FROM_TABLE(DB.GetTableName(AutoprovConsts.dbTables.ninja_configuration), "Deleted=0", False)
        If drConfig Is Nothing Then
            infoError = "No APR template configured"
            Return Nothing
        End If

        Dim paramsWritten As Integer = 0
        Return HelpersNinjaTools.GenerateKeyBuffer(infoError, paramsWritten, drConfig.Item("AprTemplatePath").ToString, PhoneParams.SerializeAprParams(aprParams))
    End Function

End Class
