' Builds query URLs for the services.aspx endpoint under a base URL such as the one
' Common.GetAutoprovURL returns, and triggers reload services over HTTP. Each Service member's
' name is sent verbatim as the first query key, so renaming a member changes the request.
Imports System.Net
Imports System.Text
Imports HelpersObnorelPublic

Public Class Services

    Public Enum Service
        NotSet = 0
        timestamp
        server_vars
        get_app_version
        check_master_license
        download_software_pack
        reload_license
        get_dump
        get_status
        import_data
        receive_data
        sync_lic
        db_backup
        download_file
        reload_poll_data
        reload_brand_param_salts
        reload_profiles

        import_accounts
        phone_licensing
        phone_licensing_x
        activate_license
        deactivate_license
        unregister_license
        unregister_phoneid
        license_phoneid_list
        tmp_update_phoneids_md5
        tmp_show_profiles
        tmp_show_bps
        tmp_get_anything
        set_app_configuration
        validate_acs

    End Enum

    Public Shared Function BuildServiceURL(ByVal autoprovURL As String, ByVal serviceType As Service, ByVal serverGUID As String, ByVal moreQueryString As String) As String

        Dim sb As New StringBuilder
        sb.Append(autoprovURL)
        sb.Append("services.aspx")

        ' This service takes its query string as given, with no service name or server GUID added.
        If serviceType = Service.download_software_pack Then
            sb.AppendFormat("?{0}", moreQueryString)
        Else
            sb.AppendFormat("?{0}", [Enum].GetName(GetType(Service), serviceType))
            If serverGUID > "" Then
                sb.AppendFormat("&server_guid={0}", serverGUID)
            End If
            If moreQueryString > "" Then
                ' Extra parameters are normalised: a leading "?" is dropped and "&" is added in
                ' front if missing. For example, get_status with GUID "g1" and "?x=1" gives
                ' "services.aspx?get_status&server_guid=g1&x=1". Values are not URL-encoded.
                If moreQueryString.StartsWith("?") Then
                    moreQueryString = moreQueryString.Substring(1)
                End If
            End If
            If moreQueryString > "" Then
                If Not moreQueryString.StartsWith("&") Then
                    moreQueryString = moreQueryString.Insert(0, "&")
                End If
                sb.Append(moreQueryString)
            End If
        End If

        Return sb.ToString

    End Function

    Public Shared Function ReloadAutoprovAppicationData(ByVal autoprovURL As String, ByVal ServiceType As Service) As Boolean
        ' Success means the service answered with 200 OK; no server GUID or extra parameters are
        ' sent.
        Dim url As String = BuildServiceURL(autoprovURL, ServiceType, "", "")
        Dim st As HttpStatusCode = HttpStatusCode.OK
        Dim result As String = HTTP.ReadFromURL(st, url, 30) 'a result is necessary, but useless
        Return st = HttpStatusCode.OK
    End Function


End Class
