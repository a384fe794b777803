Imports System.IO

''' <summary>
''' This server's licence, kept in Application("Application_License").
''' </summary>
Public Class XLicense

    Public Class Enums
        ''' <summary>
        ''' An unlicensed server has neither type (0).
        ''' </summary>
        Public Enum ServerType
            Primary = 1
            Fallback = 2
        End Enum

        Public Enum Modules
            ACS_Provisioning = 1
            NinjaWizard_GUI = 2
        End Enum
    End Class

    Public Shared Function ModuleIsenabled(lic As Lic, licModule As Enums.Modules) As Boolean
        Return lic.Modules.Contains(licModule)
    End Function

    ''' <summary>
    ''' The licence file is the licence serialized and encrypted by its issuer. Without a readable
    ''' file every field keeps its default: licensing disabled, no brand, no module.
    ''' </summary>
    <Serializable>
    Public Class Lic
        Public Licensing As New LicLicensing
        Public customerGUID As String
        Public saltKey As String
        Public autoprovURL As String
        Public serverGUID As String
        Public serverType As Enums.ServerType
        Public fallbackServerGUID As String
        Public fallbackAutoprovURL As String
        Public fallbackDescription As String
        Public PrimaryServers As New List(Of LicPrimaryServer)
        Public Brands As New List(Of LicBrand)
        Public enableBranding As Boolean
        Public enableSignSoftware As Boolean
        Public dalmeTro As New List(Of LicDalmetro)
        Public Modules As New List(Of Enums.Modules)

        Public Sub New()
        End Sub

        Public Sub New(throwErrors As Boolean)
            Me.New(throwErrors, False, "")
        End Sub

        ''' <summary>
        ''' Reads licenseFile, or C:\NinjaAutoprovAppData\license.lic when it is "". A failed read
        ''' leaves the licence unlicensed unless throwErrors is set; logErrors writes the failure
        ''' to the log.
        ''' </summary>
        Public Sub New(throwErrors As Boolean, logErrors As Boolean, licenseFile As String)
            If licenseFile = "" Then licenseFile = Path.Combine("C:\NinjaAutoprovAppData\", "license.lic")
            If Not File.Exists(licenseFile) Then Return
            Try
                Dim loaded As Lic = HelpersObnorelPublic.Data.DeserializeObject(Of Lic)(File.ReadAllBytes(licenseFile), True, "<DATASET_KEY>")
                If loaded Is Nothing Then Throw New InvalidDataException("The licence file cannot be read.")
                For Each field In GetType(Lic).GetFields()
                    field.SetValue(Me, field.GetValue(loaded))
                Next
            Catch ex As Exception
                If logErrors Then Log.WriteLog("XLicense", String.Format("{0}: {1}", licenseFile, ex.Message))
                If throwErrors Then Throw
            End Try
        End Sub
    End Class

    <Serializable>
    Public Class LicLicensing
        Public Enabled As Boolean
        ''' <summary>
        ''' Addresses allowed to call the licence services; "*" allows any.
        ''' </summary>
        Public RequestRemoteIPs As New List(Of String)
        Public RequestURL As String
        Public UseInternRequest As Boolean
        Public TrialDays As Integer
    End Class

    ''' <summary>
    ''' A primary server that a fallback server syncs with.
    ''' </summary>
    <Serializable>
    Public Class LicPrimaryServer
        Public Enabled As Boolean
        Public ServerGUID As String
        Public AutoprovURL As String
        Public Description As String
    End Class

    <Serializable>
    Public Class LicBrand
        Public BrandID As Integer
        Public BrandName As String
        Public Enabled As Boolean
    End Class

    <Serializable>
    Public Class LicDalmetro
        Public SchemeGUID As String
    End Class

End Class
