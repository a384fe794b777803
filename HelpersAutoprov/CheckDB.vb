' Declares the expected column layout of ten MySQL tables, with one private shared method per
' table, and hands each layout to the shared CheckDBTable helper. Each method builds a local
' ArrayList of TableField entries, resolves the physical table name by passing a dbTables value to
' GetTableName, and then calls CheckDBTable with the name and the list. The methods share no
' state, and none of them depends on another, so they can run in any order. Only the logs method
' does extra work: it issues two ALTER TABLE statements, ignoring any failure, and these always
' run before its table check.
Imports HelpersAutoprov.DB
Imports HelpersObnorelPublic.OS
Imports HelpersObnorelPublic
Imports HelpersObnorelPublic.SQL2

Partial Public Class Queries
    Partial Public Class CheckDB
        Partial Private Class MySQL
            Inherits HelpersObnorelPublic.SQL2.MySQL.CheckDB

            ''' <summary>
            ''' Builds the contacts layout of 28 fields, from GUID to RoboTimeStamp, and checks it
            ''' against the ninja_contacts table.
            ''' </summary>
            Private Shared Sub contacts()
                ' The list is rebuilt on every call and passed straight to the helper, so no field
                ' definitions persist between calls.
                Dim fields As New ArrayList()

                ' In every list here, the third argument names the field listed just before it,
                ' and it is empty only for the first field. The sixth argument is True only on
                ' that first field. A new field should follow the same chain: give it its
                ' predecessor's name, and repoint the next field's third argument at the new
                ' field.
                fields.Add(New TableField("GUID", FieldType.c255, "", False, "", True, False))
                fields.Add(New TableField("ExternGUID", FieldType.c40, "GUID", False, "", False, False))
                fields.Add(New TableField("SchemeGUID", FieldType.c255, "ExternGUID", False, "", False, False))
                fields.Add(New TableField("GroupGUID", FieldType.c255, "SchemeGUID", False, "", False, False))
                fields.Add(New TableField("Persistent", FieldType.b, "GroupGUID", False, "", False, False))
                fields.Add(New TableField("ReadOnly", FieldType.b, "Persistent", False, "", False, False))
                fields.Add(New TableField("Firstname", FieldType.c100, "ReadOnly", False, "", False, False))
                fields.Add(New TableField("Lastname", FieldType.c100, "Firstname", False, "", False, False))
                fields.Add(New TableField("Company", FieldType.c4000, "Lastname", False, "", False, False))
                fields.Add(New TableField("Position", FieldType.c100, "Company", False, "", False, False))
                fields.Add(New TableField("Email", FieldType.c4000, "Position", False, "", False, False))
                fields.Add(New TableField("WebSite", FieldType.c4000, "Email", False, "", False, False))
                fields.Add(New TableField("Street", FieldType.c100, "WebSite", False, "", False, False))
                ' Zip uses FieldType.i, unlike the address text fields around it, so whatever that
                ' type admits is what this column holds.
                fields.Add(New TableField("Zip", FieldType.i, "Street", False, "", False, False))
                fields.Add(New TableField("City", FieldType.c100, "Zip", False, "", False, False))
                fields.Add(New TableField("Country", FieldType.c100, "City", False, "", False, False))
                fields.Add(New TableField("SDI", FieldType.c5, "Country", False, "", False, False))
                fields.Add(New TableField("Phone1", FieldType.c100, "SDI", False, "", False, False))
                fields.Add(New TableField("Phone2", FieldType.c100, "Phone1", False, "", False, False))
                fields.Add(New TableField("Phone3", FieldType.c100, "Phone2", False, "", False, False))
                fields.Add(New TableField("Phone4", FieldType.c100, "Phone3", False, "", False, False))
                fields.Add(New TableField("Entity", FieldType.c100, "Phone4", False, "", False, False))
                fields.Add(New TableField("AccountSlot", FieldType.c5, "Entity", False, "", False, False))
                fields.Add(New TableField("IsPresenceRelevant", FieldType.b, "AccountSlot", False, "", False, False))
                fields.Add(New TableField("Remark", FieldType.c4000, "IsPresenceRelevant", False, "", False, False))
                fields.Add(New TableField("CreatedDate", FieldType.dt, "Remark", False, "", False, False))
                ' The fourth argument is True only on the RoboTimeStamp entries of type ts, across
                ' all ten lists, and every such entry is the last field of its list.
                fields.Add(New TableField("RoboTimeStamp", FieldType.ts, "CreatedDate", True, "", False, False))

                ' The table name is resolved at check time from the dbTables value, so the literal
                ' name appears nowhere in this method.
                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_contacts), fields)
            End Sub

            ''' <summary>
            ''' Describes the stored-file table: a key, the scheme it belongs to, a name, a size,
            ''' the content and a creation date.
            ''' </summary>
            Private Shared Sub files()
                Dim fields As New ArrayList()

                fields.Add(New TableField("GUID", FieldType.c255, "", False, "", True, False))
                fields.Add(New TableField("SchemeGUID", FieldType.c255, "GUID", False, "", False, False))
                fields.Add(New TableField("FileName", FieldType.c100, "SchemeGUID", False, "", False, False))
                fields.Add(New TableField("FileSize", FieldType.c20, "FileName", False, "", False, False))
                ' FileSize is declared as c20 text, while the content itself sits in FileBytes
                ' with type iml; the two are separate columns with no link enforced here.
                fields.Add(New TableField("FileBytes", FieldType.iml, "FileSize", False, "", False, False))
                fields.Add(New TableField("CreatedDate", FieldType.dt, "FileBytes", False, "", False, False))
                fields.Add(New TableField("RoboTimeStamp", FieldType.ts, "CreatedDate", True, "", False, False))

                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_files), fields)
            End Sub

            ''' <summary>
            ''' Describes the forms table, whose chain runs from GUID through the layout fields to a
            ''' Deleted flag and RoboTimeStamp.
            ''' </summary>
            Private Shared Sub forms()
                Dim fields As new ArrayList

                fields.Add(New TableField("GUID", FieldType.c255, "", False, "", True, False))
                fields.Add(New TableField("isActive", FieldType.b, "GUID", False, "", False, False))
                fields.Add(New TableField("formType", FieldType.c5, "isActive", False, "", False, False))
                fields.Add(New TableField("description", FieldType.c100, "formType", False, "", False, False))
                fields.Add(New TableField("content", FieldType.c4000, "description", False, "", False, False))
                ' Width and height both use FieldType.l, the same type message_editor uses for its
                ' Width and Height.
                fields.Add(New TableField("width", FieldType.l, "content", False, "", False, False))
                fields.Add(New TableField("height", FieldType.l, "width", False, "", False, False))

                fields.Add(New TableField("positioning", FieldType.c5, "height", False, "", False, False))
                fields.Add(New TableField("Deleted", FieldType.b, "positioning", False, "", False, False))
                fields.Add(New TableField("RoboTimeStamp", FieldType.ts, "Deleted", True, "", False, False))

                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_forms), fields)
            End Sub

            ''' <summary>
            ''' The groups layout also ends with Deleted then RoboTimeStamp, the tail shared with
            ''' forms, logs, messages and params.
            ''' </summary>
            Private Shared Sub groups()
                Dim fields As new ArrayList

                fields.Add(New TableField("GUID", FieldType.c255, "", False, "", True, False))
                fields.Add(New TableField("SchemeGUID", FieldType.c255, "GUID", False, "", False, False))
                fields.Add(New TableField("active", FieldType.b, "SchemeGUID", False, "", False, False))

                fields.Add(New TableField("description", FieldType.c100, "active", False, "", False, False))

                ' priorPoll is a b flag, followed by pollIndex stored as c5 text rather than a
                ' numeric type.
                fields.Add(New TableField("priorPoll", FieldType.b, "description", False, "", False, False))
                fields.Add(New TableField("pollIndex", FieldType.c5, "priorPoll", False, "", False, False))
                fields.Add(New TableField("params", FieldType.c4000, "pollIndex", False, "", False, False))

                fields.Add(New TableField("Deleted", FieldType.b, "params", False, "", False, False))
                fields.Add(New TableField("RoboTimeStamp", FieldType.ts, "Deleted", True, "", False, False))

                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_groups), fields)
            End Sub

            ''' <summary>
            ''' The table name is resolved once into tblName, because the same string feeds both
            ''' ALTER statements and the final check.
            ''' </summary>
            Private Shared Sub logs()
                Dim tblName As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_logs)

                Dim fields As New ArrayList()

                ' The logs list has 22 fields, the widest set of request and response columns of
                ' any table here.
                fields.Add(New TableField("GUID", FieldType.c255, "", False, "", True, False))
                fields.Add(New TableField("schemeGUID", FieldType.c255, "GUID", False, "", False, False))
                ' accountGUID names "SchemeGUID" as its predecessor, while the field just above is
                ' spelled "schemeGUID". Any change to either name must keep that chain string in
                ' step with what CheckDBTable matches on.
                fields.Add(New TableField("accountGUID", FieldType.c255, "SchemeGUID", False, "", False, False))
                fields.Add(New TableField("reqID", FieldType.c255, "accountGUID", False, "", False, False))
                fields.Add(New TableField("reqLIC", FieldType.c100, "reqID", False, "", False, False))
                fields.Add(New TableField("reqLCID", FieldType.c255, "reqLIC", False, "", False, False))
                fields.Add(New TableField("LicenseKey", FieldType.c255, "reqLCID", False, "", False, False))
                fields.Add(New TableField("VersionID", FieldType.c255, "LicenseKey", False, "", False, False))
                fields.Add(New TableField("WindowsUser", FieldType.c100, "VersionID", False, "", False, False))
                fields.Add(New TableField("LocalIP", FieldType.c255, "WindowsUser", False, "", False, False))
                fields.Add(New TableField("reqDisplayName", FieldType.c100, "LocalIP", False, "", False, False))
                fields.Add(New TableField("reqUsername", FieldType.c100, "reqDisplayName", False, "", False, False))
                fields.Add(New TableField("reqAuthUsername", FieldType.c100, "reqUsername", False, "", False, False))
                fields.Add(New TableField("reqPassword", FieldType.c100, "reqAuthUsername", False, "", False, False))
                fields.Add(New TableField("reqIntUsername", FieldType.c100, "reqPassword", False, "", False, False))
                fields.Add(New TableField("reqIntPassword", FieldType.c100, "reqIntUsername", False, "", False, False))
                fields.Add(New TableField("errorIndex", FieldType.c5, "reqIntPassword", False, "", False, False))
                fields.Add(New TableField("responseParams", FieldType.c4000, "errorIndex", False, "", False, False))
                fields.Add(New TableField("CreatedDate", FieldType.dt, "responseParams", False, "", False, False))
                fields.Add(New TableField("Deleted", FieldType.b, "CreatedDate", False, "", False, False))
                fields.Add(New TableField("RoboTimeStamp", FieldType.ts, "Deleted", True, "", False, False))

                '//HACK: 2015.08.26.: --------------------------------------------------------------------------------
                Try
                    ' For reqLIC this produces "ALTER TABLE <tblName> MODIFY reqLIC VARCHAR(255)
                    ' NOT NULL DEFAULT '';". The statement changes the column's type and default
                    ' before CheckDBTable runs. Any exception is swallowed, so a missing table or
                    ' column does not stop the method.
                    Dim strQuery As String = String.Format("ALTER TABLE {0} MODIFY {1} {2} NOT NULL DEFAULT '';", tblName, "reqLIC", "VARCHAR(255)")
                    HelpersObnorelPublic.SQL2.ExecuteCommand(strQuery)
                Catch ex As Exception
                    'Pass
                End Try

                ' This Try is kept apart from the reqLIC one, so a failure there cannot skip the
                ' reqID statement.
                Try
                    ' reqID gets its declared VARCHAR(255) in place, keeping the logged values. On a
                    ' table without the column this fails, and the table check below adds it.
                    Dim strQuery As String = String.Format("ALTER TABLE {0} MODIFY {1} {2} NOT NULL DEFAULT '';", tblName, "reqID", "VARCHAR(255)")
                    HelpersObnorelPublic.SQL2.ExecuteCommand(strQuery)
                Catch ex As Exception
                    'Pass
                End Try
                '//HACK: 2015.08.26.: --------------------------------------------------------------------------------

                HelpersObnorelPublic.SQL2.CheckDBTable(tblName, fields)
            End Sub
            ''' <summary>
            ''' message_editor has no RoboTimeStamp or Deleted field and ends at TopMost, so its
            ''' chain closes on a b flag.
            ''' </summary>
            Private Shared Sub message_editor()
                Dim fields As New ArrayList()

                fields.Add(New TableField("GUID", FieldType.c255, "", False, "", True, False))
                fields.Add(New TableField("Message", FieldType.c4000, "GUID", False, "", False, False))
                fields.Add(New TableField("Width", FieldType.l, "Message", False, "", False, False))
                fields.Add(New TableField("Height", FieldType.l, "Width", False, "", False, False))
                fields.Add(New TableField("Modal", FieldType.b, "Height", False, "", False, False))
                ' FadeInMS is the only field in these lists declared with FieldType.ul.
                fields.Add(New TableField("FadeInMS", FieldType.ul, "Modal", False, "", False, False))
                fields.Add(New TableField("FormBorder", FieldType.b, "FadeInMS", False, "", False, False))
                fields.Add(New TableField("Position", FieldType.c5, "FormBorder", False, "", False, False))
                fields.Add(New TableField("TopMost", FieldType.b, "Position", False, "", False, False))

                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_message_editor), fields)
            End Sub

            ''' <summary>
            ''' Describes the messages table, in which each message row carries a type, a locale id,
            ''' a message id and its XML body.
            ''' </summary>
            Private Shared Sub messages()
                Dim fields As New ArrayList()

                fields.Add(New TableField("GUID", FieldType.c255, "", False, "", True, False))
                fields.Add(New TableField("active", FieldType.b, "GUID", False, "", False, False))
                fields.Add(New TableField("messageType", FieldType.c5, "active", False, "", False, False))
                ' LCID is FieldType.i here and lcid is FieldType.i in params, but LCID is c10 text
                ' in poll_requests, so the same value is stored differently across tables.
                fields.Add(New TableField("LCID", FieldType.i, "messageType", False, "", False, False))
                ' messageId uses FieldType.ui, next to the signed i used for LCID.
                fields.Add(New TableField("messageId", FieldType.ui, "LCID", False, "", False, False))
                fields.Add(New TableField("messageXML", FieldType.c4000, "messageId", False, "", False, False))
                fields.Add(New TableField("Deleted", FieldType.b, "messageXML", False, "", False, False))
                fields.Add(New TableField("RoboTimeStamp", FieldType.ts, "Deleted", True, "", False, False))

                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_messages), fields)
            End Sub

            ''' <summary>
            ''' params mirrors the messages columns for type and locale, and adds SchemeGUID and
            ''' active in front of them.
            ''' </summary>
            Private Shared Sub params()
                Dim fields As New ArrayList()

                fields.Add(New TableField("GUID", FieldType.c255, "", False, "", True, False))
                fields.Add(New TableField("SchemeGUID", FieldType.c255, "GUID", False, "", False, False))
                fields.Add(New TableField("active", FieldType.b, "SchemeGUID", False, "", False, False))
                ' paramsType is c10, twice the width of the c5 messageType that follows it.
                fields.Add(New TableField("paramsType", FieldType.c10, "active", False, "", False, False))
                fields.Add(New TableField("lcid", FieldType.i, "paramsType", False, "", False, False))
                fields.Add(New TableField("messageType", FieldType.c5, "lcid", False, "", False, False))
                fields.Add(New TableField("params", FieldType.c4000, "messageType", False, "", False, False))
                fields.Add(New TableField("Deleted", FieldType.b, "params", False, "", False, False))
                fields.Add(New TableField("RoboTimeStamp", FieldType.ts, "Deleted", True, "", False, False))

                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_params), fields)
            End Sub

            ''' <summary>
            ''' poll_requests is the only layout whose first field is not GUID; LICID takes the
            ''' sixth-argument True instead. It has no RoboTimeStamp, Deleted or CreatedDate field.
            ''' </summary>
            Private Shared Sub poll_requests()
                Dim fields As New ArrayList()

                ' LICID carries the empty predecessor name, so everything else in this list chains
                ' back to it.
                fields.Add(New TableField("LICID", FieldType.c100, "", False, "", True, False))
                fields.Add(New TableField("LCID", FieldType.c10, "LICID", False, "", False, False))
                fields.Add(New TableField("SchemeGUID", FieldType.c255, "LCID", False, "", False, False))
                fields.Add(New TableField("AccountGUID", FieldType.c255, "SchemeGUID", False, "", False, False))
                fields.Add(New TableField("PollDate", FieldType.dt, "AccountGUID", False, "", False, False))

                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_requests), fields)
            End Sub

            ''' <summary>
            ''' poll_reload keys on GUID and ties each row to a scheme, a poll action and an
            ''' account.
            ''' </summary>
            Private Shared Sub poll_reload()
                Dim fields As New ArrayList()

                fields.Add(New TableField("GUID", FieldType.c255, "", False, "", True, False))
                fields.Add(New TableField("SchemeGUID", FieldType.c255, "GUID", False, "", False, False))
                fields.Add(New TableField("PollActionID", FieldType.c255, "SchemeGUID", False, "", False, False))
                fields.Add(New TableField("AccountGUID", FieldType.c255, "PollActionID", False, "", False, False))
                ' PollDateLimit closes this chain as a dt field, and no ts field follows it in
                ' this list.
                fields.Add(New TableField("PollDateLimit", FieldType.dt, "AccountGUID", False, "", False, False))

                HelpersObnorelPublic.SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_reload), fields)
            End Sub
        End Class
    End Class
End Class
