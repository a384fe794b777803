' Describes table layouts for two database engines. Each private sub builds a fresh list of
' TableField entries, looks up the table name for an AutoprovConsts.dbTables member through
' DB.GetTableName, and passes both to HelpersObnorelPublic.SQL2.CheckDBTable. The MySQL class
' covers license request, calculation, pricing and error-log tables. The OleDB class covers
' configuration, settings, agent and account tables, and its CheckDB calls the per-table subs in a
' fixed sequence. The subs keep no state of their own, so the only call order is the one CheckDB
' sets. The two engines use different FieldType members for similar columns and mark the primary
' key through different constructor arguments.
Partial Public Class Queries
    Partial Public Class CheckDB
        Partial Private Class MySQL
            Inherits HelpersObnorelPublic.SQL2.MySQL.CheckDB

            ''' <summary>
            ''' Five columns. GUID is marked PrimaryKey by passing True as the sixth argument after
            ''' an empty fifth. In every MySQL table here the only column with the fourth argument
            ''' True is RoboTimeStamp.
            ''' </summary>
            Private Shared Sub ninja_keys_request_customers()
                ' The order of entries in this list is the column order handed to CheckDBTable,
                ' and each sub in the file follows the same GUID-first, RoboTimeStamp-last layout.
                Dim fields As New ArrayList

                fields.Add(New TableField("GUID", FieldType.String, "", False, "", True)) ' PrimaryKey
                fields.Add(New TableField("IsActive", FieldType.TinyIntValue, "", False))
                fields.Add(New TableField("Company", FieldType.MessageValue, "", False))
                fields.Add(New TableField("CreatedDate", FieldType.DateTime, "", False))
                fields.Add(New TableField("RoboTimeStamp", FieldType.TimeStampValue, "", True))

                ' The table name comes from whatever DB.GetTableName returns for the enum member,
                ' so renaming this sub does not change which table is checked.
                HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_request_customers), fields)
            End Sub

            ''' <summary>
            ''' Eleven columns. CustomerGUID and SchemeGUID are built exactly like any other plain
            ''' String column, so their ForeignKey notes are comments only and nothing in the field
            ''' list ties them to another table.
            ''' </summary>
            Private Shared Sub ninja_keys_request_license()
                Dim fields As New ArrayList

                fields.Add(New TableField("GUID", FieldType.String, "", False, "", True)) ' PrimaryKey
                fields.Add(New TableField("CustomerGUID", FieldType.String, "", False)) ' ForeignKey
                fields.Add(New TableField("SchemeGUID", FieldType.String, "", False)) ' ForeignKey
                ' Salt and BrandID appear in this request table but not in the history table that
                ' otherwise repeats most of these columns.
                fields.Add(New TableField("Salt", FieldType.String, "", False))
                fields.Add(New TableField("BrandID", FieldType.IntegerValue, "", False))
                fields.Add(New TableField("InvoiceNumber", FieldType.String, "", False))
                fields.Add(New TableField("CustomerNumber", FieldType.String, "", False))
                fields.Add(New TableField("Quantity", FieldType.IntegerValue, "", False))
                fields.Add(New TableField("LicenseKey", FieldType.String, "", False))
                fields.Add(New TableField("CreatedDate", FieldType.DateTime, "", False))
                fields.Add(New TableField("RoboTimeStamp", FieldType.TimeStampValue, "", True))

                HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_request_license), fields)
            End Sub

            ''' <summary>
            ''' Ten columns. The license table's columns are repeated here without Salt and BrandID
            ''' and with an extra RequestType integer, so a change to a shared column such as
            ''' InvoiceNumber or LicenseKey must be made in both subs.
            ''' </summary>
            Private Shared Sub ninja_keys_request_license_history()
                Dim fields As New ArrayList

                fields.Add(New TableField("GUID", FieldType.String, "", False, "", True)) ' PrimaryKey
                fields.Add(New TableField("CustomerGUID", FieldType.String, "", False)) ' ForeignKey
                fields.Add(New TableField("SchemeGUID", FieldType.String, "", False)) ' ForeignKey
                fields.Add(New TableField("RequestType", FieldType.IntegerValue, "", False))
                fields.Add(New TableField("InvoiceNumber", FieldType.String, "", False))
                fields.Add(New TableField("CustomerNumber", FieldType.String, "", False))
                fields.Add(New TableField("Quantity", FieldType.IntegerValue, "", False))
                fields.Add(New TableField("LicenseKey", FieldType.String, "", False))
                fields.Add(New TableField("CreatedDate", FieldType.DateTime, "", False))
                fields.Add(New TableField("RoboTimeStamp", FieldType.TimeStampValue, "", True))

                HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_request_license_history), fields)
            End Sub

            ''' <summary>
            ''' Eleven columns and no CreatedDate. This is the widest of the calculation tables, and
            ''' the updates, cancellations and hardcopy subs below each drop columns from it.
            ''' </summary>
            Private Shared Sub ninja_keys_request_license_calculation()
                Dim fields As New ArrayList

                fields.Add(New TableField("GUID", FieldType.String, "", False, "", True)) ' PrimaryKey
                fields.Add(New TableField("CustomerGUID", FieldType.String, "", False)) ' ForeignKey
                fields.Add(New TableField("SchemeGUID", FieldType.String, "", False)) ' ForeignKey
                fields.Add(New TableField("InvoiceNumber", FieldType.String, "", False))
                fields.Add(New TableField("CustomerNumber", FieldType.String, "", False))
                fields.Add(New TableField("LicenseKey", FieldType.String, "", False))
                ' UnitPrice uses CurrencyValue, matching the UnitPrice column of the pricing table
                ' further down.
                fields.Add(New TableField("UnitPrice", FieldType.CurrencyValue, "", False))
                fields.Add(New TableField("Quantity", FieldType.IntegerValue, "", False))
                ' CalculationDays is a MediumIntValue, the only column in the file with that type.
                fields.Add(New TableField("CalculationDays", FieldType.MediumIntValue, "", False))
                ' CalculationMonth is stored as a DoubleValue, not a date type. The same holds in
                ' the updates, cancellations and hardcopy tables, and for CalculationStart in the
                ' pricing table, so comparisons between these columns stay within one type.
                fields.Add(New TableField("CalculationMonth", FieldType.DoubleValue, "", False))
                fields.Add(New TableField("RoboTimeStamp", FieldType.TimeStampValue, "", True))

                HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_request_license_calculation), fields)
            End Sub

            ''' <summary>
            ''' Nine columns: the calculation layout without UnitPrice and CalculationDays.
            ''' </summary>
            Private Shared Sub ninja_keys_request_license_calculation_updates()
                Dim fields As New ArrayList

                fields.Add(New TableField("GUID", FieldType.String, "", False, "", True)) ' PrimaryKey
                fields.Add(New TableField("CustomerGUID", FieldType.String, "", False)) ' ForeignKey
                fields.Add(New TableField("SchemeGUID", FieldType.String, "", False)) ' ForeignKey
                fields.Add(New TableField("InvoiceNumber", FieldType.String, "", False))
                fields.Add(New TableField("CustomerNumber", FieldType.String, "", False))
                fields.Add(New TableField("LicenseKey", FieldType.String, "", False))
                fields.Add(New TableField("Quantity", FieldType.IntegerValue, "", False))
                fields.Add(New TableField("CalculationMonth", FieldType.DoubleValue, "", False))
                fields.Add(New TableField("RoboTimeStamp", FieldType.TimeStampValue, "", True))

                HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_request_license_calculation_updates), fields)
            End Sub

            ''' <summary>
            ''' Eight columns: the updates layout without Quantity.
            ''' </summary>
            Private Shared Sub ninja_keys_request_license_calculation_cancellations()
                Dim fields As New ArrayList

                fields.Add(New TableField("GUID", FieldType.String, "", False, "", True)) ' PrimaryKey
                fields.Add(New TableField("CustomerGUID", FieldType.String, "", False)) ' ForeignKey
                fields.Add(New TableField("SchemeGUID", FieldType.String, "", False)) ' ForeignKey
                fields.Add(New TableField("InvoiceNumber", FieldType.String, "", False))
                fields.Add(New TableField("CustomerNumber", FieldType.String, "", False))
                fields.Add(New TableField("LicenseKey", FieldType.String, "", False))
                fields.Add(New TableField("CalculationMonth", FieldType.DoubleValue, "", False))
                fields.Add(New TableField("RoboTimeStamp", FieldType.TimeStampValue, "", True))

                HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_request_license_calculation_cancellations), fields)
            End Sub

            ''' <summary>
            ''' Six columns. Apart from the key and timestamp, this table holds only the customer
            ''' and scheme references, the month and the PDF column.
            ''' </summary>
            Private Shared Sub ninja_keys_request_license_calculation_hardcopy()
                Dim fields As New ArrayList

                fields.Add(New TableField("GUID", FieldType.String, "", False, "", True)) ' PrimaryKey
                fields.Add(New TableField("CustomerGUID", FieldType.String, "", False)) ' ForeignKey
                fields.Add(New TableField("SchemeGUID", FieldType.String, "", False)) ' ForeignKey
                fields.Add(New TableField("CalculationMonth", FieldType.DoubleValue, "", False))
                ' PDF uses FieldType.DWGValue, a type no other column in this file uses.
                fields.Add(New TableField("PDF", FieldType.DWGValue, "", False))
                fields.Add(New TableField("RoboTimeStamp", FieldType.TimeStampValue, "", True))

                HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_request_license_calculation_hardcopy), fields)
            End Sub

            ''' <summary>
            ''' Seven columns. This is the only MySQL table here with a SchemeDesc, declared as
            ''' VarCharValue, and it has no invoice, customer number or license key columns.
            ''' </summary>
            Private Shared Sub ninja_keys_license_pricing()
                Dim fields As New ArrayList

                fields.Add(New TableField("GUID", FieldType.String, "", False, "", True)) ' PrimaryKey
                fields.Add(New TableField("CustomerGUID", FieldType.String, "", False)) ' ForeignKey
                fields.Add(New TableField("SchemeGUID", FieldType.String, "", False)) ' ForeignKey
                fields.Add(New TableField("SchemeDesc", FieldType.VarCharValue, "", False))
                fields.Add(New TableField("CalculationStart", FieldType.DoubleValue, "", False))
                fields.Add(New TableField("UnitPrice", FieldType.CurrencyValue, "", False))
                fields.Add(New TableField("RoboTimeStamp", FieldType.TimeStampValue, "", True))

                HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_pricing), fields)
            End Sub

            ''' <summary>
            ''' Twelve columns, the widest MySQL table here, and the only one with PhoneId, MD5,
            ''' ErrorType and ErrorString.
            ''' </summary>
            Private Shared Sub ninja_keys_license_error_logs()
                Dim fields As New ArrayList

                fields.Add(New TableField("GUID", FieldType.String, "", False, "", True)) ' PrimaryKey
                fields.Add(New TableField("SchemeGUID", FieldType.String, "", False)) ' ForeignKey
                ' Unlike the request tables above, the error log has no CustomerGUID. Its other
                ' ForeignKey notes sit on CustomerNumber and LicenseKey, which are plain String columns.
                fields.Add(New TableField("CustomerNumber", FieldType.String, "", False)) ' ForeignKey
                fields.Add(New TableField("LicenseKey", FieldType.String, "", False)) ' ForeignKey
                fields.Add(New TableField("PhoneId", FieldType.VarCharValue, "", False))
                fields.Add(New TableField("MD5", FieldType.String, "", False))
                fields.Add(New TableField("BrandID", FieldType.IntegerValue, "", False))
                fields.Add(New TableField("ErrorType", FieldType.IntegerValue, "", False))
                ' ErrorString uses MessageValue, the same type as the Company column of the
                ' customers table.
                fields.Add(New TableField("ErrorString", FieldType.MessageValue, "", False))
                fields.Add(New TableField("CreatedDate", FieldType.DateTime, "", False))
                fields.Add(New TableField("RoboTimeStamp", FieldType.TimeStampValue, "", True))

                HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_error_logs), fields)
            End Sub

        End Class

        Partial Private Class OleDB
            Inherits HelpersObnorelPublic.SQL2.OleDB.CheckDB

            ''' <summary>
            ''' The only member here that is not Private, so it is the entry point for the OleDB
            ''' checks. It makes 20 calls in sequence: agents and accounts first, then the rest in
            ''' name order up to params, then the four poll_ checks, then schemes. Nothing catches
            ''' exceptions here, so if one call throws, every later check is skipped.
            ''' </summary>
            Friend Shared Sub CheckDB()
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

                schemes()
            End Sub

            ''' <summary>
            ''' Nine columns. GUID is a Memo marked PrimaryKey by the fourth argument True, the same
            ''' position used by the agents and accounts GUIDs. The table name comes from
            ''' ninja_configuration, not from the sub's own name.
            ''' </summary>
            Private Shared Sub configuration()
                Dim fields As New ArrayList

                fields.Add(New TableField("GUID", FieldType.Memo, "", True)) ' PrimaryKey
                ' OLEBoolean columns get the string default "0". Active and Deleted are declared
                ' the same way in configuration, agents and accounts.
                fields.Add(New TableField("Active", FieldType.OLEBoolean, "0", False))
                fields.Add(New TableField("AprTemplatePath", FieldType.LongText, "", False))
                fields.Add(New TableField("DownloadContentType", FieldType.LongText, "", False))
                fields.Add(New TableField("DownloadFileName", FieldType.LongText, "", False))
                ' UseCryptedParams is declared LongText, not OLEBoolean.
                fields.Add(New TableField("UseCryptedParams", FieldType.LongText, "", False))
                fields.Add(New TableField("Deleted", FieldType.OLEBoolean, "0", False))
                ' Here RoboTimeStamp is an OLEDateTime with the fourth argument False, while the
                ' MySQL tables above use TimeStampValue with True. The two engines take different field
                ' types for the same column name.
                fields.Add(New TableField("RoboTimeStamp", FieldType.OLEDateTime, "", False))

                HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_configuration), fields)
            End Sub

            ''' <summary>
            ''' No GUID column. SettingType, a TinyInt with default "0", takes the fourth-argument
            ''' True that the GUID columns marked PrimaryKey use in the other OleDB tables.
            ''' </summary>
            Private Shared Sub app_settings()
                Dim fields As New ArrayList

                fields.Add(New TableField("SettingType", FieldType.TinyInt, "0", True))
                fields.Add(New TableField("SettingName", FieldType.Memo, "", False))
                fields.Add(New TableField("SettingValue", FieldType.LongText, "", False))

                ' SettingData is the only LongBinary column in the OleDB tables here.
                fields.Add(New TableField("SettingData", FieldType.LongBinary, "", False))

                fields.Add(New TableField("RoboTimeStamp", FieldType.OLEDateTime, "", False))

                HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_app_settings), fields)
            End Sub

            ''' <summary>
            ''' Fourteen columns, with login, rights, scheme and personal-name data alongside the
            ''' usual Active, Deleted and RoboTimeStamp.
            ''' </summary>
            Private Shared Sub agents()
                Dim fields As New ArrayList

                fields.Add(New TableField("GUID", FieldType.Memo, "", True)) ' PrimaryKey

                fields.Add(New TableField("Active", FieldType.OLEBoolean, "0", False))
                fields.Add(New TableField("IsSuperAdmin", FieldType.OLEBoolean, "0", False))

                ' Rights and Schemes are free LongText columns. Their contents are not structured
                ' by anything in this layout.
                fields.Add(New TableField("Rights", FieldType.LongText, "", False))
                fields.Add(New TableField("Schemes", FieldType.LongText, "", False))

                fields.Add(New TableField("LoginName", FieldType.Memo, "", False))
                ' LoginPsw is declared as a Memo like LoginName. Nothing in the layout sets it
                ' apart from other text columns.
                fields.Add(New TableField("LoginPsw", FieldType.Memo, "", False))

                ' Salutation is an OLEBoolean with default "0", like the Active and Deleted flags.
                fields.Add(New TableField("Salutation", FieldType.OLEBoolean, "0", False))
                fields.Add(New TableField("Firstname", FieldType.Text, "", False))
                fields.Add(New TableField("Lastname", FieldType.Text, "", False))
                fields.Add(New TableField("Email", FieldType.LongText, "", False))

                ' The only default in this file that is computed by a call rather than given as a
                ' literal string. HelpersObnorelPublic.Common.OleDbDate(Nothing, True) is
                ' evaluated each time agents runs, so the default passed to CheckDBTable can
                ' differ between runs.
                fields.Add(New TableField("CreatedDate", FieldType.OLEDateTime, HelpersObnorelPublic.Common.OleDbDate(Nothing, True), False))
                fields.Add(New TableField("Deleted", FieldType.OLEBoolean, "0", False))
                fields.Add(New TableField("RoboTimeStamp", FieldType.OLEDateTime, "", False))

                HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_agents), fields)
            End Sub

            ''' <summary>
            ''' Thirteen columns. Several names (active, description, pollIndex, intUsername,
            ''' intPassword, pcInfo) are lower- or camel-case, unlike the other tables. Queries must
            ''' use them exactly as written here.
            ''' </summary>
            Private Shared Sub accounts()
                Dim fields As New ArrayList

                fields.Add(New TableField("GUID", FieldType.Memo, "", True)) ' PrimaryKey

                ' refernces to schemes
                fields.Add(New TableField("SchemeGUID", FieldType.Memo, "", False))
                ' GroupGUID is a Memo like GUID but passes False as the fourth argument, so it
                ' does not take the primary-key marking.
                fields.Add(New TableField("GroupGUID", FieldType.Memo, "", False))

                fields.Add(New TableField("active", FieldType.OLEBoolean, "0", False))

                fields.Add(New TableField("description", FieldType.Text, "", False))
                ' pollIndex is a TinyInt with default "0", the same type and default as
                ' SettingType in app_settings.
                fields.Add(New TableField("pollIndex", FieldType.TinyInt, "0", False))

                fields.Add(New TableField("intUsername", FieldType.Text, "", False))
                fields.Add(New TableField("intPassword", FieldType.Text, "", False))

                ' pcInfo and CostUnit are LongText, while description and the int credentials are
                ' the shorter Text type.
                fields.Add(New TableField("pcInfo", FieldType.LongText, "", False))
                fields.Add(New TableField("CostUnit", FieldType.LongText, "", False))

                fields.Add(New TableField("Deleted", FieldType.OLEBoolean, "0", False)) ' soft delete
                fields.Add(New TableField("RoboTimeStamp", FieldType.OLEDateTime, "", False))

                HelpersObnorelPublic.SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_accounts), fields)
            End Sub

        End Class

    End Class

End Class
