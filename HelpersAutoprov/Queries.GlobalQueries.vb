' Holds the database reads and writes used by autoprovisioning. It defines the columns of the
' schemes and db-log tables for SQL2.CheckDBTable, caches table names, and builds the poll
' snapshot, brand param salts, profiles, scheme files and license-code sync rows. Every query
' resolves its table through dbTables and runs through HelpersObnorelPublic.SQL2. GetPollData
' reads in a chain where the GUIDs from one step form the IN list of the next, so schemes come
' before groups, groups before accounts, and messages before message-editor rows. The Sync getters
' pull rows stamped after a given RoboTimeStamp, and the Save methods write rows back one at a
' time through SaveCounted.
Partial Public Class Queries
    Partial Public Class CheckDB
        Partial Private Class SQLite
            Inherits HelpersObnorelPublic.SQL2.SQLite.CheckDB

            ''' <summary>
            ''' Lists the expected columns of the schemes table and passes them, with the resolved
            ''' table name, to SQL2.CheckDBTable. To add a column, append one more TableField here.
            ''' </summary>
            Private Shared Sub [schemes]()
                Dim fields As New ArrayList

                ' Each TableField takes a column name, a column type, a default value as text, and
                ' two flags. GUID is the only column in this table with the first flag set.
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("GUID", HelpersObnorelPublic.SQL2.SQLite.CheckDB.FieldType.text, "", True, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("Description", HelpersObnorelPublic.SQL2.SQLite.CheckDB.FieldType.text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("active", HelpersObnorelPublic.SQL2.SQLite.CheckDB.FieldType.integer, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("isBrand", HelpersObnorelPublic.SQL2.SQLite.CheckDB.FieldType.integer, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("fetchUrlSequence", HelpersObnorelPublic.SQL2.SQLite.CheckDB.FieldType.integer, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("phoneId", HelpersObnorelPublic.SQL2.SQLite.CheckDB.FieldType.text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("disablePoll", HelpersObnorelPublic.SQL2.SQLite.CheckDB.FieldType.integer, "0", False, False))
                ' pollTimer is the only integer column here with a non-zero default, so a new
                ' scheme row starts with 10 unless a value is given.
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("pollTimer", HelpersObnorelPublic.SQL2.SQLite.CheckDB.FieldType.integer, "10", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("priorPoll", HelpersObnorelPublic.SQL2.SQLite.CheckDB.FieldType.integer, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("pollIndex", HelpersObnorelPublic.SQL2.SQLite.CheckDB.FieldType.integer, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("brandId", HelpersObnorelPublic.SQL2.SQLite.CheckDB.FieldType.integer, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("ACSActive", HelpersObnorelPublic.SQL2.SQLite.CheckDB.FieldType.integer, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("ACSServer", HelpersObnorelPublic.SQL2.SQLite.CheckDB.FieldType.text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("maxLicences", HelpersObnorelPublic.SQL2.SQLite.CheckDB.FieldType.integer, "0", False, False))
                ' validUntil gets its default from Date.MinValue formatted by OleDbDate, not from
                ' an empty string like the other datetime column.
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("validUntil", HelpersObnorelPublic.SQL2.SQLite.CheckDB.FieldType.datetime, HelpersObnorelPublic.Common.OleDbDate(Date.MinValue, True), False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("forceDisplayName", HelpersObnorelPublic.SQL2.SQLite.CheckDB.FieldType.integer, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("forceUsername", HelpersObnorelPublic.SQL2.SQLite.CheckDB.FieldType.integer, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("forceAuthUsername", HelpersObnorelPublic.SQL2.SQLite.CheckDB.FieldType.integer, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("forcePassword", HelpersObnorelPublic.SQL2.SQLite.CheckDB.FieldType.integer, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("Deleted", HelpersObnorelPublic.SQL2.SQLite.CheckDB.FieldType.integer, "0", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("RoboTimeStamp", HelpersObnorelPublic.SQL2.SQLite.CheckDB.FieldType.datetime, "", False, False))

                ' The table name comes from GetTableName, so the check runs against whatever name
                ' that call returns for the schemes entry, not a literal.
                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_schemes), fields)
            End Sub

            ''' <summary>
            ''' Builds the same kind of column list for the db-log table: the agent, calling
            ''' function, target table and SQL text of each logged query, plus CreatedDate and
            ''' RoboTimeStamp.
            ''' </summary>
            Private Shared Sub [db_logs]()
                Dim fields As New ArrayList

                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("GUID", HelpersObnorelPublic.SQL2.SQLite.CheckDB.FieldType.text, "", True, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("agentGUID", HelpersObnorelPublic.SQL2.SQLite.CheckDB.FieldType.text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("callerFunction", HelpersObnorelPublic.SQL2.SQLite.CheckDB.FieldType.text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("dbTable", HelpersObnorelPublic.SQL2.SQLite.CheckDB.FieldType.text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("sqlQuery", HelpersObnorelPublic.SQL2.SQLite.CheckDB.FieldType.text, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("CreatedDate", HelpersObnorelPublic.SQL2.SQLite.CheckDB.FieldType.datetime, "", False, False))
                fields.Add(New HelpersObnorelPublic.SQL2.SQLite.CheckDB.TableField("RoboTimeStamp", HelpersObnorelPublic.SQL2.SQLite.CheckDB.FieldType.datetime, "", False, False))

                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_db_logs), fields)
            End Sub
        End Class
    End Class

    Private Class Common
        ''' <summary>
        ''' Returns a "field is later than now" condition written in the SQL dialect reported by
        ''' SQL2.GetDbType. For example, FieldDateLimit("PollDateLimit") on MySQL gives
        ''' PollDateLimit&gt;'&lt;MySqlDate of Now&gt;'. Any other database type leaves the result
        ''' as an empty string.
        ''' </summary>
        Friend Shared Function FieldDateLimit(fieldName As String) As String
            Dim output As String = ""

            Select Case HelpersObnorelPublic.SQL2.GetDbType()
                Case HelpersObnorelPublic.SQL2.dbTypes.mysql
                    ' MySQL compares against a quoted date string.
                    output = String.Format("{0}>'{1}'", fieldName, HelpersObnorelPublic.Common.MySqlDate(Now, True))
                Case HelpersObnorelPublic.SQL2.dbTypes.oledb
                    ' OLE DB needs its date literals wrapped in # signs.
                    output = String.Format("{0}>#{1}#", fieldName, HelpersObnorelPublic.Common.OleDbDate(Now, True))
                Case HelpersObnorelPublic.SQL2.dbTypes.sqlite
                    ' For SQLite, whatever SQLiteDate returns is inserted bare, with no quotes
                    ' added here.
                    output = String.Format("{0}>{1}", fieldName, HelpersObnorelPublic.Common.SQLiteDate(Now))
            End Select

            Return output
        End Function
    End Class

    ''' <summary>
    ''' Shared field initializers run once, the first time the class is used. Each name is fetched
    ''' from GetTableName then and reused for the life of the process, so a later change to what
    ''' GetTableName returns is not picked up here.
    ''' </summary>
    Private Class dbTables
        Friend Shared [Agents] As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_agents)
        Friend Shared [Schemes] As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_schemes)
        Friend Shared [Files] As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_files)
        Friend Shared [Groups] As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_groups)
        Friend Shared [Accounts] As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_accounts)
        Friend Shared [Params] As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_params)
        Friend Shared [PollReload] As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_reload)
        Friend Shared [PollMessages] As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_messages)
        Friend Shared [MessageEditor] As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_message_editor)

        ''' <summary>
        ''' These five names serve only the license-code Sync methods below.
        ''' </summary>
        Friend Shared [LicenseCodes] As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes)
        Friend Shared [LicenseCodesParams] As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_params)
        Friend Shared [LicenseCodesPhoneIDs] As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids)
        Friend Shared [LicenseCodesLogs] As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_logs)
        Friend Shared [LicenseCodesPhoneIDsDeletes] As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids_deletes)
    End Class

    Public Class GlobalQueries
        ''' <summary>
        ''' Empty filter and no ORDER BY, so "first" means whichever agents row the database hands
        ''' back first for the GUID column, cast to String.
        ''' </summary>
        Public Shared Function GetFirstAgentGUID() As String
            Return HelpersObnorelPublic.SQL2.SELECT_SCALAR_FROM_TABLE(dbTables.Agents, "GUID", "", GetType(String))
        End Function

        ''' <summary>
        ''' Builds a DataSet of six tables describing what polling clients should see. It reads
        ''' active, non-deleted schemes, then groups of those schemes, then accounts of those
        ''' groups. It also reads reloads and messages for those schemes whose date limit is still
        ''' in the future, then the message-editor rows those messages point to.
        ''' </summary>
        Public Shared Function GetPollData() As DataSet
            Dim output As New DataSet("PollData")

            'SCHEMES
            Dim fieldList As String = "GUID, pollIndex, priorPoll, pollTimer, maxLicences, ValidUntil"
            ' Only active, non-deleted schemes seed the chain. Groups of an inactive scheme are
            ' therefore left out even when the groups themselves are active.
            Dim filter As String = "active=1 AND Deleted=0"
            Dim dtSchemes As DataTable = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(dbTables.Schemes, fieldList, "", , filter, 0)

            'STRING ARRAY PER IN
            Dim schemeGUIDs As New ArrayList
            For Each dtRowSchemes As DataRow In dtSchemes.Rows
                schemeGUIDs.Add(dtRowSchemes.Item("GUID"))
            Next
            ' An empty IN () list is invalid SQL. With no schemes, one empty-string entry keeps
            ' the group, reload and message queries valid.
            If schemeGUIDs.Count = 0 Then schemeGUIDs.Add("")
            ' The quoted GUID list built here is reused by the group, reload and message filters,
            ' so all three see the same scheme set.
            Dim schemeMemberGUIDs As String = HelpersObnorelPublic.Common.ArrayToString(schemeGUIDs, ",", "'", "'")

            'GROUPS
            Dim fieldListGroups As String = "GUID, SchemeGUID, pollIndex, priorPoll"
            Dim filterGroups As String = String.Format("active=1 AND Deleted=0 AND SchemeGUID IN ({0})", schemeMemberGUIDs)
            Dim dtGroups As DataTable = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(dbTables.Groups, fieldListGroups, "", , filterGroups, 0)

            'STRING ARRAY PER IN
            Dim groupGUIDs As New ArrayList
            For Each dtRowGroups As DataRow In dtGroups.Rows
                groupGUIDs.Add(dtRowGroups.Item("GUID"))
            Next
            ' Same guard as for schemes: with no groups, the account query still gets a
            ' syntactically valid IN list.
            If groupGUIDs.Count = 0 Then groupGUIDs.Add("")
            Dim groupMemberGUIDs As String = HelpersObnorelPublic.Common.ArrayToString(groupGUIDs, ",", "'", "'")

            'ACCOUNTS
            Dim fieldListAccounts As String = "GUID, SchemeGUID, GroupGUID, pollIndex"
            ' Accounts are filtered by group membership only. An account is included when its
            ' group survived the scheme filter, not by checking its own SchemeGUID.
            Dim filterAccounts As String = String.Format("active=1 AND Deleted=0 AND GroupGUID IN ({0})", groupMemberGUIDs)
            Dim dtAccounts As DataTable = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(dbTables.Accounts, fieldListAccounts, "", , filterAccounts, 0)

            'RELOADS
            Dim fieldListReloads As String = "GUID, SchemeGUID, AccountGUID, PollActionID, PollDateLimit"
            ' Reloads are limited by scheme only and need a non-empty PollActionID. The date
            ' condition keeps only rows whose PollDateLimit is still after the current time.
            Dim filterReloads As String = String.Format("SchemeGUID IN ({0}) AND PollActionID>'' AND {1}", schemeMemberGUIDs, Common.FieldDateLimit("PollDateLimit"))
            Dim dtReloads As DataTable = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(dbTables.PollReload, fieldListReloads, "", , filterReloads, 0)

            'MESSAGES
            Dim fieldListMessages As String = "GUID, MessageEditorGUID, SchemeGUID, GroupGUID, AccountGUID, PollMessageID, MessageDateLimit, CreatedDate"
            ' Messages follow the same pattern. PollMessageID must be non-empty and
            ' MessageDateLimit must lie in the future.
            Dim filterMessage As String = String.Format("SchemeGUID IN ({0}) AND PollMessageID>'' AND {1}", schemeMemberGUIDs, Common.FieldDateLimit("MessageDateLimit"))
            Dim dtMessages As DataTable = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(dbTables.PollMessages, fieldListMessages, "", , filterMessage, 0)

            Dim messageEditorGUIDs As New ArrayList
            For Each dtRowMessages As DataRow In dtMessages.Rows
                ' Several messages can share one editor entry, so this list may hold duplicates.
                ' The IN clause below tolerates that.
                messageEditorGUIDs.Add(dtRowMessages.Item("MessageEditorGUID"))
            Next
            If messageEditorGUIDs.Count = 0 Then messageEditorGUIDs.Add("")

            'MESSAGEEDITOR
            Dim fieldMessageEditor As String = "*"
            ' All columns are selected, so the PollMessageEditor table takes whatever shape the
            ' message-editor table currently has.
            Dim filterMessageEditor As String = String.Format("GUID IN ({0})", HelpersObnorelPublic.Common.ArrayToString(messageEditorGUIDs, ",", "'", "'"))
            Dim dtMessageEditor As DataTable = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(dbTables.MessageEditor, fieldMessageEditor, "", , filterMessageEditor, 0)

            ' Each table is added and then renamed through the last index. Consumers find the
            ' tables by these Poll* names, in this order: schemes, groups, accounts, reloads,
            ' messages, message editor.
            output.Tables.Add(dtSchemes)
            output.Tables(output.Tables.Count - 1).TableName = "PollSchemes"
            output.Tables.Add(dtGroups)
            output.Tables(output.Tables.Count - 1).TableName = "PollGroups"
            output.Tables.Add(dtAccounts)
            output.Tables(output.Tables.Count - 1).TableName = "PollAccounts"
            output.Tables.Add(dtReloads)
            output.Tables(output.Tables.Count - 1).TableName = "PollReloads"
            output.Tables.Add(dtMessages)
            output.Tables(output.Tables.Count - 1).TableName = "PollMessages"
            output.Tables.Add(dtMessageEditor)
            output.Tables(output.Tables.Count - 1).TableName = "PollMessageEditor"

            Return output
        End Function

        ''' <summary>
        ''' Finds brand schemes (IsBrand=1) whose wizard-GUI params mention the \WebApp\ParamSalt
        ''' key. It then reads that key's value from each scheme's cleaned params and returns one
        ''' BrandParamSalt per scheme with a non-empty salt.
        ''' </summary>
        Public Shared Function GetBrandsParamSalts() As List(Of AutoprovLibs.v2.Structures.BrandParamSalt)
            Dim query As New Text.StringBuilder
            Dim output As New List(Of AutoprovLibs.v2.Structures.BrandParamSalt)

            ' This is an implicit join in the FROM list. The WHERE clause on the next line ties
            ' each params row to its scheme, so a scheme with several matching params rows can
            ' appear more than once.
            query.AppendFormat("SELECT SCH.GUID, PAR.params FROM {0} AS SCH, {1} AS PAR", dbTables.Schemes, dbTables.Params)
            query.Append(" WHERE SCH.GUID=PAR.SchemeGUID")
            query.Append(" AND SCH.IsBrand=1")
            query.AppendFormat(" AND PAR.paramsType={0}", CInt(AutoprovConsts.ParamsTypes.NinjaWizard_GUI))
            ' Replace turns each single backslash into four, giving %\\\\WebApp\\\\ParamSalt% in
            ' the SQL. MySQL unescapes backslashes once in the string literal and once more in the
            ' LIKE pattern, so four of them match one literal backslash.
            query.AppendFormat(" AND PAR.params LIKE '%{0}%'", Replace("\WebApp\ParamSalt", "\", "\\\\")) '----------------------------------------------------------------FA CORPPO DOPPIO I '\' DENTRO I '%..%'
            Dim dtBrandsWithSaltParam As DataTable = HelpersObnorelPublic.SQL2.GetDataTable(query)
            For Each row As DataRow In dtBrandsWithSaltParam.Rows
                ' LIKE only narrows the candidates by substring. The actual value is read from the
                ' cleaned params string with the same key and the params separator.
                Dim cleanParams As String = Params.GetCleanParams(row("params"), False)
                Dim paramSalt As String = Params.GetParamValue(cleanParams, "\WebApp\ParamSalt", Params.paramsListDelimiter.ParamsSeparator)
                ' A row whose params matched LIKE but yields an empty salt is skipped, so the
                ' output can hold fewer entries than the query returned.
                If paramSalt > "" Then output.Add(New AutoprovLibs.v2.Structures.BrandParamSalt(CStr(row("GUID")), paramSalt))
            Next

            Return output
        End Function

        ''' <summary>
        ''' Loads the schemes and params tables with the Deleted=0 condition and hands both to
        ''' Profiles.GetAllProfiles, which builds the profile list from them.
        ''' </summary>
        Public Shared Function GetAllProfiles() As List(Of AutoprovLibs.v2.Structures.AutoprovProfile)
            Dim dt_Schemes As DataTable = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(dbTables.Schemes, "Deleted=0", "")
            Dim dt_Params As DataTable = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(dbTables.Params, "Deleted=0", "")

            Return Profiles.GetAllProfiles(dt_Schemes, dt_Params)
        End Function
    End Class

    Public Class DB
        ' Gives the Queries code, where DB names this class, HelpersAutoprov.DB.GetTableName.
        Inherits HelpersAutoprov.DB
        Public Class Files
            ''' <summary>
            ''' Returns the stored files of one scheme. FileBytes is selected only when
            ''' withFilesBytes is True, so the lighter call still returns name, size and date.
            ''' </summary>
            Public Shared Function GetFiles(schemeGUID As String, withFilesBytes As Boolean) As List(Of AutoprovLibs.v2.Structures.DB.File)
                Dim colums As New ArrayList
                colums.Add("GUID")
                colums.Add("SchemeGUID")
                colums.Add("FileName")
                colums.Add("FileSize")
                colums.Add("CreatedDate")
                If withFilesBytes Then colums.Add("FileBytes")
                Dim tableColonne As String = HelpersObnorelPublic.Common.ArrayToString(colums, ",")
                ' Single quotes in schemeGUID are doubled so the value stays inside its literal.
                ' The LENGTH(FileBytes) test applies even when FileBytes is not selected, so files
                ' with empty content are never listed.
                Dim filter As String = String.Format("SchemeGUID='{0}' AND LENGTH(FileName)>0 AND LENGTH(FileBytes)>0", Replace(schemeGUID, "'", "''"))

                Dim dtFiles As DataTable = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(dbTables.Files, tableColonne, "", , filter, 0)
                ' The table is mapped to File structures by column. Without withFilesBytes the
                ' FileBytes column is absent from the table being mapped.
                Return HelpersObnorelPublic.Data.DataTableToList(Of AutoprovLibs.v2.Structures.DB.File)(dtFiles)
            End Function
        End Class
    End Class

    Partial Public Class Sync
        ''' <summary>
        ''' Returns license-code rows whose RoboTimeStamp is strictly later than timeStamp. For
        ''' example, passing the stamp of the last synced row excludes that row and returns only
        ''' newer ones. The four getters below use the same filter on their own tables.
        ''' </summary>
        Public Shared Function GetLicenseCodes(timeStamp As Date) As List(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes)
            ' The timestamp is always formatted with MySqlDate and quoted, whatever database type
            ' SQL2 reports, unlike FieldDateLimit, which switches on the type.
            Dim filter As String = String.Format("RoboTimeStamp>'{0}'", HelpersObnorelPublic.Common.MySqlDate(timeStamp, True))
            Dim dtResult As DataTable = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(dbTables.LicenseCodes, filter, "")
            Return HelpersObnorelPublic.Data.DataTableToList(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes)(dtResult)
        End Function

        Public Shared Function GetLicenseCodesParams(timeStamp As Date) As List(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes_params)
            Dim filter As String = String.Format("RoboTimeStamp>'{0}'", HelpersObnorelPublic.Common.MySqlDate(timeStamp, True))
            Dim dtResult As DataTable = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(dbTables.LicenseCodesParams, filter, "")
            Return HelpersObnorelPublic.Data.DataTableToList(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes_params)(dtResult)
        End Function

        Public Shared Function GetLicenseCodesPhoneIDs(timeStamp As Date) As List(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes_phoneids)
            Dim filter As String = String.Format("RoboTimeStamp>'{0}'", HelpersObnorelPublic.Common.MySqlDate(timeStamp, True))
            Dim dtResult As DataTable = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(dbTables.LicenseCodesPhoneIDs, filter, "")
            Return HelpersObnorelPublic.Data.DataTableToList(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes_phoneids)(dtResult)
        End Function

        Public Shared Function GetLicenseCodesLogs(timeStamp As Date) As List(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes_logs)
            Dim filter As String = String.Format("RoboTimeStamp>'{0}'", HelpersObnorelPublic.Common.MySqlDate(timeStamp, True))
            Dim dtResult As DataTable = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(dbTables.LicenseCodesLogs, filter, "")
            Return HelpersObnorelPublic.Data.DataTableToList(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes_logs)(dtResult)
        End Function

        Public Shared Function GetLicenseCodesPhoneIDsDeletes(timeStamp As Date) As List(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes_phoneids_deletes)
            Dim filter As String = String.Format("RoboTimeStamp>'{0}'", HelpersObnorelPublic.Common.MySqlDate(timeStamp, True))
            Dim dtResult As DataTable = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(dbTables.LicenseCodesPhoneIDsDeletes, filter, "")
            Return HelpersObnorelPublic.Data.DataTableToList(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes_phoneids_deletes)(dtResult)
        End Function

        ''' <summary>
        ''' Writes each license code through SaveCounted, keyed by its GUID, and passes the error
        ''' and update counters by reference so they accumulate across the whole list. The return
        ''' value is True whatever the counters end at.
        ''' </summary>
        Public Shared Function SaveLicenseCodes(licensingUseInternRequest As Boolean, licenseCodes As List(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes), ByRef cntErrors As Integer, ByRef cntInserts As Integer, ByRef cntUpdates As Integer) As Boolean
            For Each licenseCode As AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes In licenseCodes
                Dim fieldValues As New List(Of HelpersObnorelPublic.SQL2.FieldValue)

                ' The four customer, shop, invoice and article GUID columns are written only when
                ' licensingUseInternRequest is True. Otherwise those columns are not in the field
                ' list at all.
                If licensingUseInternRequest Then
                    fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("CustomerGUID", licenseCode.CustomerGUID))
                    fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("ShopCustomerGUID", licenseCode.ShopCustomerGUID))
                    fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("ShopInvoiceGUID", licenseCode.ShopInvoiceGUID))
                    fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("ShopArticleGUID", licenseCode.ShopArticleGUID))
                End If
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("CustomerNumber", licenseCode.CustomerNumber))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("InvoiceNumber", licenseCode.InvoiceNumber))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("SchemeGUID", licenseCode.SchemeGUID))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("BrandID", licenseCode.BrandID))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("RequestedOn", licenseCode.RequestedOn))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("LicenseKey", licenseCode.LicenseKey))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("LicenseCounter", licenseCode.LicenseCounter))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("Factor", licenseCode.Factor))
                ' The Boolean flags are stored as 1 or 0 integers, matching the integer flag
                ' columns used elsewhere in these tables.
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("IsActive", IIf(licenseCode.IsActive, 1, 0)))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("IsTestKey", IIf(licenseCode.IsTestKey, 1, 0)))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("LicenseDate", licenseCode.LicenseDate))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("ValidUntil", licenseCode.ValidUntil))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("Firstname", licenseCode.Firstname))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("Lastname", licenseCode.Lastname))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("Company", licenseCode.Company))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("CustomerNumber2", licenseCode.CustomerNumber2))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("CreatedDate", licenseCode.CreatedDate))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("ChangedDate", licenseCode.ChangedDate))
                ' RoboTimeStamp is copied from the incoming row, not set to now. That keeps the
                ' source's stamp, which the timestamp getters above filter on.
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("RoboTimeStamp", licenseCode.RoboTimeStamp))
                SaveCounted(dbTables.LicenseCodes, fieldValues, licenseCode.GUID, cntErrors, cntUpdates)
            Next

            Return True
        End Function

        ''' <summary>
        ''' Same loop as SaveLicenseCodes for the params table: each row is saved under its GUID
        ''' with its license-code link, params text and both dates. The method returns True
        ''' unconditionally.
        ''' </summary>
        Public Shared Function SaveLicenseCodesParams(licenseCodeParams As List(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes_params), ByRef cntErrors As Integer, ByRef cntInserts As Integer, ByRef cntUpdates As Integer) As Boolean
            For Each licenseCodeParam As AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes_params In licenseCodeParams
                Dim fieldValues As New List(Of HelpersObnorelPublic.SQL2.FieldValue)

                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("LicenseCodeGUID", licenseCodeParam.LicenseCodeGUID))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("Params", licenseCodeParam.Params))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("CreatedDate", licenseCodeParam.CreatedDate))
                fieldValues.Add(New HelpersObnorelPublic.SQL2.FieldValue("RoboTimeStamp", licenseCodeParam.RoboTimeStamp))
                SaveCounted(dbTables.LicenseCodesParams, fieldValues, licenseCodeParam.GUID, cntErrors, cntUpdates)
            Next

            Return True
        End Function
    End Class
End Class
