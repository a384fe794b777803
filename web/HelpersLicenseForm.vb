Namespace HelpersLicenseForm

    ''' <summary>
    ''' The host that opened the licence page (query item "window", by name).
    ''' </summary>
    Public Enum ParentWindow
        Softphone = 0
        TfrmSettingsEditor = 1
        VoipSwitch = 2
    End Enum

    ''' <summary>
    ''' The commands the page and the handlers give the softphone host through BuildXmlSoftphoneApi.
    ''' </summary>
    Public Enum SoftphoneApiResponses
        APR
        Shutdown
        Softphone_Activate
        Softphone_ActivateDemo
        Softphone_Render
        Softphone_Start
    End Enum

    ''' <summary>
    ''' The licence page's query string, which every handler call repeats: sessionid, lic (the
    ''' phone's LICID), sch (scheme GUID), aid (licence key), cunr (customer number), lcid, window
    ''' and isdemo=1. The scheme and its parameters come from the cached profiles.
    ''' </summary>
    Public Class RequestUrlParams
        Public SessionID As String
        Public LicID As String
        Public LicID_Left As String
        Public scheme As AutoprovLibs.v2.Structures.DB.Scheme
        Public schemeParams As List(Of HelpersAutoprov.PhoneParams.AprParam)
        Public BrandID As Integer
        Public LicenseKey As String
        Public CuNr As String
        Public LCID As Integer
        Public Window As ParentWindow
        Public isDemo As Boolean

        Public Sub New(request As System.Web.HttpRequest, defaultLcid As Integer)
            Dim qs As System.Collections.Specialized.NameValueCollection = request.QueryString
            SessionID = qs("sessionid") & ""
            LicID = qs("lic") & ""
            LicID_Left = ""
            HelpersAutoprov.LICID.ParseLICID(LicID, LicID_Left)
            LicenseKey = qs("aid") & ""
            CuNr = qs("cunr") & ""
            LCID = IIf(IsNumeric(qs("lcid")), qs("lcid"), defaultLcid)
            [Enum].TryParse(qs("window"), True, Window)
            isDemo = (qs("isdemo") = "1")

            Dim profile As AutoprovLibs.v2.Structures.AutoprovProfile = HelpersAutoprov.Profiles.GetProfile(qs("sch") & "")
            scheme = profile.Scheme
            BrandID = scheme.brandId
            schemeParams = HelpersAutoprov.PhoneParams.GetDbAprParams(profile.NameParams, profile.NumParams, "")
        End Sub
    End Class

End Namespace
