''' <summary>
''' Parses, merges and writes back phone parameter strings made of name=value entries joined by "|",
''' plus a SkipList value whose entries are joined by "::". StringToAprParams turns a string into a
''' list of AprParam. MergeParams combines three such levels, with the third overriding the second
''' and the second overriding the first. The lookup and setter methods match names ignoring case.
''' SerializeAprParams joins a list back into the "|" form, and SetAprSkipValue rewrites the
''' SkipList entry inside a list.
''' </summary>
Public Class PhoneParams
    Public Class AprParam
        Public Name As String
        Public Value As String

        ''' <summary>
        ''' Drops one trailing "=" from the name, so "key=" and "key" name the same parameter.
        ''' </summary>
        Public Sub New(_name As String, _value As String)
            Me.Name = _name
            Me.Value = _value

            If Me.Name <> "" Then
                If Me.Name.EndsWith("=") Then Me.Name = Me.Name.Substring(0, Me.Name.Length - 1)
            End If


        End Sub

    End Class

    Public Class AprSkipParam
        Public Name As String
        Public SkipValueString As String
        Public SkipValueType As Enums.SkipListValue

        ''' <summary>
        ''' Matches the value against the SkipListValue member names ignoring case; with no match,
        ''' SkipValueType keeps its default while SkipValueString keeps the text.
        ''' </summary>
        Public Sub New(_name As String, _value As String)
            Me.Name = _name
            If Me.Name <> "" Then
                If Me.Name.EndsWith("=") Then Me.Name = Me.Name.Substring(0, Me.Name.Length - 1)
            End If
            Me.SkipValueString = _value
            If Me.SkipValueString <> "" Then
                For Each sv As Object In [Enum].GetValues(GetType(Enums.SkipListValue))
                    If Me.SkipValueString.ToUpper = [Enum].GetName(GetType(Enums.SkipListValue), sv).ToUpper Then
                        Me.SkipValueType = sv
                        Exit For
                    End If
                Next
            End If
        End Sub

    End Class

    Public Shared Function GetDbAprParams(params01 As String, params02 As String, params03 As String) As List(Of AprParam)
        Return MergeParams(params01, params02, params03)
    End Function

    Public Shared Function GetDbAprParams(drParams01 As DataRow, drParams02 As DataRow, drParams03 As DataRow) As List(Of AprParam)
        '' Get from DB
        Dim params01 As String = ""
        Dim params02 As String = ""
        Dim params03 As String = ""
        ' A missing row counts as an empty level, so it adds nothing to the merge.
        If Not drParams01 Is Nothing Then params01 = drParams01.Item("params")
        If Not drParams02 Is Nothing Then params02 = drParams02.Item("params")
        If Not drParams03 Is Nothing Then params03 = drParams03.Item("params")

        Return MergeParams(params01, params02, params03)
    End Function

    Public Shared Function StringToAprParams(strParams As String, Optional isGroupParams As Boolean = False) As List(Of AprParam)
        Dim aprParams As List(Of AprParam) = New List(Of AprParam)

        ' Entries are parsed from the string returned by Params.GetCleanParams, not from the raw
        ' input.
        strParams = Params.GetCleanParams(strParams, isGroupParams)


        '' Parse
        Dim allparams = Split(strParams, "|")
        For Each param As String In allparams
            ' Keeps entries that contain "=" and do not start with ";", splitting at the first
            ' "=": "a=1|;b=2|c=x=y" gives a=1 and c=x=y. An entry like "=v" gets an empty name,
            ' which the lookups below never match.
            If param > "" AndAlso param.IndexOf("=") > -1 And Not param.StartsWith(";") Then
                Dim pname As String = param.Substring(0, param.IndexOf("="))
                Dim pvalue As String = param.Substring(param.IndexOf("=") + 1)

                aprParams.Add(New AprParam(pname, pvalue))
            End If
        Next

        Return aprParams
    End Function

    Public Shared Function MergeParams(params01 As String, params02 As String, params03 As String) As List(Of AprParam)
        '' Convert to AprParams List
        Dim aprParams01 As List(Of AprParam) = StringToAprParams(params01)
        Dim aprParams02 As List(Of AprParam) = StringToAprParams(params02)
        Dim aprParams03 As List(Of AprParam) = StringToAprParams(params03)

        Return MergeParams(aprParams01, aprParams02, aprParams03)
    End Function

    ''' <summary>
    ''' Precedence per name is level 03, then 02, then 01. Example: 01 "a=1|b=2", 02 "b=5|d=7" and
    ''' 03 "a=9|c=3" give a=9, b=5, c=3, d=7 in that order: level 01 names first, then new names
    ''' from 03, then new names from 02.
    ''' </summary>
    Public Shared Function MergeParams(aprParams01 As List(Of AprParam), aprParams02 As List(Of AprParam), aprParams03 As List(Of AprParam)) As List(Of AprParam)

        Dim mergedAprParams As List(Of AprParam) = New List(Of AprParam)

        '' Merge Params
        For Each aprp As AprParam In aprParams01
            Dim prmvalue As String
            prmvalue = aprp.Value

            Dim overrideParam As AprParam
            overrideParam = GetAprParam(aprParams03, aprp.Name)

            If overrideParam Is Nothing Then
                overrideParam = GetAprParam(aprParams02, aprp.Name)
                If Not overrideParam Is Nothing Then prmvalue = overrideParam.Value
            Else
                prmvalue = overrideParam.Value
            End If

            ' Entries from level 01 are copied into new objects; each is added, so a name repeated
            ' in level 01 appears more than once.
            mergedAprParams.Add(New AprParam(aprp.Name, prmvalue))
        Next

        '' Inserisco le restanti proprietà dai parametri custom (aprParams03)
        For Each aprp03 As AprParam In aprParams03
            ' Entries from levels 03 and 02 are added as the same objects, so later value changes
            ' made through the merged list also show in those source lists.
            If GetAprParam(mergedAprParams, aprp03.Name) Is Nothing Then mergedAprParams.Add(aprp03)
        Next

        '' Inserisco le restanti proprietà custom dai parametri browser
        For Each aprp02 As AprParam In aprParams02
            ' A level 02 name already taken by 01 or 03 is skipped, as is a second copy within 02
            ' itself.
            If GetAprParam(mergedAprParams, aprp02.Name) Is Nothing Then mergedAprParams.Add(aprp02)
        Next

        Return mergedAprParams
    End Function

    ''' <summary>
    ''' Returns the first entry whose non-empty name equals paramName ignoring case, or Nothing.
    ''' </summary>
    Friend Shared Function GetAprParam(aprParams As List(Of AprParam), paramName As String) As AprParam
        Dim resultParam As AprParam = Nothing
        For Each ap As AprParam In aprParams
            If ap.Name > "" AndAlso ap.Name.ToLower = paramName.ToLower Then
                resultParam = ap
                Exit For
            End If
        Next

        Return resultParam
    End Function

    ''' <summary>
    ''' Returns "" both when the name is absent and when its value is empty.
    ''' </summary>
    Public Shared Function GetAprParamValue(aprParams As List(Of AprParam), paramName As String) As String
        Dim resultValue As String = ""
        For Each ap As AprParam In aprParams
            If ap.Name > "" AndAlso ap.Name.ToLower = paramName.ToLower Then
                resultValue = ap.Value
                Exit For
            End If
        Next

        Return resultValue
    End Function

    ''' <summary>
    ''' Updates the first matching entry in place, or appends a new one at the end; the new name
    ''' loses a trailing "=" through the AprParam constructor.
    ''' </summary>
    Public Shared Sub SetAprParamValue(ByRef aprParams As List(Of AprParam), paramName As String, paramValue As String)
        Dim found As Boolean = False

        For Each ap As AprParam In aprParams
            If ap.Name > "" AndAlso ap.Name.ToLower = paramName.ToLower Then
                ap.Value = paramValue
                found = True
                Exit For
            End If
        Next

        If Not found Then aprParams.Add(New AprParam(paramName, paramValue))

    End Sub

    Public Shared Function SerializeAprParams(aprParams As List(Of AprParam)) As String
        Dim builder As New Text.StringBuilder
        For Each ap As AprParam In aprParams
            builder.AppendFormat("{0}={1}{2}", ap.Name, ap.Value, "|")
        Next
        ' Trims the last separator, so [a=1, b=2] becomes "a=1|b=2", and an empty list gives "".
        If builder.Length > 0 Then builder.Remove(builder.Length - "|".Length, "|".Length)

        Return builder.ToString
    End Function

    Friend Shared Function StringToAprSkipParams(SkipListValue As String) As List(Of AprSkipParam)
        Dim aprSkipParams As List(Of AprSkipParam) = New List(Of AprSkipParam)

        '' Parse
        Dim allrows = Split(SkipListValue, "::")
        For Each trow As String In allrows
            If trow > "" AndAlso trow.IndexOf("=") > -1 Then
                Dim pname As String = trow.Substring(0, trow.IndexOf("="))
                Dim pvalue As String = trow.Substring(trow.IndexOf("=") + 1)

                aprSkipParams.Add(New AprSkipParam(pname, pvalue))
            End If
        Next

        '' return
        Return aprSkipParams
    End Function

    Public Shared Sub SetAprSkipValue(ByRef aprParams As List(Of AprParam), paramName As String, skipValue As Enums.SkipListValue)
        If skipValue = Enums.SkipListValue.NotSet Then Exit Sub

        ' The SkipList is read from the \SkipList parameter; when that parameter is absent, the
        ' list is empty and the parameter ends up set to "".
        Dim aprSkipParams As List(Of AprSkipParam) = StringToAprSkipParams(GetAprParamValue(aprParams, "\SkipList"))
        Dim builder As New Text.StringBuilder
        For Each ap As AprSkipParam In aprSkipParams
            ' Names are compared with case here, unlike GetAprParam. A name not already in the
            ' list is not added, so the rebuilt string keeps only the old entries.
            If ap.Name = paramName Then
                ap.SkipValueString = [Enum].GetName(GetType(Enums.SkipListValue), skipValue).ToUpper
                ap.SkipValueType = skipValue
            End If
            ' Unmatched entries are written back with their original value text, matched ones with
            ' the upper-case member name.
            builder.AppendFormat("{0}={1}{2}", ap.Name, ap.SkipValueString, "::")
        Next
        If builder.Length > 0 Then builder.Remove(builder.Length - "::".Length, "::".Length)

        '' Set value to apr
        SetAprParamValue(aprParams, "\SkipList", builder.ToString)
    End Sub
End Class
