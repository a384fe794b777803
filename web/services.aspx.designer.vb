''' <summary>
''' The designer part of services.aspx: the page has no server controls.
''' </summary>
Partial Public Class services

End Class
