' Reads a template XML into a DataSet through ReadTemplateXml and returns parts of it as strings
' or DataTables: one parameter value, radio boxes, groups with a normalized isBrand flag, the
' enabled parameters of one group, enabled codecs, and list items labelled by list name. Every
' function that reads the template calls ReadTemplateXml itself, and no state is kept between
' calls. getGroupParams calls getGroups, so the template is read twice for it. overwriteParams
' works only on text: it merges two newline-separated name=value blocks, using paramsToArrayList
' to split them.
Imports System.Xml
Imports HelpersAutoprov.XmlParamsReader

Public Class XmlParams2

    Public Shared Function getParamValue(paramName As String) As String
        getParamValue = ""
        Dim creatXmlIfNotFound As Boolean = False
        Dim xmlParams As DataSet = ReadTemplateXml(creatXmlIfNotFound, "")
        If xmlParams IsNot Nothing AndAlso xmlParams.Tables.Contains("xwcg_param") Then
            'add params from xml file
            For Each r As DataRow In xmlParams.Tables("xwcg_param").Select("enabled=1 AND value>''")
                ' Matching is a case-insensitive prefix test on the whole value text, not an exact
                ' name test, so "sip" also matches "sip_port=5060". The first matching row
                ' returned by Select wins.
                If CStr(r("value")).ToLower.StartsWith(paramName.ToLower) Then
                    getParamValue = CStr(r("value"))
                    Exit For
                End If
            Next
        End If

        ' Keeps only the text after the first "=", so "Port=5060" gives "5060". A value with no
        ' "=" is returned whole, and no match gives "".
        If getParamValue > "" AndAlso getParamValue.IndexOf("=") > -1 Then
            getParamValue = getParamValue.Substring(getParamValue.IndexOf("=") + 1)
        End If
    End Function

    Public Shared Function getRadios(ByRef err As String) As DataTable
        getRadios = Nothing
        ' err is passed by reference straight to ReadTemplateXml. The function returns Nothing
        ' when the radiobox table is absent.
        Dim xmlParams As DataSet = ReadTemplateXml(False, err)
        If xmlParams IsNot Nothing AndAlso xmlParams.Tables.Contains("xwcg_baseparams_radiobox") Then
            getRadios = xmlParams.Tables("xwcg_baseparams_radiobox")
        End If
    End Function

    Public Shared Function getGroups(creatXmlIfNotFound As Boolean, ByRef err As String) As DataTable
        getGroups = Nothing
        Dim xmlParams As DataSet = ReadTemplateXml(creatXmlIfNotFound, err)
        If xmlParams IsNot Nothing AndAlso xmlParams.Tables.Contains("xwcg_group") Then
            getGroups = xmlParams.Tables("xwcg_group")
        End If

        If getGroups IsNot Nothing Then
            ' The column is added when it is missing so the loop below can always write to it.
            If Not getGroups.Columns.Contains("isBrand") Then
                getGroups.Columns.Add(New DataColumn("isBrand", GetType(String)))
            End If

            For Each r As DataRow In getGroups.Rows
                Try
                    ' Any true-like value becomes "1" and anything else becomes "0", so "True"
                    ' gives "1". Or evaluates both sides, and any exception, such as a null that
                    ' cannot be compared, is caught and also gives "0".
                    If r("isBrand") = "1" Or CStr(r("isBrand")).ToLower = "true" Then
                        r("isBrand") = "1"
                    Else
                        r("isBrand") = "0"
                    End If
                Catch
                    r("isBrand") = "0"
                End Try
            Next
        End If
    End Function

#Region "Groups And Params --------------------------------------"
    Public Shared Function getGroupParams(groupId As String) As DataTable
        getGroupParams = Nothing
        Dim xwcg_params As DataTable = Nothing
        Dim creatXmlIfNotFound As Boolean = False
        Dim xmlParams As DataSet = ReadTemplateXml(creatXmlIfNotFound, "")
        If xmlParams IsNot Nothing AndAlso xmlParams.Tables.Contains("xwcg_param") Then
            xwcg_params = xmlParams.Tables("xwcg_param")
        End If

        'add params from xml file
        Dim xwcg_groups As DataTable = getGroups(False, "")
        Dim xwcg_groupRow As DataRow = Nothing
        If xwcg_groups IsNot Nothing Then
            ' groupIndex holds the row position of the first group whose groupId matches, or -1 if
            ' none does.
            Dim groupIndex As Integer = -1
            For i = 0 To xwcg_groups.Rows.Count - 1
                If xwcg_groups.Rows(i)("groupId") = groupId Then
                    groupIndex = i
                    Exit For
                End If
            Next

            If xwcg_params IsNot Nothing Then
                ' Clone copies only the schema, so the result starts empty.
                getGroupParams = xwcg_params.Clone
                ' The filter compares xwcg_group_Id with the row position found above, so it
                ' assumes that Id equals the group's order in the table. With -1, no row matches
                ' and an empty table is returned.
                For Each xwcg_param As DataRow In xwcg_params.Select(String.Format("xwcg_group_Id={0} AND enabled=1", groupIndex))
                    getGroupParams.ImportRow(xwcg_param)
                Next
                ' These columns are guaranteed to exist so that callers can read them without
                ' checking. A failed add is ignored.
                For Each colName In New String() {"enabled", "type", "value", "label", "xwcg_list"}
                    If Not getGroupParams.Columns.Contains(colName) Then
                        Try
                            getGroupParams.Columns.Add(New DataColumn(colName, GetType(String)))
                        Catch ex As Exception

                        End Try
                    End If
                Next
            End If
        End If
    End Function

    Public Shared Function getAudioCodecs() As DataTable
        getAudioCodecs = Nothing
        Dim creatXmlIfNotFound As Boolean = False
        Dim xmlParams As DataSet = ReadTemplateXml(creatXmlIfNotFound, "")
        If xmlParams Is Nothing OrElse Not xmlParams.Tables.Contains("xwcg_codec") Then
            Exit Function
        End If

        Dim xwcg_codecs As DataTable = xmlParams.Tables("xwcg_codec")
        getAudioCodecs = xwcg_codecs.Clone
        ' Only enabled codecs are copied, ordered by position according to that column's data
        ' type.
        For Each r As DataRow In xwcg_codecs.Select("enabled=1", "position ASC")
            getAudioCodecs.ImportRow(r)
        Next

    End Function

    Public Shared Function getVideoCodecs() As DataTable
        getVideoCodecs = Nothing
        Dim creatXmlIfNotFound As Boolean = False
        Dim xmlParams As DataSet = ReadTemplateXml(creatXmlIfNotFound, "")
        If xmlParams Is Nothing OrElse Not xmlParams.Tables.Contains("xwcg_video_codec") Then
            Exit Function
        End If

        Dim xwcg_codecs As DataTable = xmlParams.Tables("xwcg_video_codec")
        getVideoCodecs = xwcg_codecs.Clone
        ' Works the same way as getAudioCodecs, but reads the video codec table.
        For Each r As DataRow In xwcg_codecs.Select("enabled=1", "position ASC")
            getVideoCodecs.ImportRow(r)
        Next

    End Function

    Public Shared Function getLists() As DataTable
        getLists = Nothing
        Dim creatXmlIfNotFound As Boolean = False
        Dim xmlParams As DataSet = ReadTemplateXml(creatXmlIfNotFound, "")
        ' Both tables must exist, otherwise Nothing is returned.
        If xmlParams IsNot Nothing AndAlso (xmlParams.Tables.Contains("xwcg_list") And xmlParams.Tables.Contains("list_item")) Then
            Dim listNames As New ArrayList
            For Each xwcg_list As DataRow In xmlParams.Tables("xwcg_list").Rows
                ' Each entry is an {id, name} pair used to look up a list's name.
                listNames.Add(New String() {xwcg_list("xwcg_list_Id"), xwcg_list("name")})
            Next

            Dim list_items As DataTable = xmlParams.Tables("list_item")
            getLists = list_items.Clone
            ' The id column is retyped to String on the still-empty clone so that it can hold the
            ' list name instead of the id.
            getLists.Columns("xwcg_list_Id").DataType = GetType(String)
            For Each row As DataRow In list_items.Rows
                Dim listName As String = ""
                For Each listCouple As String() In listNames
                    ' The last matching pair wins, and an item whose list is not found gets "".
                    If listCouple(0) = row("xwcg_list_Id") Then
                        listName = listCouple(1)
                    End If
                Next

                getLists.ImportRow(row)
                ' Replaces the imported id with the list name, so an item with xwcg_list_Id 0
                ' under the list named "audio" ends up with "audio".
                getLists.Rows(getLists.Rows.Count - 1)("xwcg_list_Id") = listName
            Next
        End If
    End Function

    Public Shared Function overwriteParams(origParams As String, newParams As String) As Text.StringBuilder
        Dim crLf As String = Environment.NewLine()

        Dim origParamList As ArrayList = paramsToArrayList(origParams, crLf)
        Dim newParamList As ArrayList = paramsToArrayList(newParams, crLf)

        Dim usedParams As New ArrayList
        ' Names are compared case-sensitively. Each entry is a String array held by reference, so
        ' setting origParam(1) updates origParamList directly. If a name repeats in newParams, its
        ' last value wins.
        For Each origParam As String() In origParamList
            For Each newParam As String() In newParamList
                If origParam(0) = newParam(0) Then
                    origParam(1) = newParam(1)
                    usedParams.Add(newParam(0))
                End If
            Next
        Next

        ' New names absent from the original are appended in their order. A duplicated new name is
        ' appended once for each occurrence.
        For Each newParam As String() In newParamList
            If Not usedParams.Contains(newParam(0)) Then
                origParamList.Add(newParam)
            End If
        Next

        overwriteParams = New Text.StringBuilder
        For Each param As String() In origParamList
            ' Every pair is written as name=value followed by a newline, including the last one.
            ' Lines without "=" have already been dropped.
            overwriteParams.AppendFormat("{0}={1}{2}", param(0), param(1), crLf)
        Next

    End Function

    Private Shared Function paramsToArrayList(params As String, paramsSeparator As String) As ArrayList
        paramsToArrayList = New ArrayList
        ' Split uses the whole separator string, so lines separated by a different newline
        ' convention stay joined.
        For Each s As String In Split(params, paramsSeparator)
            If s > "" AndAlso s.IndexOf("=") > -1 Then
                ' Splits at the first "=", so "a=b=c" gives the name "a" and the value "b=c".
                ' Empty lines and lines without "=" are skipped.
                Dim paramName = [Left](s, s.IndexOf("="))
                Dim paramValue = Right(s, s.Length - paramName.Length - 1)
                paramsToArrayList.Add(New String() {paramName, paramValue})
            End If
        Next
    End Function

#End Region
End Class
