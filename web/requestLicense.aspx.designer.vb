'------------------------------------------------------------------------------
' The designer part of requestLicense.aspx: the page holds no server controls.
'------------------------------------------------------------------------------

Partial Public Class licenseRequest
End Class
