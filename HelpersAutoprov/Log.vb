''' <summary>
''' The application log, C:\NinjaAutoprovAppData\log.txt. Writing never throws: callers log from
''' their Catch blocks.
''' </summary>
Public Class Log

    Public Shared Sub WriteLog(source As String, message As String)
        Try
            HelpersObnorelPublic.Log.WriteLine(IO.Path.Combine("C:\NinjaAutoprovAppData\", "log.txt"), source, message)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Licence validation lines, written only while config.ini enables LogLicenseValidation.
    ''' </summary>
    Public Shared Sub Licensing(message As String)
        Try
            If AutoprovLibs.v2.Config.GetConfig(False).LogLicenseValidation Then WriteLog("Licensing", message)
        Catch ex As Exception
        End Try
    End Sub

End Class
