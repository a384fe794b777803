Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Serialization
Imports AutoprovLibs.v1
Imports HelpersAutoprov

Public Class license_register_dalmetro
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
        If reqParams.LicenseKey = "" Then
            reqParams.LicenseKey = doAction.GetExistingLicenseKey(reqParams.scheme.GUID, reqParams.LicID, reqParams.LicID_Left)
        End If

        Dim licenseDate As Date = New Date(2099, 12, 31, 23, 59, 59)
        If reqParams.LicenseKey = "" Then
            Dim isBrand As Boolean = (reqParams.BrandID >= 100 And reqParams.BrandID < 600)

            Dim customerNumber_start As String = Format(Now, "yyMMddHHmm")

            'if Request.LicenseKey = "" then generate new Key and register license
            Dim patternCustomerNumber As String = "4160261_{0}{1}"
            Dim customerNumber As String = String.Format(patternCustomerNumber, customerNumber_start, HelpersTerziusPublic.Common.NewGUID(4).ToUpper)
            Dim email As String = String.Format(patternCustomerNumber, customerNumber_start, HelpersTerziusPublic.Common.NewGUID(4).ToUpper)
            Dim dalmetro_kundenr As String = String.Format(patternCustomerNumber, "", HelpersTerziusPublic.Common.NewGUID(10).ToUpper)
            Dim dalmetro_vertragid As String = String.Format(patternCustomerNumber, "", HelpersTerziusPublic.Common.NewGUID(10).ToUpper)

            Dim softphoneUser As String = ""

            Dim newLicenseKey As String = doAction.GenerateLicenseKey(isBrand, Now, False)

            Dim activationDate As Date = New Date(1899, 12, 31)
            If Not Queries2.NinjaLicensing.SaveLicense(license.Licensing.UseInternRequest, license.customerGUID, "", "", "", customerNumber, email, reqParams.scheme.GUID, reqParams.BrandID, Now, newLicenseKey, 1, 1, False, Now, activationDate, dalmetro_kundenr, dalmetro_vertragid, softphoneUser) Then
                responseStatus = HelpersAutoprov.Enums.ResponseStatus.Could_not_save_license_into_db '2307
                GoTo SendResponse
            End If

            'Generate APR Bytes
            doAction.GenerateKeyAPR(newLicenseKey, licenseDate, HelpersAutoprov.Enums.RegUnregReason.Register_Auto_dalmeTro, responseStatus, aprBytes, errorMessage)

            If errorMessage = "" And (Not aprBytes Is Nothing AndAlso aprBytes.Length > 0) Then
                'Register Phone
                doAction.RegisterPhone(newLicenseKey, reqParams.LicID, reqParams.LicID_Left)
            Else
                Queries2.NinjaLicensing.RemoveLicense(newLicenseKey)
            End If

        Else
            Dim license_key = doAction.GetActivationKey(reqParams.LicenseKey, reqParams.scheme.GUID)
            If license_key.LicenseKey = "" Then
                responseStatus = HelpersAutoprov.Enums.ResponseStatus.No_corresponding_license_found_into_db '2279
                GoTo SendResponse
            End If
            If Not license_key.IsActive Then
                responseStatus = HelpersAutoprov.Enums.ResponseStatus.License_is_not_active '3031
                GoTo SendResponse
            End If

            HelpersAutoprov.Queries.Licensing.UpdatePhoneID(license_key.LicenseKey, reqParams.LicID_Left, reqParams.LicID)

            'Generate APR Bytes
            doAction.GenerateKeyAPR(license_key.LicenseKey, licenseDate, Enums.RegUnregReason.Register_Auto_dalmeTro, responseStatus, aprBytes, errorMessage)

            If errorMessage = "" And (Not aprBytes Is Nothing AndAlso aprBytes.Length > 0) Then
                doAction.RegisterPhone(license_key.LicenseKey, reqParams.LicID, reqParams.LicID_Left)
            End If
        End If


SendResponse:
        response.Error = errorMessage
        response.ResponseStatus = responseStatus
        response.ResponseStatusString = System.Enum.GetName(GetType(HelpersAutoprov.Enums.ResponseStatus), responseStatus)

        If Not (aprBytes Is Nothing OrElse aprBytes.Length = 0) Then
            response.LicenseKey = Convert.ToBase64String(aprBytes)
            response.SoftphoneAPI = HelpersLicensing_2015.BuildXmlSoftphoneApi(reqParams.SessionID, HelpersLicenseForm.SoftphoneApiResponses.APR, True, True)
        End If
        HelpersTerziusPublic.json.ResponseJSonObject(response)
    End Sub

    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property
End Class
