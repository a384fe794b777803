Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Serialization
Imports HelpersAutoprov
Imports AutoprovLibs.v1

Public Class license_register_phone
    Implements System.Web.IHttpHandler

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim data As String = context.Request.QueryString("data")

        Dim jsonSer As New JavaScriptSerializer

        Dim requestJsn As HelpersLicensing_2015.structures.HandlerRequest.RegisterPhone = Nothing


        requestJsn = jsonSer.Deserialize(Of HelpersLicensing_2015.structures.HandlerRequest.RegisterPhone)(data)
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

        Dim tblLicensing As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes)

        Dim tblImportsActivations As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids)

        Dim tblImportsUnregistration As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_logs)

        Dim kl As New KeysLicense(license.Licensing.TrialDays, "3800400887653800", tblLicensing, tblImportsActivations, tblImportsUnregistration)


        Dim autoprov As New KeysLicense.Autoprovisioning

        Dim license_knr As KeysLicense.Autoprovisioning.JugglerKey = autoprov.GetJugglerKey(requestJsn.LicenseKey)
        If license_knr.LicenseKey = "" Then
            DoResponse(Enums.ResponseStatus.No_corresponding_license_found_into_db) '2279
            Exit Sub
        End If

        If Not autoprov.CustomerNumberMatches(requestJsn.CustomerNumber, license_knr.CustomerNumber) Then
            DoResponse(Enums.ResponseStatus.Customer_does_not_match) '2023
            Exit Sub
        End If

        If Not license_knr.IsTestKey And reqParams.scheme.isBrand Then
            Dim allowedBrandID As Integer = -1

            Dim schemeParams As List(Of HelpersAutoprov.PhoneParams.AprParam) = reqParams.schemeParams
            Dim str_brand_id As String = HelpersAutoprov.PhoneParams.GetAprParamValue(reqParams.schemeParams, "\Brand\BrandID")

            If IsNumeric(str_brand_id) Then
                allowedBrandID = CInt(str_brand_id)
            Else
                DoResponse(Enums.ResponseStatus.Scheme_brand_id_has_a_wrong_format)     '2171
                Exit Sub
            End If

            If allowedBrandID < 0 Then
                DoResponse(Enums.ResponseStatus.Scheme_brand_id_has_a_negative_value)
                Exit Sub
            End If

            Dim str_alt_brandids As String = HelpersAutoprov.PhoneParams.GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\AlternativeBrandIDs")
            Dim arr_alt_brandids() As String = Split(str_alt_brandids, ";")
            Dim allowedBrandIDs As New ArrayList

            allowedBrandIDs.Add(allowedBrandID)

            For Each singleBrandID As String In arr_alt_brandids
                If IsNumeric(singleBrandID) Then
                    allowedBrandIDs.Add(CInt(singleBrandID))
                End If
            Next

            If Not allowedBrandIDs.Contains(license_knr.BrandID) Then
                DoResponse(Enums.ResponseStatus.Brand_id_is_not_authorized) '2277
                Exit Sub
            End If
        Else
            If license_knr.SchemeGUID <> reqParams.scheme.GUID Then
                DoResponse(Enums.ResponseStatus.Scheme_does_not_match) '2151
                Exit Sub
            End If
        End If


        Dim aprBytes As Byte() = Nothing
        Dim errorMessage As String = ""

        Dim allow_More_licenses As Boolean = "1" = HelpersAutoprov.PhoneParams.GetAprParamValue(reqParams.schemeParams, "\CompilerValue\DontCheckLicenseCount")
        Dim response_status As HelpersAutoprov.Enums.ResponseStatus = autoprov.CheckRegisterPhone(license_knr.CustomerNumber, license_knr.LicenseKey, reqParams.LicID, allow_More_licenses)
        If response_status = Enums.ResponseStatus.Phone_already_registered Or
                response_status = Enums.ResponseStatus.Phone_reregisteration_succeeded Or
                response_status = Enums.ResponseStatus.Phone_new_registeration_succeeded Then

            Dim doAction As New HelpersLicensing_2015.DoAction

            Dim activationDate As Date = license_knr.LicenseDate
            If license.customerGUID = "6147583a1be845a5b015058a12f2844c" Then
                activationDate = Now
            End If
            doAction.GenerateKeyAPR(license_knr.LicenseKey, activationDate, Enums.RegUnregReason.Register_Manual, response_status, aprBytes, errorMessage)

            If errorMessage = "" And (Not aprBytes Is Nothing AndAlso aprBytes.Length > 0) Then
                doAction.RegisterPhone(license_knr.LicenseKey, reqParams.LicID, reqParams.LicID_Left)
            End If

            Dim isVoipswitch As Boolean = (reqParams.Window = HelpersLicenseForm.ParentWindow.VoipSwitch)
            DoResponse(response_status, aprBytes, reqParams.SessionID, isVoipswitch, "")

        Else
            DoResponse(response_status)

        End If
    End Sub

    Private Sub DoResponse(ByVal responseStatus As HelpersAutoprov.Enums.ResponseStatus, Optional ByVal [error] As String = "")
        If [error] = "" Then
            [error] = System.Enum.GetName(GetType(HelpersAutoprov.Enums.ResponseStatus), responseStatus)
            [error] = Replace([error], "_", " ")
        End If
        DoResponse(responseStatus, Nothing, 0, False, [error])
    End Sub

    Private Sub DoResponse(ByVal responseStatus As HelpersAutoprov.Enums.ResponseStatus, ByVal APR As Byte(), ByVal sessionID As String, ByVal skipResetSettings As Boolean, ByVal [error] As String)
        Dim response As New HelpersLicensing_2015.structures.HandlerResponse.ResponseSoftphoneAPI

        response.Error = [error]
        response.ResponseStatus = responseStatus
        response.ResponseStatusString = System.Enum.GetName(GetType(HelpersAutoprov.Enums.ResponseStatus), responseStatus)

        If APR IsNot Nothing AndAlso APR.Length > 0 Then
            response.LicenseKey = Convert.ToBase64String(APR)
            response.SoftphoneAPI = HelpersLicensing_2015.BuildXmlSoftphoneApi(sessionID, HelpersLicenseForm.SoftphoneApiResponses.APR, True, skipResetSettings)

            Log.Licensing("APR length: " & APR.Length & "bytes")
        End If

        HelpersTerziusPublic.json.ResponseJSonObject(response)
    End Sub

    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
