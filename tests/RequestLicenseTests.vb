Imports Xunit
Imports HelpersObnorelPublic

''' <summary>
''' requestLicense.aspx with intern requests (Licensing.UseInternRequest): a key requested, updated and
''' removed through the site, and the errors the page checks; then the same against a remote licence server (services.aspx?phone_licensing). The licensing tables come from the schema check
''' with licensing and intern requests on; the profiles (ninja_schemes rows "rltest_*") are written here.
''' </summary>
Public Class RequestLicenseTests

    Private Const TypeName As String = "Tests.RequestLicenseTests, Tests"

    Private Shared Function Run(name As String) As String
        SiteHost.Site().Request("none.aspx")
        Return SiteHost.Site().Run(TypeName, name)
    End Function

    ''' <summary>The LicenseKeys or Errors element of the page's answer.</summary>
    Private Shared Function Answer(query As String, Optional remoteAddress As String = "127.0.0.1") As XElement
        Dim text As String = SiteHost.Site().Request("requestLicense.aspx", query, Nothing, Nothing, remoteAddress).Text
        Return XDocument.Parse(text).Root.Elements().Single()
    End Function

    Private Shared Function ErrorCode(query As String, Optional remoteAddress As String = "127.0.0.1") As String
        Dim x As XElement = Answer(query, remoteAddress)
        Assert.Equal("Errors", x.Name.LocalName)
        Return x.Element("ErrorCode").Value
    End Function

    Private Shared Function B64(text As String) As String
        Return Uri.EscapeDataString(Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(text)))
    End Function

    Private Shared Function RequestQuery(sid As String, cunr As String, invnr As String, Optional extra As String = "&qty=3") As String
        Return String.Format("type=request_license&sid={0}&cunr={1}&invnr={2}&firstname={3}&lastname={4}&company={5}{6}",
                             sid, B64(cunr), B64(invnr), B64("Jörg"), B64("Muster"), B64("Muster & Söhne"), extra)
    End Function

    ''' <summary>
    ''' A test request answers a key and saves nothing; a request answers a key kept with the customer and
    ''' invoice numbers and counter, and is refused when repeated; the key (typed with dashes) updated and removed.
    ''' </summary>
    <Fact>
    Public Sub InternRequestUpdateAndRemoveOfAKey()
        Assert.Equal("", Run("SetUpIntern"))
        Try
            Dim test As XElement = Answer(RequestQuery("rltest_active", "7107-1001", "INV-1001", "&qty=3&test=1"))
            Assert.Equal(20, test.Element("LicenseKey").Value.Length)
            Assert.Equal("True", test.Element("TestRequest").Value)
            Assert.Equal("", Run("Keys"))

            Dim x As XElement = Answer(RequestQuery("rltest_active", "7107-1001", "INV-1001"))
            Assert.Equal("LicenseKeys", x.Name.LocalName)
            Assert.Equal("request_license", x.Element("RequestType").Value)
            Assert.Equal("Muster & Söhne", x.Element("Company").Value)
            Dim key As String = x.Element("LicenseKey").Value
            Assert.Equal(20, key.Length)
            Assert.Equal(key, x.Element("LicenseKeyFormated").Value.Replace("-", ""))
            Assert.Equal("7107-1001|INV-1001|3|Jörg|rl_customer|3", Run("Keys"))

            Assert.Equal("601", ErrorCode(RequestQuery("rltest_active", "7107-1001", "INV-1001")))

            x = Answer("type=update_license&qty=5&aid=" & x.Element("LicenseKeyFormated").Value)
            Assert.Equal(key, x.Element("LicenseKey").Value)
            Assert.Equal("INV-1001", x.Element("InvoiceNumber").Value)
            Assert.Equal("7107-1001|INV-1001|5|Jörg|rl_customer|5", Run("Keys"))

            x = Answer("type=remove_license&aid=" & key)
            Assert.Equal("remove_license", x.Element("RequestType").Value)
            Assert.Equal("", Run("Keys"))
            Assert.Equal("212", ErrorCode("type=update_license&qty=5&aid=" & key))
        Finally
            LicensePageTests.Run("Unlicensed")
        End Try
    End Sub

    ''' <summary>Each check of the query and of the profile answers its error code; a missing quantity is one of them.</summary>
    <Fact>
    Public Sub QueryAndProfileErrorsAnswerTheirCode()
        Assert.Equal("", Run("SetUpIntern"))
        Try
            Assert.Equal("102", ErrorCode("type=request"))
            Assert.Equal("321", ErrorCode(RequestQuery("rltest_active", "7107-1002", "INV-1002", "")))
            Assert.Equal("211", ErrorCode("type=remove_license&aid=-"))
            Assert.Equal("353", ErrorCode(RequestQuery("rltest_active", "7107-1002", "INV-1002").Replace("&invnr=", "&invnr=%21%21")))
            Assert.Equal("301", ErrorCode(RequestQuery("rltest_active", "", "INV-1002")))
            Assert.Equal("311", ErrorCode(RequestQuery("rltest_active", "7107-1002", "")))
            Assert.Equal("111", ErrorCode(RequestQuery("", "7107-1002", "INV-1002")))
            Dim x As XElement = Answer(RequestQuery("rltest_unknown", "7107-1002", "INV-1002"))
            Assert.Equal("501", x.Element("ErrorCode").Value)
            Assert.Equal("Profile not found", x.Element("ErrorString").Value)
            Assert.Equal("503", ErrorCode(RequestQuery("rltest_inactive", "7107-1002", "INV-1002")))
            Assert.Equal("511", ErrorCode(RequestQuery("rltest_nobrand", "7107-1002", "INV-1002")))
            Assert.Equal("507", ErrorCode(RequestQuery("rltest_expired", "7107-1002", "INV-1002")))
            Assert.Equal("", Run("Keys"))
        Finally
            LicensePageTests.Run("Unlicensed")
        End Try
    End Sub

    ''' <summary>
    ''' The licence gates the page: unlicensed the service is disabled; a restricted licence refuses other
    ''' addresses; a licence without customer GUID, or none readable, is refused too.
    ''' </summary>
    <Fact>
    Public Sub LicenceGatesTheService()
        Try
            LicensePageTests.Run("Unlicensed")
            Assert.Equal("100", ErrorCode(RequestQuery("rltest_active", "7107-1003", "INV-1003")))
            Run("Restricted")
            Dim x As XElement = Answer(RequestQuery("rltest_active", "7107-1003", "INV-1003"))
            Assert.Equal("101", x.Element("ErrorCode").Value)
            Assert.Contains("Remote IP: ""127.0.0.1""", x.Element("ErrorString").Value)
            Assert.Equal("102", ErrorCode("type=", "10.1.1.1"))
            Run("NoCustomerGUID")
            Assert.Equal("109", ErrorCode(RequestQuery("rltest_active", "7107-1003", "INV-1003")))
            Run("NoLicence")
            Assert.Equal("1011", ErrorCode(RequestQuery("rltest_active", "7107-1003", "INV-1003")))
        Finally
            LicensePageTests.Run("Unlicensed")
        End Try
    End Sub

    ''' <summary>
    ''' Against a remote licence server: the page asks another instance's services.aspx?phone_licensing
    ''' (reached over HTTP through Licensing.RequestURL, which points at this machine) for the key, keeps the key in
    ''' its own store, and has it updated and removed on both sides. A licence server that answers an HTTP error, or
    ''' none that answers at all, gives error 1500 and changes nothing.
    ''' </summary>
    <Fact>
    Public Sub RemoteRequestUpdateAndRemoveOfAKey()
        Assert.Equal("", Run("SetUpIntern"))
        Try
            Assert.Equal("LicenseKeys:7107-2001|INV-2001|3|Jörg||3 LicenseKeys:7107-2001|INV-2001|5|Jörg||5 Errors1500:7107-2001|INV-2001|5|Jörg||5 " &
                         "LicenseKeys: Errors:212 Errors1500:", Run("RemoteRequests"))
        Finally
            LicensePageTests.Run("Unlicensed")
        End Try
    End Sub

    ' In the hosted site.

    Private Shared Sub SetLicence(enabled As Boolean, remoteIP As String, customerGUID As String)
        Dim lic As New HelpersAutoprov.XLicense.Lic
        lic.customerGUID = customerGUID
        lic.saltKey = "rl_salt"
        lic.Licensing.Enabled = enabled
        lic.Licensing.RequestRemoteIPs.Add(remoteIP)
        lic.Licensing.UseInternRequest = True
        HttpContext.Current.Application("Application_License") = lic
    End Sub

    ''' <summary>The licensing tables, the rltest profiles without keys or requests, and a licence for intern requests.</summary>
    Public Shared Function SetUpIntern() As String
        HelpersAutoprov.Queries.CheckDB.CheckDbTables(Nothing, True, True)
        SQL2.ExecuteCommand("DELETE FROM ninja_schemes WHERE GUID LIKE 'rltest%'")
        SQL2.ExecuteCommand("DELETE FROM ninja_keys_license_codes WHERE SchemeGUID LIKE 'rltest%'")
        SQL2.ExecuteCommand("DELETE FROM ninja_keys_request_license WHERE SchemeGUID LIKE 'rltest%'")
        For Each s In {New With {.GUID = "rltest_active", .Active = 1, .BrandID = 7, .ValidUntil = New Date(1899, 12, 31)},
                       New With {.GUID = "rltest_inactive", .Active = 0, .BrandID = 7, .ValidUntil = New Date(1899, 12, 31)},
                       New With {.GUID = "rltest_nobrand", .Active = 1, .BrandID = 0, .ValidUntil = New Date(1899, 12, 31)},
                       New With {.GUID = "rltest_expired", .Active = 1, .BrandID = 7, .ValidUntil = Today.AddDays(-1)}}
            Dim fields As New List(Of SQL2.FieldValue) From {
                New SQL2.FieldValue("Description", s.GUID), New SQL2.FieldValue("active", s.Active), New SQL2.FieldValue("isBrand", 0),
                New SQL2.FieldValue("brandId", s.BrandID), New SQL2.FieldValue("validUntil", s.ValidUntil), New SQL2.FieldValue("Deleted", 0)}
            If Not SQL2.SaveRow("ninja_schemes", fields, "GUID", s.GUID, True) Then Return "profile not saved"
        Next
        SetLicence(True, "*", "rl_customer")
        Return ""
    End Function

    ''' <summary>
    ''' The keys of the rltest profiles, "CustomerNumber|InvoiceNumber|LicenseCounter|Firstname|CustomerGUID|"
    ''' followed by the quantity of the intern request of the same key.
    ''' </summary>
    Public Shared Function Keys() As String
        Dim rows As New List(Of String)
        For Each r As DataRow In SQL2.GetDataTable("SELECT K.*, R.Quantity FROM ninja_keys_license_codes K LEFT JOIN ninja_keys_request_license R ON R.LicenseKey=K.LicenseKey WHERE K.SchemeGUID LIKE 'rltest%'", Nothing).Rows
            rows.Add(String.Join("|", r("CustomerNumber"), r("InvoiceNumber"), r("LicenseCounter"), r("Firstname"), r("CustomerGUID"), r("Quantity")))
        Next
        Return String.Join(";", rows)
    End Function

    ''' <summary>
    ''' A request, an update and a remove of the page, each answered by the licence server through a small HTTP
    ''' bridge that hands the POST to the site's services.aspx under the licence server's own licence.
    ''' </summary>
    Public Shared Function RemoteRequests() As String
        Dim ctx As HttpContext = HttpContext.Current, app = ctx.Application
        Dim url As String = SiteHost.FreeUrl()
        SetLicence(True, "*", "rl_customer")
        Dim lic As HelpersAutoprov.XLicense.Lic = app("Application_License")
        lic.Licensing.UseInternRequest = False
        lic.Licensing.RequestURL = url & "services.aspx?phone_licensing"
        Dim server As New HelpersAutoprov.XLicense.Lic
        server.Licensing.Enabled = True
        server.Licensing.UseInternRequest = True
        Dim failing As Boolean = False

        Dim listener = SiteHost.Serve(url, Function(path, query, body)
                                               If failing Then Return New SiteHost.Response With {.Status = 500, .Body = {}}
                                               app("Application_License") = server
                                               Dim answer = New SiteHost().Request(path, query, body, "application/octet-stream")
                                               app("Application_License") = lic
                                               Return answer
                                           End Function)
        Dim steps As New List(Of String)
        Dim page = Function(query As String) As XElement
                       Dim text As String = New SiteHost().Request("requestLicense.aspx", query).Text
                       HttpContext.Current = ctx
                       Return XDocument.Parse(text).Root.Elements().Single()
                   End Function
        Dim unreachable = Function(query As String) "Errors" & page(query).Element("ErrorCode").Value & ":" & Keys()
        Using listener
            Dim x As XElement = page(RequestQuery("rltest_active", "7107-2001", "INV-2001"))
            Dim key As String = x.Element("LicenseKey").Value
            steps.Add(x.Name.LocalName & ":" & Keys())
            steps.Add(page("type=update_license&qty=5&aid=" & key).Name.LocalName & ":" & Keys())
            failing = True
            steps.Add(unreachable("type=update_license&qty=7&aid=" & key))
            failing = False
            steps.Add(page("type=remove_license&aid=" & key).Name.LocalName & ":" & Keys())
            steps.Add("Errors:" & page("type=remove_license&aid=" & key).Element("ErrorCode").Value)
        End Using
        steps.Add(unreachable(RequestQuery("rltest_active", "7107-2002", "INV-2002")))
        Return String.Join(" ", steps)
    End Function

    Public Shared Function Restricted() As String
        SetLicence(True, "10.1.1.1", "rl_customer")
        Return ""
    End Function

    Public Shared Function NoCustomerGUID() As String
        SetLicence(True, "*", "")
        Return ""
    End Function

    Public Shared Function NoLicence() As String
        HttpContext.Current.Application("Application_License") = "no licence"
        Return ""
    End Function

End Class
