' Creates IIS application pools and assigns virtual directories to them through metabase paths
' accessed with DirectoryServices. CreateApplicationPool adds a pool under a path ending in
' /W3SVC/AppPools after AppPoolExists confirms the child is absent, so a second call with the same
' name does nothing. AssignVDirToAppPool binds a virtual directory entry to a pool by name. Both
' public methods rethrow any failure as a new exception whose message names the failing method.
Imports System.DirectoryServices

Public Class Installer
    Public Shared Sub CreateApplicationPool(ByVal strMetabasePath As String, ByVal strAppPoolName As String)
        Try

            ' Check if the application pool already exists
            If strMetabasePath.EndsWith("/W3SVC/AppPools") Then

                ' The existence check covers only the child of the given path.
                Dim blnExists As Boolean
                blnExists = AppPoolExists(strMetabasePath, strAppPoolName)

                If blnExists = False Then

                    ' Create the application pool entry in the metabase
                    Dim dsEntry As DirectoryEntry
                    Dim dsPoolEntry As DirectoryEntry
                    dsEntry = New DirectoryEntry(strMetabasePath)
                    ' Adds a child entry of schema class IIsApplicationPool; it is written to the
                    ' metabase by CommitChanges.
                    dsPoolEntry = dsEntry.Children.Add(strAppPoolName, "IIsApplicationPool")
                    dsPoolEntry.CommitChanges()

                End If

            Else

                ' Any other path is refused; this exception is caught below and rewrapped with the
                ' method prefix.
                Throw New Exception("Application pools can only be created in the */W3SVC/AppPools node.")

            End If

        Catch ex As Exception

            ' Only the message of the caught exception is carried into the new one.
            Throw New Exception("Failed in CreateAppPool with the following exception: " + ex.Message)

        End Try
    End Sub

    Public Shared Sub AssignVDirToAppPool(ByVal strMetabasePath As String, ByVal strAppPoolName As String)
        Try

            Dim dsEntry As DirectoryEntry
            dsEntry = New DirectoryEntry(strMetabasePath)

            Dim strEntryClassName As String
            strEntryClassName = dsEntry.SchemaClassName

            ' Refuses entries whose schema class name does not end in VirtualDir.
            If strEntryClassName.EndsWith("VirtualDir") Then

                ' AppCreate3 is invoked on the virtual directory entry with 0, the pool name and
                ' True, in that order.
                Dim VpInvokeParams(2) As Object
                VpInvokeParams(0) = 0
                VpInvokeParams(1) = strAppPoolName
                VpInvokeParams(2) = True

                dsEntry.Invoke("AppCreate3", VpInvokeParams)

                ' Sets the first value of AppIsolated to "2", then commits the entry.
                dsEntry.Properties("AppIsolated")(0) = "2"
                dsEntry.CommitChanges()

            Else

                Throw New Exception("Only virtual directories can be assigned to application pools")

            End If
        Catch ex As Exception

            Throw New Exception("Failed in AssignVDirToAppPool with the following exception: " + ex.Message)

        End Try
    End Sub

    Private Shared Function AppPoolExists(ByVal strMetabasePath As String, ByVal strAppPoolName As String) As Boolean
        Dim blnReturnValue As Boolean
        ' Builds the child path, for example …/W3SVC/AppPools plus MyPool gives
        ' …/W3SVC/AppPools/MyPool, then tests whether that entry exists.
        strMetabasePath = strMetabasePath + "/" + strAppPoolName

        blnReturnValue = False

        If DirectoryEntry.Exists(strMetabasePath) Then
            blnReturnValue = True
        End If

        AppPoolExists = blnReturnValue
    End Function
End Class
