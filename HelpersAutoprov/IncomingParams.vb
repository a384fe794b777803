' Turns a poll request's query string into a Poll object and resolves phone status for a LICID.
' The constructor reads the raw values and picks the salt key for the scheme from the brand salts
' in application state. It then decrypts the LICID if it is not already a plain phone id and
' splits off its left part. Finally it decrypts the license key and loads the scheme's profile.
' The LICID class looks up a phone on an activation key, first by the full LICID and then by its
' left part.
Imports System.Collections.Specialized
Imports AutoprovLibs

Public Class IncomingParams

    Public Class Poll
        Public Sub New(queryString As NameValueCollection, LicenseSaltKey As String)
            Me.SaltKey = LicenseSaltKey
            Me.LICID = queryString("lic")
            Me.SchemeGUID = queryString("sch")
            Me.AccountGUID = queryString("acc")
            Me.LicenseKey = queryString("aid")
            ' Each flag is True only when its parameter is exactly "1"; a missing or different
            ' value gives False.
            Me.SecureCrypt = (queryString("sc") = "1")
            Me.IsDemo = (queryString("isdemo") = "1")

            Me.ACSUsername = queryString("acs_username")
            Me.ACSPassword = queryString("acs_password")

            ' LCID keeps its default of 1033 unless lcid is numeric.
            If IsNumeric(queryString("lcid")) Then
                Me.LCID = CInt(queryString("lcid"))
            End If

            ' The first brand entry whose SchemeGUID matches replaces LicenseSaltKey. This has to
            ' run before the decryptions below, because they use SaltKey.
            Dim bpsList As List(Of v2.Structures.BrandParamSalt) = DirectCast(System.Web.HttpContext.Current.Application("Application_BrandParamSalts"), List(Of v2.Structures.BrandParamSalt))
            If bpsList IsNot Nothing Then
                System.Web.HttpContext.Current.Application.Lock()
                For Each bps In bpsList
                    If Me.SchemeGUID = bps.SchemeGUID Then
                        Me.SaltKey = bps.SaltKey
                        Exit For
                    End If
                Next
                System.Web.HttpContext.Current.Application.UnLock()
            End If

            If Me.LICID > "" Then
                If Not HelpersObnorelPublic.Common.CheckInput(Me.LICID, HelpersObnorelPublic.Enums.CheckInputType.Phone) Then
                    ' Spaces become "+" because URL decoding of the query string turns "+" into a
                    ' space.
                    Me.LICID = HelpersNinjaTools.DecryptString(Replace(Me.LICID, " ", "+"), Me.SaltKey)
                    If Not HelpersObnorelPublic.Common.CheckInput(Me.LICID, HelpersObnorelPublic.Enums.CheckInputType.Phone) Then
                        ' A value that still is not a valid phone id after decryption is cleared,
                        ' so ParseLICID leaves it alone.
                        Me.LICID = ""
                    End If
                End If
            End If

            HelpersAutoprov.LICID.ParseLICID(Me.LICID, Me.LICID_Left)

            ' Unlike the LICID, the license key is always decrypted, with no check of whether it
            ' is already plain.
            Me.LicenseKey = HelpersNinjaTools.DecryptString(Me.LicenseKey, Me.SaltKey)

            Me.Profile = Profiles.GetProfile(Me.SchemeGUID)
        End Sub

        Public SaltKey As String
        Public LICID As String

        Public LICID_Left As String

        Public LCID As Integer = 1033

        Public SchemeGUID As String
        Public AccountGUID As String
        Public LicenseKey As String
        Public SecureCrypt As Boolean
        Public IsDemo As Boolean

        Public ACSUsername As String
        Public ACSPassword As String

        Public Profile As v2.Structures.AutoprovProfile

    End Class

End Class

Public Class LICID
    ''' <summary>
    ''' For "AB-CD-0000", the "-0000" suffix is dropped from LICID and LICID_Left is also "AB-CD".
    ''' For "AB-CD-12", LICID is kept and LICID_Left becomes "AB-CD". With an empty LICID or one
    ''' without "-", LICID_Left is not assigned.
    ''' </summary>
    Public Shared Sub ParseLICID(ByRef LICID As String, ByRef LICID_Left As String)
        If LICID > "" Then
            If LICID.Contains("-") Then
                Dim u = Split(LICID, "-")
                If u(u.Length - 1) = "0000" Then
                    LICID = LICID.Substring(0, LICID.LastIndexOf("-"))
                    LICID_Left = LICID
                Else
                    LICID_Left = LICID.Substring(0, LICID.LastIndexOf("-"))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' An exact LICID match returns its status. Otherwise a match on LICID_Left calls UpdatePhoneID
    ''' with the license key, LICID_Left and LICID, and then returns that phone's status. With no
    ''' match, or with no activation key, the result is NotSet.
    ''' </summary>
    Public Shared Function GetPhoneStatus(activationKey As v1.KeysLicense.Autoprovisioning.JugglerKey, LICID As String, LICID_Left As String) As Enums.PhoneStatus

        Dim Out As Enums.PhoneStatus = Enums.PhoneStatus.NotSet
        If activationKey IsNot Nothing Then
            Dim foundPhone = activationKey.PhoneIDs.Find(Function(x) x.PhoneID = LICID)
            If foundPhone IsNot Nothing Then
                Return foundPhone.PhoneStatus
            Else
                foundPhone = activationKey.PhoneIDs.Find(Function(x) x.PhoneID = LICID_Left)
                If foundPhone IsNot Nothing Then
                    Queries.Licensing.UpdatePhoneID(activationKey.LicenseKey, LICID_Left, LICID)
                    Return foundPhone.PhoneStatus
                End If
            End If
        End If

        Return Out
    End Function
End Class
