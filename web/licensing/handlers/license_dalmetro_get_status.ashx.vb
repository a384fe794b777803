Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Serialization
Imports HelpersAutoprov
Imports AutoprovLibs.v1

Public Class license_dalmetro_get_status
    Implements System.Web.IHttpHandler



    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim response As New HelpersLicensing_2015.structures.HandlerResponse.ResponseSoftphoneAPI
        Dim jsonSer As New JavaScriptSerializer

        Dim responseStatus As HelpersAutoprov.Enums.ResponseStatus = HelpersAutoprov.Enums.ResponseStatus.NotSet

        Dim license As HelpersAutoprov.XLicense.Lic = HttpContext.Current.Application("Application_License")
        Dim reqParams As New HelpersLicenseForm.RequestUrlParams(HttpContext.Current.Request, 1033)

        Dim doAction As New HelpersLicensing_2015.DoAction
        Dim license_key As KeysLicense.Autoprovisioning.JugglerKey = doAction.GetActivationKey(reqParams.LicenseKey, reqParams.scheme.GUID)
        If license_key.LicenseKey = "" Then
            responseStatus = Enums.ResponseStatus.No_corresponding_license_found_into_db '2279
            GoTo SendResponse
        End If
        If Not license_key.IsActive Then
            responseStatus = Enums.ResponseStatus.License_is_not_active '3031
            GoTo SendResponse
        End If

        Dim phoneStatus As Enums.PhoneStatus = LICID.GetPhoneStatus(license_key, reqParams.LicID, reqParams.LicID_Left)
        If phoneStatus = Enums.PhoneStatus.NotSet OrElse phoneStatus = Enums.PhoneStatus.Unregistered Then
            responseStatus = Enums.ResponseStatus.Activation_status_not_registered
        Else
            responseStatus = Enums.ResponseStatus.Activation_status_registered
        End If

SendResponse:
        response.ResponseStatus = responseStatus
        response.ResponseStatusString = System.Enum.GetName(GetType(HelpersAutoprov.Enums.ResponseStatus), responseStatus)

        HelpersTerziusPublic.json.ResponseJSonObject(response)
    End Sub

    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property
End Class
