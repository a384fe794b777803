Imports Xunit

Public Class StartTests
    ''' <summary>Application_Start loads the DB connections from config.ini, NinjaTools and the licence (none here: unlicensed).</summary>
    <Fact>
    Public Sub ApplicationStartSetsTheLibraryGoing()
        Dim site = SiteHost.Site()
        Assert.Equal(404, site.Request("none.aspx").Status)
        Assert.Equal("1|True|False", site.Run("Tests.StartTests, Tests", "State"))
    End Sub

    Public Shared Function State() As String
        Dim app = HttpContext.Current.Application
        Return String.Format("{0}|{1}|{2}", CType(app("AppDbConnections"), IList).Count,
                             TypeOf app("Application_NinjaToolsHelper") Is NinjaTools.NinjaComTools,
                             CType(app("Application_License"), HelpersAutoprov.XLicense.Lic).Licensing.Enabled)
    End Function
End Class
