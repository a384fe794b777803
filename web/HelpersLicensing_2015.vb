Imports System.ComponentModel
Imports System.IO
Imports HelpersAutoprov

''' <summary>
''' The licence page's and its handlers' licensing work: keys, phone registration, the APR (the
''' phone's licence file) and the command strings for the softphone host.
''' </summary>
Public Class HelpersLicensing_2015

    ''' <summary>
    ''' The APR template ("\Name=value" lines) in App_Data of the site; the key's or demo's values
    ''' and the scheme's parameters are written over it by HelpersNinjaTools.GenerateKeyBuffer.
    ''' </summary>
    Private Const AprTemplateFile As String = "license_template.apr"

    ''' <summary>
    ''' A demo APR: the scheme's parameters with the given (possibly empty) customer and key,
    ''' \License\IsDemo=1. On failure err holds the reason and apr stays Nothing.
    ''' </summary>
    Public Shared Sub GenarateDemoAPR(appPath As String, customerNumber As String, licenseKey As String, brandID As Integer, schemeGUID As String, autoprovURL As String,
                                      schemeParams As List(Of PhoneParams.AprParam), ByRef apr As Byte(), ByRef err As String)
        Dim aprParams As New List(Of PhoneParams.AprParam)(schemeParams)
        Software.SetBaseParams(aprParams, True, schemeGUID, autoprovURL)
        PhoneParams.SetAprParamValue(aprParams, "\License\CustomerNumber", customerNumber)
        PhoneParams.SetAprParamValue(aprParams, "\License\Key", licenseKey)
        PhoneParams.SetAprParamValue(aprParams, "\License\BrandID", brandID)
        BuildAPR(appPath, aprParams, apr, err)
    End Sub

    ''' <summary>
    ''' One line of XML without apostrophes or line breaks, as the page writes it into single-quoted
    ''' script strings and the host reads it from hid_SoftphoneApi. The third argument is True at
    ''' every call and is not read.
    ''' </summary>
    Public Shared Function BuildXmlSoftphoneApi(sessionID As String, command As HelpersLicenseForm.SoftphoneApiResponses, always As Boolean, skipResetSettings As Boolean) As String
        Return String.Format("<SoftphoneApi><SessionID>{0}</SessionID><Command>{1}</Command><SkipResetSettings>{2}</SkipResetSettings></SoftphoneApi>",
                             Security.SecurityElement.Escape(sessionID & ""), command.ToString, IIf(skipResetSettings, 1, 0))
    End Function

    ''' <summary>
    ''' Returns Could_not_load_APR_template when the template is missing and
    ''' Error_while_generating_license when the buffer cannot be made, each with err set; otherwise NotSet.
    ''' </summary>
    Private Shared Function BuildAPR(appPath As String, aprParams As List(Of PhoneParams.AprParam), ByRef apr As Byte(), ByRef err As String) As Enums.ResponseStatus
        Dim templatePath As String = Path.Combine(appPath, "App_Data", AprTemplateFile)
        If Not File.Exists(templatePath) Then
            err = "APR template not found"
            Return Enums.ResponseStatus.Could_not_load_APR_template
        End If
        Dim paramsWritten As Integer
        apr = HelpersNinjaTools.GenerateKeyBuffer(err, paramsWritten, templatePath, PhoneParams.SerializeAprParams(aprParams))
        If apr Is Nothing Then Return Enums.ResponseStatus.Error_while_generating_license
        Return Enums.ResponseStatus.NotSet
    End Function

    Public Class PageTools
        ''' <summary>
        ''' The text of "license_" &amp; the member's Description; a member without Description or
        ''' text gives its name.
        ''' </summary>
        Public Shared Function GetEnumDescription(rm As System.Resources.ResourceManager, value As Enums.ResponseStatus) As String
            Dim name As String = [Enum].GetName(GetType(Enums.ResponseStatus), value)
            Dim attr As DescriptionAttribute = Attribute.GetCustomAttribute(GetType(Enums.ResponseStatus).GetField(name), GetType(DescriptionAttribute))
            If attr Is Nothing Then Return name
            Return If(rm.GetString("license_" & attr.Description), name)
        End Function
    End Class

    Public Class DoAction
        Public Function HasBrandLicense(schemeGUID As String, licID As String, licIDLeft As String) As Boolean
            Return Queries.Licensing.HasBrandLicense(schemeGUID, licID, licIDLeft)
        End Function

        ''' <summary>
        ''' A new key as the shop makes it: the key of a test request, which saves nothing
        ''' (FormatCode shows it in the 24 characters of the page's key box); the arguments do not
        ''' change it. The caller saves it.
        ''' </summary>
        Public Function GenerateLicenseKey(isBrand As Boolean, requestedOn As Date, isTrial As Boolean) As String
            Return Queries2.ShopLicenses.RequestLicense(False, "", "", "", 0, "", "", 0, 1, "", "", "", False, False, True)
        End Function

        ''' <summary>
        ''' The APR of a saved key: its scheme's parameters with the key's data. status keeps a
        ''' success the caller already has (above 9000) and is otherwise set to
        ''' Phone_new_registeration_succeeded; a failure sets the failure's status.
        ''' </summary>
        Public Sub GenerateKeyAPR(licenseKey As String, activationDate As Date, reason As Enums.RegUnregReason, ByRef status As Enums.ResponseStatus, ByRef apr As Byte(), ByRef err As String)
            Dim key As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey = New AutoprovLibs.v1.KeysLicense.Autoprovisioning().GetJugglerKey(licenseKey)
            If key.LicenseKey = "" Then
                status = Enums.ResponseStatus.No_corresponding_license_found_into_db
                Return
            End If

            Dim profile As AutoprovLibs.v2.Structures.AutoprovProfile = Profiles.GetProfile(key.SchemeGUID)
            Dim aprParams As List(Of PhoneParams.AprParam) = PhoneParams.GetDbAprParams(profile.NameParams, profile.NumParams, "")
            PhoneParams.SetAprParamValue(aprParams, "\License\IsDemo", "0")
            PhoneParams.SetAprParamValue(aprParams, "\License\CustomerNumber", key.CustomerNumber)
            PhoneParams.SetAprParamValue(aprParams, "\License\Key", key.LicenseKey)
            PhoneParams.SetAprParamValue(aprParams, "\License\BrandID", key.BrandID)
            PhoneParams.SetAprParamValue(aprParams, "\License\SchemeGUID", key.SchemeGUID)
            PhoneParams.SetAprParamValue(aprParams, "\License\IsTestKey", IIf(key.IsTestKey, 1, 0))
            PhoneParams.SetAprParamValue(aprParams, "\License\ActivationDate", Formatting.AprDate(activationDate))
            PhoneParams.SetAprParamValue(aprParams, "\License\ValidUntil", Formatting.AprDate(key.ValidUntil))
            PhoneParams.SetAprParamValue(aprParams, "\License\Reason", CInt(reason))

            Dim result As Enums.ResponseStatus = BuildAPR(HttpRuntime.AppDomainAppPath, aprParams, apr, err)
            If result <> Enums.ResponseStatus.NotSet Then
                status = result
            ElseIf status <= Enums.ResponseStatus._9000 Then
                status = Enums.ResponseStatus.Phone_new_registeration_succeeded
            End If
        End Sub

        ''' <summary>
        ''' The phone becomes Registered under the key: its entry (by LICID, or by LICID_Left, which
        ''' then takes the full LICID) is updated, or a new one is added.
        ''' </summary>
        Public Sub RegisterPhone(licenseKey As String, licID As String, licIDLeft As String)
            Queries2.NinjaLicensing.SetPhoneStatusForceAdd(licenseKey, licID, licIDLeft, Enums.PhoneStatus.Registered)
        End Sub

        ''' <summary>
        ''' The key, or an empty one when it is unknown or of another scheme.
        ''' </summary>
        Public Function GetActivationKey(licenseKey As String, schemeGUID As String) As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey
            Dim key As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey = New AutoprovLibs.v1.KeysLicense.Autoprovisioning().GetJugglerKey(licenseKey)
            If key.SchemeGUID <> schemeGUID Then Return New AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey
            Return key
        End Function

        ''' <summary>
        ''' Phone_already_deregistered when the phone is not listed under the key.
        ''' </summary>
        Public Function UnregisterPhone(licenseKey As String, licID As String, licIDLeft As String) As Enums.ResponseStatus
            If Queries2.NinjaLicensing.UnregisterPhone(licenseKey, licID, licIDLeft) Then Return Enums.ResponseStatus.Phone_deregisteration_succeeded
            Return Enums.ResponseStatus.Phone_already_deregistered
        End Function

        ''' <summary>
        ''' The newest key of the scheme, not a trial key, that lists the phone; "" when none does.
        ''' </summary>
        Public Function GetExistingLicenseKey(schemeGUID As String, licID As String, licIDLeft As String) As String
            Return Queries.Licensing.GetPhoneLicenseKey(schemeGUID, licID, licIDLeft, False)
        End Function
    End Class

    Public Class structures
        Public Class HandlerRequest
            ''' <summary>
            ''' The handlers' query item data: {"CustomerNumber":…,"LicenseKey":…}.
            ''' </summary>
            Public Class RegisterPhone
                Public CustomerNumber As String
                Public LicenseKey As String
            End Class
        End Class

        Public Class HandlerResponse
            ''' <summary>
            ''' The handlers' JSON answer; ResponseStatus goes out as its number.
            ''' </summary>
            Public Class ResponseSoftphoneAPI
                Public [Error] As String
                Public ResponseStatus As Enums.ResponseStatus
                Public ResponseStatusString As String
                Public LicenseKey As String
                Public SoftphoneAPI As String
            End Class
        End Class
    End Class

End Class
