' Builds an auto-provisioning package for a scheme and picks the setup template that matches a
' brand. SetValues reads branding values from a line-delimited parameter list and falls back to a
' brand name from the license. GenerateAPR passes those values to one of two Software.GenerateAPR
' overloads, depending on whether branding applies. Version numbers are packed into integers as
' major*1000000 + minor*1000 + build, which the compile gate and template selection compare.
' SetSoftwareTemplateInfo scans the templates folder for the brand's executables and returns the
' path and packed version of the chosen one.
Imports System.IO

Public Class SoftwareNEW
    Public Shared Sub SetValues(ByVal license As XLicense.Lic, ByVal isBrand As Boolean, ByVal brandID As Integer, ByVal paramList As String, ByRef brandFileName As String, ByRef archiveName As String, ByRef checkExeName As String, ByRef licenseValidation As Boolean)
        If (isBrand) Then
            brandFileName = Params.GetParamValue(paramList, "\Brand\CheckExeName", Params.paramsListDelimiter.LineBreak)
            If (brandFileName > "" AndAlso brandFileName.IndexOf(".") > -1) Then
                ' The result includes the dot, so for "Phone.exe" (length 9, last dot at 5) Right
                ' takes 4 characters, ".exe", and the name is cut to "Phone"; any three-letter
                ' extension is stripped, while "a.json" is kept.
                Dim ext As String = Right(brandFileName, brandFileName.Length - brandFileName.LastIndexOf("."))
                If (ext > "" AndAlso ext.Length = 4) Then
                    brandFileName = Left(brandFileName, brandFileName.LastIndexOf("."))
                End If
            End If
            ' Only branded schemes read the validation flag; the other branch forces it to False.
            licenseValidation = ("1" = Params.GetParamValue(paramList, "\CompilerValue\LicenseValidation\Enabled", Params.paramsListDelimiter.LineBreak))
        Else
            brandFileName = Params.GetParamValue(paramList, "\CompilerValue\BrandFileName", Params.paramsListDelimiter.LineBreak)
            ' checkExeName is set only here; in the branded case it keeps whatever the caller
            ' passed in.
            If (brandFileName > "") Then checkExeName = String.Format("{0}.exe", brandFileName)
            licenseValidation = False
        End If

        archiveName = Params.GetParamValue(paramList, "\CompilerValue\ArchiveName", Params.paramsListDelimiter.LineBreak)

        Dim brandName = ""
        ' Only the first two license brand entries are searched, and only the second must be
        ' Enabled; Brands(0) is read before any count check, so the license must hold at least one
        ' brand.
        If (brandID = license.Brands(0).BrandID) Then
            brandName = license.Brands(0).BrandName
        ElseIf (license.Brands.Count > 1 AndAlso license.Brands(1).Enabled AndAlso brandID = license.Brands(1).BrandID) Then
            brandName = license.Brands(1).BrandName
        End If
        ' When neither entry matches, brandName stays empty and so do these fallbacks.
        If (brandFileName = "") Then brandFileName = brandName
        If (archiveName = "") Then archiveName = brandName
    End Sub
    Public Shared Function GenerateAPR(ByVal license As XLicense.Lic, ByVal templateVersion As Integer, ByVal scheme As AutoprovLibs.v2.Structures.DB.Scheme, ByVal paramsE As String, ByVal paramsG As String, moreParams As String, ByVal isFromRequestURL As Boolean) As Byte()
        Dim configureAcsProv = (scheme.ACSActive And XLicense.ModuleIsenabled(license, XLicense.Enums.Modules.ACS_Provisioning))
        Dim fetchUrlSequence = scheme.fetchUrlSequence

        ' isBrand combines the scheme flag with the license flag, so the branded branch below runs
        ' only when both are set.
        Dim isBrand = scheme.isBrand And license.enableBranding
        Dim brandFileName = "", archiveName = "", checkExeName = ""
        Dim licenseValidation = False
        SetValues(license, isBrand, scheme.brandId, paramsE, brandFileName, archiveName, checkExeName, licenseValidation)

        'Create APR
        Dim infoError As String = ""
        Dim apr As Byte() = Nothing
        If (license.enableBranding And isBrand) Then
            'Branding License is Enabled
            Dim aprParams = PhoneParams.GetDbAprParams(paramsE, paramsG, moreParams)
            ' The branded overload takes the E, G and extra parameter sets merged by PhoneParams,
            ' instead of the individual values.
            apr = Software.GenerateAPR(infoError, templateVersion, False, scheme.GUID, aprParams, license)
        Else
            'Branding is NOT Enabled in License
            Dim skipSIPUserDatainFetchURL As Boolean = ("1" = Params.GetParamValue(paramsE, "\CompilerValue\SkipSIPUserDatainFetchURL", Params.paramsListDelimiter.LineBreak))
            Dim skipSIPUserPWDinFetchURL As Boolean = ("1" = Params.GetParamValue(paramsE, "\CompilerValue\SkipSIPUserPWDinFetchURL", Params.paramsListDelimiter.LineBreak))
            Dim paramSalt = Params.GetParamValue(paramsE, "\WebApp\ParamSalt", Params.paramsListDelimiter.LineBreak)

            apr = Software.GenerateAPR(infoError, templateVersion, False, scheme.GUID, scheme.brandId, license, fetchUrlSequence, checkExeName, licenseValidation, paramSalt, skipSIPUserDatainFetchURL, skipSIPUserPWDinFetchURL, configureAcsProv, "", "", isFromRequestURL, moreParams)
        End If

        Return apr
    End Function

    Public Shared Function SoftwareVersionToInteger(ByVal versionInfo As FileVersionInfo) As Integer
        ' Example: 6.5.3 gives 6005003; a minor or build part above 999 spills into the next
        ' field.
        Return versionInfo.FileMajorPart * 1000000 + versionInfo.FileMinorPart * 1000 + versionInfo.FileBuildPart
    End Function
    Public Shared Function SoftwareVersionToInteger(ByVal version As String) As Integer
        Dim versionParts As String() = Split(version, ".")
        Dim concatVer As Integer = 0
        ' Missing or non-numeric parts add 0, so "6.5" gives 6005000, "" gives 0, and parts after
        ' the third are ignored.
        If versionParts.Length > 0 AndAlso IsNumeric(versionParts(0)) Then concatVer += CInt(versionParts(0)) * 1000000
        If versionParts.Length > 1 AndAlso IsNumeric(versionParts(1)) Then concatVer += CInt(versionParts(1)) * 1000
        If versionParts.Length > 2 AndAlso IsNumeric(versionParts(2)) Then concatVer += CInt(versionParts(2))
        Return concatVer
    End Function
    Public Shared Function EnableThisVersionToBeCompiled(ByVal version As String) As Boolean
        Return EnableThisVersionToBeCompiled(SoftwareVersionToInteger(version))
    End Function
    Public Shared Function EnableThisVersionToBeCompiled(ByVal version As Integer) As Boolean
        ' The threshold is 6005003; any lower packed version, including 0 from an unparseable
        ' string, is refused.
        Dim TRIAL_65_SP1 = SoftwareVersionToInteger("6.5.3")
        Return (version >= TRIAL_65_SP1)
    End Function

    Public Class FileInformation
        Public Property Name As String
        Public Property FullName As String
        Public Property Version As String
        Public Property VersionInt As Integer
        Public Property Build As String
        Public Property LastWriteTime As DateTime
    End Class
    Public Shared Sub SetSoftwareTemplateInfo(ByVal setupTemplate As String, ByVal brandName As String, ByRef templatePath As String, ByRef versionInt As Integer)


        ' TEMPLATE PATH
        Dim DirTemplates As New DirectoryInfo("C:\NinjaAutoprovAppData\Templates\")
        ' The folder is created first so that GetFiles below never runs on a missing directory.
        If (Not Directory.Exists(DirTemplates.FullName)) Then Directory.CreateDirectory(DirTemplates.FullName)

        Dim versionInputted As String = "", buildInputted As String = ""
        ' setupTemplate is expected as "version/build"; only the first two segments are used.
        If (setupTemplate > "" AndAlso setupTemplate.IndexOf("/") > -1) Then
            Dim setupInfo As String() = Split(setupTemplate, "/")
            versionInputted = setupInfo(0)
            buildInputted = setupInfo(1)
        End If

        Dim files As New List(Of FileInformation)
        For Each file In DirTemplates.GetFiles(String.Format("{0}*.exe", brandName), SearchOption.TopDirectoryOnly)
            ' This re-checks each match case-insensitively for the brand text and an exact ".exe"
            ' extension.
            If (file.Name.ToLower.IndexOf(brandName.ToLower) > -1 And file.Extension.ToLower = ".exe") Then
                Dim versionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(file.FullName)
                files.Add(New FileInformation() With {.Name = file.Name, .FullName = file.FullName, .Version = versionInfo.ProductVersion.Trim, .VersionInt = SoftwareVersionToInteger(versionInfo), .Build = versionInfo.FileVersion.Trim, .LastWriteTime = file.LastWriteTime})
            End If
        Next

        Dim selectedFile As FileInformation = Nothing
        If (versionInputted > "" And buildInputted > "") Then
            ' The requested pair must equal the trimmed ProductVersion and FileVersion strings
            ' exactly.
            selectedFile = files.Find(Function(x) x.Version = versionInputted And x.Build = buildInputted)
        End If
        If (selectedFile Is Nothing And files.Count > 0) Then
            ' If there is no exact match, the newest file is taken by packed version, with ties
            ' broken by the build string compared as text.
            selectedFile = files.OrderByDescending(Function(x) x.VersionInt).ThenByDescending(Function(x) x.Build).ElementAtOrDefault(0)
        End If
        ' If no file is found, templatePath and versionInt keep the values the caller passed in.
        If (selectedFile IsNot Nothing) Then
            templatePath = selectedFile.FullName
            versionInt = selectedFile.VersionInt
        End If
    End Sub
End Class
