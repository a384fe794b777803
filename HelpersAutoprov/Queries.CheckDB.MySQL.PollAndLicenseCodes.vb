' Declares the expected column layout of each of eleven tables (the poll, scheme, database-log,
' license-code and module tables) as an ordered ArrayList of SQL2.MySQL.CheckDB.TableField
' descriptors. Each list is handed to SQL2.CheckDBTable together with a table name that
' DB.GetTableName resolves from an AutoprovConsts.dbTables member. Every method builds its own
' local list, so the methods share no state and their order of calls does not matter. In most
' lists the third constructor argument repeats the name of the field added just before it, forming
' a chain from GUID onward, while some tables pass an empty string there for some or all fields.
' GUID is the first field of every list and the only field whose sixth argument is True.
Imports System.Web.HttpContext
Imports HelpersObnorelPublic

Partial Public Class Queries

    Partial Public Class CheckDB
        ' ########################## ' MySQL ##########################

        Partial Private Class MySQL
            Inherits SQL2.MySQL.CheckDB

            ''' <summary>
            ''' Builds nine fields: five VarChar GUID-style columns, PollMessageID, the Int
            ''' MessageLevel and two DateTime columns. Unlike every other method here, it declares
            ''' no RoboTimeStamp field, so CreatedDate is the last entry. Every third argument names
            ''' the field directly above it, so the chain is unbroken from GUID down to CreatedDate.
            ''' </summary>
            Private Shared Sub poll_messages()

                Dim Fields As New ArrayList
                ' GUID opens the list. It passes an empty third argument because no field precedes
                ' it, and it has the only True in the sixth position in this method, the same
                ' pattern every table in the file follows.
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("GUID",    SQL2.MySQL.CheckDB.FieldType.VarChar,   "",                   False,  "",         True,   False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("MessageEditorGUID",       SQL2.MySQL.CheckDB.FieldType.VarChar,   "GUID",  False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("SchemeGUID",              SQL2.MySQL.CheckDB.FieldType.VarChar,   "MessageEditorGUID",  False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("GroupGUID",               SQL2.MySQL.CheckDB.FieldType.VarChar,   "SchemeGUID",  False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("AccountGUID",             SQL2.MySQL.CheckDB.FieldType.VarChar,   "GroupGUID",  False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("PollMessageID",           SQL2.MySQL.CheckDB.FieldType.VarChar,   "AccountGUID",  False,  "",         False,  False))
                ' MessageLevel is the only numeric column in this table. Everything before it is
                ' VarChar and everything after it is DateTime.
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("MessageLevel",                SQL2.MySQL.CheckDB.FieldType.Int,       "PollMessageID",  False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("MessageDateLimit",    SQL2.MySQL.CheckDB.FieldType.DateTime,  "MessageLevel",  False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("CreatedDate",         SQL2.MySQL.CheckDB.FieldType.DateTime,  "MessageDateLimit", False,  "",         False,  False))

                ' The table name is not a literal. It is resolved from the enum member through
                ' DB.GetTableName, so the physical name comes from that helper and a rename there
                ' carries through to this check without editing this method.
                SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_messages), Fields)

            End Sub

            ''' <summary>
            ''' Builds five fields in an unbroken chain: GUID, SchemeGUID, the MediumInt PollCount
            ''' and the two date columns. It is the smallest chained table besides poll_incoming and
            ''' ninja_keys_license_codes_params.
            ''' </summary>
            Private Shared Sub poll_counter()

                Dim Fields As New ArrayList
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("GUID",            SQL2.MySQL.CheckDB.FieldType.VarChar,   "",                     False,  "",         True,   False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("SchemeGUID",      SQL2.MySQL.CheckDB.FieldType.VarChar,   "GUID",    False,  "",         False,  False))
                ' PollCount is the only field in the file with a non-empty fifth argument. CStr(0)
                ' turns the integer zero into the string "0" because that slot takes text, while
                ' every other field passes an empty string there.
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("PollCount",       SQL2.MySQL.CheckDB.FieldType.MediumInt, "SchemeGUID",    False,  CStr(0),         False,  False))

                Fields.Add(New SQL2.MySQL.CheckDB.TableField("CreatedDate",     SQL2.MySQL.CheckDB.FieldType.DateTime,  "PollCount",     False,  "",         False,  False))
                ' The fourth argument of RoboTimeStamp is False here, as in poll_incoming and the
                ' phoneids, logs and phoneids_deletes tables. The schemes, db_logs,
                ' ninja_keys_license_codes, params and both xwcg tables pass True for the same
                ' field, so keep that distinction when copying a layout between tables.
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("RoboTimeStamp",   SQL2.MySQL.CheckDB.FieldType.TimeStamp, "CreatedDate",     False,  "",         False,  False))

                SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_counter), Fields)

            End Sub

            ''' <summary>
            ''' Builds five chained fields in which LICID is declared as Text. xwcg_modules declares
            ''' a column of the same name as SmallInt, so values moved between the two tables change
            ''' type.
            ''' </summary>
            Private Shared Sub poll_incoming()

                Dim Fields As New ArrayList
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("GUID",                 SQL2.MySQL.CheckDB.FieldType.VarChar,  "",             False,  "",         True,   False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("SchemeGUID",           SQL2.MySQL.CheckDB.FieldType.VarChar,  "GUID",      False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("LICID",                SQL2.MySQL.CheckDB.FieldType.Text,     "SchemeGUID",      False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("CreatedDate",          SQL2.MySQL.CheckDB.FieldType.DateTime, "LICID",     False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("RoboTimeStamp",        SQL2.MySQL.CheckDB.FieldType.TimeStamp,"CreatedDate",     False,  "",         False,  False))

                SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_incoming), Fields)

            End Sub

            ''' <summary>
            ''' Builds the largest fixed list in the file, twenty-two fields, chained without a gap
            ''' from GUID through RoboTimeStamp. Inserting a new column in the middle means pointing
            ''' the new field's third argument at its predecessor and updating the third argument of
            ''' the field that follows it; otherwise the chain no longer matches the list order.
            ''' </summary>
            Private Shared Sub schemes()

                Dim Fields As New ArrayList
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("GUID",               SQL2.MySQL.CheckDB.FieldType.VarChar,     "",              False,  "",         True,   False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("Description",        SQL2.MySQL.CheckDB.FieldType.Text,        "GUID",          False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("active",             SQL2.MySQL.CheckDB.FieldType.Boolean,     "Description",   False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("isBrand",            SQL2.MySQL.CheckDB.FieldType.Boolean,     "active",        False,  "",         False,  False))
                ' fetchUrlSequence is an Int, while pollIndex further down is also Int and
                ' pollTimer is Decimal. These are the only numeric non-boolean columns before
                ' brandId.
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("fetchUrlSequence",   SQL2.MySQL.CheckDB.FieldType.Int,         "isBrand",       False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("phoneId",            SQL2.MySQL.CheckDB.FieldType.Text,        "fetchUrlSequence",      False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("disablePoll",        SQL2.MySQL.CheckDB.FieldType.Boolean,     "phoneId",       False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("priorPoll",          SQL2.MySQL.CheckDB.FieldType.Boolean,     "disablePoll",   False,  "",         False,  False))
                ' pollTimer is the only Decimal column declared anywhere in this file.
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("pollTimer",          SQL2.MySQL.CheckDB.FieldType.Decimal,     "priorPoll",   False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("pollIndex",          SQL2.MySQL.CheckDB.FieldType.Int,         "pollTimer",       False,  "",         False,  False))
                ' brandId is BigInt here, whereas ninja_keys_license_codes declares its BrandID
                ' column as VarChar. The two tables therefore store a brand identifier under
                ' different types and capitalisation.
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("brandId",            SQL2.MySQL.CheckDB.FieldType.BigInt,      "pollIndex",       False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("setupTemplate",      SQL2.MySQL.CheckDB.FieldType.TinyText,    "brandId",       False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("ACSActive",          SQL2.MySQL.CheckDB.FieldType.Boolean,     "setupTemplate",       False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("ACSServer",          SQL2.MySQL.CheckDB.FieldType.LongText,    "ACSActive",       False,  "",         False,  False))
                ' maxLicences and brandId are this table's two BigInt columns. ACSServer directly
                ' above it is the only LongText column in the table.
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("maxLicences",        SQL2.MySQL.CheckDB.FieldType.BigInt,      "ACSServer",       False,  "",         False,  False))

                Fields.Add(New SQL2.MySQL.CheckDB.TableField("validUntil",   SQL2.MySQL.CheckDB.FieldType.DateTime,    "maxLicences",         False,  "",         False,  False))

                ' The four force* boolean columns form a consecutive block, each chained to the
                ' one before, starting after validUntil.
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("forceDisplayName",   SQL2.MySQL.CheckDB.FieldType.Boolean,          "validUntil",             False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("forceUsername",      SQL2.MySQL.CheckDB.FieldType.Boolean,          "forceDisplayName",         False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("forceAuthUsername",  SQL2.MySQL.CheckDB.FieldType.Boolean,          "forceUsername",         False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("forcePassword",      SQL2.MySQL.CheckDB.FieldType.Boolean,          "forceAuthUsername",         False,  "",         False,  False))


                ' Deleted is chained to forcePassword, the last of the force* block. It sits just
                ' before RoboTimeStamp, so any column added after the force* block needs Deleted's
                ' third argument moved to the new column.
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("Deleted",         SQL2.MySQL.CheckDB.FieldType.Boolean,     "forcePassword",       False,  "",         False,  False))
                ' RoboTimeStamp passes True as its fourth argument here, unlike the poll_counter
                ' and poll_incoming timestamp fields.
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("RoboTimeStamp",   SQL2.MySQL.CheckDB.FieldType.TimeStamp,   "Deleted",       True,  "",         False,  False))
                SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_schemes), Fields)

            End Sub

            ''' <summary>
            ''' Builds seven fields, and every third argument is an empty string, including those
            ''' after GUID. So unlike the chained tables, no field names a predecessor. Only
            ''' RoboTimeStamp has True in the fourth position.
            ''' </summary>
            Private Shared Sub db_logs()

                Dim Fields As New ArrayList
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("GUID",           SQL2.MySQL.CheckDB.FieldType.VarChar,  "",              False,  "",         True,   False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("agentGUID",      SQL2.MySQL.CheckDB.FieldType.VarChar,  "",      False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("callerFunction", SQL2.MySQL.CheckDB.FieldType.Text,   "",      False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("dbTable",        SQL2.MySQL.CheckDB.FieldType.VarChar,  "",      False,  "",         False,  False))
                ' sqlQuery is LongText while callerFunction is Text and dbTable is VarChar. The
                ' column that holds a full query therefore gets the widest text type of the three.
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("sqlQuery",       SQL2.MySQL.CheckDB.FieldType.LongText, "",      False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("CreatedDate",    SQL2.MySQL.CheckDB.FieldType.DateTime, "",      False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("RoboTimeStamp",  SQL2.MySQL.CheckDB.FieldType.TimeStamp,"",      True,   "",         False,  False))
                SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_db_logs), Fields)

            End Sub

            ''' <summary>
            ''' The column list depends on useInternRequest. With False it holds twenty fields; with
            ''' True four more VarChar columns are inserted right after GUID, for twenty-four. The
            ''' same table name is passed in both cases, so the flag selects which layout is
            ''' checked, not which table.
            ''' </summary>
            Private Shared Sub ninja_keys_license_codes(useInternRequest As Boolean)
                Dim Fields As New ArrayList
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("GUID",                    SQL2.MySQL.CheckDB.FieldType.VarChar,    "",                False,  "",         True,   False))
                ' When the flag is set, CustomerGUID and the three Shop* columns are added in a
                ' chain starting after GUID. This block must stay directly after GUID, because the
                ' next field's third argument assumes ShopArticleGUID is the last field added
                ' whenever the block is present.
                If useInternRequest Then
                    Fields.Add(New SQL2.MySQL.CheckDB.TableField("CustomerGUID",            SQL2.MySQL.CheckDB.FieldType.VarChar,   "GUID",             False,  "",         False,  False))
                    Fields.Add(New SQL2.MySQL.CheckDB.TableField("ShopCustomerGUID",        SQL2.MySQL.CheckDB.FieldType.VarChar,       "CustomerGUID",             False,  "",         False,  False))
                    Fields.Add(New SQL2.MySQL.CheckDB.TableField("ShopInvoiceGUID",         SQL2.MySQL.CheckDB.FieldType.VarChar,       "ShopCustomerGUID",             False,  "",         False,  False))
                    Fields.Add(New SQL2.MySQL.CheckDB.TableField("ShopArticleGUID",         SQL2.MySQL.CheckDB.FieldType.VarChar,        "ShopInvoiceGUID",             False,  "",         False,  False))
                End If
                ' IIf picks the predecessor name so the chain stays intact in both layouts. For
                ' example, useInternRequest True gives "ShopArticleGUID", False gives "GUID". IIf
                ' returns Object and evaluates both branches, which is harmless here because both
                ' are literals, and CStr converts the result back to the String the constructor's
                ' third slot takes.
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("CustomerNumber",          SQL2.MySQL.CheckDB.FieldType.VarChar,        CStr(IIf(useInternRequest, "ShopArticleGUID", "GUID")),             False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("InvoiceNumber",           SQL2.MySQL.CheckDB.FieldType.VarChar,        "CustomerNumber",              False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("SchemeGUID",              SQL2.MySQL.CheckDB.FieldType.VarChar,        "InvoiceNumber",             False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("BrandID",                 SQL2.MySQL.CheckDB.FieldType.VarChar,   "SchemeGUID",                False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("RequestedOn",             SQL2.MySQL.CheckDB.FieldType.DateTime,  "BrandID",                False,  "",         False,  False))
                ' LicenseKey is TinyText. The phoneids, logs and phoneids_deletes tables declare
                ' their LicenseKey columns with the same TinyText type, so a change of type here
                ' would need the same change in those three methods.
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("LicenseKey",              SQL2.MySQL.CheckDB.FieldType.TinyText,  "RequestedOn",                False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("LicenseCounter",          SQL2.MySQL.CheckDB.FieldType.BigInt,    "LicenseKey",                False,  "",         False,  False))
                ' Factor is the only Double column in the file. LicenseCounter directly above it
                ' is BigInt.
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("Factor",                  SQL2.MySQL.CheckDB.FieldType.Double,        "LicenseCounter",                False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("IsActive",                SQL2.MySQL.CheckDB.FieldType.Boolean,       "Factor",                False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("IsTestKey",               SQL2.MySQL.CheckDB.FieldType.Boolean,       "IsActive",                False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("LicenseDate",             SQL2.MySQL.CheckDB.FieldType.DateTime,  "IsTestKey",                False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("ValidUntil",              SQL2.MySQL.CheckDB.FieldType.DateTime,  "LicenseDate",                False,  "",         False,  False))
                ' Firstname, Lastname and Company are LongText, and CustomerNumber2 after them
                ' goes back to VarChar like CustomerNumber at the top of the list.
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("Firstname",               SQL2.MySQL.CheckDB.FieldType.LongText,  "ValidUntil",                  False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("Lastname",                SQL2.MySQL.CheckDB.FieldType.LongText,   "Firstname",                   False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("Company",                 SQL2.MySQL.CheckDB.FieldType.LongText,  "Lastname",                   False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("CustomerNumber2",         SQL2.MySQL.CheckDB.FieldType.VarChar,   "Company",                    False,  "",         False,  False))

                Fields.Add(New SQL2.MySQL.CheckDB.TableField("CreatedDate",             SQL2.MySQL.CheckDB.FieldType.DateTime,   "CustomerNumber2",                    False,  "",         False,  False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("ChangedDate",             SQL2.MySQL.CheckDB.FieldType.DateTime,   "CreatedDate",                    False,  "",         False,  False))
                ' This table is the only one here with both CreatedDate and ChangedDate.
                ' RoboTimeStamp is chained to ChangedDate and passes True as its fourth argument.
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("RoboTimeStamp",           SQL2.MySQL.CheckDB.FieldType.TimeStamp,  "ChangedDate",                    True,   "",         False,  False))
                SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes), Fields)
            End Sub
            ''' <summary>
            ''' Builds eleven fields. The chain runs from GUID through LastVersionUpdate, but the
            ''' final CreatedDate and RoboTimeStamp fields pass an empty third argument instead of
            ''' naming their predecessor.
            ''' </summary>
            Private Shared Sub ninja_keys_license_codes_phoneids()
                Dim Fields As New ArrayList
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("GUID",            SQL2.MySQL.CheckDB.FieldType.VarChar,  "",     False, "", True, False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("LicenseKey",      SQL2.MySQL.CheckDB.FieldType.TinyText,    "GUID",      False, "", False, False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("PhoneId",         SQL2.MySQL.CheckDB.FieldType.Text,        "LicenseKey",      False, "", False, False))
                ' MD5 is VarChar, whereas PhoneId above it is Text and LicenseKey is TinyText. All
                ' three identifier-like columns of this table use different string types.
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("MD5",             SQL2.MySQL.CheckDB.FieldType.VarChar,     "PhoneId",      False, "", False, False))
                ' PhoneStatus is TinyInt, matching the PhoneStatus column of
                ' ninja_keys_license_codes_logs.
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("PhoneStatus",     SQL2.MySQL.CheckDB.FieldType.TinyInt,     "MD5",      False, "", False, False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("SoftwareVersion", SQL2.MySQL.CheckDB.FieldType.TinyText,    "PhoneStatus",      False, "", False, False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("LocalIP",       SQL2.MySQL.CheckDB.FieldType.TinyText,     "SoftwareVersion",      False, "", False, False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("WinUser",         SQL2.MySQL.CheckDB.FieldType.Text,        "LocalIP",      False, "", False, False))

                ' LastVersionUpdate is the last field still chained by name, to WinUser. It is the
                ' only DateTime column in this table besides CreatedDate.
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("LastVersionUpdate",         SQL2.MySQL.CheckDB.FieldType.DateTime,        "WinUser",      False, "", False, False))

                ' From here on the third argument is an empty string rather than
                ' "LastVersionUpdate". If these two fields are to follow the chain like the
                ' earlier ones, this argument has to name their actual predecessor.
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("CreatedDate",     SQL2.MySQL.CheckDB.FieldType.DateTime, "", False, "", False, False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("RoboTimeStamp",   SQL2.MySQL.CheckDB.FieldType.TimeStamp,     "", False, "", False, False))

                SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids), Fields)

            End Sub

            ''' <summary>
            ''' Builds five fields chained from GUID to RoboTimeStamp. LicenseCodeGUID is VarChar
            ''' like the GUID column declared first in ninja_keys_license_codes, and Params holds
            ''' its text as LongText.
            ''' </summary>
            Private Shared Sub ninja_keys_license_codes_params()

                Dim Fields As New ArrayList
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("GUID",            SQL2.MySQL.CheckDB.FieldType.VarChar,  "",     False, "", True, False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("LicenseCodeGUID", SQL2.MySQL.CheckDB.FieldType.VarChar, "GUID",      False, "", False, False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("Params",          SQL2.MySQL.CheckDB.FieldType.LongText, "LicenseCodeGUID",      False, "", False, False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("CreatedDate",     SQL2.MySQL.CheckDB.FieldType.DateTime, "Params",      False, "", False, False))
                ' RoboTimeStamp here passes True in the fourth position and is chained to
                ' CreatedDate, as in schemes and ninja_keys_license_codes.
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("RoboTimeStamp",   SQL2.MySQL.CheckDB.FieldType.TimeStamp,"CreatedDate",      True, "", False, False))

                SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_params), Fields)

            End Sub

            ''' <summary>
            ''' Builds nine fields. LicenseKey, PhoneId, SoftwareVersion and PhoneStatus repeat the
            ''' types used in ninja_keys_license_codes_phoneids. The chain by name stops after
            ''' ReasonString, so the two trailing date fields pass empty third arguments.
            ''' </summary>
            Private Shared Sub ninja_keys_license_codes_logs()
                Dim Fields As New ArrayList
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("GUID",            SQL2.MySQL.CheckDB.FieldType.VarChar, "",         False, "", True, False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("LicenseKey",      SQL2.MySQL.CheckDB.FieldType.TinyText,    "GUID",         False, "", False, False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("PhoneId",         SQL2.MySQL.CheckDB.FieldType.Text,        "LicenseKey",        False, "", False, False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("SoftwareVersion", SQL2.MySQL.CheckDB.FieldType.TinyText,    "PhoneId",         False, "", False, False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("PhoneStatus",     SQL2.MySQL.CheckDB.FieldType.TinyInt,     "SoftwareVersion",       False, "", False, False))
                ' Reason is stored as a BigInt, with its text form kept separately in the LongText
                ' ReasonString column that follows.
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("Reason",          SQL2.MySQL.CheckDB.FieldType.BigInt,      "PhoneStatus",       False, "", False, False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("ReasonString",    SQL2.MySQL.CheckDB.FieldType.LongText,    "Reason",       False, "", False, False))
                ' CreatedDate and RoboTimeStamp break the chain with an empty third argument, the
                ' same layout used at the end of the phoneids and phoneids_deletes tables.
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("CreatedDate",     SQL2.MySQL.CheckDB.FieldType.DateTime,    "",         False, "", False, False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("RoboTimeStamp",   SQL2.MySQL.CheckDB.FieldType.TimeStamp,     "",        False, "", False, False))

                SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_logs), Fields)

            End Sub

            ''' <summary>
            ''' Builds six fields. PhoneIdGUID is VarChar, the type of the GUID column declared
            ''' first in ninja_keys_license_codes_phoneids, and LicenseKey and PhoneId reuse that
            ''' table's TinyText and Text types.
            ''' </summary>
            Private Shared Sub ninja_keys_license_codes_phoneids_deletes()
                Dim Fields As New ArrayList
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("GUID",        SQL2.MySQL.CheckDB.FieldType.VarChar,    "",                    False, "", True, False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("PhoneIdGUID",   SQL2.MySQL.CheckDB.FieldType.VarChar,       "GUID",             False, "", False, False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("LicenseKey",  SQL2.MySQL.CheckDB.FieldType.TinyText,   "PhoneIdGUID",             False, "", False, False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("PhoneId",  SQL2.MySQL.CheckDB.FieldType.Text,       "LicenseKey",             False, "", False, False))

                ' This table records DeletedDate where the other tables record CreatedDate. Like
                ' RoboTimeStamp below it, this field passes an empty third argument instead of
                ' naming PhoneId.
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("DeletedDate",         SQL2.MySQL.CheckDB.FieldType.DateTime,   "",              False, "", False, False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("RoboTimeStamp",       SQL2.MySQL.CheckDB.FieldType.TimeStamp,  "",                False, "", False, False))
                SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids_deletes), Fields)
            End Sub

            ''' <summary>
            ''' Builds only four fields, and every third argument is empty, so no field names a
            ''' predecessor. Sequence is the one data column and is LongText.
            ''' </summary>
            Private Shared Sub xwcg_params()
                Dim Fields As New ArrayList
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("GUID",               SQL2.MySQL.CheckDB.FieldType.VarChar,   "",     False, "", True, False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("Sequence",           SQL2.MySQL.CheckDB.FieldType.LongText,   "",             False, "", False, False))

                Fields.Add(New SQL2.MySQL.CheckDB.TableField("CreatedDate",        SQL2.MySQL.CheckDB.FieldType.DateTime,    "",        False, "", False, False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("RoboTimeStamp",      SQL2.MySQL.CheckDB.FieldType.TimeStamp,  "",        True, "", False, False))
                SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_xwcg_params), Fields)

            End Sub

            ''' <summary>
            ''' Builds seven fields, all with empty third arguments. paramsGUID is VarChar, the type
            ''' of the GUID column that xwcg_params declares first.
            ''' </summary>
            Private Shared Sub xwcg_modules()

                Dim Fields As New ArrayList
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("GUID",          SQL2.MySQL.CheckDB.FieldType.VarChar,   "",   False, "", True, False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("paramsGUID",    SQL2.MySQL.CheckDB.FieldType.VarChar,   "",        False, "", False, False))
                ' LICID is SmallInt here, while poll_incoming declares a column of the same name
                ' as Text.
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("LICID",         SQL2.MySQL.CheckDB.FieldType.SmallInt,  "",        False, "", False, False))
                ' moduleId is BigInt and moduleName is Text. These two are the only
                ' module-specific columns besides LICID.
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("moduleId",      SQL2.MySQL.CheckDB.FieldType.BigInt,    "",        False, "", False, False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("moduleName",    SQL2.MySQL.CheckDB.FieldType.Text,      "",        False, "", False, False))
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("CreatedDate",   SQL2.MySQL.CheckDB.FieldType.DateTime,  "",        False, "", False, False))
                ' RoboTimeStamp passes True in the fourth position, matching xwcg_params and
                ' differing from the poll_counter and poll_incoming layouts.
                Fields.Add(New SQL2.MySQL.CheckDB.TableField("RoboTimeStamp", SQL2.MySQL.CheckDB.FieldType.TimeStamp, "",        True, "", False, False))

                SQL2.CheckDBTable(DB.GetTableName(AutoprovConsts.dbTables.ninja_xwcg_modules), Fields)

            End Sub

        End Class

    End Class

End Class
