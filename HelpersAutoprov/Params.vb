' Parses, merges and rewrites parameter text made of "name=value" entries joined by "|" or line
' breaks, plus one "\SkipList" entry whose own entries are joined by "::". getParams is the main
' path: GetCleanParams turns raw text into a "|" list, OverwriteParams lets a later list replace
' same-named entries and merges skip lists through ConcatSkipList, and ReorderAndConcatSkipList
' adds skip entries for XML-defined parameters and resolves DEFAULTVALUE entries from
' GetXmlParams. GetParamsArray is the shared parser into STRUCT_PARAM pairs for all of these. The
' Set and serialize routines rewrite the caller's string or builder in place through ByRef
' arguments.
Imports System.Text

Public Class Params

#Region "Param struct"
    ''' <summary>
    ''' Name/value pair built by GetParamsArray and GetXmlParams; For Each over an ArrayList hands
    ''' out a copy, so editing a loop variable never changes the list itself.
    ''' </summary>
    Public Structure STRUCT_PARAM
        Dim paramName As String
        Dim paramValue As String
        Public Sub New(ByVal inParamName As String, ByVal inParamValue As String)
            paramName = inParamName
            paramValue = inParamValue
        End Sub
    End Structure
#End Region

#Region "Get"
    ''' <summary>
    ''' Editor params are the base, and params overwrite matching names in them. errorParams are
    ''' used only when both are empty. Empty input ends as "".
    ''' </summary>
    Public Shared Function getParams(ByVal editorParams As String, ByVal params As String, ByVal errorParams As String) As String
        Dim ret As String = ""

        ' When both main inputs are empty, errorParams becomes the source; if it is empty too, ret
        ' stays "" and ReorderAndConcatSkipList returns "" for it.
        If editorParams = "" And params = "" Then
            If errorParams > "" Then ret = GetCleanParams(errorParams)
        Else
            If editorParams = "" Then
                ret = GetCleanParams(params)
            Else
                ret = GetCleanParams(editorParams)
                ' Both sides are cleaned first so that OverwriteParams parses the same "|" form;
                ' any merged skip list comes out first, ahead of the other entries.
                If params <> "" Then ret = OverwriteParams(ret, GetCleanParams(params))
            End If
        End If

        ' Runs on every path, so even a single source gets XML skip entries added and its
        ' DEFAULTVALUE skip entries resolved.
        ret = ReorderAndConcatSkipList(ret)

        Return ret
    End Function

    ''' <summary>
    ''' Chooses the entry separator in GetParamValue and SetParamValue: ParamsSeparator means "|",
    ''' LineBreak means Environment.NewLine.
    ''' </summary>
    Public Enum paramsListDelimiter
        ParamsSeparator = 0
        LineBreak = 1
    End Enum

    ''' <summary>
    ''' inParams is ByRef and is rewritten in place, so the caller's variable ends up with the
    ''' normalized multi-line text, before %variable% substitution, not the returned "|" list.
    ''' </summary>
    Public Shared Function GetCleanParams(ByRef inParams As String, Optional ByVal isGroupParam As Boolean = False) As String
        Dim retArr As ArrayList
        Dim paramsArr() As String

        inParams = Replace(inParams, "::", "::")
        '-- rimuove gli eventuali break alla fine della riga, in quanto causa di un carattere invisibile aggiuntivo
        inParams = Replace(inParams, "::" & System.Environment.NewLine, "::")

        ' Any "|" already in the text becomes "#", so it cannot be taken for the "|" separator of
        ' the returned list.
        inParams = Replace(inParams, "|", "#")

        '-- aggiunto per gestire input che la textarea si mangia
        Dim paramsSplitted() As String = Split(inParams, System.Environment.NewLine)
        Dim validParams As Integer = 0
        For Each _p As String In paramsSplitted
            If _p <> "" And _p <> " " Then validParams += 1
        Next
        ' With exactly one non-blank line, e.g. "\A=1 \B=2", each " \" starts a new line, giving
        ' "\A=1" and "\B=2"; text with two or more lines is left as written.
        If validParams = 1 Then inParams = Replace(inParams, " \", System.Environment.NewLine & "\")

        retArr = New ArrayList

        paramsArr = Split(inParams, System.Environment.NewLine)
        For Each s As String In paramsArr
            ' Blank lines and lines starting with ";" are dropped as comments; the others keep
            ' their order.
            If s > "" AndAlso Not s.StartsWith(";") Then
                ReplaceParamsVariables(s)
                retArr.Add(s)
            End If
        Next

        Return HelpersObnorelPublic.Common.ArrayToString(retArr, "|")
    End Function

    ''' <summary>
    ''' The name match ignores case and the first match wins; a missing name and an empty value both
    ''' return "", so callers cannot tell them apart.
    ''' </summary>
    Public Shared Function GetParamValue(ByVal params As String, ByVal paramName As String, ByVal delimiter As paramsListDelimiter) As String
        Dim delimiterStr As String = System.Environment.NewLine
        If delimiter = paramsListDelimiter.ParamsSeparator Then delimiterStr = "|"

        For Each _p As STRUCT_PARAM In GetParamsArray(params, delimiterStr)
            If String.Compare(paramName, _p.paramName, True) = 0 Then
                Return _p.paramValue
            End If
        Next

        Return ""
    End Function
#End Region

#Region "Set"
    ''' <summary>
    ''' Set (reset) or add the value for input parametername (ParamName=ParamValue)
    ''' </summary>
    Public Shared Sub SetParamValue(ByRef params As StringBuilder, ByVal paramName As String, ByVal paramValue As String, ByVal forceAddParam As Boolean, ByVal delimiter As paramsListDelimiter)
        Dim paramSeparator As String = System.Environment.NewLine
        If delimiter = paramsListDelimiter.ParamsSeparator Then paramSeparator = "|"

        Dim paramEdited As Boolean = False

        ' params is ByRef and gets a new builder, so any other reference to the old builder still
        ' holds the old text.
        Dim oldParams As String = params.ToString()
        params = New StringBuilder

        ' GetParamsArray drops entries lacking "=" or starting with ";", so rewriting removes
        ' them. Every entry with a matching name gets the new value, and the match uses "=" rather
        ' than the case-insensitive compare of GetParamValue.
        For Each _p As STRUCT_PARAM In GetParamsArray(oldParams, paramSeparator)
            If _p.paramName = paramName Then
                paramEdited = True
                params.AppendFormat("{0}={1}{2}", _p.paramName, paramValue, paramSeparator)
            Else
                'Protezione di robustezza: se avessi un parametro che contiene = all'inizio del valore,
                '(fosse per un baco pregresso) lo tolgo premetticamente
                While Not _p.paramValue = "" AndAlso _p.paramValue.StartsWith("=")
                    _p.paramValue = _p.paramValue.Substring(1)
                End While

                ' Every written entry, the last included, is followed by the separator, e.g.
                ' "A=1|B=2|".
                params.AppendFormat("{0}={1}{2}", _p.paramName, _p.paramValue, paramSeparator)
            End If
        Next

        '-- aggiungo il param se non esiste
        If (paramEdited = False) And forceAddParam = True Then params.AppendFormat("{0}={1}{2}", paramName, paramValue, paramSeparator)
    End Sub

    ''' <summary>
    ''' Edits one skip-list value: from "\SkipList=A=NEVER::B=ALWAYS", setting B to NEVER gives
    ''' "\SkipList=A=NEVER::B=NEVER"; an unknown name with forceAddParam False leaves the entries
    ''' unchanged.
    ''' </summary>
    Public Shared Sub SetSkipValue(ByRef skipParams As String, ByVal skipParamName As String, ByVal skipParamValue As String, ByVal forceAddParam As Boolean)
        Dim paramEdited As Boolean = False

        Dim params As StringBuilder = New StringBuilder
        params.Append("\SkipList=")

        ' Removes "\SkipList" and the one character after it (normally "="), so input with or
        ' without the prefix becomes a bare "::" list.
        If Not skipParams = "" AndAlso skipParams.StartsWith("\SkipList") Then skipParams = skipParams.Substring("\SkipList".Length + 1)


        For Each _p As STRUCT_PARAM In GetParamsArray(skipParams, "::")
            If _p.paramName = skipParamName Then
                paramEdited = True
                params.AppendFormat("{0}={1}{2}", _p.paramName, skipParamValue, "::")
            Else
                ' Unlike SetParamValue, other values are copied as they are, leading "=" included.
                params.AppendFormat("{0}={1}{2}", _p.paramName, _p.paramValue, "::")
            End If
        Next

        '-- aggiungo il param se non esiste
        If (paramEdited = False) And forceAddParam = True Then params.AppendFormat("{0}={1}{2}", skipParamName, skipParamValue, "::")

        ' The result always carries the "\SkipList=" prefix, and its entries are joined by "::".
        If params.ToString.EndsWith("::") Then params.Remove(params.Length - "::".Length, "::".Length)
        skipParams = params.ToString()
    End Sub
#End Region

#Region "Private functions"
    ''' <summary>
    ''' Looks for a "%name%" token for each member of AutoprovConsts.paramsVariables; only
    ''' license_prov_uri has a case, replaced by the autoprovURL of the license held in the ASP.NET
    ''' Application item "Application_License". Without an HTTP context the token stays in the text.
    ''' </summary>
    Private Shared Sub ReplaceParamsVariables(ByRef inParam As String)
        '-- admitted var start with % char (es. %license_prov_uri%)
        For Each _v As AutoprovConsts.paramsVariables In [Enum].GetValues(GetType(AutoprovConsts.paramsVariables))
            Dim varExpr As String = String.Format("%{0}%", [Enum].GetName(GetType(AutoprovConsts.paramsVariables), _v))
            If inParam.IndexOf(varExpr) > -1 Then

                Select Case _v
                    Case AutoprovConsts.paramsVariables.license_prov_uri
                        If System.Web.HttpContext.Current IsNot Nothing Then
                            Dim lic As XLicense.Lic = System.Web.HttpContext.Current.Application.Item("Application_License")

                            inParam = Replace(inParam, varExpr, lic.autoprovURL)
                        End If
                        ' The scan ends once license_prov_uri is found, replaced or not, so enum
                        ' members after it are not checked.
                        Exit For
                End Select


            End If
        Next
    End Sub
#End Region

#Region "Concat"
    ''' <summary>
    ''' Output order is the merged skip list, then every newParams entry in its own order, then
    ''' original entries whose name is not yet present, each ending with "|"; e.g. orig "A=1|B=2"
    ''' and new "B=3|C=4" give "B=3|C=4|A=1|".
    ''' </summary>
    Public Shared Function OverwriteParams(ByVal origParams As String, ByVal newParams As String) As String
        Dim origSkipList As String = ""
        Dim newSkipList As String = ""

        Dim mergedParams As New ArrayList
        Dim origParamsArr As ArrayList = GetParamsArray(origParams, "|")
        Dim newParamsArr As ArrayList = GetParamsArray(newParams, "|")

        ' Duplicates inside newParams are all kept; if several skip lists appear, the last one is
        ' used.
        For Each _nP As STRUCT_PARAM In newParamsArr
            If _nP.paramName = "\SkipList" Then
                newSkipList = _nP.paramValue
            Else
                mergedParams.Add(_nP)
            End If
        Next

        Dim _edited As Boolean
        For Each _oP As STRUCT_PARAM In origParamsArr
            _edited = False

            If _oP.paramName = "\SkipList" Then
                origSkipList = _oP.paramValue
            Else
                ' Comparing against the growing mergedParams also keeps only the first of any
                ' duplicate names in origParams.
                For Each _nP As STRUCT_PARAM In mergedParams
                    If _oP.paramName = _nP.paramName Then
                        _edited = True
                    End If
                Next
                If _edited = False Then mergedParams.Add(_oP)
            End If
        Next

        Dim params As New StringBuilder

        ' A skip list with an empty value counts as absent, so a bare "\SkipList=" disappears from
        ' the result.
        If Not origSkipList = "" Or Not newSkipList = "" Then
            params.AppendFormat("{0}{1}", ConcatSkipList(origSkipList, newSkipList), "|")
        End If

        For Each _p As STRUCT_PARAM In mergedParams
            params.AppendFormat("{0}={1}{2}", _p.paramName, _p.paramValue, "|")
        Next

        Return params.ToString()
    End Function

    ''' <summary>
    ''' Empty entries, entries without "=" and entries starting with ";" are skipped. Other names
    ''' end at the first "=", so values may contain "=": "A=x=y" gives name A and value "x=y".
    ''' </summary>
    Public Shared Function GetParamsArray(ByVal inParams As String, ByVal delimiter As String) As ArrayList
        Dim retArr As New ArrayList
        For Each s As String In HelpersObnorelPublic.Common.StringToArrayList(inParams, delimiter, GetType(String))
            If s > "" AndAlso s.IndexOf("=") > -1 And Not s.StartsWith(";") Then
                ' The value is everything after "\SkipList" and the one character following it,
                ' whatever that character is; "\SkipList=A=NEVER::B=ALWAYS" gives
                ' "A=NEVER::B=ALWAYS".
                If s.StartsWith("\SkipList") Then
                    retArr.Add(New STRUCT_PARAM("\SkipList", Microsoft.VisualBasic.Right(s, s.Length - "\SkipList".Length - 1)))
                Else
                    Dim pName As String = Microsoft.VisualBasic.Left(s, s.IndexOf("="))
                    Dim pValue As String = Microsoft.VisualBasic.Right(s, s.Length - s.IndexOf("=") - 1)
                    retArr.Add(New STRUCT_PARAM(pName, pValue))
                End If
            End If
        Next
        Return retArr
    End Function

    ''' <summary>
    ''' Returns "" for empty input; otherwise rebuilds as "\SkipList=...|" plus the other entries.
    ''' Example: "\SkipList=X=DEFAULTVALUE|X=5|" with XML params X=1 and Y=2 gives the skip list
    ''' "X=DEFAULTVALUE::Y=ALWAYS" and the result "\SkipList=X=NEVER::Y=ALWAYS|X=1|".
    ''' </summary>
    Public Shared Function ReorderAndConcatSkipList(ByVal params As String) As String
        Dim ret As String = ""

        If Not params = "" Then

            Dim allParams As New StringBuilder

            Dim xmlParams As ArrayList = GetXmlParams()
            Dim skiplist_from_params As String = ""

            For Each _p As STRUCT_PARAM In GetParamsArray(params, "|")
                If _p.paramName = "\SkipList" Then
                    skiplist_from_params = _p.paramValue
                Else
                    allParams.AppendFormat("{0}={1}{2}", _p.paramName, _p.paramValue, "|")
                End If
            Next

            Dim new_skiplist As String = AddSkipListFromXML(params, skiplist_from_params, xmlParams)

            ' With no skip entries at all, only the non-skip entries are returned, each followed
            ' by "|".
            If new_skiplist = "" Then
                ret = allParams.ToString()
            Else
                Dim filteredSkipList As New StringBuilder
                Dim paramsToMove As ArrayList = New ArrayList

                For Each sp As String In Split(new_skiplist, "::")
                    If sp = "" Then Continue For
                    Dim pname As String = Microsoft.VisualBasic.Left(sp, sp.IndexOf("="))
                    Dim pvalue As String = Microsoft.VisualBasic.Right(sp, sp.Length - sp.IndexOf("=") - 1)

                    ' A DEFAULTVALUE entry stays in the skip list as NEVER, and its name is
                    ' recorded so its XML value is copied into the params below.
                    If pvalue = "DEFAULTVALUE" Then
                        paramsToMove.Add(pname)
                        filteredSkipList.AppendFormat("{0}={1}{2}", pname, "NEVER", "::")
                    Else
                        filteredSkipList.AppendFormat("{0}{1}", sp, "::")
                    End If
                Next

                If filteredSkipList.Length > 0 Then
                    filteredSkipList.Remove(filteredSkipList.Length - "::".Length, "::".Length)
                    filteredSkipList.Insert(0, "\SkipList=")
                    filteredSkipList.Append("|")
                End If

                Dim newParams As New StringBuilder
                If paramsToMove.Count > 0 Then
                    For Each _p As STRUCT_PARAM In xmlParams
                        ' Each XML entry with a recorded name is copied in XML order; a recorded
                        ' name with no XML entry adds nothing.
                        If paramsToMove.Contains(_p.paramName) Then newParams.AppendFormat("{0}={1}{2}", _p.paramName, _p.paramValue, "|")
                    Next
                End If

                ' The XML values go in as the new side of OverwriteParams, so they replace any
                ' value the params already had for those names; allParams holds no skip list, so
                ' OverwriteParams adds none.
                ret = filteredSkipList.ToString & OverwriteParams(allParams.ToString, newParams.ToString)
            End If

        End If
        Return ret
    End Function

    Public Shared Function __________ReorderAndConcatSkipList_OLD(ByVal params As String) As String
        Dim ret As String = ""

        Dim allParams As New StringBuilder

        If Not params = "" Then

            Dim xmlParams As ArrayList = GetXmlParams()

            Dim new_skiplist As String = ""
            Dim param_exists As Boolean = False

            For Each _p As STRUCT_PARAM In GetParamsArray(params, "|")
                If _p.paramName = "\SkipList" Then
                    new_skiplist = AddSkipListFromXML(params, _p.paramValue, xmlParams)
                    allParams.AppendFormat("{0}{1}{2}", "\SkipList", new_skiplist, "|")
                    param_exists = True
                Else
                    allParams.AppendFormat("{0}={1}{2}", _p.paramName, _p.paramValue, "|")
                End If
            Next

            '-- sistemo skipList
            If param_exists Then
                If new_skiplist > "" AndAlso new_skiplist.IndexOf("DEFAULTVALUE") > -1 Then
                    Dim filteredSkipList As New StringBuilder
                    Dim paramsToMove As ArrayList = New ArrayList

                    For Each sp As String In Split(new_skiplist, "::")
                        Dim pname As String = Microsoft.VisualBasic.Left(sp, sp.IndexOf("="))
                        Dim pvalue As String = Microsoft.VisualBasic.Right(sp, sp.Length - sp.IndexOf("=") - 1)

                        If pvalue = "DEFAULTVALUE" Then
                            paramsToMove.Add(pname)
                        Else
                            filteredSkipList.AppendFormat("{0}{1}", sp, "::")
                        End If
                    Next

                    If filteredSkipList.Length > 0 Then
                        filteredSkipList.Remove(filteredSkipList.Length - "::".Length, "::".Length)
                        filteredSkipList.Insert(0, "\SkipList")
                        filteredSkipList.Append("|")
                    End If

                    Dim newParams As New StringBuilder
                    For Each _p As STRUCT_PARAM In xmlParams
                        If paramsToMove.Contains(_p.paramName) Then newParams.AppendFormat("{0}={1}{2}", _p.paramName, _p.paramValue, "|")
                    Next

                    Dim tmp As String = String.Format("{0}{1}", filteredSkipList, newParams)

                    ret = OverwriteParams(allParams.ToString, GetCleanParams(tmp.ToString))
                End If

            Else
                new_skiplist = String.Format("{0}{1}{2}", "\SkipList", AddSkipListFromXML(params, "", xmlParams), "|")
                allParams.Insert(0, new_skiplist)
            End If

        End If

        ret = OverwriteParams(allParams.ToString, GetCleanParams(params))

        Return ret
    End Function
#End Region

#Region "Others"
    ''' <summary>
    ''' inParamName is compared with the text up to and including the first "=", so it must end with
    ''' "=" to match. Example: "\A=1" and "\B=" on two lines, with name "\B=" and value "3", give
    ''' "\A=1|\B=3" even with overwriteParam False because the value was empty; "\B=2" would be kept
    ''' unless overwriteParam is True.
    ''' </summary>
    Public Shared Sub serializeParams(ByRef params As String, _
                                        ByVal inParamName As String, _
                                        ByVal inParamValue As String, _
                                        ByVal overwriteParam As Boolean, _
                                        ByVal forceAddParam As Boolean)

        Dim newParams As New StringBuilder

        ' Line breaks become "|", so the result is "|"-separated whatever the input used.
        params = Replace(params, System.Environment.NewLine, "|")
        Dim paramsArr() As String = Split(params, "|")
        Dim paramEdited As Boolean = False
        For Each s As String In paramsArr

            If s > "" Then
                Dim pName As String = ""
                If s.IndexOf("=") > -1 Then pName = s.Substring(0, s.IndexOf("=")) & "="

                If pName <> inParamName Then    '-- riporto il param senza modificare
                    newParams.AppendFormat("{0}{1}", s, "|")

                Else                        '-- riporto il param modificandone il valore
                    paramEdited = True

                    If overwriteParam = True Or s.Length = inParamName.Length Then
                        newParams.AppendFormat("{0}{1}{2}", s.Substring(0, inParamName.Length), inParamValue, "|")
                    Else
                        newParams.AppendFormat("{0}{1}", s, "|")
                    End If
                End If
            End If

        Next

        '-- aggiungo il param se non esiste
        If forceAddParam = True And paramEdited = False Then newParams.AppendFormat("{0}{1}{2}", inParamName, inParamValue, "|")

        ' Only the final "|" is trimmed; if nothing was written, params keeps the text as
        ' converted above.
        If Not newParams.ToString = "" Then params = Microsoft.VisualBasic.Left(newParams.ToString(), newParams.ToString.Length - 1)
    End Sub

    ''' <summary>
    ''' Gathers name/value pairs from every enabled XML group; when getGroups returns Nothing the
    ''' list is empty, since the XML is not created here and outError is not read.
    ''' </summary>
    Public Shared Function GetXmlParams() As ArrayList
        Dim xpms As New ArrayList

        Dim types() As String = New String() {XmlParams.XmlParamsTypes.PARAM_BOOL, XmlParams.XmlParamsTypes.PARAM_SELECT, XmlParams.XmlParamsTypes.PARAM_TEXT, XmlParams.XmlParamsTypes.PARAM_NUMERIC, XmlParams.XmlParamsTypes.PARAM_PASSWORD}
        Dim paramTypesFilter As String = String.Format("type={0} OR type={1} OR type={2} OR type={3} OR type={4}", types)
        Dim linkTypeFilter As String = String.Format("type={0}", XmlParams.XmlParamsTypes.LINK_NEW_GROUP)
        Dim createXmlIfNotFound As Boolean = False
        Dim outError As String = ""
        Dim xmlGroups As DataTable = XmlParams.getGroups(createXmlIfNotFound, outError)
        If xmlGroups IsNot Nothing Then
            For Each dr As DataRow In xmlGroups.Select("enabled=1")
                Dim groupParams As DataTable = XmlParams.getGroupParams(CStr(dr("groupId")))

                ' Rows of the bool, select, text, numeric and password types hold "name=value";
                ' rows without "=" are skipped.
                For Each xP As DataRow In groupParams.Select(paramTypesFilter)
                    Dim paramTmp As String = CStr(xP("value"))

                    If paramTmp > "" AndAlso paramTmp.IndexOf("=") > -1 Then
                        Dim paramName As String = Microsoft.VisualBasic.Left(paramTmp, paramTmp.IndexOf("="))
                        Dim paramValue As String = Microsoft.VisualBasic.Right(paramTmp, paramTmp.Length - paramTmp.IndexOf("=") - 1)

                        xpms.Add(New STRUCT_PARAM(paramName, paramValue))
                    End If
                Next

                ' Link-to-new-group rows are stored with the name taken from their value (the
                ' whole value if it has no "=") and the row's xwcg_param_Text as value, so
                ' AddSkipListFromXML treats them like the other XML entries.
                For Each xP As DataRow In groupParams.Select(linkTypeFilter)
                    Dim paramTmp As String = CStr(xP("value"))
                    Dim paramTmpDesc As String = CStr(xP("xwcg_param_Text"))

                    If paramTmp > "" AndAlso paramTmp.IndexOf("=") > -1 Then paramTmp = Microsoft.VisualBasic.Left(paramTmp, paramTmp.IndexOf("="))
                    xpms.Add(New STRUCT_PARAM(paramTmp, paramTmpDesc))
                Next
            Next
        End If

        Return xpms
    End Function
#End Region

#Region "SkipList"
    ''' <summary>
    ''' Appends "name=ALWAYS" for each XML name found neither in the skip list built so far nor
    ''' anywhere in params, so a repeated XML name is added once. The test is a plain substring
    ''' search: "\A" is not added when params contain "\AB=1". The result has no "\SkipList="
    ''' prefix.
    ''' </summary>
    Private Shared Function AddSkipListFromXML(ByVal params As String, ByVal skipList As String, ByVal xmlParams As ArrayList) As String
        Dim sb As New StringBuilder

        sb.Append(skipList)

        For Each xp As STRUCT_PARAM In xmlParams
            If sb.ToString.IndexOf(xp.paramName) < 0 And params.IndexOf(xp.paramName) < 0 Then
                sb.AppendFormat("{0}{1}={2}", "::", xp.paramName, "ALWAYS")
            End If
        Next

        ' Removes the leading "::" left when skipList started empty.
        If sb.ToString.StartsWith("::") Then sb.Remove(0, "::".Length)

        Return sb.ToString
    End Function

    ''' <summary>
    ''' New entries come first and win by name; original entries absent from the new list follow.
    ''' Orig "A=NEVER::B=ALWAYS" and new "B=NEVER" give "\SkipList=B=NEVER::A=NEVER".
    ''' </summary>
    Public Shared Function ConcatSkipList(ByVal origSkipList As String, ByVal newSkipList As String) As String
        Dim origSkip As ArrayList = GetParamsArray(origSkipList, "::")
        Dim newSkip As ArrayList = GetParamsArray(newSkipList, "::")
        For Each op As STRUCT_PARAM In origSkip
            Dim param_exists As Boolean = False
            For Each np As STRUCT_PARAM In newSkip
                If op.paramName = np.paramName Then param_exists = True
            Next
            If Not param_exists Then newSkip.Add(op)
        Next

        Dim sb As New StringBuilder
        sb.Append("\SkipList=")
        For Each np As STRUCT_PARAM In newSkip
            sb.AppendFormat("{0}={1}{2}", np.paramName, np.paramValue, "::")
        Next
        sb.Remove(sb.ToString.LastIndexOf("::"), "::".Length)

        Return sb.ToString
    End Function
#End Region

#Region "Enums for clear utilization of the params"
    ''' <summary>
    ''' GetParamString turns each member into a parameter name, with every "__" becoming a "\" step.
    ''' </summary>
    Public Enum Parameter
        NotSet = 0
        OutlookPlugin__MaxVersion = 1
        OutlookPlugin__IsLicensed = 2
        Tapi__Enabled = 3
        P2PEncryption__Enabled = 4
        DesktopSharing__Enabled = 5
        System__Codecs__1080 = 6
        System__Codecs__1080LicenseCount = 7
        System__Videocodecs__1001 = 8
        System__Videocodecs__1002 = 9
    End Enum

    ''' <summary>
    ''' Each constant shares its name with a Parameter member.
    ''' </summary>
    Public Class DefaultValues
        Public Const OutlookPlugin__MaxVersion As Integer = 12
        Public Const OutlookPlugin__IsLicensed As Integer = 0
        Public Const Tapi__Enabled As Integer = 0
        Public Const P2PEncryption__Enabled As Integer = 0
        Public Const DesktopSharing__Enabled As Integer = 0
        Public Const System__Codecs__1080 As Integer = 0
        Public Const System__Codecs__1080LicenseCount As Integer = 2
        Public Const System__Videocodecs__1001 As Integer = 0
        Public Const System__Videocodecs__1002 As Integer = 0
    End Class

    ''' <summary>
    ''' System__Codecs__1080 with appendEquals True gives "\System\Codecs\1080=", the form
    ''' serializeParams compares its name argument against.
    ''' </summary>
    Public Shared Function GetParamString(ByVal param As Parameter, ByVal appendEquals As Boolean) As String
        Dim ret As String = [Enum].GetName(GetType(Parameter), param)
        ret = Replace(ret, "__", "\")

        ret = ret.Insert(0, "\")

        If appendEquals Then ret &= "="

        Return ret
    End Function
#End Region

End Class
