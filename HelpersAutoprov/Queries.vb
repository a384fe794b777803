' Checks and creates the database schema, then seeds starting data. CheckDbTables asks
' SQL2.GetDbType which backend is in use and hands off to that backend's CheckDB; for MySQL, each
' table is declared as a list of TableField entries passed to SQL2.CheckDBTable. On a primary
' server it then does two things: it flags a base configuration file for import when the scheme,
' parameter and message tables are all empty, and it copies account credentials into the
' credentials table where none exist. The schema pass runs first because both later steps read
' those tables. CheckDefaultConfig and CheckDefaultAgent are separate public entry points that
' each insert one default row when their table has no undeleted rows.
Imports System
Imports System.Data.SqlClient
Imports System.Web
Imports HelpersObnorelPublic

Partial Public Class Queries

  Partial Public Class CheckDB

#Region "Properties"

    ''' <summary>
    ''' Set to True only by CheckBasicConfiguration in the code shown, and always together with
    ''' pBaseConfigurationData, so callers can read the flag and then the bytes.
    ''' </summary>
    Private Shared pImportBaseConfiguration As Boolean
    Public Shared ReadOnly Property ImportBaseConfiguration As Boolean
      Get
        Return pImportBaseConfiguration
      End Get
    End Property

    ''' <summary>
    ''' Holds the raw contents of the base configuration file. It stays Nothing unless the import
    ''' flag has been set.
    ''' </summary>
    Private Shared pBaseConfigurationData As Byte()
    Public Shared ReadOnly Property BaseConfigurationData As Byte()
      Get
        Return pBaseConfigurationData
      End Get
    End Property

#End Region

    ''' <summary>
    ''' Always returns True, even if a step inside reports failure. The two licensing flags only
    ''' reach the MySQL path. An unmatched database type skips the schema check, but a primary
    ''' server still runs the configuration and credential steps.
    ''' </summary>
    Public Shared Function CheckDbTables(serverType As XLicense.Enums.ServerType, licensingEnabled As Boolean, licensingUseInternRequest As Boolean) As Boolean
      Select Case SQL2.GetDbType()
        Case SQL2.dbTypes.MySQL : MySQL.CheckDB(licensingEnabled, licensingUseInternRequest)
        Case SQL2.dbTypes.OleDB : OleDB.CheckDB()
        Case SQL2.dbTypes.SQLite : SQLite.CheckDB()
      End Select

      ' These steps count and read rows, so they run after the schema pass has ensured that the
      ' tables exist.
      If serverType = XLicense.Enums.ServerType.Primary Then
        CheckBasicConfiguration()
        UpdateAccountCredentials()
      End If

      Return True
    End Function

    ''' <summary>
    ''' Counts rows across the three base tables and loads the file only when the database has none
    ''' of that configuration at all.
    ''' </summary>
    Private Shared Sub CheckBasicConfiguration()
      'Check the tables scheme | params | messages
      Dim baseConfigurationTables() As AutoprovConsts.dbTables = {AutoprovConsts.dbTables.ninja_schemes, AutoprovConsts.dbTables.ninja_params, AutoprovConsts.dbTables.ninja_messages}
      ' Example: counts of 0, 0 and 0 give 0 and trigger the load. Counts of 0, 5 and 0 give 5 and
      ' leave the existing data alone.
      Dim totalRows As Integer = 0
      For Each table As AutoprovConsts.dbTables In baseConfigurationTables
        totalRows += SQL2.SELECT_COUNT_FROM_TABLE(DB.GetTableName(table), "")
      Next
      If totalRows = 0 Then
        ' PhysicalApplicationPath ends in a backslash, so App_Data sits directly under the
        ' application root. This needs HttpContext.Current, so it only works while a web request
        ' is being handled; outside one, Current is Nothing and this line throws.
        Dim filepath As String = String.Format("{0}App_Data\base_configuration.bin", HttpContext.Current.Request.PhysicalApplicationPath)
        Dim data As Byte() = InOut.FileToByteArray("", filepath)
        ' A missing file (Nothing) or an empty file leaves both shared values untouched, so no
        ' import is flagged.
        If data IsNot Nothing AndAlso data.Length > 0 Then
          pImportBaseConfiguration = True
          pBaseConfigurationData = data
        End If
      End If
    End Sub

    ''' <summary>
    ''' Loads both tables whole and matches them in memory. Each account without a credentials row
    ''' gets one with index 0, copying its display name, usernames and password. Returns False when
    ''' there was nothing to insert, otherwise the result of SaveMultiRow. CheckDbTables ignores
    ''' this value.
    ''' </summary>
    Private Shared Function UpdateAccountCredentials() As Boolean
      Dim res As Boolean = False
      Dim ninjaAccountsTableName As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_accounts)
      Dim ninjaAccountCredentialsTableName As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_account_credentials)

      Dim dt_accounts As DataTable = SQL2.SELECT_FROM_TABLE(ninjaAccountsTableName, "", "")
      Dim dt_credentials As DataTable = SQL2.SELECT_FROM_TABLE(ninjaAccountCredentialsTableName, "", "")

      Dim rows As New ArrayList
      For Each acc As DataRow In dt_accounts.Rows
        ' The GUID is wrapped in quotes for the DataTable filter syntax. For example, an account
        ' GUID abc gives the filter AccountGUID='abc'. Any number of existing rows, one or more,
        ' counts as already migrated.
        Dim credRows() As DataRow = dt_credentials.Select(String.Format("AccountGUID='{0}'", acc("GUID")))
        If credRows.Length = 0 Then
          ' The column test does not depend on the row, so either every uncovered account is
          ' copied or none is. The MySQL accounts definition below declares none of these four
          ' columns, so copying happens only where the loaded table actually carries them.
          If dt_accounts.Columns.Contains("DisplayName") And dt_accounts.Columns.Contains("Username") And dt_accounts.Columns.Contains("AuthUsername") And dt_accounts.Columns.Contains("Password") Then
            Dim fields As New ArrayList
            fields.Add(New SQL2.FieldValue(fieldName:="AccountGUID", value:=acc("GUID")))
            ' The copied set becomes index 0, matching the CredentialsIndex column of the
            ' credentials table.
            fields.Add(New SQL2.FieldValue(fieldName:="CredentialsIndex", value:=0))
            fields.Add(New SQL2.FieldValue(fieldName:="DisplayName", value:=acc("DisplayName")))
            fields.Add(New SQL2.FieldValue(fieldName:="Username", value:=acc("Username")))
            fields.Add(New SQL2.FieldValue(fieldName:="AuthUsername", value:=acc("AuthUsername")))
            fields.Add(New SQL2.FieldValue(fieldName:="Password", value:=acc("Password")))
            rows.Add(fields)
          End If
        End If
      Next
      ' Skipping the save on an empty list avoids a database call with no rows and leaves res at
      ' False.
      If rows.Count > 0 Then
        res = SQL2.SaveMultiRow(ninjaAccountCredentialsTableName, rows, "GUID", GetType(String), 0)
      End If

      Return res
    End Function

    ''' <summary>
    ''' Runs only when every configuration row is deleted or none exist, so calling it repeatedly
    ''' adds at most one live row. The row does not set Deleted, so how the new row counts on the
    ''' next call depends on that column's default.
    ''' </summary>
    Public Shared Sub CheckDefaultConfig()
      Dim ninjaConfigurationTableName As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_configuration)
      If SQL2.SELECT_COUNT_FROM_TABLE(ninjaConfigurationTableName, "Deleted=0") = 0 Then
        Dim fields As New ArrayList
        ' The 32-character GUID fits the CHAR32 GUID column in the MySQL definition. The same
        ' value is passed to SaveRow as the key.
        Dim objGUID As String = HelpersObnorelPublic.Common.NewGUID(32)
        fields.Add(New SQL2.FieldValue(fieldName:="GUID", value:=objGUID))
        ' The name is written here as active, while the MySQL definition declares Active. MySQL
        ' matches column names without regard to case.
        fields.Add(New SQL2.FieldValue(fieldName:="active", value:=1))
        fields.Add(New SQL2.FieldValue(fieldName:="AprTemplatePath", value:="c:\xwcg\xwcg_template.apr"))
        fields.Add(New SQL2.FieldValue(fieldName:="DownloadContentType", value:="application/apr"))
        fields.Add(New SQL2.FieldValue(fieldName:="DownloadFileName", value:="key.apr"))
        ' The MySQL definition makes UseCryptedParams a VARCHAR255 column, so this 1 is stored
        ' there as text.
        fields.Add(New SQL2.FieldValue(fieldName:="UseCryptedParams", value:=1))
        SQL2.SaveRow(ninjaConfigurationTableName, fields, "GUID", objGUID, True)
      End If
    End Sub

    ''' <summary>
    ''' Creates a super-admin agent, but only when there is no undeleted agent. Deleted is set to 0
    ''' explicitly, so the next call counts this row and inserts nothing.
    ''' </summary>
    Public Shared Sub CheckDefaultAgent()
      Dim ninjaAgentsTableName As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_agents)

      If SQL2.SELECT_COUNT_FROM_TABLE(ninjaAgentsTableName, "Deleted=0") = 0 Then
        Dim fields As New ArrayList
        Dim objGUID As String = HelpersObnorelPublic.Common.NewGUID(32)
        fields.Add(New SQL2.FieldValue(fieldName:="GUID", value:=objGUID))
        fields.Add(New SQL2.FieldValue(fieldName:="active", value:=1))
        ' Rights and Schemes are left empty for this agent, with the super-admin flag set instead.
        fields.Add(New SQL2.FieldValue(fieldName:="isSuperAdmin", value:=1))
        fields.Add(New SQL2.FieldValue(fieldName:="Rights", value:=""))
        fields.Add(New SQL2.FieldValue(fieldName:="Schemes", value:=""))
        fields.Add(New SQL2.FieldValue(fieldName:="LoginName", value:="1"))
        fields.Add(New SQL2.FieldValue(fieldName:="LoginPsw", value:="1"))
        fields.Add(New SQL2.FieldValue(fieldName:="Salutation", value:=0))
        fields.Add(New SQL2.FieldValue(fieldName:="Firstname", value:="Super"))
        fields.Add(New SQL2.FieldValue(fieldName:="Lastname", value:="Admin"))
        fields.Add(New SQL2.FieldValue(fieldName:="Email", value:="superadmin@mydomain.com"))
        fields.Add(New SQL2.FieldValue(fieldName:="Deleted", value:=0))
        SQL2.SaveRow(ninjaAgentsTableName, fields, "GUID", objGUID, True)
      End If
    End Sub

    Partial Private Class MySQL
      Inherits SQL2.MySQL.CheckDB

      ''' <summary>
      ''' Checks the core tables in a fixed order. The two flags are checked independently, so the
      ''' request and pricing tables can be checked without the license code tables. Only
      ''' ninja_keys_license_codes receives licensingUseInternRequest.
      ''' </summary>
      Friend Shared Sub CheckDB(licensingEnabled As Boolean, licensingUseInternRequest As Boolean)
        agents()
        accounts()
        account_credentials()
        app_settings()
        autobackup()
        configuration()
        contact_groups()
        contacts()
        files()
        forms()
        groups()
        logs()
        message_editor()
        messages()
        params()
        poll_requests()
        poll_messages()
        poll_reload()
        poll_counter()
        poll_incoming()
        schemes()
        db_logs()

        If licensingEnabled Then
          ninja_keys_license_codes(licensingUseInternRequest)
          ninja_keys_license_codes_phoneids()
          ninja_keys_license_codes_phoneids_deletes()
          ninja_keys_license_codes_params()
          ninja_keys_license_codes_logs()
          ninja_keys_license_error_logs()
        End If
        If licensingUseInternRequest Then
          ninja_keys_request_customers()
          ninja_keys_request_license()
          ninja_keys_request_license_history()
          ninja_keys_request_license_calculation()
          ninja_keys_request_license_calculation_updates()
          ninja_keys_request_license_calculation_cancellations()
          ninja_keys_request_license_calculation_hardcopy()
          ninja_keys_license_pricing()
        End If
      End Sub

      ''' <summary>
      ''' In every field list, the third TableField argument names the field listed just before it,
      ''' and the first field passes an empty string. Keep that chain intact when inserting or
      ''' reordering a column. The sixth argument is True only for the first field, GUID.
      ''' </summary>
      Private Shared Sub configuration()
        Dim fields As New ArrayList
        fields.Add(New SQL2.MySQL.CheckDB.TableField("GUID", SQL2.MySQL.CheckDB.FieldType.CHAR32, "", False, "", True, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("Active", SQL2.MySQL.CheckDB.FieldType.BOOLEAN0, "GUID", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("AprTemplatePath", SQL2.MySQL.CheckDB.FieldType.VARCHAR255, "Active", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("DownloadContentType", SQL2.MySQL.CheckDB.FieldType.VARCHAR255, "AprTemplatePath", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("DownloadFileName", SQL2.MySQL.CheckDB.FieldType.VARCHAR255, "DownloadContentType", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("UseCryptedParams", SQL2.MySQL.CheckDB.FieldType.VARCHAR255, "DownloadFileName", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("Deleted", SQL2.MySQL.CheckDB.FieldType.BOOLEAN0, "UseCryptedParams", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("RoboTimeStamp", SQL2.MySQL.CheckDB.FieldType.ROBOTIMESTAMP, "Deleted", True, "", False, False))

        SQL2.CheckDBTable(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_configuration), fields)
      End Sub

      ''' <summary>
      ''' Unlike the other tables, this one has no GUID; its first field is SettingType, which
      ''' carries ConfigurationTypes.INI in the fifth argument and True in the sixth. Its
      ''' RoboTimeStamp passes False as the fourth argument, and the True there goes to SettingData
      ''' instead.
      ''' </summary>
      Private Shared Sub app_settings()
        Dim fields As New ArrayList
        fields.Add(New SQL2.MySQL.CheckDB.TableField("SettingType", SQL2.MySQL.CheckDB.FieldType.TINYINT1, "", False, ConfigurationTypes.INI, True, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("SettingName", SQL2.MySQL.CheckDB.FieldType.CHAR32, "SettingType", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("SettingValue", SQL2.MySQL.CheckDB.FieldType.VARCHAR255, "SettingName", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("SettingData", SQL2.MySQL.CheckDB.FieldType.TEXT, "SettingValue", True, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("RoboTimeStamp", SQL2.MySQL.CheckDB.FieldType.ROBOTIMESTAMP, "SettingData", False, "", False, False))

        SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_app_settings), fields)
      End Sub

      ''' <summary>
      ''' The columns match those written by CheckDefaultAgent, except CreatedDate, which that seed
      ''' row does not fill.
      ''' </summary>
      Private Shared Sub agents()
        Dim fields As New ArrayList
        fields.Add(New SQL2.MySQL.CheckDB.TableField("GUID", SQL2.MySQL.CheckDB.FieldType.CHAR32, "", False, "", True, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("Active", SQL2.MySQL.CheckDB.FieldType.BOOLEAN0, "GUID", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("IsSuperAdmin", SQL2.MySQL.CheckDB.FieldType.BOOLEAN0, "Active", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("Rights", SQL2.MySQL.CheckDB.FieldType.VARCHAR255, "IsSuperAdmin", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("Schemes", SQL2.MySQL.CheckDB.FieldType.VARCHAR255, "Rights", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("LoginName", SQL2.MySQL.CheckDB.FieldType.CHAR32, "Schemes", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("LoginPsw", SQL2.MySQL.CheckDB.FieldType.CHAR32, "LoginName", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("Salutation", SQL2.MySQL.CheckDB.FieldType.BOOLEAN0, "LoginPsw", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("Firstname", SQL2.MySQL.CheckDB.FieldType.VARCHAR100, "Salutation", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("Lastname", SQL2.MySQL.CheckDB.FieldType.VARCHAR100, "Firstname", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("Email", SQL2.MySQL.CheckDB.FieldType.VARCHAR255, "Lastname", False, "", False, False))

        fields.Add(New SQL2.MySQL.CheckDB.TableField("CreatedDate", SQL2.MySQL.CheckDB.FieldType.DATETIME, "Email", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("Deleted", SQL2.MySQL.CheckDB.FieldType.BOOLEAN0, "CreatedDate", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("RoboTimeStamp", SQL2.MySQL.CheckDB.FieldType.ROBOTIMESTAMP, "Deleted", True, "", False, False))

        SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_agents), fields)
      End Sub

      ''' <summary>
      ''' Holds no credential text. Login data lives in the account_credentials table, which is
      ''' linked back through AccountGUID.
      ''' </summary>
      Private Shared Sub accounts()
        Dim fields As New ArrayList
        fields.Add(New SQL2.MySQL.CheckDB.TableField("GUID", SQL2.MySQL.CheckDB.FieldType.CHAR32, "", False, "", True, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("SchemeGUID", SQL2.MySQL.CheckDB.FieldType.CHAR32, "GUID", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("GroupGUID", SQL2.MySQL.CheckDB.FieldType.CHAR32, "SchemeGUID", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("active", SQL2.MySQL.CheckDB.FieldType.BOOLEAN0, "GroupGUID", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("description", SQL2.MySQL.CheckDB.FieldType.VARCHAR100, "active", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("pollIndex", SQL2.MySQL.CheckDB.FieldType.INT3, "description", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("intUsername", SQL2.MySQL.CheckDB.FieldType.VARCHAR100, "pollIndex", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("intPassword", SQL2.MySQL.CheckDB.FieldType.VARCHAR100, "intUsername", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("pcInfo", SQL2.MySQL.CheckDB.FieldType.VARCHAR255, "intPassword", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("CostUnit", SQL2.MySQL.CheckDB.FieldType.VARCHAR255, "pcInfo", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("Deleted", SQL2.MySQL.CheckDB.FieldType.BOOLEAN0, "CostUnit", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("RoboTimeStamp", SQL2.MySQL.CheckDB.FieldType.ROBOTIMESTAMP, "Deleted", True, "", False, False))

        SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_accounts), fields)
      End Sub

      ''' <summary>
      ''' Declares GUID plus exactly the columns that UpdateAccountCredentials fills when it copies
      ''' from the accounts table.
      ''' </summary>
      Private Shared Sub account_credentials()
        Dim fields As New ArrayList
        fields.Add(New SQL2.MySQL.CheckDB.TableField("GUID", SQL2.MySQL.CheckDB.FieldType.CHAR32, "", False, "", True, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("AccountGUID", SQL2.MySQL.CheckDB.FieldType.CHAR32, "GUID", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("CredentialsIndex", SQL2.MySQL.CheckDB.FieldType.INT3, "AccountGUID", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("DisplayName", SQL2.MySQL.CheckDB.FieldType.VARCHAR100, "CredentialsIndex", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("Username", SQL2.MySQL.CheckDB.FieldType.VARCHAR100, "DisplayName", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("AuthUsername", SQL2.MySQL.CheckDB.FieldType.VARCHAR100, "Username", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("Password", SQL2.MySQL.CheckDB.FieldType.VARCHAR100, "AuthUsername", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("RoboTimeStamp", SQL2.MySQL.CheckDB.FieldType.ROBOTIMESTAMP, "Password", False, "", False, False))

        SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_account_credentials), fields)
      End Sub

      ''' <summary>
      ''' Has no Deleted or RoboTimeStamp column, unlike most tables here. Rows are identified only
      ''' by GUID and CreatedDate.
      ''' </summary>
      Private Shared Sub autobackup()
        Dim fields As New ArrayList
        fields.Add(New SQL2.MySQL.CheckDB.TableField("GUID", SQL2.MySQL.CheckDB.FieldType.CHAR32, "", False, "", True, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("DataLength", SQL2.MySQL.CheckDB.FieldType.INT16, "GUID", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("CntTables", SQL2.MySQL.CheckDB.FieldType.TINYINT1, "DataLength", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("CntRows", SQL2.MySQL.CheckDB.FieldType.INT16, "CntTables", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("CntErrors", SQL2.MySQL.CheckDB.FieldType.INT16, "CntRows", False, "", False, False))

        fields.Add(New SQL2.MySQL.CheckDB.TableField("CreatedDate", SQL2.MySQL.CheckDB.FieldType.DATETIME, "CntErrors", False, "", False, False))

        SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_autobackup), fields)
      End Sub

      ''' <summary>
      ''' ExternGUID is CHAR64, twice the width of the internal GUID columns, so it can hold longer
      ''' identifiers.
      ''' </summary>
      Private Shared Sub contact_groups()
        Dim fields As New ArrayList
        fields.Add(New SQL2.MySQL.CheckDB.TableField("GUID", SQL2.MySQL.CheckDB.FieldType.CHAR32, "", False, "", True, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("ExternGUID", SQL2.MySQL.CheckDB.FieldType.CHAR64, "GUID", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("SchemeGUID", SQL2.MySQL.CheckDB.FieldType.CHAR32, "ExternGUID", False, "", False, False))

        fields.Add(New SQL2.MySQL.CheckDB.TableField("Persistent", SQL2.MySQL.CheckDB.FieldType.BOOLEAN0, "SchemeGUID", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("ReadOnly", SQL2.MySQL.CheckDB.FieldType.BOOLEAN0, "Persistent", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("Expanded", SQL2.MySQL.CheckDB.FieldType.BOOLEAN0, "ReadOnly", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("Designation", SQL2.MySQL.CheckDB.FieldType.VARCHAR100, "Expanded", False, "", False, False))

        fields.Add(New SQL2.MySQL.CheckDB.TableField("CreatedDate", SQL2.MySQL.CheckDB.FieldType.DATETIME, "Designation", False, "", False, False))
        fields.Add(New SQL2.MySQL.CheckDB.TableField("RoboTimeStamp", SQL2.MySQL.CheckDB.FieldType.ROBOTIMESTAMP, "CreatedDate", True, "", False, False))

        SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_contact_groups), fields)
      End Sub

    End Class

  End Class

End Class
