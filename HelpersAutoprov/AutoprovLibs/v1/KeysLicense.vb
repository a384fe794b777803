Namespace Global.AutoprovLibs.v1
''' <summary>
''' Licence keys (ninja_keys_license_codes) and the phones registered on them
''' (ninja_keys_license_codes_phoneids).
''' </summary>
Public Class KeysLicense

    ''' <summary>
    ''' Every member works on the ninja_ tables below. The trial length, the secret and the three
    ''' table names the callers pass are not read: each key carries its own ValidUntil.
    ''' </summary>
    Public Sub New(trialDays As Integer, secret As String, tableKeys As String, tablePhones As String, tableSchemes As String)
    End Sub

    Private Shared ReadOnly tableLicenseCodes As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes)
    Private Shared ReadOnly tablePhoneIDs As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids)

    ''' <summary>
    ''' Every phone of the key goes back to test_waitingActivation, the state the licence page then
    ''' shows for it.
    ''' </summary>
    Public Sub UnregisterTestPhones(licenseKey As String)
        HelpersAutoprov.Queries2.NinjaLicensing.SetPhoneStatus(licenseKey, "", False, HelpersAutoprov.Enums.PhoneStatus.test_waitingActivation)
    End Sub

    Public Class Autoprovisioning

        ''' <summary>
        ''' Never returns Nothing: an unknown key gives a JugglerKey whose GUID and LicenseKey are
        ''' empty.
        ''' </summary>
        Public Function GetJugglerKey(licenseKey As String) As JugglerKey
            Dim key As New JugglerKey
            If licenseKey = "" Then Return key

            Dim params As New Dictionary(Of String, Object) From {{"@licenseKey", licenseKey}}
            Dim dtKeys As DataTable = HelpersObnorelPublic.SQL2.GetDataTable(String.Format("SELECT * FROM {0} WHERE LicenseKey=@licenseKey", tableLicenseCodes), params)
            If dtKeys.Rows.Count = 0 Then Return key

            Dim row As DataRow = dtKeys.Rows(0)
            key.GUID = HelpersObnorelPublic.Common.NotNullValue(row("GUID"), GetType(String))
            key.SchemeGUID = HelpersObnorelPublic.Common.NotNullValue(row("SchemeGUID"), GetType(String))
            key.InvoiceNumber = HelpersObnorelPublic.Common.NotNullValue(row("InvoiceNumber"), GetType(String))
            key.CustomerNumber = HelpersObnorelPublic.Common.NotNullValue(row("CustomerNumber"), GetType(String))
            key.LicenseKey = HelpersObnorelPublic.Common.NotNullValue(row("LicenseKey"), GetType(String))
            key.BrandID = HelpersObnorelPublic.Common.NotNullValue(row("BrandID"), GetType(Integer))
            key.IsActive = HelpersObnorelPublic.Common.NotNullValue(row("IsActive"), GetType(Boolean))
            key.IsTestKey = HelpersObnorelPublic.Common.NotNullValue(row("IsTestKey"), GetType(Boolean))
            key.LicenseDate = HelpersObnorelPublic.Common.NotNullValue(row("LicenseDate"), GetType(Date))
            key.ValidUntil = HelpersObnorelPublic.Common.NotNullValue(row("ValidUntil"), GetType(Date))
            ' The stored counter is the number of seats bought; Factor multiplies it into the seats
            ' the key allows.
            key.LicenseCounterOrig = HelpersObnorelPublic.Common.NotNullValue(row("LicenseCounter"), GetType(Integer))
            key.LicenseCounter = CInt(key.LicenseCounterOrig * CDbl(HelpersObnorelPublic.Common.NotNullValue(row("Factor"), GetType(Double))))

            key.PhoneIDs = HelpersAutoprov.Queries2.NinjaLicensing.GetLicensePhones(licenseKey)
            Return key
        End Function

        ''' <summary>
        ''' The key this customer holds for this phone, or "".
        ''' </summary>
        Public Function GetLicenseKey(customerNumber As String, phoneId As String) As String
            Dim sql As New Text.StringBuilder
            sql.AppendFormat("SELECT K.LicenseKey, K.CustomerNumber FROM {0} AS K, {1} AS P", tableLicenseCodes, tablePhoneIDs)
            sql.Append(" WHERE K.LicenseKey=P.LicenseKey AND P.PhoneId=@phoneId")
            Dim params As New Dictionary(Of String, Object) From {{"@phoneId", If(phoneId, "")}}
            Dim dt As DataTable = HelpersObnorelPublic.SQL2.GetDataTable(sql.ToString, params)
            For Each row As DataRow In dt.Rows
                If CustomerNumberMatches(customerNumber, HelpersObnorelPublic.Common.NotNullValue(row("CustomerNumber"), GetType(String))) Then
                    Return HelpersObnorelPublic.Common.NotNullValue(row("LicenseKey"), GetType(String))
                End If
            Next
            Return ""
        End Function

        ''' <summary>
        ''' A phone not yet listed under the key is added as Unregistered; a listed one is set to
        ''' Unregistered.
        ''' </summary>
        Public Sub UnregisterPhoneForceAdd(licenseKey As String, phoneId As String)
            HelpersAutoprov.Queries2.NinjaLicensing.SetPhoneStatusForceAdd(licenseKey, phoneId, phoneId, HelpersAutoprov.Enums.PhoneStatus.Unregistered)
        End Sub

        ''' <summary>
        ''' Customer numbers are shown and typed without a leading "7107-", so that prefix is left
        ''' out on both sides; case and outer spaces do not count.
        ''' </summary>
        Public Function CustomerNumberMatches(typedCustomerNumber As String, keyCustomerNumber As String) As Boolean
            Return String.Equals(ClearCustomerNumber(typedCustomerNumber), ClearCustomerNumber(keyCustomerNumber), StringComparison.OrdinalIgnoreCase)
        End Function

        Private Shared Function ClearCustomerNumber(customerNumber As String) As String
            Dim cleared As String = If(customerNumber, "").Trim
            If cleared.StartsWith("7107-") Then cleared = cleared.Substring(5)
            Return cleared
        End Function

        ''' <summary>
        ''' Success is one of three statuses: the phone is already registered on the key, it is
        ''' listed and registers again, or it is new on the key. Seats in use are the other phones
        ''' that are registered or pending deactivation; allowMoreLicenses skips that count.
        ''' </summary>
        Public Function CheckRegisterPhone(customerNumber As String, licenseKey As String, phoneId As String, allowMoreLicenses As Boolean) As HelpersAutoprov.Enums.ResponseStatus
            Dim key As JugglerKey = GetJugglerKey(licenseKey)
            If key.LicenseKey = "" Then Return HelpersAutoprov.Enums.ResponseStatus.No_corresponding_license_found_into_db
            If Not CustomerNumberMatches(customerNumber, key.CustomerNumber) Then Return HelpersAutoprov.Enums.ResponseStatus.Customer_does_not_match
            If Not key.IsActive Then Return HelpersAutoprov.Enums.ResponseStatus.License_is_not_active
            If key.ValidUntil.Year > 1899 And key.ValidUntil < Now Then Return HelpersAutoprov.Enums.ResponseStatus.License_is_expired

            Dim phone As JugglerKey.JugglerKeyPhoneID = key.PhoneIDs.Find(Function(x) x.PhoneID = phoneId)
            If phone IsNot Nothing Then
                If phone.PhoneStatus = HelpersAutoprov.Enums.PhoneStatus.Banned Then Return HelpersAutoprov.Enums.ResponseStatus.Phone_banned
                If phone.PhoneStatus = HelpersAutoprov.Enums.PhoneStatus.Registered Then Return HelpersAutoprov.Enums.ResponseStatus.Phone_already_registered
            End If

            If Not allowMoreLicenses Then
                Dim seatsInUse As Integer = key.PhoneIDs.FindAll(Function(x) x.PhoneID <> phoneId And
                                                                     (x.PhoneStatus = HelpersAutoprov.Enums.PhoneStatus.Registered Or
                                                                      x.PhoneStatus = HelpersAutoprov.Enums.PhoneStatus.pending_deactivation)).Count
                If seatsInUse >= key.LicenseCounter Then Return HelpersAutoprov.Enums.ResponseStatus.Max_number_of_licenses_reached
            End If

            If phone IsNot Nothing Then Return HelpersAutoprov.Enums.ResponseStatus.Phone_reregisteration_succeeded
            Return HelpersAutoprov.Enums.ResponseStatus.Phone_new_registeration_succeeded
        End Function

        ''' <summary>
        ''' One licence key with its phones. A new one is empty: the callers read GUID = "" or
        ''' LicenseKey = "" as "not found".
        ''' </summary>
        Public Class JugglerKey
            Public GUID As String = ""
            Public SchemeGUID As String = ""
            Public InvoiceNumber As String = ""
            Public CustomerNumber As String = ""
            Public LicenseKey As String = ""
            Public BrandID As Integer
            Public IsActive As Boolean
            Public IsTestKey As Boolean
            Public LicenseDate As Date
            ''' <summary>
            ''' A year up to 1899 means the key does not expire.
            ''' </summary>
            Public ValidUntil As Date
            Public LicenseCounterOrig As Integer
            Public LicenseCounter As Integer
            Public PhoneIDs As New List(Of HelpersAutoprov.Queries2.NinjaLicensing.LicensePhone)

            Public Class JugglerKeyPhoneID
                Public PhoneID As String = ""
                Public PhoneStatus As HelpersAutoprov.Enums.PhoneStatus
            End Class
        End Class

    End Class

End Class
End Namespace
