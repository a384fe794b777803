Public Class Formatting
    Public Shared Function AprDate(inDate As Date) As String
        ' An unset Date becomes 1899-12-31, giving "1899-12-31T00-00-00". The time part uses
        ' dashes.
        If inDate = Nothing Then inDate = New Date(1899, 12, 31)
        Return Format(inDate, "yyyy-MM-ddTHH-mm-ss")
    End Function

    ''' <summary>
    ''' Display form of a licence key: blocks of four characters joined by "-", so a 20-character
    ''' key fills the 24 characters of the licence page's key box.
    ''' </summary>
    Public Shared Function FormatCode(licenseKey As String) As String
        Return AutoprovLibs.v1.JugglerLicenser.Formating.FormatCode(licenseKey)
    End Function

    ''' <summary>
    ''' The display form of FormatCode with every character but the last four shown as "*".
    ''' </summary>
    Public Shared Function FormatCodeHidden(licenseKey As String) As String
        Dim shown As Integer = Math.Min(4, Len(licenseKey))
        Return FormatCode(New String("*"c, Len(licenseKey) - shown) & Right(licenseKey, shown))
    End Function

End Class
