' Stand-in for the outside library HelpersObnorelPublic: only the members this program calls, written from its callers.

Public NotInheritable Class Log
    Private Shared ReadOnly _lock As New Object

    ''' <summary>Appends one time-stamped line holding the source and the message to the file.</summary>
    Public Shared Sub WriteLine(ByVal filePath As String, ByVal source As String, ByVal message As String)
        SyncLock _lock
            IO.File.AppendAllText(filePath, String.Format("{0:yyyy-MM-dd HH:mm:ss}{1}{2}{1}{3}{4}", Now, vbTab, source, message, Environment.NewLine))
        End SyncLock
    End Sub
End Class
