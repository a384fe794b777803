Partial Public Class Queries
    Partial Public Class Sync

        ''' <summary>
        ''' Same pattern as SaveLicenseCodesParams for the phones of the keys.
        ''' </summary>
        Public Shared Function SaveLicenseCodesPhoneIDs(licenseCodePhoneIDs As List(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes_phoneids), ByRef cntErrors As Integer, ByRef cntInserts As Integer, ByRef cntUpdates As Integer) As Boolean
            For Each phoneID As AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes_phoneids In licenseCodePhoneIDs
                Dim fieldValues As New List(Of HelpersObnorelPublic.SQL2.FieldValue)

                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("LicenseKey", phoneID.LicenseKey))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("PhoneId", phoneID.PhoneId))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("MD5", phoneID.MD5))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("PhoneStatus", phoneID.PhoneStatus))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("SoftwareVersion", phoneID.SoftwareVersion))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("LocalIP", phoneID.LocalIP))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("WinUser", phoneID.WinUser))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("LastVersionUpdate", phoneID.LastVersionUpdate))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("CreatedDate", phoneID.CreatedDate))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("RoboTimeStamp", phoneID.RoboTimeStamp))
                If HelpersObnorelPublic.SQL2.SaveRow(dbTables.LicenseCodesPhoneIDs, fieldValues, "GUID", phoneID.GUID, False) Then
                    cntUpdates += 1
                Else
                    cntErrors += 1
                End If
            Next

            Return True
        End Function

        ''' <summary>
        ''' Applies the partner's deletions: the phone row named by PhoneIdGUID is deleted
        ''' (cntDeleted counts the rows removed) and the deletion itself is kept, so that this
        ''' server passes it on to its own partners. A failed row counts in cntErrors.
        ''' </summary>
        Public Shared Function DeletePhoneIDs(phoneIDsDeletes As List(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes_phoneids_deletes), ByRef cntErrors As Integer, ByRef cntDeleted As Integer) As Boolean
            For Each phoneIDDelete As AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes_phoneids_deletes In phoneIDsDeletes
                Try
                    Dim params As New Dictionary(Of String, Object) From {{"@phoneIdGUID", phoneIDDelete.PhoneIdGUID}}
                    cntDeleted += HelpersObnorelPublic.SQL2.ExecuteCommand(String.Format("DELETE FROM {0} WHERE GUID=@phoneIdGUID", dbTables.LicenseCodesPhoneIDs), params)
                Catch ex As Exception
                    cntErrors += 1
                    Continue For
                End Try

                Dim fieldValues As New List(Of HelpersObnorelPublic.SQL2.FieldValue)
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("PhoneIdGUID", phoneIDDelete.PhoneIdGUID))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("LicenseKey", phoneIDDelete.LicenseKey))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("PhoneId", phoneIDDelete.PhoneId))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("DeletedDate", phoneIDDelete.DeletedDate))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("RoboTimeStamp", phoneIDDelete.RoboTimeStamp))
                If Not HelpersObnorelPublic.SQL2.SaveRow(dbTables.LicenseCodesPhoneIDsDeletes, fieldValues, "GUID", phoneIDDelete.GUID, False) Then cntErrors += 1
            Next

            Return True
        End Function

    End Class
End Class
