Imports HelpersAutoprov
Imports System.Web
Imports ObnorelPublic
Imports ObnorelPublic.Logging.Levels

Namespace Global.AutoprovLibs.v2
Public Class Config
    Public Class GenericConverters
        Public Shared Function ConvertDbConnections(forceReadFromFile As Boolean) As List(Of HelpersObnorelPublic.SQL2.DB_Connection)
            Dim conf As Structures.Config = GetConfig(forceReadFromFile)
            Dim phpDbConns As New List(Of HelpersObnorelPublic.SQL2.DB_Connection)
            If conf IsNot Nothing Then
                For Each conn In conf.dbConnections
                    phpDbConns.Add(New HelpersObnorelPublic.SQL2.DB_Connection(conn.Index,
                                                                               conn.ID,
                                                                               conn.Type,
                                                                               conn.ConnectionString))
                Next
            End If

            Return phpDbConns
        End Function
    End Class
    Public Shared Function GetConfigFilePath() As String
        Return "C:\NinjaAutoprovAppData\config.ini"
    End Function
    Public Shared Function SaveConfig(configObj As Structures.Config) As Boolean
        Try
            Dim doc As Xml.XmlDocument = HelpersObnorelPublic.Data.GenericToXML(configObj, "NinjaAutoprov")
            doc.Save(Config.GetConfigFilePath)

            HttpContext.Current.Application("Application_Configuration") = configObj

            Return True
        Catch ex As Exception

        End Try
        Return False
    End Function
    Public Shared Function GetConfig(forceReadFromFile As Boolean) As Structures.Config
        Dim appState As HttpApplicationState = HttpContext.Current.Application
        Dim retVal As Structures.Config = CType(appState("Application_Configuration"), Structures.Config)
        Dim confFilepath As String = Config.GetConfigFilePath()
        Dim confCreate As Boolean = False, doBackup As Boolean = True
        If retVal Is Nothing Or forceReadFromFile = True Then
            ' load config from XML file
            If Not New IO.FileInfo(confFilepath).Exists Then
                ' config file not exists
                confCreate = True
                doBackup = False
            Else
                ' config file exists, let's try to load it
                Try
                    Dim confXml As String = HelpersObnorelPublic.InOut.ReadTextData(confFilepath, "")
                    retVal = If(HelpersObnorelPublic.Data.XMLtoGeneric(Of Structures.Config)(confXml, "NinjaAutoprov"), retVal)
                    If retVal Is Nothing Then
                        confCreate = True
                    End If

                Catch ex As Exception
                    confCreate = retVal Is Nothing
                End Try
            End If
        End If

        ' make BACKUP (if enabled)
        If doBackup Then
            Dim backupFilePath As String = String.Format("{0}.bkp.ini", confFilepath.Substring(0, confFilepath.LastIndexOf(".")))
            If Not New IO.FileInfo(backupFilePath).Exists Then
                IO.File.Copy(confFilepath, backupFilePath, True)
            End If
        End If

        If confCreate Then
            retVal = CreateNewDefaultConfig()
        End If

        appState("Application_Configuration") = retVal
        Return retVal
    End Function

    Private Shared Function CreateNewDefaultConfig() As Structures.Config
        Dim serverSyncs As New List(Of Structures.Config.ServerSync)
        With serverSyncs
            .Add(New Structures.Config.ServerSync With {
                 .Enabled = False,
                 .Type = Enums.Sync.SyncType.PhoneLicenses,
                 .TimeStamp = Consts.Config.Sync.PhoneLicenses.TimeStamp,
                 .Description = Consts.Config.Sync.PhoneLicenses.Description,
                 .IsBgTask = False,
                 .BgTaskTimerInMinutes = 2,
                 .SaveXmlResults = False,
                 .XmlResultsFolder = Consts.Config.Sync.PhoneLicenses.XmlResultsFolder
             })
        End With
        Dim retVal As New Structures.Config With {
            .AppInit = False,
            .AppCheckDB = True,
            .dbConnections = New List(Of Structures.Config.dbConnection),
            .AutoBackup = False,
            .AutoBackupTimer = 0,
            .PollCounterTimer = 120,
            .DbBackupEnabled = True,
            .DbBackupTimer = 1440,
            .DbBackupMaxCount = 10,
            .LogLicenseValidation = False,
            .LogSoftwareSign = False,
            .LogSoftwarePatchInfo = False,
            .ServerSyncs = serverSyncs
        }
        If Not IO.File.Exists(GetConfigFilePath()) Then SaveConfig(retVal)
        Return retVal
    End Function
End Class
End Namespace
