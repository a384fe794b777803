''' <summary>
''' Licence, shop-request, scheme and params queries for the pages, the handlers and services.aspx.
''' Every member is Shared.
''' </summary>
Partial Public Class Queries2

    Private Class dbTables
        Friend Shared [Schemes] As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_schemes)
        Friend Shared [Params] As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_params)
        Friend Shared [LicenseCodes] As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes)
        Friend Shared [LicenseCodesPhoneIDs] As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids)
        Friend Shared [LicenseCodesLogs] As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_logs)
        Friend Shared [RequestLicense] As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_request_license)
        Friend Shared [RequestLicenseHistory] As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_request_license_history)
    End Class

    ''' <summary>
    ''' The local licence key store: ninja_keys_license_codes with its phones and logs.
    ''' </summary>
    Public Class NinjaLicensing

        ''' <summary>
        ''' Inserts one active key under a new GUID. As in Queries.Sync.SaveLicenseCodes,
        ''' CustomerGUID and the three Shop GUIDs are written only for intern requests, the only
        ''' layout that has those columns.
        ''' </summary>
        Public Shared Function SaveLicense(useInternRequest As Boolean, customerGUID As String, shopCustomerGUID As String, shopInvoiceGUID As String, shopArticleGUID As String,
                                           customerNumber As String, invoiceNumber As String, schemeGUID As String, brandID As Integer, requestedOn As Date,
                                           licenseKey As String, licenseCounter As Integer, factor As Double, isTestKey As Boolean, licenseDate As Date, validUntil As Date,
                                           firstname As String, lastname As String, company As String) As Boolean
            Dim fieldValues As New List(Of HelpersObnorelPublic.SQL2.FieldValue)
            If useInternRequest Then
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("CustomerGUID", customerGUID))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("ShopCustomerGUID", shopCustomerGUID))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("ShopInvoiceGUID", shopInvoiceGUID))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("ShopArticleGUID", shopArticleGUID))
            End If
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("CustomerNumber", customerNumber))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("InvoiceNumber", invoiceNumber))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("SchemeGUID", schemeGUID))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("BrandID", brandID))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("RequestedOn", requestedOn))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("LicenseKey", licenseKey))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("LicenseCounter", licenseCounter))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("Factor", factor))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("IsActive", 1))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("IsTestKey", IIf(isTestKey, 1, 0)))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("LicenseDate", licenseDate))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("ValidUntil", validUntil))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("Firstname", firstname))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("Lastname", lastname))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("Company", company))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("CreatedDate", Now))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("ChangedDate", Now))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("RoboTimeStamp", Now))
            Return HelpersObnorelPublic.SQL2.SaveRow(dbTables.LicenseCodes, fieldValues, "GUID", HelpersObnorelPublic.Common.NewGUID(32), True)
        End Function

        Public Shared Function HasAlreadyRequested(invoiceNumber As String, customerNumber As String, schemeGUID As String) As Boolean
            Dim sql As String = String.Format("SELECT GUID FROM {0} WHERE InvoiceNumber=@invoiceNumber AND CustomerNumber=@customerNumber AND SchemeGUID=@schemeGUID", dbTables.LicenseCodes)
            Dim params As New Dictionary(Of String, Object) From {
                {"@invoiceNumber", invoiceNumber},
                {"@customerNumber", customerNumber},
                {"@schemeGUID", schemeGUID}}
            Return HelpersObnorelPublic.SQL2.GetDataTable(sql, params).Rows.Count > 0
        End Function

        ''' <summary>
        ''' Sets the number of seats of the key.
        ''' </summary>
        Public Shared Sub UpdateLicense(licenseKey As String, quantity As Integer)
            Dim sql As String = String.Format("UPDATE {0} SET LicenseCounter=@quantity, ChangedDate=@now, RoboTimeStamp=@now2 WHERE LicenseKey=@licenseKey", dbTables.LicenseCodes)
            Dim params As New Dictionary(Of String, Object) From {
                {"@quantity", quantity},
                {"@now", Now},
                {"@now2", Now},
                {"@licenseKey", licenseKey}}
            HelpersObnorelPublic.SQL2.ExecuteCommand(sql, params)
        End Sub

        Public Shared Sub RemoveLicense(licenseKey As String)
            Dim params As New Dictionary(Of String, Object) From {{"@licenseKey", licenseKey}}
            HelpersObnorelPublic.SQL2.ExecuteCommand(String.Format("DELETE FROM {0} WHERE LicenseKey=@licenseKey", dbTables.LicenseCodes), params)
        End Sub

        ''' <summary>
        ''' False when no key matches.
        ''' </summary>
        Public Shared Function ActivateLicense(licenseKey As String) As Boolean
            Return SetActive(licenseKey, True)
        End Function

        Public Shared Function DeactivateLicense(licenseKey As String) As Boolean
            Return SetActive(licenseKey, False)
        End Function

        Private Shared Function SetActive(licenseKey As String, isActive As Boolean) As Boolean
            Dim sql As String = String.Format("UPDATE {0} SET IsActive=@isActive, ChangedDate=@now, RoboTimeStamp=@now2 WHERE LicenseKey=@licenseKey", dbTables.LicenseCodes)
            Dim params As New Dictionary(Of String, Object) From {
                {"@isActive", IIf(isActive, 1, 0)},
                {"@now", Now},
                {"@now2", Now},
                {"@licenseKey", licenseKey}}
            Return HelpersObnorelPublic.SQL2.ExecuteCommand(sql, params) > 0
        End Function

        ''' <summary>
        ''' Every phone of the key becomes Unregistered. False when the key has no phones.
        ''' </summary>
        Public Shared Function UnregisterPhones(licenseKey As String) As Boolean
            Return SetPhoneStatus(licenseKey, "", False, HelpersAutoprov.Enums.PhoneStatus.Unregistered)
        End Function

        ''' <summary>
        ''' The phone is looked up by phoneId first, then by phoneIdLeft (its LICID_Left).
        ''' </summary>
        Public Shared Function UnregisterPhone(licenseKey As String, phoneId As String, phoneIdLeft As String) As Boolean
            If SetPhoneStatus(licenseKey, phoneId, True, HelpersAutoprov.Enums.PhoneStatus.Unregistered) Then Return True
            Return phoneIdLeft > "" AndAlso SetPhoneStatus(licenseKey, phoneIdLeft, True, HelpersAutoprov.Enums.PhoneStatus.Unregistered)
        End Function

        ''' <summary>
        ''' The status of the key's phone phoneId, or of every phone of the key when not onePhone.
        ''' False when no phone was changed.
        ''' </summary>
        Public Shared Function SetPhoneStatus(licenseKey As String, phoneId As String, onePhone As Boolean, phoneStatus As HelpersAutoprov.Enums.PhoneStatus) As Boolean
            Dim sql As String = String.Format("UPDATE {0} SET PhoneStatus=@phoneStatus, RoboTimeStamp=@now WHERE LicenseKey=@licenseKey", dbTables.LicenseCodesPhoneIDs)
            Dim params As New Dictionary(Of String, Object) From {
                {"@phoneStatus", CInt(phoneStatus)},
                {"@now", Now},
                {"@licenseKey", licenseKey}}
            If onePhone Then
                sql &= " AND PhoneId=@phoneId"
                params.Add("@phoneId", If(phoneId, ""))
            End If
            Return HelpersObnorelPublic.SQL2.ExecuteCommand(sql, params) > 0
        End Function

        ''' <summary>
        ''' The key's entry for the phone (by phoneId, or by phoneIdLeft, which then takes phoneId)
        ''' gets the status; a phone the key does not list is added with it.
        ''' </summary>
        Public Shared Sub SetPhoneStatusForceAdd(licenseKey As String, phoneId As String, phoneIdLeft As String, phoneStatus As HelpersAutoprov.Enums.PhoneStatus)
            Dim sql As String = String.Format("UPDATE {0} SET PhoneId=@phoneId, PhoneStatus=@phoneStatus, RoboTimeStamp=@now WHERE LicenseKey=@licenseKey AND (PhoneId=@phoneId OR PhoneId=@phoneIdLeft)", dbTables.LicenseCodesPhoneIDs)
            Dim params As New Dictionary(Of String, Object) From {
                {"@phoneId", phoneId},
                {"@phoneStatus", CInt(phoneStatus)},
                {"@now", Now},
                {"@licenseKey", licenseKey},
                {"@phoneIdLeft", If(phoneIdLeft, "")}}
            If HelpersObnorelPublic.SQL2.ExecuteCommand(sql, params) = 0 Then
                Dim fieldValues As New List(Of HelpersObnorelPublic.SQL2.FieldValue)
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("LicenseKey", licenseKey))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("PhoneId", phoneId))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("PhoneStatus", CInt(phoneStatus)))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("CreatedDate", Now))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("RoboTimeStamp", Now))
                HelpersObnorelPublic.SQL2.SaveRow(dbTables.LicenseCodesPhoneIDs, fieldValues, "GUID", HelpersObnorelPublic.Common.NewGUID(32), True)
            End If
        End Sub

        ''' <summary>
        ''' One row of ninja_keys_license_codes_logs; ReasonString is the name of the reason.
        ''' </summary>
        Public Shared Sub AddLicenseLog(licenseKey As String, phoneId As String, softwareVersion As String, phoneStatus As HelpersAutoprov.Enums.PhoneStatus, reason As HelpersAutoprov.Enums.RegUnregReason)
            Dim fieldValues As New List(Of HelpersObnorelPublic.SQL2.FieldValue)
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("LicenseKey", licenseKey))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("PhoneId", phoneId))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("SoftwareVersion", softwareVersion))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("PhoneStatus", CInt(phoneStatus)))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("Reason", CInt(reason)))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("ReasonString", [Enum].GetName(GetType(HelpersAutoprov.Enums.RegUnregReason), reason)))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("CreatedDate", Now))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("RoboTimeStamp", Now))
            HelpersObnorelPublic.SQL2.SaveRow(dbTables.LicenseCodesLogs, fieldValues, "GUID", HelpersObnorelPublic.Common.NewGUID(32), True)
        End Sub

        Public Shared Function GetLicensePhones(licenseKey As String) As List(Of LicensePhone)
            Dim params As New Dictionary(Of String, Object) From {{"@licenseKey", licenseKey}}
            Dim dt As DataTable = HelpersObnorelPublic.SQL2.GetDataTable(String.Format("SELECT PhoneId, PhoneStatus FROM {0} WHERE LicenseKey=@licenseKey", dbTables.LicenseCodesPhoneIDs), params)
            Dim output As New List(Of LicensePhone)
            For Each row As DataRow In dt.Rows
                output.Add(New LicensePhone With {
                    .PhoneID = HelpersObnorelPublic.Common.NotNullValue(row("PhoneId"), GetType(String)),
                    .PhoneStatus = CInt(HelpersObnorelPublic.Common.NotNullValue(row("PhoneStatus"), GetType(Integer)))})
            Next
            Return output
        End Function

        ''' <summary>
        ''' A phone of a key, as GetJugglerKey lists them.
        ''' </summary>
        Public Class LicensePhone
            Inherits AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey.JugglerKeyPhoneID
        End Class

    End Class

    ''' <summary>
    ''' Intern requests (Licensing.UseInternRequest): the key is made here and the request kept in
    ''' ninja_keys_request_license, each step logged in ninja_keys_request_license_history. The
    ''' key itself is then saved by NinjaLicensing.
    ''' </summary>
    Public Class ShopLicenses

        ''' <summary>
        ''' Returns a new key of 20 hex characters, or "error;code;text" when the request could not
        ''' be saved. A test request is answered with a key and saves nothing.
        ''' </summary>
        Public Shared Function RequestLicense(useInternRequest As Boolean, customerGUID As String, schemeGUID As String, saltKey As String, brandID As Integer,
                                              invoiceNumber As String, customerNumber As String, quantity As Integer, factor As Double,
                                              firstname As String, lastname As String, company As String,
                                              reserved1 As Boolean, reserved2 As Boolean, isTestRequest As Boolean) As String
            Dim licenseKey As String = Guid.NewGuid.ToString("N").Substring(0, 20).ToUpper
            If isTestRequest Then Return licenseKey

            Dim fieldValues As New List(Of HelpersObnorelPublic.SQL2.FieldValue)
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("CustomerGUID", customerGUID))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("SchemeGUID", schemeGUID))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("Salt", saltKey))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("BrandID", brandID))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("InvoiceNumber", invoiceNumber))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("CustomerNumber", customerNumber))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("Quantity", quantity))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("LicenseKey", licenseKey))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("CreatedDate", Now))
            If Not HelpersObnorelPublic.SQL2.SaveRow(dbTables.RequestLicense, fieldValues, "GUID", HelpersObnorelPublic.Common.NewGUID(32), True) Then
                Return String.Format("error;{0};{1}", CInt(HelpersAutoprov.Enums.ResponseStatus.Could_not_save_license_into_db), [Enum].GetName(GetType(HelpersAutoprov.Enums.ResponseStatus), HelpersAutoprov.Enums.ResponseStatus.Could_not_save_license_into_db))
            End If
            AddHistory(HelpersAutoprov.Enums.ServiceRequestType.request_license, customerGUID, schemeGUID, invoiceNumber, customerNumber, quantity, licenseKey)
            Return licenseKey
        End Function

        Public Shared Sub UpdateLicense(useInternRequest As Boolean, customerGUID As String, schemeGUID As String, customerNumber As String, invoiceNumber As String, licenseKey As String, quantity As Integer)
            Dim sql As String = String.Format("UPDATE {0} SET Quantity=@quantity WHERE LicenseKey=@licenseKey", dbTables.RequestLicense)
            Dim params As New Dictionary(Of String, Object) From {
                {"@quantity", quantity},
                {"@licenseKey", licenseKey}}
            HelpersObnorelPublic.SQL2.ExecuteCommand(sql, params)
            AddHistory(HelpersAutoprov.Enums.ServiceRequestType.update_license, customerGUID, schemeGUID, invoiceNumber, customerNumber, quantity, licenseKey)
        End Sub

        Public Shared Sub RemoveLicense(useInternRequest As Boolean, customerGUID As String, schemeGUID As String, customerNumber As String, invoiceNumber As String, licenseKey As String)
            Dim params As New Dictionary(Of String, Object) From {{"@licenseKey", licenseKey}}
            HelpersObnorelPublic.SQL2.ExecuteCommand(String.Format("DELETE FROM {0} WHERE LicenseKey=@licenseKey", dbTables.RequestLicense), params)
            AddHistory(HelpersAutoprov.Enums.ServiceRequestType.remove_license, customerGUID, schemeGUID, invoiceNumber, customerNumber, 0, licenseKey)
        End Sub

        Private Shared Sub AddHistory(requestType As HelpersAutoprov.Enums.ServiceRequestType, customerGUID As String, schemeGUID As String, invoiceNumber As String, customerNumber As String, quantity As Integer, licenseKey As String)
            Dim fieldValues As New List(Of HelpersObnorelPublic.SQL2.FieldValue)
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("CustomerGUID", customerGUID))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("SchemeGUID", schemeGUID))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("RequestType", CInt(requestType)))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("InvoiceNumber", invoiceNumber))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("CustomerNumber", customerNumber))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("Quantity", quantity))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("LicenseKey", licenseKey))
            fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("CreatedDate", Now))
            HelpersObnorelPublic.SQL2.SaveRow(dbTables.RequestLicenseHistory, fieldValues, "GUID", HelpersObnorelPublic.Common.NewGUID(32), True)
        End Sub

    End Class

    Public Class XWCG

        ''' <summary>
        ''' The scheme row (soft-deleted ones left out), or Nothing.
        ''' </summary>
        Public Shared Function getScheme(schemeGUID As String) As DataRow
            Dim params As New Dictionary(Of String, Object) From {{"@schemeGUID", schemeGUID}}
            Dim dt As DataTable = HelpersObnorelPublic.SQL2.GetDataTable(String.Format("SELECT * FROM {0} WHERE GUID=@schemeGUID AND Deleted=0", dbTables.Schemes), params)
            If dt.Rows.Count > 0 Then Return dt.Rows(0)
            Return Nothing
        End Function

        ''' <summary>
        ''' The first active params row of the scheme with this paramsType and messageType, or
        ''' Nothing. lcid is not read: every caller passes "", which matches every lcid.
        ''' </summary>
        Public Shared Function getParams(schemeGUID As String, lcid As String, paramsType As AutoprovConsts.ParamsTypes, messageType As AutoprovConsts.MessageTypes) As DataRow
            Dim sql As String = String.Format("SELECT * FROM {0} WHERE SchemeGUID=@schemeGUID AND active=1 AND Deleted=0 AND paramsType=@paramsType AND messageType=@messageType", dbTables.Params)
            Dim params As New Dictionary(Of String, Object) From {
                {"@schemeGUID", schemeGUID},
                {"@paramsType", CInt(paramsType)},
                {"@messageType", CInt(messageType)}}
            Dim dt As DataTable = HelpersObnorelPublic.SQL2.GetDataTable(sql, params)
            If dt.Rows.Count > 0 Then Return dt.Rows(0)
            Return Nothing
        End Function

    End Class

    Public Class Common

        ''' <summary>
        ''' The row of the table whose GUID is guid, or Nothing.
        ''' </summary>
        Public Shared Function GetDataRow(dbTable As AutoprovConsts.dbTables, guid As String) As DataRow
            Dim params As New Dictionary(Of String, Object) From {{"@guid", guid}}
            Dim dt As DataTable = HelpersObnorelPublic.SQL2.GetDataTable(String.Format("SELECT * FROM {0} WHERE GUID=@guid", HelpersAutoprov.DB.GetTableName(dbTable)), params)
            If dt.Rows.Count > 0 Then Return dt.Rows(0)
            Return Nothing
        End Function

    End Class

End Class
