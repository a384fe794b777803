' Declares the expected columns of the application's tables for two database providers and hands
' each declaration to SQL2.CheckDBTable. Each private method builds an ArrayList of TableField
' descriptors in column order (name, type, default text, a key flag and, for SQLite, a fifth flag)
' and passes it with a table name that HelpersAutoprov.DB.GetTableName derives from an
' AutoprovConsts.dbTables value. The OleDB class uses provider types such as Integer, VarWChar and
' Boolean. The SQLite class stores identifiers as Text and yes/no flags as Integer. SQLite.CheckDB
' is the entry point and runs the SQLite table methods one after another.
Imports HelpersObnorelPublic

Partial Public Class Queries
    Public Partial Class CheckDB
#Region " OleDb "
        Private Partial Class OleDB
            Inherits HelpersObnorelPublic.SQL2.OleDB.CheckDB


            ''' <summary>
            ''' Declares five columns for the poll-reload table: an Integer GUID key, three Integer
            ''' references (scheme, poll action, account) and a date limit. The list is local and
            ''' rebuilt on every call, so nothing is shared between calls.
            ''' </summary>
            Private Shared Sub poll_reload()
                Dim FieldsDeclaration As New ArrayList

                With FieldsDeclaration
                    ' Across this file, True in the fourth argument appears only on the first
                    ' field of each table. Any new key column should follow the same position and
                    ' flag.
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("GUID", FieldType.Integer, "", True))
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("SchemeGUID", FieldType.Integer, "", False))
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("PollActionID", FieldType.Integer, "", False))
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("AccountGUID", FieldType.Integer, "", False))
                    ' The default text comes from Common.OleDbDate, called with its first argument
                    ' omitted. It is evaluated each time this method runs, not fixed in the
                    ' source.
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("PollDateLimit", FieldType.Date, HelpersObnorelPublic.Common.OleDbDate(, True), False))
                End With
                ' The physical table name is whatever GetTableName maps the enum value to.
                ' Renaming the table is done there, not in this method.
                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_reload), FieldsDeclaration)
            End Sub
            ''' <summary>
            ''' Declares the poll-message table. It links a message editor entry, a scheme, a group
            ''' and an account by Integer GUIDs and carries a level plus two dates.
            ''' </summary>
            Private Shared Sub poll_messages()
                Dim FieldsDeclaration As New ArrayList

                With FieldsDeclaration
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("GUID", FieldType.Integer, "", True))
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("MessageEditorGUID", FieldType.Integer, "", False))
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("SchemeGUID", FieldType.Integer, "", False))
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("GroupGUID", FieldType.Integer, "", False))
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("AccountGUID", FieldType.Integer, "", False))
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("PollMessageID", FieldType.Integer, "", False))
                    ' Defaults are passed as strings even for numeric columns, so "0" here is text
                    ' that the checker receives unchanged.
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("MessageLevel", FieldType.SmallInt, "0", False))
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("MessageDateLimit", FieldType.Date, HelpersObnorelPublic.Common.OleDbDate(, True), False))
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("CreatedDate", FieldType.Date, HelpersObnorelPublic.Common.OleDbDate(, True), False))
                End With
                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_messages), FieldsDeclaration)
            End Sub
            ''' <summary>
            ''' Unlike the other OleDB tables here, this table's GUID key is VarWChar rather than
            ''' Integer. Code that writes rows must supply a string key.
            ''' </summary>
            Private Shared Sub poll_counter()
                Dim FieldsDeclaration As New ArrayList

                With FieldsDeclaration
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("GUID", FieldType.VarWChar, "", True))
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("SchemeGUID", FieldType.Integer, "", False))
                    ' PollCount has an empty default, while most other SmallInt counters in this
                    ' file default to "0".
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("PollCount", FieldType.SmallInt, "", False))
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("CreatedDate", FieldType.Date, HelpersObnorelPublic.Common.OleDbDate(, True), False))
                    ' RoboTimeStamp gets an empty default, while CreatedDate above gets an
                    ' OleDbDate value. The two date columns are therefore declared differently
                    ' even though both use FieldType.Date.
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("RoboTimeStamp", FieldType.Date, "", False))
                End With
                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_counter), FieldsDeclaration)
            End Sub
            ''' <summary>
            ''' Declares the widest table in the file: twenty columns of scheme settings, including
            ''' flags, poll timing, brand data, licence limits and the force-* switches. Adding a
            ''' column means appending another TableField here in the position it should take.
            ''' </summary>
            Private Shared Sub schemes()
                Dim FieldsDeclaration As New ArrayList

                With FieldsDeclaration
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("GUID", FieldType.Integer, "", True))
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("Description", FieldType.VarWChar, "", False))
                    ' Boolean columns default to the string "0", and each flag in this table
                    ' follows that pattern.
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("active", FieldType.Boolean, "0", False))
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("isBrand", FieldType.Boolean, "0", False))
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("fetchUrlSequence", FieldType.TinyInt, "0", False))
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("phoneId", FieldType.VarWChar, "", False))
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("disablePoll", FieldType.Boolean, "0", False))
                    ' pollTimer is the only column in the file whose default is a value other than
                    ' empty, "0" or an OleDbDate result.
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("pollTimer", FieldType.SmallInt, "10", False))
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("priorPoll", FieldType.Boolean, "0", False))
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("pollIndex", FieldType.SmallInt, "0", False))
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("brandId", FieldType.SmallInt, "0", False))
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("ACSActive", FieldType.Boolean, "0", False))
                    ' ACSServer uses LongVarWChar, whereas Description and phoneId use VarWChar.
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("ACSServer", FieldType.LongVarWChar, "", False))
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("maxLicences", FieldType.SmallInt, "0", False))
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("validUntil", FieldType.Date, HelpersObnorelPublic.Common.OleDbDate(, True), False))
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("forceDisplayName", FieldType.Boolean, "0", False))
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("forceUsername", FieldType.Boolean, "0", False))
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("forceAuthUsername", FieldType.Boolean, "0", False))
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("forcePassword", FieldType.Boolean, "0", False))
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("Deleted", FieldType.Boolean, "0", False))
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("RoboTimeStamp", FieldType.Date, "", False))
                End With
                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_schemes), FieldsDeclaration)
            End Sub
            ''' <summary>
            ''' Declares the log table for database queries. Each row holds an agent GUID, the
            ''' calling function's name, an Integer table identifier and the query text in a
            ''' LongVarWChar column.
            ''' </summary>
            Private Shared Sub db_logs()
                Dim FieldsDeclaration As New ArrayList

                With FieldsDeclaration
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("GUID", FieldType.Integer, "", True))
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("agentGUID", FieldType.Integer, "", False))
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("callerFunction", FieldType.VarWChar, "", False))
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("dbTable", FieldType.Integer, "", False))
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("sqlQuery", FieldType.LongVarWChar, "", False))
                    ' CreatedDate has an empty default here, unlike the poll tables, where
                    ' CreatedDate is given an OleDbDate default.
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("CreatedDate", FieldType.Date, "", False))
                    .Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("RoboTimeStamp", FieldType.Date, "", False))
                End With
                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_db_logs), FieldsDeclaration)
            End Sub

        End Class
#End Region

#Region " SQLite "
        Private Partial Class SQLite
            Inherits HelpersObnorelPublic.SQL2.SQLite.CheckDB

            ''' <summary>
            ''' Runs each SQLite table declaration in a fixed sequence with no error handling. If
            ''' any call throws, the exception leaves this method and the remaining tables in the
            ''' list are not processed.
            ''' </summary>
            Friend Shared Sub CheckDB()
                agents()
                accounts()
                account_credentials()
                app_settings()
                autobackup()
                configuration()
                contact_groups()
                contacts()
                files()
                forms()
                groups()
                logs()
                message_editor()
                messages()
                params()
                poll_requests()

                ' The three poll tables and schemes are called after the general tables. Moving a
                ' call only changes when its table is processed within this sequence.
                poll_messages()
                poll_reload()
                poll_counter()

                schemes()
            End Sub

            ''' <summary>
            ''' Declares the configuration table with a Text GUID key, an Active flag, template and
            ''' download settings, a Deleted flag and RoboTimeStamp.
            ''' </summary>
            Private Shared Sub configuration()
                Dim FieldsDeclaration As New ArrayList

                With FieldsDeclaration
                    ' The SQLite TableField takes a fifth argument. It is False on every field
                    ' declared in this file.
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("GUID", FieldType.Text, "", True, False))
                    ' SQLite flags such as Active and Deleted are Integer columns with a "0"
                    ' default, where the OleDB tables would use Boolean.
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("Active", FieldType.Integer, "0", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("AprTemplatePath", FieldType.Text, "", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("DownloadContentType", FieldType.Text, "", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("DownloadFileName", FieldType.Text, "", False, False))
                    ' UseCryptedParams is declared as Text with an empty default, not as an
                    ' Integer flag like Active.
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("UseCryptedParams", FieldType.Text, "", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("Deleted", FieldType.Integer, "0", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("RoboTimeStamp", FieldType.DateTime, "", False, False))
                End With
                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_configuration), FieldsDeclaration)
            End Sub
            ''' <summary>
            ''' Declares the app-settings table. Its key is SettingType, an Integer with default
            ''' "0", rather than a GUID. SettingData is a Blob column alongside the text name and
            ''' value.
            ''' </summary>
            Private Shared Sub app_settings()
                Dim FieldsDeclaration As New ArrayList

                With FieldsDeclaration
                    ' This method writes SQL2 without the HelpersObnorelPublic prefix and relies
                    ' on the file's Imports to resolve it. The other methods spell out the full
                    ' path.
                    .Add(New SQL2.SQLite.CheckDB.TableField("SettingType", FieldType.Integer, "0", True, False))
                    .Add(New SQL2.SQLite.CheckDB.TableField("SettingName", FieldType.Text, "", False, False))
                    .Add(New SQL2.SQLite.CheckDB.TableField("SettingValue", FieldType.Text, "", False, False))
                    ' Blob is the only binary column type declared in this file.
                    .Add(New SQL2.SQLite.CheckDB.TableField("SettingData", FieldType.Blob, "", False, False))
                    .Add(New SQL2.SQLite.CheckDB.TableField("RoboTimeStamp", FieldType.DateTime, "", False, False))
                End With
                SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_app_settings), FieldsDeclaration)
            End Sub
            ''' <summary>
            ''' Declares the agents table: an Integer Active and IsSuperAdmin flag pair, Text Rights
            ''' and Schemes fields, login name and password, personal details, and CreatedDate with
            ''' an OleDbDate default.
            ''' </summary>
            Private Shared Sub agents()
                Dim FieldsDeclaration As New ArrayList

                With FieldsDeclaration
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("GUID", FieldType.Text, "", True, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("Active", FieldType.Integer, "0", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("IsSuperAdmin", FieldType.Integer, "0", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("Rights", FieldType.Text, "", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("Schemes", FieldType.Text, "", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("LoginName", FieldType.Text, "", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("LoginPsw", FieldType.Text, "", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("Salutation", FieldType.Integer, "0", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("Firstname", FieldType.Text, "", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("Lastname", FieldType.Text, "", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("Email", FieldType.Text, "", False, False))
                    ' The OleDbDate helper also supplies this default even though the column type
                    ' is SQLite DateTime.
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("CreatedDate", FieldType.DateTime, HelpersObnorelPublic.Common.OleDbDate(, True), False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("Deleted", FieldType.Integer, "0", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("RoboTimeStamp", FieldType.DateTime, "", False, False))
                End With
                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_agents), FieldsDeclaration)
            End Sub
            ''' <summary>
            ''' Declares the accounts table. SchemeGUID and GroupGUID are Text here, whereas the
            ''' OleDB poll tables store SchemeGUID as Integer.
            ''' </summary>
            Private Shared Sub accounts()
                Dim FieldsDeclaration As New ArrayList

                With FieldsDeclaration
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("GUID", FieldType.Text, "", True, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("SchemeGUID", FieldType.Text, "", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("GroupGUID", FieldType.Text, "", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("active", FieldType.Integer, "0", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("description", FieldType.Text, "", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("pollIndex", FieldType.Integer, "0", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("intUsername", FieldType.Text, "", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("intPassword", FieldType.Text, "", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("pcInfo", FieldType.Text, "", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("CostUnit", FieldType.Text, "", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("Deleted", FieldType.Integer, "0", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("RoboTimeStamp", FieldType.DateTime, "", False, False))
                End With
                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_accounts), FieldsDeclaration)
            End Sub
            ''' <summary>
            ''' Declares the credentials table. Rows point to an account through the Text
            ''' AccountGUID. CredentialsIndex, defaulting to "0", lets one account hold several
            ''' credential rows.
            ''' </summary>
            Private Shared Sub account_credentials()
                Dim FieldsDeclaration As New ArrayList

                With FieldsDeclaration
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("GUID", FieldType.Text, "", True, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("AccountGUID", FieldType.Text, "", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("CredentialsIndex", FieldType.Integer, "0", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("DisplayName", FieldType.Text, "", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("Username", FieldType.Text, "", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("AuthUsername", FieldType.Text, "", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("Password", FieldType.Text, "", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("RoboTimeStamp", FieldType.DateTime, "", False, False))
                End With
                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_account_credentials), FieldsDeclaration)
            End Sub
            ''' <summary>
            ''' The four count columns are Integer with empty defaults, not "0", so no numeric
            ''' default is supplied for them.
            ''' </summary>
            Private Shared Sub autobackup()
                Dim FieldsDeclaration As New ArrayList

                With FieldsDeclaration
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("GUID", FieldType.Text, "", True, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("DataLength", FieldType.Integer, "", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("CntTables", FieldType.Integer, "", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("CntRows", FieldType.Integer, "", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("CntErrors", FieldType.Integer, "", False, False))
                    ' This table has no RoboTimeStamp column, unlike the other SQLite tables in
                    ' this file; CreatedDate is its only date.
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("CreatedDate", FieldType.DateTime, HelpersObnorelPublic.Common.OleDbDate(, True), False, False))
                End With
                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_autobackup), FieldsDeclaration)
            End Sub
            ''' <summary>
            ''' Declares the contact-groups table with its own Text GUID, an ExternGUID and a
            ''' SchemeGUID, three Integer flags and a Designation text.
            ''' </summary>
            Private Shared Sub contact_groups()
                Dim FieldsDeclaration As New ArrayList

                With FieldsDeclaration
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("GUID", FieldType.Text, "", True, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("ExternGUID", FieldType.Text, "", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("SchemeGUID", FieldType.Text, "", False, False))
                    ' Persistent, ReadOnly and Expanded are Integer flags with empty defaults,
                    ' unlike the Active and Deleted flags elsewhere in the SQLite class, which
                    ' default to "0".
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("Persistent", FieldType.Integer, "", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("ReadOnly", FieldType.Integer, "", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("Expanded", FieldType.Integer, "", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("Designation", FieldType.Text, "", False, False))
                    ' CreatedDate here gets an empty default, while agents and autobackup give
                    ' CreatedDate an OleDbDate default.
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("CreatedDate", FieldType.DateTime, "", False, False))
                    .Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("RoboTimeStamp", FieldType.DateTime, "", False, False))
                End With
                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_contact_groups), FieldsDeclaration)
            End Sub
        End Class
#End Region
        
    End Class
End Class
