Partial Public Class Queries
    Partial Public Class Sync

        ''' <summary>
        ''' Same pattern as SaveLicenseCodesParams for the phones of the keys.
        ''' </summary>
        Public Shared Function SaveLicenseCodesPhoneIDs(licenseCodePhoneIDs As List(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes_phoneids), ByRef cntErrors As Integer, ByRef cntInserts As Integer, ByRef cntUpdates As Integer) As Boolean
            For Each phoneID As AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes_phoneids In licenseCodePhoneIDs
                SaveCounted(dbTables.LicenseCodesPhoneIDs, FieldValuesOf(phoneID), phoneID.GUID, cntErrors, cntUpdates)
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

                If Not HelpersObnorelPublic.SQL2.SaveRow(dbTables.LicenseCodesPhoneIDsDeletes, FieldValuesOf(phoneIDDelete), "GUID", phoneIDDelete.GUID, False) Then cntErrors += 1
            Next

            Return True
        End Function

        ''' <summary>
        ''' Saves the row by its GUID, counted in cntUpdates, or in cntErrors when it fails.
        ''' </summary>
        Private Shared Sub SaveCounted(table As String, fieldValues As List(Of HelpersObnorelPublic.SQL2.FieldValue), guid As String, ByRef cntErrors As Integer, ByRef cntUpdates As Integer)
            If HelpersObnorelPublic.SQL2.SaveRow(table, fieldValues, "GUID", guid, False) Then
                cntUpdates += 1
            Else
                cntErrors += 1
            End If
        End Sub

        ''' <summary>
        ''' Every property of a synced row but its GUID (the key), each under the column of its name.
        ''' </summary>
        Private Shared Function FieldValuesOf(row As Object) As List(Of HelpersObnorelPublic.SQL2.FieldValue)
            Return row.GetType().GetProperties().Where(Function(p) p.Name <> "GUID").Select(Function(p) New HelpersObnorelPublic.SQL2.FieldValue(p.Name, p.GetValue(row, Nothing))).ToList()
        End Function

    End Class
End Class
