Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Serialization
Imports AutoprovLibs.v1
Imports HelpersAutoprov

Public Class license_activate_new_trial
    Implements System.Web.IHttpHandler
    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim response As New HelpersLicensing_2015.structures.HandlerResponse.ResponseSoftphoneAPI
        Dim jsonSer As New JavaScriptSerializer

        Dim responseStatus As HelpersAutoprov.Enums.ResponseStatus = HelpersAutoprov.Enums.ResponseStatus.NotSet
        Dim aprBytes As Byte() = Nothing
        Dim errorMessage As String = ""

        Dim license As HelpersAutoprov.XLicense.Lic = HttpContext.Current.Application("Application_License")
        Dim reqParams As New HelpersLicenseForm.RequestUrlParams(HttpContext.Current.Request, 1033)

        Dim doAction As New HelpersLicensing_2015.DoAction
        If doAction.HasBrandLicense(reqParams.scheme.GUID, reqParams.LicID, reqParams.LicID_Left) Then
            responseStatus = HelpersAutoprov.Enums.ResponseStatus.Brand_has_already_a_key '2281
            GoTo SendResponse
        End If

        Dim isBrand As Boolean = (reqParams.BrandID >= 100 And reqParams.BrandID < 600)
        Dim newLicenseKey As String = doAction.GenerateLicenseKey(isBrand, Now, True)

        'Save license
        Dim customerNumber As String = String.Format("TRIAL_{0:yyMMddHHmm}{1}", Now, HelpersTerziusPublic.Common.GetRandomString(4, HelpersTerziusPublic.Enums.RamdomType.UpperCaseAndNumbers))
        Dim email As String = customerNumber

        Dim licenseExpires As Date = Now.AddDays(Math.Max(license.Licensing.TrialDays, 7))
        Dim softphoneUser As String = customerNumber
        Dim softphonePassword As String = customerNumber
        Dim planID As String = ""

        If Not Queries2.NinjaLicensing.SaveLicense(license.Licensing.UseInternRequest, license.customerGUID, "", "", "", customerNumber, email, reqParams.scheme.GUID, reqParams.BrandID, Now, newLicenseKey, 1, 1, True, Now, licenseExpires, softphoneUser, softphonePassword, planID) Then
            responseStatus = HelpersAutoprov.Enums.ResponseStatus.Could_not_save_license_into_db '2307
            GoTo SendResponse
        End If

        'Generate APR Bytes
        doAction.GenerateKeyAPR(newLicenseKey, Now, Enums.RegUnregReason.Register_Auto_Trial, responseStatus, aprBytes, errorMessage)

        If errorMessage = "" And (Not aprBytes Is Nothing AndAlso aprBytes.Length > 0) Then
            'Register Phone
            doAction.RegisterPhone(newLicenseKey, reqParams.LicID, reqParams.LicID_Left)
        Else
            Queries2.NinjaLicensing.RemoveLicense(newLicenseKey)
        End If

SendResponse:
        response.Error = errorMessage
        response.ResponseStatus = responseStatus
        response.ResponseStatusString = System.Enum.GetName(GetType(HelpersAutoprov.Enums.ResponseStatus), responseStatus)

        If Not (aprBytes Is Nothing OrElse aprBytes.Length = 0) Then
            response.LicenseKey = Convert.ToBase64String(aprBytes)
            response.SoftphoneAPI = HelpersLicensing_2015.BuildXmlSoftphoneApi(reqParams.SessionID, HelpersLicenseForm.SoftphoneApiResponses.APR, True, False)
        End If
        HelpersTerziusPublic.json.ResponseJSonObject(response)
    End Sub

    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property
End Class
