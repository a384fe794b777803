' Keeps shared values in the ASP.NET application state under fixed key names, and builds each one
' on demand from config reads, queries or new helper objects. SetApplicationGlobalVariable fills
' or refreshes a key while holding the application lock. GetApplicationGlobalVariable reads a key
' and, for a few keys, builds a fallback value without storing it. SetDbConnectionsII stores the
' converted database connection list under its own key.
Imports System.Web

Public Class Application

    ''' <summary>
    ''' Swallows any failure, so the stored list stays as it was when the conversion fails or no
    ''' HttpContext is available.
    ''' </summary>
    Public Shared Sub SetDbConnectionsII(forceReset As Boolean)
        Try
            Dim appState As System.Web.HttpApplicationState = HttpContext.Current.Application
            ' Runs on first use or when forceReset is set; the same flag is passed on to the
            ' converter.
            If appState.Item("AppDbConnections") Is Nothing Or forceReset Then
                Dim oDbConnections As List(Of HelpersObnorelPublic.SQL2.DB_Connection) = AutoprovLibs.v2.Config.GenericConverters.ConvertDbConnections(forceReset)

                ' The conversion runs before the lock, so other requests wait only for the swap of
                ' the stored list.
                appState.Lock()
                appState.Set("AppDbConnections", oDbConnections)
                appState.UnLock()
            End If
        Catch ex As Exception
        End Try
    End Sub
    Public Shared Function GetApplicationGlobalVariable(varName As String) As Object
        Dim App_Value As Object

        App_Value = HttpContext.Current.Application(varName)

        ' Fallback values built here are returned but not written to application state, so each
        ' miss builds a new object; keys not listed return Nothing.
        If App_Value Is Nothing Then
            Select Case varName
                Case "Application_NinjaToolsHelper"
                    App_Value = New NinjaTools.NinjaComTools
                Case "Application_License"
                    ' Fills the helper key if it is empty, so that entry exists in application
                    ' state before the licence object is built.
                    SetApplicationGlobalVariable("Application_NinjaToolsHelper", False)
                    App_Value = New XLicense.Lic(False)
                Case "Application_AutoBackup"
                    App_Value = AutoprovLibs.v2.Config.GetConfig(False).AutoBackup
                Case "Application_AutoBackupTimer"
                    App_Value = AutoprovLibs.v2.Config.GetConfig(False).AutoBackupTimer
                Case "Application_PollCounterTimer"
                    App_Value = AutoprovLibs.v2.Config.GetConfig(False).PollCounterTimer
            End Select
        End If

        Return App_Value
    End Function

    Public Shared Sub SetApplicationGlobalVariable(varName As String, reloadValue As Boolean)

        Dim appState As System.Web.HttpApplicationState = HttpContext.Current.Application
        Try
            ' A cached poll DataSet is cleared, forcing a reload below, when it has fewer than six
            ' tables or any table with no columns. For example, a set of five tables, or six
            ' tables where one has zero columns, is rebuilt through GetPollData.
            If varName = "Application_PollData" Then
                If Not appState(varName) Is Nothing AndAlso TypeOf appState(varName) Is DataSet Then
                    Dim dsValue As DataSet = appState(varName)
                    If dsValue.Tables.Count < 6 Then
                        appState(varName) = Nothing
                    Else
                        For Each tblcheck As DataTable In dsValue.Tables
                            If tblcheck.Columns.Count = 0 Then
                                appState(varName) = Nothing
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If

            ' Builds a value when the key is empty or a reload is requested; an unknown key stores
            ' Nothing.
            If appState(varName) Is Nothing Or reloadValue = True Then

                Dim newValue As Object = Nothing

                ' The lock is held while the value is built, so other writers to application state
                ' wait for the query or config read to finish.
                appState.Lock()

                Select Case varName
                    Case "Application_NinjaToolsHelper"
                        newValue = New NinjaTools.NinjaComTools
                    Case "Application_License"
                        newValue = New XLicense.Lic(False)
                    Case "AppAllowCloseDbConnection"
                        newValue = True
                    Case "Application_AutoBackup"
                        newValue = AutoprovLibs.v2.Config.GetConfig(False).AutoBackup
                    Case "Application_AutoBackupTimer"
                        newValue = AutoprovLibs.v2.Config.GetConfig(False).AutoBackupTimer
                    Case "Application_PollCounterTimer"
                        newValue = AutoprovLibs.v2.Config.GetConfig(False).PollCounterTimer
                    Case "Application_Context"
                        ' Stores the context of the request that set this key.
                        newValue = HttpContext.Current
                    Case "Application_PollData"
                        newValue = Queries.GlobalQueries.GetPollData
                    Case "Application_BrandParamSalts"
                        newValue = Queries.GlobalQueries.GetBrandsParamSalts
                    Case "Application_Profiles"
                        newValue = Queries.GlobalQueries.GetAllProfiles()
                End Select

                appState(varName) = newValue

                appState.UnLock()
            End If
        Catch ex As Exception
            ' Failures are logged with the key name, and the lock is released so application state
            ' is not left locked.
            Log.WriteLog("SetApplicationGlobalVariable", String.Format("Application({0}). Error: {1}", varName, ex.Message))
            appState.UnLock()
        End Try


    End Sub



End Class
