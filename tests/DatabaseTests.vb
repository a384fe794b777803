Imports System.IO
Imports Xunit
Imports HelpersObnorelPublic

''' <summary>
''' Application state, the schema check and seed on MariaDB and SQLite, poll data and profiles,
''' run in the hosted site through SiteHost.Run.
''' </summary>
Public Class DatabaseTests

    ''' <summary>Runs a function of the tests in the site, started by a first request (Application_Start).</summary>
    Friend Shared Function Run(name As String, Optional type As String = "Tests.DatabaseTests, Tests") As String
        SiteHost.Site().Request("none.aspx")
        Return SiteHost.Site().Run(type, name)
    End Function

    ''' <summary>What Application_Start loaded, the connection list kept or read again, a value built on Get but not stored, cached poll data rebuilt when incomplete.</summary>
    <Fact>
    Public Sub ApplicationStateKeepsAndRebuildsValues()
        Assert.Equal("True|True|True|MySQL|120|True|PollSchemes,PollGroups,PollAccounts,PollReloads,PollMessages,PollMessageEditor|True|False|True", Run("ApplicationState"))
    End Sub

    Public Shared Function ApplicationState() As String
        Dim app = HttpContext.Current.Application
        ' Loaded by Application_Start.
        Dim started As Boolean = TypeOf app("Application_Profiles") Is List(Of AutoprovLibs.v2.Structures.AutoprovProfile) AndAlso
            TypeOf app("Application_BrandParamSalts") Is List(Of AutoprovLibs.v2.Structures.BrandParamSalt) AndAlso CType(app("Application_PollData"), DataSet).Tables.Count = 6
        Dim before As Object = app("AppDbConnections")
        HelpersAutoprov.Application.SetDbConnectionsII(False)
        Dim kept As Boolean = app("AppDbConnections") Is before
        HelpersAutoprov.Application.SetDbConnectionsII(True)
        Dim conns As List(Of SQL2.DB_Connection) = app("AppDbConnections")

        app.Remove("Application_PollCounterTimer")
        Dim timer As Object = HelpersAutoprov.Application.GetApplicationGlobalVariable("Application_PollCounterTimer")
        Dim notStored As Boolean = app("Application_PollCounterTimer") Is Nothing

        Dim incomplete As New DataSet
        incomplete.Tables.Add("PollSchemes")
        app("Application_PollData") = incomplete
        HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_PollData", False)
        Dim pollData As DataSet = app("Application_PollData")
        HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_PollData", False)
        Dim completeKept As Boolean = app("Application_PollData") Is pollData
        HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_PollData", True)
        Dim reloaded As Boolean = app("Application_PollData") Is pollData

        HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_Unknown", True)
        Return String.Join("|", started, kept, conns IsNot before AndAlso conns.Count = 1, conns(0).Type, timer, notStored,
                           String.Join(",", pollData.Tables.Cast(Of DataTable).Select(Function(t) t.TableName)), completeKept, reloaded,
                           app.AllKeys.Contains("Application_Unknown") AndAlso app("Application_Unknown") Is Nothing)
    End Function

    ''' <summary>The schema check on MariaDB: every table of the MySQL check with its columns, a cut table completed, cut columns back in their place, logged values kept, a second run the same.</summary>
    <Fact>
    Public Sub SchemaCheckAndSeedOnMariaDB()
        Assert.Equal("", Run("SchemaAndSeedOnMySQL"))
    End Sub

    ''' <summary>The schema check on SQLite, on a new database file: the tables created, the seed made once.</summary>
    <Fact>
    Public Sub SchemaCheckAndSeedOnSQLite()
        Assert.Equal("", Run("SchemaAndSeedOnSQLite"))
    End Sub

    Public Shared Function SchemaAndSeedOnMySQL() As String
        ' The MySQL check declares every table but the two xwcg ones (licensing and intern request tables included here).
        Dim tables = [Enum].GetNames(GetType(AutoprovConsts.dbTables)).Where(Function(t) Not t.StartsWith("ninja_xwcg")).ToList()
        HelpersAutoprov.Queries.CheckDB.CheckDbTables(HelpersAutoprov.XLicense.Enums.ServerType.Primary, True, True)
        Dim logGUID As String = Common.NewGUID(32)
        Save("ninja_logs", logGUID, "reqID", "R-check")
        ' "table:column:the column it follows"
        Dim cuts() As String = {"ninja_accounts:intUsername:pollIndex", "ninja_account_credentials:RoboTimeStamp:Password", "ninja_groups:params:pollIndex",
            "ninja_params:Deleted:params", "ninja_keys_license_codes:CreatedDate:CustomerNumber2", "ninja_keys_license_codes_params:Params:LicenseCodeGUID"}
        For Each c In cuts
            Dim cut() As String = c.Split(":"c)
            SQL2.ExecuteCommand(String.Format("ALTER TABLE {0} DROP {1}", cut(0), cut(1)))
        Next
        Dim problems As String = SchemaAndSeed(tables)
        For Each c In cuts
            Dim cut() As String = c.Split(":"c)
            Dim cols = SQL2.SELECT_FROM_TABLE(cut(0), "*", "", , "1=0").Columns
            If cols.IndexOf(cut(1)) <> cols.IndexOf(cut(2)) + 1 Then problems &= vbLf & "misplaced " & c
        Next
        If SQL2.SELECT_COUNT_FROM_TABLE("ninja_logs", String.Format("GUID='{0}' AND reqID='R-check'", logGUID)) <> 1 Then problems &= vbLf & "reqID lost"
        Return problems
    End Function

    Public Shared Function SchemaAndSeedOnSQLite() As String
        Dim app = HttpContext.Current.Application
        Dim mysql As Object = app("AppDbConnections")
        Dim file As String = Path.Combine(Environment.CurrentDirectory, "schema_test.sqlite")
        If IO.File.Exists(file) Then IO.File.Delete(file)
        app("AppDbConnections") = New List(Of SQL2.DB_Connection) From {New SQL2.DB_Connection(0, "default", SQL2.dbTypes.SQLite, "Data Source=" & file)}
        Try
            Dim tables As New List(Of String) From {"ninja_agents", "ninja_accounts", "ninja_account_credentials", "ninja_app_settings", "ninja_autobackup",
                "ninja_configuration", "ninja_contact_groups", "ninja_contacts", "ninja_files", "ninja_forms", "ninja_groups", "ninja_logs",
                "ninja_message_editor", "ninja_messages", "ninja_params", "ninja_poll_requests", "ninja_poll_messages", "ninja_poll_reload",
                "ninja_poll_counter", "ninja_schemes"}
            Dim problems As String = SchemaAndSeed(tables)
            If SQL2.SELECT_FROM_TABLE("ninja_files", "*", "", , "1=0").Columns("FileSize").DataType IsNot GetType(Long) Then problems &= vbLf & "FileSize not a number"
            Return problems
        Finally
            app("AppDbConnections") = mysql
        End Try
    End Function

    ''' <summary>
    ''' Cuts ninja_contacts down to its key column, runs the check, and reports what is wrong: a table missing,
    ''' the cut table not completed, a second run that changes the schema, a seed row missing or made twice.
    ''' </summary>
    Private Shared Function SchemaAndSeed(tables As List(Of String)) As String
        Dim problems As New List(Of String)
        SQL2.ExecuteCommand("DROP TABLE IF EXISTS ninja_contacts")
        SQL2.ExecuteCommand("CREATE TABLE ninja_contacts (GUID VARCHAR(255))")

        HelpersAutoprov.Queries.CheckDB.CheckDbTables(HelpersAutoprov.XLicense.Enums.ServerType.Primary, True, True)
        Dim first As String = Schema(tables)
        For Each t In tables
            If Not first.Contains(t & ":") Then problems.Add("missing table " & t)
        Next
        Dim contacts As DataTable = SQL2.SELECT_FROM_TABLE("ninja_contacts", "*", "", , "1=0")
        If contacts.Columns.Count <> 27 OrElse contacts.Columns(26).ColumnName <> "RoboTimeStamp" Then problems.Add("contacts not completed")

        Dim configs As Integer = SQL2.SELECT_COUNT_FROM_TABLE("ninja_configuration", "Deleted=0")
        Dim agents As Integer = SQL2.SELECT_COUNT_FROM_TABLE("ninja_agents", "Deleted=0")
        For i As Integer = 1 To 2
            HelpersAutoprov.Queries.CheckDB.CheckDefaultConfig()
            HelpersAutoprov.Queries.CheckDB.CheckDefaultAgent()
        Next
        If SQL2.SELECT_COUNT_FROM_TABLE("ninja_configuration", "Deleted=0") <> Math.Max(configs, 1) Then problems.Add("configuration seeded " & configs)
        If SQL2.SELECT_COUNT_FROM_TABLE("ninja_agents", "Deleted=0") <> Math.Max(agents, 1) Then problems.Add("agent seeded " & agents)

        HelpersAutoprov.Queries.CheckDB.CheckDbTables(HelpersAutoprov.XLicense.Enums.ServerType.Primary, True, True)
        Dim second As String = Schema(tables)
        If second <> first Then problems.Add("second run changed the schema:" & vbLf & first & vbLf & second)
        Return String.Join(vbLf, problems)
    End Function

    ''' <summary>
    ''' Poll data and profiles on rows written here: an active brand scheme with its salt and number params, a group, an account and two
    ''' files (one empty); a deleted scheme that no query may return.
    ''' </summary>
    <Fact>
    Public Sub PollDataAndProfilesFromWrittenRows()
        Assert.Equal("scheme,group,account,reload|salt-poll|True|\WebApp\ParamSalt=salt-poll;\Num=1|True|a.txt:3|a.txt:-|True|poll scheme|", Run("PollDataAndProfiles"))
    End Sub

    Public Shared Function PollDataAndProfiles() As String
        Dim b As String = Common.NewGUID(30), id As String = b & "s0", gone As String = b & "s1", phone As String = "ph-" & b
        Try
            Save("ninja_schemes", id, "Description", "poll scheme", "active", 1, "isBrand", 1, "phoneId", phone, "Deleted", 0)
            Save("ninja_schemes", gone, "Description", "poll deleted", "active", 1, "isBrand", 1, "phoneId", phone, "Deleted", 1)
            Save("ninja_params", b & "p9", "SchemeGUID", id, "active", 1, "paramsType", 9, "params", "\WebApp\ParamSalt=salt-poll", "Deleted", 0)
            Save("ninja_params", b & "p0", "SchemeGUID", id, "active", 1, "paramsType", 0, "params", "\Num=1", "Deleted", 0)
            Save("ninja_groups", b & "g0", "SchemeGUID", id, "active", 1, "Deleted", 0)
            Save("ninja_accounts", b & "a0", "SchemeGUID", id, "GroupGUID", b & "g0", "active", 1, "Deleted", 0)
            Save("ninja_files", b & "f1", "SchemeGUID", id, "FileName", "a.txt", "FileSize", 3, "FileBytes", New Byte() {1, 2, 3}, "CreatedDate", Now)
            Save("ninja_files", b & "f2", "SchemeGUID", id, "FileName", "b.txt", "FileSize", 0, "FileBytes", New Byte() {}, "CreatedDate", Now)
            Save("ninja_poll_reload", b & "r0", "SchemeGUID", id, "PollActionID", "1", "PollDateLimit", Now.AddDays(1))
            Save("ninja_poll_reload", b & "r1", "SchemeGUID", gone, "PollActionID", "1", "PollDateLimit", Now.AddDays(1))

            HelpersAutoprov.Queries.CheckDB.CheckDefaultAgent()
            Dim poll As DataSet = HelpersAutoprov.Queries.GlobalQueries.GetPollData()
            Dim found As New List(Of String)
            If poll.Tables("PollSchemes").Select(String.Format("GUID='{0}'", id)).Length = 1 AndAlso poll.Tables("PollSchemes").Select(String.Format("GUID='{0}'", gone)).Length = 0 Then found.Add("scheme")
            If poll.Tables("PollGroups").Select(String.Format("SchemeGUID='{0}'", id)).Length = 1 Then found.Add("group")
            If poll.Tables("PollAccounts").Select(String.Format("GroupGUID='{0}g0'", b)).Length = 1 Then found.Add("account")
            If poll.Tables("PollReloads").Select(String.Format("GUID LIKE '{0}r%'", b)).Length = 1 AndAlso poll.Tables("PollReloads").Select(String.Format("GUID='{0}r0'", b)).Length = 1 Then found.Add("reload")

            Dim salts = HelpersAutoprov.Queries.GlobalQueries.GetBrandsParamSalts()
            Dim salt As String = String.Join(",", salts.Where(Function(s) s.SchemeGUID = id OrElse s.SchemeGUID = gone).Select(Function(s) s.SaltKey))

            HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_Profiles", True)
            Dim profile = HelpersAutoprov.Profiles.GetProfile(id)
            Dim inSchemes As Boolean = HelpersAutoprov.Profiles.GetSchemes().Any(Function(s) s.GUID = id) AndAlso Not HelpersAutoprov.Profiles.GetSchemes().Any(Function(s) s.GUID = gone)

            Dim files = HelpersAutoprov.Queries.DB.Files.GetFiles(id, False)
            Dim withBytes = HelpersAutoprov.Queries.DB.Files.GetFiles(id, True)
            Dim scheme = AutoprovLibs.v2.Queries.Scheme.GetScheme(phone)
            Dim unknown = AutoprovLibs.v2.Queries.Scheme.GetScheme("ph-none")

            Return String.Join("|", String.Join(",", found), salt, profile.Scheme.GUID = id,
                               profile.NameParams & ";" & profile.NumParams,
                               inSchemes,
                               String.Join(",", files.Select(Function(f) f.FileName & ":" & f.FileSize)),
                               String.Join(",", withBytes.Where(Function(f) f.FileBytes IsNot Nothing AndAlso f.FileBytes.Length = 3).Select(Function(f) f.FileName & ":-")),
                               HelpersAutoprov.Queries.GlobalQueries.GetFirstAgentGUID() > "", scheme.Description, unknown.GUID)
        Finally
            For Each t In {"ninja_schemes", "ninja_params", "ninja_groups", "ninja_accounts", "ninja_files", "ninja_poll_reload"}
                SQL2.ExecuteCommand(String.Format("DELETE FROM {0} WHERE GUID LIKE @b", t), New Dictionary(Of String, Object) From {{"@b", b & "%"}})
            Next
            HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_Profiles", True)
        End Try
    End Function

    ''' <summary>Inserts a row of the field names and values given in turn; throws when it cannot.</summary>
    Friend Shared Sub Save(table As String, guid As String, ParamArray values As Object())
        Dim fields As New ArrayList
        For i As Integer = 0 To values.Length - 1 Step 2
            fields.Add(New SQL2.FieldValue(values(i), values(i + 1)))
        Next
        If Not SQL2.SaveRow(table, fields, "GUID", guid, True) Then Throw New Exception("cannot insert into " & table)
    End Sub

    ''' <summary>"table:column type,...", one line per table that exists, with the columns in their order.</summary>
    Private Shared Function Schema(tables As List(Of String)) As String
        Dim sb As New Text.StringBuilder
        For Each t In tables
            Try
                Dim dt As DataTable = SQL2.SELECT_FROM_TABLE(t, "*", "", , "1=0")
                sb.Append(t & ":" & String.Join(",", dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName & " " & c.DataType.Name))).Append(vbLf)
            Catch ex As Exception ' a missing table is left out
            End Try
        Next
        Return sb.ToString()
    End Function

End Class
