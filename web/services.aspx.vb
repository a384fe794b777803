Imports AutoprovConsts
Imports AutoprovConsts.ActivatorsSpecialFields

Imports AutoprovLibs
Imports AutoprovLibs.v1.Rules

Imports HelpersAutoprov
Imports HelpersAutoprov.XLicense
Imports HelpersAutoprov.XLicense.Enums
Imports HelpersAutoprov.XWCG
Imports HelpersAutoprov.HelpersNinjaTools

Imports HelpersObnorelPublic.Data
Imports HelpersObnorelPublic.Common
Imports HelpersObnorelPublic.InOut
Imports HelpersObnorelPublic.HTTP
Imports HelpersObnorelPublic.XML
Imports System.Xml

Imports System.IO

Partial Class services
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Filled through initSession; ManageRequestInputStream treats an empty value as a failed
    ''' configuration read, and DownloadSoftwarePack uses it as the root of the per-scheme software
    ''' folders.
    ''' </summary>
    Private _softwareFolder As String
    ''' <summary>
    ''' License taken from Application state on every request; license checks, brand lookup and the
    ''' IP allow list all read it.
    ''' </summary>
    Friend _license As XLicense.Lic

    Private Sub initSession()
        ' Only _softwareFolder is passed as a variable here; every other argument is a literal.
        Config.GetAppConfiguration(_softwareFolder, "", 0, 0, 0, 0, 0, 0)
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' Must run before any service method, because DownloadSoftwarePack and
            ' ManageRequestInputStream read _softwareFolder.
            initSession()
            _license = Application.Item("Application_License")

            ' Every branch writes its own response. The sync_lic and both phone licensing branches
            ' end with Exit Sub, so their request body is never handed to
            ' ManageRequestInputStream. The validate_acs branch writes nothing, so such a request
            ' only produces output when it carries a body.
            Select Case Service.GetServiceType()
                Case HelpersAutoprov.Services.Service.TIMESTAMP : ResponseTimestamp()
                Case HelpersAutoprov.Services.Service.get_app_version : ResponseAppVersion()
                Case HelpersAutoprov.Services.Service.check_master_license : ResponseCheckMasterLicense()
                Case HelpersAutoprov.Services.Service.server_vars : ResponseServerVariables()
                Case HelpersAutoprov.Services.Service.download_software_pack : DownloadSoftwarePack()
                Case HelpersAutoprov.Services.Service.reload_license : ReloadLicense()
                Case HelpersAutoprov.Services.Service.get_dump : ResponseDbDump()
                Case HelpersAutoprov.Services.Service.set_app_configuration : HelpersObnorelPublic.HTTP.ResponseString(CStr(1))
                Case HelpersAutoprov.Services.Service.import_data : ReceiveData()
                Case HelpersAutoprov.Services.Service.sync_lic : Sync.ManageSync(Request.InputStream, Request.ContentLength) : Exit Sub
                Case HelpersAutoprov.Services.Service.DOWNLOAD_FILE : DownloadFile()
                Case HelpersAutoprov.Services.Service.validate_acs
                Case HelpersAutoprov.Services.Service.reload_brand_param_salts : ReloadBrandParamSalts()
                Case HelpersAutoprov.Services.Service.reload_profiles : ReloadProfiles()
                Case HelpersAutoprov.Services.Service.IMPORT_ACCOUNTS : ImportAccounts()
                Case HelpersAutoprov.Services.Service.phone_licensing : PhoneLicensing.ResponseRequestLicense(_license.Licensing.UseInternRequest, _license.Licensing.TrialDays) : Exit Sub
                Case HelpersAutoprov.Services.Service.phone_licensing_x : PhoneLicensingX.ResponseCustomerLicenseKeys() : Exit Sub
                Case HelpersAutoprov.Services.Service.activate_license : ResponseActivateLicense()
                Case HelpersAutoprov.Services.Service.deactivate_license : ResponseDeactivateLicense()
                Case HelpersAutoprov.Services.Service.unregister_license : ResponseUnregisterLicense()
                Case HelpersAutoprov.Services.Service.unregister_phoneid : ResponseUnregisterPhoneID()
                Case HelpersAutoprov.Services.Service.license_phoneid_list : ResponseLicensePhoneIdList()
                Case HelpersAutoprov.Services.Service.tmp_update_phoneids_md5 : TempTasks.UpdatePhoneIdsMd5()
                Case HelpersAutoprov.Services.Service.tmp_show_profiles : ResponseProfiles()
                Case HelpersAutoprov.Services.Service.tmp_show_bps : ResponseBrandParamSalts()
                Case HelpersAutoprov.Services.Service.tmp_get_anything : ResponseDbAnything()
            End Select

            ' Runs for every service that did not exit above, so a POST with an XML body triggers
            ' package generation whatever the service type.
            If Request.InputStream.Length > 0 Then ManageRequestInputStream()

        Catch ex As Exception
            ' Failures are only logged, never reported to the client, so a thrown error usually
            ' leaves an empty or partial response.
            HelpersAutoprov.Log.WriteLog("services.aspx", ex.Message)
        End Try
    End Sub

    Private Sub ResponseServerVariables()
        Dim sb As New System.Text.StringBuilder

        sb.Append("<table>")
        For Each varName As String In Request.ServerVariables()
            ' Request(varName) looks in QueryString, Form, Cookies and ServerVariables in that
            ' order, so a query parameter with the same name as a server variable shows its value
            ' in place of the server's.
            sb.AppendFormat("<tr><td>{0}</td><td>:</td><td>{1}</td></tr>", varName, Request(varName))
        Next
        sb.Append("</table>")

        HelpersObnorelPublic.HTTP.ResponseString(sb.ToString())
    End Sub

    Private Sub ReloadLicense()
        ' Lock serialises writers to Application state, so other requests never see a
        ' half-replaced license; the client gets "1" once the new object is stored.
        Application.Lock()
        Application.Item("Application_License") = New XLicense.Lic(False, True, "")
        Application.UnLock()
        ResponseString("1")
    End Sub
    Private Sub ReloadBrandParamSalts()
        Application.Lock()
        ' Replaces the cached brand salts that ResponseBrandParamSalts shows when db is not "1".
        Application("Application_BrandParamSalts") = HelpersAutoprov.Queries.GlobalQueries.GetBrandsParamSalts()
        Application.UnLock()
        ResponseString("1")
    End Sub
    Private Sub ReloadProfiles()
        Application.Lock()
        ' Replaces the cached profile list read by ResponseProfiles when db is not "1".
        Application("Application_Profiles") = HelpersAutoprov.Queries.GlobalQueries.GetAllProfiles()
        Application.UnLock()
        ResponseString("1")
    End Sub
    Private Sub ResponseProfiles()
        Dim _profiles As New List(Of AutoprovLibs.v2.Structures.AutoprovProfile)
        ' With db=1 the table comes fresh from the database, otherwise from the Application cache,
        ' so comparing both views shows whether a reload is needed. If the cache key was never
        ' set, the loop below throws and Page_Load only logs it.
        If Request.QueryString("db") = "1" Then
            _profiles = HelpersAutoprov.Queries.GlobalQueries.GetAllProfiles()
        Else
            _profiles = Application("Application_Profiles")
        End If
        Dim sb As New System.Text.StringBuilder
        sb.Append("<table>")
        sb.Append("<tr><td>GUID</td><td>Description</td><td>Brand</td><td>Active</td><td>BrandID</td></tr>")
        For Each itm As AutoprovLibs.v2.Structures.AutoprovProfile In _profiles
            sb.AppendFormat("<tr><td>{0}</td><td>{1}</td><td>{2}</td><td>{3}</td><td>{4}</td></tr>", itm.Scheme.GUID, itm.Scheme.Description, itm.Scheme.isBrand, itm.Scheme.active, itm.Scheme.brandId)
        Next
        sb.Append("</table>")
        ' Written straight to Response, unlike most services here, which use ResponseString.
        Response.Write(sb)
    End Sub
    Private Sub ResponseBrandParamSalts()
        Dim _bps As New List(Of AutoprovLibs.v2.Structures.BrandParamSalt)
        If Request.QueryString("db") = "1" Then
            _bps = HelpersAutoprov.Queries.GlobalQueries.GetBrandsParamSalts()
        Else
            ' Cached list set by ReloadBrandParamSalts.
            _bps = Application("Application_BrandParamSalts")
        End If
        Dim sb As New System.Text.StringBuilder
        sb.Append("<table>")
        sb.Append("<tr><td>SchemeGUID</td><td>SaltKey</td></tr>")
        For Each itm As AutoprovLibs.v2.Structures.BrandParamSalt In _bps
            sb.AppendFormat("<tr><td>{0}</td><td>{1}</td></tr>", itm.SchemeGUID, itm.SaltKey)
        Next
        sb.Append("</table>")
        Response.Write(sb)
    End Sub
    Private Sub ResponseDbAnything()
        Response.Write(HelpersAutoprov.Queries.GlobalQueries.GetFirstAgentGUID())
    End Sub
    Private Sub ResponseTimestamp()
        ' Local server time as 14 digits, year first; a time of 09:05:03 ends the string in
        ' "090503".
        HelpersObnorelPublic.HTTP.ResponseString(Format(Now, "yyyyMMddHHmmss"))
    End Sub

    Private Sub ResponseAppVersion()
        Dim asm As New HelpersObnorelPublic.Common.AssemblyVersion
        Dim v() As String = {asm.Major, asm.Minor, asm.Build, asm.Revision, Format(asm.AssemblyDate, "dd-MM-yyyy")}
        ' The String array is passed as the format argument list, so each element fills one
        ' placeholder; Major 3, Minor 1, Build 20, Revision 7 gives "v.3.1.20 build 7 (" followed
        ' by the assembly date as dd-MM-yyyy and ")".
        HelpersObnorelPublic.HTTP.ResponseString(String.Format("v.{0}.{1}.{2} build {3} ({4})", v))
    End Sub

    Private Sub ResponseCheckMasterLicense()
        ' Fixed file location on the server's C drive, not taken from configuration.
        Dim xmlF As String = Path.Combine("C:\NinjaAutoprovAppData\", "MasterLicenseOnlineCheck.xml")
        Dim ds As New DataSet

        Try
            ' A missing or invalid file is only logged; the empty DataSet is still serialised and
            ' sent below.
            ds.ReadXml(New StringReader(File.ReadAllText(xmlF)))
        Catch ex As Exception
            HelpersAutoprov.Log.WriteLog("ResponseCheckMasterLicense", "cannot read xml from " & xmlF)
        End Try

        ' The serialised DataSet is returned to the caller as the attachment "data.bin".
        Dim buffer() As Byte = SerializeDataset(ds, True, "<DATASET_KEY>")
        ResponseBYTE(buffer, "data.bin", ResponseType.Attachment, Nothing, False)
    End Sub

    Private Sub DownloadSoftwarePack()
        'URL example with 2 parameters:
        'services.aspx?dsp=FB6AEB71252F7C54440AB62C8A15BC63YzrAVvsdHq6HDGE9APBFuQ==&lsb=AB0F6C118D5BBB55B0CAF25F70ADF0BB.MED
        'services.aspx?dsp=FB6AEB71252F7C54440AB62C8A15BC63YzrAVvsdHq6HDGE9APBFuQ==&lsb=NINJA_INSTALLER.zip
        Dim executed As Boolean = False

        ' The whole query string, without its leading "?", is URL-decoded and decrypted as one
        ' value; the plain text is then split on "&", the first part being the scheme GUID and an
        ' optional non-empty second part replacing the default ".exe".
        Dim query As String = Request.Url.Query
        query = query.Substring(1)
        query = System.Web.HttpUtility.UrlDecode(query)
        query = DecryptString(query, "")
        Dim paramsArray() As String = Split(query, "&")
        Dim SchemeGUID As String = paramsArray(0)
        Dim extFile As String = ".exe"
        If paramsArray.Length > 1 Then
            If paramsArray(1) > "" Then extFile = paramsArray(1)
        End If

        ' Brands(0) must exist; an empty brand list throws here or just below and Page_Load only
        ' logs it.
        Dim lic As XLicense.Lic = Application.Item("Application_License")

        ' Uses non-short-circuit And, so both sides are always evaluated.
        If SchemeGUID > "" And lic.Brands(0).BrandName > "" Then
            'get the software master file
            Dim drProf As DataRow = Queries2.Common.GetDataRow(dbTables.ninja_schemes, SchemeGUID)
            If drProf IsNot Nothing Then

                'get the archive name
                Dim archiveName As String = ""
                Dim drArchiveName As DataRow = Queries2.XWCG.getParams(SchemeGUID, "", paramsTypes.NinjaWizard_GUI, MessageTypes.Standard)
                If drArchiveName IsNot Nothing Then
                    Dim ParamsString As String = drArchiveName.Item("params")
                    ' The wizard parameters are line-separated name/value pairs; the archive name
                    ' is the value stored under \CompilerValue\ArchiveName, if any.
                    If ParamsString > "" Then archiveName = Params.GetParamValue(ParamsString, "\CompilerValue\ArchiveName", Params.paramsListDelimiter.LineBreak)
                End If

                'get the brand name
                Dim brandName As String = lic.Brands(0).BrandName
                ' Defaults to the first license brand and switches to the first enabled brand with
                ' a positive ID equal to the scheme's brandId.
                For Each itm As XLicense.LicBrand In lic.Brands
                    If (itm.Enabled And (itm.BrandID > 0)) And itm.BrandID = drProf.Item("brandId") Then
                        brandName = itm.BrandName : Exit For
                    End If
                Next

                'set the fileName to search
                If archiveName = "" Then archiveName = brandName
                ' The result is both the search pattern and the download file name sent to the
                ' client, e.g. brand "Acme" with ".med" gives "Acme.med".
                archiveName = archiveName & extFile

                'Try to get the more recent file from the Software Folder
                Dim SoftwareSchemeFolder As String = Path.Combine(_softwareFolder, SchemeGUID)
                Dim dirInfo As New DirectoryInfo(SoftwareSchemeFolder)
                Dim defFile As String = ""
                Dim extFileForDef As String = extFile.ToLower
                ' Baseline older than any real file time, so the first match always replaces it.
                Dim defTime As New Date(1899, 12, 31)
                If dirInfo.Exists Then
                    For Each candidateFile As FileInfo In dirInfo.GetFiles
                        ' A file matches when its name contains archiveName ignoring case and its
                        ' extension equals extFile; with "Acme.med" both "Acme.med" and
                        ' "OldAcme.med" qualify, and the newest by LastWriteTime wins.
                        If candidateFile.Name.ToLower.IndexOf(archiveName.ToLower) > -1 And candidateFile.Extension.ToLower = extFileForDef Then
                            If candidateFile.LastWriteTime > defTime Then defFile = candidateFile.FullName : defTime = candidateFile.LastWriteTime
                        End If
                    Next
                End If
                If defFile > "" Then
                    Dim errMsg As String = ""
                    ' errMsg is filled on a read failure; only an empty errMsg counts as success.
                    Dim buffer() As Byte = FileToByteArray(errMsg, defFile)
                    If errMsg = "" Then
                        'respose to client
                        executed = True
                        ResponseBYTE(buffer, archiveName, ResponseType.Attachment, Nothing, False)
                    End If
                End If
            End If
        End If

        ' Every path that found no readable file ends with this single message.
        If Not executed Then HelpersObnorelPublic.HTTP.ResponseString("No file found for selected scheme!")
    End Sub

    Private Sub ResponseDbDump()
        ' The IP check writes its own XML error, so the method just stops.
        If Not IsAllowedToUseThisService(_license, Request) Then Exit Sub
        Dim dbt() As AutoprovConsts.dbTables = {dbTables.ninja_accounts, _
                                                     dbTables.ninja_groups, _
                                                     dbTables.ninja_params, _
                                                     dbTables.ninja_schemes _
                                                    }
        ' Only these four tables are exported, and the bytes are sent as "data.bin".
        Dim dataExp() As Byte = Queries2.ImportExport.ExportDatabase(dbt, Nothing)
        ResponseBYTE(dataExp, "data.bin", ResponseType.Attachment, Nothing, False)
    End Sub

    Private Sub ManageRequestInputStream()

        'request to generate and receive a software resource pack
        Dim acsLogSave As Boolean = Consts.g_WC_ACS_REQUESTS_LOG_EXTERNAL = "1"
        Dim acsLogSaveFolder As String = Path.Combine(Request.PhysicalApplicationPath, Consts.g_WC_ACS_REQUESTS_LOG_FOLDER)

        Try
            Dim dsRequest As DataSet = Nothing
            Dim dtRequestParam As DataTable = Nothing
            Dim dtNinjaParam As DataTable = Nothing
            Dim IsInternalRequest As Boolean

            'retrieve params from request input stream ( post method ), serialized in xml format
            Try
                Dim xmlReader As New System.Xml.XmlTextReader(Request.InputStream)
                ' Turns off URL resolution so no external resources are fetched while the posted
                ' XML is parsed.
                xmlReader.XmlResolver = Nothing
                dsRequest = New DataSet
                dsRequest.ReadXml(xmlReader)
                If acsLogSave Then
                    Try
                        ' acsLogSaveFolder is already rooted, so Path.Combine returns the
                        ' formatted path as it is; the name carries the time to the second, so two
                        ' requests in the same second write to the same file.
                        Dim logFileName As String = Path.Combine(Request.PhysicalApplicationPath, String.Format("{0}\{1}_REQUEST_external.xml", acsLogSaveFolder, Format(Now, "yyyyMMdd_HHmmss")))
                        dsRequest.WriteXml(logFileName, XmlWriteMode.IgnoreSchema)
                    Catch ex As Exception
                        ' Request logging failures are swallowed so they never stop package
                        ' generation.
                        Dim errmsg2 As String = ex.Message
                    End Try
                End If
            Catch ex As Exception
                ' Any parse failure, including an empty body, is reported as error 611.
                ResponseErrorXML(ResponseErrorType.Empty_input_stream, acsLogSave, acsLogSaveFolder, ex.Message)
                Return
            Finally
            End Try

            'division into request_param table and ninja_param table
            If dsRequest IsNot Nothing Then
                ' Each table is used only if it has both "name" and "value" columns.
                If dsRequest.Tables.Contains("request_param") Then
                    If dsRequest.Tables("request_param").Columns.Contains("name") And _
                        dsRequest.Tables("request_param").Columns.Contains("value") Then _
                        dtRequestParam = dsRequest.Tables("request_param")
                End If
                If dsRequest.Tables.Contains("ninja_param") Then
                    If dsRequest.Tables("ninja_param").Columns.Contains("name") And _
                        dsRequest.Tables("ninja_param").Columns.Contains("value") Then _
                        dtNinjaParam = dsRequest.Tables("ninja_param")
                End If
            End If
            ' Without both tables the method returns without writing anything, so the client gets
            ' only what the earlier service branch wrote.
            If dtRequestParam Is Nothing Or dtNinjaParam Is Nothing Then
                Return
            Else
                ' Only the first row named phone_id is used; a missing row and an empty value both
                ' give error 701.
                Dim drs() As DataRow = dtRequestParam.Select("name='phone_id'")
                Dim phoneid As String = ""
                If drs.Length > 0 Then phoneid = drs(0).Item("value")
                If phoneid = "" Then
                    ResponseErrorXML(ResponseErrorType.Empty_phone_id, acsLogSave, acsLogSaveFolder)
                    Return
                End If

                ' The phone ID identifies the scheme; an empty GUID means no scheme matched,
                ' reported as 711.
                Dim SchemeProfile As AutoprovLibs.v2.Structures.DB.Scheme = AutoprovLibs.v2.Queries.Scheme.GetScheme(phoneid)
                If SchemeProfile.GUID = "" Then
                    ResponseErrorXML(ResponseErrorType.Wrong_phone_id, acsLogSave, acsLogSaveFolder)
                    Return
                End If

                IsInternalRequest = True
                'licensing enabled test
                Dim Licensing_ENABLED_brand As Boolean = SchemeProfile.isBrand And _license.enableBranding
                Dim Licensing_ENABLED_plainapp As Boolean = ModuleIsenabled(_license, Modules.NinjaWizard_GUI)
                If Not Licensing_ENABLED_brand And Not Licensing_ENABLED_plainapp Then
                    ResponseErrorXML(ResponseErrorType.You_are_not_allowed_to_use_this_service, acsLogSave, acsLogSaveFolder)
                    Return
                End If

                'read the white_list_params.xml. only params in this file will be processed
                Dim whiteList_Params_FILE As String = Path.Combine(Request.PhysicalApplicationPath, "App_Data\white_list_params.xml")

                ' Clone copies the columns only, so the table starts empty and receives just the
                ' white-listed rows.
                Dim dtRequestNinjaParam As DataTable = dtNinjaParam.Clone
                'check the dataTable for white-list param
                Try
                    Dim dsParams As New DataSet
                    dsParams.ReadXml(whiteList_Params_FILE)
                    If dsParams.Tables.Contains("ninja_param") Then
                        For Each rNinjaParam As DataRow In dtNinjaParam.Rows
                            ' A posted parameter is kept only if its name appears in the white
                            ' list's ninja_param table; single quotes are doubled because Select
                            ' uses filter-expression syntax, so a name such as O'Brien does not
                            ' break the filter. A white list without that table keeps no
                            ' parameters.
                            If dsParams.Tables("ninja_param").Select(String.Format("name='{0}'", rNinjaParam("name").ToString().Replace("'", "''"))).Length > 0 Then
                                dtRequestNinjaParam.ImportRow(rNinjaParam)
                            End If
                        Next
                    End If
                Catch ex As Exception
                    ' A missing or invalid white-list file also lands here as error 721.
                    ResponseErrorXML(ResponseErrorType.Parsing_white_list, acsLogSave, acsLogSaveFolder)
                    Return
                End Try

                'get ACS login/pwd for local radius server
                Dim acsAuthEnabled As Boolean = False
                Dim acsAuthUsername As String = ""
                Dim acsAuthPassword As String = ""
                Dim sbNinjaParams As New System.Text.StringBuilder
                For Each r As DataRow In dtRequestNinjaParam.Rows
                    ' Names are matched ignoring case; Enabled counts only when its value converts
                    ' to 1.
                    If r.Item("name") > "" AndAlso r.Item("name").ToString.ToLower = "\ProjectSpecial\ACSAuth\Enabled".ToLower Then
                        acsAuthEnabled = r.Item("value") = 1
                    End If
                    If r.Item("name") > "" AndAlso r.Item("name").ToString.ToLower = "\ProjectSpecial\ACSAuth\Username".ToLower Then
                        acsAuthUsername = r.Item("value")
                    End If
                    If r.Item("name") > "" AndAlso r.Item("name").ToString.ToLower = "\ProjectSpecial\ACSAuth\Password".ToLower Then
                        acsAuthPassword = r.Item("value")
                    End If
                    ' Every white-listed parameter becomes one "name=value" line, and this text is
                    ' what GenerateAPR receives.
                    sbNinjaParams.AppendFormat("{0}={1}{2}", r.Item("name"), r.Item("value"), Environment.NewLine)
                Next
                ' ACS authentication stays on only when the plain wizard module is licensed, even
                ' for a licensed brand scheme.
                acsAuthEnabled = acsAuthEnabled And Licensing_ENABLED_plainapp

                ' Missing general or wizard parameter rows leave an empty string rather than
                ' failing.
                Dim drGeneralParams As DataRow = Queries2.XWCG.getParams(SchemeProfile.GUID, "", ParamsTypes.General, MessageTypes.NotSet)
                Dim drWizardParams As DataRow = Queries2.XWCG.getParams(SchemeProfile.GUID, "", ParamsTypes.NinjaWizard_GUI, MessageTypes.NotSet)
                Dim wizardParams As String = ""
                Dim generalParams As String = ""
                If drGeneralParams IsNot Nothing Then
                    generalParams = drGeneralParams.Item("Params")
                End If
                If drWizardParams IsNot Nothing Then
                    wizardParams = drWizardParams.Item("Params")
                End If

                If _softwareFolder = "" Then
                    'error reading configuration
                    ResponseErrorXML(ResponseErrorType.Can_not_read_the_configuration_data, acsLogSave, acsLogSaveFolder)
                    Return
                End If

                ' Same brand choice as in DownloadSoftwarePack: the first license brand unless an
                ' enabled brand with a positive ID matches the scheme.
                Dim brandName As String = _license.Brands(0).BrandName
                For Each itm As XLicense.LicBrand In _license.Brands
                    If (itm.Enabled And (itm.BrandID > 0)) And itm.BrandID = SchemeProfile.brandId Then
                        brandName = itm.BrandName : Exit For
                    End If
                Next

                Dim SOFTWAREBUFFER() As Byte = Nothing
                Dim swareTemplateFOLDER As String = ""
                Dim swareTemplateID As Integer = 0
                ' Gives the template folder and ID for the scheme's setup template and brand; the
                ' ID goes to GenerateAPR and the folder to BuildPhoneSfx.
                SoftwareNEW.SetSoftwareTemplateInfo(SchemeProfile.setupTemplate, brandName, swareTemplateFOLDER, swareTemplateID)

                'create software components
                Dim destination_folder As String = ""
                Dim brandIsAllowed As Boolean = SchemeProfile.isBrand And _license.enableBranding
                Dim brandFileName As String = ""
                Dim archiveName As String = ""
                Dim checkExeName As String = ""
                Dim licenseValidation As Boolean = False
                Dim retMSG As String = ""

                ' Fills brandFileName, archiveName and the other output variables used by
                ' BuildPhoneSfx and for the download name.
                SoftwareNEW.SetValues(_license, brandIsAllowed, SchemeProfile.brandId, wizardParams, brandFileName, archiveName, checkExeName, licenseValidation)

                ' Builds the package resource from the scheme, the stored parameter strings and
                ' the white-listed request parameters; an empty result is error 801.
                Dim APRBUFFER() As Byte = SoftwareNEW.GenerateAPR(_license, swareTemplateID, SchemeProfile, wizardParams, generalParams, sbNinjaParams.ToString, True)

                If APRBUFFER Is Nothing OrElse APRBUFFER.Length = 0 Then
                    ResponseErrorXML(ResponseErrorType.APR_buffer_is_empty, acsLogSave, acsLogSaveFolder)
                    Return
                End If

                Try
                    Dim signSoftware As Boolean = _license.enableSignSoftware
                    ' Produces the final package bytes in SOFTWAREBUFFER; retMSG is added to the
                    ' error text if it throws.
                    AutoprovLibs.v2.Setup.BuildPhoneSfx(retMSG, SOFTWAREBUFFER, destination_folder, APRBUFFER, _softwareFolder, swareTemplateFOLDER, SchemeProfile.GUID, brandName, brandIsAllowed, brandFileName, archiveName, wizardParams, True, signSoftware)
                Catch ex As Exception
                    ResponseErrorXML(ResponseErrorType.Error_while_compiling_brand, acsLogSave, acsLogSaveFolder, retMSG & ControlChars.Cr & ControlChars.Cr & ex.Message)
                    Return
                End Try

                If SOFTWAREBUFFER Is Nothing OrElse SOFTWAREBUFFER.Length = 0 Then
                    ResponseErrorXML(ResponseErrorType.Software_buffer_is_empty, acsLogSave, acsLogSaveFolder)
                    Return
                End If
                'respose to client
                If Not archiveName.EndsWith(".exe") Then archiveName = archiveName & ".exe"
                ResponseBYTE(SOFTWAREBUFFER, archiveName, ResponseType.Attachment, Nothing, False)
                Return
            End If

        Catch ex As Exception
            ResponseErrorXML(ResponseErrorType.Exception, acsLogSave, acsLogSaveFolder, ex.Message)
            Return
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' These numeric values are sent to the client as ErrorCode and must stay stable for callers;
    ''' the names, with underscores turned into spaces, become ErrorString.
    ''' </summary>
    Private Enum ResponseErrorType As Integer
        Not_set = 0
        Exception = 111
        Service_is_not_available = 404
        You_are_not_allowed_to_use_this_service = 505
        Empty_input_stream = 611
        Empty_phone_id = 701
        Wrong_phone_id = 711
        Parsing_white_list = 721
        APR_buffer_is_empty = 801
        Error_while_compiling_brand = 811
        Software_buffer_is_empty = 821
        Can_not_read_the_configuration_data = 901
    End Enum

    ''' <summary>
    ''' Builds &lt;NinjaAutoprov&gt;&lt;Error&gt; with TimeStamp, ErrorCode, ErrorString and, when
    ''' given, Exception. For Wrong_phone_id the code is "711" and the text "Wrong phone id",
    ''' because converting an enum to String in VB gives its number.
    ''' </summary>
    Private Sub ResponseErrorXML(ByVal errorCode As ResponseErrorType, ByVal acsLogSave As Boolean, ByVal acsLogSaveFolder As String, Optional exceptionMessage As String = "")

        Dim xDoc As New XmlDocument
        Dim xRoot As XmlElement = xDoc.CreateElement("NinjaAutoprov")
        xDoc.AppendChild(xRoot)

        Dim xError As XmlElement = xDoc.CreateElement("Error")
        xRoot.AppendChild(xError)

        AppendNode(xError, "TimeStamp", Format(Now, "yyyy-MM-ddTHH:mm:ss"))
        AppendNode(xError, "ErrorCode", errorCode)
        AppendNode(xError, "ErrorString", Replace([Enum].GetName(GetType(ResponseErrorType), errorCode), "_", " "))
        If exceptionMessage > "" Then AppendNode(xError, "Exception", exceptionMessage)

        ' The response copy is saved only when request logging is on, and save errors are ignored.
        If acsLogSave Then
            Dim logFileName As String = String.Format("services_webrequest_response_{0}.xml", Format(Now, "yyyyMMdd_HHmmss"))
            Try
                xDoc.Save(Path.Combine(acsLogSaveFolder, logFileName))
            Catch ex As Exception

            End Try
        End If

        ' Clears anything buffered so the error XML is the whole body; the status is always 200,
        ' so clients must read ErrorCode to detect failure, and Close ends the connection after
        ' the flush.
        Response.Clear()
        Response.StatusCode = 200
        Response.Write(xDoc.OuterXml)
        Response.Flush()
        Response.Close()
    End Sub

    Private Sub AppendNode(ByVal parentNode As XmlElement, ByVal nodeName As String, ByVal innerText As String)
        Dim xChild As XmlElement = parentNode.OwnerDocument.CreateElement(nodeName)
        parentNode.AppendChild(xChild)
        xChild.InnerText = innerText
        ' Forces a full end tag, so an empty value is written as <Name></Name> rather than <Name
        ' />.
        xChild.IsEmpty = False
    End Sub

    Private Sub WriteLog(ByVal source As String, ByVal message As String)
        ' Logging happens only when the constant is exactly "1"; lines go to App_Data\log.txt.
        If Consts.g_WC_LOG_REQUESTS = "1" Then
            Dim appDataFile As String = Path.Combine(Request.PhysicalApplicationPath, "App_Data\log.txt")
            HelpersObnorelPublic.Log.WriteLine(appDataFile, source, message)
        End If
    End Sub

    Private Structure IncomingData
        Public Name As String
        Public Value As String
        Public Sub New(ByVal dataName As String, ByVal dataValue As String)
            Name = dataName
            Value = dataValue
        End Sub
    End Structure

    Private Sub ReceiveData()
        Try
            Dim inputStr As System.IO.Stream
            inputStr = Request.InputStream
            ' The IP check writes its own XML error; the stream is closed before returning.
            If Not IsAllowedToUseThisService(_license, Request) Then inputStr.Close() : Exit Sub
            Dim buffer(inputStr.Length - 1) As Byte
            ' The whole body is read with one Read call into a buffer sized to the stream length;
            ' an empty body gives a zero-length buffer.
            inputStr.Read(buffer, 0, inputStr.Length)
            Dim DS As DataSet = DeserializeDataset(buffer)
            inputStr.Close()
            Dim tableCount As Integer = 0
            Dim insertCount As Integer = 0
            Dim skipCount As Integer = 0
            ' The same raw bytes are handed to the importer, which reports tables touched, rows
            ' inserted and rows skipped.
            Queries2.ImportExport.ImportData(buffer, , tableCount, insertCount, skipCount)
            Dim msg As String = String.Format("{0} tables affected<br>{1} inserts done.<br>{2} skip errors.", tableCount, insertCount, skipCount)
            ' The result goes into the HTTP status description, not the body, e.g. "2 tables
            ' affected<br>15 inserts done.<br>0 skip errors.".
            Response.StatusDescription = msg
        Catch ex As Exception
            ' Errors are returned as XML error 111 and are never written to the log folder.
            ResponseErrorXML(ResponseErrorType.Exception, False, "", ex.Message)
        End Try
    End Sub

    Private Sub DownloadFile()
        ' Values are decoded once more after ASP.NET's own query decoding, so a double-encoded
        ' name arrives in plain form.
        Dim phone_id As String = System.Web.HttpUtility.UrlDecode(Request.QueryString("phone_id"))
        Dim file_name As String = System.Web.HttpUtility.UrlDecode(Request.QueryString("file_name"))
        ' Both values must be non-empty; otherwise nothing is written.
        If phone_id > "" And file_name > "" Then
            Dim buffer() As Byte = Queries2.TEMP.GetFile(phone_id, file_name)
            ResponseBYTE(buffer, file_name, ResponseType.Attachment, Nothing, False)
        End If
    End Sub

    Private Sub ImportAccounts()
        ' The allow-list check runs before the body is read.
        If Not IsAllowedToUseThisService(_license, Request) Then Exit Sub
        Try
            Dim DS As New DataSet
            Dim xmlReader As New System.Xml.XmlTextReader(Request.InputStream)
            xmlReader.XmlResolver = Nothing
            DS = New DataSet
            DS.ReadXml(xmlReader)
            xmlReader.Close()
            ' Each failed check below ends the request with no body and no error XML.
            If DS Is Nothing OrElse DS.Tables.Count = 0 Then Exit Sub

            Dim tabAccountsImport As DataTable = DS.Tables("AccountsImport")
            Dim tabAccounts As DataTable = DS.Tables("Accounts")
            Dim tabAccount As DataTable = DS.Tables("Account")
            Dim tabPcInfo As DataTable = DS.Tables("PcInfo")
            Dim tabCredentials As DataTable = DS.Tables("Credentials")

            ' The AccountsImport, Accounts and Account tables must each have at least one row;
            ' PcInfo and Credentials may be missing.
            If tabAccountsImport Is Nothing OrElse tabAccountsImport.Rows.Count = 0 Then Exit Sub
            If tabAccounts Is Nothing OrElse tabAccounts.Rows.Count = 0 Then Exit Sub
            If tabAccount Is Nothing OrElse tabAccount.Rows.Count = 0 Then Exit Sub
            If Not tabAccountsImport.Columns.Contains("SchemeGUID") Then Exit Sub
            If Not tabAccountsImport.Columns.Contains("GroupGUID") Then Exit Sub
            If Not tabAccountsImport.Columns.Contains("RemoveExistingAccounts") Then Exit Sub

            Dim schemeGUID As String = tabAccountsImport.Rows(0).Item("SchemeGUID")
            Dim groupGUID As String = tabAccountsImport.Rows(0).Item("GroupGUID")
            Dim removeExistingAccounts As String = tabAccountsImport.Rows(0).Item("RemoveExistingAccounts")
            ' Only values that parse as the number 1 turn removal on: "1" and "1.0" do, "0" and
            ' "yes" do not.
            Dim DoRemoveExistingAccounts As Boolean = IsNumeric(removeExistingAccounts) AndAlso CDbl(removeExistingAccounts) = 1
            ' Both GUIDs must be exactly 32 characters, and the group must belong to the scheme
            ' before anything is deleted.
            If schemeGUID = "" OrElse schemeGUID.Length <> 32 Then Exit Sub
            If groupGUID = "" OrElse groupGUID.Length <> 32 Then Exit Sub
            If Not Queries2.ImportAccounts.GroupExists(schemeGUID, groupGUID) Then Exit Sub

            'remove existing accounts
            If DoRemoveExistingAccounts Then Queries2.ImportAccounts.RemoveExistingAccounts(groupGUID)

            Dim insertCount As Integer = 0
            Queries2.ImportAccounts.ImportAccounts(insertCount, schemeGUID, groupGUID, tabAccount, tabPcInfo, tabCredentials)
            Dim msg As String = String.Format("{0} inserts done.", insertCount)
            Response.StatusDescription = msg
        Catch ex As Exception
            ResponseErrorXML(ResponseErrorType.Exception, False, "", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The member names are the lowercase keys looked up in decrypted "key=value" lists;
    ''' GetQsParamValue compares against the name, not the number.
    ''' </summary>
    Private Enum qsParamName As Integer
        aid = 0
        licid = 1
        computerid = 2
        lcid = 3
        tagstr = 4
        vid = 5
        winusr = 6
        localip = 7
        user = 8
    End Enum
    ''' <summary>
    ''' Keys are lowercased before comparison, so "AID=123" matches aid; if a key repeats, the last
    ''' match wins. Only the text between the first and second "=" is returned, so "licid=a=b"
    ''' yields "a", and a missing key yields "".
    ''' </summary>
    Private Function GetQsParamValue(ByVal strParams() As String, ByVal qsParam As qsParamName) As String
        Dim retvalue As String = ""
        For Each itm As String In strParams
            If itm > "" AndAlso itm.IndexOf("=") > -1 Then
                Dim v() As String = Split(itm, "=")
                If v.Length > 1 AndAlso v(0).ToLower = [Enum].GetName(GetType(qsParamName), qsParam) Then retvalue = v(1)
            End If
        Next
        Return retvalue
    End Function


    Private Sub ResponseActivateLicense()
        If Not IsAllowedToUseThisService(_license, Request) Then Exit Sub
        ' The raw aid query value goes through GetClearCode, and the result is the key used both
        ' for the update and in the reply.
        Dim AutoProvLicenseKey As String = AutoprovLibs.v1.JugglerLicenser.GetClearCode(Request.QueryString("aid"))
        Dim activated As Boolean = Queries2.NinjaLicensing.ActivateLicense(AutoProvLicenseKey)

        Dim xDoc As XmlDocument = HelpersObnorelPublic.XML.XmlBuilder.XmlInitXmlDoc("NinjaAutoprov")
        ' All reply nodes hang off xDoc.ChildNodes(1) of the document that XmlInitXmlDoc returns.
        Dim xRoot As XmlNode = XmlBuilder.XmlAppendNode(xDoc, xDoc.ChildNodes(1), "ActivateLicense", "")
        XmlBuilder.XmlAppendNode(xDoc, xRoot, "TimeStamp", Format(Now, "yyyyMMddHHmmss"))
        XmlBuilder.XmlAppendNode(xDoc, xRoot, "LicenseKey", AutoProvLicenseKey)
        ' Sends the Boolean as text, "True" or "False".
        XmlBuilder.XmlAppendNode(xDoc, xRoot, "ActivateLicense", activated.ToString)
        HelpersObnorelPublic.XML.XmlBuilder.XmlResponseToPage(xDoc)
    End Sub

    Private Sub ResponseDeactivateLicense()
        If Not IsAllowedToUseThisService(_license, Request) Then Exit Sub
        ' Same flow as ResponseActivateLicense, with the deactivation result in the reply.
        Dim AutoProvLicenseKey As String = AutoprovLibs.v1.JugglerLicenser.GetClearCode(Request.QueryString("aid"))
        Dim deactivated As Boolean = Queries2.NinjaLicensing.DeactivateLicense(AutoProvLicenseKey)

        Dim xDoc As XmlDocument = HelpersObnorelPublic.XML.XmlBuilder.XmlInitXmlDoc("NinjaAutoprov")
        Dim xRoot As XmlNode = XmlBuilder.XmlAppendNode(xDoc, xDoc.ChildNodes(1), "DesactivateLicense", "")
        XmlBuilder.XmlAppendNode(xDoc, xRoot, "TimeStamp", Format(Now, "yyyyMMddHHmmss"))
        XmlBuilder.XmlAppendNode(xDoc, xRoot, "LicenseKey", AutoProvLicenseKey)
        XmlBuilder.XmlAppendNode(xDoc, xRoot, "DeactivateLicense", deactivated.ToString)
        HelpersObnorelPublic.XML.XmlBuilder.XmlResponseToPage(xDoc)
    End Sub

    Private Sub ResponseUnregisterLicense()
        If Not IsAllowedToUseThisService(_license, Request) Then Exit Sub
        Dim AutoProvLicenseKey As String = AutoprovLibs.v1.JugglerLicenser.GetClearCode(Request.QueryString("aid"))
        ' Unregisters all phones under the license key; the result is reported as
        ' UnregisterPhones.
        Dim unregistered As Boolean = Queries2.NinjaLicensing.UnregisterPhones(AutoProvLicenseKey)

        Dim xDoc As XmlDocument = HelpersObnorelPublic.XML.XmlBuilder.XmlInitXmlDoc("NinjaAutoprov")
        Dim xRoot As XmlNode = XmlBuilder.XmlAppendNode(xDoc, xDoc.ChildNodes(1), "UnregisterLicense", "")
        XmlBuilder.XmlAppendNode(xDoc, xRoot, "TimeStamp", Format(Now, "yyyyMMddHHmmss"))
        XmlBuilder.XmlAppendNode(xDoc, xRoot, "LicenseKey", AutoProvLicenseKey)
        XmlBuilder.XmlAppendNode(xDoc, xRoot, "UnregisterPhones", unregistered.ToString)
        HelpersObnorelPublic.XML.XmlBuilder.XmlResponseToPage(xDoc)
    End Sub

    Private Sub ResponseUnregisterPhoneID()
        If Not IsAllowedToUseThisService(_license, Request) Then Exit Sub

        ' Plain query values are the default; when both str and sessionid are present, the
        ' decrypted values replace aid and licid.
        Dim str As String = Request.QueryString("str")
        Dim sessionid As String = Request.QueryString("sessionid")
        Dim autoprovLicenseKey As String = Request.QueryString("aid")
        Dim phoneid As String = Request.QueryString("licid")
        Dim phoneIdLeft As String = ""
        If str > "" And sessionid > "" Then
            ' Query decoding turns "+" into a space, so spaces are restored to "+" before
            ' decrypting.
            str = Replace(str, " ", "+")
            Dim decryptedString As String = DecryptString(str, sessionid)
            ' The decrypted text is a ";"-separated list of key=value pairs read by
            ' GetQsParamValue.
            Dim decryptedStringArray() As String = Split(decryptedString, ";")

            autoprovLicenseKey = GetQsParamValue(decryptedStringArray, qsParamName.aid)
            phoneid = GetQsParamValue(decryptedStringArray, qsParamName.licid)

            ' phoneIdLeft is filled only on the encrypted path; on the plain path it stays empty
            ' when passed to UnregisterPhone.
            LICID.ParseLICID(phoneid, phoneIdLeft)

        End If

        ' The license key passes through GetClearCode on both paths.
        autoprovLicenseKey = AutoprovLibs.v1.JugglerLicenser.GetClearCode(autoprovLicenseKey)
        Dim unregistered As Boolean = Queries2.NinjaLicensing.UnregisterPhone(autoprovLicenseKey, phoneid, phoneIdLeft)

        ' A log row is added only when the unregister call succeeded.
        If unregistered Then
            'add to the log table
            Queries2.NinjaLicensing.AddLicenseLog(autoprovLicenseKey, phoneid, "", HelpersAutoprov.Enums.PhoneStatus.Unregistered, HelpersAutoprov.Enums.RegUnregReason.Unregister_Manual)
        End If

        Dim xDoc As XmlDocument = HelpersObnorelPublic.XML.XmlBuilder.XmlInitXmlDoc("NinjaAutoprov")
        Dim xRoot As XmlNode = XmlBuilder.XmlAppendNode(xDoc, xDoc.ChildNodes(1), "UnregisterLicense", "")
        XmlBuilder.XmlAppendNode(xDoc, xRoot, "TimeStamp", Format(Now, "yyyyMMddHHmmss"))
        XmlBuilder.XmlAppendNode(xDoc, xRoot, "LicenseKey", autoprovLicenseKey)
        XmlBuilder.XmlAppendNode(xDoc, xRoot, "PhoneID", phoneid)
        XmlBuilder.XmlAppendNode(xDoc, xRoot, "UnregisterPhone", unregistered.ToString)
        HelpersObnorelPublic.XML.XmlBuilder.XmlResponseToPage(xDoc)
    End Sub

    Private Sub ResponseLicensePhoneIdList()
        If Not IsAllowedToUseThisService(_license, Request) Then Exit Sub
        Dim AutoProvLicenseKey As String = AutoprovLibs.v1.JugglerLicenser.GetClearCode(Request.QueryString("aid"))

        Dim lp As List(Of Queries2.NinjaLicensing.LicensePhone) = Queries2.NinjaLicensing.GetLicensePhones(AutoProvLicenseKey)

        Dim xDoc As XmlDocument = HelpersObnorelPublic.XML.XmlBuilder.XmlInitXmlDoc("NinjaAutoprov")
        Dim xAttr1 As New XmlBuilder.XmlNodeAttribute("LicenseKey", AutoProvLicenseKey)
        ' The license key is an attribute of the root element, and each phone becomes one
        ' LicensePhone element.
        Dim xRoot As XmlNode = XmlBuilder.XmlAppendNode(xDoc, xDoc.ChildNodes(1), "LicensePhones", xAttr1, "")

        For Each itm As Queries2.NinjaLicensing.LicensePhone In lp
            Dim xAttrs As New List(Of XmlBuilder.XmlNodeAttribute)
            xAttrs.Add(New XmlBuilder.XmlNodeAttribute("PhoneID", itm.PhoneID))
            ' The status is sent by enum name rather than by number.
            xAttrs.Add(New XmlBuilder.XmlNodeAttribute("PhoneStatus", [Enum].GetName(GetType(HelpersAutoprov.Enums.PhoneStatus), itm.PhoneStatus)))
            XmlBuilder.XmlAppendNode(xDoc, xRoot, "LicensePhone", xAttrs, "")
        Next
        HelpersObnorelPublic.XML.XmlBuilder.XmlResponseToPage(xDoc)
    End Sub

    ''' <summary>
    ''' Used by IsAllowedToUseThisService; unlike ResponseErrorXML it uses an "Errors" element,
    ''' echoes the request type and does not clear the response.
    ''' </summary>
    Private Sub XmlResponseError(ByVal errorCode As Integer, ByVal errorString As String, ByVal requestType As String)
        Dim xDoc As XmlDocument = HelpersObnorelPublic.XML.XmlBuilder.XmlInitXmlDoc("NinjaAutoprov")
        Dim xRoot As XmlNode = XmlBuilder.XmlAppendNode(xDoc, xDoc.ChildNodes(1), "Errors", "")
        XmlBuilder.XmlAppendNode(xDoc, xRoot, "TimeStamp", Format(Now, "yyyyMMddHHmmss"))
        XmlBuilder.XmlAppendNode(xDoc, xRoot, "RequestType", requestType)
        XmlBuilder.XmlAppendNode(xDoc, xRoot, "ErrorCode", errorCode.ToString)
        XmlBuilder.XmlAppendNode(xDoc, xRoot, "ErrorString", errorString)
        HelpersObnorelPublic.XML.XmlBuilder.XmlResponseToPage(xDoc)
    End Sub

    Public Function IsAllowedToUseThisService(ByVal lic As XLicense.Lic, ByVal requ As System.Web.HttpRequest) As Boolean
        If lic.Licensing.RequestRemoteIPs.Count > 0 AndAlso lic.Licensing.RequestRemoteIPs.IndexOf("*") < 0 Then
            Dim requestIP As String = requ.ServerVariables("REMOTE_ADDR")
            If lic.Licensing.RequestRemoteIPs.IndexOf(requestIP) < 0 Then
                ' The first query-string value stands for the request type in the error reply.
                Dim requestType As String = "" : If requ.QueryString.Count > 0 Then requestType = requ.QueryString(0)
                XmlResponseError(ResponseErrorType.You_are_not_allowed_to_use_this_service, String.Format("Not allowed to use this service. IP ""{0}"" not authorized! Allowed IPs: {1}", requestIP, String.Join("; ", lic.Licensing.RequestRemoteIPs.ToArray)), requestType)
                ' Callers must stop on False, because the error XML has already been written.
                Return False
            End If
        End If
        Return True
    End Function

End Class
