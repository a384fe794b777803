''' <summary>
''' Turns a dbTables value into its enum member name, returned as the table name.
''' </summary>
Public Class DB

    Public Shared Function GetTableName(dbTable As AutoprovConsts.dbTables) As String
        Return [Enum].GetName(GetType(AutoprovConsts.dbTables), dbTable)
    End Function

End Class
