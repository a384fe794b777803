Partial Public Class Queries
    ''' <summary>
    ''' Look-ups of a phone's keys for the licence page, the poll and the partner handler. A phone is
    ''' matched by its LICID or by LICID_Left, the LICID without its last "-xxxx" part.
    ''' </summary>
    Public Class Licensing

        ''' <summary>
        ''' The newest trial key of the scheme this phone is or was listed under, or "" when the
        ''' phone never had one.
        ''' </summary>
        Public Shared Function GetTestLicenseKey(schemeGUID As String, licID As String, licID_Left As String) As String
            Return GetPhoneLicenseKey(schemeGUID, licID, licID_Left, True)
        End Function

        ''' <summary>
        ''' True when the phone is listed under a key of the scheme that is not a trial key.
        ''' </summary>
        Public Shared Function HasBrandLicense(schemeGUID As String, licID As String, licID_Left As String) As Boolean
            Return GetPhoneLicenseKey(schemeGUID, licID, licID_Left, False) > ""
        End Function

        ''' <summary>
        ''' Moves the key's entry for oldPhoneId (LICID_Left) to newPhoneId (the full LICID).
        ''' </summary>
        Public Shared Sub UpdatePhoneID(licenseKey As String, oldPhoneId As String, newPhoneId As String)
            Dim sql As String = String.Format("UPDATE {0} SET PhoneId=@newPhoneId, RoboTimeStamp=@now WHERE LicenseKey=@licenseKey AND PhoneId=@oldPhoneId", dbTables.LicenseCodesPhoneIDs)
            Dim params As New Dictionary(Of String, Object) From {
                {"@newPhoneId", newPhoneId},
                {"@now", Now},
                {"@licenseKey", licenseKey},
                {"@oldPhoneId", If(oldPhoneId, "")}}
            HelpersObnorelPublic.SQL2.ExecuteCommand(sql, params)
        End Sub

        ''' <summary>
        ''' The newest key of the scheme, a trial key or not as isTestKey says, that lists the
        ''' phone; "" when none does.
        ''' </summary>
        Public Shared Function GetPhoneLicenseKey(schemeGUID As String, licID As String, licID_Left As String, isTestKey As Boolean) As String
            Dim sql As New Text.StringBuilder
            sql.AppendFormat("SELECT K.LicenseKey FROM {0} AS K, {1} AS P", dbTables.LicenseCodes, dbTables.LicenseCodesPhoneIDs)
            sql.Append(" WHERE K.LicenseKey=P.LicenseKey AND K.SchemeGUID=@schemeGUID AND K.IsTestKey=@isTestKey")
            sql.Append(" AND (P.PhoneId=@licID OR P.PhoneId=@licID_Left)")
            sql.Append(" ORDER BY K.LicenseDate DESC")
            Dim params As New Dictionary(Of String, Object) From {
                {"@schemeGUID", schemeGUID},
                {"@isTestKey", IIf(isTestKey, 1, 0)},
                {"@licID", If(licID, "")},
                {"@licID_Left", If(licID_Left, "")}}

            Dim dt As DataTable = HelpersObnorelPublic.SQL2.GetDataTable(sql.ToString, params)
            If dt.Rows.Count > 0 Then Return HelpersObnorelPublic.Common.NotNullValue(dt.Rows(0)("LicenseKey"), GetType(String))
            Return ""
        End Function

    End Class
End Class
