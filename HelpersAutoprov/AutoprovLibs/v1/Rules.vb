Namespace Global.AutoprovLibs.v1
''' <summary>
''' services.aspx imports AutoprovLibs.v1.Rules; none of its members is called anywhere.
''' </summary>
Public Class Rules
End Class
End Namespace
