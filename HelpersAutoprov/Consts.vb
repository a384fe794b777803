Namespace Global

    Public Class Consts

        ''' <summary>
        ''' Global web-config values; "" leaves the option off.
        ''' </summary>
        Public Shared g_WC_ACS_REQUESTS_LOG_EXTERNAL As String = ""
        Public Shared g_WC_ACS_REQUESTS_LOG_FOLDER As String = ""
        Public Shared g_WC_LOG_REQUESTS As String = ""

        Public Class Config
            Public Class Sync
                ''' <summary>
                ''' Defaults of the PhoneLicenses entry of a new config.ini.
                ''' </summary>
                Public Class PhoneLicenses
                    ' The same "never synced" date dbSync uses when no entry exists.
                    Public Const TimeStamp As Date = #12/31/1899#
                    Public Const Description As String = "Phone licenses"
                    Public Const XmlResultsFolder As String = "C:\NinjaAutoprovAppData\SyncResults\"
                End Class
            End Class
        End Class

    End Class

End Namespace
