' Loads the base_params.xml template from a fixed data folder into a DataSet, optionally
' refreshing it first from the copy shipped in the site's App_Data folder. Copy and read problems
' are reported through err instead of being thrown. An unreadable file yields an empty DataSet
' rather than Nothing.
Imports System.IO
Imports System.Web

Friend Class XmlParamsReader

    Friend Shared Function ReadTemplateXml(ByVal createXmlIfNotFound As Boolean, ByRef err As String) As DataSet

        Dim paramsPath As String = Path.Combine("C:\NinjaAutoprovAppData\", "base_params.xml")
        If createXmlIfNotFound Then
            Dim copyFromFile As String = Path.Combine(HttpContext.Current.Request.PhysicalApplicationPath, "App_Data", "base_params.xml")
            Dim destinationFile As New IO.FileInfo(paramsPath)
            Dim sourceFile As New IO.FileInfo(copyFromFile)
            If sourceFile.Exists Then
                ' Copies when the data-folder file is missing or older than the shipped one,
                ' overwriting it. Reading still goes ahead if the copy fails.
                If destinationFile.Exists = False OrElse destinationFile.LastWriteTime < sourceFile.LastWriteTime Then
                    Try
                        File.Copy(copyFromFile, paramsPath, True)
                    Catch ex As Exception
                        err = String.Format("Cannot write file: {0}", paramsPath)
                    End Try
                End If
            Else
                err = String.Format("File {0} does not exist!", paramsPath)
            End If
        End If

        Dim ds As New DataSet
        Try
            ds.ReadXml(New StringReader(File.ReadAllText(paramsPath)))
        Catch ex As Exception
            err = ex.Message
        End Try
        Return ds
    End Function

End Class
