' Synchronizes phone license data between a primary server and its fallback servers over HTTP. On
' the requesting side, SyncLicenses chooses targets from the server type in the application
' license and calls SendSyncRequest for each target. SendSyncRequest posts a serialized
' SyncRequest to the target's services.aspx?sync_lic, saves the returned records through
' Queries.Sync and stores the connection time as the next sync timestamp. On the answering side,
' ReceiveSyncRequest validates the request against its own license and gathers records changed
' since the given timestamp. StreamSyncResponse then writes that response back, serialized with
' the license saltKey.
Imports AutoprovLibs.v2.Structures.Config
Imports AutoprovLibs.v2.Structures.Sync
Imports AutoprovLibs.v2.Structures.DB
Imports System.IO

Public Class dbSync

    Public Class PhoneLicensing

#Region "Sendig license syncs"

        ''' <summary>
        ''' Synchronicing all licenses
        ''' </summary>
        ''' <remarks>Data base functionality</remarks>
        Public Shared Function SyncLicenses() As List(Of SyncResult)

            Dim results As New List(Of SyncResult)

            ' The application-wide license supplies this server's role, its GUID, the salt key and
            ' the target URLs used below.
            Dim license As XLicense.Lic = Application.GetApplicationGlobalVariable("Application_License")

            'Time stamp
            Dim stampTimeStamp As DateTime = Consts.Config.Sync.PhoneLicenses.TimeStamp

            ' The configured constant is only a default. A PhoneLicenses entry in the config
            ' overrides it, and SendSyncRequest rewrites that entry after each successful sync, so
            ' each run asks only for changes since the previous one.
            Dim currentConfig As AutoprovLibs.v2.Structures.Config = AutoprovLibs.v2.Config.GetConfig(True)
            Dim phoneSync As AutoprovLibs.v2.Structures.Config.ServerSync = currentConfig.ServerSyncs.Find(Function(x) x.Type = AutoprovLibs.v2.Structures.Config.SyncType.PhoneLicenses)
            If phoneSync IsNot Nothing Then
                stampTimeStamp = phoneSync.TimeStamp
            End If

            'Second: we send the request
            If license.serverType = XLicense.Enums.ServerType.Primary Then

                'Primary sends to fallback server
                Dim SyncResult As SyncResult = SendSyncRequest(
                    license.Licensing.UseInternRequest, license.serverGUID, license.fallbackServerGUID,
                    stampTimeStamp, license.saltKey, license.fallbackAutoprovURL)
                ' Requester and target identities are filled in after the call because
                ' SendSyncRequest does not set them, which lets the caller tell which server pair
                ' each result describes.
                SyncResult.RequesterServer = New SyncResult.Server With {.GUID = license.serverGUID, .URI = license.autoprovURL}
                SyncResult.TargetServer = New SyncResult.Server With {.GUID = license.fallbackServerGUID, .Description = license.fallbackDescription, .URI = license.fallbackAutoprovURL}
                results.Add(SyncResult)

            ElseIf license.serverType = XLicense.Enums.ServerType.Fallback Then

                'Fallback servers send to all primary

                'sending requests to all available primary servers
                For Each ps In license.PrimaryServers.FindAll(Function(x) x.Enabled)

                    ' Only enabled primary servers are contacted, with one request and one result
                    ' each. If no server is enabled, nothing is added.
                    Dim SyncResult As SyncResult = SendSyncRequest(
                        license.Licensing.UseInternRequest, license.serverGUID, ps.ServerGUID,
                        stampTimeStamp, license.saltKey, ps.AutoprovURL)
                    SyncResult.RequesterServer = New SyncResult.Server With {.GUID = license.serverGUID, .URI = license.autoprovURL}
                    SyncResult.TargetServer = New SyncResult.Server With {.GUID = ps.ServerGUID, .Description = ps.Description, .URI = ps.AutoprovURL}
                    results.Add(SyncResult)


                Next


            End If

            ' The list is empty when the server type is neither Primary nor Fallback.
            Return results

        End Function

        ''' <summary>
        ''' Sending the sync request
        ''' </summary>
        Public Shared Function SendSyncRequest(licensingUseInternRequest As Boolean, requestServerGUID As String, targetServerGUID As String, timeStamp As DateTime, saltKey As String, targetServerBaseURL As String) As SyncResult

            ' Failures after the request is sent are reported through Result.Errors rather than
            ' thrown.
            Dim Result As New SyncResult

            'building the request
            Dim SyncRequest As New SyncRequest With {
                .RequestType = Enums.Sync.RequestType.SendLicensesSyncRequest,
                .TimeStamp = timeStamp,
                .RequestServer = requestServerGUID,
                .TargetServer = targetServerGUID
            }

            'converti request data to byte array
            Dim sync_request_data_bytearray = HelpersObnorelPublic.Data.SerializeObject(Of SyncRequest)(SyncRequest, True, saltKey)

            'creating the http req to server
            Dim sync_url As String = String.Format("{0}services.aspx?sync_lic", targetServerBaseURL)
            ' The base URL gets no separator added, so a base ending in a slash yields
            ' ".../services.aspx?sync_lic" and the base must supply that slash itself.
            Dim sync_request As Net.WebRequest = Net.WebRequest.Create(sync_url)

            sync_request.Method = "POST"
            sync_request.ContentType = "application/octet-stream"
            ' The declared length must equal the serialized byte count, because exactly those
            ' bytes are written next.
            sync_request.ContentLength = sync_request_data_bytearray.Length

            'sending request
            Dim requestStream As Stream = sync_request.GetRequestStream()
            ' Opening and writing the request stream happen outside the Try below, so a failure to
            ' connect or send escapes this method instead of being recorded in Result.Errors.
            requestStream.Write(sync_request_data_bytearray, 0, sync_request_data_bytearray.Length)
            requestStream.Flush()
            requestStream.Close()
            ' Captured after sending and before the response arrives. It is later saved as the
            ' next sync start, so the following request asks for changes from this moment on.
            Dim connection_time_stamp As DateTime = Now

            Dim data As Byte() = Nothing
            Dim response As Net.WebResponse = Nothing

            'reading the response
            Try
                ' WebRequest raises a WebException for HTTP error statuses as well. In that case
                ' response and data stay Nothing, so the result holds both this Exception error
                ' and No_data_received.
                response = sync_request.GetResponse()
            Catch ex As Exception
                Result.Errors.Add(New [Error](ErrorType.Exception, ex.Message))
            End Try

            If response IsNot Nothing Then
                Dim responseStream As Stream = response.GetResponseStream()
                Dim reader As New BinaryReader(responseStream)

                ' The number of bytes read comes from the length the response declares.
                Dim length As Integer = Convert.ToInt32(response.ContentLength)
                data = reader.ReadBytes(length)
                reader.Close()
                responseStream.Close()
                response.Close()
            End If

            'deserialize response data
            Dim SyncResponse As SyncResponse
            ' A missing or empty body skips all saving and leaves the stored timestamp unchanged.
            If data IsNot Nothing AndAlso data.Length > 0 Then
                SyncResponse = HelpersObnorelPublic.Data.DeserializeObject(Of SyncResponse)(data, True, saltKey)
                If SyncResponse Is Nothing Then
                    Result.Errors.Add(New [Error](ErrorType.Sync_response_is_null, ""))
                Else
                    'we check if we get there is an error from the reponse
                    If SyncResponse.Errors.Count > 0 Then
                        ' Errors reported by the target replace the local list. Nothing is saved
                        ' and the timestamp is not advanced.
                        Result.Errors = SyncResponse.Errors
                    Else

                        ' The same error counter is handed to every save and delete call and is
                        ' reported as CountUpdateErrors.
                        Dim update_errors As Integer = 0
                        ' Nothing below increments this counter, so CountLicenseCodesLogs is
                        ' reported as 0.
                        Dim inserted_ninja_keys_license_codes As Integer = 0
                        Dim inserted_ninja_keys_license_codes_params As Integer = 0
                        Dim inserted_ninja_keys_license_codes_phoneids As Integer = 0
                        Dim inserted_ninja_keys_license_codes_logs As Integer = 0

                        'saving ninja_keys_license_codes
                        Queries.Sync.SaveLicenseCodes(licensingUseInternRequest, SyncResponse.LicenseCodes, update_errors, 0, inserted_ninja_keys_license_codes)

                        'saving ninja_keys_license_codes_params
                        Queries.Sync.SaveLicenseCodesParams(SyncResponse.LicenseCodesParams, update_errors, 0, inserted_ninja_keys_license_codes_params)

                        'saving ninja_keys_license_codes_phoneids
                        Queries.Sync.SaveLicenseCodesPhoneIDs(SyncResponse.LicenseCodesPhoneIDs, update_errors, 0, inserted_ninja_keys_license_codes_phoneids)

                        'delete phone id
                        Dim deleted_ninja_keys_license_codes_phoneids As Integer = 0
                        ' Deletions come from their own list and run after the three save calls.
                        ' They share the update_errors counter but have a separate deleted count.
                        Queries.Sync.DeletePhoneIDs(SyncResponse.LicenseCodesPhoneIDsDeletes, update_errors, deleted_ninja_keys_license_codes_phoneids)


                        'loading the license result
                        Result.CountLicenseCodes = inserted_ninja_keys_license_codes
                        Result.CountLicenseCodesParams = inserted_ninja_keys_license_codes_params
                        Result.CountLicenseCodesPhoneIDs = inserted_ninja_keys_license_codes_phoneids
                        Result.CountLicenseCodesLogs = inserted_ninja_keys_license_codes_logs
                        Result.CountLicenseCodesPhoneIDsDeletes = deleted_ninja_keys_license_codes_phoneids
                        ' The timestamp update below runs whatever update_errors holds, so save
                        ' failures show up only in this counter.
                        Result.CountUpdateErrors = update_errors

                        'we save the timestamps
                        Dim currentConfig As AutoprovLibs.v2.Structures.Config = AutoprovLibs.v2.Config.GetConfig(True)
                        ' If the config has no PhoneLicenses entry, no timestamp is persisted and
                        ' SyncLicenses keeps starting from the Consts default.
                        Dim phoneSync As AutoprovLibs.v2.Structures.Config.ServerSync = currentConfig.ServerSyncs.Find(Function(x) x.Type = AutoprovLibs.v2.Structures.Config.SyncType.PhoneLicenses)
                        If phoneSync IsNot Nothing Then
                            phoneSync.TimeStamp = connection_time_stamp
                            If AutoprovLibs.v2.Config.SaveConfig(currentConfig) Then
                                ' TimeStampUpdatedTo is set only when SaveConfig reports success,
                                ' so an unset value tells the caller that the next run will repeat
                                ' this range.
                                Result.TimeStampUpdatedTo = connection_time_stamp
                            Else
                                Result.Errors.Add(New [Error](ErrorType.Could_not_update_sync_time_stamp, ""))
                            End If
                        Else
                            Result.Errors.Add(New [Error](ErrorType.Could_not_find_server_sync_type_phone_licences, ""))
                        End If

                    End If
                End If
            Else
                Result.Errors.Add(New [Error](ErrorType.No_data_received, ""))
            End If

            Return Result

        End Function

#End Region

#Region "Receiving license sync"

        ''' <summary>
        ''' Recieving the license sync request
        ''' </summary>
        Public Shared Function ReceiveSyncRequest(inputStream As Stream, contentLength As Integer) As SyncResponse

            ' Every problem is returned as an error inside the response instead of being thrown,
            ' so the caller can still stream a reply back to the requester.
            Dim SyncResponse As New SyncResponse

            'fetching the license
            Dim license As XLicense.Lic = Application.GetApplicationGlobalVariable("Application_License")
            ' The early returns here happen before ResponseServer is set, so those responses carry
            ' no server GUID.
            If license Is Nothing Then
                SyncResponse.Errors.Add(New [Error](ErrorType.Server_license_could_not_be_loaded, ""))
                Return SyncResponse
            End If

            'cheching the content length
            If contentLength = 0 Then
                SyncResponse.Errors.Add(New [Error](ErrorType.Empty_input_stream_incomming, ""))
                Return SyncResponse
            End If

            'reading incomming byte array
            Dim incomming_data_bytearray As Byte() = HelpersObnorelPublic.InOut.StreamToByteArray(inputStream, contentLength)
            ' The stream is read up to contentLength bytes. A null or empty buffer is rejected
            ' before any deserialization.
            If incomming_data_bytearray Is Nothing OrElse incomming_data_bytearray.Length = 0 Then
                SyncResponse.Errors.Add(New [Error](ErrorType.Empty_data_buffer_in_incoming_stream, ""))
                Return SyncResponse
            End If

            ' Deserialization, the checks and the database queries all sit in this Try. Any
            ' exception, including a failing query, is reported as
            ' Could_not_convert_incoming_data_to_SyncRequest_object.
            Try

                'associate the license  server
                SyncResponse.ResponseServer = license.serverGUID

                'convert byte array to sync request object
                Dim SyncRequest As SyncRequest = HelpersObnorelPublic.Data.DeserializeObject(Of SyncRequest)(incomming_data_bytearray, True, license.saltKey)

                'target server must be this server
                If SyncRequest.TargetServer <> license.serverGUID Then
                    ' The checks add errors without returning, so a request that fails several
                    ' checks gets every matching error.
                    SyncResponse.Errors.Add(New [Error](ErrorType.Target_server_does_not_match, ""))
                End If

                'checking if the request server is from the primary server
                If license.serverType = XLicense.Enums.ServerType.Primary Then

                    'sync request must be from the fallback server
                    If SyncRequest.RequestServer <> license.fallbackServerGUID Then
                        SyncResponse.Errors.Add(New [Error](ErrorType.Request_server_does_not_match, ""))
                    End If

                ElseIf license.serverType = XLicense.Enums.ServerType.Fallback Then

                    'sync request must be from a primary server, check primary servers list
                    Dim check_server = license.PrimaryServers.Find(Function(x) x.ServerGUID = SyncRequest.RequestServer)
                    ' Any primary listed in the license is accepted here, including ones marked
                    ' disabled, because this lookup does not filter on Enabled.
                    If check_server Is Nothing Then
                        SyncResponse.Errors.Add(New [Error](ErrorType.Request_server_does_not_match, ""))
                    End If

                End If

                'validate the que type
                If SyncRequest.RequestType <> Enums.Sync.RequestType.SendLicensesSyncRequest Then
                    SyncResponse.Errors.Add(New [Error](ErrorType.Wrong_request_type, ""))
                End If

                'checking if we can proceed
                If SyncResponse.Errors.Count = 0 Then

                    'fetching all new elements
                    SyncResponse.LicenseCodes = Queries.Sync.GetLicenseCodes(SyncRequest.TimeStamp)
                    ' All four queries run only when there are no errors. They use the requester's
                    ' timestamp, which the requester sets to the time of its last successful sync.
                    SyncResponse.LicenseCodesParams = Queries.Sync.GetLicenseCodesParams(SyncRequest.TimeStamp)
                    SyncResponse.LicenseCodesPhoneIDs = Queries.Sync.GetLicenseCodesPhoneIDs(SyncRequest.TimeStamp)
                    SyncResponse.LicenseCodesPhoneIDsDeletes = Queries.Sync.GetLicenseCodesPhoneIDsDeletes(SyncRequest.TimeStamp)

                End If


            Catch ex As Exception
                SyncResponse.Errors.Add(New [Error](ErrorType.Could_not_convert_incoming_data_to_SyncRequest_object, ""))
            End Try

            ' A response with errors carries no record lists, and the requester then copies these
            ' errors into its own result.
            Return SyncResponse

        End Function

        ''' <summary>
        ''' Sreaming the sync response
        ''' </summary>
        Public Shared Sub StreamSyncResponse(syncResponse As SyncResponse)

            ' The same license saltKey is used to serialize the reply that the requester
            ' deserializes.
            Dim license As XLicense.Lic = Application.GetApplicationGlobalVariable("Application_License")

            ' Error-only responses from ReceiveSyncRequest are serialized the same way and sent as
            ' binary "data.bin".
            Dim data_bytearray As Byte() = HelpersObnorelPublic.Data.SerializeObject(Of SyncResponse)(syncResponse, True, license.saltKey)
            'print bytearray to http
            HelpersObnorelPublic.HTTP.ResponseBYTE(data_bytearray, "data.bin", HelpersObnorelPublic.HTTP.ResponseType.Binary, Nothing)
        End Sub

#End Region

    End Class

End Class
