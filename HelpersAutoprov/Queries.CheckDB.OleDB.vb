' Declares, one table at a time, the column layout that the enclosing OleDB class expects for each
' of its tables, and passes each layout to HelpersObnorelPublic.SQL2.CheckDBTable. Every private
' shared sub follows the same path. It creates a fresh ArrayList and appends TableField
' descriptors, each holding a column name, a FieldType, a default-value string and a flag. It then
' resolves the table name through DB.GetTableName with an AutoprovConsts.dbTables member and hands
' the name and the list to CheckDBTable. The flag is True only for the first field of each table,
' which is GUID in every table except poll_requests, where it is LICID. The subs share no state
' and none calls another, so they can run in any order without affecting each other's lists.
Partial Public Class Queries

	Partial Public Class CheckDB

		Partial Private Class OleDB
            Inherits HelpersObnorelPublic.SQL2.OleDB.CheckDB

			''' <summary>
			''' Describes the credentials table, whose rows point at an account through AccountGUID.
			''' CredentialsIndex is the only column in this sub given a non-empty default string,
			''' "0".
			''' </summary>
			Private Shared Sub account_credentials()
				' A new ArrayList is built on every call, so calling the sub repeatedly never
				' carries fields over from an earlier call.
				Dim fields As New ArrayList()
                ' GUID is the one field here whose last argument is True; every later field in
                ' this sub passes False.
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("GUID", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtGUID, "", True))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("AccountGUID", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtGUID, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("CredentialsIndex", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtInt, "0", False))

                ' These four dtShortStr columns match, by name and type, the reqDisplayName,
                ' reqUsername, reqAuthUsername and reqPassword columns declared in logs, so a type
                ' change here should be mirrored there.
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("DisplayName", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtShortStr, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("Username", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtShortStr, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("AuthUsername", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtShortStr, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("Password", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtShortStr, "", False))

                ' RoboTimeStamp is added after all other columns in each of the nine subs that
                ' declare it.
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("RoboTimeStamp", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtDateTime, "", False))

				' The table name is whatever DB.GetTableName returns for this enum member, not a
				' literal. CheckDBTable receives the fields in exactly the order they were
				' appended above.
				HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_account_credentials), fields)
			End Sub

			''' <summary>
			''' Describes the backup record table: GUID, four dtInt counters (DataLength, CntTables,
			''' CntRows, CntErrors) and CreatedDate. The counters pass "" as their default string,
			''' not "0" as CredentialsIndex does.
			''' </summary>
			Private Shared Sub autobackup()
				Dim fields As New ArrayList()
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("GUID", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtGUID, "", True))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("DataLength", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtInt, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("CntTables", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtInt, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("CntRows", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtInt, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("CntErrors", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtInt, "", False))
                ' The default here is not a literal but the string that OleDbDate builds from
                ' Date.MinValue with its second argument True. files, logs and poll_requests'
                ' PollDate use the same call, whereas contacts and contact_groups pass "" for
                ' CreatedDate.
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("CreatedDate", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtDateTime, HelpersObnorelPublic.Common.OleDbDate(Date.MinValue, True), False))
				HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_autobackup), fields)
			End Sub

            ''' <summary>
            ''' Describes contact groups, each carrying a SchemeGUID. The contacts table has a
            ''' GroupGUID column of the same dtGUID type as this table's GUID.
            ''' </summary>
            Private Shared Sub contact_groups()
                Dim fields As New ArrayList()
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("GUID", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtGUID, "", True))
                ' ExternGUID uses dtLongGUID, not the dtGUID of GUID and SchemeGUID. contacts
                ' declares ExternGUID identically, so the two lines stay consistent only if both
                ' change together.
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("ExternGUID", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtLongGUID, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("SchemeGUID", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtGUID, "", False))

                ' Persistent, ReadOnly and Expanded are dtBool with a "" default, unlike the
                ' boolean columns of forms, groups, logs, messages, params and message_editor,
                ' which pass "0".
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("Persistent", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtBool, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("ReadOnly", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtBool, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("Expanded", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtBool, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("Designation", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtShortStr, "", False))
                ' The default is "" here, whereas autobackup, files and logs compute CreatedDate's
                ' default with OleDbDate.
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("CreatedDate", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtDateTime, "", False))

                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("RoboTimeStamp", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtDateTime, "", False))

                HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_contact_groups), fields)
            End Sub

            ''' <summary>
            ''' Describes contacts, the widest table in this class at 27 columns. It repeats
            ''' contact_groups' ExternGUID, SchemeGUID, Persistent and ReadOnly declarations and
            ''' adds GroupGUID.
            ''' </summary>
            Private Shared Sub contacts()
                Dim fields As New ArrayList()
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("GUID", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtGUID, "", True))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("ExternGUID", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtLongGUID, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("SchemeGUID", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtGUID, "", False))
                ' GroupGUID is dtGUID, the same FieldType as the GUID column that contact_groups
                ' flags with True.
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("GroupGUID", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtGUID, "", False))

                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("Persistent", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtBool, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("ReadOnly", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtBool, "", False))

                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("Firstname", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtShortStr, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("Lastname", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtShortStr, "", False))
                ' Company, Email, WebSite and Remark are the dtMemo columns of this table; every
                ' other text column is dtShortStr. Moving a column between the two means changing
                ' only the FieldType passed on its line.
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("Company", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtMemo, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("Position", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtShortStr, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("Email", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtMemo, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("WebSite", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtMemo, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("Street", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtShortStr, "", False))
                ' Zip is declared with dtLongInt, a numeric type, while the neighbouring Street,
                ' City and Country columns are dtShortStr.
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("Zip", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtLongInt, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("City", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtShortStr, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("Country", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtShortStr, "", False))
                ' SDI is dtMediumInt, the only medium-sized integer in this table; message_editor
                ' is the other table using that type.
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("SDI", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtMediumInt, "", False))
                ' Phone numbers are four fixed dtShortStr columns, so supporting another number
                ' means adding another TableField line here.
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("Phone1", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtShortStr, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("Phone2", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtShortStr, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("Phone3", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtShortStr, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("Phone4", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtShortStr, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("Entity", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtShortStr, "", False))
                ' AccountSlot is dtInt with a "" default, like the autobackup counters, rather
                ' than the "0" used for numeric columns in forms or groups.
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("AccountSlot", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtInt, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("IsPresenceRelevant", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtBool, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("Remark", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtMemo, "", False))

                ' CreatedDate and RoboTimeStamp are both dtDateTime with "" defaults and close the
                ' list, matching the tail of contact_groups.
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("CreatedDate", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtDateTime, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("RoboTimeStamp", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtDateTime, "", False))

                HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_contacts), fields)
            End Sub

            ''' <summary>
            ''' Describes stored files, tied to a scheme by SchemeGUID. FileBytes is the only
            ''' dtLongBin column and FileSize the only dtBigInt column in any table declared here.
            ''' </summary>
            Private Shared Sub files()
                Dim fields As New ArrayList()
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("GUID", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtGUID, "", True))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("SchemeGUID", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtGUID, "", False))

                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("FileName", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtShortStr, "", False))
                ' FileSize defaults to "0" even though FileBytes has a "" default, so the two are
                ' declared independently.
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("FileSize", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtBigInt, "0", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("FileBytes", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtLongBin, "", False))

                ' CreatedDate again takes its default from OleDbDate(Date.MinValue, True), as in
                ' autobackup and logs.
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("CreatedDate", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtDateTime, HelpersObnorelPublic.Common.OleDbDate(Date.MinValue, True), False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("RoboTimeStamp", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtDateTime, "", False))

                HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_files), fields)
            End Sub

            ''' <summary>
            ''' Describes forms, with column names in lower camel case except Deleted and
            ''' RoboTimeStamp. The strings go to CheckDBTable exactly as written.
            ''' </summary>
            Private Shared Sub forms()
                Dim fields As New ArrayList()
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("GUID", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtGUID, "", True))
                ' Boolean defaults are given as the string "0", a number in text form, and the
                ' same convention holds for every non-"" boolean default in this class.
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("isActive", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtBool, "0", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("formType", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtInt, "0", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("description", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtShortStr, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("content", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtMemo, "", False))
                ' width, height and positioning are dtInt with "0" defaults. message_editor's
                ' Width, Height and Position use dtMediumInt, and its sizes default to "300" and
                ' "200", so the two tables do not share a field layout.
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("width", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtInt, "0", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("height", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtInt, "0", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("positioning", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtInt, "0", False))

                ' Deleted is a dtBool flag defaulting to "0"; forms, groups, logs, messages and
                ' params each declare it the same way.
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("Deleted", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtBool, "0", False))

                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("RoboTimeStamp", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtDateTime, "", False))
                HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_forms), fields)
            End Sub

            ''' <summary>
            ''' Describes groups, each linked to a scheme by SchemeGUID. priorPoll (dtBool) and
            ''' pollIndex (dtInt) both default to "0".
            ''' </summary>
            Private Shared Sub groups()
                Dim fields As New ArrayList()
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("GUID", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtGUID, "", True))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("SchemeGUID", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtGUID, "", False))

                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("active", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtBool, "0", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("description", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtShortStr, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("priorPoll", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtBool, "0", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("pollIndex", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtInt, "0", False))
                ' This dtMemo column is named params, the same word as the params sub and its
                ' table; only the column name is shared.
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("params", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtMemo, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("Deleted", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtBool, "0", False))

                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("RoboTimeStamp", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtDateTime, "", False))
                HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_groups), fields)
            End Sub

			''' <summary>
			''' Describes logs in 21 columns. After the flagged GUID come nine more dtGUID columns
			''' (schemeGUID through LocalIP), then six req-prefixed dtShortStr columns, then
			''' errorIndex, responseParams, CreatedDate, Deleted and RoboTimeStamp.
			''' </summary>
			Private Shared Sub logs()
				Dim fields As New ArrayList()
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("GUID", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtGUID, "", True))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("schemeGUID", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtGUID, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("accountGUID", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtGUID, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("reqID", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtGUID, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("reqLIC", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtGUID, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("reqLCID", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtGUID, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("LicenseKey", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtGUID, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("VersionID", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtGUID, "", False))

                ' windowsUser and LocalIP are declared with dtGUID, the same FieldType as the
                ' identifier columns above them.
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("windowsUser", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtGUID, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("LocalIP", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtGUID, "", False))

                ' These six columns share the dtShortStr type; the first four line up with the
                ' account_credentials columns of the same name without the req prefix.
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("reqDisplayName", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtShortStr, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("reqUsername", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtShortStr, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("reqAuthUsername", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtShortStr, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("reqPassword", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtShortStr, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("reqIntUsername", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtShortStr, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("reqIntPassword", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtShortStr, "", False))

                ' errorIndex defaults to "0" while responseParams, a dtMemo column, passes "".
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("errorIndex", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtInt, "0", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("responseParams", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtMemo, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("CreatedDate", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtDateTime, HelpersObnorelPublic.Common.OleDbDate(Date.MinValue, True), False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("Deleted", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtBool, "0", False))

                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("RoboTimeStamp", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtDateTime, "", False))
				HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_logs), fields)
			End Sub

			''' <summary>
			''' Describes the message window settings table. Like poll_requests and autobackup, it
			''' has no RoboTimeStamp column, and it has no Deleted column.
			''' </summary>
			Private Shared Sub message_editor()
				' The field list follows the same build-then-check path as the other subs, but
				' ends after TopMost with no trailing timestamp column.
				Dim fields As New ArrayList()
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("GUID", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtGUID, "", True))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("Message", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtMemo, "", False))
                ' Width and Height carry the only non-zero numeric defaults in this class, "300"
                ' and "200". They are passed as strings even though the type is dtMediumInt.
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("Width", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtMediumInt, "300", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("Height", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtMediumInt, "200", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("Modal", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtBool, "0", False))
                ' FadeInMS, like Width, Height and Position, is dtMediumInt, and its default
                ' string is "0".
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("FadeInMS", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtMediumInt, "0", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("FormBorder", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtBool, "0", False))
                ' Position here is dtMediumInt, while contacts declares a Position column as
                ' dtShortStr; the same name has different types in the two tables.
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("Position", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtMediumInt, "0", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("TopMost", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtBool, "0", False))
                HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_message_editor), fields)
			End Sub

			''' <summary>
			''' Describes message entries keyed by GUID. messageType, dtInt with "0", is declared
			''' exactly as in params.
			''' </summary>
			Private Shared Sub messages()
				Dim fields As New ArrayList()
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("GUID", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtGUID, "", True))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("active", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtBool, "0", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("messageType", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtInt, "0", False))
                ' LCID is dtLongInt with a "" default here and in params (as lcid), while
                ' poll_requests declares LCID as dtInt with "0".
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("LCID", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtLongInt, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("messageId", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtInt, "0", False))
                ' messageXML is dtMemo, the same type used for the other long text columns such as
                ' params and responseParams.
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("messageXML", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtMemo, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("Deleted", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtBool, "0", False))

                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("RoboTimeStamp", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtDateTime, "", False))
                HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_messages), fields)
			End Sub

			''' <summary>
			''' Describes parameter sets per scheme. The list is built the same way as in groups,
			''' with active, Deleted and RoboTimeStamp declared identically.
			''' </summary>
			Private Shared Sub params()
				Dim fields As New ArrayList()

                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("GUID", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtGUID, "", True))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("SchemeGUID", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtGUID, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("active", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtBool, "0", False))
                ' paramsType is declared dtBool with "0", so CheckDBTable receives it as a boolean
                ' column despite its name.
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("paramsType", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtBool, "0", False))

                ' The name is lowercase lcid here but LCID in messages and poll_requests; each
                ' string is passed exactly as written.
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("lcid", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtLongInt, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("messageType", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtInt, "0", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("params", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtMemo, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("Deleted", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtBool, "0", False))

                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("RoboTimeStamp", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtDateTime, "", False))
                HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_params), fields)
            End Sub

            ''' <summary>
            ''' Describes poll requests, the only table not led by GUID. Its flagged first field is
            ''' LICID, a dtShortStr, and it also has no Deleted column.
            ''' </summary>
            Private Shared Sub poll_requests()
                Dim fields As New ArrayList()
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("LICID", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtShortStr, "", True))
                ' LCID here is dtInt with "0", unlike the dtLongInt LCID in messages, so the two
                ' columns are not declared interchangeably.
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("LCID", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtInt, "0", False))

                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("SchemeGUID", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtGUID, "", False))
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("AccountGUID", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtGUID, "", False))
                ' PollDate takes its default from OleDbDate(Date.MinValue, True), the same call
                ' used for CreatedDate in autobackup, files and logs.
                fields.Add(New HelpersObnorelPublic.SQL2.OleDB.CheckDB.TableField("PollDate", HelpersObnorelPublic.SQL2.OleDB.CheckDB.FieldType.dtDateTime, HelpersObnorelPublic.Common.OleDbDate(Date.MinValue, True), False))

                ' As in every sub, the name resolved for this enum member and the five-field list
                ' are handed to CheckDBTable together.
                HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_requests), fields)
            End Sub
        End Class


	End Class

End Class
