' Stand-in for the outside library HelpersObnorelPublic: only the members this program calls, written from its callers.

Public NotInheritable Class Log
    Private Shared ReadOnly _lock As New Object

    ''' <summary>Appends one time-stamped line holding both texts to the file.</summary>
    Public Shared Sub WriteLine(ByVal filePath As String, ByVal text1 As String, ByVal text2 As String)
        SyncLock _lock
            IO.File.AppendAllText(filePath, String.Format("{0:yyyy-MM-dd HH:mm:ss}{1}{2}{1}{3}{4}", Now, vbTab, text1, text2, Environment.NewLine))
        End SyncLock
    End Sub
End Class
