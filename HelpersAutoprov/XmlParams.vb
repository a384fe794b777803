''' <summary>
''' Exposes tables from the base_params.xml template read by XmlParamsReader, re-reading the file on
''' every call. Radios and groups are returned as the parsed tables themselves, while parameters and
''' codecs are copied into schema clones that hold only enabled rows. getGroupParams links a group
''' to its parameters by the group's row position, which matches the xwcg_group_Id column that
''' DataSet.ReadXml generates for nested elements. Each function returns Nothing when the table it
''' needs is absent.
''' </summary>
Public Class XmlParams


    ''' <summary>
    ''' Read errors reach the caller through err; an unreadable file yields Nothing.
    ''' </summary>
    Public Shared Function getRadios(ByRef err As String) As DataTable
        Dim radioTable As DataTable = Nothing
        Dim ds As DataSet = XmlParamsReader.ReadTemplateXml(False, err)
        If ds IsNot Nothing AndAlso ds.Tables.Contains("xwcg_baseparams_radiobox") Then
            radioTable = ds.Tables("xwcg_baseparams_radiobox")
        End If

        Return radioTable
    End Function

    ''' <summary>
    ''' With creatXmlIfNotFound, the bundled template is copied first when it is newer, as done in
    ''' XmlParamsReader.
    ''' </summary>
    Public Shared Function getGroups(ByVal creatXmlIfNotFound As Boolean, ByRef err As String) As DataTable
        Dim groupTable As DataTable = Nothing
        Dim ds As DataSet = XmlParamsReader.ReadTemplateXml(creatXmlIfNotFound, err)
        If ds IsNot Nothing AndAlso ds.Tables.Contains("xwcg_group") Then
            groupTable = ds.Tables("xwcg_group")
        End If

        If groupTable IsNot Nothing Then
            ' Adding the column when it is absent lets the loop below give every row an explicit
            ' flag.
            If groupTable.Columns.Contains("isBrand") = False Then
                groupTable.Columns.Add(New DataColumn("isBrand", GetType(String)))
            End If

            For Each dr As DataRow In groupTable.Rows
                Try
                    ' Normalises the flag to "1" or "0": "1", or "true" in any case, becomes "1".
                    ' Any other value, or one whose comparison throws, becomes "0".
                    If dr("isBrand") = "1" Or CStr(dr("isBrand")).ToLower = "true" Then
                        dr("isBrand") = "1"
                    Else
                        dr("isBrand") = "0"
                    End If
                Catch
                    dr("isBrand") = "0"
                End Try
            Next

        End If

        Return groupTable
    End Function

    Public Shared Function getGroupParams(ByVal groupId As String) As DataTable
        Dim paramTable As DataTable = Nothing
        Dim groupTable As DataTable = Nothing
        Dim err As String = ""
        Dim ds As DataSet = XmlParamsReader.ReadTemplateXml(False, err)
        If ds IsNot Nothing AndAlso ds.Tables.Contains("xwcg_param") Then
            paramTable = ds.Tables("xwcg_param")
        End If
        ' Read errors are dropped here; a missing file simply yields Nothing.
        err = ""
        groupTable = getGroups(False, err)

        Dim groupIndex As Integer
        groupIndex = -1
        Dim selectedParamTable As DataTable = Nothing
        If groupTable IsNot Nothing Then
            For i As Integer = 0 To groupTable.Rows.Count - 1
                ' The first matching row wins, and its position becomes the parent id, e.g. the
                ' third group gives xwcg_group_Id=2. No match leaves -1, which selects no rows.
                If groupTable.Rows(i)("groupId") = groupId Then
                    groupIndex = i
                    Exit For
                End If
            Next

            If paramTable IsNot Nothing Then
                ' Clone copies the schema only, so just the enabled rows of this group are
                ' imported.
                selectedParamTable = paramTable.Clone
                For Each row As DataRow In paramTable.Select(String.Format("xwcg_group_Id={0} AND enabled=1", groupIndex))
                    selectedParamTable.ImportRow(row)
                Next
                ' Makes sure these columns exist, as String, so callers can read them even when
                ' the XML had no such elements.
                Dim columns = {"enabled", "type", "value", "label"}
                For Each column In columns
                    If selectedParamTable.Columns.Contains(column) = False Then
                        selectedParamTable.Columns.Add(New DataColumn(column, GetType(String)))
                    End If
                Next
            End If

        End If

        Return selectedParamTable
    End Function

    Public Shared Function getAudioCodecs() As DataTable
        Dim audioCodecTable As DataTable = Nothing
        Dim ds As DataSet
        Dim err As String = ""
        ds = XmlParamsReader.ReadTemplateXml(False, err)
        If ds IsNot Nothing AndAlso ds.Tables.Contains("xwcg_codec") Then
            Dim dtSource As DataTable = ds.Tables("xwcg_codec")
            audioCodecTable = dtSource.Clone
            ' Takes only enabled codecs, ordered by position ascending; the source table is not
            ' modified.
            Dim rows As DataRow() = dtSource.Select("enabled=1", "position ASC")
            For Each row As DataRow In rows
                audioCodecTable.ImportRow(row)
            Next
        End If

        Return audioCodecTable
    End Function

    Public Shared Function getVideoCodecs() As DataTable
        Dim videoCodecTable As DataTable = Nothing
        Dim ds As DataSet
        Dim err As String = ""
        ds = XmlParamsReader.ReadTemplateXml(False, err)
        If ds IsNot Nothing AndAlso ds.Tables.Contains("xwcg_video_codec") Then
            Dim dtSource As DataTable = ds.Tables("xwcg_video_codec")
            videoCodecTable = dtSource.Clone
            ' Applies the same filtering and ordering as the audio codecs, on the video codec
            ' table.
            Dim rows As DataRow() = dtSource.Select("enabled=1", "position ASC")
            For Each row As DataRow In rows
                videoCodecTable.ImportRow(row)
            Next
        End If

        Return videoCodecTable
    End Function

End Class
