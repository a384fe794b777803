''' <summary>
''' One-off maintenance tasks of services.aspx.
''' </summary>
Public Class TempTasks

    ''' <summary>
    ''' Fills the MD5 column (lower-case hex of the UTF-8 phone ID) of the licence phone IDs that
    ''' have none yet.
    ''' </summary>
    Public Shared Sub UpdatePhoneIdsMd5()
        Dim table As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids)
        Dim dt As DataTable = HelpersObnorelPublic.SQL2.GetDataTable(String.Format("SELECT GUID, PhoneId FROM {0} WHERE MD5 IS NULL OR MD5=''", table), Nothing)
        Using md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
            For Each row As DataRow In dt.Rows
                Dim hash() As Byte = md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(row("PhoneId").ToString))
                Dim params As New Dictionary(Of String, Object) From {
                    {"@md5", BitConverter.ToString(hash).Replace("-", "").ToLower},
                    {"@guid", row("GUID")}}
                HelpersObnorelPublic.SQL2.ExecuteCommand(String.Format("UPDATE {0} SET MD5=@md5 WHERE GUID=@guid", table), params)
            Next
        End Using
    End Sub

End Class
