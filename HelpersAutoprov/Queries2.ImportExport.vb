Partial Public Class Queries2

    ''' <summary>
    ''' Tables moved between servers as one serialized DataSet (services.aspx get_dump and import_data).
    ''' </summary>
    Public Class ImportExport

        ''' <summary>
        ''' The tables as one DataSet, each DataTable named as its table, serialized (and encrypted
        ''' with key when one is given).
        ''' </summary>
        Public Shared Function ExportDatabase(tables() As AutoprovConsts.dbTables, key As String) As Byte()
            Dim ds As New DataSet("NinjaAutoprov")
            For Each t As AutoprovConsts.dbTables In tables
                ds.Tables.Add(HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(HelpersAutoprov.DB.GetTableName(t), "", ""))
            Next
            Return HelpersObnorelPublic.Data.SerializeDataset(ds, key > "", key)
        End Function

        ''' <summary>
        ''' Inserts the rows of a buffer made by ExportDatabase. Only tables of this database are
        ''' taken; a row the database refuses (such as a GUID already there) is counted as skipped.
        ''' </summary>
        Public Shared Sub ImportData(buffer() As Byte, Optional key As String = "", Optional ByRef tableCount As Integer = 0, Optional ByRef insertCount As Integer = 0, Optional ByRef skipCount As Integer = 0)
            Dim ds As DataSet = HelpersObnorelPublic.Data.DeserializeDataset(buffer, key > "", key)
            For Each dt As DataTable In ds.Tables
                If Not [Enum].IsDefined(GetType(AutoprovConsts.dbTables), dt.TableName) Then Continue For
                tableCount += 1
                For Each row As DataRow In dt.Rows
                    Dim fieldValues As New List(Of HelpersObnorelPublic.SQL2.FieldValue)
                    For Each col As DataColumn In dt.Columns
                        fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue(col.ColumnName, row(col)))
                    Next
                    If HelpersObnorelPublic.SQL2.SaveRow(dt.TableName, fieldValues, "GUID", Nothing, True) Then
                        insertCount += 1
                    Else
                        skipCount += 1
                    End If
                Next
            Next
        End Sub

    End Class

    ''' <summary>
    ''' Accounts of a group imported from XML (services.aspx import_accounts).
    ''' </summary>
    Public Class ImportAccounts

        Public Shared Function GroupExists(schemeGUID As String, groupGUID As String) As Boolean
            Dim sql As String = String.Format("SELECT GUID FROM {0} WHERE GUID=@groupGUID AND SchemeGUID=@schemeGUID AND Deleted=0", HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_groups))
            Dim params As New Dictionary(Of String, Object) From {
                {"@groupGUID", groupGUID},
                {"@schemeGUID", schemeGUID}}
            Return HelpersObnorelPublic.SQL2.GetDataTable(sql, params).Rows.Count > 0
        End Function

        ''' <summary>
        ''' The group's accounts are marked Deleted.
        ''' </summary>
        Public Shared Sub RemoveExistingAccounts(groupGUID As String)
            Dim params As New Dictionary(Of String, Object) From {{"@groupGUID", groupGUID}}
            HelpersObnorelPublic.SQL2.ExecuteCommand(String.Format("UPDATE {0} SET Deleted=1 WHERE GroupGUID=@groupGUID", HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_accounts)), params)
        End Sub

        ''' <summary>
        ''' One active account per Account row: its columns named as in ninja_accounts are taken,
        ''' its PcInfo rows become pcInfo ("name=value;" pairs), and its Credentials rows become the
        ''' account's credentials, numbered from 0 in their order. The accounts are saved all or none;
        ''' insertCount is the number of accounts saved. A save that fails throws.
        ''' </summary>
        Public Shared Sub ImportAccounts(ByRef insertCount As Integer, schemeGUID As String, groupGUID As String, tabAccount As DataTable, tabPcInfo As DataTable, tabCredentials As DataTable)
            Dim accounts As New ArrayList, credentials As New ArrayList
            For Each account As DataRow In tabAccount.Rows
                Dim accountGUID As String = HelpersObnorelPublic.Common.NewGUID(32)
                Dim fieldValues As New List(Of HelpersObnorelPublic.SQL2.FieldValue)
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("GUID", accountGUID))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("SchemeGUID", schemeGUID))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("GroupGUID", groupGUID))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("active", 1))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("Deleted", 0))
                AddColumns(fieldValues, account, "description", "pollIndex", "intUsername", "intPassword", "CostUnit")
                Dim pcInfo As New System.Text.StringBuilder
                For Each info As DataRow In ChildRows(account, tabPcInfo)
                    For Each col As DataColumn In tabPcInfo.Columns
                        If col.ColumnMapping <> MappingType.Hidden Then pcInfo.AppendFormat("{0}={1};", col.ColumnName, info(col))
                    Next
                Next
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("pcInfo", pcInfo.ToString))
                accounts.Add(fieldValues)

                Dim index As Integer = 0
                For Each cred As DataRow In ChildRows(account, tabCredentials)
                    Dim credValues As New List(Of HelpersObnorelPublic.SQL2.FieldValue)
                    credValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("AccountGUID", accountGUID))
                    credValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("CredentialsIndex", index))
                    AddColumns(credValues, cred, "DisplayName", "Username", "AuthUsername", "Password")
                    credentials.Add(credValues)
                    index += 1
                Next
            Next
            If accounts.Count = 0 Then Return
            If Not HelpersObnorelPublic.SQL2.SaveMultiRow(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_accounts), accounts, "GUID", GetType(String), 0) Then Throw New Exception("The accounts could not be saved.")
            insertCount += accounts.Count
            If credentials.Count > 0 AndAlso Not HelpersObnorelPublic.SQL2.SaveMultiRow(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_account_credentials), credentials, "GUID", GetType(String), 0) Then Throw New Exception("The credentials could not be saved.")
        End Sub

        Private Shared Sub AddColumns(fieldValues As List(Of HelpersObnorelPublic.SQL2.FieldValue), row As DataRow, ParamArray names() As String)
            For Each name As String In names
                If row.Table.Columns.Contains(name) Then fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue(name, row(name)))
            Next
        End Sub

        ''' <summary>
        ''' The rows of child nested in the parent row (the relation DataSet.ReadXml makes).
        ''' </summary>
        Private Shared Function ChildRows(parent As DataRow, child As DataTable) As DataRow()
            If child IsNot Nothing Then
                For Each rel As DataRelation In parent.Table.ChildRelations
                    If rel.ChildTable Is child Then Return parent.GetChildRows(rel)
                Next
            End If
            Return New DataRow() {}
        End Function

    End Class

    Public Class TEMP

        ''' <summary>
        ''' The bytes of the file stored for the phone's scheme (phoneId is the scheme GUID or its
        ''' phoneId), or Nothing.
        ''' </summary>
        Public Shared Function GetFile(phoneId As String, fileName As String) As Byte()
            Dim scheme As AutoprovLibs.v2.Structures.DB.Scheme = AutoprovLibs.v2.Queries.Scheme.GetScheme(phoneId)
            Dim sql As String = String.Format("SELECT FileBytes FROM {0} WHERE SchemeGUID=@schemeGUID AND FileName=@fileName", HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_files))
            Dim params As New Dictionary(Of String, Object) From {
                {"@schemeGUID", If(scheme.GUID, "")},
                {"@fileName", fileName}}
            Dim dt As DataTable = HelpersObnorelPublic.SQL2.GetDataTable(sql, params)
            If dt.Rows.Count > 0 AndAlso Not IsDBNull(dt.Rows(0)(0)) Then Return dt.Rows(0)(0)
            Return Nothing
        End Function

    End Class

End Class
