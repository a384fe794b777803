Public Class Formatting
    Public Shared Function AprDate(inDate As Date) As String
        ' An unset Date becomes 1899-12-31, giving "1899-12-31T00-00-00". The time part uses
        ' dashes.
        If inDate = Nothing Then inDate = New Date(1899, 12, 31)
        Return Format(inDate, "yyyy-MM-ddTHH-mm-ss")
    End Function

End Class
