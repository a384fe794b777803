Namespace Global.AutoprovLibs.v2
Public Class Structures

    ''' <summary>
    ''' The content of config.ini (XML, root "NinjaAutoprov").
    ''' </summary>
    <Serializable>
    Public Class Config
        Public Property AppInit As Boolean
        Public Property AppCheckDB As Boolean
        Public Property dbConnections As List(Of dbConnection)
        Public Property AutoBackup As Boolean
        Public Property AutoBackupTimer As Integer
        Public Property PollCounterTimer As Integer
        Public Property DbBackupEnabled As Boolean
        Public Property DbBackupTimer As Integer
        Public Property DbBackupMaxCount As Integer
        Public Property LogLicenseValidation As Boolean
        Public Property LogSoftwareSign As Boolean
        Public Property LogSoftwarePatchInfo As Boolean
        Public Property ServerSyncs As List(Of ServerSync)

        <Serializable>
        Public Class dbConnection
            Public Property Index As Integer
            Public Property ID As String
            Public Property Type As HelpersObnorelPublic.SQL2.dbTypes
            Public Property ConnectionString As String
        End Class

        <Serializable>
        Public Class ServerSync
            Public Property Enabled As Boolean
            Public Property Type As SyncType
            ''' <summary>
            ''' Time of the last successful sync.
            ''' </summary>
            Public Property TimeStamp As Date
            Public Property Description As String
            Public Property IsBgTask As Boolean
            Public Property BgTaskTimerInMinutes As Integer
            Public Property SaveXmlResults As Boolean
            Public Property XmlResultsFolder As String
        End Class

        ''' <summary>
        ''' Same value as HelpersAutoprov.Enums.Sync.SyncType.
        ''' </summary>
        Public Enum SyncType
            PhoneLicenses = 151
        End Enum
    End Class

    ''' <summary>
    ''' Database rows: each property is named like its column.
    ''' </summary>
    Public Class DB

        Public Class Scheme
            Public Property GUID As String
            Public Property Description As String
            Public Property active As Boolean
            Public Property isBrand As Boolean
            Public Property fetchUrlSequence As Integer
            Public Property brandId As Integer
            Public Property ACSActive As Boolean
            ''' <summary>
            ''' "version/build" of the setup template.
            ''' </summary>
            Public Property setupTemplate As String
        End Class

        Public Class File
            Public Property GUID As String
            Public Property SchemeGUID As String
            Public Property FileName As String
            Public Property FileSize As Long
            Public Property CreatedDate As Date
            Public Property FileBytes As Byte()
        End Class

        <Serializable>
        Public Class ninja_keys_license_codes
            Public Property GUID As String
            Public Property CustomerGUID As String
            Public Property ShopCustomerGUID As String
            Public Property ShopInvoiceGUID As String
            Public Property ShopArticleGUID As String
            Public Property CustomerNumber As String
            Public Property InvoiceNumber As String
            Public Property SchemeGUID As String
            Public Property BrandID As String
            Public Property RequestedOn As Date
            Public Property LicenseKey As String
            Public Property LicenseCounter As Long
            Public Property Factor As Double
            Public Property IsActive As Boolean
            Public Property IsTestKey As Boolean
            Public Property LicenseDate As Date
            Public Property ValidUntil As Date
            Public Property Firstname As String
            Public Property Lastname As String
            Public Property Company As String
            Public Property CustomerNumber2 As String
            Public Property CreatedDate As Date
            Public Property ChangedDate As Date
            Public Property RoboTimeStamp As Date
        End Class

        <Serializable>
        Public Class ninja_keys_license_codes_params
            Public Property GUID As String
            Public Property LicenseCodeGUID As String
            Public Property Params As String
            Public Property CreatedDate As Date
            Public Property RoboTimeStamp As Date
        End Class

        <Serializable>
        Public Class ninja_keys_license_codes_phoneids
            Public Property GUID As String
            Public Property LicenseKey As String
            Public Property PhoneId As String
            Public Property MD5 As String
            Public Property PhoneStatus As Integer
            Public Property SoftwareVersion As String
            Public Property LocalIP As String
            Public Property WinUser As String
            Public Property LastVersionUpdate As Date
            Public Property CreatedDate As Date
            Public Property RoboTimeStamp As Date
        End Class

        <Serializable>
        Public Class ninja_keys_license_codes_logs
            Public Property GUID As String
            Public Property LicenseKey As String
            Public Property PhoneId As String
            Public Property SoftwareVersion As String
            Public Property PhoneStatus As Integer
            Public Property Reason As Long
            Public Property ReasonString As String
            Public Property CreatedDate As Date
            Public Property RoboTimeStamp As Date
        End Class

        <Serializable>
        Public Class ninja_keys_license_codes_phoneids_deletes
            Public Property GUID As String
            Public Property PhoneIdGUID As String
            Public Property LicenseKey As String
            Public Property PhoneId As String
            Public Property DeletedDate As Date
            Public Property RoboTimeStamp As Date
        End Class

    End Class

    ''' <summary>
    ''' A scheme with its name params (ParamsType 9) and num params (ParamsType 0).
    ''' </summary>
    Public Class AutoprovProfile
        Public Property Scheme As DB.Scheme
        Public Property NameParams As String
        Public Property NumParams As String

        Public Sub New()
            Scheme = New DB.Scheme
        End Sub

        Public Sub New(drScheme As DataRow, nameParams As String, numParams As String)
            Scheme = HelpersObnorelPublic.Data.DataRowToGeneric(Of DB.Scheme)(drScheme)
            Me.NameParams = nameParams
            Me.NumParams = numParams
        End Sub
    End Class

    ''' <summary>
    ''' The \WebApp\ParamSalt of a brand scheme, used instead of the licence salt for its polls.
    ''' </summary>
    Public Class BrandParamSalt
        Public Property SchemeGUID As String
        Public Property SaltKey As String

        Public Sub New(schemeGUID As String, saltKey As String)
            Me.SchemeGUID = schemeGUID
            Me.SaltKey = saltKey
        End Sub
    End Class

    ''' <summary>
    ''' The licence sync between servers (dbSync).
    ''' </summary>
    Public Class Sync

        <Serializable>
        Public Class SyncRequest
            Public Property RequestType As HelpersAutoprov.Enums.Sync.RequestType
            ''' <summary>
            ''' Rows changed after this time are asked for.
            ''' </summary>
            Public Property TimeStamp As Date
            Public Property RequestServer As String
            Public Property TargetServer As String
        End Class

        <Serializable>
        Public Class SyncResponse
            Public Property Errors As New List(Of [Error])
            Public Property ResponseServer As String
            Public Property LicenseCodes As List(Of DB.ninja_keys_license_codes)
            Public Property LicenseCodesParams As List(Of DB.ninja_keys_license_codes_params)
            Public Property LicenseCodesPhoneIDs As List(Of DB.ninja_keys_license_codes_phoneids)
            Public Property LicenseCodesPhoneIDsDeletes As List(Of DB.ninja_keys_license_codes_phoneids_deletes)
        End Class

        ''' <summary>
        ''' The outcome of one sync request sent to one server.
        ''' </summary>
        Public Class SyncResult
            Public Property Errors As New List(Of [Error])
            Public Property RequesterServer As Server
            Public Property TargetServer As Server
            Public Property CountLicenseCodes As Integer
            Public Property CountLicenseCodesParams As Integer
            Public Property CountLicenseCodesPhoneIDs As Integer
            Public Property CountLicenseCodesLogs As Integer
            Public Property CountLicenseCodesPhoneIDsDeletes As Integer
            Public Property CountUpdateErrors As Integer
            Public Property TimeStampUpdatedTo As Date

            Public Class Server
                Public Property GUID As String
                Public Property URI As String
                Public Property Description As String
            End Class
        End Class

        <Serializable>
        Public Class [Error]
            Public Property Type As ErrorType
            Public Property Message As String

            Public Sub New()
            End Sub

            Public Sub New(type As ErrorType, message As String)
                Me.Type = type
                Me.Message = message
            End Sub
        End Class

        Public Enum ErrorType
            Exception
            Sync_response_is_null
            Could_not_update_sync_time_stamp
            Could_not_find_server_sync_type_phone_licences
            No_data_received
            Server_license_could_not_be_loaded
            Empty_input_stream_incomming
            Empty_data_buffer_in_incoming_stream
            Target_server_does_not_match
            Request_server_does_not_match
            Wrong_request_type
            Could_not_convert_incoming_data_to_SyncRequest_object
        End Enum

    End Class

End Class
End Namespace
