Imports System.Text
Imports Xunit
Imports HelpersAutoprov

''' <summary>The parameter lists, through Params, PhoneParams and XmlParams2 as the program calls them.</summary>
Public Class ParamsTests
    Private Const T As String = "Tests.ParamsTests, Tests"
    Private Shared ReadOnly NL As String = Environment.NewLine

    ''' <summary>Editor text and stored params merged with the skip list and the base_params.xml defaults; a phone's three layers merged.</summary>
    <Fact>
    Public Sub ParameterListsJob()
        Assert.Equal("\SkipList=\DesktopSharing\Enabled=NEVER::\Tapi\Enabled=NEVER|\DesktopSharing\Enabled=0|\Tapi\Enabled=0|\WebApp\Url=http://prov.example/|#14#" &
                     "\Tapi\Enabled=1|\SkipList=\Tapi\Enabled=EXISTS::\P2PEncryption\Enabled=NEVER|\Custom=x|\Url=http://prov.example/#" &
                     "\SkipList=\Tapi\Enabled=NEVER::\P2PEncryption\Enabled=EXISTS|#\SkipList=\Tapi\Enabled=NEVER|",
                     SiteHost.Site().Run(T, "ParameterListsRun"))
    End Sub

    Public Shared Function ParameterListsRun() As String
        XmlParams.getGroups(True, "") ' the template copied from the site's App_Data into the data folder
        Dim app = HttpContext.Current.Application
        app("Application_License") = New XLicense.Lic With {.autoprovURL = "http://prov.example/"}
        Try
            Dim editor = "\Tapi\Enabled=1" & NL & "; a comment" & NL & "\WebApp\Url=%license_prov_uri%" & NL &
                         "\SkipList=\DesktopSharing\Enabled=DEFAULTVALUE::\Tapi\Enabled=NEVER"
            Dim merged = Params.getParams(editor, "\Tapi\Enabled=0" & NL & "\DesktopSharing\Enabled=1", "")
            ' every other template name is added to the skip list as ALWAYS
            Dim always = RegularExpressions.Regex.Matches(merged, "=ALWAYS").Count

            Dim apr = PhoneParams.GetDbAprParams("\Tapi\Enabled=0" & NL & "\SkipList=\Tapi\Enabled=NEVER::\P2PEncryption\Enabled=NEVER",
                                                 "\Tapi\Enabled=1" & NL & "\Url=%license_prov_uri%", "\Custom=x")
            PhoneParams.SetAprSkipValue(apr, Params.GetParamString(Params.Parameter.Tapi__Enabled, False), Enums.SkipListValue.Exists)

            ' a skip list that SetSkipValue made, read back alone; one stored with a trailing "::"
            Dim skip = "\SkipList=\Tapi\Enabled=NEVER"
            Params.SetSkipValue(skip, "\P2PEncryption\Enabled", "EXISTS", True)
            Return RegularExpressions.Regex.Replace(merged & "#" & always & "#" & PhoneParams.SerializeAprParams(apr) & "#" & Params.getParams(skip, "", "") & "#" &
                                                    Params.getParams("\SkipList=\Tapi\Enabled=NEVER::", "", ""), "::[^:|]*=ALWAYS", "")
        Finally
            app("Application_License") = New XLicense.Lic()
        End Try
    End Function

    ''' <summary>Editing a list: set, serialize, skip values, overwrite and skip-list concatenation.</summary>
    <Fact>
    Public Sub EditingParameterLists()
        ' SetParamValue compares names case-sensitively and drops "=" a value starts with
        Dim sb As New StringBuilder("\A=1|\a=2|\B==3|")
        Params.SetParamValue(sb, "\A", "9", False, Params.paramsListDelimiter.ParamsSeparator)
        Assert.Equal("\A=9|\a=2|\B=3|", sb.ToString())
        Params.SetParamValue(sb, "\C", "4", True, Params.paramsListDelimiter.ParamsSeparator)
        Assert.Equal("\A=9|\a=2|\B=3|\C=4|", sb.ToString())
        Assert.Equal("9", Params.GetParamValue("\A=9" & NL & "\a=2", "\a", Params.paramsListDelimiter.LineBreak))

        ' serializeParams keeps a set value unless told to overwrite, fills an empty one, adds a missing one
        Dim p = "\A=1" & NL & "\B=" & NL & "loose"
        Params.serializeParams(p, "\A=", "5", False, False)
        Assert.Equal("\A=1|\B=|loose", p)
        Params.serializeParams(p, "\B=", "6", False, False)
        Params.serializeParams(p, "\A=", "5", True, False)
        Params.serializeParams(p, "\C=", "7", False, True)
        Assert.Equal("\A=5|\B=6|loose|\C=7", p)

        ' SetSkipValue works on the value with or without its prefix
        Dim skip = "\SkipList=\A=ALWAYS::\B=NEVER"
        Params.SetSkipValue(skip, "\B", "EXISTS", False)
        Params.SetSkipValue(skip, "\C", "NOEXISTS", True)
        Assert.Equal("\SkipList=\A=ALWAYS::\B=EXISTS::\C=NOEXISTS", skip)

        ' OverwriteParams merges both skip lists (new entries win) into one "\SkipList=" entry
        Assert.Equal("\SkipList=\B=NEVER::\A=ALWAYS|\B=2|\C=3|\A=1|",
                     Params.OverwriteParams("\SkipList=\A=ALWAYS::\B=ALWAYS|\A=1|\B=1", "\SkipList=\B=NEVER|\B=2|\C=3"))
        Assert.Equal("\SkipList=\B=NEVER::\A=ALWAYS", Params.ConcatSkipList("\A=ALWAYS::\B=ALWAYS", "\B=NEVER"))
        Assert.Equal("\System\Codecs\1080LicenseCount=", Params.GetParamString(Params.Parameter.System__Codecs__1080LicenseCount, True))

        ' PhoneParams: 03 over 02 over 01; a skip value is set only on a name already listed
        Dim apr = PhoneParams.MergeParams("\A=1" & NL & "\B=2", "\B=5" & NL & "\C=6", "\a=9" & NL & "\SkipList=\A=ALWAYS")
        PhoneParams.SetAprSkipValue(apr, "\Z", Enums.SkipListValue.Never)
        PhoneParams.SetAprSkipValue(apr, "\A", Enums.SkipListValue.NotSet)
        Assert.Equal("\A=9|\B=5|\SkipList=\A=ALWAYS|\C=6", PhoneParams.SerializeAprParams(apr))
        PhoneParams.SetAprSkipValue(apr, "\A", Enums.SkipListValue.DefaultValue)
        Assert.Equal("\A=DEFAULTVALUE", PhoneParams.GetAprParamValue(apr, "\skiplist"))

        Assert.Equal("a=1" & NL & "b=3" & NL & "c=4" & NL, XmlParams2.overwriteParams("a=1" & NL & "b=2" & NL & "x", "b=3" & NL & "c=4").ToString())
    End Sub

End Class
