Imports System.IO
Imports System.Web
Imports System.Net
Imports HelpersObnorelPublic
Imports AutoprovLibs.v1
Imports SharedLibraries
Imports HelpersAutoprov
Imports Enums = HelpersAutoprov.Enums
Imports Common = HelpersObnorelPublic.Common

Partial Class licenseRequest
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Application license object loaded from application state in Page_Init; every later step
    ''' reads its settings, such as the enabled flag, the allowed caller IPs, the customer GUID, the
    ''' salt key and whether keys come from the local database or a remote server.
    ''' </summary>
    Private _lic As XLicense.Lic

    ''' <summary>
    ''' Holds one parsed and validated license request. Each check either fills fields or sets
    ''' QueryStringError and stops parsing, so at most one error code is carried, and ResponseXML
    ''' turns the object into the reply.
    ''' </summary>
    Private Class QueryString
#Region "Enums"
        ''' <summary>
        ''' Error codes sent to the caller as ErrorCode. When no explicit text is set, ResponseXML
        ''' builds the ErrorString from the member name: a double underscore becomes a hyphen and a
        ''' single underscore becomes a space, so renaming a member changes the message callers see.
        ''' </summary>
        Enum [Error]
            NotSet = 0
            Service_is_disabled = 100
            Remote_host_not_allowed_to_use_this_service = 101
            No_request_type_defined = 102

            Partner_GUID_not_found_or_empty_in_the_autoprovisioning_license = 109

            Scheme_GUID_is_empty_in_the_request_url_please_check_parameter_named_SID = 111

            License_key_is_empty_in_the_request_url_please_check_parameter_named_AID = 211
            License_key_cannot_be_found_in_the_database = 212

            Customer_number_is_empty_in_the_request_url_please_check_parameter_named_CUNR = 301
            Invoice_number_is_empty_in_the_request_url_please_check_parameter_named_INVNR = 311
            Quantity_is_empty_or_not_in_the_correct_format_in_the_request_url_please_check_parameter_named_QTY = 321

            Cannot_decrypt_parameter_CUNR_please_use_BASE64_UTF8_encoding = 351
            Cannot_decrypt_parameter_INVNR_please_use_BASE64_UTF8_encoding = 353
            Cannot_decrypt_parameter_FIRSTNAME_please_use_BASE64_UTF8_encoding = 355
            Cannot_decrypt_parameter_LASTNAME_please_use_BASE64_UTF8_encoding = 357
            Cannot_decrypt_parameter_COMPANY_please_use_BASE64_UTF8_encoding = 359

            Profile_not_found = 501
            Profile_is_not_active = 503
            Profile_is_flagged_as_brand = 505
            Profile_validation_date_expired = 507

            Brand_ID_is_0_or_not_defined = 511

            Found_a_previous_request_for_these_customer__invoice__profile_in_the_database = 601

            'DB_intern
            Cannot_read_application_license = 1011
            Try_catch_error = 1021

            'Remote request server
            Remote_server_not_accessible_500 = 1500
            Remote_server_error_response = 1511
            Remote_server_returns_wrong_key_format = 1521
        End Enum

#End Region

#Region "Public declarations, Constructors"

        ''' <summary>
        ''' NotSet means the request passed every check; any other value makes ResponseXML emit an
        ''' Errors block instead of LicenseKeys.
        ''' </summary>
        Public QueryStringError As [Error] = [Error].NotSet
        ''' <summary>
        ''' Extra error text. If it is non-empty it replaces the message derived from the enum name.
        ''' </summary>
        Public QueryStringErrorString As String = ""

        ''' <summary>
        ''' Set only through GetRequestType; it stays NotSet for a missing or unknown "type"
        ''' parameter.
        ''' </summary>
        Public RequestType As Enums.ServiceRequestType = Enums.ServiceRequestType.NotSet


        ''' <summary>
        ''' Starts as a fresh instance so BuildRequestData and ResponseXML can read LicenseKey even
        ''' for request_license, where no key is loaded from the database.
        ''' </summary>
        Public JugglerKey As New KeysLicense.Autoprovisioning.JugglerKey

        Public CustomerGUID As String = ""

        Public SchemeGUID As String = ""
        Public BrandID As Integer = 0

        Public InvoiceNumber As String = ""
        Public CustomerNumber As String = ""

        Public Firstname As String = ""
        Public Lastname As String = ""
        Public Company As String = ""

        Public Quantity As Integer = 0
        Public IsTestRequest As Boolean = False

        ''' <summary>
        ''' Builds an error-only carrier. It still reads "type" from the current request so the
        ''' error XML can report which request type failed.
        ''' </summary>
        Public Sub New(ByVal _queryStringErrorString As String)
            With HttpContext.Current.Request
                RequestType = GetRequestType(.QueryString("type"))
                QueryStringError = [Error].NotSet
                QueryStringErrorString = _queryStringErrorString
            End With
        End Sub
        ''' <summary>
        ''' Parses and validates the query string in a fixed order: partner GUID, type, qty, then
        ''' either the license key lookup (update/remove) or Base64 fields, scheme checks and the
        ''' duplicate check (request). The first failure sets QueryStringError and leaves the
        ''' remaining fields at their defaults.
        ''' </summary>
        Public Sub New(ByVal _customerGUID As String, ByVal saltKey As String, ByVal requQueryString As System.Collections.Specialized.NameValueCollection)
            With requQueryString
                QueryStringError = [Error].NotSet
                CustomerGUID = _customerGUID
                SchemeGUID = .Item("sid")
                ' Only test=1 makes this a test request; "2", "yes" or a missing value give False.
                Me.IsTestRequest = ((.Item("test") > "" AndAlso IsNumeric(.Item("test")) AndAlso CInt(.Item("test")) = 1))


                If CustomerGUID = "" Then
                    Me.QueryStringError = [Error].Partner_GUID_not_found_or_empty_in_the_autoprovisioning_license

                Else

                    ' Get the request type
                    Try
                        ' An unknown type string returns NotSet and is reported as code 102, the
                        ' same as a missing one.
                        Me.RequestType = Me.GetRequestType(.Item("type"))
                        If Me.RequestType = Enums.ServiceRequestType.NotSet Then
                            Me.QueryStringError = [Error].No_request_type_defined
                            Exit Sub
                        End If
                    Catch ex As Exception
                        Me.QueryStringError = [Error].No_request_type_defined
                        Exit Sub
                    End Try

                    ' Get number of licenses
                    If (Me.RequestType = Enums.ServiceRequestType.request_license Or
                        Me.RequestType = Enums.ServiceRequestType.update_license) Then
                        ' Quantity is required for request and update only. For example qty=3
                        ' gives Quantity 3, while qty=0, qty=abc or no qty give error 321.
                        If (.Item("qty") = "" OrElse
                            Not IsNumeric(.Item("qty")) OrElse
                            .Item("qty") < 1) Then
                            Me.QueryStringError = [Error].Quantity_is_empty_or_not_in_the_correct_format_in_the_request_url_please_check_parameter_named_QTY
                            Exit Sub
                        Else
                            ' CInt rounds fractional input to the nearest even integer, so qty=2.5
                            ' becomes 2.
                            Me.Quantity = CInt(.Item("qty"))
                        End If
                    End If


                    ' Update and remove identify the license by key alone; scheme, invoice and
                    ' customer number are taken from the stored key, not from the URL.
                    If (Me.RequestType = Enums.ServiceRequestType.update_license Or
                        Me.RequestType = Enums.ServiceRequestType.remove_license) Then

                        Dim AID As String = .Item("aid")
                        ' Resolve possible masks in AID
                        AID = Replace(AID, "-", "")
                        ' Strips display formatting from the key, e.g. "ABCD-EFGH 1234" becomes
                        ' "ABCDEFGH1234" before the lookup.
                        AID = Replace(AID, " ", "")
                        If AID = "" Then
                            Me.QueryStringError = [Error].License_key_is_empty_in_the_request_url_please_check_parameter_named_AID
                            Exit Sub

                        Else
                            ' Try to find this license in the db
                            Dim dbLicensingTable As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes)
                            Dim dbProductList As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids)
                            Dim dbProfiles As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_schemes)

                            Dim licensing As New KeysLicense(7, saltKey, dbLicensingTable, dbProductList, dbProfiles)
                            Dim intern As New KeysLicense.Autoprovisioning

                            ' An empty GUID on the returned key is treated as "not found" (error
                            ' 212).
                            Me.JugglerKey = intern.GetJugglerKey(AID)
                            If Me.JugglerKey.GUID = "" Then
                                Me.QueryStringError = [Error].License_key_cannot_be_found_in_the_database
                                Exit Sub
                            End If

                            Me.SchemeGUID = Me.JugglerKey.SchemeGUID
                            Me.InvoiceNumber = Me.JugglerKey.InvoiceNumber
                            Me.CustomerNumber = Me.JugglerKey.CustomerNumber
                            ' Leaves early, so for update/remove the name fields, the scheme
                            ' active/brand/expiry checks and the duplicate check are skipped, and
                            ' BrandID stays 0.
                            Exit Sub
                        End If
                    End If


                    ' Here are the sheme, invoice, Firstname, Lastname, customer number - and company name encoded
                    ' Decode them.

                    Try
                        ' URL decoding turns a "+" in Base64 text into a space, so spaces are
                        ' turned back into "+" before decoding; a decode failure maps to the
                        ' parameter's own error code.
                        Me.InvoiceNumber = Replace(.Item("invnr"), " ", "+")
                        Me.InvoiceNumber = Common.Base64Decode(Me.InvoiceNumber, Common.Base64Coding.UTF8)

                    Catch ex As Exception
                        Me.QueryStringError = [Error].Cannot_decrypt_parameter_INVNR_please_use_BASE64_UTF8_encoding
                        Exit Sub
                    End Try
                    ' Same space-to-plus repair and UTF-8 Base64 decoding as for invnr, with its
                    ' own error code; the name fields below follow the same pattern.
                    Try
                        Me.CustomerNumber = Replace(.Item("cunr"), " ", "+")
                        Me.CustomerNumber = Common.Base64Decode(Me.CustomerNumber, Common.Base64Coding.UTF8)

                    Catch ex As Exception
                        Me.QueryStringError = [Error].Cannot_decrypt_parameter_CUNR_please_use_BASE64_UTF8_encoding
                        Exit Sub
                    End Try
                    Try
                        Me.Firstname = Replace(.Item("firstname"), " ", "+")
                        Me.Firstname = Common.Base64Decode(Me.Firstname, Common.Base64Coding.UTF8)
                    Catch ex As Exception
                        Me.QueryStringError = [Error].Cannot_decrypt_parameter_FIRSTNAME_please_use_BASE64_UTF8_encoding
                        Exit Sub
                    End Try
                    Try
                        Me.Lastname = Replace(.Item("lastname"), " ", "+")
                        Me.Lastname = Common.Base64Decode(Me.Lastname, Common.Base64Coding.UTF8)
                    Catch ex As Exception
                        Me.QueryStringError = [Error].Cannot_decrypt_parameter_LASTNAME_please_use_BASE64_UTF8_encoding
                        Exit Sub
                    End Try

                    Try
                        Me.Company = Replace(.Item("company"), " ", "+")
                        Me.Company = Common.Base64Decode(Me.Company, Common.Base64Coding.UTF8)

                    Catch ex As Exception
                        Me.QueryStringError = [Error].Cannot_decrypt_parameter_COMPANY_please_use_BASE64_UTF8_encoding
                        Exit Sub
                    End Try

                    ' Do some pre-checks

                    If Me.SchemeGUID = "" Then
                        ' The scheme check runs after decoding, so a bad invnr is reported before
                        ' an empty sid.
                        Me.QueryStringError = [Error].Scheme_GUID_is_empty_in_the_request_url_please_check_parameter_named_SID
                        Exit Sub
                    End If

                    If Me.CustomerNumber = "" Then
                        Me.QueryStringError = [Error].Customer_number_is_empty_in_the_request_url_please_check_parameter_named_CUNR
                        Exit Sub
                    End If

                    If Me.InvoiceNumber = "" Then
                        Me.QueryStringError = [Error].Invoice_number_is_empty_in_the_request_url_please_check_parameter_named_INVNR
                        Exit Sub
                    End If

                    ' Query the scheme table
                    Dim dr As DataRow = Queries2.XWCG.getScheme(Me.SchemeGUID)
                    ' Request_license needs an existing scheme row; the following checks read
                    ' Active, brandId and ValidUntil from that row.
                    If dr Is Nothing Then
                        Me.QueryStringError = [Error].Profile_not_found
                        Exit Sub
                    End If

                    ' Check the scheme active flag
                    If dr("Active") = 0 Then
                        ' An Active value of 0 rejects the request with code 503.
                        Me.QueryStringError = [Error].Profile_is_not_active
                        Exit Sub
                    End If

                    ' Check the brand ID is not 0
                    If dr("brandId") < 1 Then
                        ' A brandId of 0 or below is rejected (511); a valid value is copied to
                        ' BrandID only after the expiry check.
                        Me.QueryStringError = [Error].Brand_ID_is_0_or_not_defined
                        Exit Sub
                    End If

                    ' Check the validity date
                    Dim dtValidUntil As Date = dr("ValidUntil")
                    ' A ValidUntil in 1899 or earlier skips the expiry check, matching the
                    ' 1899-12-31 date written as the history date when a license is saved.
                    If dtValidUntil.Year > 1899 Then
                        ' Compares against tomorrow at midnight, so a scheme valid until today is
                        ' already rejected; for example, if today is the 10th, a ValidUntil of the
                        ' 10th fails and only the 11th or later passes.
                        If dr("ValidUntil") < Today.AddDays(1) Then
                            ' Scheme validation day is gone. Do not process.
                            Me.QueryStringError = [Error].Profile_validation_date_expired
                            Exit Sub
                        End If
                    End If

                    Me.BrandID = CInt(dr("brandId"))

                    ' Check if this request has already processed
                    If Queries2.NinjaLicensing.HasAlreadyRequested(Me.InvoiceNumber, Me.CustomerNumber, Me.SchemeGUID) Then
                        ' The same invoice, customer number and scheme may produce a license only
                        ' once; a repeat gets code 601 before any key is requested.
                        Me.QueryStringError = [Error].Found_a_previous_request_for_these_customer__invoice__profile_in_the_database
                        Exit Sub
                    End If

                End If
            End With
        End Sub


        ''' <summary>
        ''' Matches the lowercased input against the enum member names, so "Request_License" is
        ''' accepted as request_license. It also writes the result into RequestType.
        ''' </summary>
        Private Function GetRequestType(ByVal strRequestType As String) As Enums.ServiceRequestType
            RequestType = Enums.ServiceRequestType.NotSet
            ' An empty or missing value skips the comparisons and returns NotSet.
            If strRequestType > "" Then
                strRequestType = strRequestType.ToLower
                If strRequestType = [Enum].GetName(GetType(Enums.ServiceRequestType), Enums.ServiceRequestType.request_license) Then
                    RequestType = Enums.ServiceRequestType.request_license
                ElseIf strRequestType = [Enum].GetName(GetType(Enums.ServiceRequestType), Enums.ServiceRequestType.update_license) Then
                    RequestType = Enums.ServiceRequestType.update_license
                ElseIf strRequestType = [Enum].GetName(GetType(Enums.ServiceRequestType), Enums.ServiceRequestType.remove_license) Then
                    RequestType = Enums.ServiceRequestType.remove_license
                End If
            End If

            Return RequestType

        End Function
#End Region

    End Class

    ''' <summary>
    ''' Runs the gate checks in order (application license readable, service enabled, caller IP
    ''' allowed), then the optional server-variable dump, and only then the request itself; each
    ''' failure writes an error XML reply and stops.
    ''' </summary>
    Protected Overloads Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
        ' Check if the service can run at all.
        Try
            ' A failing cast or read reports code 1011 without touching the query string.
            Me._lic = CType(Me.Application("Application_License"), XLicense.Lic)
        Catch ex As Exception
            Dim _QS As New licenseRequest.QueryString("")
            _QS.QueryStringError = licenseRequest.QueryString.Error.Cannot_read_application_license
            ' Send error massage to the remote caller
            ResponseXML(_QS)
            Exit Sub
        End Try
        ' Check if the service is enabled in the license file
        If Not Me._lic.Licensing.Enabled Then
            ' The error-only constructor gives no extra text, so the message comes from the enum
            ' name.
            Dim _QS As New licenseRequest.QueryString("")
            _QS.QueryStringError = licenseRequest.QueryString.Error.Service_is_disabled
            ' Send error massage to the remote caller
            ResponseXML(_QS)
            Exit Sub
        End If
        ' Check if the caller is on the list to use this services
        If Me._lic.Licensing.RequestRemoteIPs.IndexOf("*") < 0 AndAlso
            Me._lic.Licensing.RequestRemoteIPs.IndexOf(Me.Request.ServerVariables("REMOTE_ADDR")) < 0 Then
            ' Access is granted if the allowed list contains "*" or an entry equal to the caller's
            ' REMOTE_ADDR.
            Dim _QS As New licenseRequest.QueryString("")
            ' The rejection text lists the caller IP and all allowed IPs joined by ";".
            Dim addString As String = String.Format(" Remote IP: ""{0}"", Enabled IPs: ""{1}"".", Me.Request.ServerVariables("REMOTE_ADDR"), String.Join(";", Me._lic.Licensing.RequestRemoteIPs.ToArray))
            _QS.QueryStringError = licenseRequest.QueryString.Error.Remote_host_not_allowed_to_use_this_service
            _QS.QueryStringErrorString = addString
            ' Send error massage to the remote caller
            ResponseXML(_QS)
            Exit Sub
        End If

        ' Diagnostic output, reachable only after the IP check; with get_server_vars=1 it writes
        ' server variables as HTML instead of XML and processes no request.
        If Me.Request.QueryString("get_server_vars") = "1" Then
            Me.Response.Write(HTTP.GetServerVariables(HTTP.ServerVariablesOutputFormat.Html))
            Exit Sub
        End If

        ' Finally
        ' Process the query request if this page is only loaded and not if it was posted by itself.
        If Not Me.IsPostBack Then
            ' Any exception during processing is sent back as code 1021, with the exception
            ' message as ErrorString.
            Try
                Me.RequestLicenseKey()

            Catch ex As Exception
                Dim _QS As New licenseRequest.QueryString(ex.Message)
                _QS.QueryStringError = licenseRequest.QueryString.Error.Try_catch_error
                ResponseXML(_QS)
            End Try
        End If


    End Sub

    ''' <summary>
    ''' Validates the request, obtains a key either from the local database or from the remote
    ''' server, checks the reply, stores or updates the license as needed and writes the XML reply.
    ''' </summary>
    Private Sub RequestLicenseKey()
        ' All parsing, database lookups and pre-checks happen inside this constructor.
        Dim QS As New licenseRequest.QueryString(Me._lic.customerGUID, Me._lic.saltKey, Me.Request.QueryString)
        If QS.QueryStringError <> licenseRequest.QueryString.Error.NotSet Then
            ResponseXML(QS)

        Else

            Dim responseString As String = ""
            ' The license setting chooses between the local database and a POST to the configured
            ' remote server.
            If Me._lic.Licensing.UseInternRequest Then
                responseString = Me.RequestKeyFromIntern(QS)
            Else
                responseString = Me.RequestKeyFromServer(QS)
            End If

            ' A reply starting with "error" in any letter case is passed through as code 1511,
            ' keeping the full reply text so ResponseXML can extract the inner code and message.
            If responseString > "" AndAlso responseString.ToLower.StartsWith("error") Then
                ' There seems to be an problem with the given request.
                ' Do not do more and give it back to the remote caller
                Dim _QS As New licenseRequest.QueryString("")
                _QS.QueryStringError = licenseRequest.QueryString.Error.Remote_server_error_response
                _QS.QueryStringErrorString = responseString
                ResponseXML(_QS)

            ElseIf QS.RequestType = Enums.ServiceRequestType.request_license Then
                ' The returned key must be empty or 16 to 32 characters long; for example, a
                ' 20-character key passes, while a 12-character one is cleared and reported as
                ' 1521.
                responseString = JugglerLicenser.GetClearCode(responseString)
                If responseString = "" OrElse
                   (responseString.Length >= 16 AndAlso responseString.Length <= 32) Then
                    ' O.K. if no response or the value has at least 16 chars, and not more than 32 chars
                Else
                    responseString = ""
                End If
                If responseString = "" Then
                    ' Remote server returns wrong value
                    Dim _QS As New licenseRequest.QueryString("")
                    _QS.QueryStringError = licenseRequest.QueryString.Error.Remote_server_returns_wrong_key_format
                    ResponseXML(_QS)
                    Exit Sub
                End If

                ' Test requests still return a key but are not saved, so a repeat test does not
                ' trigger the duplicate check.
                If QS.IsTestRequest = False Then
                    ' Placeholder history date in 1899, the same range the expiry check treats as
                    ' "no date".
                    Dim dtHistoryDate As Date = New Date(1899, 12, 31)
                    Queries2.NinjaLicensing.SaveLicense(
                        Me._lic.Licensing.UseInternRequest,
                        QS.CustomerGUID,
                        "",
                        "",
                        "",
                        QS.CustomerNumber,
                        QS.InvoiceNumber,
                        QS.SchemeGUID,
                        QS.BrandID,
                        Now,
                        responseString,
                        QS.Quantity,
                        1,
                        False,
                        Now,
                        dtHistoryDate,
                        QS.Firstname,
                        QS.Lastname,
                        QS.Company)
                End If

                ' Success reply with the key both plain and formatted.
                ResponseXML(QS, responseString)

            ElseIf QS.RequestType = Enums.ServiceRequestType.update_license Then
                ' For update and remove the stored license is changed here in either mode, after
                ' RequestKeyFromIntern or the remote call has run.
                Queries2.NinjaLicensing.UpdateLicense(QS.JugglerKey.LicenseKey, QS.Quantity)
                ResponseXML(QS, QS.JugglerKey.LicenseKey)

            ElseIf QS.RequestType = Enums.ServiceRequestType.remove_license Then
                ' The removed key is echoed back as LicenseKey in the success reply.
                Queries2.NinjaLicensing.RemoveLicense(QS.JugglerKey.LicenseKey)
                ResponseXML(QS, QS.JugglerKey.LicenseKey)

            End If
        End If
    End Sub

    ''' <summary>
    ''' Only request_license produces a key string here; update and remove call the shop routines
    ''' and return "", which RequestLicenseKey accepts because those branches do not check the
    ''' reply.
    ''' </summary>
    Private Function RequestKeyFromIntern(ByVal QS As QueryString) As String
        Dim responseString As String = ""

        ' AID will only be submitted in the update and remove requests.
        Select Case QS.RequestType
            ' The test flag is passed through so the shop routine can treat test requests
            ' separately.
            Case Enums.ServiceRequestType.request_license
                responseString = Queries2.ShopLicenses.RequestLicense(
                    Me._lic.Licensing.UseInternRequest,
                    QS.CustomerGUID,
                    QS.SchemeGUID,
                    Me._lic.saltKey,
                    QS.BrandID,
                    QS.InvoiceNumber,
                    QS.CustomerNumber,
                    QS.Quantity,
                    1,
                    QS.Firstname,
                    QS.Lastname,
                    QS.Company,
                    False,
                    False,
                    QS.IsTestRequest)

            ' Uses the key and quantity from the validated request.
            Case Enums.ServiceRequestType.update_license
                Queries2.ShopLicenses.UpdateLicense(
                    Me._lic.Licensing.UseInternRequest,
                    QS.CustomerGUID,
                    QS.SchemeGUID,
                    QS.CustomerNumber,
                    QS.InvoiceNumber,
                    QS.JugglerKey.LicenseKey,
                    QS.Quantity)

            Case Enums.ServiceRequestType.remove_license
                Queries2.ShopLicenses.RemoveLicense(
                    Me._lic.Licensing.UseInternRequest,
                    QS.CustomerGUID,
                    QS.SchemeGUID,
                    QS.CustomerNumber,
                    QS.InvoiceNumber,
                    QS.JugglerKey.LicenseKey)


        End Select
        ' Returns "" when no key string was produced.
        Return responseString
    End Function

    ''' <summary>
    ''' POSTs the serialized request to the configured URL and returns the decrypted reply body. A
    ''' non-OK status gives "", and an unreachable server gives an "error;1500;..." string that
    ''' RequestLicenseKey forwards.
    ''' </summary>
    Private Function RequestKeyFromServer(ByVal QS As QueryString) As String
        Dim responseString As String = ""

        Dim buffer As Byte()
        Dim url As String

        ' The body is built with the same salt key that is later used to decrypt the reply.
        buffer = BuildRequestData(Me._lic.saltKey, QS)
        ' The salt key is appended with "&", so the configured RequestURL is expected to already
        ' carry a query part.
        url = String.Format("{0}&sessionid={1}", Me._lic.Licensing.RequestURL, Me._lic.saltKey)

        Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "Application/Octet-Stream"
        request.ContentLength = buffer.Length
        ' Both timeouts are 30 seconds; running out of time raises a WebException and is reported
        ' as server not accessible.
        request.Timeout = 30000
        request.ReadWriteTimeout = 30000
        Try
            Dim requestStream As Stream = request.GetRequestStream()
            ' Write the data to be posted to the Request Stream
            requestStream.Write(buffer, 0, buffer.Length)
            requestStream.Flush()
            requestStream.Close()
            ' A non-success HTTP status normally raises a WebException here, so it ends up as code
            ' 1500 as well.
            Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
            If Not response Is Nothing Then
                If response.StatusCode = HttpStatusCode.OK Then
                    Dim responseStream As New StreamReader(response.GetResponseStream)
                    responseString = responseStream.ReadToEnd
                    ' Decrypt response string
                    responseString = HelpersNinjaTools.DecryptString(responseString, Me._lic.saltKey)


                    responseStream.Close()
                    response.Close()
                End If
            End If

        Catch ex As WebException
            ' We cannot reach the other server with our request, return message which tells it.
            Dim notAccessible As licenseRequest.QueryString.Error = licenseRequest.QueryString.Error.Remote_server_not_accessible_500
            ' Produces e.g. "error;1500;Remote_server_not_accessible_500", which ResponseXML later
            ' splits into code 1500 and the text "Remote server not accessible 500".
            responseString = String.Format("error;{0};{1}", CInt(notAccessible), notAccessible)

        End Try
        ' The result is "" when the status was not OK.
        Return responseString
    End Function

    ''' <summary>
    ''' Packs the request into a one-row table "Data" inside a dataset "Licensing"; the column names
    ''' and types are what the remote server reads, so they must stay in line with it.
    ''' </summary>
    Private Function BuildRequestData(ByVal saltKey As String, ByVal QS As QueryString) As Byte()
        Dim dsLicensing As New DataSet("Licensing")

        Dim dtHeader As New DataTable("Data")

        Dim dcRequestType As DataColumn = New DataColumn("RequestType", GetType(Integer))
        Dim dcLicenseKey As New DataColumn("LicenseKey", GetType(String))

        Dim dcSaltKey As New DataColumn("SaltKey", GetType(String))
        Dim dcCustomerGUID As New DataColumn("CustomerGUID", GetType(String))

        Dim dcSchemeGUID As New DataColumn("SchemeGUID", GetType(String))
        Dim dcBrandID As New DataColumn("BrandID", GetType(Integer))

        Dim dcInvoiceNR As New DataColumn("InvoiceNumber", GetType(String))
        Dim dcCustomerNR As New DataColumn("CustomerNumber", GetType(String))

        Dim dcQuantity As New DataColumn("Quantity", GetType(Integer))
        Dim dcIsTestRequest As New DataColumn("IsTest", GetType(Integer))

        With dtHeader
            .Columns.Add(dcRequestType)
            .Columns.Add(dcLicenseKey)
            .Columns.Add(dcSaltKey)
            .Columns.Add(dcCustomerGUID)
            .Columns.Add(dcSchemeGUID)
            .Columns.Add(dcBrandID)
            .Columns.Add(dcInvoiceNR)
            .Columns.Add(dcCustomerNR)
            .Columns.Add(dcQuantity)
            .Columns.Add(dcIsTestRequest)
        End With

        ' Every column is filled for every request type; fields that a type does not parse keep
        ' their class defaults, e.g. BrandID 0 for update.
        Dim drHeader As DataRow = dtHeader.NewRow
        drHeader.Item("RequestType") = CInt(QS.RequestType)

        drHeader.Item("LicenseKey") = QS.JugglerKey.LicenseKey
        drHeader.Item("SaltKey") = saltKey

        drHeader.Item("CustomerGUID") = QS.CustomerGUID
        drHeader.Item("SchemeGUID") = QS.SchemeGUID
        drHeader.Item("BrandID") = QS.BrandID

        drHeader.Item("InvoiceNumber") = QS.InvoiceNumber
        drHeader.Item("CustomerNumber") = QS.CustomerNumber

        drHeader.Item("Quantity") = QS.Quantity
        ' The test flag goes out as an integer, 1 or 0.
        drHeader.Item("IsTest") = IIf(QS.IsTestRequest, 1, 0)
        dtHeader.Rows.Add(drHeader)
        dsLicensing.Tables.Add(dtHeader)

        ' The helper turns the dataset into the byte array used as the POST body, using the salt
        ' key.
        Return HelpersObnorelPublic.Data.SerializeDataset(dsLicensing, True, saltKey)

    End Function

    ''' <summary>
    ''' Builds the XML reply under root "NinjaAutoprov": a LicenseKeys block with request data and
    ''' the key on success, or an Errors block with code and text when QueryStringError is set.
    ''' </summary>
    Private Sub ResponseXML(ByVal QS As QueryString, Optional ByVal licenseKey As String = "")
        Dim r As New HelpersObnorelPublic.XML.XMLResponse
        Dim xmlNodes As New List(Of HelpersObnorelPublic.XML.XMLResponse.Node)
        r.RootNodeName = "NinjaAutoprov"
        ' Success is decided only by QueryStringError, not by whether a key was passed.
        If QS.QueryStringError = licenseRequest.QueryString.Error.NotSet Then
            ' License is set
            '  do not set license_error_code and license_error_message
            r.SubRootNodeName = "LicenseKeys"
            '  Add license_key and license_key_formated
            xmlNodes.Add(New HelpersObnorelPublic.XML.XMLResponse.Node("TimeStamp", Format(Now, "yyyyMMddHHmmss")))
            xmlNodes.Add(New HelpersObnorelPublic.XML.XMLResponse.Node("RequestType", [Enum].GetName(GetType(Enums.ServiceRequestType), QS.RequestType)))

            xmlNodes.Add(New HelpersObnorelPublic.XML.XMLResponse.Node("SchemeGUID", QS.SchemeGUID))
            xmlNodes.Add(New HelpersObnorelPublic.XML.XMLResponse.Node("InvoiceNumber", QS.InvoiceNumber))
            xmlNodes.Add(New HelpersObnorelPublic.XML.XMLResponse.Node("CustomerNumber", QS.CustomerNumber))
            xmlNodes.Add(New HelpersObnorelPublic.XML.XMLResponse.Node("Firstname", QS.Firstname))
            xmlNodes.Add(New HelpersObnorelPublic.XML.XMLResponse.Node("Lastname", QS.Lastname))
            xmlNodes.Add(New HelpersObnorelPublic.XML.XMLResponse.Node("Company", QS.Company))

            xmlNodes.Add(New HelpersObnorelPublic.XML.XMLResponse.Node("Quantity", CStr(QS.Quantity)))

            xmlNodes.Add(New HelpersObnorelPublic.XML.XMLResponse.Node("LicenseKey", licenseKey))
            xmlNodes.Add(New HelpersObnorelPublic.XML.XMLResponse.Node("LicenseKeyFormated", JugglerLicenser.Formating.FormatCode(licenseKey)))

            If QS.IsTestRequest Then
                xmlNodes.Add(New HelpersObnorelPublic.XML.XMLResponse.Node("TestRequest", QS.IsTestRequest.ToString))
            End If

        Else
            ' License is not set 
            ' set QueryStringError and message
            r.SubRootNodeName = "Errors"
            ' Defaults to the local enum value; for a forwarded remote error it may be replaced by
            ' the code inside the reply.
            Dim _ErrCode As Integer = CInt(QS.QueryStringError)
            Dim _ErrStr As String = QS.QueryStringErrorString

            If QS.QueryStringError = licenseRequest.QueryString.Error.Remote_server_error_response Then
                ' A remote reply such as
                ' "error;601;Found_a_previous_request_for_these_customer__invoice__profile_in_the_database"
                ' yields code 601 and, after the replacements, "Found a previous request for these
                ' customer-invoice-profile in the database".
                Dim parts() As String = Split(QS.QueryStringErrorString, ";")
                ' If the second part is missing or not numeric, the local code 1511 is kept.
                If parts.Length > 1 Then
                    If IsNumeric(parts(1)) Then
                        _ErrCode = CInt(parts(1))
                    End If
                End If
                If parts.Length > 2 Then
                    _ErrStr = parts(2)
                End If

                ' Double underscores are replaced before single ones; the other order would turn
                ' "__" into two spaces.
                _ErrStr = Replace(_ErrStr, "__", "-")
                _ErrStr = Replace(_ErrStr, "_", " ")

            End If

            ' Empty text falls back to the enum member name with the same underscore rules.
            If _ErrStr = "" Then
                _ErrStr = [Enum].GetName(GetType(licenseRequest.QueryString.Error), QS.QueryStringError)
                _ErrStr = Replace(_ErrStr, "__", "-")
                _ErrStr = Replace(_ErrStr, "_", " ")
            End If

            ' The error reply still carries a timestamp and the request type name, which reads
            ' NotSet when the type was missing.
            xmlNodes.Add(New HelpersObnorelPublic.XML.XMLResponse.Node("TimeStamp", Format(Now, "yyyyMMddHHmmss")))
            xmlNodes.Add(New HelpersObnorelPublic.XML.XMLResponse.Node("RequestType", [Enum].GetName(GetType(Enums.ServiceRequestType), QS.RequestType)))
            xmlNodes.Add(New HelpersObnorelPublic.XML.XMLResponse.Node("ErrorCode", CStr(_ErrCode)))
            xmlNodes.Add(New HelpersObnorelPublic.XML.XMLResponse.Node("ErrorString", _ErrStr))

        End If

        ' ResponseToPage writes the assembled document to the HTTP response.
        r.Nodes = xmlNodes
        r.ResponseToPage()

    End Sub

    ''' <summary>
    ''' Creates an element in the parent's document, appends it and sets its content as markup, so
    ''' innerXml must be well-formed XML fragment text, not plain text with special characters.
    ''' </summary>
    Private Sub AppendNode(ByVal parentNode As System.Xml.XmlElement, ByVal nodeName As String, ByVal innerXml As String)
        Dim Node As System.Xml.XmlElement = parentNode.OwnerDocument.CreateElement(nodeName)
        parentNode.AppendChild(Node)
        Node.InnerXml = innerXml
        ' Forces an explicit start and end tag even when the content is empty.
        Node.IsEmpty = False
    End Sub
End Class
