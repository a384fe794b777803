Imports HelpersAutoprov
Imports ObnorelPublic

Namespace Global.AutoprovLibs.v2
Public Class Queries

    Public Class Scheme

        Public Shared Function GetScheme(phoneId As String) As Structures.DB.Scheme

            Dim tableName As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_schemes)
            ' Nothing becomes an empty string, and each single quote is doubled so the id can sit
            ' inside the quoted SQL literals below.
            Dim safePhoneId As String = If(phoneId, "").Replace("'", "''")
            ' One id is matched against both GUID and phoneId, limited to active, non-deleted
            ' rows.
            Dim tableCriteria As String = String.Format("active=1 AND Deleted=0 AND (GUID='{0}' OR phoneId='{0}')", safePhoneId)
            Dim row As DataRow = HelpersObnorelPublic.SQL2.SELECT_ROW_FROM_TABLE(tableName, tableCriteria, True)

            ' The fetched row's columns are mapped onto a Scheme structure.
            Return HelpersObnorelPublic.Data.DataRowToGeneric(Of Structures.DB.Scheme)(row)

        End Function

    End Class

End Class
End Namespace
