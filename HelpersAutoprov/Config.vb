' Loads application settings from a fixed system.config XML file, creating it with default rows on
' first use, and hands them to callers through ByRef arguments. GetAppConfiguration calls
' ReadAppConfiguration, which reads the file and then tops up the in-memory table through
' CheckFieldRows so every known setting id is present. Each Check helper only adds what is
' missing, so values already in the file win over defaults. An empty software folder path is
' replaced by the default, which is also passed to XML.SetNodeValue for the file.
Imports System.IO
Imports HelpersObnorelPublic

Public Class Config

    ''' <summary>
    ''' Arguments whose id is absent or has an empty value keep whatever the caller passed in. The
    ''' result is True only when the file parsed and its field table has id and value columns.
    ''' </summary>
    Public Shared Function GetAppConfiguration(ByRef softwareFolderPath As String, _
                                               ByRef pageTitle As String, _
                                               ByRef countAccounts As Integer, _
                                               ByRef countAgents As Integer, _
                                               ByRef countAllLogs As Integer, ByRef countGroups As Integer, _
                                               ByRef countLogs As Integer, _
                                               ByRef countSchemes As Integer) As Boolean
        Dim success As Boolean = False
        Dim ds As DataSet = Nothing
        If ReadAppConfiguration(ds) = True Then
            If ds.Tables.Count > 0 AndAlso ds.Tables.Contains("field") Then
                Dim dt As DataTable = ds.Tables("field")
                If (dt.Columns.Contains("id") And dt.Columns.Contains("value")) Then
                    success = True
                    For Each row As DataRow In dt.Rows
                        Dim value As String = HelpersObnorelPublic.Common.NotNullValue(row.Item("value"), GetType(String))
                        If value > "" Then
                            Dim varId As String = row.Item("id")
                            Select Case varId

                                Case "software_folder_path"
                                    softwareFolderPath = value

                                Case "page_title"
                                    pageTitle = value

                                Case "recordset_count_accounts"
                                    ' Non-numeric counts are ignored; a value such as "25" is
                                    ' converted implicitly to the Integer argument.
                                    If IsNumeric(value) Then countAccounts = value

                                Case "recordset_count_agents"
                                    If IsNumeric(value) Then countAgents = value

                                Case "recordset_count_alllogs"
                                    If IsNumeric(value) Then countAllLogs = value

                                Case "recordset_count_groups"
                                    If IsNumeric(value) Then countGroups = value

                                Case "recordset_count_logs"
                                    If IsNumeric(value) Then countLogs = value

                                Case "recordset_count_schemes"
                                    If IsNumeric(value) Then countSchemes = value

                                Case Else
                                    'ok, nothing to do here

                            End Select
                        End If
                    Next
                End If
            End If
        End If

        ' Runs even when reading failed, so the caller gets the default instead of an empty folder
        ' path.
        If softwareFolderPath = "" Then
            softwareFolderPath = AutoprovConsts.WebConfig.DEFAULT_SOFTWARE_FOLDER_PATH
            Dim sysConfigPath As String = Path.Combine("C:\NinjaAutoprovAppData\", "system.config")
            HelpersObnorelPublic.XML.SetNodeValue(sysConfigPath, "field[id=""software_folder_path""]", softwareFolderPath)
        End If

        Return success
    End Function

    Public Shared Function ReadAppConfiguration(ByRef ds As DataSet) As Boolean
        Dim success As Boolean = True
        ds = New DataSet("NinjaAutoprov")
        Dim sysConfigPath As String = Path.Combine("C:\NinjaAutoprovAppData\", "system.config")
        Dim fileInfo As New IO.FileInfo(sysConfigPath)
        ' On first use the default table is written out, so the file exists before it is read.
        If fileInfo.Exists = False Then
            CheckFieldRows(ds)
            ds.WriteXml(sysConfigPath)
        End If
        Try
            ' A read or parse failure only turns the result to False; the DataSet is still
            ' returned and filled with defaults below.
            ds.ReadXml(New StringReader(File.ReadAllText(Common.System_GetFilePath(sysConfigPath))))
        Catch
            success = False
        End Try

        ' Adds default rows, in memory only, for ids the file lacks, so callers can rely on every
        ' known setting being present.
        CheckFieldRows(ds)

        Return success
    End Function

    Private Shared Sub CheckFieldRows(ByRef ds As DataSet)
        Dim dt As DataTable = ds.Tables("field")
        ' CheckFieldTable takes the table ByRef so that a newly created table is assigned back to
        ' dt. Otherwise dt would stay Nothing and the column checks below would fail.
        CheckFieldTable(ds, dt, "field")

        CheckFieldColumn(dt, "id", GetType(String))
        CheckFieldColumn(dt, "value", GetType(String))
        CheckFieldColumn(dt, "type", GetType(String))
        CheckFieldColumn(dt, "columns", GetType(String))

        CheckFieldRow(dt, "page_title", AutoprovConsts.WebConfig.DEFAULT_PAGE_TITLE, "TextBox", 55)
        CheckFieldRow(dt, "software_folder_path", AutoprovConsts.WebConfig.DEFAULT_SOFTWARE_FOLDER_PATH, "TextBox", 55)

        CheckFieldRow(dt, "recordset_count_schemes", AutoprovConsts.WebConfig.DEFAULT_COUNT_SCHEMES, "TextBox", 3)
        CheckFieldRow(dt, "recordset_count_groups", AutoprovConsts.WebConfig.DEFAULT_COUNT_GROUPS, "TextBox", 3)
        CheckFieldRow(dt, "recordset_count_accounts", AutoprovConsts.WebConfig.DEFAULT_COUNT_ACCOUNTS, "TextBox", 3)
        CheckFieldRow(dt, "recordset_count_agents", AutoprovConsts.WebConfig.DEFAULT_COUNT_AGENTS, "TextBox", 3)
        CheckFieldRow(dt, "recordset_count_logs", AutoprovConsts.WebConfig.DEFAULT_COUNT_LOGS, "TextBox", 3)
        CheckFieldRow(dt, "recordset_count_alllogs", AutoprovConsts.WebConfig.DEFAULT_COUNT_ALL_LOGS, "TextBox", 3)

    End Sub

    Private Shared Sub CheckFieldTable(ByRef ds As DataSet, ByRef tbl As DataTable, tableName As String)
        If tbl Is Nothing Then
            tbl = New DataTable()
            tbl.TableName = tableName
            ds.Tables.Add(tbl)
        End If
    End Sub

    Private Shared Sub CheckFieldColumn(ByRef field As DataTable, colName As String, colType As Type)
        If field.Columns.Contains(colName) = False Then
            field.Columns.Add(New DataColumn(colName, colType))
        End If
    End Sub

    Private Shared Sub CheckFieldRow(ByRef field As DataTable, id As String, value As String, type As String, Optional columns As Integer = 0)
        ' Looks the row up by id through a filter expression. An existing row is left untouched,
        ' so a stored value is never replaced by the default.
        Dim rows() As DataRow = field.Select("id='" & id & "'")
        If rows.Length = 0 Then
            Dim row As DataRow = field.NewRow()
            row("id") = id
            row("value") = value
            row("type") = type
            ' Zero, the default, leaves the columns field empty.
            If columns > 0 Then row("columns") = columns
            field.Rows.Add(row)
        End If
    End Sub

End Class
