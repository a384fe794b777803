Imports System.IO
Imports System.Text
Imports Xunit
Imports HelpersAutoprov

''' <summary>
''' The NinjaTools wrapper, the APR of a branded and a plain scheme, and the phone's setup built
''' from a template the test makes (Setup.BuildPhoneSfx), run in the hosted site through SiteHost.Run.
''' </summary>
Public Class SetupTests

    Private Shared Function Run(name As String) As String
        SiteHost.Site().Request("none.aspx")
        Return SiteHost.Site().Run("Tests.SetupTests, Tests", name)
    End Function

    ''' <summary>Strings and buffers round-trip; the APR buffer holds the parameters and their count; a missing template gives its error.</summary>
    <Fact>
    Public Sub NinjaToolsEncryptsAndWritesKeyBuffers()
        Assert.Equal("x+y z|True|True|2|\A=new" & vbCrLf & "\B=keep" & vbCrLf & "\C=3|True|True", Run("NinjaTools"))
    End Sub

    ''' <summary>The APR of a branded scheme holds the three layers; a plain one the settings read from the scheme's parameters and the request's.</summary>
    <Fact>
    Public Sub GenerateAprForBrandedAndPlainSchemes()
        Assert.Equal("", Run("GenerateApr"))
    End Sub

    ''' <summary>The setup from the template that SetSoftwareTemplateInfo picks, with the APR at its end, unsigned and signed.</summary>
    <Fact>
    Public Sub BuildPhoneSfxUnsignedAndSigned()
        Assert.Equal("", Run("BuildSetup"))
    End Sub

    Public Shared Function NinjaTools() As String
        Dim r As New List(Of String)
        r.Add(HelpersNinjaTools.DecryptString(HelpersNinjaTools.EncryptString("x+y z", "salt"), "salt"))
        Dim data() As Byte = Encoding.UTF8.GetBytes("some buffer data")
        Dim enc() As Byte = HelpersNinjaTools.EncryptBuffer(data, "salt", Global.NinjaTools.BufferCryptType.TripleDES)
        r.Add(enc.Length = data.Length AndAlso Not enc.SequenceEqual(data))
        r.Add(HelpersNinjaTools.DecryptBuffer(enc, "salt", Global.NinjaTools.BufferCryptType.TripleDES).SequenceEqual(data))

        Dim template As String = Path.Combine(Environment.CurrentDirectory, "l9_template.apr")
        File.WriteAllText(template, "\A=old" & vbCrLf & "\B=keep")
        Dim err As String = "", count As Integer = 0
        Dim buff() As Byte = HelpersNinjaTools.GenerateKeyBuffer(err, count, template, "\A=new|;\X=comment|\C=3", "salt")
        r.Add(count)
        r.Add(Encoding.UTF8.GetString(HelpersNinjaTools.DecryptBuffer(buff, "salt", Global.NinjaTools.BufferCryptType.AES)))

        buff = HelpersNinjaTools.GenerateKeyBuffer(err, count, template & ".missing", "\A=new", "salt")
        r.Add(buff Is Nothing)
        r.Add(err.Contains("l9_template.apr.missing"))
        Return String.Join("|", r)
    End Function

    ''' <summary>The APR template at the path of the configuration table.</summary>
    Private Shared Sub MakeAprTemplate()
        Queries.CheckDB.CheckDefaultConfig()
        Dim dr As DataRow = HelpersObnorelPublic.SQL2.SELECT_ROW_FROM_TABLE("ninja_configuration", "Deleted=0", False)
        File.WriteAllText(dr("AprTemplatePath").ToString, "\Template\Version=1")
    End Sub

    Private Shared Function TestLicense(enableBranding As Boolean) As XLicense.Lic
        Dim lic As New XLicense.Lic()
        lic.enableBranding = enableBranding
        lic.autoprovURL = "http://autoprov.test/"
        lic.Brands.Add(New XLicense.LicBrand With {.BrandID = 150, .BrandName = "SetupTestBrand", .Enabled = True})
        Return lic
    End Function

    Public Shared Function GenerateApr() As String
        MakeAprTemplate()
        Dim problems As New List(Of String)
        Dim nl As String = Environment.NewLine
        Dim scheme As New AutoprovLibs.v2.Structures.DB.Scheme With {.GUID = "setup-test-scheme", .isBrand = True, .brandId = 150}

        Dim paramsE As String = "\WebApp\ParamSalt=scheme salt" & nl & "\Layer\E=1" & nl & "\Layer\Both=E"
        Dim apr() As Byte = SoftwareNEW.GenerateAPR(TestLicense(True), 6005003, scheme, paramsE, "\Layer\G=2" & nl & "\Layer\Both=G", "\Layer\More=3", True)
        Dim text As String = Encoding.UTF8.GetString(HelpersNinjaTools.DecryptBuffer(apr, "", Global.NinjaTools.BufferCryptType.AES))
        For Each p In {"\Template\Version=1", "\Layer\E=1", "\Layer\Both=G", "\Layer\G=2", "\Layer\More=3", "\WebApp\ParamSalt=scheme salt", "\License\SchemeGUID=setup-test-scheme", "\License\AutoprovURL=http://autoprov.test/"}
            If Not text.Contains(p) Then problems.Add("branded APR without " & p & ": " & text)
        Next

        paramsE = "\CompilerValue\BrandFileName=PlainPhone" & nl & "\CompilerValue\SkipSIPUserDatainFetchURL=1" & nl & "\WebApp\ParamSalt=plain salt" & nl & "\Layer\E=1"
        apr = SoftwareNEW.GenerateAPR(TestLicense(False), 6005003, scheme, paramsE, "\Layer\G=2", "\Layer\More=3" & nl & "\CompilerValue\SkipSIPUserPWDinFetchURL=1", True)
        text = Encoding.UTF8.GetString(HelpersNinjaTools.DecryptBuffer(apr, "", Global.NinjaTools.BufferCryptType.AES))
        For Each p In {"\Template\Version=1", "\Brand\BrandID=150", "\Brand\CheckExeName=PlainPhone.exe", "\CompilerValue\SkipSIPUserDatainFetchURL=1",
                       "\CompilerValue\SkipSIPUserPWDinFetchURL=1", "\WebApp\ParamSalt=plain salt", "\ProjectSpecial\ACSAuth\Enabled=0", "\Layer\More=3", "\License\SchemeGUID=setup-test-scheme"}
            If Not text.Contains(p) Then problems.Add("plain APR without " & p & ": " & text)
        Next
        If text.Contains("\Layer\E=") OrElse text.Contains("\Layer\G=") Then problems.Add("plain APR with the scheme's layers: " & text)
        Return String.Join(vbLf, problems)
    End Function

    Public Shared Function BuildSetup() As String
        Dim problems As New List(Of String)
        ' A small assembly of the build (it carries version information) is the template setup.
        Directory.CreateDirectory("C:\NinjaAutoprovAppData\Templates\")
        Dim template As String = Path.Combine("C:\NinjaAutoprovAppData\Templates\", "SetupTestBrand_phone.exe")
        File.Copy(GetType(Global.NinjaTools.NinjaComTools).Assembly.Location, template, True)
        Dim templatePath As String = "", version As Integer = 0
        SoftwareNEW.SetSoftwareTemplateInfo("", "SetupTestBrand", templatePath, version)
        If Path.GetFileName(templatePath) <> "SetupTestBrand_phone.exe" OrElse version <> 1000000 Then problems.Add("template " & templatePath & " " & version)

        Dim templateBytes() As Byte = File.ReadAllBytes(template)
        Dim apr() As Byte = Encoding.ASCII.GetBytes("the APR")
        Dim softwareFolder As String = "C:\NinjaAutoprovAppData\Setups\"
        Dim retMsg As String = "", setup() As Byte = Nothing, folder As String = ""
        AutoprovLibs.v2.Setup.BuildPhoneSfx(retMsg, setup, folder, apr, softwareFolder, templatePath, "setup-test-scheme", "SetupTestBrand", True, "Phone", "SetupTestArchive", "", True, False)
        If Not setup.Take(templateBytes.Length).SequenceEqual(templateBytes) OrElse setup.Length Mod 8 <> 0 OrElse Not AprAt(setup, setup.Length, apr) Then problems.Add("unsigned setup")

        AutoprovLibs.v2.Setup.BuildPhoneSfx(retMsg, setup, folder, apr, softwareFolder, templatePath, "setup-test-scheme", "SetupTestBrand", True, "Phone", "SetupTestArchive", "", True, True)
        ' The certificate table (data directory 4 of the PE header) holds the signature, after the APR.
        Dim pe As Integer = BitConverter.ToInt32(setup, &H3C)
        Dim dirs As Integer = pe + 24 + If(BitConverter.ToUInt16(setup, pe + 24) = &H20B, 112, 96)
        Dim sigAt As Integer = BitConverter.ToInt32(setup, dirs + 32), sigSize As Integer = BitConverter.ToInt32(setup, dirs + 36)
        If sigAt = 0 OrElse sigAt + sigSize <> setup.Length OrElse Not AprAt(setup, sigAt, apr) Then problems.Add("signed setup: " & retMsg)
        If Not Encoding.ASCII.GetString(setup).Contains("Ninja Autoprov self-signed code signing") Then problems.Add("no certificate in the signature")
        If Directory.GetFiles(folder).Length > 0 Then problems.Add("work files left in " & folder)

        File.Delete(template)
        Return String.Join(vbLf, problems)
    End Function

    ''' <summary>The APR and its length end the setup at the given offset.</summary>
    Private Shared Function AprAt(setup() As Byte, endAt As Integer, apr() As Byte) As Boolean
        Return BitConverter.ToInt32(setup, endAt - 4) = apr.Length AndAlso setup.Skip(endAt - 4 - apr.Length).Take(apr.Length).SequenceEqual(apr)
    End Function

End Class
