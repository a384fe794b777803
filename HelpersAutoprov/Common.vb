' Request-dependent helpers resolve relative file paths against the site's physical root and build
' the base URL, ending in "/", that Services.BuildServiceURL extends with "services.aspx". These
' need HttpContext.Current, so they work only inside a web request. The other functions are pure
' checks: one compares CPU id lists, and the others test a customer id against a fixed list,
' optionally together with the agent's rank.
Imports System.Web

Public Class Common


    Public Shared Function System_GetFilePath(ByVal defaultPath As String) As String
        Dim ret As String = defaultPath
        ' Paths whose text from the second character starts with ":\" (drive-rooted, e.g.
        ' "C:\data\x.config") are returned as given, as are strings of two characters or fewer. A
        ' path such as "App_Data\x.config" gets the physical application path put in front of it.
        If (ret > "") AndAlso ret.Length > 2 AndAlso Not (ret.Substring(1).StartsWith(":\")) Then
            Dim request As HttpRequest = HttpContext.Current.Request
            ret = request.PhysicalApplicationPath & ret
        End If
        Return ret
    End Function

    Enum GetAutoprovUrlCaller
        NinjaAutoprov = 0
        NinjaAutoprovEditor
    End Enum

    Public Shared Function GetAutoprovURL(caller As GetAutoprovUrlCaller) As String
        Dim request As HttpRequest = HttpContext.Current.Request
        Dim host As String = request.ServerVariables("LOCAL_ADDR")
        Dim application As String = request.ServerVariables("URL")
        If caller = GetAutoprovUrlCaller.NinjaAutoprov Then
            application = application.Substring(0, application.LastIndexOf("/"))
        ElseIf caller = GetAutoprovUrlCaller.NinjaAutoprovEditor Then
            ' Cuts the path just after the first case-insensitive occurrence of the name, e.g.
            ' "/NinjaAutoprovEditor/edit.aspx" becomes "/NinjaAutoprov".
            application = application.Substring(0, application.ToLower.IndexOf("NinjaAutoprov".ToLower) + "NinjaAutoprov".Length)
        End If

        Return String.Format("http://{0}{1}/", host, application)
    End Function

    Public Shared Function IsValidCpuId(ByVal cpuId As String, ByVal holderCpuId As String) As Boolean
        Dim isValid As Boolean = False
        Dim cpuAgent As String() = Split(cpuId, ";")
        Dim cpuHolder As String() = Split(holderCpuId, ";")
        ' True when any non-empty token of one list equals a token of the other, e.g. "A;B" and
        ' "C;B" match on "B". The sixteen-zero token never counts as a match.
        For Each cpuIdStr As String In cpuAgent
            For Each holderCpuIdStr As String In cpuHolder
                If cpuIdStr > "" And holderCpuIdStr > "" And cpuIdStr <> "0000000000000000" And holderCpuIdStr <> "0000000000000000" And cpuIdStr = holderCpuIdStr Then
                    isValid = True
                    Exit For
                End If
            Next
        Next
        Return isValid
    End Function

    Public Shared Function IsMelvaRex(ByVal customerGUID As String) As Boolean
        Dim melvaRexGuids = {"melvarex", "www.myprovisioning.com", "www.myprovisioning.de", "www.autoprovisioning.com", "www.autoprovisioning.de", "www.local.dev.example", "7fec1696b10d4e4391bb32060342e503"}
        Return (Array.IndexOf(melvaRexGuids, customerGUID) > -1)
    End Function

    Public Shared Function IsMelvaRexSuperAdmin(ByVal customerGUID As String, ByVal agentType As HelpersObnorelPublic.Enums.AgentType) As Boolean
        ' Below Agent: SuperAdmin or Admin.
        Return (agentType < HelpersObnorelPublic.Enums.AgentType.Agent And IsMelvaRex(customerGUID))
    End Function

End Class
