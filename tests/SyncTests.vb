Imports System.IO
Imports System.Net
Imports Xunit
Imports HelpersObnorelPublic
Imports HelpersAutoprov
Imports AutoprovLibs.v2.Structures.Sync

''' <summary>
''' A fallback server's licence sync (dbSync.PhoneLicensing.SyncLicenses) against a primary's
''' services.aspx?sync_lic, run in the hosted site through SiteHost.Run. Both sides share the site and its
''' database: a small HTTP bridge here plays the primary instance, putting the primary's licence in place and
''' handing the POST to the site's page.
''' </summary>
Public Class SyncTests

    Private Const Salt As String = "srv-salt"

    ''' <summary>
    ''' A fallback with three primaries: the enabled srv-P answers the licence rows changed since the fallback's time stamp,
    ''' which are written and the stamp moved on; srv-Q (the page knows only srv-P) refuses; the disabled one is not asked.
    ''' </summary>
    <Fact>
    Public Sub FallbackFetchesRowsChangedSinceItsTimeStamp()
        Assert.Equal("2|srv-P::1,1,1,1,0:True:key-new|srv-Q:Target_server_does_not_match:0,0,0,0,0:False|phone-new", DatabaseTests.Run("SyncOverHttp", "Tests.SyncTests, Tests"))
    End Sub

    ''' <summary>The sync service's refusals: wrong target, requester not the primary's fallback nor in a fallback's primaries, wrong request type, wrong key, empty body.</summary>
    <Fact>
    Public Sub SyncRequestsRefused()
        Assert.Equal("Target_server_does_not_match,Request_server_does_not_match|Request_server_does_not_match|Wrong_request_type|Could_not_convert_incoming_data_to_SyncRequest_object|Empty_input_stream_incomming",
                     DatabaseTests.Run("Refusals", "Tests.SyncTests, Tests"))
    End Sub

    Private Shared Function PrimaryLic() As XLicense.Lic
        Dim lic As New XLicense.Lic With {.serverType = XLicense.Enums.ServerType.Primary, .serverGUID = "srv-P", .fallbackServerGUID = "srv-F", .saltKey = Salt}
        lic.Licensing.Enabled = True
        Return lic
    End Function

    Public Shared Function SyncOverHttp() As String
        Dim app = HttpContext.Current.Application
        Dim b As String = HelpersObnorelPublic.Common.NewGUID(28), newer As New Date(2037, 1, 1), older As New Date(2036, 6, 1)
        Dim fallback As New XLicense.Lic With {.serverType = XLicense.Enums.ServerType.Fallback, .serverGUID = "srv-F", .saltKey = Salt}
        Dim url As String = SiteHost.FreeUrl()
        fallback.PrimaryServers.Add(New XLicense.LicPrimaryServer With {.Enabled = True, .ServerGUID = "srv-P", .AutoprovURL = url})
        fallback.PrimaryServers.Add(New XLicense.LicPrimaryServer With {.Enabled = True, .ServerGUID = "srv-Q", .AutoprovURL = url})
        fallback.PrimaryServers.Add(New XLicense.LicPrimaryServer With {.Enabled = False, .ServerGUID = "srv-R", .AutoprovURL = url})

        Dim config = AutoprovLibs.v2.Config.GetConfig(True)
        Dim phoneSync = config.ServerSyncs.Find(Function(x) x.Type = AutoprovLibs.v2.Structures.Config.SyncType.PhoneLicenses)
        Dim stamp As Date = phoneSync.TimeStamp
        Dim listener As HttpListener = Nothing, served As Integer = 0
        Try
            Queries.CheckDB.CheckDbTables(XLicense.Enums.ServerType.Primary, True, False)
            ' The primary's rows: one of each kind changed after the fallback's time stamp, one code before it, and the
            ' deletion of a phone row that the fallback still has.
            DatabaseTests.Save("ninja_keys_license_codes", b & "c-new", "LicenseKey", "key-new", "CustomerNumber", "C1", "IsActive", 1, "RoboTimeStamp", newer)
            DatabaseTests.Save("ninja_keys_license_codes", b & "c-old", "LicenseKey", "key-old", "RoboTimeStamp", older)
            DatabaseTests.Save("ninja_keys_license_codes_params", b & "p-new", "LicenseCodeGUID", b & "c-new", "Params", "x=1", "RoboTimeStamp", newer)
            DatabaseTests.Save("ninja_keys_license_codes_phoneids", b & "i-new", "LicenseKey", "key-new", "PhoneId", "phone-new", "RoboTimeStamp", newer)
            DatabaseTests.Save("ninja_keys_license_codes_phoneids", b & "i-del", "LicenseKey", "key-new", "PhoneId", "phone-del", "RoboTimeStamp", older)
            DatabaseTests.Save("ninja_keys_license_codes_phoneids_deletes", b & "d-new", "PhoneIdGUID", b & "i-del", "LicenseKey", "key-new", "PhoneId", "phone-del", "RoboTimeStamp", newer)
            phoneSync.TimeStamp = New Date(2036, 12, 31)
            AutoprovLibs.v2.Config.SaveConfig(config)

            ' The bridge: each POST goes to the site's services.aspx?sync_lic under the primary's licence; once the page
            ' has answered the first one (to srv-P), the code it sent is taken out, as they live on the primary, so the fallback must write them back.
            listener = SiteHost.Serve(url, Function(page, query, body)
                                               app("Application_License") = PrimaryLic()
                                               Dim answer = New SiteHost().Request(page, query, body, "application/octet-stream")
                                               app("Application_License") = fallback
                                               served += 1
                                               If served = 1 Then SQL2.ExecuteCommand("DELETE FROM ninja_keys_license_codes WHERE GUID=@g", New Dictionary(Of String, Object) From {{"@g", b & "c-new"}})
                                               Return answer
                                           End Function)

            app("Application_License") = fallback
            Dim results As List(Of SyncResult) = dbSync.PhoneLicensing.SyncLicenses()
            Dim lines As New List(Of String) From {results.Count.ToString()}
            For Each r In results
                lines.Add(String.Join(":", r.TargetServer.GUID, String.Join(",", r.Errors.Select(Function(e) e.Type.ToString() & e.Message)),
                                      String.Join(",", r.CountLicenseCodes, r.CountLicenseCodesParams, r.CountLicenseCodesPhoneIDs, r.CountLicenseCodesPhoneIDsDeletes, r.CountUpdateErrors),
                                      Math.Abs((r.TimeStampUpdatedTo - AutoprovLibs.v2.Config.GetConfig(True).ServerSyncs(0).TimeStamp).TotalSeconds) < 1 AndAlso r.TimeStampUpdatedTo > Now.AddMinutes(-1)) &
                          If(r.Errors.Count = 0, ":" & CStr(SQL2.SELECT_SCALAR_FROM_TABLE("ninja_keys_license_codes", "LicenseKey", String.Format("GUID='{0}c-new'", b), GetType(String))), ""))
            Next
            lines.Add(String.Join(",", SQL2.SELECT_FROM_TABLE("ninja_keys_license_codes_phoneids", String.Format("GUID LIKE '{0}%'", b), "").Rows.Cast(Of DataRow).Select(Function(r) r("PhoneId"))))
            Return String.Join("|", lines)
        Finally
            If listener IsNot Nothing Then listener.Close()
            For Each t In {"ninja_keys_license_codes", "ninja_keys_license_codes_params", "ninja_keys_license_codes_phoneids", "ninja_keys_license_codes_phoneids_deletes"}
                SQL2.ExecuteCommand(String.Format("DELETE FROM {0} WHERE GUID LIKE @b", t), New Dictionary(Of String, Object) From {{"@b", b & "%"}})
            Next
            phoneSync.TimeStamp = stamp
            AutoprovLibs.v2.Config.SaveConfig(config)
            app("Application_License") = New XLicense.Lic()
        End Try
    End Function

    ''' <summary>The errors of the page's answer to a request, each answer on its own.</summary>
    Public Shared Function Refusals() As String
        Dim app = HttpContext.Current.Application
        Dim post = Function(lic As XLicense.Lic, request As SyncRequest, key As String) As SyncResponse
                       app("Application_License") = lic
                       Dim body As Byte() = If(request Is Nothing, Nothing, HelpersObnorelPublic.Data.SerializeObject(request, True, key))
                       Dim answer = New SiteHost().Request("services.aspx", "sync_lic", body, "application/octet-stream")
                       Return HelpersObnorelPublic.Data.DeserializeObject(Of SyncResponse)(answer.Body, True, lic.saltKey)
                   End Function
        Dim req = Function(requester As String, target As String) New SyncRequest With {.RequestType = HelpersAutoprov.Enums.Sync.RequestType.SendLicensesSyncRequest, .TimeStamp = New Date(2000, 1, 1), .RequestServer = requester, .TargetServer = target}
        Dim errors = Function(r As SyncResponse) String.Join(",", r.Errors.Select(Function(e) e.Type.ToString()))
        Try
            Dim fallback As New XLicense.Lic With {.serverType = XLicense.Enums.ServerType.Fallback, .serverGUID = "srv-F", .saltKey = Salt}
            fallback.PrimaryServers.Add(New XLicense.LicPrimaryServer With {.Enabled = True, .ServerGUID = "srv-P"})
            Dim wrongType = req("srv-F", "srv-P")
            wrongType.RequestType = HelpersAutoprov.Enums.Sync.RequestType.ReceiveLicensesSyncRequest
            Return String.Join("|", errors(post(PrimaryLic(), req("srv-X", "srv-X"), Salt)),
                               errors(post(fallback, req("srv-X", "srv-F"), Salt)),
                               errors(post(PrimaryLic(), wrongType, Salt)),
                               errors(post(PrimaryLic(), req("srv-F", "srv-P"), "other-salt")),
                               errors(post(PrimaryLic(), Nothing, Salt)))
        Finally
            app("Application_License") = New XLicense.Lic()
        End Try
    End Function

End Class
