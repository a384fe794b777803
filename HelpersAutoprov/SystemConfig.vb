' Reads the software folder path from a settings XML file whose path comes from the caller.
' Relative paths are resolved against the site's physical root in the same way as
' Common.System_GetFilePath. Unlike Config, this writes nothing and adds no defaults.
Imports System.Web

Public Class SystemConfig

    ''' <summary>
    ''' softwareFolder changes only when a software_folder_path row has a non-empty value. True
    ''' means the field table had id and value columns, even if that row was absent.
    ''' </summary>
    Public Shared Function SetVariables(ByRef softwareFolder As String, WC_CONFIG_DATA_PATH As String) As Boolean
        Dim success As Boolean = False
        Dim ds As New DataSet
        ' A missing or unreadable file throws from File.ReadAllText, bad XML from ReadXml, as nothing here catches it.
        ds.ReadXml(New IO.StringReader(IO.File.ReadAllText(GetXmlPath(WC_CONFIG_DATA_PATH))))
        Dim dt As DataTable
        Dim row As DataRow
        Dim value As String, varId As String
        If ds.Tables.Count > 0 AndAlso ds.Tables.Contains("field") Then
            dt = ds.Tables("field")
            If (dt.Columns.Contains("id") And dt.Columns.Contains("value")) Then
                success = True
                For Each row In dt.Rows
                    value = row.Item("value")
                    If value > "" Then
                        varId = row.Item("id")
                        Select Case varId

                            Case "software_folder_path"
                                softwareFolder = value

                            Case Else
                                'ok, nothing to do here

                        End Select
                    End If
                Next
            End If
        End If

        Return success
    End Function

    Private Shared Function GetXmlPath(WC_CONFIG_DATA_PATH As String) As String
        Dim ret As String = WC_CONFIG_DATA_PATH
        ' Drive-rooted paths such as "C:\x.config" pass through unchanged.
        If ret > "" AndAlso ret.Length > 2 AndAlso Not (ret.Substring(1).StartsWith(":\")) Then
            Dim request As HttpRequest = HttpContext.Current.Request
            ret = request.PhysicalApplicationPath & ret
        End If
        Return ret
    End Function

End Class
