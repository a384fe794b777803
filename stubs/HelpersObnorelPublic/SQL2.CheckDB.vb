' Stand-in for the outside library HelpersObnorelPublic: only the members this program calls, written from its callers.

Partial Public Class SQL2

    ''' <summary>What CheckDBTable reads from the TableField of every backend.</summary>
    Public MustInherit Class TableFieldBase
        Friend Name As String, SqlType As String, After As String, DefaultValue As String
        Friend IsPrimaryKey As Boolean

        Friend Sub New(name As String, sqlType As String, after As String, defaultValue As String, isPrimaryKey As Boolean)
            Me.Name = name
            Me.SqlType = sqlType
            Me.After = after
            Me.DefaultValue = defaultValue
            Me.IsPrimaryKey = isPrimaryKey
        End Sub
    End Class

    Public Class MySQL
        ''' <summary>Base of the program's MySQL table declarations.</summary>
        Public Class CheckDB

            ''' <summary>
            ''' The default of app_settings.SettingType in the MySQL declarations; INI is 0, the default
            ''' the OleDB and SQLite declarations give that column.
            ''' </summary>
            Public Enum ConfigurationTypes
                INI
            End Enum

            ''' <summary>The callers name the types in four spellings; each maps to one MySQL type.</summary>
            Public Enum FieldType
                c5
                c10
                c20
                c40
                c100
                c255
                c4000
                b
                i
                l
                ui
                ul
                iml
                dt
                ts
                CHAR32
                CHAR64
                VARCHAR100
                VARCHAR255
                BOOLEAN0
                TINYINT1
                INT3
                INT16
                DATETIME
                TEXT
                ROBOTIMESTAMP
                VarChar
                TinyText
                LongText
                [Boolean]
                TinyInt
                SmallInt
                MediumInt
                Int
                BigInt
                [Decimal]
                [Double]
                TimeStamp
                [String]
                IntegerValue
                TinyIntValue
                MediumIntValue
                DoubleValue
                CurrencyValue
                VarCharValue
                MessageValue
                DWGValue
                TimeStampValue
            End Enum

            ''' <summary>
            ''' A column: name, type, the column it follows, the fourth flag (True on RoboTimeStamp;
            ''' every non-key column takes NULL here, so it changes nothing), default, primary key
            ''' flag, and a seventh flag that is False at every call site and is not used.
            ''' </summary>
            Public Class TableField
                Inherits TableFieldBase
                Public Sub New(name As String, type As FieldType, afterColumn As String, flag4 As Boolean, Optional defaultValue As String = "", Optional isPrimaryKey As Boolean = False, Optional flag7 As Boolean = False)
                    MyBase.New(name, ColumnType(type), afterColumn, If(defaultValue = "" AndAlso type = FieldType.BOOLEAN0, "0", defaultValue), isPrimaryKey)
                End Sub
            End Class

            Private Shared Function ColumnType(t As FieldType) As String
                Select Case t
                    Case FieldType.c5 : Return "VARCHAR(5)"
                    Case FieldType.c10 : Return "VARCHAR(10)"
                    Case FieldType.c20 : Return "VARCHAR(20)"
                    Case FieldType.c40 : Return "VARCHAR(40)"
                    Case FieldType.c100, FieldType.VARCHAR100 : Return "VARCHAR(100)"
                    Case FieldType.c255, FieldType.VARCHAR255, FieldType.VarChar, FieldType.String, FieldType.VarCharValue : Return "VARCHAR(255)"
                    Case FieldType.CHAR32 : Return "CHAR(32)"
                    Case FieldType.CHAR64 : Return "CHAR(64)"
                    ' c4000 as TEXT: four VARCHAR(4000) of utf8mb4 pass the row size limit.
                    Case FieldType.c4000, FieldType.TEXT, FieldType.MessageValue : Return "TEXT"
                    Case FieldType.TinyText : Return "TINYTEXT"
                    Case FieldType.LongText : Return "LONGTEXT"
                    Case FieldType.b, FieldType.BOOLEAN0, FieldType.TINYINT1, FieldType.Boolean : Return "TINYINT(1)"
                    Case FieldType.TinyInt, FieldType.TinyIntValue : Return "TINYINT"
                    Case FieldType.SmallInt : Return "SMALLINT"
                    Case FieldType.MediumInt, FieldType.MediumIntValue : Return "MEDIUMINT"
                    Case FieldType.i, FieldType.Int, FieldType.IntegerValue : Return "INT"
                    Case FieldType.INT3 : Return "INT(3)"
                    Case FieldType.INT16 : Return "INT(16)"
                    Case FieldType.ui : Return "INT UNSIGNED"
                    Case FieldType.l, FieldType.BigInt : Return "BIGINT"
                    Case FieldType.ul : Return "BIGINT UNSIGNED"
                    Case FieldType.Decimal : Return "DECIMAL(18,2)"
                    Case FieldType.CurrencyValue : Return "DECIMAL(19,4)"
                    Case FieldType.Double, FieldType.DoubleValue : Return "DOUBLE"
                    Case FieldType.dt, FieldType.DATETIME : Return "DATETIME"
                    Case FieldType.iml, FieldType.DWGValue : Return "LONGBLOB"
                    Case Else ' ts, TimeStamp, TimeStampValue, ROBOTIMESTAMP: stamped on insert and on update
                        Return "TIMESTAMP NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP"
                End Select
            End Function
        End Class
    End Class

    Public Class OleDB
        ''' <summary>Base of the program's OLE DB (Access) table declarations.</summary>
        Public Class CheckDB

            ''' <summary>The callers name the types in three spellings; each maps to one Access type.</summary>
            Public Enum FieldType
                [Integer]
                SmallInt
                TinyInt
                [Boolean]
                [Date]
                VarWChar
                LongVarWChar
                Memo
                Text
                LongText
                OLEBoolean
                OLEDateTime
                LongBinary
                dtBigInt
                dtBool
                dtDateTime
                dtGUID
                dtInt
                dtLongBin
                dtLongGUID
                dtLongInt
                dtMediumInt
                dtMemo
                dtShortStr
            End Enum

            ''' <summary>A column: name, type, default and primary key flag.</summary>
            Public Class TableField
                Inherits TableFieldBase
                Public Sub New(name As String, type As FieldType, defaultValue As String, isPrimaryKey As Boolean)
                    MyBase.New(name, ColumnType(type), "", defaultValue, isPrimaryKey)
                End Sub
            End Class

            Private Shared Function ColumnType(t As FieldType) As String
                Select Case t
                    Case FieldType.Integer, FieldType.dtInt, FieldType.dtLongInt, FieldType.dtMediumInt : Return "INTEGER"
                    Case FieldType.SmallInt : Return "SMALLINT"
                    Case FieldType.TinyInt : Return "BYTE"
                    Case FieldType.Boolean, FieldType.OLEBoolean, FieldType.dtBool : Return "BIT"
                    Case FieldType.Date, FieldType.OLEDateTime, FieldType.dtDateTime : Return "DATETIME"
                    Case FieldType.VarWChar, FieldType.Text, FieldType.dtShortStr, FieldType.dtGUID, FieldType.dtLongGUID : Return "TEXT(255)"
                    Case FieldType.LongBinary, FieldType.dtLongBin : Return "LONGBINARY"
                    Case FieldType.dtBigInt : Return "DECIMAL(19,0)"
                    Case Else : Return "MEMO" ' LongVarWChar, Memo, LongText, dtMemo
                End Select
            End Function
        End Class
    End Class

    Public Class SQLite
        ''' <summary>Base of the program's SQLite table declarations.</summary>
        Public Class CheckDB

            Public Enum FieldType
                Text
                [Integer]
                DateTime
                OleDbDateTime
                Blob
            End Enum

            ''' <summary>A column: name, type, default, primary key flag, and a fifth flag that is False at every call site and is not used.</summary>
            Public Class TableField
                Inherits TableFieldBase
                Public Sub New(name As String, type As FieldType, defaultValue As String, isPrimaryKey As Boolean, flag5 As Boolean)
                    ' OleDbDateTime keeps its values as text, so one that is not a date (FileSize's
                    ' default "0") reads back; DateTime columns are read back as dates.
                    MyBase.New(name, If(type = FieldType.OleDbDateTime, "TEXT", type.ToString().ToUpper()), "", defaultValue, isPrimaryKey)
                End Sub
            End Class
        End Class
    End Class

End Class
