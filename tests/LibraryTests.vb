Imports System.IO
Imports Xunit
Imports HelpersAutoprov

''' <summary>The library's public calls (the parameter lists are in ParamsTests).</summary>
Public Class LibraryTests
    Private Const T As String = "Tests.LibraryTests, Tests"
    Private Const DataFolder As String = "C:\NinjaAutoprovAppData\"
    Private Shared ReadOnly NL As String = Environment.NewLine

    Private Shared Function Rows(table As DataTable, column As String) As String
        If table Is Nothing Then Return "none"
        Return String.Join(",", table.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(column))))
    End Function

#Region "The parameter template base_params.xml"
    ''' <summary>The template, copied from App_Data, read by XmlParams and XmlParams2; its defaults are Params.DefaultValues.</summary>
    <Fact>
    Public Sub ParameterTemplateJob()
        Assert.Equal("general,codecs,brand|0,0,1|\OutlookPlugin\IsLicensed=0,\Tapi\Enabled=0,\P2PEncryption\Enabled=0,\DesktopSharing\Enabled=0|" &
                     "outlook_versions|ALWAYS,NEVER,EXISTS,NOEXISTS,DEFAULTVALUE|1080|1001,1002|outlook_versions:12,outlook_versions:14,outlook_versions:15,outlook_versions:16|" &
                     "12,0,0,0,0,0,2,0,0",
                     SiteHost.Site().Run(T, "ParameterTemplateRun"))
    End Sub

    Public Shared Function ParameterTemplateRun() As String
        Dim err As String = ""
        Dim groups = XmlParams.getGroups(True, err)
        Dim general = XmlParams.getGroupParams("general")
        Dim selects = XmlParams2.getGroupParams("general").Select("type=2")
        Dim lists = XmlParams2.getLists().Rows.Cast(Of DataRow).Select(Function(r) r("xwcg_list_Id") & ":" & r("value"))
        Dim defaults As New List(Of String)
        For Each p As Params.Parameter In [Enum].GetValues(GetType(Params.Parameter))
            If p <> Params.Parameter.NotSet Then
                defaults.Add(XmlParams2.getParamValue(Params.GetParamString(p, True)))
                Dim expected = GetType(Params.DefaultValues).GetField([Enum].GetName(GetType(Params.Parameter), p)).GetValue(Nothing)
                If defaults.Last() <> CStr(expected) Then defaults.Add("expected " & CStr(expected))
            End If
        Next
        Return String.Join("|", err & Rows(groups, "groupId"), Rows(groups, "isBrand"),
                           String.Join(",", general.Select("type=1").Select(Function(r) r("value"))),
                           selects(0)("xwcg_list"), Rows(XmlParams2.getRadios(err), "value"),
                           Rows(XmlParams.getAudioCodecs(), "id"), Rows(XmlParams2.getVideoCodecs(), "id"),
                           String.Join(",", lists), String.Join(",", defaults))
    End Function

    ''' <summary>A changed copy in the data folder: kept while newer than App_Data's, filtered, replaced once older; no copy at all.</summary>
    <Fact>
    Public Sub ParameterTemplateCopiesAndFilters()
        Assert.Equal("a,b|1,0|\A=1|empty|\C=3|1,2|none|none|none|\SkipList=\A=ALWAYS|\X=1|#" &
                     "general,codecs,brand#none|True||\X=1|||none", SiteHost.Site().Run(T, "ParameterTemplateCopiesRun"))
    End Sub

    Public Shared Function ParameterTemplateCopiesRun() As String
        Dim copy As String = Path.Combine(DataFolder, "base_params.xml")
        Dim err As String = ""
        XmlParams.getGroups(True, err)
        File.WriteAllText(copy, "<t><xwcg_group groupId=""a"" enabled=""1"" isBrand=""True"">" &
                          "<xwcg_param enabled=""1"" type=""3"" value=""\A=1"" /><xwcg_param enabled=""0"" type=""3"" value=""\B=2"" /></xwcg_group>" &
                          "<xwcg_group groupId=""b"" enabled=""0""><xwcg_param enabled=""1"" type=""3"" value=""\C=3"" /></xwcg_group>" &
                          "<xwcg_codec id=""2"" enabled=""1"" position=""2"" /><xwcg_codec id=""3"" enabled=""0"" position=""1"" />" &
                          "<xwcg_codec id=""1"" enabled=""1"" position=""1"" /></t>")
        File.SetLastWriteTime(copy, DateTime.Now.AddHours(1))
        Try
            Dim groups = XmlParams.getGroups(True, err)
            Dim unknown = XmlParams2.getGroupParams("zzz")
            Dim changed = String.Join("|", Rows(groups, "groupId"), Rows(groups, "isBrand"), Rows(XmlParams.getGroupParams("a"), "value"),
                                      If(unknown.Rows.Count = 0, "empty", "rows"), Rows(XmlParams2.getGroupParams("b"), "value"),
                                      Rows(XmlParams2.getAudioCodecs(), "id"), Rows(XmlParams.getVideoCodecs(), "id"),
                                      Rows(XmlParams2.getLists(), "value"), Rows(XmlParams.getRadios(err), "value"),
                                      Params.getParams("", "\X=1", ""))

            File.SetLastWriteTime(copy, DateTime.Now.AddYears(-10))
            Dim replaced = Rows(XmlParams2.getGroups(True, err), "groupId")

            File.Delete(copy)
            err = ""
            Dim missing = String.Join("|", Rows(XmlParams.getGroups(False, err), "groupId"), err > "",
                                      XmlParams2.getParamValue("\Tapi\Enabled"), Params.getParams("", "\X=1", ""),
                                      Params.getParams("", "", ""), Rows(XmlParams.getAudioCodecs(), "id"))
            Return changed & "#" & replaced & "#" & missing
        Finally
            File.Delete(copy)
            XmlParams.getGroups(True, err)
        End Try
    End Function
#End Region

#Region "Configuration files"
    ''' <summary>system.config made with its defaults and read; config.ini read, backed up, changed and saved; the connections converted.</summary>
    <Fact>
    Public Sub ConfigurationFilesJob()
        Assert.Equal("True|C:\NinjaAutoprovAppData\Setups\|Ninja Autoprov|20,20,20,20,20,20|True|True|C:\NinjaAutoprovAppData\Setups\|" &
                     "default|1|True|121|True",
                     SiteHost.Site().Run(T, "ConfigurationFilesRun"))
    End Sub

    Public Shared Function ConfigurationFilesRun() As String
        Dim sysConfig As String = Path.Combine(DataFolder, "system.config")
        File.Delete(sysConfig)
        Dim folder = "", title = "", accounts = 0, agents = 0, allLogs = 0, groups = 0, logs = 0, schemes = 0
        Dim ok = Config.GetAppConfiguration(folder, title, accounts, agents, allLogs, groups, logs, schemes)
        Dim sysFolder = ""
        Dim sysOk = SystemConfig.SetVariables(sysFolder, sysConfig)

        Dim iniPath = AutoprovLibs.v2.Config.GetConfigFilePath()
        Dim original = File.ReadAllText(iniPath)
        Dim backup = DataFolder & "config.bkp.ini"
        Try
            File.Delete(backup)
            Dim conf = AutoprovLibs.v2.Config.GetConfig(True)
            Dim conns = AutoprovLibs.v2.Config.GenericConverters.ConvertDbConnections(False)
            conf.PollCounterTimer = 121
            Dim saved = AutoprovLibs.v2.Config.SaveConfig(conf)
            Dim reread = AutoprovLibs.v2.Config.GetConfig(True).PollCounterTimer
            Return String.Join("|", ok, folder, title, String.Join(",", accounts, agents, allLogs, groups, logs, schemes), File.Exists(sysConfig),
                               sysOk, sysFolder, conf.dbConnections(0).ID, conns.Count, saved, reread,
                               File.ReadAllText(backup) = original)
        Finally
            File.WriteAllText(iniPath, original)
            AutoprovLibs.v2.Config.GetConfig(True)
        End Try
    End Function

    ''' <summary>Missing rows get defaults, unreadable files fall back to defaults; a broken config.ini is left as it is, the loaded configuration kept or else a default one used; a missing one is written with the defaults.</summary>
    <Fact>
    Public Sub ConfigurationFilesFallBackToDefaults()
        Assert.Equal("True|Mine|7|20|C:\NinjaAutoprovAppData\Setups\|False|8|D:\Setups\|FileNotFoundException#" &
                     "1|0|120|False|Phone licenses|PhoneLicenses|no xml|True#0|True", SiteHost.Site().Run(T, "ConfigurationDefaultsRun"))
    End Sub

    Public Shared Function ConfigurationDefaultsRun() As String
        Dim sysConfig As String = Path.Combine(DataFolder, "system.config")
        File.WriteAllText(sysConfig, "<NinjaAutoprov><field><id>page_title</id><value>Mine</value></field>" &
                          "<field><id>recordset_count_agents</id><value>abc</value></field></NinjaAutoprov>")
        Dim folder = "", title = "", accounts = 0, agents = 7, allLogs = 0, logs = 0, schemes = 0
        Dim ok = Config.GetAppConfiguration(folder, title, accounts, agents, allLogs, 0, logs, schemes)
        File.WriteAllText(sysConfig, "no xml")
        Dim ds As DataSet = Nothing
        Dim readOk = Config.ReadAppConfiguration(ds)
        Dim sysFolder = "D:\Setups\", sysError = ""
        File.Delete(sysConfig)
        Try
            SystemConfig.SetVariables(sysFolder, sysConfig)
        Catch ex As Exception
            sysError = ex.GetType().Name
        End Try
        Dim sys = String.Join("|", ok, title, agents, accounts, folder, readOk, ds.Tables("field").Rows.Count, sysFolder, sysError)

        Dim iniPath = AutoprovLibs.v2.Config.GetConfigFilePath()
        Dim backup = DataFolder & "config.bkp.ini"
        Dim original = File.ReadAllText(iniPath)
        Try
            AutoprovLibs.v2.Config.GetConfig(True)
            File.Delete(backup)
            File.WriteAllText(iniPath, "no xml")
            Dim kept = AutoprovLibs.v2.Config.GetConfig(True)
            HttpContext.Current.Application.Remove("Application_Configuration")
            Dim broken = AutoprovLibs.v2.Config.GetConfig(True)
            Dim sync = broken.ServerSyncs(0)
            Dim brokenText = String.Join("|", kept.dbConnections.Count, broken.dbConnections.Count, broken.PollCounterTimer, sync.Enabled, sync.Description, sync.Type,
                                         File.ReadAllText(iniPath), File.ReadAllText(backup) = "no xml")
            File.Delete(iniPath)
            Dim missing = AutoprovLibs.v2.Config.GetConfig(True)
            Return sys & "#" & brokenText & "#" & missing.dbConnections.Count & "|" & File.Exists(iniPath)
        Finally
            File.WriteAllText(iniPath, original)
            AutoprovLibs.v2.Config.GetConfig(True)
        End Try
    End Function
#End Region

#Region "Setups"
    ''' <summary>File and archive names from the params and the licence's brands; the setup template picked by version; the version rules.</summary>
    <Fact>
    Public Sub SetupsJob()
        Dim lic As New XLicense.Lic
        lic.Brands.Add(New XLicense.LicBrand With {.BrandID = 5, .BrandName = "Acme", .Enabled = True})
        lic.Brands.Add(New XLicense.LicBrand With {.BrandID = 7, .BrandName = "Beta", .Enabled = False})
        Dim file = "", archive = "", checkExe = "keep", validation = False
        SoftwareNEW.SetValues(lic, True, 5, "\Brand\CheckExeName=AcmePhone.exe" & NL & "\CompilerValue\LicenseValidation\Enabled=1", file, archive, checkExe, validation)
        Assert.Equal("AcmePhone|Acme|keep|True", String.Join("|", file, archive, checkExe, validation))
        SoftwareNEW.SetValues(lic, False, 7, "\CompilerValue\BrandFileName=Fone" & NL & "\CompilerValue\ArchiveName=FoneSetup", file, archive, checkExe, validation)
        Assert.Equal("Fone|FoneSetup|Fone.exe|False", String.Join("|", file, archive, checkExe, validation))
        SoftwareNEW.SetValues(lic, True, 7, "\Brand\CheckExeName=App.config", file, archive, checkExe, validation)
        Assert.Equal("App.config|", file & "|" & archive)

        Assert.Equal("6005003,6005000,0,1002", String.Join(",", SoftwareNEW.SoftwareVersionToInteger("6.5.3"), SoftwareNEW.SoftwareVersionToInteger("6.5"),
                                                          SoftwareNEW.SoftwareVersionToInteger(""), SoftwareNEW.SoftwareVersionToInteger("x.1.2")))
        Assert.Equal("False,True,True,False", String.Join(",", SoftwareNEW.EnableThisVersionToBeCompiled("6.5.2"), SoftwareNEW.EnableThisVersionToBeCompiled("6.5.3"),
                                                         SoftwareNEW.EnableThisVersionToBeCompiled(7000000), SoftwareNEW.EnableThisVersionToBeCompiled("beta")))

        SiteHost.Site()
        Dim templates = "C:\NinjaAutoprovAppData\Templates\" ' the folder SetSoftwareTemplateInfo names
        Directory.CreateDirectory(templates)
        WriteTemplate(templates, "TestBrand_653.exe", "6.5.3.10", "6.5.3")
        WriteTemplate(templates, "TestBrand_660.exe", "6.6.0.5", "6.6.0")
        WriteTemplate(templates, "OtherBrand_700.exe", "7.0.0.1", "7.0.0")
        Try
            Dim results As New List(Of String)
            For Each setupTemplate In {"", "6.5.3/6.5.3.10", "9.9/1"}
                Dim templatePath = "", versionInt = 0
                SoftwareNEW.SetSoftwareTemplateInfo(setupTemplate, "TestBrand", templatePath, versionInt)
                results.Add(Path.GetFileName(templatePath) & ":" & versionInt)
            Next
            Dim keptPath = "kept", keptVersion = 1
            SoftwareNEW.SetSoftwareTemplateInfo("", "NoBrand", keptPath, keptVersion)
            results.Add(keptPath & ":" & keptVersion)
            Assert.Equal("TestBrand_660.exe:6006000,TestBrand_653.exe:6005003,TestBrand_660.exe:6006000,kept:1", String.Join(",", results))
        Finally
            For Each f In {"TestBrand_653.exe", "TestBrand_660.exe", "OtherBrand_700.exe"}
                IO.File.Delete(Path.Combine(templates, f))
            Next
        End Try
    End Sub

    ''' <summary>An executable with a version resource (file version and product version), as a setup template has.</summary>
    Private Shared Sub WriteTemplate(folder As String, fileName As String, fileVersion As String, productVersion As String)
        Dim name As New Reflection.AssemblyName(Path.GetFileNameWithoutExtension(fileName))
        Dim temp = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(temp)
        Dim ab = AppDomain.CurrentDomain.DefineDynamicAssembly(name, Reflection.Emit.AssemblyBuilderAccess.Save, temp)
        ab.SetCustomAttribute(New Reflection.Emit.CustomAttributeBuilder(GetType(Reflection.AssemblyFileVersionAttribute).GetConstructor({GetType(String)}), {fileVersion}))
        ab.SetCustomAttribute(New Reflection.Emit.CustomAttributeBuilder(GetType(Reflection.AssemblyInformationalVersionAttribute).GetConstructor({GetType(String)}), {productVersion}))
        ab.DefineDynamicModule(name.Name, fileName)
        ab.DefineVersionInfoResource()
        ab.Save(fileName)
        File.Copy(Path.Combine(temp, fileName), Path.Combine(folder, fileName), True)
        Directory.Delete(temp, True)
    End Sub
#End Region

#Region "Service URLs"
    ''' <summary>A service URL built for another instance, and the service a request's first query item names.</summary>
    <Fact>
    Public Sub ServiceUrlsJob()
        Assert.Equal("http://h/app/services.aspx?get_status&server_guid=G&x=1", HelpersAutoprov.Services.BuildServiceURL("http://h/app/", HelpersAutoprov.Services.Service.get_status, "G", "?x=1"))
        Assert.Equal("http://h/services.aspx?reload_profiles&a=1", HelpersAutoprov.Services.BuildServiceURL("http://h/", HelpersAutoprov.Services.Service.reload_profiles, "", "a=1"))
        Assert.Equal("http://h/services.aspx?timestamp", HelpersAutoprov.Services.BuildServiceURL("http://h/", HelpersAutoprov.Services.Service.timestamp, "", ""))
        Assert.Equal("http://h/services.aspx?abc", HelpersAutoprov.Services.BuildServiceURL("http://h/", HelpersAutoprov.Services.Service.download_software_pack, "G", "abc"))
        Assert.Equal(HelpersAutoprov.Services.Service.NotSet, HelpersAutoprov.Service.GetServiceType()) ' no request
        Assert.Equal("timestamp,get_status,license_phoneid_list,download_software_pack,download_software_pack,NotSet,NotSet",
                     SiteHost.Site().Run(T, "ServiceTypeRun"))
    End Sub

    Public Shared Function ServiceTypeRun() As String
        Dim results As New List(Of String)
        Dim previous = HttpContext.Current
        Try
            For Each query In {"timestamp", "Get_Status&resc=x", "license_phoneid_list&aid=k", "get_status=1", "QWxhZGRpbg", "&timestamp", ""}
                HttpContext.Current = New HttpContext(New Hosting.SimpleWorkerRequest("services.aspx", query, New StringWriter))
                results.Add(HelpersAutoprov.Service.GetServiceType().ToString())
            Next
        Finally
            HttpContext.Current = previous
        End Try
        Return String.Join(",", results)
    End Function
#End Region

#Region "Helpers"
    ''' <summary>File paths and the server's URL from the request; CPU ids, the MelvaRex customers, APR dates and table names.</summary>
    <Fact>
    Public Sub HelpersJob()
        Assert.Equal("SITE/App_Data\x.xml|D:\data|ab||http://127.0.0.1/NinjaAutoprovEditor/admin/|http://127.0.0.1/NinjaAutoprov/",
                     SiteHost.Site().Run(T, "HelpersRun"))
        Assert.True(Common.IsValidCpuId("A;B", "C;B"))
        Assert.False(Common.IsValidCpuId("0000000000000000;", "0000000000000000;"))
        Assert.False(Common.IsValidCpuId("a", "A"))
        Assert.True(Common.IsMelvaRex("melvarex"))
        Assert.False(Common.IsMelvaRex("MelvaRex") OrElse Common.IsMelvaRex(Nothing))
        Assert.True(Common.IsMelvaRexSuperAdmin("www.myprovisioning.com", HelpersObnorelPublic.Enums.AgentType.Admin))
        Assert.False(Common.IsMelvaRexSuperAdmin("www.myprovisioning.com", HelpersObnorelPublic.Enums.AgentType.Agent))
        Assert.False(Common.IsMelvaRexSuperAdmin("other", HelpersObnorelPublic.Enums.AgentType.SuperAdmin))
        Assert.Equal("1899-12-31T00-00-00", Formatting.AprDate(Nothing))
        Assert.Equal("2024-03-05T14-07-09", Formatting.AprDate(New Date(2024, 3, 5, 14, 7, 9)))
        Assert.Equal("ninja_keys_license_codes_phoneids", DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids))
        Assert.Null(DB.GetTableName(CType(999, AutoprovConsts.dbTables)))
    End Sub

    Public Shared Function HelpersRun() As String
        Dim site = HttpContext.Current.Request.PhysicalApplicationPath
        Dim paths = {Common.System_GetFilePath("App_Data\x.xml").Replace(site, "SITE/"), Common.System_GetFilePath("D:\data"),
                     Common.System_GetFilePath("ab"), Common.System_GetFilePath("")}
        Dim previous = HttpContext.Current
        Try
            HttpContext.Current = New HttpContext(New SiteHost.TestWorkerRequest("NinjaAutoprovEditor/admin/p.aspx", "", Nothing, Nothing, "127.0.0.1"))
            Return String.Join("|", paths) & "|" & Common.GetAutoprovURL(Common.GetAutoprovUrlCaller.NinjaAutoprov) & "|" &
                Common.GetAutoprovURL(Common.GetAutoprovUrlCaller.NinjaAutoprovEditor)
        Finally
            HttpContext.Current = previous
        End Try
    End Function

#End Region

#Region "Resources"
    ''' <summary>Every text of the German and French licence page resources, and the signing certificate of res_files.</summary>
    <Fact>
    Public Sub ResourcesJob()
        For Each resourceType In {GetType(Global.Resources.res_1031), GetType(Global.Resources.res_1036)}
            For Each p In resourceType.GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static).Where(Function(x) x.PropertyType Is GetType(String))
                Assert.False(String.IsNullOrEmpty(CStr(p.GetValue(Nothing))), resourceType.Name & "." & p.Name)
            Next
        Next
        Assert.NotEqual(Global.Resources.res_1031.license_div_loading, Global.Resources.res_1036.license_div_loading)
        Dim pfx = Path.Combine(Path.GetDirectoryName(GetType(LibraryTests).Assembly.Location), "..", "..", "Resources", "signtool_certificate.pfx")
        Assert.Equal(File.ReadAllBytes(pfx), Global.Resources.res_files.signtool_certificate)
    End Sub
#End Region

End Class
