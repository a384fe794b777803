Imports Xunit

Public Class StartTests
    ''' <summary>Application_Start loads the DB connections from config.ini, NinjaTools and the licence (none here: unlicensed).</summary>
    <Fact>
    Public Sub ApplicationStartSetsTheLibraryGoing()
        Dim site = SiteHost.Site()
        Assert.Equal(404, site.Request("none.aspx").Status)
        Assert.Equal("1|True|False", site.Run("Tests.StartTests, Tests", "State"))
    End Sub

    ''' <summary>The start checks the database only when config.ini's AppCheckDB is set: a dropped table stays dropped without it.</summary>
    <Fact>
    Public Sub StartChecksTheDatabaseOnlyWithAppCheckDB()
        SiteHost.Site().Request("none.aspx")
        Assert.Equal("False|True", SiteHost.Site().Run("Tests.StartTests, Tests", "StartWithAndWithoutCheck"))
    End Sub

    Public Shared Function State() As String
        Dim app = HttpContext.Current.Application
        Return String.Format("{0}|{1}|{2}", CType(app("AppDbConnections"), IList).Count,
                             TypeOf app("Application_NinjaToolsHelper") Is NinjaTools.NinjaComTools,
                             CType(app("Application_License"), HelpersAutoprov.XLicense.Lic).Licensing.Enabled)
    End Function

    Public Shared Function StartWithAndWithoutCheck() As String
        Dim config = AutoprovLibs.v2.Config.GetConfig(True)
        Dim found As New List(Of Boolean)
        Try
            For Each check As Boolean In {False, True}
                HelpersObnorelPublic.SQL2.ExecuteCommand("DROP TABLE IF EXISTS ninja_autobackup")
                config.AppCheckDB = check
                AutoprovLibs.v2.Config.SaveConfig(config)
                Call New Global_asax().Application_Start(Nothing, EventArgs.Empty)
                found.Add(HelpersObnorelPublic.SQL2.GetDataTable("SHOW TABLES LIKE 'ninja_autobackup'", Nothing).Rows.Count = 1)
            Next
        Finally
            config.AppCheckDB = True
            AutoprovLibs.v2.Config.SaveConfig(config)
            HelpersAutoprov.Queries.CheckDB.CheckDbTables(Nothing, False, False)
        End Try
        Return String.Join("|", found)
    End Function
End Class
