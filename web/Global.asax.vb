''' <summary>
''' The application class of Global.asax: Application_Start sets the library going.
''' </summary>
Public Class Global_asax
    Inherits System.Web.HttpApplication

    Sub Application_Start(sender As Object, e As EventArgs)
        HelpersAutoprov.Application.SetDbConnectionsII(False)
        HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_NinjaToolsHelper", False)
        HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_License", False)
        Dim lic As HelpersAutoprov.XLicense.Lic = Application("Application_License")
        If AutoprovLibs.v2.Config.GetConfig(False).AppCheckDB Then
            HelpersAutoprov.Queries.CheckDB.CheckDbTables(lic.serverType, lic.Licensing.Enabled, lic.Licensing.UseInternRequest)
            HelpersAutoprov.Queries.CheckDB.CheckDefaultConfig()
            HelpersAutoprov.Queries.CheckDB.CheckDefaultAgent()
        End If
        HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_Profiles", False)
        HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_BrandParamSalts", False)
        HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_PollData", False)
    End Sub

End Class

Namespace ASP
    ''' <summary>The type name that a web-site build gives Global.asax; pages name it.</summary>
    Public Class global_asax
        Inherits Global.Global_asax
    End Class
End Namespace
