Imports Xunit
Imports HelpersObnorelPublic
Imports System.Text.RegularExpressions

''' <summary>
''' licensing/default/license.aspx and its handlers through the site. The schemes (ninja_schemes
''' rows "lptest_*"), their keys and the phones "LPTEST-*" are written here; the licence (TrialDays 30) is put
''' into application state and taken out again at the end of each test.
''' </summary>
Public Class LicensePageTests

    Private Const TypeName As String = "Tests.LicensePageTests, Tests"
    Private Const KeyRegistered As String = "AAAA0000000000000001"  ' lptest_plain, customer 7107-LP1001, 3 seats
    Private Const KeyInactive As String = "AAAA0000000000000002"    ' lptest_plain, inactive
    Private Const KeyBrandAlt As String = "AAAA0000000000000003"    ' lptest_brand, brand 151 (an alternative brand ID)
    Private Const KeyBrandOther As String = "AAAA0000000000000004"  ' lptest_brand, brand 999
    Private Const KeyOtherScheme As String = "AAAA0000000000000005" ' lptest_other

    Friend Shared Function Run(name As String, Optional arg As String = Nothing) As String
        SiteHost.Site().Request("none.aspx")
        Return SiteHost.Site().Run(TypeName, name, arg)
    End Function

    Private Shared Function Query(lic As String, sch As String, Optional extra As String = "") As String
        Return String.Format("sessionid=S1&lic={0}&sch={1}{2}", lic, sch, extra)
    End Function

    Private Shared Function Page(query As String) As String
        Return Request("licensing/default/license.aspx", query)
    End Function

    Private Shared Function Request(path As String, query As String) As String
        Dim answer = SiteHost.Site().Request(path, query)
        Assert.True(answer.Status = 200, answer.Text)
        Return answer.Text
    End Function

    ''' <summary>A handler's JSON answer: ResponseStatus, and the APR decrypted to its text ("" when none).</summary>
    Private Shared Function Handler(name As String, query As String, Optional customerNumber As String = Nothing, Optional licenseKey As String = Nothing) As Tuple(Of Integer, String, String)
        If licenseKey IsNot Nothing Then query &= "&data=" & Uri.EscapeDataString(String.Format("{{""CustomerNumber"":""{0}"",""LicenseKey"":""{1}""}}", customerNumber, licenseKey))
        Dim text As String = Request("licensing/handlers/" & name & ".ashx", query)
        Dim status As Integer = CInt(Regex.Match(text, """ResponseStatus"":(\d+)").Groups(1).Value)
        Dim apr As String = ""
        Dim b64 As String = Regex.Match(text, """LicenseKey"":""([^""]*)""").Groups(1).Value
        If b64 > "" Then
            Dim buf() As Byte = Convert.FromBase64String(b64), plain(buf.Length - 1) As Byte
            Call New NinjaTools.NinjaComTools().DecryptBuffer(buf, plain, "", NinjaTools.BufferCryptType.AES)
            apr = System.Text.Encoding.UTF8.GetString(plain)
            Assert.Contains("\u003cCommand\u003eAPR\u003c/Command\u003e", text)
        End If
        Return Tuple.Create(status, apr, text)
    End Function

    ''' <summary>The value of the page's input with this ID.</summary>
    Private Shared Function Value(html As String, id As String) As String
        Return Regex.Match(Regex.Match(html, "<input[^>]*id=""" & id & """[^>]*>").Value, "value=""([^""]*)""").Groups(1).Value
    End Function

    Private Shared Function AprKey(apr As String) As String
        Return Regex.Match(apr, "\\License\\Key=(\w*)").Groups(1).Value
    End Function

    ''' <summary>
    ''' A phone without key sees the new-trial panel (English, German); the trial handler makes a
    ''' 30-day trial key, registers the phone and answers its APR; the page then shows the trial still valid with
    ''' its key for the re-register button, and, once the key has expired, the expired panel with a demo APR.
    ''' </summary>
    <Fact>
    Public Sub TrialNewValidAndExpired()
        Assert.Equal("", Run("SetUp"))
        Try
            Dim q As String = Query("LPTEST-PC01-0001", "lptest_plain")
            Dim html As String = Page(q)
            Assert.Contains("id=""div_page_license_trial_new""", html)
            Assert.Contains("Try the full version free of charge for 30 days.", html)
            Assert.Contains("../handlers/license_activate_new_trial.ashx?" & q, html)
            Assert.DoesNotContain("id=""div_page_license_trial_not_expired""", html)
            Assert.Contains("Testen Sie die Vollversion 30 Tage lang kostenlos.", Page(q & "&lcid=1031"))

            Dim trial = Handler("license_activate_new_trial", q)
            Assert.Equal(9001, trial.Item1)
            Dim key As String = AprKey(trial.Item2)
            Assert.Equal(20, key.Length)
            Assert.Contains("\License\IsTestKey=1", trial.Item2)
            Assert.Equal(key & "|0", Run("PhoneKeys", "LPTEST-PC01-0001"))

            html = Page(q)
            Assert.Contains("id=""div_page_license_trial_not_expired""", html)
            Assert.Contains("Your trial version is still valid for 29 days", html)
            Assert.Equal(key, Value(html, "hid_stillValidTrial_licenseKey"))
            Assert.Contains("Ihre Testversion ist noch 29 Tage", Page(q & "&lcid=1031"))

            Assert.Equal("", Run("ExpireTrials"))
            html = Page(q)
            Assert.Contains("id=""div_page_license_trial_expired""", html)
            Assert.Contains("Your trial version expired 1 day, 1 hour and 1 minute ago.", html)
            Assert.Equal("1", Value(html, "hid_disableSoftphoneApiStart"))
            Assert.True(Value(html, "hid_License").Length > 0)
        Finally
            Run("Unlicensed")
        End Try
    End Sub

    ''' <summary>A missing session ID, LICID, an unknown scheme and a scheme without brand are reported, localized.</summary>
    <Fact>
    Public Sub QueryStringErrors()
        Assert.Equal("", Run("SetUp"))
        Try
            Dim html As String = Page("lic=LPTEST-PC09-0001&sch=lptest_plain")
            Assert.Contains(".html('The session ID is missing.')", html)
            Assert.Contains("$('#div_wrapper').hide();", html)
            Assert.Contains(".html('Die Lizenz-ID des Telefons fehlt.')", Page("sessionid=S1&sch=lptest_plain&lcid=1031"))
            Assert.Contains(".html('The profile was not found.')", Page(Query("LPTEST-PC09-0001", "lptest_none")))
            Assert.Contains(".html('The brand ID is missing.')", Page(Query("LPTEST-PC09-0001", "lptest_nobrand")))
            Assert.DoesNotContain("$('#div_wrapper').hide();", Page(Query("LPTEST-PC09-0001", "lptest_plain")))
        Finally
            Run("Unlicensed")
        End Try
    End Sub

    ''' <summary>
    ''' A phone registered on a key (customer number typed without 7107-), then again; the
    ''' settings editor shows the counters and the hidden key; the phone unregistered gets a demo APR and frees
    ''' its seat.
    ''' </summary>
    <Fact>
    Public Sub RegisterSummaryAndUnregister()
        Assert.Equal("", Run("SetUp"))
        Try
            Dim q As String = Query("LPTEST-PC02-0001", "lptest_plain")
            Dim reg = Handler("license_register_phone", q, "LP1001", "AAAA-0000-0000-0000-0001")
            Assert.Equal(9001, reg.Item1)
            Assert.Equal(KeyRegistered, AprKey(reg.Item2))
            Assert.Contains("\License\CustomerNumber=7107-LP1001", reg.Item2)
            Assert.Equal(9003, Handler("license_register_phone", q, "7107-LP1001", KeyRegistered).Item1)

            Dim html As String = Page(q & "&window=TfrmSettingsEditor&aid=" & KeyRegistered & "&cunr=LP1001")
            Assert.Contains("<span id=""val_summary_cnt_licenseCounter"">3</span>", html)
            Assert.Contains("<span id=""val_summary_cnt_registeredPhones"">1</span>", html)
            Assert.Contains("<span id=""val_summary_cnt_available"">2</span>", html)
            Assert.Equal("****-****-****-****-0001", Value(html, "tbox_licenseKey"))
            Assert.Equal("LP1001", Value(html, "tbox_customerNumber"))
            Assert.Equal(KeyRegistered, Value(html, "hid_licenseKey"))
            Assert.Contains("id=""div_page_license_form_deactivate""", html)
            Assert.Contains("../handlers/license_unregister_phone.ashx?", html)

            Dim unreg = Handler("license_unregister_phone", q, "7107-LP1001", KeyRegistered)
            Assert.Equal(9201, unreg.Item1)
            Assert.Contains("\License\IsDemo=1", unreg.Item2)
            Assert.Equal(KeyRegistered & "|1", Run("PhoneKeys", "LPTEST-PC02-0001"))
        Finally
            Run("Unlicensed")
        End Try
    End Sub

    ''' <summary>The register handler refuses an unknown key, a wrong customer, a key of another scheme or brand, a bad scheme brand ID and an inactive key.</summary>
    <Fact>
    Public Sub RegisterPhoneRefusals()
        Assert.Equal("", Run("SetUp"))
        Try
            Dim q As String = Query("LPTEST-PC03-0001", "lptest_plain")
            Assert.Equal(2279, Handler("license_register_phone", q, "LP1001", "AAAA0000000000009999").Item1)
            Assert.Equal(2023, Handler("license_register_phone", q, "LP9999", KeyRegistered).Item1)
            Assert.Equal(2151, Handler("license_register_phone", q, "LP1005", KeyOtherScheme).Item1)
            Assert.Equal(3031, Handler("license_register_phone", q, "LP1002", KeyInactive).Item1)
            Assert.Equal(2171, Handler("license_register_phone", Query("LPTEST-PC03-0001", "lptest_badbrand"), "LP1003", KeyBrandAlt).Item1)
            Dim brand As String = Query("LPTEST-PC03-0001", "lptest_brand")
            Assert.Equal(2277, Handler("license_register_phone", brand, "LP1004", KeyBrandOther).Item1)
            Assert.Equal(9001, Handler("license_register_phone", brand, "LP1003", KeyBrandAlt).Item1)
            Assert.Equal(KeyBrandAlt & "|0", Run("PhoneKeys", "LPTEST-PC03-0001"))
        Finally
            Run("Unlicensed")
        End Try
    End Sub

    ''' <summary>The demo handler gives a registered phone a demo APR and unregisters it; the trial handler refuses a trial to a phone with a brand licence.</summary>
    <Fact>
    Public Sub DemoAndTrialRefusal()
        Assert.Equal("", Run("SetUp"))
        Try
            Dim q As String = Query("LPTEST-PC04-0001", "lptest_plain")
            Assert.Equal(9001, Handler("license_register_phone", q, "LP1001", KeyRegistered).Item1)
            Dim trial = Handler("license_activate_new_trial", q)
            Assert.Equal(2281, trial.Item1)
            Assert.Equal("", trial.Item2)

            Dim demo = Handler("license_generate_demo", q, "LP1001", KeyRegistered)
            Assert.Equal(9201, demo.Item1)
            Assert.Contains("\License\IsDemo=1", demo.Item2)
            Assert.Contains("\License\Key=" & KeyRegistered, demo.Item2)
            Assert.Equal(KeyRegistered & "|1", Run("PhoneKeys", "LPTEST-PC04-0001"))
        Finally
            Run("Unlicensed")
        End Try
    End Sub

    ''' <summary>
    ''' A partner phone gets a new key, and the same key again on its next call; its status on the key
    ''' is registered, another phone's not, nor the phone once unregistered; an unknown or inactive key is refused by both.
    ''' </summary>
    <Fact>
    Public Sub PartnerRegistrationAndStatus()
        Assert.Equal("", Run("SetUp"))
        Try
            Dim q As String = Query("LPTEST-PC05-0001", "lptest_plain")
            Dim first = Handler("license_register_dalmetro", q)
            Assert.Equal(9001, first.Item1)
            Dim key As String = AprKey(first.Item2)
            Assert.Equal(key, AprKey(Handler("license_register_dalmetro", q).Item2))
            Assert.Equal(key & "|0", Run("PhoneKeys", "LPTEST-PC05-0001"))

            Assert.Equal(9501, Handler("license_dalmetro_get_status", q & "&aid=" & key).Item1)
            Assert.Equal(5001, Handler("license_dalmetro_get_status", Query("LPTEST-PC06-0001", "lptest_plain", "&aid=" & key)).Item1)
            Assert.Equal(9201, Handler("license_unregister_phone", q, "", key).Item1)
            Assert.Equal(5001, Handler("license_dalmetro_get_status", q & "&aid=" & key).Item1)
            For Each name In {"license_dalmetro_get_status", "license_register_dalmetro"}
                Assert.Equal(2279, Handler(name, q & "&aid=AAAA0000000000009999").Item1)
                Assert.Equal(2279, Handler(name, Query("LPTEST-PC05-0001", "lptest_other", "&aid=" & key)).Item1)
                Assert.Equal(3031, Handler(name, q & "&aid=" & KeyInactive).Item1)
            Next
        Finally
            Run("Unlicensed")
        End Try
    End Sub

    ' ---- run inside the site ----

    Public Shared Function SetUp() As String
        HelpersAutoprov.Queries.CheckDB.CheckDbTables(Nothing, True, True)
        SQL2.ExecuteCommand("DELETE FROM ninja_schemes WHERE GUID LIKE 'lptest%'")
        SQL2.ExecuteCommand("DELETE FROM ninja_params WHERE SchemeGUID LIKE 'lptest%'")
        SQL2.ExecuteCommand("DELETE FROM ninja_keys_license_codes WHERE SchemeGUID LIKE 'lptest%'")
        SQL2.ExecuteCommand("DELETE FROM ninja_keys_license_codes_phoneids WHERE PhoneId LIKE 'LPTEST%'")
        For Each s In {New With {.GUID = "lptest_plain", .IsBrand = 0, .BrandID = 700, .Params = "\CompilerValue\WebShopURL=http://shop.example/lp"},
                       New With {.GUID = "lptest_other", .IsBrand = 0, .BrandID = 700, .Params = ""},
                       New With {.GUID = "lptest_nobrand", .IsBrand = 0, .BrandID = 0, .Params = ""},
                       New With {.GUID = "lptest_brand", .IsBrand = 1, .BrandID = 150, .Params = "\Brand\BrandID=150" & Environment.NewLine & "\CompilerValue\License\Wizard\AlternativeBrandIDs=151;152"},
                       New With {.GUID = "lptest_badbrand", .IsBrand = 1, .BrandID = 150, .Params = "\Brand\BrandID=none"}}
            Dim fields As New List(Of SQL2.FieldValue) From {
                New SQL2.FieldValue("Description", s.GUID), New SQL2.FieldValue("active", 1), New SQL2.FieldValue("isBrand", s.IsBrand),
                New SQL2.FieldValue("brandId", s.BrandID), New SQL2.FieldValue("Deleted", 0)}
            If Not SQL2.SaveRow("ninja_schemes", fields, "GUID", s.GUID, True) Then Return "scheme not saved"
            Dim params As New List(Of SQL2.FieldValue) From {
                New SQL2.FieldValue("SchemeGUID", s.GUID), New SQL2.FieldValue("active", 1), New SQL2.FieldValue("paramsType", 9),
                New SQL2.FieldValue("messageType", 0), New SQL2.FieldValue("params", s.Params), New SQL2.FieldValue("Deleted", 0)}
            If Not SQL2.SaveRow("ninja_params", params, "GUID", s.GUID & "_params", True) Then Return "params not saved"
        Next
        For Each k In {New With {.Key = KeyRegistered, .Scheme = "lptest_plain", .CuNr = "7107-LP1001", .Brand = 700},
                       New With {.Key = KeyInactive, .Scheme = "lptest_plain", .CuNr = "LP1002", .Brand = 700},
                       New With {.Key = KeyBrandAlt, .Scheme = "lptest_brand", .CuNr = "LP1003", .Brand = 151},
                       New With {.Key = KeyBrandOther, .Scheme = "lptest_brand", .CuNr = "LP1004", .Brand = 999},
                       New With {.Key = KeyOtherScheme, .Scheme = "lptest_other", .CuNr = "LP1005", .Brand = 700}}
            If Not HelpersAutoprov.Queries2.NinjaLicensing.SaveLicense(False, "", "", "", "", k.CuNr, "INV", k.Scheme, k.Brand, Now, k.Key, 3, 1, False, Now, New Date(1899, 12, 31), "", "", "") Then Return "key not saved"
        Next
        HelpersAutoprov.Queries2.NinjaLicensing.DeactivateLicense(KeyInactive)
        HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_Profiles", True)

        Dim lic As New HelpersAutoprov.XLicense.Lic()
        lic.Licensing.Enabled = True
        lic.Licensing.TrialDays = 30
        lic.autoprovURL = "http://127.0.0.1:8080/"
        HttpContext.Current.Application("Application_License") = lic
        Return ""
    End Function

    Public Shared Function Unlicensed() As String
        HttpContext.Current.Application("Application_License") = New HelpersAutoprov.XLicense.Lic()
        Return ""
    End Function

    Public Shared Function ExpireTrials() As String
        Dim params As New Dictionary(Of String, Object) From {{"@validUntil", Now.AddDays(-1).AddHours(-1).AddMinutes(-1).AddSeconds(-30)}}
        SQL2.ExecuteCommand("UPDATE ninja_keys_license_codes SET ValidUntil=@validUntil WHERE SchemeGUID LIKE 'lptest%' AND IsTestKey=1", params)
        Return ""
    End Function

    ''' <summary>"LicenseKey|PhoneStatus" of the phone's entries.</summary>
    Public Shared Function PhoneKeys(phone As String) As String
        Dim rows As New List(Of String)
        For Each r As DataRow In SQL2.GetDataTable("SELECT LicenseKey, PhoneStatus FROM ninja_keys_license_codes_phoneids WHERE PhoneId=@phone", New Dictionary(Of String, Object) From {{"@phone", phone}}).Rows
            rows.Add(r("LicenseKey") & "|" & r("PhoneStatus"))
        Next
        Return String.Join(";", rows)
    End Function

End Class
