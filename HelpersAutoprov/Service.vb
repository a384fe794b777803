' Works out which service operation a web request asks for by reading the first token of the
' current request's query string and mapping it to a Services.Service value. The token is the text
' between the leading question mark and the first ampersand, compared without regard to case; any
' later parameters are left for other code to read. The shared GetServiceType is the only member
' that reads the request. PollCounters simply pairs a scheme identifier with a poll count.
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Xml.Serialization
Public Class Service

    Public Class PollCounters
        Public SchemeGUID As String
        Public PollCount As Integer
        ''' <summary>
        ''' This constructor leaves SchemeGUID Nothing and PollCount zero. XmlSerializer, whose
        ''' namespace is imported, needs a public parameterless constructor to create instances.
        ''' </summary>
        Public Sub New()

        End Sub
        Public Sub New(_schemeGUID As String, _pollCount As Integer)
            SchemeGUID = _schemeGUID
            PollCount = _pollCount
        End Sub
    End Class
    ''' <summary>
    ''' The result is NotSet when there is no query or its first token is empty, and the matching
    ''' value for each known name. Any other nonempty first token gives download_software_pack.
    ''' </summary>
    Shared Function GetServiceType() As Services.Service
        Dim rc As Services.Service = Services.Service.NotSet
        Dim query As String = ""
        ' Reading the request throws when there is no current HTTP context. The exception is
        ' swallowed and query stays empty, so the method returns NotSet.
        Try
            With HttpContext.Current.Request
                query = .Url.Query
            End With

        Catch ex1 As Exception

        End Try
        ' Uri.Query starts with the question mark when a query is present and is empty otherwise.
        ' Both tests must pass before the mark is stripped.
        If query > "" AndAlso query.StartsWith("?") Then
            query = query.Substring(1)
            ' Only the first element is examined, and it holds the whole name=value pair. For
            ' ?get_status&resc=db it is get_status, but for ?timestamp=1 it is timestamp=1, which
            ' matches no case. For ?&x it is empty, which leaves NotSet.
            Dim qry() As String = Split(query, "&")
            If qry.Length > 0 AndAlso qry(0) > "" Then
                Select Case qry(0).ToLower
                    Case "timestamp"
                        rc = Services.Service.timestamp
                    Case "get_app_version"
                        rc = Services.Service.get_app_version
                    Case "check_master_license"
                        rc = Services.Service.check_master_license
                    Case "server_vars"
                        rc = Services.Service.server_vars
                    Case "reload_license"
                        rc = Services.Service.reload_license
                    Case "get_dump"
                        rc = Services.Service.get_dump
                    Case "get_status" '(обновление в sssm.license_phoneid_list) '&resc=<resource> (default database)
                        rc = Services.Service.get_status
                    Case "import_data" 'stat/billing ...
                        rc = Services.Service.import_data
                    Case "receive_data" 'Получение пакета данных от сервера делами
                        rc = Services.Service.receive_data
                    Case "sync_lic"
                        rc = Services.Service.sync_lic
                    Case "download_file"
                        rc = Services.Service.download_file
                    Case "db_backup"
                        rc = Services.Service.db_backup
                    Case "reload_poll_data"
                        rc = Services.Service.reload_poll_data
                    Case "reload_brand_param_salts"
                        rc = Services.Service.reload_brand_param_salts
                    Case "reload_profiles"
                        rc = Services.Service.reload_profiles
                    Case "import_accounts"
                        rc = Services.Service.import_accounts
                    Case "phone_licensing"
                        rc = Services.Service.phone_licensing
                    Case "phone_licensing_x"
                        rc = Services.Service.phone_licensing_x
                    Case "activate_license"
                        rc = Services.Service.activate_license
                    Case "deactivate_license"
                        rc = Services.Service.deactivate_license
                    Case "unregister_license"
                        rc = Services.Service.unregister_license
                    Case "unregister_phoneid"
                        rc = Services.Service.unregister_phoneid
                    Case "license_phoneid_list"
                        rc = Services.Service.license_phoneid_list
                    Case "tmp_update_phoneids_md5"
                        rc = Services.Service.tmp_update_phoneids_md5
                    Case "tmp_show_profiles"
                        rc = Services.Service.tmp_show_profiles
                    Case "tmp_show_bps"
                        rc = Services.Service.tmp_show_bps
                    Case "tmp_get_anything"
                        rc = Services.Service.tmp_get_anything
                    Case "set_app_configuration"
                        rc = Services.Service.set_app_configuration
                    Case "validate_acs"
                        rc = Services.Service.validate_acs
                    ' Every unrecognised first token ends up here rather than at NotSet, including
                    ' a known name with a value attached.
                    Case Else
                        rc = Services.Service.download_software_pack
                End Select
            End If
        End If
        Return rc
    End Function



End Class
