Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Serialization
Imports AutoprovLibs.v1
Imports HelpersAutoprov

Public Class license_unregister_phone
    Implements System.Web.IHttpHandler

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim data As String = context.Request.QueryString("data")

        Dim jsonSer As New JavaScriptSerializer

        Dim response As New HelpersLicensing_2015.structures.HandlerResponse.ResponseSoftphoneAPI

        Dim requestJsn As HelpersLicensing_2015.structures.HandlerRequest.RegisterPhone = jsonSer.Deserialize(Of HelpersLicensing_2015.structures.HandlerRequest.RegisterPhone)(data)

        requestJsn.CustomerNumber = Trim(requestJsn.CustomerNumber)
        If requestJsn.CustomerNumber > "" Then
            If requestJsn.CustomerNumber.StartsWith("7107-") Then
                requestJsn.CustomerNumber = Replace(requestJsn.CustomerNumber, "7107-", "", , 1)
            End If
        End If

        'remove juggler_code addition if exists
        requestJsn.LicenseKey = JugglerLicenser.GetClearCode(requestJsn.LicenseKey)

        Dim license As HelpersAutoprov.XLicense.Lic = HttpContext.Current.Application("Application_License")
        Dim reqParams As New HelpersLicenseForm.RequestUrlParams(HttpContext.Current.Request, 1033)


        Dim doAction As New HelpersLicensing_2015.DoAction
        Dim responseStatus As HelpersAutoprov.Enums.ResponseStatus = HelpersAutoprov.Enums.ResponseStatus.NotSet
        Dim aprBytes As Byte() = Nothing
        Dim errorMessage As String = ""

        If requestJsn.LicenseKey > "" And reqParams.LicID > "" Then
            HelpersLicensing_2015.GenarateDemoAPR(context.Request.PhysicalApplicationPath, requestJsn.CustomerNumber, requestJsn.LicenseKey, reqParams.BrandID, reqParams.scheme.GUID, license.autoprovURL, reqParams.schemeParams, aprBytes, errorMessage)

            If errorMessage = "" And (Not aprBytes Is Nothing AndAlso aprBytes.Length > 0) Then
                responseStatus = doAction.UnregisterPhone(requestJsn.LicenseKey, reqParams.LicID, reqParams.LicID_Left)
            End If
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
