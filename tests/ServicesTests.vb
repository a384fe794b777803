Imports System.IO
Imports Xunit
Imports HelpersObnorelPublic

''' <summary>
''' services.aspx through the site, the incoming poll and the reload request (the site answering real HTTP on 127.0.0.1).
''' Functions run inside a hosted domain take their argument from the environment variable SERVICES_TEST_ARG.
''' </summary>
Public Class ServicesTests

    Private Const T As String = "Tests.ServicesTests, Tests"

    Private Shared Function Site() As SiteHost
        SiteHost.Site().Request("none.aspx")
        Return SiteHost.Site()
    End Function

    Private Shared Function Svc(query As String, Optional body As Byte() = Nothing, Optional remote As String = "127.0.0.1") As SiteHost.Response
        Return Site().Request("services.aspx", query, body, "application/octet-stream", remote)
    End Function

    ''' <summary>Runs a function of this class in the site; an exception fails the test.</summary>
    Private Shared Function RunIn(name As String, Optional arg As String = "") As String
        Environment.SetEnvironmentVariable("SERVICES_TEST_ARG", arg)
        Dim r As String = Site().Run(T, name)
        Assert.False(r.StartsWith("EXCEPTION"), r)
        Return r
    End Function

    Private Shared Function Arg() As String
        Return If(Environment.GetEnvironmentVariable("SERVICES_TEST_ARG"), "")
    End Function

    Private Shared Function NewId() As String
        Return Guid.NewGuid.ToString("N").ToUpper
    End Function

#Region "Jobs through the site"

    <Fact>
    Public Sub Timestamp()
        Dim ts As String = Svc("timestamp").Text
        Assert.InRange(Date.ParseExact(ts, "yyyyMMddHHmmss", Nothing), Now.AddMinutes(-2), Now.AddMinutes(2))
    End Sub

    <Fact>
    Public Sub AppVersion()
        Assert.Matches("^v\.\d+\.\d+\.\d+ build \d+ \(\d\d-\d\d-\d{4}\)$", Svc("get_app_version").Text)
    End Sub

    <Fact>
    Public Sub ServerVariables()
        Dim html As String = Svc("server_vars", remote:="127.0.0.7").Text
        Assert.StartsWith("<table>", html)
        Assert.Contains("<tr><td>REMOTE_ADDR</td><td>:</td><td>127.0.0.7</td></tr>", html)
    End Sub

    <Fact>
    Public Sub CheckMasterLicenseSendsTheDataFolderFile()
        Site()
        Dim xmlFile As String = Path.Combine(SiteHost.RunFolder, "C:\NinjaAutoprovAppData\", "MasterLicenseOnlineCheck.xml")
        File.WriteAllText(xmlFile, "<Check><Master><Key>K1</Key></Master></Check>")
        Dim r = Svc("check_master_license")
        Assert.Contains("filename=""data.bin""", r.Headers)
        ' Encrypted under the maker's key, which no one here has: not the plain dataset, and it grows with the file.
        Assert.DoesNotContain("<Master>", Text.Encoding.UTF8.GetString(r.Body))
        File.WriteAllText(xmlFile, "<Check><Master><Key>K1" & New String("x"c, 500) & "</Key></Master></Check>")
        Assert.InRange(Svc("check_master_license").Body.Length, r.Body.Length + 484, r.Body.Length + 516)
    End Sub

    <Fact>
    Public Sub ReloadLicenseReadsTheLicenceAgain()
        RunIn("SetLicence", "enabled=1")
        Assert.Equal("True", RunIn("LicensingEnabled"))
        Assert.Equal("1", Svc("reload_license").Text)
        ' No licence file in the data folder: unlicensed again.
        Assert.Equal("False", RunIn("LicensingEnabled"))
    End Sub

    ''' <summary>The cached profiles and salts are shown, rebuilt on reload, and read from the database with db=1.</summary>
    <Fact>
    Public Sub ReloadAndShowProfilesAndSalts()
        Dim scheme As String = NewId(), salt As String = "SALT" & NewId()
        Svc("reload_profiles") : Svc("reload_brand_param_salts")
        RunIn("AddScheme", scheme & ";phone;" & salt)
        Assert.DoesNotContain(scheme, Svc("tmp_show_profiles").Text)
        Assert.Contains(scheme, Svc("tmp_show_profiles&db=1").Text)
        Assert.DoesNotContain(salt, Svc("tmp_show_bps").Text)
        Assert.Contains(String.Format("<tr><td>{0}</td><td>{1}</td></tr>", scheme, salt), Svc("tmp_show_bps&db=1").Text)

        Assert.Equal("1", Svc("reload_profiles").Text)
        Assert.Equal("1", Svc("reload_brand_param_salts").Text)
        Assert.Contains(String.Format("<tr><td>{0}</td><td>svc test</td><td>True</td><td>True</td><td>7</td></tr>", scheme), Svc("tmp_show_profiles").Text)
        Assert.Contains(salt, Svc("tmp_show_bps").Text)

        Dim agent As String = RunIn("FirstAgent")
        Assert.Equal(32, agent.Length)
        Assert.Equal(agent, Svc("tmp_get_anything").Text)
    End Sub

    ''' <summary>The dump read back by the import: a deleted row comes back, the rows still there are skipped; both refused outside RequestRemoteIPs.</summary>
    <Fact>
    Public Sub DumpReadBackByImport()
        Dim account As String = NewId()
        RunIn("AddAccount", account)
        Dim dump = Svc("get_dump")
        Assert.Contains("filename=""data.bin""", dump.Headers)
        Dim tables = Data.DeserializeDataset(dump.Body).Tables
        Assert.Equal({"ninja_accounts", "ninja_groups", "ninja_params", "ninja_schemes"}, tables.Cast(Of DataTable).Select(Function(x) x.TableName))
        Dim rows As Integer = tables.Cast(Of DataTable).Sum(Function(x) x.Rows.Count)

        RunIn("DeleteAccount", account)
        Assert.Equal("0", RunIn("Count", "ninja_accounts;GUID='" & account & "'"))
        RunIn("SetLicence", "ips=10.0.0.1")
        Try
            Assert.Contains("<ErrorCode>505</ErrorCode>", Svc("get_dump").Text)
            Assert.Contains("<ErrorCode>505</ErrorCode>", Svc("import_data", dump.Body).Text)
            Assert.Equal("0", RunIn("Count", "ninja_accounts;GUID='" & account & "'"))
        Finally
            RunIn("SetLicence", "")
        End Try
        Dim import = Svc("import_data", dump.Body)
        Assert.Equal(String.Format("200 4 tables affected<br>1 inserts done.<br>{0} skip errors.", rows - 1), import.Status & " " & import.StatusText)
        Assert.Equal("1", RunIn("Count", "ninja_accounts;GUID='" & account & "' AND description='dump test'"))
    End Sub

    <Fact>
    Public Sub DownloadFile()
        Dim scheme As String = NewId()
        RunIn("AddScheme", scheme & ";phone" & scheme & ";")
        RunIn("AddFile", scheme & ";readme.txt;file content")
        Dim r = Svc("download_file&phone_id=phone" & scheme & "&file_name=readme.txt")
        Assert.Equal("file content", r.Text)
        Assert.Contains("filename=""readme.txt""", r.Headers)
    End Sub

    ''' <summary>Two accounts with their credentials and PC info imported into the group; a malformed or refused import changes nothing; a failed save is answered as an error.</summary>
    <Fact>
    Public Sub ImportAccounts()
        Dim scheme As String = NewId(), group As String = NewId()
        RunIn("AddScheme", scheme & ";;")
        RunIn("AddGroup", scheme & ";" & group)
        Dim xml As String = "<AccountsImport><SchemeGUID>{0}</SchemeGUID><GroupGUID>{1}</GroupGUID><RemoveExistingAccounts>{2}</RemoveExistingAccounts><Accounts>" &
            "<Account><description>first</description><intUsername>u1</intUsername><PcInfo><ComputerName>PC1</ComputerName></PcInfo>" &
            "<Credentials><DisplayName>One</DisplayName><Username>100</Username><Password>p1</Password></Credentials>" &
            "<Credentials><DisplayName>One b</DisplayName><Username>101</Username><Password>p2</Password></Credentials></Account>" &
            "<Account><description>second</description></Account></Accounts></AccountsImport>"
        Dim import = Svc("import_accounts", Text.Encoding.UTF8.GetBytes(String.Format(xml, scheme, group, 0)))
        Assert.Equal("200 2 inserts done.", import.Status & " " & import.StatusText)
        Dim where As String = "ninja_accounts;Deleted=0 AND GroupGUID='" & group & "'"
        Assert.Equal("2", RunIn("Count", where))
        Assert.Equal("1", RunIn("Count", where & " AND description='first' AND intUsername='u1' AND pcInfo='ComputerName=PC1;'"))
        Assert.Equal("0|One|100|p1,1|One b|101|p2", RunIn("Credentials", group))

        ' Malformed: a group GUID of 31 characters, with removal of the existing accounts asked for.
        Svc("import_accounts", Text.Encoding.UTF8.GetBytes(String.Format(xml, scheme, group.Substring(1), 1)))
        Svc("import_accounts", Text.Encoding.UTF8.GetBytes("<AccountsImport><SchemeGUID>"))
        Assert.Equal("2", RunIn("Count", where))
        Assert.Equal("2", RunIn("Count", "ninja_accounts;GroupGUID='" & group & "'"))

        RunIn("SetLicence", "ips=10.0.0.1")
        Try
            Assert.Contains("<ErrorCode>505</ErrorCode>", Svc("import_accounts", Text.Encoding.UTF8.GetBytes(String.Format(xml, scheme, group, 1))).Text)
            Assert.Equal("2", RunIn("Count", where))
        Finally
            RunIn("SetLicence", "")
        End Try

        ' A description longer than its column.
        Dim failed = Svc("import_accounts", Text.Encoding.UTF8.GetBytes(String.Format(xml.Replace("first", New String("x"c, 101)), scheme, group, 1)))
        Assert.Contains("<ErrorCode>111</ErrorCode>", failed.Text)
    End Sub

    ''' <summary>A customer key made, listed with the customer's keys, and its counter lowered.</summary>
    <Fact>
    Public Sub ShopCustomerLicenceKeys()
        Dim scheme As String = NewId(), customer As String = NewId()
        RunIn("EnsureSchema")
        Dim key As String = RunIn("ShopRequest", String.Format("5;{0};{1};3;", customer, scheme))
        Assert.Matches("^[0-9A-F]{20}$", key)
        Assert.Equal(key, RunIn("ShopRequest", String.Format("4;{0};{1};0;", customer, scheme)))
        Assert.Equal("2", RunIn("ShopRequest", String.Format("6;{0};{1};1;{2}", customer, scheme, key)))
    End Sub

    ''' <summary>The five licence services with aid, and error 505 for an address outside RequestRemoteIPs.</summary>
    <Fact>
    Public Sub LicenceServices()
        Dim key As String = NewId().Substring(0, 20), aid As String = AutoprovLibs.v1.JugglerLicenser.Formating.FormatCode(key)
        RunIn("EnsureSchema")
        RunIn("AddLicenseKey", key)
        RunIn("SetLicence", "ips=127.0.0.1,10.0.0.1")
        Try
            Assert.Contains("<DeactivateLicense>True</DeactivateLicense>", Svc("deactivate_license&aid=" & aid).Text)
            Assert.Equal("1", RunIn("Count", "ninja_keys_license_codes;IsActive=0 AND LicenseKey='" & key & "'"))
            Assert.Contains("<ActivateLicense>True</ActivateLicense>", Svc("activate_license&aid=" & aid).Text)
            Assert.Equal("1", RunIn("Count", "ninja_keys_license_codes;IsActive=1 AND LicenseKey='" & key & "'"))
            Assert.Contains(String.Format("<LicensePhone PhoneID=""{0}-P1"" PhoneStatus=""Registered"">", key), Svc("license_phoneid_list&aid=" & aid).Text)

            Assert.Contains("<UnregisterPhone>True</UnregisterPhone>", Svc(String.Format("unregister_phoneid&aid={0}&licid={1}-P1", aid, key)).Text)
            Assert.Equal("1", RunIn("Count", String.Format("ninja_keys_license_codes_logs;PhoneId='{0}-P1' AND ReasonString='Unregister_Manual'", key)))
            Assert.Contains("<UnregisterPhones>True</UnregisterPhones>", Svc("unregister_license&aid=" & aid).Text)
            Assert.Equal("2", RunIn("Count", String.Format("ninja_keys_license_codes_phoneids;PhoneStatus=1 AND LicenseKey='{0}'", key)))

            Dim refused As String = Svc("activate_license&aid=" & aid, remote:="10.0.0.9").Text
            Assert.Contains("<ErrorCode>505</ErrorCode>", refused)
            Assert.Contains("IP ""10.0.0.9"" not authorized", refused)
        Finally
            RunIn("SetLicence", "")
        End Try
    End Sub

    <Fact>
    Public Sub UpdatePhoneIdsMd5()
        Dim key As String = NewId().Substring(0, 20)
        RunIn("EnsureSchema")
        RunIn("AddLicenseKey", key)
        Svc("tmp_update_phoneids_md5")
        Dim md5 As String = BitConverter.ToString(System.Security.Cryptography.MD5.Create().ComputeHash(Text.Encoding.UTF8.GetBytes(key & "-P1"))).Replace("-", "").ToLower
        Assert.Equal("1", RunIn("Count", String.Format("ninja_keys_license_codes_phoneids;PhoneId='{0}-P1' AND MD5='{1}'", key, md5)))
    End Sub

    ''' <summary>The newest setup of the scheme's brand from the software folder; none for a scheme without setups.</summary>
    <Fact>
    Public Sub DownloadSoftwarePack()
        Dim scheme As String = NewId()
        RunIn("AddScheme", scheme & ";;")
        RunIn("SetLicence", "brand=7:SvcBrand")
        Try
            RunIn("AddSetup", scheme & ";1_SvcBrand.exe;old;-60")
            RunIn("AddSetup", scheme & ";2_SvcBrand.exe;new;0")
            RunIn("AddSetup", scheme & ";Other.exe;other;10")
            Dim r = Svc(Web.HttpUtility.UrlEncode(RunIn("Encrypt", scheme & "&.exe")))
            Assert.Equal("new", r.Text)
            Assert.Contains("filename=""SvcBrand.exe""", r.Headers)
            Assert.Equal("No file found for selected scheme!", Svc(Web.HttpUtility.UrlEncode(RunIn("Encrypt", NewId()))).Text)
        Finally
            RunIn("SetLicence", "")
        End Try
    End Sub

    ''' <summary>The phone's branded setup built from the template setup the test makes, with its APR, sent as .exe.</summary>
    <Fact>
    Public Sub AcsRequestGetsTheBrandedSetup()
        Dim scheme As String = NewId()
        RunIn("AddScheme", scheme & ";;")
        RunIn("MakeTemplates")
        RunIn("SetLicence", "branding=1;brand=7:SvcBrand")
        Try
            Dim xml As String = "<root><request_param><name>phone_id</name><value>{0}</value></request_param>" &
                "<ninja_param><name>\ProjectSpecial\ACSAuth\Username</name><value>u1</value></ninja_param></root>"
            Dim r = Svc("validate_acs", Text.Encoding.UTF8.GetBytes(String.Format(xml, scheme)))
            Assert.Equal("MZ", Text.Encoding.ASCII.GetString(r.Body, 0, 2))
            Assert.Matches("filename="".+\.exe""", r.Headers)
            Assert.True(r.Body.Length > File.ReadAllBytes(GetType(Global.NinjaTools.NinjaComTools).Assembly.Location).Length)
        Finally
            RunIn("SetLicence", "")
        End Try
    End Sub

    ''' <summary>The ACS request's error answers: empty phone id, unknown phone, service not licensed.</summary>
    <Fact>
    Public Sub AcsRequestErrors()
        Dim scheme As String = NewId()
        RunIn("AddScheme", scheme & ";;")
        Dim xml As String = "<root><request_param><name>phone_id</name><value>{0}</value></request_param><ninja_param><name>\x</name><value>1</value></ninja_param></root>"
        Assert.Contains("<ErrorCode>701</ErrorCode>", Svc("validate_acs", Text.Encoding.UTF8.GetBytes(String.Format(xml, ""))).Text)
        Assert.Contains("<ErrorCode>711</ErrorCode>", Svc("", Text.Encoding.UTF8.GetBytes(String.Format(xml, NewId()))).Text)
        Assert.Contains("<ErrorCode>505</ErrorCode>", Svc("validate_acs", Text.Encoding.UTF8.GetBytes(String.Format(xml, scheme))).Text)
    End Sub

    ''' <summary>A poll's LICID and key decrypted with the brand salt of its scheme, the LICID parsed, the profile found.</summary>
    <Fact>
    Public Sub IncomingPoll()
        Dim scheme As String = NewId(), salt As String = "SALT" & NewId()
        RunIn("AddScheme", scheme & ";;" & salt)
        Assert.Equal("ABC-123|ABC|KEY1|" & scheme & "|2", RunIn("Poll", scheme & ";" & salt))
    End Sub

    ''' <summary>ReloadAutoprovAppicationData asks another instance over HTTP to reload; False when none answers.</summary>
    <Fact>
    Public Sub ReloadAutoprovApplicationData()
        Dim scheme As String = NewId()
        RunIn("AddScheme", scheme & ";;")
        Assert.Equal("False", RunIn("ProfileCached", scheme))
        Dim url As String = SiteHost.FreeUrl()
        Using SiteHost.Serve(url, Function(page, query, body) SiteHost.Site().Request(page, query))
            Assert.True(HelpersAutoprov.Services.ReloadAutoprovAppicationData(url, HelpersAutoprov.Services.Service.reload_profiles))
        End Using
        Assert.Equal("True", RunIn("ProfileCached", scheme))
        Assert.False(HelpersAutoprov.Services.ReloadAutoprovAppicationData(SiteHost.FreeUrl(), HelpersAutoprov.Services.Service.reload_profiles))
    End Sub

#End Region

#Region "Run in a hosted domain"

    ''' <summary>A licence built here from "name=value;..." (empty: unlicensed).</summary>
    Public Shared Function SetLicence() As String
        Dim lic As New HelpersAutoprov.XLicense.Lic
        For Each pair As String In Arg().Split(";"c)
            If pair = "" Then Continue For
            Dim v As String = pair.Substring(pair.IndexOf("=") + 1)
            Select Case pair.Substring(0, pair.IndexOf("="))
                Case "enabled" : lic.Licensing.Enabled = True
                Case "branding" : lic.enableBranding = True
                Case "ips" : lic.Licensing.RequestRemoteIPs.AddRange(v.Split(","c))
                Case "brand" : lic.Brands.Add(New HelpersAutoprov.XLicense.LicBrand With {.BrandID = CInt(v.Split(":"c)(0)), .BrandName = v.Split(":"c)(1), .Enabled = True})
            End Select
        Next
        HttpContext.Current.Application("Application_License") = lic
        Return ""
    End Function

    Public Shared Function LicensingEnabled() As String
        Return CType(HttpContext.Current.Application("Application_License"), HelpersAutoprov.XLicense.Lic).Licensing.Enabled.ToString
    End Function

    ''' <summary>The licence tables too (the application start checks the schema unlicensed).</summary>
    Public Shared Function EnsureSchema() As String
        HelpersAutoprov.Queries.CheckDB.CheckDbTables(HelpersAutoprov.XLicense.Enums.ServerType.Primary, True, True)
        Return ""
    End Function

    Private Shared Function Query(sql As String) As DataTable
        Return SQL2.GetDataTable(sql, Nothing)
    End Function

    ''' <summary>"table;where": the number of rows.</summary>
    Public Shared Function Count() As String
        Dim a() As String = Arg().Split({";"c}, 2)
        Return SQL2.SELECT_COUNT_FROM_TABLE(a(0), a(1)).ToString
    End Function

    ''' <summary>"GUID;phoneId;salt": an active brand scheme (brand 7) with, when a salt is given, its NinjaWizard_GUI params holding it.</summary>
    Public Shared Function AddScheme() As String
        Dim a() As String = Arg().Split(";"c)
        DatabaseTests.Save("ninja_schemes", a(0), "Description", "svc test", "active", 1, "isBrand", 1, "phoneId", a(1), "brandId", 7, "validUntil", New Date(1899, 12, 31), "Deleted", 0)
        If a(2) > "" Then DatabaseTests.Save("ninja_params", Guid.NewGuid.ToString("N"), "SchemeGUID", a(0), "active", 1, "paramsType", 9, "messageType", 0, "params", "\WebApp\ParamSalt=" & a(2), "Deleted", 0)
        Return ""
    End Function

    Public Shared Function AddGroup() As String
        Dim a() As String = Arg().Split(";"c)
        DatabaseTests.Save("ninja_groups", a(1), "SchemeGUID", a(0), "active", 1, "Deleted", 0)
        Return ""
    End Function

    Public Shared Function AddAccount() As String
        DatabaseTests.Save("ninja_accounts", Arg(), "SchemeGUID", "", "GroupGUID", "", "active", 1, "description", "dump test", "Deleted", 0)
        Return ""
    End Function

    Public Shared Function DeleteAccount() As String
        SQL2.ExecuteCommand("DELETE FROM ninja_accounts WHERE GUID=@guid", New Dictionary(Of String, Object) From {{"@guid", Arg()}})
        Return ""
    End Function

    Public Shared Function AddFile() As String
        Dim a() As String = Arg().Split(";"c)
        DatabaseTests.Save("ninja_files", Guid.NewGuid.ToString("N"), "SchemeGUID", a(0), "FileName", a(1), "FileBytes", Text.Encoding.UTF8.GetBytes(a(2)))
        Return ""
    End Function

    ''' <summary>An active key with two registered phones, KEY-P1 and KEY-P2.</summary>
    Public Shared Function AddLicenseKey() As String
        Dim key As String = Arg()
        DatabaseTests.Save("ninja_keys_license_codes", Guid.NewGuid.ToString("N"), "CustomerNumber", "C1", "InvoiceNumber", "I1", "SchemeGUID", "", "BrandID", 7,
               "RequestedOn", Now, "LicenseKey", key, "LicenseCounter", 5, "Factor", 1, "IsActive", 1, "IsTestKey", 0, "LicenseDate", Now, "ValidUntil", New Date(1899, 12, 31),
               "CreatedDate", Now, "ChangedDate", Now)
        For Each p As String In {"-P1", "-P2"}
            DatabaseTests.Save("ninja_keys_license_codes_phoneids", Guid.NewGuid.ToString("N"), "LicenseKey", key, "PhoneId", key & p, "PhoneStatus", 0, "CreatedDate", Now)
        Next
        Return ""
    End Function

    Public Shared Function Credentials() As String
        Dim dt As DataTable = SQL2.GetDataTable("SELECT C.CredentialsIndex, C.DisplayName, C.Username, C.Password FROM ninja_account_credentials C, ninja_accounts A WHERE C.AccountGUID=A.GUID AND A.GroupGUID=@g ORDER BY C.CredentialsIndex",
                                                New Dictionary(Of String, Object) From {{"@g", Arg()}})
        Return String.Join(",", dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))
    End Function

    ''' <summary>The first agent, after the seed that makes one in an empty table.</summary>
    Public Shared Function FirstAgent() As String
        HelpersAutoprov.Queries.CheckDB.CheckDefaultAgent()
        Return Query("SELECT GUID FROM ninja_agents").Rows(0)(0)
    End Function

    ''' <summary>"scheme;file name;content;minutes": a setup file in the scheme's folder of the software folder, written that many minutes from now.</summary>
    Public Shared Function AddSetup() As String
        Dim a() As String = Arg().Split(";"c), folder As String = ""
        HelpersAutoprov.Config.GetAppConfiguration(folder, "", 0, 0, 0, 0, 0, 0)
        Dim file As String = Path.Combine(Path.Combine(folder, a(0)), a(1))
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, a(2))
        IO.File.SetLastWriteTime(file, Now.AddMinutes(CInt(a(3))))
        Return ""
    End Function

    ''' <summary>The APR template of the configuration and a template setup of the brand SvcBrand (an assembly of the build, which carries version information).</summary>
    Public Shared Function MakeTemplates() As String
        HelpersAutoprov.Queries.CheckDB.CheckDefaultConfig()
        File.WriteAllText(SQL2.SELECT_ROW_FROM_TABLE("ninja_configuration", "Deleted=0", False)("AprTemplatePath").ToString, "\Template\Version=1")
        Directory.CreateDirectory("C:\NinjaAutoprovAppData\Templates\")
        File.Copy(GetType(Global.NinjaTools.NinjaComTools).Assembly.Location, Path.Combine("C:\NinjaAutoprovAppData\Templates\", "SvcBrand_phone.exe"), True)
        Return ""
    End Function

    Public Shared Function Encrypt() As String
        Return HelpersAutoprov.HelpersNinjaTools.EncryptString(Arg(), "")
    End Function

    Public Shared Function ProfileCached() As String
        Dim profiles As List(Of AutoprovLibs.v2.Structures.AutoprovProfile) = HttpContext.Current.Application("Application_Profiles")
        Return (profiles IsNot Nothing AndAlso profiles.Exists(Function(p) p.Scheme.GUID = Arg())).ToString
    End Function

    ''' <summary>"scheme;salt": a poll whose LICID and key are encrypted with the scheme's brand salt.</summary>
    Public Shared Function Poll() As String
        Dim a() As String = Arg().Split(";"c)
        HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_BrandParamSalts", True)
        HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_Profiles", True)
        Dim qs As New Specialized.NameValueCollection From {
            {"lic", HelpersAutoprov.HelpersNinjaTools.EncryptString("ABC-123", a(1)).Replace("+", " ")},
            {"sch", a(0)}, {"aid", HelpersAutoprov.HelpersNinjaTools.EncryptString("KEY1", a(1))}, {"lcid", "2"}}
        Dim p As New HelpersAutoprov.IncomingParams.Poll(qs, "other salt")
        Return String.Join("|", p.LICID, p.LICID_Left, p.LicenseKey, p.Profile.Scheme.GUID, p.LCID)
    End Function

    ''' <summary>"type;customer;scheme;quantity;key" posted to services.aspx?phone_licensing_x as the shop does: the decrypted answer.</summary>
    Public Shared Function ShopRequest() As String
        Dim a() As String = Arg().Split(";"c)
        Dim dt As New DataTable("Data")
        For Each c As String In {"RequestType", "LicenseKey", "CustomerGUID", "SchemeGUID", "BrandID", "InvoiceNumber", "CustomerNumber", "Quantity", "IsTest"}
            dt.Columns.Add(c)
        Next
        dt.Rows.Add(a(0), a(4), "C1", a(2), 7, "I1", a(1), a(3), 0)
        Dim ds As New DataSet("Licensing")
        ds.Tables.Add(dt)
        Dim answer = New SiteHost().Request("services.aspx", "phone_licensing_x&sessionid=X1", Data.SerializeDataset(ds, True, "X1"), "application/octet-stream")
        Return HelpersAutoprov.HelpersNinjaTools.DecryptString(answer.Text, "X1")
    End Function

#End Region

End Class
