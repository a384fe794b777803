' Declares the expected column layout of twelve database tables, one private shared sub per table,
' inside a nested SQLite class that inherits HelpersObnorelPublic.SQL2.SQLite.CheckDB. Each sub
' follows the same path: it fills a new ArrayList with TableField descriptors (column name,
' FieldType, default value as text, then two Boolean flags), resolves the table name through
' DB.GetTableName with a member of AutoprovConsts.dbTables, and passes name and list to
' HelpersObnorelPublic.SQL2.CheckDBTable in one call. The subs share no fields or lists, and each
' list is complete before its single CheckDBTable call. In every table the first column is the
' only one given True as the fourth TableField argument, and the fifth argument is False
' throughout.
Partial Public Class Queries
#Region "Public"
    Partial Public Class CheckDB
#Region "checkDB"
        Partial Private Class SQLite
            Inherits HelpersObnorelPublic.SQL2.SQLite.CheckDB
#Region "Private"
            ''' <summary>
            ''' Describes the contacts table with 27 columns and checks it in the one CheckDBTable
            ''' call at the end, so a new column is added as one more TableField line inside the
            ''' With block.
            ''' </summary>
            Private Shared Sub contacts()
                Dim fields As New ArrayList
                With fields
                    ' GUID is the only column of this table flagged True in the fourth argument,
                    ' matching the pattern of putting the flagged column first in every table.
                    .Add(New TableField("GUID", FieldType.Text, "", True, False))
                    .Add(New TableField("ExternGUID", FieldType.Text, "", False, False))
                    .Add(New TableField("SchemeGUID", FieldType.Text, "", False, False))
                    .Add(New TableField("GroupGUID", FieldType.Text, "", False, False))
                    ' Persistent, ReadOnly, SDI, AccountSlot and IsPresenceRelevant are integer
                    ' columns with an empty default string, unlike most integer columns in the
                    ' other tables, which default to "0".
                    .Add(New TableField("Persistent", FieldType.Integer, "", False, False))
                    .Add(New TableField("ReadOnly", FieldType.Integer, "", False, False))
                    .Add(New TableField("Firstname", FieldType.Text, "", False, False))
                    .Add(New TableField("Lastname", FieldType.Text, "", False, False))
                    .Add(New TableField("Company", FieldType.Text, "", False, False))
                    .Add(New TableField("Position", FieldType.Text, "", False, False))
                    .Add(New TableField("Email", FieldType.Text, "", False, False))
                    .Add(New TableField("WebSite", FieldType.Text, "", False, False))
                    .Add(New TableField("Street", FieldType.Text, "", False, False))
                    .Add(New TableField("Zip", FieldType.Text, "", False, False))
                    .Add(New TableField("City", FieldType.Text, "", False, False))
                    .Add(New TableField("Country", FieldType.Text, "", False, False))
                    .Add(New TableField("SDI", FieldType.Integer, "", False, False))
                    .Add(New TableField("Phone1", FieldType.Text, "", False, False))
                    .Add(New TableField("Phone2", FieldType.Text, "", False, False))
                    .Add(New TableField("Phone3", FieldType.Text, "", False, False))
                    .Add(New TableField("Phone4", FieldType.Text, "", False, False))
                    .Add(New TableField("Entity", FieldType.Text, "", False, False))
                    .Add(New TableField("AccountSlot", FieldType.Integer, "", False, False))
                    .Add(New TableField("IsPresenceRelevant", FieldType.Integer, "", False, False))
                    .Add(New TableField("Remark", FieldType.Text, "", False, False))
                    ' Both date columns here have an empty default, whereas files, logs and the
                    ' poll tables give CreatedDate a default computed by OleDbDate.
                    .Add(New TableField("CreatedDate", FieldType.OleDbDateTime, "", False, False))
                    .Add(New TableField("RoboTimeStamp", FieldType.OleDbDateTime, "", False, False))
                End With
                ' The list is a non-generic ArrayList, so nothing at compile time checks that
                ' every item added above is a TableField.
                HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_contacts), fields)
            End Sub

            ''' <summary>
            ''' Describes the seven-column files table; FileBytes is the only Blob column in this
            ''' class, holding the raw content beside its FileName and FileSize.
            ''' </summary>
            Private Shared Sub files()
                Dim fields As New ArrayList
                With fields
                    .Add(New TableField("GUID", FieldType.Text, "", True, False))
                    .Add(New TableField("SchemeGUID", FieldType.Text, "", False, False))
                    .Add(New TableField("FileName", FieldType.Text, "", False, False))
                    ' Defaults are always passed as strings, so the numeric default here is the
                    ' text "0", not an Integer.
                    .Add(New TableField("FileSize", FieldType.Integer, "0", False, False))
                    .Add(New TableField("FileBytes", FieldType.Blob, "", False, False))
                    ' OleDbDate(Nothing, True) is evaluated each time files() runs, so this
                    ' default is produced when the check runs rather than fixed in source.
                    .Add(New TableField("CreatedDate", FieldType.OleDbDateTime, HelpersObnorelPublic.Common.OleDbDate(Nothing, True), False, False))
                    .Add(New TableField("RoboTimeStamp", FieldType.OleDbDateTime, "", False, False))
                End With
                HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_files), fields)
            End Sub

            ''' <summary>
            ''' Describes the forms table with ten columns; like message_editor and messages it has
            ''' no SchemeGUID column.
            ''' </summary>
            Private Shared Sub forms()
                Dim fields As New ArrayList
                With fields
                    .Add(New TableField("GUID", FieldType.Text, "", True, False))
                    ' isActive, formType, width, height and positioning are integer columns that
                    ' all default to "0".
                    .Add(New TableField("isActive", FieldType.Integer, "0", False, False))
                    .Add(New TableField("formType", FieldType.Integer, "0", False, False))
                    .Add(New TableField("description", FieldType.Text, "", False, False))
                    .Add(New TableField("content", FieldType.Text, "", False, False))
                    .Add(New TableField("width", FieldType.Integer, "0", False, False))
                    .Add(New TableField("height", FieldType.Integer, "0", False, False))
                    .Add(New TableField("positioning", FieldType.Integer, "0", False, False))
                    ' A Deleted integer column defaulting to "0" appears in forms, groups, logs,
                    ' messages and params; contacts, files, message_editor and the poll tables
                    ' have none.
                    .Add(New TableField("Deleted", FieldType.Integer, "0", False, False))
                    .Add(New TableField("RoboTimeStamp", FieldType.OleDbDateTime, "", False, False))
                End With
                HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_forms), fields)
            End Sub

            ''' <summary>
            ''' Describes the nine-column groups table, which carries a SchemeGUID and a free-text
            ''' params column alongside its polling counters.
            ''' </summary>
            Private Shared Sub groups()
                Dim fields As New ArrayList
                With fields
                    .Add(New TableField("GUID", FieldType.Text, "", True, False))
                    .Add(New TableField("SchemeGUID", FieldType.Text, "", False, False))
                    .Add(New TableField("active", FieldType.Integer, "0", False, False))
                    .Add(New TableField("description", FieldType.Text, "", False, False))
                    ' priorPoll and pollIndex are integers defaulting to "0", so a check that adds
                    ' these columns starts them at zero.
                    .Add(New TableField("priorPoll", FieldType.Integer, "0", False, False))
                    .Add(New TableField("pollIndex", FieldType.Integer, "0", False, False))
                    .Add(New TableField("params", FieldType.Text, "", False, False))
                    .Add(New TableField("Deleted", FieldType.Integer, "0", False, False))
                    .Add(New TableField("RoboTimeStamp", FieldType.OleDbDateTime, "", False, False))
                End With
                HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_groups), fields)
            End Sub

            ''' <summary>
            ''' Describes the logs table with 21 columns: request fields prefixed req, client
            ''' details, an errorIndex and the responseParams text.
            ''' </summary>
            Private Shared Sub logs()
                Dim fields As New ArrayList
                With fields
                    .Add(New TableField("GUID", FieldType.Text, "", True, False))
                    ' schemeGUID and accountGUID differ only in letter case from SchemeGUID and
                    ' AccountGUID in other tables; SQLite matches column names case-insensitively
                    ' in queries.
                    .Add(New TableField("schemeGUID", FieldType.Text, "", False, False))
                    .Add(New TableField("accountGUID", FieldType.Text, "", False, False))
                    .Add(New TableField("reqID", FieldType.Text, "", False, False))
                    .Add(New TableField("reqLIC", FieldType.Text, "", False, False))
                    .Add(New TableField("reqLCID", FieldType.Text, "", False, False))
                    .Add(New TableField("LicenseKey", FieldType.Text, "", False, False))
                    .Add(New TableField("VersionID", FieldType.Text, "", False, False))
                    .Add(New TableField("windowsUser", FieldType.Text, "", False, False))
                    .Add(New TableField("LocalIP", FieldType.Text, "", False, False))
                    .Add(New TableField("reqDisplayName", FieldType.Text, "", False, False))
                    .Add(New TableField("reqUsername", FieldType.Text, "", False, False))
                    .Add(New TableField("reqAuthUsername", FieldType.Text, "", False, False))
                    .Add(New TableField("reqPassword", FieldType.Text, "", False, False))
                    .Add(New TableField("reqIntUsername", FieldType.Text, "", False, False))
                    .Add(New TableField("reqIntPassword", FieldType.Text, "", False, False))
                    ' errorIndex is the only integer column in logs besides Deleted, and both
                    ' default to "0".
                    .Add(New TableField("errorIndex", FieldType.Integer, "0", False, False))
                    .Add(New TableField("responseParams", FieldType.Text, "", False, False))
                    ' As in files, this default is computed by OleDbDate when logs() runs.
                    .Add(New TableField("CreatedDate", FieldType.OleDbDateTime, HelpersObnorelPublic.Common.OleDbDate(Nothing, True), False, False))
                    .Add(New TableField("Deleted", FieldType.Integer, "0", False, False))
                    .Add(New TableField("RoboTimeStamp", FieldType.OleDbDateTime, "", False, False))
                End With
                HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_logs), fields)
            End Sub

            ''' <summary>
            ''' Describes the message_editor table with nine columns; it has no RoboTimeStamp
            ''' column.
            ''' </summary>
            Private Shared Sub message_editor()
                Dim fields As New ArrayList
                With fields
                    .Add(New TableField("GUID", FieldType.Text, "", True, False))
                    .Add(New TableField("Message", FieldType.Text, "", False, False))
                    ' Width "300" and Height "200" are the only defaults in this class other than
                    ' "0", empty or an OleDbDate result.
                    .Add(New TableField("Width", FieldType.Integer, "300", False, False))
                    .Add(New TableField("Height", FieldType.Integer, "200", False, False))
                    .Add(New TableField("Modal", FieldType.Integer, "0", False, False))
                    .Add(New TableField("FadeInMS", FieldType.Integer, "0", False, False))
                    .Add(New TableField("FormBorder", FieldType.Integer, "0", False, False))
                    .Add(New TableField("Position", FieldType.Integer, "0", False, False))
                    .Add(New TableField("TopMost", FieldType.Integer, "0", False, False))
                End With
                HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_message_editor), fields)
            End Sub

            ''' <summary>
            ''' Describes the eight-column messages table, where each row holds a messageXML text
            ''' body with its type, LCID and messageId.
            ''' </summary>
            Private Shared Sub messages()
                Dim fields As New ArrayList
                With fields
                    .Add(New TableField("GUID", FieldType.Text, "", True, False))
                    .Add(New TableField("active", FieldType.Integer, "0", False, False))
                    .Add(New TableField("messageType", FieldType.Integer, "0", False, False))
                    ' LCID is stored as Text here, while poll_requests declares its LCID column as
                    ' Integer.
                    .Add(New TableField("LCID", FieldType.Text, "", False, False))
                    .Add(New TableField("messageId", FieldType.Integer, "0", False, False))
                    .Add(New TableField("messageXML", FieldType.Text, "", False, False))
                    .Add(New TableField("Deleted", FieldType.Integer, "0", False, False))
                    .Add(New TableField("RoboTimeStamp", FieldType.OleDbDateTime, "", False, False))
                End With
                HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_messages), fields)
            End Sub

            ''' <summary>
            ''' Describes the nine-column params table; it shares active, messageType, Deleted and
            ''' RoboTimeStamp with messages but adds SchemeGUID and paramsType and keeps its payload
            ''' in the params text column.
            ''' </summary>
            Private Shared Sub [params]()
                Dim fields As New ArrayList
                With fields
                    .Add(New TableField("GUID", FieldType.Text, "", True, False))
                    .Add(New TableField("SchemeGUID", FieldType.Text, "", False, False))
                    .Add(New TableField("active", FieldType.Integer, "0", False, False))
                    .Add(New TableField("paramsType", FieldType.Integer, "0", False, False))
                    ' lcid is Text here as in messages, so comparisons with the Integer LCID of
                    ' poll_requests meet two column types.
                    .Add(New TableField("lcid", FieldType.Text, "", False, False))
                    .Add(New TableField("messageType", FieldType.Integer, "0", False, False))
                    .Add(New TableField("params", FieldType.Text, "", False, False))
                    .Add(New TableField("Deleted", FieldType.Integer, "0", False, False))
                    .Add(New TableField("RoboTimeStamp", FieldType.OleDbDateTime, "", False, False))
                End With
                HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_params), fields)
            End Sub

            ''' <summary>
            ''' Describes the five-column poll_requests table, which has no RoboTimeStamp column.
            ''' </summary>
            Private Shared Sub poll_requests()
                Dim fields As New ArrayList
                With fields
                    ' LICID, not GUID, is the flagged first column here, the only table in this
                    ' class that departs from GUID.
                    .Add(New TableField("LICID", FieldType.Text, "", True, False))
                    ' LCID is an Integer with an empty default, unlike the text LCID columns of
                    ' messages and params.
                    .Add(New TableField("LCID", FieldType.Integer, "", False, False))
                    .Add(New TableField("SchemeGUID", FieldType.Text, "", False, False))
                    .Add(New TableField("AccountGUID", FieldType.Text, "", False, False))
                    ' PollDate gets its default from OleDbDate, evaluated each time
                    ' poll_requests() runs.
                    .Add(New TableField("PollDate", FieldType.OleDbDateTime, HelpersObnorelPublic.Common.OleDbDate(Nothing, True), False, False))
                End With
                HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_requests), fields)
            End Sub

            ''' <summary>
            ''' Describes the five-column poll_reload table, which has no RoboTimeStamp column.
            ''' </summary>
            Private Shared Sub poll_reload()
                Dim fields As New ArrayList
                With fields
                    .Add(New TableField("GUID", FieldType.Text, "", True, False))
                    .Add(New TableField("SchemeGUID", FieldType.Text, "", False, False))
                    .Add(New TableField("PollActionID", FieldType.Text, "", False, False))
                    .Add(New TableField("AccountGUID", FieldType.Text, "", False, False))
                    ' PollDateLimit takes the same computed OleDbDate default as the other poll
                    ' date columns.
                    .Add(New TableField("PollDateLimit", FieldType.OleDbDateTime, HelpersObnorelPublic.Common.OleDbDate(Nothing, True), False, False))
                End With
                HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_reload), fields)
            End Sub

            ''' <summary>
            ''' Describes the nine-column poll_messages table, which refers to message_editor,
            ''' scheme, group and account rows through GUID text columns and has no RoboTimeStamp
            ''' column.
            ''' </summary>
            Private Shared Sub poll_messages()
                Dim fields As New ArrayList
                With fields
                    .Add(New TableField("GUID", FieldType.Text, "", True, False))
                    .Add(New TableField("MessageEditorGUID", FieldType.Text, "", False, False))
                    .Add(New TableField("SchemeGUID", FieldType.Text, "", False, False))
                    .Add(New TableField("GroupGUID", FieldType.Text, "", False, False))
                    .Add(New TableField("AccountGUID", FieldType.Text, "", False, False))
                    .Add(New TableField("PollMessageID", FieldType.Text, "", False, False))
                    ' MessageLevel is the only integer column here and defaults to "0".
                    .Add(New TableField("MessageLevel", FieldType.Integer, "0", False, False))
                    ' Both date columns here call OleDbDate separately, so each default is
                    ' computed by its own call when poll_messages() runs.
                    .Add(New TableField("MessageDateLimit", FieldType.OleDbDateTime, HelpersObnorelPublic.Common.OleDbDate(Nothing, True), False, False))
                    .Add(New TableField("CreatedDate", FieldType.OleDbDateTime, HelpersObnorelPublic.Common.OleDbDate(Nothing, True), False, False))
                End With
                HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_messages), fields)
            End Sub

            ''' <summary>
            ''' Describes the five-column poll_counter table, the only poll table that also has a
            ''' RoboTimeStamp column.
            ''' </summary>
            Private Shared Sub poll_counter()
                Dim fields As New ArrayList
                With fields
                    .Add(New TableField("GUID", FieldType.Text, "", True, False))
                    .Add(New TableField("SchemeGUID", FieldType.Text, "", False, False))
                    ' PollCount is an integer with an empty default string rather than "0".
                    .Add(New TableField("PollCount", FieldType.Integer, "", False, False))
                    .Add(New TableField("CreatedDate", FieldType.OleDbDateTime, HelpersObnorelPublic.Common.OleDbDate(Nothing, True), False, False))
                    .Add(New TableField("RoboTimeStamp", FieldType.OleDbDateTime, "", False, False))
                End With
                ' As in every sub, the table name comes from DB.GetTableName and the list is
                ' passed once, after all fields are added.
                HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_counter), fields)
            End Sub
#End Region
        End Class
#End Region
    End Class
#End Region

End Class
