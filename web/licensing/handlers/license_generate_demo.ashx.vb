Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.Services
Imports AutoprovLibs.v1
Imports System.Web.Script.Serialization
Imports HelpersAutoprov

Public Class license_generate_demo
    Implements System.Web.IHttpHandler

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim data As String = context.Request.QueryString("data")

        Dim jsonSer As New JavaScriptSerializer
        Dim response As New HelpersLicensing_2015.structures.HandlerResponse.ResponseSoftphoneAPI

        Dim requestJsn As HelpersLicensing_2015.structures.HandlerRequest.RegisterPhone = jsonSer.Deserialize(Of HelpersLicensing_2015.structures.HandlerRequest.RegisterPhone)(data)

        requestJsn.LicenseKey = JugglerLicenser.GetClearCode(requestJsn.LicenseKey)

        Dim license As HelpersAutoprov.XLicense.Lic = HttpContext.Current.Application("Application_License")
        Dim reqParams As New HelpersLicenseForm.RequestUrlParams(HttpContext.Current.Request, 1033)

        Dim doAction As New HelpersLicensing_2015.DoAction
        Dim responseStatus As HelpersAutoprov.Enums.ResponseStatus = HelpersAutoprov.Enums.ResponseStatus.NotSet
        Dim aprBytes As Byte() = Nothing
        Dim errorMessage As String = ""

        HelpersLicensing_2015.GenarateDemoAPR(context.Request.PhysicalApplicationPath, requestJsn.CustomerNumber, requestJsn.LicenseKey, reqParams.BrandID, reqParams.scheme.GUID, license.autoprovURL, reqParams.schemeParams, aprBytes, errorMessage)

        If errorMessage = "" And (Not aprBytes Is Nothing AndAlso aprBytes.Length > 0) Then
            doAction.UnregisterPhone(requestJsn.LicenseKey, reqParams.LicID, reqParams.LicID_Left)
            responseStatus = HelpersAutoprov.Enums.ResponseStatus.Phone_deregisteration_succeeded '9201
        End If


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
