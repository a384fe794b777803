' Builds profile objects from scheme and parameter tables and reads them back from an
' application-wide cache. GetAllProfiles pairs each scheme row with parameter strings filtered by
' that scheme's GUID. GetProfile and GetSchemes read the list stored under the
' "Application_Profiles" key of the web application state, so they need a current HTTP context and
' an earlier step that stored that list. When the list is absent, both readers return an empty
' result instead of Nothing.
Imports AutoprovLibs.v2.Structures.DB
Imports HelpersObnorelPublic
Imports AutoprovLibs.v2.Structures

Public Class Profiles

    ''' <summary>
    ''' Returns all profiles
    ''' </summary>
    Public Shared Function GetAllProfiles(dtSchemes As DataTable, dtParams As DataTable) As List(Of AutoprovProfile)

        Dim toReturn As New List(Of AutoprovProfile)

        For Each drScheme As DataRow In dtSchemes.Rows
            Dim nameParams As String = ""
            Dim numParams As String = ""

            'defining filters for name and num params, default and phpminor params for the profile
            Dim NameParamsFilter As String = String.Format("Active=1 AND SchemeGUID='{0}' AND ParamsType={1}", drScheme("GUID"), CInt(AutoprovConsts.ParamsTypes.NinjaWizard_GUI))
            Dim NumParamsFilter As String = String.Format("Active=1 AND SchemeGUID='{0}' AND ParamsType={1}", drScheme("GUID"), CInt(AutoprovConsts.ParamsTypes.General))

            Dim drNameParams As DataRow() = dtParams.Select(NameParamsFilter)
            Dim drNumParams As DataRow() = dtParams.Select(NumParamsFilter)

            ' Only the first matching row is used. With no match the string stays empty, so every
            ' scheme row still produces a profile.
            If drNameParams.Length > 0 Then
                nameParams = drNameParams(0)("Params")
            End If

            If drNumParams.Length > 0 Then
                numParams = drNumParams(0)("Params")
            End If

            'adding the profile
            toReturn.Add(New AutoprovProfile(drScheme, nameParams, numParams))

            'next profile
        Next

        Return toReturn
    End Function


    ''' <summary>
    ''' Returns one profile based on a schemeGUID
    ''' </summary>
    Public Shared Function GetProfile(schemeGUID As String) As AutoprovProfile

        Dim currentApplication As System.Web.HttpApplicationState = System.Web.HttpContext.Current.Application
        Dim tProfiles As List(Of AutoprovProfile) = currentApplication.Item("Application_Profiles")

        ' A default-constructed profile is returned when the cache is missing or no GUID matches,
        ' so callers cannot test for Nothing to detect a missing profile.
        Dim toReturn As New AutoprovProfile()

        'fetching the scheme
        If tProfiles IsNot Nothing Then
            For Each pr In tProfiles
                ' The first profile whose scheme GUID equals the argument wins, and the loop stops
                ' there.
                If pr.Scheme.GUID = schemeGUID Then
                    toReturn = pr
                    Exit For
                End If
            Next
        End If

        Return toReturn

    End Function


    ''' <summary>
    ''' Returns all Schemes
    ''' </summary>
    Public Shared Function GetSchemes() As List(Of Scheme)

        'converting the data profiles to list of Scheme
        Dim currentApplication As System.Web.HttpApplicationState = System.Web.HttpContext.Current.Application
        Dim tProfiles As List(Of AutoprovProfile) = currentApplication.Item("Application_Profiles")

        Dim toReturn As New List(Of Scheme)

        If tProfiles IsNot Nothing Then

            For Each pr In tProfiles
                toReturn.Add(pr.Scheme)
            Next

        End If

        Return toReturn

    End Function

End Class
